' Shows a status message in txtInfo, orange when IsStart is True and light green otherwise; a
' finish message starts a 3-second timer that clears the text and resets the background to white.
Imports System.Windows.Media

Public Class ucInfo
    Private WithEvents timer As New System.Windows.Threading.DispatcherTimer()

    Public Sub ShowInfo(ByVal Message As String, ByVal IsStart As Boolean)
        Try
            txtInfo.Text = Message

            If IsStart Then
                txtInfo.Background = Brushes.Orange
            Else
                txtInfo.Background = Brushes.LightGreen
                timer.Interval = New TimeSpan(0, 0, 3)
                timer.Start()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub timer_Tick(sender As Object, e As System.EventArgs) Handles timer.Tick
        Try
            ' Stopping on the first tick makes the timer one-shot. A start message shown while a
            ' finish timer is pending is still cleared by that tick.
            timer.Stop()
            txtInfo.Text = String.Empty
            txtInfo.Background = Brushes.White
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
