' A WPF user control that wraps a WebView2 browser and funnels every navigation through BrowseTo,
' which rewrites several imdb host variants to imdb.com first. Navigation can start from Enter in
' the address box, from clipboard text that matches IsValidURL while monitoring is on, from Ctrl+C
' via clsSloppyCopy.SloppyCopy, or from a new-window request made without Ctrl. When each
' navigation completes, the address box shows the final URL. A title page is then followed
' automatically by its fullcredits page, and ArrowControl reports whether back and forward are
' available. New-window interception starts only after WebView2 initialization completes and
' m_Core is set.
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports System.Text.RegularExpressions
Imports WK.Libraries.SharpClipboardNS

Public Class ucBrowser
    ''' <summary>
    ''' Raised after every completed navigation, so a host can enable or disable its back and
    ''' forward buttons from the two flags.
    ''' </summary>
    Public Event ArrowControl(ByVal sender As Object, ByVal e As ArrowEventArgs)
    Public Structure ArrowEventArgs
        Public CanGoBack As Boolean
        Public CanGoForward As Boolean
    End Structure

    ''' <summary>
    ''' Nothing while monitoring is off; StartMonitoringClipboard creates it and
    ''' StopMonitoringClipboard releases it.
    ''' </summary>
    Private m_ClipboardMonitor As SharpClipboard

    ''' <summary>
    ''' Stays Nothing until webView_CoreWebView2InitializationCompleted assigns it, so new-window
    ''' requests before then get default WebView2 handling.
    ''' </summary>
    Private WithEvents m_Core As CoreWebView2

    Public Sub Back()
        Try
            If webView.CanGoBack Then
                webView.GoBack()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub BrowseTo(ByVal URL As String)
        Try
            Dim newURL As String = URL.Replace(".imdb.it", ".imdb.com").Replace("us.imdb.com", "www.imdb.com").Replace("akas.imdb.com", "www.imdb.com").Replace("imdb.de", "imdb.com").Replace("french.imdb.com", "www.imdb.com")
            ' UriBuilder takes http:// for an address with no scheme, which IsValidURL accepts.
            webView.Source = New UriBuilder(newURL).Uri
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ClipboardMonitor_ClipboardChanged(ByVal sender As Object, ByVal e As SharpClipboard.ClipboardChangedEventArgs)
        Try
            ' Only text content is considered, and only when it matches IsValidURL; the clipboard
            ' is emptied only after that navigation has been requested.
            If (e.ContentType = SharpClipboard.ContentTypes.Text) Then
                If IsValidURL(CStr(e.Content)) Then
                    BrowseTo(CStr(e.Content))
                    Clipboard.Clear()
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub Forward()
        Try
            If webView.CanGoForward Then
                webView.GoForward()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False both for a non-match and when matching throws, after the error has been shown.
    ''' The pattern takes an optional http or https scheme, a host with at least one dot, and at
    ''' least one more URL character, so "imdb.com/title/tt1" passes and "hello world" fails on the
    ''' space.
    ''' </summary>
    Private Function IsValidURL(ByVal URL As String) As Boolean
        Dim rtnBoolean As Boolean = False

        Try
            Const pattern As String = "^(?:http(s)?:\/\/)?[\w.-]+(?:\.[\w\.-]+)+[\w\-\._~:/?#[\]@!\$&'\(\)\*\+,;=.]+$"
            Dim objRegExPattern As Regex = New Regex(pattern, (RegexOptions.IgnoreCase Or RegexOptions.Compiled))

            rtnBoolean = objRegExPattern.IsMatch(URL)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return rtnBoolean
    End Function

    Private Sub m_Core_NewWindowRequested(sender As Object, e As CoreWebView2NewWindowRequestedEventArgs)
        Try
            ' Without Ctrl, the requested URL loads in this same view and marking the request
            ' handled suppresses the new window; with Ctrl held, WebView2 opens the window in its
            ' default way.
            If Not My.Computer.Keyboard.CtrlKeyDown Then
                BrowseTo(e.Uri)
                e.Handled = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub StartMonitoringClipboard()
        Try
            Clipboard.Clear()

            ' Stop sets m_ClipboardMonitor to Nothing, so each restart creates a new instance and
            ' attaches the handler exactly once to it.
            If m_ClipboardMonitor Is Nothing Then
                m_ClipboardMonitor = New SharpClipboard
                AddHandler m_ClipboardMonitor.ClipboardChanged, AddressOf ClipboardMonitor_ClipboardChanged
            End If

            m_ClipboardMonitor.StartMonitoring()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub StopMonitoringClipboard()
        Try
            If Not m_ClipboardMonitor Is Nothing Then
                m_ClipboardMonitor.StopMonitoring()
                m_ClipboardMonitor = Nothing
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub txtUrl_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles txtUrl.KeyUp
        Try
            ' Enter is the only key that navigates, and the typed text still goes through
            ' BrowseTo's host rewrites and scheme defaulting.
            If (e.Key = Input.Key.Enter) Then
                BrowseTo(txtUrl.Text)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub webView_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles webView.CoreWebView2InitializationCompleted
        Try
            ' This handler is where the core object first becomes available, so the
            ' NewWindowRequested handler is attached here.
            m_Core = webView.CoreWebView2
            AddHandler m_Core.NewWindowRequested, AddressOf m_Core_NewWindowRequested
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub webView_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles webView.NavigationCompleted
        Try
            ' Static, so the value survives between navigations: it holds the credits URL that
            ' this handler requested until that exact page finishes loading.
            Static strFullcredits As String = String.Empty
            Dim strCoreSource As String = webView.CoreWebView2.Source

            txtUrl.Text = strCoreSource

            ' The CanGoForward test stops the redirect when the user returns to a title page with
            ' Back, because a forward entry exists then; without it, Back would bounce straight to
            ' the credits page again.
            If strCoreSource.StartsWith("https://www.imdb.com/title/tt") AndAlso Not strCoreSource.Contains("fullcredits") AndAlso Not webView.CanGoForward Then
                ' The credits page follows the title's path, with or without a query part.
                Dim TitleUri As New Uri(strCoreSource)
                strFullcredits = $"{TitleUri.GetLeftPart(UriPartial.Path).TrimEnd("/"c)}/fullcredits/{TitleUri.Query}"
                BrowseTo(strFullcredits)
            ElseIf strCoreSource = strFullcredits Then
                'Fullcredits page is loaded so we can empty check variable and copy PID to clipboard
                strFullcredits = String.Empty
                Clipboard.SetText(g_ImdbPerson)
            End If

            ' Returns keyboard focus to the view so that its PreviewKeyDown handler receives the
            ' following Backspace and Ctrl+C presses.
            webView.Focus()

            ' Also raised for the title page that precedes the automatic credits redirect, so
            ' hosts receive two updates for that sequence.
            RaiseEvent ArrowControl(Me, New ArrowEventArgs With {
                                    .CanGoForward = webView.CanGoForward,
                                    .CanGoBack = webView.CanGoBack
                                   })
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub webView_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles webView.PreviewKeyDown
        Try
            If e.Key = Key.Back Then
                If webView.CanGoBack Then
                    webView.GoBack()
                End If
            End If

            If My.Computer.Keyboard.CtrlKeyDown Then
                If e.Key = Key.C Then
                    ' SloppyCopy gets the clipboard's text content, and an empty result means no
                    ' navigation.
                    Dim strContent As String = clsSloppyCopy.SloppyCopy(CStr(Clipboard.GetData(DataFormats.Text)))

                    If strContent <> String.Empty Then
                        BrowseTo(strContent)
                    End If
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
