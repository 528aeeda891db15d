' Shows an error report on load with the product, version, current time, OS name and a shortened
' exception text. The email button builds a mailto link from these fields and opens it through
' Process.Start. The window closes after that attempt, whether it succeeds or fails.
Imports System.Text
Imports System.Windows

Class winError
    Private m_Ex As Exception

    Public Sub New(ex As Exception)
        InitializeComponent()
        m_Ex = ex
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub


    Private Sub winError_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        With My.Application.Info
            txtProgram.Text = .ProductName
            txtVersion.Text = String.Format("{0}.{1}.{2}", .Version.Major, .Version.Minor, .Version.Build)
        End With
        txtTime.Text = Now.ToShortDateString & " " & Now.ToLongTimeString
        txtOS.Text = My.Computer.Info.OSFullName

        txtError.Text = FilterErrorText(m_Ex.ToString)
    End Sub

    ''' <summary>
    ''' Keeps the first line of the exception text plus every line naming a .vb: source position.
    ''' Splitting on CR leaves each later piece starting with its LF, so the kept lines stay
    ''' separated by bare line feeds.
    ''' </summary>
    Private Function FilterErrorText(ErrorText As String) As String
        Dim Txt() As String = ErrorText.Split(CChar(vbCr))
        Dim sb As New StringBuilder

        sb.Append(Txt(0))
        For Each s As String In Txt
            If s.Contains(".vb:") Then sb.Append(s)
        Next

        Return sb.ToString
    End Function


    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click
        Try
            Dim EmailAddress As String = "developer@mail.example"
            Dim Subject As String = String.Format("Error in {0}", txtProgram.Text)
            ' A mailto body takes percent-encoded text. The error text breaks its lines with bare
            ' line feeds, which are written as %0D%0A.
            Dim Body As String = String.Format(
                "{0} ver. {1}%0D%0A" &
                "Time: {2}%0D%0A" &
                "OS: {3}%0D%0A%0D%0A" &
                "{4}",
                txtProgram.Text, txtVersion.Text, txtTime.Text, txtOS.Text, Uri.EscapeDataString(txtError.Text.Replace(vbLf, vbCrLf)))

            Dim tmp As String = String.Format("mailto:{0}?subject={1}&body={2}", EmailAddress, Subject, Body)

            Process.Start(tmp)

        Catch ex As Exception
            ' Any failure building or launching the mail link gets a plain message box instead of
            ' the shared error window.
            MessageBox.Show("Unable to create email")

        Finally
            Close()
        End Try
    End Sub

End Class
