''' <summary>
''' The library's one example: a DataGridEx bound to a table of a DataSet, with a pin column, red
''' rows and the grid's PageSetup, Print and PrintPreview.
''' </summary>
Public Class ExampleForm
    Inherits Form

    ''' <summary>
    ''' The grid's DataSource and table style both refer to Table, which the Print and Preview
    ''' buttons also pass in.
    ''' </summary>
    Private Grid As New DataGridEx.DataGridEx
    Private Table As New DataTable("Orders")

    Public Sub New()
        Text = "LordeVia"
        ClientSize = New Size(640, 360)

        Dim Data As New DataSet("Report")
        Data.Tables.Add(Table)
        Table.Columns.Add("No", GetType(Integer))
        Table.Columns.Add("Customer", GetType(String))
        Table.Columns.Add("Amount", GetType(Decimal))
        Table.Columns.Add("Pinned", GetType(Boolean))
        For i As Integer = 1 To 8
            ' Row i gets Amount i × 250 and is pinned when i is a multiple of 3, so rows 3 and 6
            ' are pinned. Amount > 1000 holds for rows 5 to 8 (1250 to 2000).
            Table.Rows.Add(i, "客户 " & i, i * 250D, i Mod 3 = 0)
        Next

        ' The Boolean column is shown as a pin.
        Dim Style As DataGridTableStyle = Grid.CreateTableStyle(Table)
        Dim Pin As New DataGridEx.DataGridPushPinColumn
        Pin.MappingName = "Pinned"
        Pin.HeaderText = "Pinned"
        Pin.Width = 50
        ' Styles follow the table's column order, which here is No, Customer, Amount, Pinned.
        ' Index 3 is therefore the Boolean Pinned style, and the pin column replaces it at the
        ' same position.
        Style.GridColumnStyles.RemoveAt(3)
        Style.GridColumnStyles.Add(Pin)

        Grid.Dock = DockStyle.Fill
        Grid.CaptionText = "订单"
        Grid.DataSource = Table
        Grid.RedFontRowCondition = "Amount > 1000"
        Grid.RedFontFieldNames = "Customer,Amount"

        Dim Buttons As New FlowLayoutPanel
        Buttons.Dock = DockStyle.Bottom
        Buttons.Height = 34
        Buttons.Controls.Add(NewButton("PageSetup", Sub() Grid.PageSetup()))
        Buttons.Controls.Add(NewButton("Print", Sub() Grid.Print(Table.DefaultView, Table, Manager())))
        Buttons.Controls.Add(NewButton("Preview", Sub() Grid.PrintPreview(Table.DefaultView, Table, Manager(), 10, "继续预览吗?")))
        Controls.Add(Grid)
        Controls.Add(Buttons)
    End Sub

    Private Function Manager() As CurrencyManager
        ' BindingContext returns a CurrencyManager for a DataTable source, so the cast holds.
        Return CType(BindingContext(Table), CurrencyManager)
    End Function

    Private Function NewButton(ByVal Text As String, ByVal Click As Action) As Button
        Dim b As New Button
        b.Text = Text
        ' The lambda drops the Click event's sender and arguments so that a plain Action can serve
        ' as the handler.
        AddHandler b.Click, Sub() Click()
        Return b
    End Function

    Public Shared Sub Main()
        Application.Run(New ExampleForm)
    End Sub

End Class
