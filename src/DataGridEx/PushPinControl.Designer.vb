Namespace DataGridEx
Partial Class PushPinControl
    Inherits System.Windows.Forms.UserControl

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents objImageList As System.Windows.Forms.ImageList
    Friend WithEvents objToolTip As System.Windows.Forms.ToolTip
    'NOTA: La procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(PushPinControl))
        Me.objImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.objToolTip = New System.Windows.Forms.ToolTip(Me.components)
        '
        'objImageList
        '
        Me.objImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.objImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.objImageList.ImageStream = CType(resources.GetObject("objImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.objImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'PushPinControl
        '
        Me.Name = "PushPinControl"
        Me.objToolTip.SetToolTip(Me, "Disattivo")

    End Sub

End Class
End Namespace
