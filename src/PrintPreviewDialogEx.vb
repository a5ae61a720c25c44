Imports System.Reflection

Public Class PrintPreviewDialogEx

#Region "   Declaration  "
    ' Events
    Public Event AddedButtonsClick As ToolBarButtonClickEventHandler

    '  Components
    Protected WithEvents pToolBar As System.Windows.Forms.ToolBar

    '  Others
    Private nInitialImages As Integer
    Private AddedButtons As ArrayList

#End Region

    Public Sub New()
        MyBase.New()

        '  This call is required by the Windows Form Designer.
        InitializeComponent()

        '  Gets the ToolBar to wich we are going to add buttons
        pToolBar = ParentToolbar

        '  ** Renames the inherited controls ***
        ' Renames the CloseButton, and set the dialog text
        Dim btn As Button = GetCloseButton()
        btn.Text = "关闭"
        Me.Text = "打印预览"

        '  Connects the handler of the added buttons click.
        '  We do this for not handling the click of a button 20 times...
        AddHandler pToolBar.ButtonClick, AddressOf AddedButtons_Click

    End Sub

    ' *** The only event handler ***
    '  Handles the ButtonClick event for the added buttons.
    Private Sub AddedButtons_Click(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs)

        '  No buttons have been added yet.
        If AddedButtons Is Nothing Then Exit Sub

        Dim i As Integer
        '  Determines whether a added button was clicked.
        For i = 0 To AddedButtons.Count - 1
            ' Matching is by reference, so only the ToolBarButton instances passed to
            ' AddToolBarButtons raise the event.
            If e.Button Is CType(AddedButtons.Item(i), ToolBarButton) Then

                '  An added button was clicked.
                RaiseEvent AddedButtonsClick(Me, e)
                '  We already found the added button clicked
                Exit For
            End If
        Next i
    End Sub


    ' Adds the buttons to the toolbar
    Public Sub AddToolBarButtons(ByVal Buttons() As ToolBarButton)
        ' Each call replaces AddedButtons, so only buttons from the latest call raise
        ' AddedButtonsClick.
        Dim i As Integer
        '  Gets the collection of images already added to the ToolBar.
        '  We will add our images at the end.
        Dim ImgList As System.Windows.Forms.ImageList = pToolBar.ImageList

        '  Stores the initial count
        nInitialImages = ImgList.Images.Count

        '  Initializes the ArrayList
        AddedButtons = New ArrayList

        ' Adds the images to the ToolBar
        For i = 0 To AddedButtonsImageList.Images.Count - 1
            ImgList.Images.Add(AddedButtonsImageList.Images.Item(i))
        Next i

        '  Adds the buttons
        Dim TotalWidth As Integer = 0
        ' Each ImageIndex is read as a position in AddedButtonsImageList and shifted past the
        ' images the toolbar already had. With 12 existing images, index 2 becomes 14. Indices
        ' below zero mean no image and stay unchanged.
        For i = 0 To Buttons.GetLength(0) - 1
            AddedButtons.Add(Buttons(i))

            ' Fix the ImageIndex
            If Buttons(i).ImageIndex >= 0 Then
                ' add the initial number of images
                Buttons(i).ImageIndex += nInitialImages
            End If

            '  Adds buttons
            pToolBar.Buttons.Add(Buttons(i))

            ' Adds up the width.
            TotalWidth += pToolBar.Buttons.Item(pToolBar.Buttons.Count - 1).Rectangle.Width
        Next i

        '  Resizes the Window.
        Dim minSize As Size = MinimumSize
        ' The minimum width and the close button both move by the summed button widths. Three
        ' 23-pixel buttons add 69.
        minSize.Width += TotalWidth
        MinimumSize = minSize

        ' Moves the close button
        Dim btn As Button = GetCloseButton()
        With btn
            .Left += TotalWidth
        End With
    End Sub

    ' Returns a reference to the close button
    Private Function GetCloseButton() As Button
        ' The close button is a private field of PrintPreviewDialog, looked up by name. Where no
        ' such field exists (Mono), it is the Button inside the toolbar.
        Dim field As FieldInfo = GetType(PrintPreviewDialog). _
            GetField("closeButton", Reflection.BindingFlags.NonPublic Or _
            Reflection.BindingFlags.Public Or _
            Reflection.BindingFlags.Instance)
        If field Is Nothing Then Return ParentToolbar.Controls.OfType(Of Button)().First()
        Return CType(field.GetValue(Me), Button)
    End Function

    ' Returns a reference to the Toolbar of the base class
    Public ReadOnly Property ParentToolbar() As System.Windows.Forms.ToolBar
        Get
            ' Same name lookup for the base toolbar. Where no "toolBar1" field exists (Mono), it
            ' is the ToolBar among the dialog's controls.
            Dim field As FieldInfo = GetType(PrintPreviewDialog). _
                GetField("toolBar1", Reflection.BindingFlags.NonPublic Or _
                Reflection.BindingFlags.Public Or _
                Reflection.BindingFlags.Instance)
            If field Is Nothing Then Return Controls.OfType(Of ToolBar)().First()
            Return CType(field.GetValue(Me), ToolBar)
        End Get
    End Property

End Class
