''' <summary>
''' Export and e-mail of a whole DataSet, written as DataSet XML with its schema. The mail goes
''' through the SMTP server, port and sender that the calling program's configuration names
''' (system.net/mailSettings/smtp).
''' </summary>
Public Module DataSetExport

    Public Sub Export(ByVal DataSet As DataSet)
        Dim dlg As New SaveFileDialog
        dlg.Title = "输出报表"
        dlg.Filter = "XML 文件 (*.xml)|*.xml"
        ' Cancelling writes nothing.
        If dlg.ShowDialog() = DialogResult.OK Then
            DataSet.WriteXml(dlg.FileName, XmlWriteMode.WriteSchema)
        End If
        dlg.Dispose()
    End Sub

    Public Sub SendEMail(ByVal DataSet As DataSet)
        ' An empty answer or Cancel sends nothing.
        Dim Address As String = InputBox("请输入收件人的E-Mail地址:", "通过E-Mail发送报表")
        If Address = "" Then Exit Sub

        Dim Xml As New IO.MemoryStream
        DataSet.WriteXml(Xml, XmlWriteMode.WriteSchema)
        Xml.Position = 0
        Dim Mail As New Net.Mail.MailMessage
        Mail.To.Add(Address)
        Mail.Subject = "报表 " & DataSet.DataSetName
        Mail.Body = "报表见附件。"
        Mail.Attachments.Add(New Net.Mail.Attachment(Xml, DataSet.DataSetName & ".xml", "text/xml"))
        Dim Client As New Net.Mail.SmtpClient
        Client.Send(Mail)
        Mail.Dispose()
    End Sub

End Module
