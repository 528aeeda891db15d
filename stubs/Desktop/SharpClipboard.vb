' Stand-in for the SharpClipboard library (WK.Libraries.SharpClipboardNS), which no registry here
' serves: a small working replacement with the members that ucBrowser calls. While monitoring, it
' looks at the clipboard's text four times a second on the thread that started it and raises
' ClipboardChanged when the text differs from what it saw last.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Global.WK.Libraries.SharpClipboardNS
    Public Class SharpClipboard
        Public Enum ContentTypes
            Text
        End Enum

        Public Class ClipboardChangedEventArgs
            Inherits EventArgs

            Public ReadOnly ContentType As ContentTypes
            Public ReadOnly Content As Object

            Public Sub New(ContentType As ContentTypes, Content As Object)
                Me.ContentType = ContentType
                Me.Content = Content
            End Sub
        End Class

        Public Event ClipboardChanged As EventHandler(Of ClipboardChangedEventArgs)

        Private WithEvents m_Timer As New Timer With {.Interval = 250}
        Private m_LastText As String

        Public Sub StartMonitoring()
            m_LastText = Clipboard.GetText
            m_Timer.Start()
        End Sub

        Public Sub StopMonitoring()
            m_Timer.Stop()
        End Sub

        Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
            Dim Text As String
            Try
                Text = Clipboard.GetText
            Catch ex As ExternalException
                ' Another program holds the clipboard; the next tick looks again.
                Return
            End Try

            If Text <> m_LastText Then
                m_LastText = Text
                If Text <> String.Empty Then RaiseEvent ClipboardChanged(Me, New ClipboardChangedEventArgs(ContentTypes.Text, Text))
            End If
        End Sub
    End Class
End Namespace
