Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Windows.Forms.Design
Imports System.ComponentModel


Namespace DataGridEx
  Public Class DataGridEx
    Inherits DataGrid


    Public Delegate Sub CellDelegate(ByVal sender As Object, ByVal e As CellSelectedEventArgs)
    Public Delegate Sub CellKeyDownEventHandler(ByVal Cell As DataGridCell, ByVal e As System.Windows.Forms.Keys)

    Public Event CellSelected As CellDelegate
    Public Event CellKeyDown As CellKeyDownEventHandler
    Public Event CellHitTest As CellDelegate

    Public Event MouseOverNotification As CellDelegate

    Protected WithEvents objTimer As System.Windows.Forms.Timer


    Protected protCustomColumnsHeaders As Boolean = False
    ''' <summary>
    ''' Taken from the base header font when the control is created.
    ''' </summary>
    Protected protColumnHeaderFont As Font = HeaderFont
    Protected protNRowsInCaption As Integer = 1

    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_SYSKEYDOWN As Integer = &H104

    Private MouseNotif As Boolean = False

    ''' <summary>
    ''' One instance is reused for every notification, so handlers see its values change later. It
    ''' starts at -1, -1, so an initial poll outside the cells raises nothing.
    ''' </summary>
    Private csea As New CellSelectedEventArgs(-1, -1)

    Private components As IContainer

    Private storedPageSettings As PageSettings

    Private _SelMode As GridSelection = GridSelection.Row
    Private _EnterKeyMode As EnterMode = EnterMode.None
    Private _EnterKeyAuto As Boolean = False
    Private _ShowRowNumber As Boolean = True
    Private _RedFontFieldNames As String
    Private _RedFontRowCondition As String


    Public Sub New()
      MyBase.New()
      InitializeComponent()
      objTimer.Interval = 1000
      objTimer.Enabled = False

      Me.SelectionBackColor = System.Drawing.Color.LightBlue
    End Sub

    'Required by the Windows Form Designer
    Private Sub InitializeComponent()
      ' NOTE: The following procedure is required by the Windows Form Designer
      ' It can be modified using the Windows Form Designer.  
      ' Do not modify it using the code editor.
      Me.components = New System.ComponentModel.Container()
      Me.objTimer = New System.Windows.Forms.Timer(Me.components)
      CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.objTimer.Interval = 1000
      CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#Region " Extended Properties "

    'Properties to allow a multiple rows column header
    Public Property RowsInCaption() As Integer
      Get
        Return protNRowsInCaption
      End Get
      Set(ByVal Value As Integer)
        ' Zero or negative values are ignored, so PaintHeaderCell always gets at least one row.
        If Value > 0 Then
          protNRowsInCaption = Value
          If protCustomColumnsHeaders = True Then
            'Change header font and increase row height based on nrows in caption
            HeaderFont = New Font(protColumnHeaderFont.Name, protNRowsInCaption * protColumnHeaderFont.Size, FontStyle.Regular, GraphicsUnit.Point)
          End If
        End If
      End Set
    End Property

    'Property to allow the use of columns caption with more than 1 row
    Public Property CustomColumnHeaders() As Boolean
      Get
        Return protCustomColumnsHeaders
      End Get
      Set(ByVal Value As Boolean)
        If Value = True Then
          Me.CaptionVisible = False
          Me.ColumnHeadersVisible = True
          'Change header font and increase row height based on nrows in caption
          HeaderFont = New Font(protColumnHeaderFont.Name, protNRowsInCaption * protColumnHeaderFont.Size, FontStyle.Regular, GraphicsUnit.Point)
        Else
          HeaderFont = protColumnHeaderFont
        End If
        protCustomColumnsHeaders = Value
      End Set
    End Property

    'Returns the first row height
    Public ReadOnly Property CustomColumnHeaderHeight() As Integer
      Get
        ' With custom headers this is the height of the enlarged font, covering all caption rows.
        Return Me.HeaderFont.Height
      End Get
    End Property


    'Property to store the columns caption font
    Public Property CustomColumnHeaderFont() As Font
      Get
        Return protColumnHeaderFont
      End Get
      Set(ByVal Value As Font)
        protColumnHeaderFont = Value
        If protCustomColumnsHeaders = True Then
          'Change header font and increase row height based on nrows in caption
          HeaderFont = New Font(protColumnHeaderFont.Name, protNRowsInCaption * protColumnHeaderFont.Size, FontStyle.Regular, GraphicsUnit.Point)
        End If
      End Set
    End Property


    Public Property SelectionMode() As GridSelection
      Get
        Return _SelMode
      End Get
      Set(ByVal Value As GridSelection)
        _SelMode = Value
      End Set
    End Property

    Public Property EnterKeyMode() As EnterMode
      Get
        Return _EnterKeyMode
      End Get
      Set(ByVal Value As EnterMode)
        _EnterKeyMode = Value
        ' _EnterKeyMode changes as arrows are pressed, so auto mode is remembered in this separate
        ' flag.
        If Value = EnterMode.NextAuto Then
          _EnterKeyAuto = True
        Else
          _EnterKeyAuto = False
        End If
      End Set
    End Property

    Public Property ShowRowNumber() As Boolean
      Get
        Return _ShowRowNumber
      End Get
      Set(ByVal Value As Boolean)
        _ShowRowNumber = Value
        Refresh()
      End Set
    End Property

    Public Property RedFontFieldNames() As String
      Get
        Return _RedFontFieldNames
      End Get
      Set(ByVal Value As String)
        _RedFontFieldNames = Value
        Refresh()
      End Set
    End Property

    Public Property RedFontRowCondition() As String
      Get
        Return _RedFontRowCondition
      End Get
      Set(ByVal Value As String)
        _RedFontRowCondition = Value
        Refresh()
      End Set
    End Property

#End Region

    ' Property used to temporarily store PageSettings from one print job to use in the next.
    Public Property PageSettings() As System.Drawing.Printing.PageSettings
      Get
        Return Me.storedPageSettings
      End Get
      Set(ByVal Value As System.Drawing.Printing.PageSettings)
        Me.storedPageSettings = Value
      End Set
    End Property

#Region " Code to force events when clicking outside the client region "
    Public Sub HitCellTest(ByRef Row As Integer, ByRef Col As Integer)
      Dim ht As DataGrid.HitTestInfo = Me.HitTest(Me.PointToClient(Control.MousePosition))
      Row = ht.Row
      Col = ht.Column
      ' Returns the raw hit values, negative when outside the cells, and raises no event.
      If ht.Row >= 0 And ht.Column >= 0 AndAlso _SelMode = GridSelection.Row Then
        Me.Select(ht.Row)
      End If
    End Sub

    Public Sub HitCellTest()
      ' Just update the selected cell with the cell under the mouse pointer
      Dim ht As DataGrid.HitTestInfo = Me.HitTest(Me.PointToClient(Control.MousePosition))
      If ht.Row >= 0 And ht.Column >= 0 Then
        If _SelMode = GridSelection.Row Then
          Me.Select(ht.Row)
        End If
        ' Raised only when the pointer is over a cell.
        RaiseEvent CellHitTest(Me, New CellSelectedEventArgs(ht.Row, ht.Column))
      End If
    End Sub

    Private m_CurRow As Integer

    Private Sub DataGridEx_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CurrentCellChanged
      Try
        If _SelMode = GridSelection.Row Then
          ' m_CurRow starts at 0. Select is repeated even when the row is unchanged, so the whole
          ' row stays highlighted.
          If m_CurRow <> Me.CurrentCell.RowNumber Then
            Me.UnSelect(m_CurRow)
            m_CurRow = Me.CurrentCell.RowNumber
          End If
          Me.Select(m_CurRow)
        End If

        RaiseEvent CellSelected(Me, New CellSelectedEventArgs(Me.CurrentCell.RowNumber, Me.CurrentCell.ColumnNumber))

      Catch ex As Exception
        'Ignore errors, the current cell can not change when there is a new empty row
      End Try

    End Sub
#End Region


    Public Sub SetColumnSize(ByVal Table As DataTable, ByVal Column As Integer, ByVal ColumnSize As Integer)
      Dim ts As DataGridTableStyle = GetTblStyle(Table)
      ' An unknown index or column name is ignored silently.
      Try
        ts.GridColumnStyles(Column).Width = ColumnSize
      Catch ex As Exception
      End Try
    End Sub

    Public Sub SetColumnSize(ByVal Table As DataTable, ByVal ColumnName As String, ByVal ColumnSize As Integer)
      Dim ts As DataGridTableStyle = GetTblStyle(Table)
      Try
        ts.GridColumnStyles(ColumnName).Width = ColumnSize
      Catch ex As Exception
      End Try
    End Sub

    Public Sub SetColumnName(ByVal Table As DataTable, ByVal Column As Integer, ByVal HeaderText As String)
      Dim ts As DataGridTableStyle = GetTblStyle(Table)
      Try
        ts.GridColumnStyles(Column).HeaderText = HeaderText
      Catch ex As Exception
      End Try
    End Sub

    Public Sub SetColumnName(ByVal Table As DataTable, ByVal ColumnName As String, ByVal HeaderText As String)
      Dim ts As DataGridTableStyle = GetTblStyle(Table)
      Try
        ts.GridColumnStyles(ColumnName).HeaderText = HeaderText
      Catch ex As Exception
      End Try
    End Sub

    Public Function GetTblStyle(ByVal Table As DataTable) As DataGridTableStyle
      Dim ts As DataGridTableStyle = Me.TableStyles(Table.TableName)
      'If there's not a gridtablestyle already in existence, create it
      If ts Is Nothing Then
        ts = CreateTableStyle(Table)
        ' After CreateTableStyle this check always finds the style, because CreateTableStyle
        ' already added it.
        If Not MyBase.TableStyles.Contains(ts) Then
          MyBase.TableStyles.Add(ts)
        End If
      End If
      Return ts
    End Function

    Public Sub AdjustColumnWidths(ByVal Table As DataTable)
      ' Titles first: the content pass keeps the larger of the two widths, so the header width
      ' acts as the minimum.
      AdjustColumnWidthToTitles(Table)
      For i As Integer = 0 To Table.Columns.Count - 1
        AdjustColumnToOptimumSize(Table, i)
      Next
    End Sub

    Public Sub AdjustColumnWidthToTitles(ByVal Table As DataTable)
      Dim ts As DataGridTableStyle = GetTblStyle(Table)
      Dim gs As DataGridColumnStyle
      Dim g As Graphics = Me.CreateGraphics()
      Dim F As Font = protColumnHeaderFont

      For Each gs In ts.GridColumnStyles
        ' Columns with zero width are hidden and stay hidden.
        If gs.Width > 0 Then
          If Me.CustomColumnHeaders Then
            ' Custom headers need only the widest word, not the whole caption.
            gs.Width = Me.GetHeaderWidth(g, gs.HeaderText) + 15
          Else
            gs.Width = CInt(g.MeasureString(gs.HeaderText, F).Width + 15)
          End If
        End If
      Next
      'recursos que debemos liberar, si no los liberamos hay riesgo de reventar el pc
      g.Dispose()
    End Sub

    Private Sub AdjustColumnToOptimumSize(ByVal Table As DataTable, ByVal ColumnNumber As Integer)
      Try
        'get current tablestyle, based on DataGridTable name- create one if neccy
        Dim ts As DataGridTableStyle
        Dim dt As DataTable
        If Table IsNot Nothing Then
          dt = Table
        ElseIf TypeOf DataSource Is DataTable Then
          dt = CType(DataSource, DataTable)
        ElseIf TypeOf DataSource Is DataView Then
          dt = CType(DataSource, DataView).Table
        Else
          'if a DataTable and DataView aren't bound then skip the event
          Exit Sub
        End If

        'find the table style
        For Each ts In TableStyles
          If ts.MappingName = dt.TableName Then
            Exit For
          End If
        Next ts

        ' The For Each variable keeps the last style when no mapping name matches, so clear it
        ' here.
        If ts IsNot Nothing AndAlso ts.MappingName <> dt.TableName Then
          ts = Nothing
        End If

        'if we didn't find one then create one
        If ts Is Nothing Then
          ts = CreateTableStyle(dt)
        End If

        'the ts is now the tablestyle for current cell we're on
        'make sure there's a width for this column style (if width = 0, don't change it, if it's < 0 then whoa!)
        If ts.GridColumnStyles(dt.Columns(ColumnNumber).ColumnName).Width <= 0 Then Exit Sub

        'looks good, not calculate the column width
        Dim width As Integer = 0, Row As Integer
        Dim Fnt As Font = Me.Font
        Dim Graph As Graphics = CreateGraphics()
        Dim bIsDateTime As Boolean = (dt.Columns(ColumnNumber).DataType Is GetType(DateTime))

        If dt.Rows.Count > 0 Then
          Dim MaxWidthRow As Integer = 0, s As String
          For Row = 0 To dt.Rows.Count - 1
            s = dt.Rows(Row).Item(ColumnNumber).ToString()
            ' The midnight time suffix is dropped only when choosing the longest row.
            If bIsDateTime And Len(s) > 8 Then
              ' Lo mas probable es que las fechas ocupen menos si las visualizamos sin los 8 últimos caracteres " 0:00:00"
              If s.Substring(s.Length - 8, 8) = " 0:00:00" Then s = s.Substring(0, s.Length - 8)
            End If

            If (s.Length > width) Then
              MaxWidthRow = Row
              width = s.Length
            End If
          Next
          ' Only the longest string by character count is measured in pixels.
          width = CInt(Graph.MeasureString(dt.Rows(MaxWidthRow).Item(ColumnNumber).ToString(), Fnt).Width)
          ' Never shrinks a column below its current width.
          width = Math.Max(width, ts.GridColumnStyles(dt.Columns(ColumnNumber).ColumnName).Width)
          width += 15   ' Ajuste por seguridad
          ts.GridColumnStyles(dt.Columns(ColumnNumber).ColumnName).Width = width
        End If

        'destroy the graphics thing
        Graph.Dispose()

      Catch ex As Exception
        Exit Sub
      End Try
    End Sub

    Public Function CreateTableStyle(ByVal Table As DataTable) As DataGridTableStyle
      Dim ts As New DataGridTableStyle()
      ts.MappingName = Table.TableName
      'iterate through the columns and adjust the width of each one
      Dim Col As Integer

      For Col = 0 To Table.Columns.Count - 1
        ' Boolean columns get a checkbox style, all others a text box. Header text starts as the
        ' column name.
        If Table.Columns(Col).DataType Is GetType(Boolean) Then
          'Add a boolean checkbox style column
          Dim cs As New DataGridBoolColumnEx
          cs.MappingName = Table.Columns(Col).ColumnName
          cs.HeaderText = Table.Columns(Col).ColumnName
          ts.GridColumnStyles.Add(cs)
        Else
          'this is a textbox column
          Dim cs As New DataGridTextBoxColumnEx()
          cs.TextBox.BackColor = Color.LightBlue
          cs.MappingName = Table.Columns(Col).ColumnName
          cs.HeaderText = Table.Columns(Col).ColumnName
          ts.GridColumnStyles.Add(cs)
        End If
      Next

      ts.SelectionBackColor = Color.LightBlue
      ' Existing styles are cleared, so the grid only ever holds one table style. Styling a second
      ' table drops the first table's widths and captions.
      MyBase.TableStyles.Clear()
      MyBase.TableStyles.Add(ts)
      Return ts
    End Function


#Region " Code to force notification by mouse events "

    ''' <summary>
    ''' Polls the mouse each second. The event fires only when the cell changes, and leaving the
    ''' cells reports -1, -1 once.
    ''' </summary>
    Private Sub objTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles objTimer.Tick
      Dim ht As DataGrid.HitTestInfo = Me.HitTest(Me.PointToClient(Control.MousePosition))
      Dim rowp, colp As Integer
      If ht.Row >= 0 And ht.Column >= 0 And ht.Type = DataGrid.HitTestType.Cell Then
        rowp = ht.Row
        colp = ht.Column
      Else
        rowp = -1
        colp = -1
      End If
      If (csea.rp <> rowp) Or (csea.cp <> colp) Then
        csea.rp = rowp
        csea.cp = colp
        RaiseEvent MouseOverNotification(Me, csea)
      End If
    End Sub

    Private Sub DataGridEx_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
      If MouseNotif = True Then
        ' When notification is on, the timer stops while the grid is hidden.
        objTimer.Enabled = Me.Visible
      End If
    End Sub

    Public Property MouseOverNotificationEnabled() As Boolean
      Get
        Return MouseNotif
      End Get
      Set(ByVal Value As Boolean)
        If Me.DesignMode Then
          ' The timer is never started in the designer.
          Value = False
        End If
        MouseNotif = Value
        objTimer.Enabled = Value
      End Set
    End Property
#End Region

#Region " Code to manage printing using an extended Class to control page layout "
    ' this class displays a Page Setup dialog to the user which in turn allows the user to control printing options and margins.
    Public Sub PageSetup()
      Try

        ' Create dialog.
        Dim psd As New PageSetupDialog()

        ' If there are no stored PageSettings in memory then create a new PageSettings object
        If Me.storedPageSettings Is Nothing Then
          Me.storedPageSettings = New PageSettings()
        End If

        ' associate the local object with the dialog
        psd.PageSettings = Me.storedPageSettings

        ' Show the dialog, it works directly on the stored PageSettings.
        psd.ShowDialog()


      Catch ex As Exception

        ' The original error is kept as InnerException.
        Throw New Exception("页面设置发生错误!!!", ex)

      End Try

    End Sub

    ' this code uses the PrintDocument extended class DataGridPrintDocument
    ' to control the printing of the table.
    ' this class displays a Print Dialog to the user which in turn allows the user to choose options and source
    Public Sub Print(ByVal objView As DataView, ByVal objTable As DataTable, ByVal cm As CurrencyManager)

      Try

        ' Create DataGridPrintDocument from current grid.
        Dim pd As New DataGridPrintDocument(Me, objView, objTable, cm, -1, Nothing)

        ' Applies the settings chosen in PageSetup, if it was used.
        If Not Me.storedPageSettings Is Nothing Then pd.DefaultPageSettings = Me.storedPageSettings

        ' Create a new print dialog
        Dim dialog As New PrintDialog()

        ' Associate print dialog PrintDocument with print doc
        dialog.Document = pd

        ' Display print dialog and if the user clicks Ok from the print dialog
        ' then print the document

        Dim result As DialogResult = dialog.ShowDialog()

        If result = DialogResult.OK Then
          pd.Print()
        End If


      Catch ex As Exception

        Throw New Exception("打印表格时发生错误!!!", ex)

      End Try

    End Sub

    ' this code uses the extended PrintDocument DataGridPrintDocument class
    ' to generate a print preview window for the grid. Advanced preview features, include the ability to 
    ' view more than one page at a time.
    Public Sub PrintPreview(ByVal objView As DataView, ByVal objTable As DataTable, ByVal cm As CurrencyManager, ByVal NP As Integer, ByVal Question As String)

      Try

        ' Create DataGridPrintDocument from current grid.
        Dim pd As New DataGridPrintDocument(Me, objView, objTable, cm, NP, Question)
        If Not Me.storedPageSettings Is Nothing Then pd.DefaultPageSettings = Me.storedPageSettings

        ' create an extended object of the PrintPreview Dialog
        Dim PPD As New TablePrintPreviewDialog

        ' associate the DataGridPrintDocument with the dialog
        PPD.TableDocument = pd

        ' Maximize it on the screen and give the user the chance to print form there.
        PPD.WindowState = FormWindowState.Maximized
        PPD.ShowDialog()
        PPD.Dispose()

      Catch ex As Exception

        Throw New Exception("打印预览时发生错误!!!", ex)

      End Try

    End Sub

#End Region

#Region " Code to allow a multiple rows column headers "


    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

      'Modified to draw multiple row Header

      If protCustomColumnsHeaders = True Then
        ' Native paint runs inside DrawHeader before the header is drawn over it. Extended content
        ' is drawn last, on top of both.
        DrawHeader(e.Graphics, True, e.ClipRectangle, 0, 0)
      Else
        MyBase.OnPaint(e)
      End If

      If _RedFontRowCondition <> Nothing OrElse _ShowRowNumber = True Then
        DrawExtendedContent(Me, e.Graphics)
      End If
    End Sub

    Public Sub DrawHeader(ByVal g As Graphics, ByVal OffsetX As Integer, ByVal OffsetY As Integer)
      ' An empty rectangle has Top 0, so the header is always drawn, and only the header.
      DrawHeader(g, False, New Rectangle(), OffsetX, OffsetY)
    End Sub

    Private Sub DrawHeader(ByVal g As Graphics, ByVal CallNativePaint As Boolean, ByVal ClipRect As Rectangle, ByVal OffsetX As Integer, ByVal OffsetY As Integer)

      Dim ColumnHeaderR As Rectangle
      Dim right_ColumnHeaderR As Rectangle
      Dim left_ColumnHeaderR As Rectangle

      If g Is Nothing Then
        g = Me.CreateGraphics
      End If

      Dim HeaderHeight As Integer = HeaderFont.Height

      If CallNativePaint = True Then
        'Call the OnPaint event inherited from DataGrid
        'so I can manually paint the Header
        Dim ClipReg As New PaintEventArgs(g, ClipRect)
        MyBase.OnPaint(ClipReg)
      End If


      ' Nothing is drawn when the clip area starts below the header.
      If ClipRect.Top < HeaderHeight Then

        Dim dt As DataTable
        If TypeOf DataSource Is DataTable Then
          dt = CType(Me.DataSource, DataTable)
        ElseIf TypeOf DataSource Is DataView Then
          dt = CType(Me.DataSource, DataView).Table
        End If

        ' Without a style, one is created from the data source during paint.
        If Me.TableStyles.Count <= 0 Then
          If Not dt Is Nothing Then
            Me.CreateTableStyle(dt)
            ColumnHeaderR = New Rectangle(0, 2, Me.TableStyles(0).RowHeaderWidth() + 3, HeaderHeight + 7)
          Else
            ColumnHeaderR = New Rectangle(0, 2, RowHeaderWidth + 3, HeaderHeight + 7)
          End If
        Else
          ColumnHeaderR = New Rectangle(0, 2, Me.TableStyles(0).RowHeaderWidth() + 3, HeaderHeight + 7)
        End If

        If Not dt Is Nothing Then
          Me.TableStyles(0).HeaderFont = Me.HeaderFont
          ' With an empty table only the native paint remains.
          If dt.Rows.Count = 0 Then Exit Sub
        End If

        Dim HeaderB As New SolidBrush(HeaderBackColor)
        Dim HeaderF As New SolidBrush(HeaderForeColor)
        Dim BckgrB As New SolidBrush(BackgroundColor)

        Dim i As Integer
        Dim CWidth As Integer
        Dim RealCWidth As Integer
        Dim paneX As Integer
        For i = FirstVisibleColumn To (FirstVisibleColumn + VisibleColumnCount - 1)
          If i = FirstVisibleColumn Then
            CWidth = Me.TableStyles(0).GridColumnStyles(i).Width
            ' The first visible column's left edge is taken from the current row's cell bounds, so
            ' a partly scrolled column still lines up.
            Dim currentCellBound As Rectangle = Me.GetCellBounds(Me.CurrentCell.RowNumber, i)
            paneX = currentCellBound.Right - CWidth - 1
          Else
            CWidth = Me.TableStyles(0).GridColumnStyles(i).Width
          End If

          RealCWidth = CWidth + 2

          right_ColumnHeaderR = New Rectangle(paneX + 2, 3, RealCWidth - 3, HeaderHeight + 3)

          If (FirstVisibleColumn + VisibleColumnCount - 1) = i Then
            ' The last column's border is 1 px narrower.
            left_ColumnHeaderR = New Rectangle(paneX + 1, 2, RealCWidth - 1, HeaderHeight + 7)
          Else
            left_ColumnHeaderR = New Rectangle(paneX + 1, 2, RealCWidth, HeaderHeight + 7)
          End If

          g.FillRectangle(HeaderB, right_ColumnHeaderR)
          ControlPaint.DrawBorder3D(g, left_ColumnHeaderR)

          ' Header boxes come from TableStyles(0) by visible column index.
          PaintHeaderCell(g, Me.TableStyles(0).GridColumnStyles(i).HeaderText, protColumnHeaderFont, HeaderF, right_ColumnHeaderR, OffsetX, OffsetY)

          paneX = paneX + CWidth

          If (FirstVisibleColumn + VisibleColumnCount - 1) = i Then
            Dim p As New Pen(Me.BackColor)
            g.DrawLine(p, paneX + 1, 2, paneX + 1, HeaderHeight + 6)
            p.Dispose()
          End If

          g.FillRectangle(HeaderB, ColumnHeaderR)
          ControlPaint.DrawBorder3D(g, ColumnHeaderR)

        Next

        'descriptive line for border
        Dim myPen As New Pen(Me.BackgroundColor)
        g.DrawLine(myPen, paneX + 2, 2, paneX + 2, HeaderHeight + 7)
        myPen.Dispose()
        HeaderB.Dispose()
        HeaderF.Dispose()
        BckgrB.Dispose()


      End If


    End Sub

    Private Sub DataGridEx_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Scroll
      If protCustomColumnsHeaders = True Then
        ' The header is drawn outside the native paint, so the whole control is repainted to keep
        ' it aligned after scrolling.
        MyBase.Invalidate()
      End If
    End Sub

    Public Sub PaintHeaderCell(ByVal g As Graphics, ByVal Sentence As String, ByVal F As Font, ByVal br As Brush, ByVal Bounds As Rectangle, ByVal offsetx As Integer, ByVal offsety As Integer)

      Dim MyLength As Integer
      Dim RowCount As Integer
      Dim s As String
      Dim col As String


      Dim Rows(protNRowsInCaption - 1) As String
      Dim columns() As String = Sentence.Split(" "c)

      RowCount = 0
      col = ""
      s = col
      'Clear array
      For idx As Integer = 0 To (protNRowsInCaption - 1)
        Rows(idx) = ""
      Next

      'Split the words
      Dim Word As Integer
      For Word = 0 To columns.Length - 1

        If col <> "" Then
          col = col + " " + columns(Word)
        Else
          col = columns(Word)
          s = col
        End If

        'Calculate the lenght
        Dim sizef As SizeF = g.MeasureString(col, F)
        MyLength = CInt(sizef.Width)

        ' A row break puts the last fitting text in this row and starts the next row with the
        ' overflowing word. A single word that is too wide takes a row by itself.
        If MyLength >= Bounds.Width Then
          Rows(RowCount) = s
          If col <> columns(Word) Then
            col = columns(Word)
            s = columns(Word)
          Else
            col = ""
            s = ""
          End If

          ' When a break is needed on the last allowed row, that row shows "..." instead. With 2
          ' rows and a 60 px column, "Unit Price Total" might become "Unit" / "...".
          If RowCount = protNRowsInCaption - 1 And Word <= columns.Length - 1 Then
            Rows(RowCount) = "..." 'the columns have less rows than needed
            Exit For
          Else
            RowCount += 1
          End If

        Else
          s = col
        End If

        ' The leftover words go into the current row once the last word is reached.
        If Word = columns.Length - 1 And RowCount <> protNRowsInCaption Then
          Rows(RowCount) = col
        End If

      Next Word


      Dim MaxRow As Integer
      MaxRow = protNRowsInCaption - 1


      'Rearrage the test in the paint rectangle
      'If there are less rows than needed
      Dim OffsetRect As Single = (Bounds.Height Mod F.Height) \ 2 + offsety


      For i As Integer = 0 To MaxRow

        Dim sizef As SizeF = g.MeasureString(Rows(i), F)
        Dim Length As Integer = CInt(sizef.Width)

        Dim dr As New RectangleF(Bounds.X + offsetx, Bounds.Y + OffsetRect, Bounds.Width, F.Height)

        If Length < Bounds.Width Then
          Length = (Bounds.Width - Length) \ 2
        ElseIf Bounds.Width > 0 Then
          Dim ss As String = Rows(i)
          ' Each trimmed character adds one font line to dr.Height until the text fits. Rows(i) is
          ' drawn untrimmed, so it wraps inside the taller rectangle, and later rows move down by
          ' the same amount.
          While Length >= Bounds.Width
            ss = ss.Substring(0, ss.Length - 1)
            sizef = g.MeasureString(ss, F)
            Length = CInt(sizef.Width)
            dr.Height = dr.Height + F.Height
          End While
          Length = 0
        Else
          ' Zero width would never satisfy the loop above, so nothing is drawn.
          Exit Sub
        End If

        g.DrawString(Rows(i), F, br, dr)

        OffsetRect += dr.Height
      Next

    End Sub

    Public Function GetHeaderWidth(ByVal g As Graphics, ByVal Text As String) As Integer


      Dim columns() As String = Text.Split(" "c)
      Dim lengths(columns.Length - 1) As Integer
      Dim i As Integer
      Dim MaxWidth As Integer
      Dim F As Font

      ' Only the first min(words, caption rows) words are measured. With 2 rows, "Total Net
      ' Amount" measures "Total" and "Net".
      Dim MaxRow As Integer = Math.Min(lengths.Length - 1, protNRowsInCaption - 1)

      If protCustomColumnsHeaders = True Then
        F = protColumnHeaderFont
      Else
        F = Me.HeaderFont
      End If

      For i = 0 To MaxRow
        lengths(i) = CInt(g.MeasureString(columns(i), F).Width)
        MaxWidth = Math.Max(MaxWidth, lengths(i))
      Next

      Return MaxWidth

    End Function
#End Region

    ''' <summary>
    ''' Every path without a Return yields False, VB's default, so other keys continue to normal
    ''' processing.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
      If msg.Msg = WM_KEYDOWN OrElse msg.Msg = WM_SYSKEYDOWN Then
        ' Raised for every key press, before Enter is remapped, but only when rows are visible.
        If VisibleRowCount > 0 Then
          RaiseEvent CellKeyDown(Me.CurrentCell, keyData)
        End If

        ' Enter is always consumed. With EnterMode.None, or with NextAuto before any arrow key has
        ' been pressed, no key is sent.
        If keyData = Keys.Enter Then
          Select Case Me._EnterKeyMode
            Case EnterMode.CellLeft
              SendKeys.Send("+{TAB}")
            Case EnterMode.CellRight
              SendKeys.Send("{TAB}")
            Case EnterMode.RowUp
              SendKeys.Send("{UP}")
            Case EnterMode.RowDown
              SendKeys.Send("{DOWN}")
          End Select
          Return True
        ElseIf keyData = Keys.Left And _EnterKeyAuto = True Then
          ' In auto mode the last arrow key pressed becomes the Enter direction. _EnterKeyMode is
          ' overwritten, which is why _EnterKeyAuto keeps auto mode on. keyData includes
          ' modifiers, so Shift+Left does not match.
          _EnterKeyMode = EnterMode.CellLeft
          Return False
        ElseIf keyData = Keys.Right And _EnterKeyAuto = True Then
          _EnterKeyMode = EnterMode.CellRight
          Return False
        ElseIf keyData = Keys.Up And _EnterKeyAuto = True Then
          _EnterKeyMode = EnterMode.RowUp
          Return False
        ElseIf keyData = Keys.Down And _EnterKeyAuto = True Then
          _EnterKeyMode = EnterMode.RowDown
          Return False
        Else
          If keyData = (Keys.Control Or Keys.C) Then

            ' When a neighbouring row is also selected, the key is left for default multi-row copy
            ' handling.
            If Me.IsSelected(Me.CurrentRowIndex) AndAlso Me.CurrentRowIndex > 0 AndAlso Me.IsSelected(Me.CurrentRowIndex - 1) Then
              Return False
            End If

            If Me.IsSelected(Me.CurrentRowIndex) AndAlso Me.CurrentRowIndex < Me.BindingContext(Me.DataSource, Me.DataMember).Count - 1 AndAlso Me.IsSelected(Me.CurrentRowIndex + 1) Then
              Return False
            End If

            ' Copy the current cell value to the clipboard
            Clipboard.SetDataObject(Me(Me.CurrentCell).ToString, True)
            Return True
          End If
        End If

      End If

    End Function

  Private Sub DrawExtendedContent(ByVal dg As DataGrid, ByVal g As Graphics)
    ' Bound data is not available in the designer, so nothing extra is drawn there.
    If Me.DesignMode Then Exit Sub

    Try
      ' *** Draws additional cell border information based on row additional properties

      Dim nRows As Integer

      ' The code below uses the BindingContext of the DataGrid.
      ' Determine the number of rows of the datagrid, -1 if there is no datasource
      If dg.DataSource Is Nothing Then
        nRows = -1
      Else
        ' Row count through the BindingContext; a count of 0 or -1 skips all drawing.
        nRows = dg.BindingContext(dg.DataSource, dg.DataMember).Count
      End If


      If nRows > 0 Then
        Dim nCols As Integer
        Dim curRow As Integer
        Dim curCol As Integer
        Dim FirstRow As Integer
        Dim index As Integer
        Dim nPaintedRows As Integer = 0
        Dim bColorMatch As Boolean
        Dim bNoTableStyle As Boolean

        Dim drFiltered() As DataRow
        Dim dv As DataView
        Dim dt As DataTable
        Dim sb As New SolidBrush(dg.BackColor)

        ' Set StringFormat
        Dim clsFormat As New StringFormat()
        If TypeOf DataSource Is DataTable Then
          dv = CType(Me.DataSource, DataTable).DefaultView
        ElseIf TypeOf DataSource Is DataView Then
          dv = CType(Me.DataSource, DataView)
        End If


        ' The row header width fits the widest row number plus 15 px. For 1234 rows, "1234" is
        ' measured.
        Dim BaseRowHeaderWidth As Integer = CInt(g.MeasureString(nRows.ToString, dg.Font).Width) + 15

        bNoTableStyle = dg.TableStyles.Count = 0

        ' Without a style the width is always set. With one, it is only ever widened, never
        ' narrowed.
        If bNoTableStyle Then
          dg.RowHeaderWidth = BaseRowHeaderWidth
        ElseIf BaseRowHeaderWidth > dg.TableStyles(0).RowHeaderWidth Then
          dg.RowHeaderWidth = BaseRowHeaderWidth
          dg.TableStyles(0).RowHeaderWidth = BaseRowHeaderWidth
        End If

        ' Retrieve the first visible row number
        ' Notice that it is not possible to obtain this value via .NET 1.1 Datagrid members.
        Dim FirstTop As Integer = dg.GetCellBounds(0, 0).Top
        Dim RowDifference As Integer = dg.GetCellBounds(nRows - 1, 0).Top - FirstTop
        ' Average row pitch times rows scrolled off. With 100 rows 16 px apart, RowDifference +
        ' Height = 1584 + 16 = 1600, so the pitch is 16. A FirstTop of -144 gives -9, then
        ' subtracting 1 header row (no caption) gives -10, which is negated to FirstRow 10.
        Dim RelationTotalVisibleRows As Double = FirstTop / ((RowDifference + dg.GetCellBounds(0, 0).Height) / nRows)
        FirstRow = CInt(RelationTotalVisibleRows)
        ' Rows taken by headers: the caption row count with custom headers, 2 when the caption is
        ' visible, else 1. IIf evaluates both branches, which is harmless here.
        FirstRow -= CInt(IIf(protCustomColumnsHeaders, protNRowsInCaption, IIf(dg.CaptionVisible, 2, 1)))

        ' A positive result means the first row is still on screen, so painting starts at row 0.
        If FirstRow < 0 Then
          FirstRow = -FirstRow
        Else
          FirstRow = 0
        End If

        Try   'To evaluate dataview.tablename
          ' Get information about the Filtered rows
          bColorMatch = Not _RedFontRowCondition = Nothing
          drFiltered = dv.Table.Select(_RedFontRowCondition)
          bColorMatch = bColorMatch And drFiltered.Length > 0
        Catch
          ' I don't evaluate the expression so bColorMatch is false and no painting will occur below
          bColorMatch = False
        End Try

        ' Loop through all the visible rows
        For curRow = FirstRow To nRows - 1
          ' Row numbers are 1-based, drawn at x = 15 near each row's top.
          If _ShowRowNumber Then
            g.DrawString(CStr(curRow + 1), _
                               dg.Font, Brushes.Black, 15, dg.GetCellBounds(curRow, 0).Top + 2)
          End If


          If bColorMatch Then
            bColorMatch = False
            ' If the row match the additional propery then draw the North border line
            For index = 0 To drFiltered.Length - 1
              If dv.Item(curRow).Row.Equals(drFiltered(index)) Then
                bColorMatch = True
              End If
            Next

            If bColorMatch Then


              curCol = -1

              If bNoTableStyle Then
                ' Loop trough all the columns
                nCols = dv.Table.Columns.Count - 1
              Else
                nCols = dg.TableStyles(0).GridColumnStyles.Count - 1
              End If

              For index = 0 To nCols
                Dim CellValue As String
                Dim RedFontFieldName As String
                Dim cs As DataGridColumnStyle

                If bNoTableStyle Then
                  CellValue = dg(curRow, index).ToString
                  RedFontFieldName = dv.Table.Columns(index).ColumnName
                Else

                  cs = dg.TableStyles(0).GridColumnStyles(index)
                  If cs.Width > 0 Then

                    If cs.Alignment = HorizontalAlignment.Left Then
                      clsFormat.Alignment = StringAlignment.Near
                    ElseIf cs.Alignment = HorizontalAlignment.Center Then
                      clsFormat.Alignment = StringAlignment.Center
                    Else
                      clsFormat.Alignment = StringAlignment.Far
                    End If

                    RedFontFieldName = dg.TableStyles(0).GridColumnStyles(index).MappingName
                    CellValue = dv(curRow).Item(RedFontFieldName).ToString
                  Else
                    RedFontFieldName = ""
                  End If
                End If

                ' GetCellBounds takes the style index, which hidden and non-text columns hold too.
                If bNoTableStyle OrElse (RedFontFieldName <> "" AndAlso TypeOf cs Is DataGridTextBoxColumn) Then
                  curCol = index
                  Dim dgRect As Rectangle = dg.GetCellBounds(curRow, curCol)

                  ' Names are compared case-insensitively with commas wrapped around both sides.
                  ' "Amount" matches "id,amount" but not "amountdue", and not "id, amount" because
                  ' the space stays part of the name. An empty list paints every column red.
                  If _RedFontFieldNames = Nothing OrElse ("," & _RedFontFieldNames & ",").ToLower.IndexOf(("," & RedFontFieldName & ",").ToLower) >= 0 Then

                    ' Only cells whose left edge lies right of the row header are repainted, so
                    ' red text never covers the row numbers.
                    If (bNoTableStyle AndAlso dg.RowHeaderWidth < dgRect.Left) OrElse (Not bNoTableStyle AndAlso dg.TableStyles(0).RowHeaderWidth < dgRect.Left) Then

                      ' Fill with the back colour first to erase the text the grid already drew,
                      ' then reuse the same brush in red for the value.
                      sb.Color = dg.BackColor
                      g.FillRectangle(sb, dgRect)
                      sb.Color = Color.Red
                      g.DrawString(CellValue, dg.Font, sb, New RectangleF(dgRect.X, dgRect.Y + 2, dgRect.Width, dgRect.Height - 2), clsFormat)

                    End If

                  End If

                End If

              Next

            Else
              ' This row did not match, but the filter did. Restore the flag so later rows keep
              ' being checked.
              bColorMatch = True
            End If

          End If

          ' At most 51 rows are processed per paint, since the check comes after the increment.
          nPaintedRows += 1
          If nPaintedRows > 50 Then Exit For

        Next
        sb.Dispose()
        clsFormat.Dispose()
      End If

    Catch ex As Exception
      ' This runs inside OnPaint, so a failure here surfaces from the paint call with the original
      ' exception as InnerException.
      Throw New Exception("输出表格扩展属性时发生错误!!!", ex)
    End Try

  End Sub

  End Class

End Namespace
