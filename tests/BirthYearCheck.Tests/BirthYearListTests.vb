Imports System.IO
Imports System.Net
Imports Xunit

Public Class BirthYearListTests
    ''' <summary>
    ''' An absolute file URI lets WebClient read a list beside the test binaries as it would read
    ''' the list online. The name is resolved against the current directory.
    ''' </summary>
    Private Shared Function FileUrl(FileName As String) As String
        Return New Uri(Path.GetFullPath(FileName)).AbsoluteUri
    End Function

    <Fact>
    Public Sub GetBirthyearListReadsTheList()
        ' ByListUrl is shared state, so each fact sets it before calling.
        clsSettings.ByListUrl = FileUrl("ByList.txt")
        Dim List = clsBirthYear.GetBirthyearList

        ' The opening line has no tab and is no entry; the second John Smith line is left out.
        Assert.Equal({"anna young", "archie vault", "john smith", "lisa range", "mary ann jones", "peter old", "renée dubois"}, List.Keys)
        Assert.Equal("Renée Dubois", List("renée dubois").Name)
        ' The struck year keeps its markup and the list's order.
        Assert.Equal({"<s>1949</s>", "1950"}, List("renée dubois").BirthYears)
        Assert.Equal({"1950"}, List("john smith").BirthYears)
        Assert.Equal({"http://birthyears.example/doc/john-smith.html"}, List("john smith").URL)
        Assert.Equal({"1961?", "1962?"}, List("mary ann jones").BirthYears)
        Assert.Equal({"1950-1952"}, List("lisa range").BirthYears)
        ' Two URLs separated by spaces in the third field.
        Assert.Equal(2, List("peter old").URL.Count)
        ' A line without a third field gives an empty URL list.
        Assert.Empty(List("anna young").URL)
    End Sub

    <Fact>
    Public Sub GetBirthyearListFailsWithoutEntries()
        Dim Empty As String = Path.GetTempFileName
        ' The only line has no tab, so the list holds no entry.
        File.WriteAllText(Empty, "A list with no entry" & vbLf)
        clsSettings.ByListUrl = FileUrl(Empty)
        Assert.Null(clsBirthYear.GetBirthyearList)
        File.Delete(Empty)

        ' A missing file makes the download throw.
        clsSettings.ByListUrl = FileUrl("no-such-list.txt")
        Assert.Throws(Of WebException)(Function() clsBirthYear.GetBirthyearList)
    End Sub
End Class
