' Stand-in for the AutoItX library (AutoIt.AutoItX), which no registry here serves. It does not
' drive a desktop: it answers as one on which DVD Profiler's windows are there and come up at once,
' and writes the keys it would send to standard output. Only the members that clsProfiler calls.
Namespace Global.AutoIt
    Public Class AutoItX
        ''' <summary>
        ''' AutoIt's state bits for a window that exists, is visible and is enabled.
        ''' </summary>
        Private Const cVisibleState As Integer = 1 Or 2 Or 4

        Public Shared Function WinGetHandle(Title As String, Text As String) As IntPtr
            Return New IntPtr(1)
        End Function

        Public Shared Function WinGetState(hWnd As IntPtr) As Integer
            Return cVisibleState
        End Function

        Public Shared Function WinSetState(hWnd As IntPtr, Flags As Integer) As Integer
            Return 1
        End Function

        Public Shared Function WinActivate(hWnd As IntPtr) As Integer
            Return 1
        End Function

        Public Shared Function WinExists(Title As String, Text As String) As Integer
            Return 1
        End Function

        Public Shared Function WinWait(Title As String, Text As String, Timeout As Integer) As Integer
            Return 1
        End Function

        Public Shared Function WinWaitActive(Title As String, Text As String, Timeout As Integer) As Integer
            Return 1
        End Function

        ''' <summary>
        ''' Windows come up and finish at once here, so none is still active when polled.
        ''' </summary>
        Public Shared Function WinActive(Title As String, Text As String) As Integer
            Return 0
        End Function

        Public Shared Sub Send(Keys As String, Mode As Integer)
            Console.WriteLine($"AutoItX.Send: {Keys}")
        End Sub

        Public Shared Sub Sleep(Milliseconds As Integer)
            System.Threading.Thread.Sleep(Milliseconds)
        End Sub
    End Class
End Namespace
