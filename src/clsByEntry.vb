''' <summary>
''' One person of the birth year list. Years are kept as the list writes them, for example "1950",
''' "1951?" (uncertain), "&lt;s&gt;1949&lt;/s&gt;" (struck) or "1950-1952".
''' </summary>
Public Class clsByEntry
    Public Name As String
    Public BirthYears As New List(Of String)
    Public URL As New List(Of String)
End Class
