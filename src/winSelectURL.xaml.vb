' Shows a dialog where the user picks one link from a list the caller fills through AddURL before
' showing it; OK or a double-click stores the chosen item in SelectedURL and closes with a true
' result, Cancel with false.
Imports System.Windows

Public Class winSelectURL
    Public SelectedURL As String

    Public Sub AddURL(URL As String)
        lstLinks.Items.Add(URL)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        SelectedURL = CStr(lstLinks.SelectedValue)
        DialogResult = True
    End Sub

    Private Sub lstLinks_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lstLinks.SelectionChanged
        ' A SelectedIndex of -1 means nothing is chosen, so OK is disabled then.
        btnOK.IsEnabled = (lstLinks.SelectedIndex >= 0)
    End Sub

    Private Sub winSelectURL_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtInfo.Text = $"There are {lstLinks.Items.Count} links for this person. Please chose one."
    End Sub

    Private Sub lstLinks_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstLinks.MouseDoubleClick
        If lstLinks.SelectedIndex >= 0 Then
            ' Reuses the OK handler so a double-click stores the selection and closes the dialog
            ' the same way.
            btnOK_Click(btnOK, Nothing)
        End If
    End Sub
End Class
