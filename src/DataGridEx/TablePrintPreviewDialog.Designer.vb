Namespace DataGridEx
Partial Class TablePrintPreviewDialog
    Inherits PrintPreviewDialogEx

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form.
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(TablePrintPreviewDialog))
        Me.AddedButtonsImageList.ImageStream = CType(resources.GetObject("AddedButtonsImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ClientSize = New System.Drawing.Size(1233, 810)
        Me.Name = "TablePrintPreviewDialog"

    End Sub

End Class
End Namespace
