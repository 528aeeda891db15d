' A WPF settings dialog that copies the values in clsSettings into its controls when it loads, and
' writes them back only when OK passes validation. Two fields hold the radio-button choices until
' then. The Jolie checkbox handlers enable or grey out the IP, port, local-IP and auto-group
' controls, and the Checked handler pings first, unchecking the box when the ping returns version
' 0.0. Setting DialogResult ends the dialog: True after a save, False on cancel.
Imports System.Net
Imports System.Windows
Imports System.Windows.Media

Public Class winSettings

    ''' <summary>
    ''' Pending Imdb choice; Loaded copies the stored value here and the Imdb radio Click handlers
    ''' replace it, and OK saves it.
    ''' </summary>
    Dim ImdbSetting As clsSettings.eImdbInternal

    ''' <summary>
    ''' Pending flagging choice, filled only by the rboAll, rboNone and rboNines Checked handlers;
    ''' if none of them fires it keeps the enum's default.
    ''' </summary>
    Dim AutoFlagging As clsSettings.eFlagging

#Region "Constructor"

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region "Buttons"

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.DialogResult = False

    End Sub

    ''' <summary>
    ''' All three checks run before anything is saved, so every problem is reported in one message
    ''' and no setting changes unless all pass.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Try
            Dim LstErrors As New List(Of String)
            Dim TestAddress As IPAddress = Nothing

            If Not IPAddress.TryParse(Me.txtIpAddress.Text, TestAddress) Then LstErrors.Add("Invalid IP Address!")
            If Not IsNumeric(Me.txtPortNum.Text) Then LstErrors.Add("Port number must be numeric!")
            If Not IsNumeric(Me.txtMaxDiff.Text) Then LstErrors.Add("Max diff must be numeric!")

            If LstErrors.Count = 0 Then

                clsSettings.IpAddress = Me.txtIpAddress.Text
                ' IsNumeric passes text that CInt cannot take, such as a number beyond Integer
                ' range; CInt then throws and the Catch below reports it with the dialog still
                ' open.
                clsSettings.PortNum = CInt(Me.txtPortNum.Text)
                clsSettings.UseHttpJolie = Me.chkUseJolie.IsChecked
                clsSettings.UseLocalIP = Me.chkUseLocalIP.IsChecked
                clsSettings.MaxAgeDiff = Me.txtMaxDiff.Text
                clsSettings.ImdbInternal = ImdbSetting
                clsSettings.AutoHide = chkAutoHide.IsChecked
                clsSettings.AutoFlag = AutoFlagging
                clsSettings.Allow9999 = chkAllow9999.IsChecked

                Me.DialogResult = True

            Else

                ' Two failures show as "Error: Invalid IP Address!, Port number must be numeric!";
                ' DialogResult stays unset, so the window stays open.
                MessageBox.Show("Error: " & String.Join(", ", LstErrors.ToArray))

            End If


        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub chkUseJolie_Checked(sender As Object, e As RoutedEventArgs) Handles chkUseJolie.Checked

        Try
            ' A ping result of version 0.0 counts as unreachable; any other version enables the
            ' connection controls.
            If clsJolie.Ping <> New Version(0, 0) Then

                Me.tbIpAddress.Foreground = Brushes.Black
                Me.tbPortNum.Foreground = Brushes.Black
                Me.txtIpAddress.IsEnabled = True
                Me.txtPortNum.IsEnabled = True
                Me.chkUseLocalIP.IsEnabled = True

                Call SetGbAuto(True)

            Else

                MessageBox.Show("HTTPJolie cannot be enabled")
                ' Unchecking here raises chkUseJolie_Unchecked, which also greys out the IP and
                ' port controls.
                Me.chkUseJolie.IsChecked = False
                Call SetGbAuto(False)

            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Mirrors the success branch of the Checked handler, so the connection controls can be used
    ''' only while the box is ticked.
    ''' </summary>
    Private Sub chkUseJolie_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkUseJolie.Unchecked

        Try
            Me.tbIpAddress.Foreground = Brushes.Gray
            Me.tbPortNum.Foreground = Brushes.Gray
            Me.txtIpAddress.IsEnabled = False
            Me.txtPortNum.IsEnabled = False
            Me.chkUseLocalIP.IsEnabled = False
            Call SetGbAuto(False)
        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Runs only on checking; unchecking leaves the fetched address in the box.
    ''' </summary>
    Private Sub chkUseLocalIP_Checked(sender As Object, e As RoutedEventArgs) Handles chkUseLocalIP.Checked

        Me.txtIpAddress.Text = clsSettings.GetIpAddress

    End Sub

#End Region

#Region "Imdb Radiobuttons"

    ''' <summary>
    ''' Click, unlike Checked, is not raised when Loaded sets IsChecked, so Loaded assigns
    ''' ImdbSetting itself.
    ''' </summary>
    Private Sub rboAlways_Click(sender As Object, e As RoutedEventArgs) Handles rboAlways.Click

        ImdbSetting = clsSettings.eImdbInternal.Always

    End Sub

    Private Sub rboIfMaximized_Click(sender As Object, e As RoutedEventArgs) Handles rboIfMaximized.Click

        ImdbSetting = clsSettings.eImdbInternal.IfMaximized

    End Sub

    Private Sub rboNever_Click(sender As Object, e As RoutedEventArgs) Handles rboNever.Click

        ImdbSetting = clsSettings.eImdbInternal.Never

    End Sub

#End Region

    Private Sub SetGbAuto(Enable As Boolean)

        Try
            If Enable Then

                Me.gbAuto.BorderBrush = Brushes.Green
                Me.gbAuto.IsEnabled = True
                Me.gbAuto.Foreground = Brushes.Black
                Me.chkAutoHide.Foreground = Brushes.Black

            Else

                Me.gbAuto.BorderBrush = Brushes.Gray
                Me.gbAuto.IsEnabled = False
                Me.gbAuto.Foreground = Brushes.Gray
                Me.chkAutoHide.Foreground = Brushes.Gray

            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try


    End Sub

    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            ' checkmarks / text
            Me.chkUseJolie.IsChecked = clsSettings.UseHttpJolie
            ' The box, not the setting: the Checked handler unchecks it when the ping fails.
            Call SetGbAuto(Me.chkUseJolie.IsChecked)

            ' Checking this box raises chkUseLocalIP_Checked, which fills the IP box, but the next
            ' line overwrites it with the stored address; the test below fetches the local address
            ' again.
            Me.chkUseLocalIP.IsChecked = clsSettings.UseLocalIP
            Me.txtIpAddress.Text = clsSettings.IpAddress

            Me.txtPortNum.Text = clsSettings.PortNum

            If Me.chkUseLocalIP.IsChecked Then Me.txtIpAddress.Text = clsSettings.GetIpAddress


            Me.txtMaxDiff.Text = clsSettings.MaxAgeDiff.ToString

            ' Imdb radio buttons
            Me.ImdbSetting = clsSettings.ImdbInternal
            ' A stored value matching no case leaves every Imdb button unchecked while ImdbSetting
            ' keeps that value.
            Select Case Me.ImdbSetting

                Case clsSettings.eImdbInternal.Never
                    Me.rboNever.IsChecked = True

                Case clsSettings.eImdbInternal.Always
                    Me.rboAlways.IsChecked = True

                Case clsSettings.eImdbInternal.IfMaximized
                    Me.rboIfMaximized.IsChecked = True

            End Select

            ' Automagic radio buttons
            Select Case clsSettings.AutoFlag
                Case clsSettings.eFlagging.None
                    Me.rboNone.IsChecked = True

                Case clsSettings.eFlagging.All
                    Me.rboAll.IsChecked = True

                Case clsSettings.eFlagging.Nines
                    Me.rboNines.IsChecked = True

            End Select

            ' Automagic autohide checkbox
            Me.chkAutoHide.IsChecked = clsSettings.AutoHide

            ' Allow 9999 checkbox
            Me.chkAllow9999.IsChecked = clsSettings.Allow9999
            ' Nines may already be checked from the stored value; disabling it does not uncheck
            ' it.
            If chkAllow9999.IsChecked = False Then rboNines.IsEnabled = False

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Raised both by user clicks and when Loaded sets IsChecked, so these three handlers are what
    ''' load AutoFlagging from the stored value.
    ''' </summary>
    Private Sub rboAll_Checked(sender As Object, e As RoutedEventArgs) Handles rboAll.Checked

        AutoFlagging = clsSettings.eFlagging.All

    End Sub

    Private Sub rboNone_Checked(sender As Object, e As RoutedEventArgs) Handles rboNone.Checked

        AutoFlagging = clsSettings.eFlagging.None

    End Sub

    Private Sub rboNines_Checked(sender As Object, e As RoutedEventArgs) Handles rboNines.Checked

        AutoFlagging = clsSettings.eFlagging.Nines

    End Sub

    Private Sub chkAllow9999_Click(sender As Object, e As RoutedEventArgs) Handles chkAllow9999.Click

        Try
            rboNines.IsEnabled = chkAllow9999.IsChecked

            If rboNines.IsEnabled = False Then

                ' Moving the selection to None raises rboNone_Checked, so AutoFlagging becomes
                ' None and a disabled option is not saved by OK.
                If rboNines.IsChecked Then rboNone.IsChecked = True

            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

    End Sub

End Class
