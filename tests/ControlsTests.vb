''' <summary>
''' Unit tests for two controls. TextBoxEx must keep three name/text field pairs apart from one
''' another and from Text. ImageListEx must add images from a stream, an Image, a file path and a
''' byte array, returning a generated name when no name is given and an index when one is. Images
''' that fail to load must leave the list unchanged. Lookups by name or index must give the image or
''' its position, and Nothing or -1 for missing names and out-of-range indexes.
''' </summary>
Public Class TextBoxExTests

    <Fact>
    Public Sub KeepsTheThreePairsAndLeavesTextAlone()
        Dim Box As New TextBoxEx
        Box.Text = "shown"
        Box.FieldIDName = "ID" : Box.FieldIDText = "7"
        Box.FieldCodeName = "Code" : Box.FieldCodeText = "C7"
        Box.FieldNameName = "Name" : Box.FieldNameText = "Seven"
        Assert.Equal({"ID", "7", "Code", "C7", "Name", "Seven", "shown"}, {Box.FieldIDName, Box.FieldIDText, Box.FieldCodeName, Box.FieldCodeText, Box.FieldNameName, Box.FieldNameText, Box.Text})
    End Sub

End Class

Public Class ImageListExTests

    Private Shared Function Png() As Byte()
        Dim Stream As New IO.MemoryStream
        ' Call is needed to invoke a method on a New expression used as a statement; the 4×4
        ' bitmap's PNG bytes feed the stream and byte-array overloads.
        Call New Bitmap(4, 4).Save(Stream, Imaging.ImageFormat.Png)
        Return Stream.ToArray()
    End Function

    <Fact>
    Public Sub AddsFromEverySourceAndFindsByIndexAndName()
        Dim List As New ImageListEx
        Dim File As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(File, Png())
        ' Unnamed adds return NoNameImage followed by the image's one-based position, so the first
        ' add gives NoNameImage1 and the fifth gives NoNameImage5. Named adds return the
        ' zero-based index, which here is 1, 3, 5 and 7 because named and unnamed adds alternate.
        Assert.Equal("NoNameImage1", List.Add(New IO.MemoryStream(Png())))
        Assert.Equal(1, List.Add(New IO.MemoryStream(Png()), "stream"))
        Assert.Equal("NoNameImage3", List.Add(New Bitmap(4, 4)))
        Assert.Equal(3, List.Add(New Bitmap(4, 4), "image"))
        Assert.Equal("NoNameImage5", List.Add(File))
        Assert.Equal(5, List.Add(File, "file"))
        Assert.Equal("NoNameImage7", List.Add(Png()))
        Assert.Equal(7, List.Add(Png(), "bytes"))
        ' An image that can't be read adds nothing, so names and indexes stay in step.
        Assert.ThrowsAny(Of Exception)(Function() List.Add(New Byte() {1, 2, 3}))
        Assert.ThrowsAny(Of Exception)(Function() List.Add(File & ".missing", "missing"))

        ' Eight good adds give a count of 8; the two failed adds count for nothing in either the
        ' name list or the ImageList.
        Assert.Equal(8, List.Count)
        Assert.Equal(8, List.ImageList.Images.Count)
        Assert.Equal(5, List.IndexOf("file"))
        Assert.Equal(2, List.IndexOf("NoNameImage3"))
        ' The 4×4 source comes back at 16×16, the default image size of a WinForms ImageList.
        Assert.Equal(New Size(16, 16), List.GetImage("bytes").Size)
        Assert.Equal(New Size(16, 16), List.GetImage(7).Size)
    End Sub

    <Fact>
    Public Sub LookupsOutsideTheListGiveNothing()
        Dim List As New ImageListEx
        Assert.Null(List.GetImage("a"))
        Assert.Equal(-1, List.IndexOf("a"))
        Assert.Null(List.GetImage(0))

        List.Add(New Bitmap(4, 4), "a")
        List.Add(New Bitmap(8, 8), "a")
        ' With the name "a" added twice, IndexOf returns the first match, and the match is
        ' case-sensitive.
        Assert.Equal(0, List.IndexOf("a"))
        Assert.Equal(-1, List.IndexOf("A"))
        Assert.Null(List.GetImage("b"))
        Assert.Null(List.GetImage(-1))
        Assert.Null(List.GetImage(2))
    End Sub

End Class
