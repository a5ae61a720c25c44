Namespace DataGridEx
''' <summary>
''' Column style that DataGridEx.CreateTableStyle gives each Boolean column.
''' </summary>
Public Class DataGridBoolColumnEx
    Inherits DataGridBoolColumn
End Class
End Namespace
