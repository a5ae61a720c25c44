''' <summary>
''' A TextBox that carries six extra string properties with no logic of their own, in two groups of
''' three ending in Name and Text for ID, Code and Name. Each property reads and writes its own
''' backing field directly, with no validation or change notification. Nothing in the class ties
''' them to the box's Text, so callers may set and read them in any order.
''' </summary>
Public Class TextBoxEx
        Inherits System.Windows.Forms.TextBox


    ''' <summary>
    ''' All six fields start as empty strings rather than Nothing, so reading a property before any
    ''' assignment returns an empty string.
    ''' </summary>
    Private _FieldIDName As String = ""
    Private _FieldCodeName As String = ""
    Private _FieldNameName As String = ""

    Private _FieldIDText As String = ""
    Private _FieldCodeText As String = ""
    Private _FieldNameText As String = ""


    Public Property FieldIDName() As String
        Get
            Return _FieldIDName
        End Get
        Set(ByVal Value As String)
            _FieldIDName = Value
        End Set
    End Property
    Public Property FieldCodeName() As String
        Get
            Return _FieldCodeName
        End Get
        Set(ByVal Value As String)
            _FieldCodeName = Value
        End Set
    End Property
    Public Property FieldNameName() As String
        Get
            Return _FieldNameName
        End Get
        Set(ByVal Value As String)
            _FieldNameName = Value
        End Set
    End Property

    Public Property FieldIDText() As String
        Get
            Return _FieldIDText
        End Get
        Set(ByVal Value As String)
            _FieldIDText = Value
        End Set
    End Property
    Public Property FieldCodeText() As String
        Get
            Return _FieldCodeText
        End Get
        Set(ByVal Value As String)
            _FieldCodeText = Value
        End Set
    End Property
    Public Property FieldNameText() As String
        Get
            Return _FieldNameText
        End Get
        Set(ByVal Value As String)
            _FieldNameText = Value
        End Set
    End Property


End Class
