''' <summary>
''' Tests DataSetExport end to end by answering its modal dialogs from a timer. Export must write
''' nothing on Cancel. Given a file name, it must write XML that reads back with the same DataSet
''' name, column types, rows and second table. SendEMail must not connect at all for an empty
''' address. Otherwise it must deliver one message to a small SMTP listener on the loopback port,
''' and the message's base64 attachment must decode to the DataSet's XML.
''' </summary>
Public Class DataSetExportTests

    <Fact>
    Public Sub ExportWritesTheChosenFileAndCancelWritesNothing()
        Dim Data As DataSet = NewTable(3).DataSet
        Data.Tables.Add("Notes").Columns.Add("Text")
        Data.Tables("Notes").Rows.Add("保留")
        ' The Guid name makes a file that does not exist yet, so File.Exists after the cancelled
        ' dialog shows that nothing was written.
        Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")

        Answer(Settled(AddressOf Cancel))
        DataSetExport.Export(Data)
        Assert.False(IO.File.Exists(File))

        ' The same dialog flow, but a file name is typed and accepted, so the export should land
        ' at exactly this path.
        Answer(Settled(Typing(File)))
        DataSetExport.Export(Data)
        Dim Read As New DataSet
        Read.ReadXml(File)
        Assert.Equal(Data.DataSetName, Read.DataSetName)
        ' WriteSchema stores the column types; without a schema, ReadXml would infer the Amount
        ' column as String.
        Assert.Equal(GetType(Decimal), Read.Tables("Orders").Columns("Amount").DataType)
        Assert.Equal(Data.Tables("Orders").Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray), Read.Tables("Orders").Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray))
        Assert.Equal("保留", Read.Tables("Notes").Rows(0)(0))
    End Sub

    ' A one-message SMTP listener on the port that the tests' App.config names.
    Private Shared Function Receive(ByVal Listener As Net.Sockets.TcpListener) As Threading.Tasks.Task(Of String)
        ' The listener speaks just enough SMTP for SmtpClient. It sends the 220 greeting, answers
        ' each command with 250, and replies 354 to DATA. It then records body lines up to the
        ' lone "." before answering 250. On QUIT it sends 221 and returns every line it recorded.
        Return Threading.Tasks.Task.Run(Function()
                                            Using Client As Net.Sockets.TcpClient = Listener.AcceptTcpClient()
                                                Dim Reader As New IO.StreamReader(Client.GetStream())
                                                Dim Writer As New IO.StreamWriter(Client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                                                Dim Message As New Text.StringBuilder
                                                Writer.WriteLine("220 test")
                                                Do
                                                    Dim Line As String = Reader.ReadLine()
                                                    If Line Is Nothing OrElse Line.StartsWith("QUIT") Then Exit Do
                                                    Message.AppendLine(Line)
                                                    If Line = "DATA" Then
                                                        Writer.WriteLine("354 go on")
                                                        Do
                                                            Line = Reader.ReadLine()
                                                            Message.AppendLine(Line)
                                                        Loop Until Line = "."
                                                    End If
                                                    Writer.WriteLine("250 ok")
                                                Loop
                                                Writer.WriteLine("221 bye")
                                                Return Message.ToString()
                                            End Using
                                        End Function)
    End Function

    <Fact>
    Public Sub SendEMailDeliversOneMessageWithTheXmlAttached()
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 2526)
        Listener.Start()
        Try
            Answer(Typing(""))
            DataSetExport.SendEMail(NewTable(2).DataSet)
            ' Pending stays False only if the empty answer led SendEMail to return before opening
            ' any SMTP connection.
            Assert.False(Listener.Pending())

            Dim Received As Threading.Tasks.Task(Of String) = Receive(Listener)
            Answer(Typing("boss@example.com"))
            DataSetExport.SendEMail(NewTable(2).DataSet)
            Assert.True(Received.Wait(10000))
            Assert.Contains("RCPT TO:<boss@example.com>", Received.Result)
            ' NewTable's DataSet is named Report, so the attachment is called Report.xml.
            Assert.Contains("filename=Report.xml", Received.Result)
            Dim Lines() As String = Received.Result.Split(CChar(vbLf))
            ' The attachment's base64 body starts after the first blank line that follows its
            ' header. It runs until the next blank line or a MIME boundary line starting with "-".
            Dim Start As Integer = Array.IndexOf(Lines, "", Array.FindIndex(Lines, Function(l) l.Contains("filename=Report.xml"))) + 1
            Dim Xml As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(String.Concat(Lines.Skip(Start).TakeWhile(Function(l) l <> "" AndAlso Not l.StartsWith("-")))))
            Dim Read As New DataSet
            Read.ReadXml(New IO.StringReader(Xml))
            ' NewTable(2) made two rows, so both must survive the trip through the mail.
            Assert.Equal(2, Read.Tables("Orders").Rows.Count)
        Finally
            Listener.Stop()
        End Try
    End Sub

End Class
