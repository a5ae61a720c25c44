''' <summary>
''' Checks the extended print preview dialog's toolbar: its starting captions, how AddToolBarButtons
''' merges each added button's image into the toolbar's own image list, and how the Close button and
''' the dialog's minimum width move by the width of the added buttons. It also checks that
''' AddedButtonsClick fires for added buttons and not for the dialog's own. The second class finds
''' the table preview's export button by its tag and checks that it writes every table of the
''' previewed table's DataSet to an XML file picked through the answered file dialog.
''' </summary>
Public Class PrintPreviewDialogExTests

    ''' <summary>
    ''' Builds an image list holding Count blank 16 by 16 bitmaps; a Count below 1 gives an empty
    ''' list, since the loop starts at 1.
    ''' </summary>
    Private Shared Function Strip(ByVal Count As Integer) As ImageList
        Dim Images As New ImageList
        For i As Integer = 1 To Count
            Images.Images.Add(New Bitmap(16, 16))
        Next
        Return Images
    End Function

    <Fact>
    Public Sub AddToolBarButtonsAppendsTheirImagesAndMakesRoom()
        Dim Dialog As New PrintPreviewDialogEx
        Dim Bar As ToolBar = Dialog.ParentToolbar
        Dim Close As Button = Bar.Controls.OfType(Of Button)().Single()
        Assert.Equal("打印预览", Dialog.Text)
        Assert.Equal("关闭", Close.Text)

        ' Counts and positions are read before adding, so the asserts below can measure only what
        ' the added buttons change.
        Dim Initial As Integer = Bar.ImageList.Images.Count
        Dim Left As Integer = Close.Left
        Dim MinWidth As Integer = Dialog.MinimumSize.Width
        Dialog.AddedButtonsImageList.Images.AddRange({New Bitmap(16, 16), New Bitmap(16, 16)})
        ' Indices 1, -1 and 0 cover a later image, a button with no image, and the first image of
        ' the added list.
        Dim Buttons() As ToolBarButton = {New ToolBarButton With {.ImageIndex = 1}, New ToolBarButton With {.ImageIndex = -1}, New ToolBarButton With {.ImageIndex = 0}}
        Dialog.AddToolBarButtons(Buttons)

        ' Each index is shifted by the toolbar's image count before adding: with Initial = 5,
        ' index 1 becomes 6 and 0 becomes 5, while -1 stays as no image.
        Assert.Equal({Initial + 1, -1, Initial}, Buttons.Select(Function(b) b.ImageIndex))
        Assert.Equal(Initial + 2, Bar.ImageList.Images.Count)
        ' The added buttons go at the end of the toolbar, in the order given.
        Assert.Equal(Buttons, Bar.Buttons.Cast(Of ToolBarButton)().Skip(Bar.Buttons.Count - 3))
        Dim Width As Integer = Buttons.Sum(Function(b) b.Rectangle.Width)
        Assert.True(Width > 0)
        ' Close moves right by exactly the summed width of the added buttons, and the minimum
        ' width grows by the same amount.
        Assert.Equal(Left + Width, Close.Left)
        Assert.Equal(MinWidth + Width, Dialog.MinimumSize.Width)
    End Sub

    <Fact>
    Public Sub AddedButtonsClickComesOnlyFromTheAddedButtons()
        Dim Dialog As New PrintPreviewDialogEx
        Dim Clicked As New List(Of ToolBarButton)
        AddHandler Dialog.AddedButtonsClick, Sub(s, e) Clicked.Add(e.Button)
        Dim Own As ToolBarButton = Dialog.ParentToolbar.Buttons(0)
        ' A click on one of the dialog's own buttons, before and after any are added, must not
        ' reach AddedButtonsClick; only the click on Added is recorded.
        Raise(Dialog.ParentToolbar, "OnButtonClick", New ToolBarButtonClickEventArgs(Own))
        Dim Added As New ToolBarButton
        Dialog.AddToolBarButtons({Added})
        Raise(Dialog.ParentToolbar, "OnButtonClick", New ToolBarButtonClickEventArgs(Own))
        Raise(Dialog.ParentToolbar, "OnButtonClick", New ToolBarButtonClickEventArgs(Added))
        Assert.Equal({Added}, Clicked)
    End Sub

End Class

Public Class TablePrintPreviewDialogTests

    <Fact>
    Public Sub ExportButtonWritesTheWholeDataSetOfThePreviewedTable()
        Using Form As New GridForm
            ' A second table in the same DataSet shows that the export writes the whole DataSet
            ' and not only the previewed table.
            Form.Table.DataSet.Tables.Add("Other").Columns.Add("Note")
            Dim Dialog As New DataGridEx.TablePrintPreviewDialog
            Dim Document As New DataGridEx.DataGridPrintDocument(Form.Grid, Nothing, Form.Table, Form.Manager, 10, "")
            Dialog.TableDocument = Document
            Assert.Same(Document, Dialog.TableDocument)
            ' The export button is found by its Tag of 100, not by its position or caption.
            Dim Export As ToolBarButton = Dialog.ParentToolbar.Buttons.Cast(Of ToolBarButton)().Single(Function(b) Equals(b.Tag, 100))

            ' A new file name under the temp folder keeps the test from reading an earlier run's
            ' export.
            Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
            ' The answer to the file dialog that the click opens is queued first, since that
            ' dialog is shown inside the click.
            Answer(Settled(Typing(File)))
            Raise(Dialog.ParentToolbar, "OnButtonClick", New ToolBarButtonClickEventArgs(Export))

            Dim Read As New DataSet
            Read.ReadXml(File)
            ' Both tables come back in order, and the previewed table keeps all six of its rows.
            Assert.Equal({"Orders", "Other"}, Read.Tables.Cast(Of DataTable)().Select(Function(t) t.TableName))
            Assert.Equal(6, Read.Tables("Orders").Rows.Count)
        End Using
    End Sub

End Class
