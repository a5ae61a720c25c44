Imports LordeVia.DataGridEx

Public Class PushPinTests

    <Fact>
    Public Sub AClickOnThePinFlipsTheRowAndLeavingKeepsIt()
        Using Form As New GridForm
            Dim Style As DataGridTableStyle = Form.Grid.CreateTableStyle(Form.Table)
            ' The third column style is removed and a push-pin column bound to Pinned is appended,
            ' so grid column 3 is the pin.
            Style.GridColumnStyles.RemoveAt(2)
            Style.GridColumnStyles.Add(New DataGridPushPinColumn With {.MappingName = "Pinned", .Width = 40})
            ' Setting the data source again makes the grid take up the changed table style.
            Form.Grid.DataSource = Nothing
            Form.Grid.DataSource = Form.Table
            Form.Grid.Focus()
            Form.Grid.CurrentCell = New DataGridCell(1, 3)
            Pump()

            ' Exactly one visible pin editor must exist, and it must cover the current cell.
            Dim Editor As PushPinControl = Form.Grid.Controls.OfType(Of PushPinControl)().Single(Function(c) c.Visible)
            Assert.Equal(Form.Grid.GetCellBounds(1, 3), Editor.Bounds)
            Assert.True(Editor.Value)
            Raise(Editor, "OnClick", EventArgs.Empty)
            Assert.False(Editor.Value)
            Assert.Equal(False, Form.Table.Rows(1)("Pinned"))
            ' Three clicks in all turn True to False, back to True and to False again; leaving the
            ' cell keeps that False, and row 3 is left as it was.
            Raise(Editor, "OnClick", EventArgs.Empty)
            Raise(Editor, "OnClick", EventArgs.Empty)

            Form.Grid.CurrentCell = New DataGridCell(3, 0)
            Pump()
            Assert.False(Editor.Visible)
            Assert.Equal(False, Form.Table.Rows(1)("Pinned"))
            Assert.Equal(True, Form.Table.Rows(3)("Pinned"))
        End Using
    End Sub

End Class
