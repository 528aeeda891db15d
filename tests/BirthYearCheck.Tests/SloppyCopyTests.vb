Imports Xunit

Public Class SloppyCopyTests
    <Fact>
    Public Sub SloppyCopyFindsTheFirstUrlInAText()
        ' The first URL is expected, cut at the space before the next text, and an empty string
        ' when no link is found.
        Assert.Equal("https://www.imdb.com/name/nm0000001/", clsSloppyCopy.SloppyCopy("See" & vbCrLf & "https://www.imdb.com/name/nm0000001/ and www.example.com"))
        Assert.Equal("", clsSloppyCopy.SloppyCopy("no link here."))
        Assert.Equal("", clsSloppyCopy.SloppyCopy(""))
    End Sub
End Class
