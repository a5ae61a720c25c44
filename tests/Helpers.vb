<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a shown form with a bound grid, and replies to modal dialogs given from a
''' timer on the test's own thread while the dialog runs.
''' </summary>
Friend Module Helpers

    Friend Function NewTable(ByVal Rows As Integer) As DataTable
        Dim Data As New DataSet("Report")
        Dim Table As DataTable = Data.Tables.Add("Orders")
        Table.Columns.Add("No", GetType(Integer))
        Table.Columns.Add("Customer", GetType(String))
        Table.Columns.Add("Pinned", GetType(Boolean))
        Table.Columns.Add("Amount", GetType(Decimal))
        For i As Integer = 1 To Rows
            Table.Rows.Add(i, "Customer " & i, i Mod 2 = 0, i * 100D)
        Next
        Return Table
    End Function

    Friend Sub Pump(Optional ByVal Milliseconds As Integer = 100)
        Dim Until As Date = Now.AddMilliseconds(Milliseconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While Now < Until
    End Sub

    ' Calls Reply with the next modal dialog as soon as it is shown, unless its timer is disposed.
    Friend Function Answer(ByVal Reply As Action(Of Form)) As Timer
        Dim t As New Timer
        t.Interval = 50
        AddHandler t.Tick, Sub()
                               Dim f As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Modal AndAlso x.Visible)
                               If f Is Nothing Then Exit Sub
                               t.Dispose()
                               Reply(f)
                           End Sub
        t.Start()
        Return t
    End Function

    Friend Sub Accept(ByVal f As Form)
        CType(f.AcceptButton, Button).PerformClick()
    End Sub

    Friend Sub Cancel(ByVal f As Form)
        CType(f.CancelButton, Button).PerformClick()
    End Sub

    ' Types Text into the dialog's editable box (a file name, an address) and accepts.
    Friend Function Typing(ByVal Text As String) As Action(Of Form)
        Return Sub(f)
                   Dim Box As Control = Controls(f).First(Function(c) TypeOf c Is TextBox OrElse (TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown))
                   Box.Text = Text
                   Accept(f)
               End Sub
    End Function

    ' Mono's file dialog reads its folder on a thread that throws if the dialog closes first.
    Friend Function Settled(ByVal Reply As Action(Of Form)) As Action(Of Form)
        Return Sub(f)
                   Pump(1000)
                   Reply(f)
               End Sub
    End Function

    Friend Function Controls(ByVal Parent As Control) As IEnumerable(Of Control)
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    Friend Function Raise(ByVal Target As Object, ByVal Method As String, ByVal e As EventArgs) As Object
        Return Target.GetType().GetMethod(Method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(Target, {e})
    End Function

End Module

''' <summary>
''' A calling program's form: a DataGridEx bound to a table of a DataSet. Press hands a key to the
''' grid's ProcessCmdKey, as the form does when the grid has the focus.
''' </summary>
Friend Class GridForm
    Inherits Form

    Friend Class KeyGrid
        Inherits DataGridEx.DataGridEx
        Friend Function Press(ByVal Key As Keys) As Boolean
            Dim m As Message = Message.Create(Handle, &H100, CType(Key And Keys.KeyCode, IntPtr), IntPtr.Zero)
            Return ProcessCmdKey(m, Key)
        End Function
    End Class

    Friend Grid As New KeyGrid
    Friend Table As DataTable

    Friend Sub New(Optional ByVal Rows As Integer = 6)
        Table = NewTable(Rows)
        ClientSize = New Size(600, 400)
        Grid.Dock = DockStyle.Fill
        Grid.DataSource = Table
        Controls.Add(Grid)
        Show()
        Pump()
        ' Xvfb has no window manager to give the shown form the input focus (SendKeys needs it).
        Dim Display As IntPtr = XOpenDisplay(IntPtr.Zero)
        XSetInputFocus(Display, Handle, 2, IntPtr.Zero)
        XCloseDisplay(Display)
        Pump()
    End Sub

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal Name As IntPtr) As IntPtr
    Private Declare Function XSetInputFocus Lib "libX11.so.6" (ByVal Display As IntPtr, ByVal Window As IntPtr, ByVal RevertTo As Integer, ByVal Time As IntPtr) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal Display As IntPtr) As Integer

    Friend ReadOnly Property Manager() As CurrencyManager
        Get
            Return CType(BindingContext(Table), CurrencyManager)
        End Get
    End Property

End Class
