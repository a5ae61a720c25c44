Namespace DataGridEx
''' <summary>
''' Boolean column shown as a pin: image 0 of the PushPinControl images when off, image 1 when on.
''' Editing a cell puts a PushPinControl over it, which writes its value back through SetValue and
''' CommitEdit. Printing paints the cells through CellPaint, the same drawing as Paint.
''' </summary>
Public Class DataGridPushPinColumn
    Inherits DataGridColumnStyle
    Implements IDataGridColumnConstraintEx

    Private Pins As ImageList = New PushPinControl().objImageList
    Private Editor As PushPinControl
    Private EditRow As Integer

    Private Function GetValue(ByVal source As CurrencyManager, ByVal rowNum As Integer) As Boolean
        Dim Value As Object = GetColumnValueAtRow(source, rowNum)
        Return Not IsDBNull(Value) AndAlso CBool(Value)
    End Function

    Friend Sub SetValue(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal Value As Boolean)
        SetColumnValueAtRow(source, rowNum, Value)
    End Sub

    Friend Sub CommitEdit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal Value As Boolean)
        SetValue(source, rowNum, Value)
        DataGridTableStyle.DataGrid.EndEdit(Me, rowNum, False)
        Invalidate()
    End Sub

    Protected Overrides Sub Abort(ByVal rowNum As Integer)
        If Not Editor Is Nothing Then Editor.Visible = False
    End Sub

    Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
        Abort(rowNum)
        Return True
    End Function

    Protected Overloads Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
        If [readOnly] Then Exit Sub
        ' The grid asks again for the cell being edited (on click, on focus), so the editor of
        ' that row is kept; the old one goes only after the new one stands, since disposing it
        ' can commit it and call Edit again.
        Dim Value As Boolean = GetValue(source, rowNum)
        If Editor Is Nothing OrElse EditRow <> rowNum Then
            Dim Old As PushPinControl = Editor
            Editor = New PushPinControl(Value, Me, source, rowNum)
            EditRow = rowNum
            DataGridTableStyle.DataGrid.Controls.Add(Editor)
            If Not Old Is Nothing Then Old.Dispose()
        End If
        Editor.Value = Value
        Editor.Bounds = bounds
        Editor.Visible = cellIsVisible
        Editor.Focus()
    End Sub

    Protected Overrides Function GetMinimumHeight() As Integer
        Return Pins.ImageSize.Height
    End Function

    Protected Overrides Function GetPreferredHeight(ByVal g As Graphics, ByVal Value As Object) As Integer
        Return Pins.ImageSize.Height
    End Function

    Protected Overrides Function GetPreferredSize(ByVal g As Graphics, ByVal Value As Object) As Size
        Return Pins.ImageSize
    End Function

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer)
        Paint(g, bounds, source, rowNum, False)
    End Sub

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal alignToRight As Boolean)
        Paint(g, bounds, source, rowNum, Brushes.White, Brushes.Black, alignToRight)
    End Sub

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean)
        CellPaint(g, bounds, source, rowNum, backBrush, foreBrush, alignToRight)
    End Sub

    Public Sub CellPaint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean) Implements IDataGridColumnConstraintEx.CellPaint
        Dim img As Image = Pins.Images(If(GetValue(source, rowNum), 1, 0))
        g.FillRectangle(backBrush, bounds)
        g.DrawImage(img, bounds.X + (bounds.Width - img.Width) \ 2, bounds.Y, img.Width, img.Height)
    End Sub

End Class
End Namespace
