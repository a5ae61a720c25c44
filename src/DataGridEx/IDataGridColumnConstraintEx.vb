' Declares enums for where the grid cursor moves after Enter and for cell-or-row selection, plus
' an interface for columns that paint one row's cell.
Namespace DataGridEx
Public Enum EnterMode
    None = 0
    CellLeft = 1
    CellRight = 2
    RowUp = 3
    RowDown = 4
    NextAuto = 5
End Enum
Public Enum GridSelection
    Cell = 1
    Row = 2
End Enum
Public Interface IDataGridColumnConstraintEx
    Sub CellPaint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean)
End Interface
End Namespace
