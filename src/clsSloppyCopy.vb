' Picks the first URL-like word out of pasted text, using a loose regular expression to decide
' what counts as a URL.
Imports System.Text.RegularExpressions

Public Class clsSloppyCopy
    ''' <summary>
    ''' Accepts an optional http or https prefix, a host with at least one dot, and at least one
    ''' more URL character. For example, "a.bc" matches, "hello" and "(a.bc)" do not, and a trailing
    ''' comma stays in the match.
    ''' </summary>
    Public Shared Function IsValidURL(URL As String) As Boolean
        Dim Pattern As String = "^(?:http(s)?:\/\/)?[\w.-]+(?:\.[\w\.-]+)+[\w\-\._~:/?#[\]@!\$&'\(\)\*\+,;=.]+$"
        Dim Rgx As New Regex(Pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        Return Rgx.IsMatch(URL)
    End Function

    Public Shared Function SloppyCopy(Indata As String) As String
        Dim result As String = String.Empty

        Try
            ' In VB a Nothing input compares equal to String.Empty, so it also returns an empty
            ' string; line breaks count as word separators.
            If (Indata <> String.Empty) Then
                Dim Data() As String = Indata.Replace(vbLf, " ").Replace(vbCr, " ").Split(" "c)
                For i As Integer = 0 To Data.Count - 1
                    If (clsSloppyCopy.IsValidURL(Data(i))) Then
                        result = Data(i)
                        Exit For
                    End If
                Next
            End If
        Catch e As Exception
            clsError.ShowError(e)
        End Try

        Return result
    End Function
End Class
