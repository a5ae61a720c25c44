' A print preview dialog that adds two toolbar buttons and routes their clicks to DataSetExport,
' to export or to e-mail the report's DataSet. The tags 100 and 101 set in the constructor are the
' keys the click handler switches on, so the two places must stay matched. The handler reaches the
' DataSet through TableDocument, which returns Nothing unless the base Document is a
' DataGridPrintDocument.
Namespace DataGridEx
Public Class TablePrintPreviewDialog

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        Dim ExportButton As New System.Windows.Forms.ToolBarButton
        ExportButton.ToolTipText = "输出报表"
        ExportButton.Tag = 100
        ExportButton.ImageIndex = 0
        Dim SendEMailButton As New System.Windows.Forms.ToolBarButton
        SendEMailButton.ToolTipText = "通过E-Mail发送报表"
        SendEMailButton.Tag = 101
        SendEMailButton.ImageIndex = 1
        Me.AddToolBarButtons(New System.Windows.Forms.ToolBarButton() {ExportButton, SendEMailButton})
    End Sub

    Public Property TableDocument() As DataGridPrintDocument
        Get
            Dim doc As System.Drawing.Printing.PrintDocument
            doc = MyBase.Document
            If TypeOf doc Is DataGridPrintDocument Then
                Return CType(doc, DataGridPrintDocument)
            Else
                Return Nothing
            End If
        End Get

        Set(ByVal Value As DataGridPrintDocument)
            MyBase.Document = Value
        End Set
    End Property

    Private Sub TablePrintPreviewDialog_AddedButtonsClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles MyBase.AddedButtonsClick
        Dim DataSet As DataSet
        DataSet = Me.TableDocument.DataTable.DataSet
        ' Tag holds a boxed Integer, so CType unboxes it; any other value matches no case and the
        ' click does nothing.
        Select Case CType(e.Button.Tag, Integer)

            Case 100
                DataSetExport.Export(DataSet)

            Case 101
                DataSetExport.SendEMail(DataSet)

        End Select
    End Sub
End Class
End Namespace
