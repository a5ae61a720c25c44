' Wraps a WinForms ImageList and keeps a parallel array of names, so images can be fetched by
' position or by name. Each Add overload loads or takes an image, appends it to the list, grows
' the name array by one with ReDim Preserve and stores either the caller's name or a generated
' one. Overloads without a name return that generated name, and those with a name return the new
' index. ImgCount is the shared counter that sizes the name array. Name lookups give Nothing or -1
' until the first Add creates the array.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Public Class ImageListEx
    Private ImgList As New ImageList
    Private ImgName() As String
    ''' <summary>
    ''' Stays equal to the length of ImgName, so ImgCount - 1 is always the index of the newest
    ''' name.
    ''' </summary>
    Private ImgCount As Integer = 0

    Public Sub New()
        ImgList.ImageSize = New Size(16, 16)
    End Sub

    Public Sub New(ByVal ImageSize As Size)
        ImgList.ImageSize = ImageSize
    End Sub

    Public ReadOnly Property ImageList() As ImageList
        Get
            Return ImgList
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return ImgCount
        End Get
    End Property

    Public Function GetImage(ByVal Index As Integer) As Image
        ' Out-of-range indexes give Nothing instead of an exception.
        If Index >= 0 And Index < ImgCount Then
            Return ImgList.Images(Index)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetImage(ByVal ImageName As String) As Image
        If ImgName Is Nothing Then Return Nothing
        ' Array.IndexOf returns the first match, so with duplicate names the earliest image wins.
        If Array.IndexOf(ImgName, ImageName) >= 0 Then
            Return ImgList.Images(Array.IndexOf(ImgName, ImageName))
        Else
            Return Nothing
        End If
    End Function

    Public Function IndexOf(ByVal ImageName As String) As Integer
        If ImgName Is Nothing Then Return -1
        Return Array.IndexOf(ImgName, ImageName)
    End Function

    Public Function Add(ByVal ImageObject As IO.Stream) As String
        ImgList.Images.Add(Image.FromStream(ImageObject))
        ImgCount += 1
        ReDim Preserve ImgName(ImgCount - 1)
        ' Generated names use the 1-based count, so the third image added gets "NoNameImage3" at
        ' index 2.
        ImgName(ImgCount - 1) = "NoNameImage" + ImgCount.ToString
        Return ImgName(ImgCount - 1)
    End Function

    Public Function Add(ByVal ImageObject As IO.Stream, ByVal ImageName As String) As Integer
        ImgList.Images.Add(Image.FromStream(ImageObject))
        ImgCount += 1
        ReDim Preserve ImgName(ImgCount - 1)
        ImgName(ImgCount - 1) = ImageName
        Return ImgCount - 1
    End Function

    Public Function Add(ByVal ImageObject As Image) As String
        ' Unlike the stream, file and byte overloads, the counter and name are set before the
        ' image reaches the list.
        ImgCount += 1
        ReDim Preserve ImgName(ImgCount - 1)
        ImgName(ImgCount - 1) = "NoNameImage" + ImgCount.ToString
        ImgList.Images.Add(ImageObject)
        Return ImgName(ImgCount - 1)
    End Function

    Public Function Add(ByVal ImageObject As Image, ByVal ImageName As String) As Integer
        ImgCount += 1
        ReDim Preserve ImgName(ImgCount - 1)
        ImgName(ImgCount - 1) = ImageName
        ImgList.Images.Add(ImageObject)
        Return ImgCount - 1
    End Function

    Public Function Add(ByVal ImageFile As String) As String
        ImgList.Images.Add(Image.FromFile(ImageFile))
        ImgCount += 1
        ReDim Preserve ImgName(ImgCount - 1)
        ImgName(ImgCount - 1) = "NoNameImage" + ImgCount.ToString
        Return ImgName(ImgCount - 1)
    End Function

    Public Function Add(ByVal ImageFile As String, ByVal ImageName As String) As Integer
        ImgList.Images.Add(Image.FromFile(ImageFile))
        ImgCount += 1
        ReDim Preserve ImgName(ImgCount - 1)
        ImgName(ImgCount - 1) = ImageName
        Return ImgCount - 1
    End Function

    Public Function Add(ByVal ImageByte() As Byte) As String
        ' The byte array is wrapped in a MemoryStream so it loads through the same
        ' Image.FromStream path as the stream overloads.
        ImgList.Images.Add(Image.FromStream(New IO.MemoryStream(ImageByte)))
        ImgCount += 1
        ReDim Preserve ImgName(ImgCount - 1)
        ImgName(ImgCount - 1) = "NoNameImage" + ImgCount.ToString
        Return ImgName(ImgCount - 1)
    End Function

    Public Function Add(ByVal ImageByte() As Byte, ByVal ImageName As String) As Integer
        ImgList.Images.Add(Image.FromStream(New IO.MemoryStream(ImageByte)))
        ImgCount += 1
        ReDim Preserve ImgName(ImgCount - 1)
        ImgName(ImgCount - 1) = ImageName
        Return ImgCount - 1
    End Function
End Class
