' Drives the main window of a desktop program through AutoIt. BringWindowToFront finds that window
' by its class TfrmMain, shows it and activates it, and the other routines send keystrokes only
' after it succeeds. RunCommandFile types a command file path into the program's run-command
' dialog and waits for its progress window to close. SelectProfile either uses the TCP route in
' clsJolie or starts a BackgroundWorker: DoWork raises the window off the UI thread, and the
' completion handler then types the ID.
Imports System.IO
Imports System.ComponentModel
Imports System.Windows

Public Class clsProfiler
    Private Const CommandWindowTitle As String = "Run Command File..."
    ''' <summary>
    ''' Alt+F opens the File menu, and six Down presses plus Enter pick the item whose dialog has
    ''' the title CommandWindowTitle, so this depends on that menu's order.
    ''' </summary>
    Private Const ExportCommands As String = "!f{down 6}{enter}"

    Private Shared WithEvents m_bgw As BackgroundWorker

    Public Shared Function BringWindowToFront() As Boolean
        Dim result As Boolean = False

        Try
            Dim hWnd As IntPtr = AutoIt.AutoItX.WinGetHandle("[Class:TfrmMain]", "")

            If (hWnd.ToInt64 <> 0) Then
                ' If the visible bit (2) of the window state is clear, the window is shown with
                ' state 5 (SW_SHOW) and given 500 ms before activation.
                If (AutoIt.AutoItX.WinGetState(hWnd) And 2) = 0 Then
                    AutoIt.AutoItX.WinSetState(hWnd, 5)
                    AutoIt.AutoItX.Sleep(500)
                End If
                AutoIt.AutoItX.WinActivate(hWnd)
                AutoIt.AutoItX.Sleep(500)
                result = True
            Else
                MessageBox.Show("DVD Profiler is not running")
            End If

        Catch e As Exception
            clsError.ShowError(e)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' WinExists yields 1 or 0, which converts to Boolean; after an exception the function falls
    ''' through and returns False.
    ''' </summary>
    Public Shared Function IsProfilerRunning() As Boolean
        Try
            Return AutoIt.AutoItX.WinExists("[Class:TfrmMain]", "")
        Catch e As Exception
            clsError.ShowError(e)
        End Try
    End Function

    Public Shared Sub RunCommandFile(CommandFile As String)
        Try
            If (File.Exists(CommandFile)) Then
                If (BringWindowToFront()) Then
                    Dim Active = AutoIt.AutoItX.WinWaitActive("[Class:TfrmMain]", "", 0)

                    If (Active <> 0) Then
                        AutoIt.AutoItX.Sleep(10)
                        AutoIt.AutoItX.Send(ExportCommands, 0)
                        AutoIt.AutoItX.Sleep(10)
                        ' Waits up to 100 s for the dialog, then types the path and presses Enter;
                        ' the short sleeps give the window time to accept keys.
                        AutoIt.AutoItX.WinWait(CommandWindowTitle, "", 100)
                        AutoIt.AutoItX.Sleep(10)
                        ' Mode 1 types the path as it is, with no key names or modifiers.
                        AutoIt.AutoItX.Send(CommandFile, 1)
                        AutoIt.AutoItX.Send(vbCrLf, 0)

                        ' The progress window must appear within 5 s. The loop then polls every
                        ' 500 ms and returns as soon as that window is no longer the active one.
                        If (AutoIt.AutoItX.WinWait("[Class:TfrmGeneralProgress]", "", 5) <> 0) Then
                            While (AutoIt.AutoItX.WinActive("[Class:TfrmGeneralProgress]", "") = 1)
                                AutoIt.AutoItX.Sleep(500)
                            End While
                        Else
                            clsError.ShowError("Could not find export window!")
                        End If
                    End If
                End If
            Else
                MessageBox.Show(String.Format("Command file not found:{0}{1}", vbCrLf, CommandFile), "ProfilerQuery", MessageBoxButton.OK, MessageBoxImage.Stop)
            End If
        Catch e As Exception
            clsError.ShowError(e)
        End Try
    End Sub

    Public Shared Sub RunCommandFile(Data As List(Of String))
        Try
            ' The temp file always has the same name, so each call overwrites the previous command
            ' file.
            Dim CommandFile As String = Path.GetTempPath() & "CommandFile.txt"

            File.WriteAllLines(CommandFile, Data.ToArray())

            RunCommandFile(CommandFile)
        Catch e As Exception
            clsError.ShowError(e)
        End Try
    End Sub

    Public Shared Sub RunCustom(KeyStrokes As String)
        Try
            If (BringWindowToFront()) Then
                Dim Active = AutoIt.AutoItX.WinWaitActive("[Class:TfrmMain]", "", 0)

                If (Active <> 0) Then
                    AutoIt.AutoItX.Send(KeyStrokes, 0)
                End If
            End If
        Catch e As Exception
            clsError.ShowError(e)
        End Try
    End Sub

    ''' <summary>
    ''' A new BackgroundWorker is created on each call. Because m_bgw is WithEvents, the assignment
    ''' attaches the DoWork and RunWorkerCompleted handlers.
    ''' </summary>
    Friend Shared Sub SelectProfile(ID As String)
        Try
            If clsSettings.UseHttpJolie Then
                clsJolie.SelectProfile(ID)
            Else
                m_bgw = New BackgroundWorker
                m_bgw.RunWorkerAsync(ID)
            End If
        Catch e As Exception
            clsError.ShowError(e)
        End Try
    End Sub

    Private Shared Sub m_bgw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bgw.DoWork
        Try
            If Not BringWindowToFront() Then Exit Sub
            System.Threading.Thread.Sleep(500)

            ' Passes the ID through so the completed handler can send it. If the window was not
            ' brought to the front or an exception occurs first, Result stays Nothing.
            e.Result = e.Argument
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Shared Sub m_bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
        Try
            ' RunWorkerCompleted runs on the starting thread when that thread has a
            ' synchronization context. Setting m_bgw to Nothing detaches the handlers from the
            ' finished worker.
            Dim ID As String = e.Result
            m_bgw = Nothing
            ' No keys go to whatever other window is active.
            If ID Is Nothing Then Exit Sub

            ' Presses Alt+F10 in the main window, then types the ID and Enter after 300 ms.
            AutoIt.AutoItX.Send("!{F10}", 0)
            AutoIt.AutoItX.Sleep(300)
            AutoIt.AutoItX.Send(ID & vbCrLf, 0)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
