Namespace DataGridEx
''' <summary>
''' Column style that DataGridEx.CreateTableStyle gives each column that is not Boolean.
''' </summary>
Public Class DataGridTextBoxColumnEx
    Inherits DataGridTextBoxColumn
End Class
End Namespace
