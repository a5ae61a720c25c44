Imports LordeVia.DataGridEx

Public Class PrintingTests

    ' A column that paints its cells itself, as DataGridPrintDocument asks of such columns.
    Private Class RecordingColumn
        Inherits DataGridTextBoxColumn
        Implements IDataGridColumnConstraintEx
        ''' <summary>
        ''' Row numbers in the order CellPaint was called for them, so a test can see which rows
        ''' were printed and how often.
        ''' </summary>
        Friend Rows As New List(Of Integer)
        ''' <summary>
        ''' Records the row and draws nothing; the print document calls this instead of painting the
        ''' cell itself.
        ''' </summary>
        Public Sub CellPaint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean) Implements IDataGridColumnConstraintEx.CellPaint
            Rows.Add(rowNum)
        End Sub
    End Class

    ''' <summary>
    ''' Removes the second column style of a new table style and appends a RecordingColumn bound to
    ''' Customer at the given width.
    ''' </summary>
    Private Shared Function Recorded(ByVal Form As GridForm, ByVal Width As Integer) As RecordingColumn
        Dim Style As DataGridTableStyle = Form.Grid.CreateTableStyle(Form.Table)
        Dim Column As New RecordingColumn With {.MappingName = "Customer", .Width = Width}
        Style.GridColumnStyles.RemoveAt(1)
        Style.GridColumnStyles.Add(Column)
        Return Column
    End Function

    ''' <summary>
    ''' Prints into a preview controller, so no printer is used, and returns the number of pages the
    ''' run produced.
    ''' </summary>
    Private Shared Function Pages(ByVal Document As DataGridPrintDocument) As Integer
        Dim Controller As New Printing.PreviewPrintController
        Document.PrintController = Controller
        Document.Print()
        Return Controller.GetPreviewPageInfo().Length
    End Function

    <Fact>
    Public Sub PrintsEveryRowOncePageByPageThroughTheColumnThatPaintsItself()
        Using Form As New GridForm(120)
            Dim Column As RecordingColumn = Recorded(Form, 100)
            Dim Document As New DataGridPrintDocument(Form.Grid, Nothing, Form.Table, Form.Manager, 100, "")
            Dim Starts As New List(Of Integer)
            Dim Bottom As Integer
            ' Each page notes how many rows were painted when it began, so Starts(1) is the number
            ' of rows on the first page.
            AddHandler Document.PrintPage, Sub(s, e)
                                               Starts.Add(Column.Rows.Count)
                                               Bottom = e.PageBounds.Bottom - e.MarginBounds.Bottom
                                           End Sub
            Dim Count As Integer = Pages(Document)
            Assert.Equal(Enumerable.Range(0, 120), Column.Rows)
            Assert.True(Count > 1)
            ' With n rows on a full page, 120 rows need the ceiling of 120 / n pages; for n = 50
            ' that is 3.
            Assert.Equal(CInt(Math.Ceiling(120 / Starts(1))), Count)
            ' The printer's A4 pages keep room below the rows for the footer.
            Assert.Equal(130, Bottom)

            ' A second print of the same document must start again at row 0 with the same page
            ' count, so per-run state is reset at each print.
            Column.Rows.Clear()
            Assert.Equal(Count, Pages(Document))
            Assert.Equal(Enumerable.Range(0, 120), Column.Rows)
        End Using
    End Sub

    <Fact>
    Public Sub AWideTableGoesOnInAColumnBandOnlyWhenTheUserSaysYesAndStartsAgainAtColumnOne()
        Using Form As New GridForm(3)
            Dim Column As RecordingColumn = Recorded(Form, 300)
            ' Widening every column to 300 makes the table too wide for one page, so further
            ' columns fall into another band.
            For Each Style As DataGridColumnStyle In Form.Grid.TableStyles(0).GridColumnStyles
                Style.Width = 300
            Next
            Dim Document As New DataGridPrintDocument(Form.Grid, Nothing, Form.Table, Form.Manager, 100, "")
            ' Accepting the prompt prints the second band as a second page, and each of the three
            ' rows is painted there once.
            Answer(AddressOf Accept)
            Assert.Equal(2, Pages(Document))
            Assert.Equal({0, 1, 2}, Column.Rows)
            Column.Rows.Clear()
            ' Declining ends after the first band; the recording column, appended last, lies in
            ' the later band, so none of its rows are painted.
            Answer(AddressOf Cancel)
            Assert.Equal(1, Pages(Document))
            Assert.Empty(Column.Rows)
        End Using
    End Sub

    <Fact>
    Public Sub AsksAfterEveryNPagesAndStopsOnNo()
        Using Form As New GridForm(200)
            Dim Asked As String = Nothing
            ' With 200 rows and a prompt after every 2 pages, answering no at the first prompt
            ' leaves exactly 2 pages; the prompt's caption is checked too.
            Dim Document As New DataGridPrintDocument(Form.Grid, Nothing, Form.Table, Form.Manager, 2, "继续?")
            Answer(Sub(f)
                       Asked = f.Text
                       Cancel(f)
                   End Sub)
            Assert.Equal(2, Pages(Document))
            Assert.Equal("打印", Asked)
        End Using
    End Sub

    <Fact>
    Public Sub APrintBegunWhileTheSameDocumentAsksIsCancelledAndTheRunningOneFinishes()
        Using Form As New GridForm(60)
            ' A prompt after every page means it opens as soon as page 1 is done, and the nested
            ' Print below runs while that prompt waits.
            Dim Document As New DataGridPrintDocument(Form.Grid, Nothing, Form.Table, Form.Manager, 1, "继续?")
            Dim Printed, Inner As Integer
            AddHandler Document.PrintPage, Sub(s, e) Printed += 1
            Answer(Sub(f)
                       ' Mono's preview control prints its document again when it repaints.
                       Using Answer(AddressOf Cancel)
                           ' Printed is 1 from the outer run at this point, so Inner counts only
                           ' pages of the nested run; 0 shows it was cancelled before printing.
                           Document.Print()
                           Inner = Printed - 1
                       End Using
                       ' The outer prompt and any later ones are accepted, so the outer run goes
                       ' on and ends with 2 pages in all.
                       Answer(AddressOf Accept)
                       Accept(f)
                   End Sub)
            Assert.Equal(2, Pages(Document))
            Assert.Equal(0, Inner)
        End Using
    End Sub

    <Fact>
    Public Sub PageSetupIsKeptForPrintAndPreview()
        Using Form As New GridForm
            Dim Grid As DataGridEx.DataGridEx = Form.Grid
            Answer(AddressOf Accept)
            ' With the page setup dialog accepted, PageSettings must be kept on the grid; the
            ' landscape flag set next must reach the preview's document.
            Grid.PageSetup()
            Assert.NotNull(Grid.PageSettings)
            Grid.PageSettings.Landscape = True

            Dim Shown As TablePrintPreviewDialog = Nothing
            Answer(Sub(f)
                       Shown = CType(f, TablePrintPreviewDialog)
                       f.Close()
                   End Sub)
            Grid.PrintPreview(Nothing, Form.Table, Form.Manager, 10, "继续?")
            Assert.Same(Form.Table, Shown.TableDocument.DataTable)
            Assert.True(Shown.TableDocument.DefaultPageSettings.Landscape)

            ' A finished print shows up as one more file in the PDF folder under the user profile;
            ' the cancelled print must add none.
            Dim Folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
            Dim Printed = Function() If(IO.Directory.Exists(Folder), IO.Directory.GetFiles(Folder).Length, 0)
            Dim Before As Integer = Printed()
            Answer(AddressOf Cancel)
            Grid.Print(Nothing, Form.Table, Form.Manager)
            Answer(AddressOf Accept)
            Grid.Print(Nothing, Form.Table, Form.Manager)
            ' The print ends outside this call, so messages are pumped for up to 20 seconds until
            ' the file count changes.
            Dim Until As Date = Now.AddSeconds(20)
            Do While Now < Until AndAlso Printed() = Before
                Pump(200)
            Loop
            Assert.Equal(Before + 1, Printed())
        End Using
    End Sub

End Class
