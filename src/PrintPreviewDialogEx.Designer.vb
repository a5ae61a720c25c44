Partial Class PrintPreviewDialogEx
    Inherits System.Windows.Forms.PrintPreviewDialog

    '  Clean up any resources being used.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Container
    Private components As System.ComponentModel.IContainer

    '  Components
    Public WithEvents AddedButtonsImageList As System.Windows.Forms.ImageList

    '  This method is required for Windows Form Designer support.
    '  Do not change the content of this method with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = _
            New System.Resources.ResourceManager(GetType(PrintPreviewDialogEx))
        Me.components = New System.ComponentModel.Container
        Me.AddedButtonsImageList = New System.Windows.Forms.ImageList(Me.components)
        '
        'AddedButtonsImageList
        '
        Me.AddedButtonsImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.AddedButtonsImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'PrintPreviewDialogEx
        '
        Me.ClientSize = New System.Drawing.Size(864, 543)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "PrintPreviewDialogEx"

    End Sub

End Class
