Imports System.Windows
Imports System.Windows.Navigation

Public Class winAbout

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub


    Private Sub hlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs) Handles hlink.RequestNavigate
        Try
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
            e.Handled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' The build date is the last-write time of the running assembly's file, not a date
            ' stored in the program.
            Dim BuildDate As Date = New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location).LastWriteTime

            txtProgram.Text = My.Application.Info.ProductName

            With My.Application.Info.Version
                txtVersion.Text = String.Format("Version {0}.{1}.{2} {3}", .Major, .Minor, .Build, BuildDate.ToShortDateString)
            End With

            txtCopyright.Text = My.Application.Info.Copyright

            Dim NewVersion As String = clsUpdate.CheckUpdate
            ' An empty string from the update check means the program is current, so only one of
            ' the two panels is made visible.
            If NewVersion = String.Empty Then
                brdCurrent.Visibility = Visibility.Visible
            Else
                brdNewVersion.Visibility = Visibility.Visible
                txtNewVer.Text = String.Format("Version {0} is available.", NewVersion)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


End Class
