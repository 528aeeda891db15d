' Shows an exception in a modal winError dialog. When called from a thread other than the WPF
' application's dispatcher thread, the call is marshalled onto that thread first. The string
' overload wraps the message in an ApplicationException.
Imports System.Windows

Public Class clsError
    Private Shared except As Exception

    Public Delegate Sub ErrorDelegate(ex As Exception)

    Friend Shared Sub ShowError(ex As Exception)
        If System.Threading.Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
            DisplayError(ex)
        Else
            Dim d As ErrorDelegate = New ErrorDelegate(AddressOf DisplayError)
            Application.Current.Dispatcher.Invoke(d, ex)
        End If
    End Sub

    Friend Shared Sub ShowError(Message As String)
        ' The wrapped exception's message begins with a line feed before the given text.
        ShowError(New ApplicationException(vbLf & Message))
    End Sub

    Private Shared Sub DisplayError(ex As Exception)
        Dim win As winError = New winError(ex)
        win.ShowDialog()
    End Sub
End Class
