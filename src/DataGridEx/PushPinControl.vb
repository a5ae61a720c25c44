' A small toggle control that draws one of two images from objImageList over a midnight-blue fill
' according to Value, and keeps its tooltip in step. Each click flips Value and pushes it to the
' owning DataGridPushPinColumn through SetValue for the stored row. Leaving the control hides it
' and commits the value through CommitEdit. The parameterless constructor leaves the column
' Nothing, so clicks and leaves then change only the control itself.
Namespace DataGridEx
Public Class PushPinControl

    Friend Sub New(ByVal Value As Boolean, ByVal DGCol As DataGridPushPinColumn, ByVal DataSource As CurrencyManager, ByVal RowNum As Integer)
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent()
        Me.Value = Value
        Me.DataSource = DataSource
        Me.RowNum = RowNum
        Me.DGCol = DGCol

        If Not Me.Value Then
            Me.objToolTip.SetToolTip(Me, "Disabled")
        Else
            Me.objToolTip.SetToolTip(Me, "Enabled")
        End If
    End Sub
    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent()
        Value = False
        DataSource = Nothing
        ' Assigning Nothing to an Integer stores 0.
        RowNum = Nothing
        DGCol = Nothing
        If Not Me.Value Then
            Me.objToolTip.SetToolTip(Me, "Disabled")
        Else
            Me.objToolTip.SetToolTip(Me, "Enabled")
        End If
    End Sub

    Public Value As Boolean
    Private DataSource As CurrencyManager
    Private RowNum As Integer
    Private DGCol As DataGridPushPinColumn

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim b As SolidBrush

        b = New SolidBrush(Color.MidnightBlue)
        Dim img As Bitmap
        If Not Me.Value Then
            img = CType(objImageList.Images(0), Bitmap)
        Else
            img = CType(objImageList.Images(1), Bitmap)
        End If

        g.FillRectangle(b, 0, 0, Me.Bounds.Width, Me.Bounds.Height)
        ' Integer division centres the image horizontally; a width of 40 and an image 16 wide put
        ' it at x = 12.
        g.DrawImage(img, (Me.Bounds.Width - img.Width) \ 2, 0, img.Width, img.Height)
        b.Dispose()

    End Sub

    Private Sub PushPinControl_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Leave
        ' The control hides before the null check, so it disappears even when no column owns it.
        Me.Visible = False
        If DGCol Is Nothing Then
            Exit Sub
        End If
        DGCol.CommitEdit(DataSource, RowNum, Me.Value)
    End Sub

    Private Sub PushPinControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        Me.Value = Not Me.Value
        ' An exception from SetValue undoes the toggle, so the pin keeps showing the row's value.
        Try
            If Not DGCol Is Nothing Then
                DGCol.SetValue(DataSource, RowNum, Me.Value)
            End If
        Catch
            Me.Value = Not Me.Value
        End Try
        ' The tooltip follows the final Value, so it also matches after a rolled-back toggle.
        If Not Me.Value Then
            Me.objToolTip.SetToolTip(Me, "Disabled")
        Else
            Me.objToolTip.SetToolTip(Me, "Enabled")
        End If
        ' Invalidate makes OnPaint redraw the image for the new Value.
        Me.Invalidate()
    End Sub

End Class
End Namespace
