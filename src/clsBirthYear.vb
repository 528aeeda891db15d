Imports System.Net
Imports System.Text

Public Class clsBirthYear
    ''' <summary>
    ''' Downloads the list from clsSettings.ByListUrl, keyed by the name in lower case. Each line is
    ''' name, tab, years separated by commas, tab, URLs separated by spaces; a line with no tab is
    ''' no entry, and a name that comes again keeps its first line. Returns Nothing when the text
    ''' holds no entry. A failed download throws its WebException.
    ''' </summary>
    Public Shared Function GetBirthyearList() As SortedList(Of String, clsByEntry)
        Dim Result As New SortedList(Of String, clsByEntry)
        Dim Client As New WebClient
        Client.Encoding = Encoding.UTF8

        Dim Lines() As String = Client.DownloadString(clsSettings.ByListUrl).Split({vbCrLf, vbLf}, StringSplitOptions.None)
        For Each Line As String In Lines
            Dim Fields() As String = Line.Split(ControlChars.Tab)
            Dim Key As String = Fields(0).Trim.ToLower
            If Fields.Count < 2 OrElse Result.ContainsKey(Key) Then Continue For

            Dim Entry As New clsByEntry
            Entry.Name = Fields(0).Trim
            For Each Year As String In Fields(1).Split(","c)
                If Year.Trim <> String.Empty Then Entry.BirthYears.Add(Year.Trim)
            Next
            If Fields.Count > 2 Then
                Entry.URL.AddRange(Fields(2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
            End If
            Result.Add(Key, Entry)
        Next

        If Result.Count = 0 Then Return Nothing
        Return Result
    End Function
End Class
