' Prints the rows of a DataGridEx's view as a paged table, with a caption above, a header row,
' bordered cells and a page footer. State kept between OnPrintPage calls (CurRow, CurCol,
' NextFirstCol, CurrentPageNumber, npp) is reset in OnBeginPrint, so OnBeginPrint has to run
' before the first page. Rows are paged down within one band of columns; once they run out,
' columns that did not fit start a new band from row 0. RunningPrint stops a second run from
' starting while one is active. CellSelectedEventArgs carries a row and column pair for grid
' events.
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Drawing

Namespace DataGridEx
    ''' <summary>
    ''' Event data holding one row index and one column index; the Friend fields let code in the
    ''' same assembly change them after construction.
    ''' </summary>
    Public Class CellSelectedEventArgs
        Inherits EventArgs
        Friend rp, cp As Integer
        Sub New(ByVal r As Integer, ByVal c As Integer)
            MyBase.New()
            rp = r
            cp = c
        End Sub
        ReadOnly Property Row() As Integer
            Get
                Return rp
            End Get
        End Property
        ReadOnly Property Column() As Integer
            Get
                Return cp
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Reads a DataGridEx's table style and colors to lay out each page; it takes the rows from the
    ''' view and the column layout from the style.
    ''' </summary>
    Public Class DataGridPrintDocument
        Inherits PrintDocument

        Private printFont, headerFont As Font
        Private dataGridToPrint As DataGridEx
        Dim objTable As DataTable
        ''' <summary>
        ''' Rows are read in this view's order, so the view's sort and filter decide what is
        ''' printed.
        ''' </summary>
        Dim objView As DataView
        ''' <summary>
        ''' Passed to constraint columns so they can paint their cell for a given row index.
        ''' </summary>
        Dim privCM As CurrencyManager
        Dim privNP As Integer
        Dim privStrQuestion As String

        ReadOnly Property DataTable() As DataTable
            Get
                Return objTable
            End Get
        End Property
        ''' <summary>
        ''' Number of pages printed between questions; zero or less turns the question off.
        ''' </summary>
        Property NumberOfPagesPreviewed() As Integer
            Get
                Return privNP
            End Get

            Set(ByVal Value As Integer)
                privNP = Value
            End Set
        End Property
        Property QuestionAfterNPreviewedPages() As String
            Get
                Return privStrQuestion
            End Get

            Set(ByVal Value As String)
                privStrQuestion = Value
            End Set
        End Property
        ''' <summary>
        ''' objTable is required: it is read here when objView is Nothing, and its TableName picks
        ''' the table style on each page.
        ''' </summary>
        Sub New(ByVal dataGridToPrint As DataGridEx, ByVal objView As DataView, ByVal objTable As DataTable, ByVal privCM As CurrencyManager, ByVal NP As Integer, ByVal Question As String)

            Me.dataGridToPrint = dataGridToPrint

            If objView Is Nothing Then
                Me.objView = objTable.DefaultView
            Else
                Me.objView = objView
            End If
            Me.objTable = objTable
            Me.privCM = privCM
            privNP = NP
            privStrQuestion = Question
        End Sub

        ''' <summary>
        ''' Zero-based; the footer shows it plus one.
        ''' </summary>
        Private CurrentPageNumber As Integer = 0

        Protected Overrides Sub OnBeginPrint(ByVal ev As PrintEventArgs)
            ' Set the starting value for the current row to print.
            MyBase.OnBeginPrint(ev)
            ' Mono's preview starts this document again when it repaints during a question: cancel that.
            If Not RunningPrint Is Nothing Then
                ev.Cancel = True
                Return
            End If
            RunningPrint = ev
            ' Resetting here lets the same document be printed again from the first row, column
            ' and page number.
            CurRow = 0
            CurCol = 0
            CurrentPageNumber = 0
            NextFirstCol = 0
            npp = 0
            ' Get the default font for the dataGrid control.
            headerFont = dataGridToPrint.HeaderFont
            printFont = System.Windows.Forms.Control.DefaultFont
        End Sub

        ''' <summary>
        ''' CurRow is the first row of the next page, CurCol the first column of the current band,
        ''' NextFirstCol the first column that did not fit (0 means none), and npp the pages since
        ''' the last question.
        ''' </summary>
        Private CurRow, CurCol, NextFirstCol, npp As Integer
        ''' <summary>
        ''' Holds the arguments of the active run; Nothing means no run is active.
        ''' </summary>
        Private RunningPrint As PrintEventArgs

        ''' <summary>
        ''' Clearing RunningPrint here lets a later run pass the check in OnBeginPrint.
        ''' </summary>
        Protected Overrides Sub OnEndPrint(ByVal ev As PrintEventArgs)
            MyBase.OnEndPrint(ev)
            ' Only the print that started the run ends it; Mono calls this for no cancelled one.
            If ev Is RunningPrint Then RunningPrint = Nothing
        End Sub

        Protected Overrides Sub OnQueryPageSettings(ByVal ev As QueryPageSettingsEventArgs)
            MyBase.OnQueryPageSettings(ev)
            ' The footer is drawn one row below MarginBounds, inside the bottom margin, so A4
            ' pages get a larger bottom margin to leave room for it. Margins are in hundredths of
            ' an inch, and are set here, before the page's MarginBounds are fixed.
            If ev.PageSettings.PaperSize.PaperName = "A4" Then
                ev.PageSettings.Margins.Bottom = 130
            End If
        End Sub

        ''' <summary>
        ''' Called once per page. It draws the caption, header, rows, header outlines and footer,
        ''' then sets HasMorePages from the saved position.
        ''' </summary>
        Protected Overrides Sub OnPrintPage(ByVal ev As PrintPageEventArgs)
            MyBase.OnPrintPage(ev)
            ' Only this page's header loop may set NextFirstCol, so it stays 0 when every
            ' remaining column fits.
            NextFirstCol = 0

            ' Print each page.
            npp = npp + 1

            Dim i, j, HdHeight, MaxRowCount As Integer
            Dim x, yOffset, measure As Single
            Dim y, xBound As Integer

            Dim PrintPen, HeaderPen As Pen
            Dim HeaderBrush, PrintBrush As SolidBrush
            Dim rect, ColHeadingRect, CellRect As Rectangle
            Dim ColHeadingTextRect As RectangleF
            Dim CellTextRect As RectangleF
            Dim bounds As RectangleF
            Dim strFormat As StringFormat
            Dim tbs As DataGridTableStyle
            Dim CurrentRowHeight As Integer
            CurrentRowHeight = 0

            x = ev.MarginBounds.Left
            yOffset = ev.MarginBounds.Top

            ' Use the default font for measurements.
            measure = ev.MarginBounds.Height / printFont.GetHeight(ev.Graphics)

            ' Obtain the table style object used to format the table to print.
            tbs = dataGridToPrint.TableStyles(objTable.TableName)

            If tbs Is Nothing Then
                ' When the grid has no style under the table's name, one is built from the table
                ' itself.
                tbs = dataGridToPrint.CreateTableStyle(objTable)
            End If

            CurrentRowHeight = tbs.PreferredRowHeight

            If Not dataGridToPrint.CustomColumnHeaders Then
                HdHeight = CurrentRowHeight
            Else
                HdHeight = dataGridToPrint.CustomColumnHeaderHeight
            End If

            ' Rows that fit below the header. For example, a margin height of 900 with rows and
            ' header both 20 gives 45 - 1 = 44 rows. PreferredRowHeight must be above zero, or the
            ' integer division throws.
            MaxRowCount = ev.MarginBounds.Height \ CurrentRowHeight - HdHeight \ CurrentRowHeight

            ' Set up the Printing instruments
            ' Print the table grid lines and set the background, text, and pens.
            y = yOffset
            xBound = x
            PrintPen = New Pen(dataGridToPrint.GridLineColor)
            HeaderPen = New Pen(dataGridToPrint.HeaderForeColor)
            HeaderBrush = New SolidBrush(dataGridToPrint.HeaderBackColor)
            PrintBrush = New SolidBrush(dataGridToPrint.HeaderForeColor)
            strFormat = New StringFormat()
            strFormat.Alignment = StringAlignment.Center
            ' Caption string
            bounds = New RectangleF(0, yOffset - 60, ev.PageBounds.Width, yOffset - 20)
            Dim textFont As New Font("楷体_GB2312", 23)
            ev.Graphics.DrawString(dataGridToPrint.CaptionText, textFont, Brushes.Black, bounds, strFormat)
            ' draw Header

            For j = CurCol To tbs.GridColumnStyles.Count - 1
                ' A column whose right edge would reach MarginBounds.Right goes to the next band,
                ' but the band's first column is always drawn so each band makes progress. For
                ' example, with Left 100, Right 750 and widths 300, 300, 100: columns 0 and 1 end
                ' at 700, and column 2 would end at 800, so NextFirstCol becomes 2.
                If xBound + tbs.GridColumnStyles(j).Width >= ev.MarginBounds.Right And j <> CurCol Then
                    NextFirstCol = j
                    Exit For
                End If
                ' Width is used as a Boolean: zero-width columns are skipped and do not move
                ' xBound.
                If tbs.GridColumnStyles(j).Width Then
                    ColHeadingRect = New Rectangle(xBound, y, tbs.GridColumnStyles(j).Width, HdHeight)
                    ColHeadingTextRect = New RectangleF(xBound, y + 1, ColHeadingRect.Width, ColHeadingRect.Height)
                    ev.Graphics.FillRectangle(HeaderBrush, ColHeadingRect)
                    If Not dataGridToPrint.CustomColumnHeaders Then
                        ev.Graphics.DrawString(tbs.GridColumnStyles(j).HeaderText, headerFont, PrintBrush, ColHeadingTextRect)
                    Else
                        ' Custom headers are painted by the grid's own routine at the custom
                        ' header font.
                        dataGridToPrint.PaintHeaderCell(ev.Graphics, tbs.GridColumnStyles(j).HeaderText, dataGridToPrint.CustomColumnHeaderFont, PrintBrush, ColHeadingRect, 0, 0)
                    End If
                    xBound = xBound + tbs.GridColumnStyles(j).Width
                End If
            Next

            'draw Body
            y = y + HdHeight

            ' Starts at CurRow and prints at most MaxRowCount rows, stopping early at the end of
            ' the view.
            For i = CurRow To MaxRowCount + CurRow - 1
                If i >= objView.Count Then
                    Exit For
                End If
                xBound = x

                For j = CurCol To tbs.GridColumnStyles.Count - 1
                    ' The same fit test as the header loop keeps body columns under their headers;
                    ' only the header loop records NextFirstCol.
                    If xBound + tbs.GridColumnStyles(j).Width >= ev.MarginBounds.Right And j <> CurCol Then
                        Exit For
                    End If
                    If tbs.GridColumnStyles(j).Width Then
                        CellRect = New Rectangle(xBound, y, tbs.GridColumnStyles(j).Width, CurrentRowHeight)
                        CellTextRect = New RectangleF(xBound, y + 1, CellRect.Width, CellRect.Height)
                        If TypeOf tbs.GridColumnStyles(j) Is IDataGridColumnConstraintEx Then
                            Dim ConstraintColumn As IDataGridColumnConstraintEx = CType(tbs.GridColumnStyles(j), IDataGridColumnConstraintEx)
                            ' Constraint columns paint the cell themselves from the currency
                            ' manager and row index; the border is drawn afterwards so it stays on
                            ' top.
                            ConstraintColumn.CellPaint(ev.Graphics, CellRect, privCM, i, Brushes.White, Brushes.Black, False)
                            ev.Graphics.DrawRectangle(PrintPen, CellRect)
                        Else
                            ev.Graphics.DrawRectangle(PrintPen, CellRect)
                            ' Plain columns get their border first, then the view field named by
                            ' MappingName as text.
                            ev.Graphics.DrawString(objView(i)(tbs.GridColumnStyles(j).MappingName).ToString(), printFont, Brushes.Black, CellTextRect)
                        End If
                        xBound = xBound + tbs.GridColumnStyles(j).Width
                    End If
                Next j
                y = y + CurrentRowHeight
            Next i

            ' Draws Grid Lines
            y = yOffset
            xBound = x
            ' Redraws black outlines over the filled header cells, using the same fit test.
            For j = CurCol To tbs.GridColumnStyles.Count - 1
                If xBound + tbs.GridColumnStyles(j).Width >= ev.MarginBounds.Right And j <> CurCol Then
                    Exit For
                End If
                If tbs.GridColumnStyles(j).Width Then
                    rect = New Rectangle(xBound, y, tbs.GridColumnStyles(j).Width, HdHeight)
                    ev.Graphics.DrawRectangle(Pens.Black, rect)
                    xBound = xBound + tbs.GridColumnStyles(j).Width
                End If
            Next

            ' i is now the next unprinted row: MaxRowCount + CurRow when the page filled, or
            ' objView.Count when the view ran out.
            CurRow = i

            ' Column bands split with the same test as the header loop, each one starting over.
            Dim Bands As Integer = 1
            Dim BandStart As Integer = 0
            xBound = x
            For j = 0 To tbs.GridColumnStyles.Count - 1
                ' With the widths from the header example, column 2 opens a second band, so Bands
                ' is 2.
                If xBound + tbs.GridColumnStyles(j).Width >= ev.MarginBounds.Right And j <> BandStart Then
                    Bands = Bands + 1
                    BandStart = j
                    xBound = x
                End If
                xBound = xBound + tbs.GridColumnStyles(j).Width
            Next

            ' The footer sits one row below MarginBounds.Bottom and is right-aligned.
            bounds = New RectangleF(ev.MarginBounds.Left, ev.MarginBounds.Top + ev.MarginBounds.Height + CurrentRowHeight, ev.MarginBounds.Width, CurrentRowHeight)
            textFont.Dispose()
            textFont = New Font("宋体", 10)
            strFormat.Alignment = StringAlignment.Far
            ' The total is the ceiling of rows per page, times the column bands. For example, 100
            ' rows at 43 per page give Fix(99/43) + 1 = 3 pages a band. An empty view still gives 1.
            ev.Graphics.DrawString("第 " & (CurrentPageNumber + 1).ToString() & " 页/共 " & ((Fix((objView.Count - 1) / MaxRowCount) + 1) * Bands).ToString() & " 页", textFont, Brushes.Black, bounds, strFormat)

            ' Clean up the instruments.
            PrintPen.Dispose()
            HeaderPen.Dispose()
            HeaderBrush.Dispose()
            PrintBrush.Dispose()
            textFont.Dispose()
            strFormat.Dispose()

            ' npp counts pages since the last question. If privNP is zero or less (Print passes
            ' -1), no question is asked.
            If privNP > 0 AndAlso npp >= privNP Then
                ' Answering No ends the job after this page.
                If MessageBox.Show(privStrQuestion, "打印", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                    ev.HasMorePages = False
                    Exit Sub
                End If
                ' Restarts the count for the next block of privNP pages.
                npp = npp - privNP
                ' Processes pending window messages, such as repaints left by the closed message
                ' box, before the next page is drawn.
                Application.DoEvents()
            End If

            ' More rows continue the same band; no rows and no leftover columns end the job;
            ' otherwise the user is asked whether to go on with the columns that did not fit.
            If CurRow < objView.Count Then
                ev.HasMorePages = True
                CurrentPageNumber = CurrentPageNumber + 1
            ElseIf NextFirstCol = 0 Then
                ev.HasMorePages = False
            Else
                If MessageBox.Show("打印宽度大于页面宽度,自动分页继续打印吗?", "打印", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                    ev.HasMorePages = False
                    Exit Sub
                End If
                ' The next band starts again from the first row at the first column that did not
                ' fit.
                CurRow = 0
                CurCol = NextFirstCol
                ev.HasMorePages = True
                CurrentPageNumber = CurrentPageNumber + 1
            End If

            Return
        End Sub

    End Class
End Namespace
