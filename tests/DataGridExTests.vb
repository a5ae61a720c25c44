Imports LordeVia.DataGridEx

Public Class DataGridExTests

    ''' <summary>
    ''' DrawToBitmap captures the grid as it paints, so the tests below check pixels rather than
    ''' internal state.
    ''' </summary>
    Private Shared Function Render(ByVal Grid As Control) As Bitmap
        Dim Image As New Bitmap(Grid.Width, Grid.Height)
        Grid.DrawToBitmap(Image, New Rectangle(Point.Empty, Grid.Size))
        Return Image
    End Function

    ''' <summary>
    ''' Counts the pixels of Area that pass Test, clipped to the image, with Right and Bottom
    ''' exclusive. For example, Area (-5, 0, 10, 10) on a 100×100 image scans only x = 0 to 4.
    ''' </summary>
    Private Shared Function Pixels(ByVal Image As Bitmap, ByVal Area As Rectangle, ByVal Test As Func(Of Color, Boolean)) As Integer
        Dim Count As Integer = 0
        For x As Integer = Math.Max(Area.Left, 0) To Math.Min(Area.Right, Image.Width) - 1
            For y As Integer = Math.Max(Area.Top, 0) To Math.Min(Area.Bottom, Image.Height) - 1
                If Test(Image.GetPixel(x, y)) Then Count += 1
            Next
        Next
        Return Count
    End Function

    ''' <summary>
    ''' Red accepts only strongly red pixels, while Ink below accepts anything darker than half
    ''' brightness, such as text or lines on a light background.
    ''' </summary>
    Private Shared ReadOnly Red As Func(Of Color, Boolean) = Function(c) c.R > 200 AndAlso c.G < 80 AndAlso c.B < 80
    Private Shared ReadOnly Ink As Func(Of Color, Boolean) = Function(c) c.GetBrightness() < 0.5

    <Fact>
    Public Sub RowModeKeepsTheCurrentRowSelectedAndReportsEachCell()
        Using Form As New GridForm
            Dim Cells As New List(Of Point)
            ' CellSelected should report every change of the current cell, in row mode and in cell
            ' mode alike.
            AddHandler Form.Grid.CellSelected, Sub(s, e) Cells.Add(New Point(e.Row, e.Column))
            Form.Grid.CurrentCell = New DataGridCell(2, 1)
            Assert.True(Form.Grid.IsSelected(2))
            Form.Grid.CurrentCell = New DataGridCell(4, 0)
            Assert.False(Form.Grid.IsSelected(2))
            Assert.True(Form.Grid.IsSelected(4))
            ' In cell mode, moving to a cell must not select its row.
            Form.Grid.SelectionMode = GridSelection.Cell
            Form.Grid.CurrentCell = New DataGridCell(1, 1)
            Assert.False(Form.Grid.IsSelected(1))
            Assert.Equal({New Point(2, 1), New Point(4, 0), New Point(1, 1)}, Cells)
        End Using
    End Sub

    <Fact>
    Public Sub CreateTableStyleGivesBooleanColumnsTheBoolStyleAndTheRestTextBoxes()
        Dim Grid As New DataGridEx.DataGridEx
        Dim Table As DataTable = NewTable(1)
        Dim Style As DataGridTableStyle = Grid.CreateTableStyle(Table)
        Dim Columns = Style.GridColumnStyles.Cast(Of DataGridColumnStyle)()
        ' NewTable's column order is No, Customer, Pinned, Amount, so only the third style is the
        ' Boolean one.
        Assert.Equal({GetType(DataGridTextBoxColumnEx), GetType(DataGridTextBoxColumnEx), GetType(DataGridBoolColumnEx), GetType(DataGridTextBoxColumnEx)}, Columns.Select(Function(c) c.GetType()))
        Assert.Equal({"No", "Customer", "Pinned", "Amount"}, Columns.Select(Function(c) c.HeaderText))
        Assert.Equal({"Orders"}, Grid.TableStyles.Cast(Of DataGridTableStyle)().Select(Function(s) s.MappingName))
        ' The style must be registered under the table name Orders, and GetTblStyle must return
        ' the same instance.
        Assert.Same(Style, Grid.GetTblStyle(Table))
    End Sub

    <Fact>
    Public Sub SetColumnSizeAndNameWorkByIndexAndByNameAndIgnoreUnknownColumns()
        Using Form As New GridForm
            Dim Grid As DataGridEx.DataGridEx = Form.Grid
            Grid.SetColumnSize(Form.Table, 1, 123)
            Grid.SetColumnSize(Form.Table, "Amount", 77)
            Grid.SetColumnName(Form.Table, 0, "编号")
            Grid.SetColumnName(Form.Table, "Customer", "客户")
            ' Index 9 and the name Missing match no column, so these four calls must change
            ' nothing and must not throw.
            Grid.SetColumnSize(Form.Table, 9, 5)
            Grid.SetColumnSize(Form.Table, "Missing", 5)
            Grid.SetColumnName(Form.Table, 9, "x")
            Grid.SetColumnName(Form.Table, "Missing", "x")
            Dim Columns = Grid.GetTblStyle(Form.Table).GridColumnStyles.Cast(Of DataGridColumnStyle)()
            Assert.Equal({123, 77}, {Columns(1).Width, Columns(3).Width})
            Assert.Equal({"编号", "客户", "Pinned", "Amount"}, Columns.Select(Function(c) c.HeaderText))
        End Using
    End Sub

    <Fact>
    Public Sub AdjustColumnWidthsFitsTitlesAndValuesAndKeepsHiddenColumnsHidden()
        Using Form As New GridForm
            Dim Grid As DataGridEx.DataGridEx = Form.Grid
            Dim Style As DataGridTableStyle = Grid.GetTblStyle(Form.Table)
            ' Forty W characters make row 3's Customer value wider than any other value in that
            ' column. The long title makes the No header wider than its numbers. Pinned is set to
            ' width 0 to check that a hidden column stays hidden.
            Form.Table.Rows(3)("Customer") = New String("W"c, 40)
            Grid.SetColumnName(Form.Table, "No", "A title much longer than any number")
            Grid.SetColumnSize(Form.Table, "Pinned", 0)
            Grid.AdjustColumnWidths(Form.Table)
            Using g As Graphics = Grid.CreateGraphics()
                Assert.True(Style.GridColumnStyles("Customer").Width >= g.MeasureString(New String("W"c, 40), Grid.Font).Width)
                Assert.True(Style.GridColumnStyles("No").Width >= g.MeasureString("A title much longer than any number", Grid.HeaderFont).Width)
            End Using
            Assert.Equal(0, Style.GridColumnStyles("Pinned").Width)
        End Using
    End Sub

    <Fact>
    Public Sub CustomColumnHeadersGrowWithRowsInCaptionAndPaint()
        Using Form As New GridForm
            Dim Grid As DataGridEx.DataGridEx = Form.Grid
            Dim Size As Single = Grid.CustomColumnHeaderFont.Size
            Grid.RowsInCaption = 3
            ' The test expects 0 to leave RowsInCaption at 3.
            Grid.RowsInCaption = 0
            Grid.CustomColumnHeaders = True
            Assert.Equal(3, Grid.RowsInCaption)
            Assert.False(Grid.CaptionVisible)
            ' With custom headers on, the caption is hidden and the header font becomes
            ' RowsInCaption times the custom header font size, so 3 rows give three times that
            ' size.
            Assert.Equal(3 * Size, Grid.HeaderFont.Size)
            Assert.Equal(Grid.HeaderFont.Height, Grid.CustomColumnHeaderHeight)

            Grid.SetColumnName(Form.Table, "Customer", "Customer Full Name")
            Grid.AdjustColumnWidthToTitles(Form.Table)
            Using g As Graphics = Grid.CreateGraphics()
                ' A column fitted to its title is expected to be the header width plus a 15-pixel
                ' margin.
                Assert.Equal(Grid.GetHeaderWidth(g, "Customer Full Name") + 15, Grid.GetTblStyle(Form.Table).GridColumnStyles("Customer").Width)
            End Using
            Dim Header As New Rectangle(0, 0, Grid.Width, Grid.CustomColumnHeaderHeight)
            Assert.True(Pixels(Render(Grid), Header, Ink) > 0)
            Dim Image As New Bitmap(Grid.Width, Grid.Height)
            Using g As Graphics = Graphics.FromImage(Image)
                g.Clear(Color.White)
                ' DrawHeader should paint the same header into any Graphics at the given origin,
                ' here a white bitmap at (0, 0).
                Grid.DrawHeader(g, 0, 0)
            End Using
            Assert.True(Pixels(Image, Header, Ink) > 0)

            Grid.CustomColumnHeaders = False
            Assert.Equal(Size, Grid.HeaderFont.Size)
        End Using
    End Sub

    <Fact>
    Public Sub PaintHeaderCellWrapsWordsIntoTheCaptionRowsAndMarksOverflow()
        Dim Grid As New DataGridEx.DataGridEx
        Dim F As New Font(FontFamily.GenericSansSerif, 10)
        Dim Image As New Bitmap(200, 100)
        Using g As Graphics = Graphics.FromImage(Image)
            ' The bounds are 4 pixels narrower than "Unit Price" on one line and two lines tall,
            ' so the phrase must wrap while the word "Unit" alone still fits.
            Dim Bounds As New Rectangle(0, 0, CInt(g.MeasureString("Unit Price", F).Width) - 4, 2 * F.Height)
            Dim Word As Integer = CInt(g.MeasureString("Unit", F).Width)
            Dim Draw = Function(Rows As Integer, Text As String) As Bitmap
                           Grid.RowsInCaption = Rows
                           g.Clear(Color.White)
                           Grid.PaintHeaderCell(g, Text, F, Brushes.Black, Bounds, 0, 0)
                           Return Image
                       End Function
            Dim Upper As New Rectangle(0, 0, 200, F.Height)
            Dim Lower As New Rectangle(0, F.Height, 200, F.Height)

            Draw(2, "Unit Price")
            Assert.True(Pixels(Image, Upper, Ink) > 0 AndAlso Pixels(Image, Lower, Ink) > 0)
            Draw(1, "Unit")
            Assert.True(Pixels(Image, Upper, Ink) > 0 AndAlso Pixels(Image, Lower, Ink) = 0)
            Dim Full As Integer = Pixels(Image, Upper, Ink)
            Draw(1, "Unit Price")
            Dim Dots As Integer = Pixels(Image, Upper, Ink)
            ' Text that fits in no row must leave less than half the ink of "Unit", that is, an
            ' overflow mark instead of clipped words, and nothing in the lower line.
            Assert.True(Dots > 0 AndAlso Dots < Full \ 2 AndAlso Pixels(Image, Lower, Ink) = 0)

            Grid.RowsInCaption = 2
            ' With two caption rows, the header width for "Total Net Amount" is expected to equal
            ' the wider of "Total" and "Net".
            Assert.Equal(Math.Max(CInt(g.MeasureString("Total", Grid.HeaderFont).Width), CInt(g.MeasureString("Net", Grid.HeaderFont).Width)), Grid.GetHeaderWidth(g, "Total Net Amount"))
        End Using
    End Sub

    <Fact>
    Public Sub PaintsRowNumbersAndRedTextInTheNamedFieldsOfMatchingRows()
        Using Form As New GridForm
            Dim Grid As DataGridEx.DataGridEx = Form.Grid
            Grid.CreateTableStyle(Form.Table)
            ' Amount is (row index + 1) × 100, so Amount > 400 holds for rows 4 and 5 (500 and
            ' 600).
            Grid.RedFontRowCondition = "Amount > 400"
            Grid.RedFontFieldNames = "customer,AMOUNT"
            Dim Image As Bitmap = Render(Grid)
            For Each Row As Integer In Enumerable.Range(0, 6)
                Dim r As Integer = Row
                ' Only columns 1 and 3 (Customer and Amount) turn red in those rows, even though
                ' the field names are given in a different letter case.
                Assert.Equal({False, r >= 4, False, r >= 4}, Enumerable.Range(0, 4).Select(Function(c) Pixels(Image, Grid.GetCellBounds(r, c), Red) > 0))
            Next
            ' This area is the row header to the left of row 2's first cell, where the row number
            ' is drawn.
            Dim Number As New Rectangle(0, Grid.GetCellBounds(2, 0).Top, Grid.GetCellBounds(2, 0).Left, Grid.GetCellBounds(2, 0).Height)
            Assert.True(Pixels(Image, Number, Ink) > 0)
            Grid.ShowRowNumber = False
            Assert.Equal(0, Pixels(Render(Grid), Number, Ink))

            ' A condition that cannot be parsed must paint no red anywhere, and Render must not
            ' throw.
            Grid.RedFontRowCondition = "Amount >"
            Assert.Equal(0, Pixels(Render(Grid), Grid.ClientRectangle, Red))
        End Using
    End Sub

    <Fact>
    Public Sub HitTestsAndMouseOverReportTheCellUnderThePointer()
        Using Form As New GridForm
            Dim Grid As DataGridEx.DataGridEx = Form.Grid
            Dim Cell As Rectangle = Grid.GetCellBounds(3, 1)
            ' Puts the pointer at the centre of cell (3, 1); HitCellTest then reads it from the
            ' pointer position, and the test also expects row 3 to become selected.
            Cursor.Position = Grid.PointToScreen(New Point(Cell.X + Cell.Width \ 2, Cell.Y + Cell.Height \ 2))
            Dim Row, Col As Integer
            Grid.HitCellTest(Row, Col)
            Assert.Equal({3, 1}, {Row, Col})
            Assert.True(Grid.IsSelected(3))

            Dim Hits As New List(Of Point)
            AddHandler Grid.CellHitTest, Sub(s, e) Hits.Add(New Point(e.Row, e.Column))
            AddHandler Grid.MouseOverNotification, Sub(s, e) Hits.Add(New Point(e.Row, e.Column))
            Grid.HitCellTest()
            Grid.MouseOverNotificationEnabled = True
            ' Pumping gives the mouse-over notification time to fire while it is enabled.
            Pump(1500)
            Cursor.Position = Grid.PointToScreen(New Point(Grid.Width - 5, Grid.Height - 5))
            Pump(1500)
            Grid.MouseOverNotificationEnabled = False
            Grid.HitCellTest(Row, Col)
            Grid.HitCellTest()
            ' Exactly three reports are expected, in this order: (3, 1), (3, 1), and then (-1, -1)
            ' once the pointer sits in the grid's bottom-right corner, outside every cell.
            Assert.Equal({New Point(3, 1), New Point(3, 1), New Point(-1, -1)}, Hits)
        End Using
    End Sub

    <Fact>
    Public Sub EnterFollowsTheModeAndNextAutoFollowsTheLastArrow()
        Using Form As New GridForm
            Dim Grid As GridForm.KeyGrid = Form.Grid
            Dim Pressed As New List(Of Keys)
            AddHandler Grid.CellKeyDown, Sub(c, k) Pressed.Add(k)
            Grid.Focus()
            Grid.CurrentCell = New DataGridCell(2, 1)
            ' Pumping after Enter lets the move take effect before the current cell is read.
            Dim Enter = Function() As Point
                            Assert.True(Grid.Press(Keys.Enter))
                            Pump()
                            Return New Point(Grid.CurrentCell.RowNumber, Grid.CurrentCell.ColumnNumber)
                        End Function

            Grid.EnterKeyMode = EnterMode.CellRight
            Assert.Equal(New Point(2, 2), Enter())
            Grid.EnterKeyMode = EnterMode.CellLeft
            Assert.Equal(New Point(2, 1), Enter())
            Grid.EnterKeyMode = EnterMode.RowDown
            Assert.Equal(New Point(3, 1), Enter())
            Grid.EnterKeyMode = EnterMode.RowUp
            Assert.Equal(New Point(2, 1), Enter())
            Grid.EnterKeyMode = EnterMode.NextAuto
            ' No arrow key has been pressed yet, so NextAuto is expected to leave the cell at (2,
            ' 1).
            Assert.Equal(New Point(2, 1), Enter())
            ' The arrow key is not handled (Press returns False) and does not move the cell. It
            ' only switches the mode, here to RowUp, so the next Enter moves from (2, 1) to (1,
            ' 1).
            Assert.False(Grid.Press(Keys.Up))
            Assert.Equal(EnterMode.RowUp, Grid.EnterKeyMode)
            Assert.Equal(New Point(1, 1), Enter())
            Assert.False(Grid.Press(Keys.Right))
            Assert.Equal(New Point(1, 2), Enter())
            ' Seven Enter presses plus two arrow presses make the 9 CellKeyDown reports.
            Assert.Equal(9, Pressed.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CtrlCCopiesTheCurrentCellUnlessNeighbouringRowsAreSelected()
        Using Form As New GridForm
            Dim Grid As GridForm.KeyGrid = Form.Grid
            Grid.CurrentCell = New DataGridCell(2, 1)
            Assert.True(Grid.Press(Keys.Control Or Keys.C))
            ' Row index 2 holds "Customer 3" because NewTable numbers its rows from 1.
            Assert.Equal("Customer 3", Clipboard.GetText())
            Grid.Select(3)
            ' Once row 3, next to the current row 2, is selected, Ctrl+C is expected to go
            ' unhandled.
            Assert.False(Grid.Press(Keys.Control Or Keys.C))
        End Using
    End Sub

End Class
