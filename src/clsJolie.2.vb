Imports System.Environment
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq
Imports System.Windows
Imports Newtonsoft.Json

''' <summary>
''' Every call closes the client before returning, so no connection carries over between requests.
''' </summary>
Public Class clsJolie
    ''' <summary>
    ''' Returned as text instead of thrown. Callers compare against it before parsing JSON.
    ''' </summary>
    Public Const cErrTimeout As String = "ERR: Timeout"
    Private Shared m_TcpClient As TcpClient

    Private Shared Function GetProfile(pid As String) As String
        Return GetResponse($"?cmd=""xml""&pid=""{pid}""&ol=""true""&pers=""true""&raw=""true""")
    End Function

    ''' <summary>
    ''' Returns an empty string when the first connection attempt fails.
    ''' </summary>
    Private Shared Function GetResponse(Command As String) As String
        Dim Result As String = ""
        Dim StreamW As StreamWriter
        Dim StreamR As StreamReader
        Dim idx As Integer

        Try
            If m_TcpClient Is Nothing Then
                Try
                    m_TcpClient = New TcpClient(clsSettings.IpAddress, clsSettings.PortNum)
                    ' 100000 ms, so a single blocking read waits up to 100 seconds.
                    m_TcpClient.ReceiveTimeout = 100000
                Catch ex As Exception
                    If m_TcpClient IsNot Nothing Then m_TcpClient.Close()
                    Return Result
                End Try
            End If

            If Not m_TcpClient.Connected Then
                m_TcpClient.Close()
                m_TcpClient = New TcpClient(clsSettings.IpAddress, clsSettings.PortNum)
                m_TcpClient.ReceiveTimeout = 100000
            End If

            Try
                StreamW = New StreamWriter(m_TcpClient.GetStream)
                StreamR = New StreamReader(m_TcpClient.GetStream)
                StreamR.DiscardBufferedData()
                ' Commands are single lines. AutoFlush sends each one immediately.
                StreamW.AutoFlush = True
                StreamW.WriteLine(Command)

                Try
                    ' Waits for the first reply data, checking up to ten times, 100 ms apart.
                    For idx = 0 To 9
                        Try
                            If StreamR.Peek >= 0 Then Exit For
                        Catch ex As Exception

                        End Try
                        Thread.Sleep(100)
                    Next

                    If StreamR.Peek >= 0 Then
                        Dim sb As New StringBuilder

                        ' Reads until Peek reports nothing more buffered.
                        While StreamR.Peek >= 0
                            sb.Append(ChrW(StreamR.Read))
                        End While
                        Result = sb.ToString

                        Try
                            ' NOTE: Reading of redundant new line fails on one machine
                            ' Not sure why: It works on another windows 10 machine!!
                            Result &= StreamR.ReadLine & vbCrLf
                        Catch
                        End Try
                    Else
                        Result = StreamR.ReadLine
                        If String.IsNullOrEmpty(Result) And idx >= 1000 Then Result = cErrTimeout
                    End If

                    StreamW.Close()
                    StreamR.Close()
                Catch
                    Result = cErrTimeout
                End Try
            Catch ex As Exception
                clsError.ShowError(ex)
            End Try
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        If m_TcpClient IsNot Nothing Then m_TcpClient.Close()

        Return Result
    End Function

    Private Shared Function BringWindowToFront() As Boolean
        Return clsProfiler.BringWindowToFront
    End Function

    Public Shared Function Ping() As Version
        ' 0.0 means no valid reply, whether the plugin is unreachable, returned a non-200 status
        ' or gave an unparsable version.
        Dim Version As New Version(0, 0)

        Try
            Dim Reply As TCPResult = GetResult("?cmd=""ping""")

            ' An empty reply deserializes to Nothing, hence the check.
            If Reply IsNot Nothing AndAlso Reply.HTTPResult = "200" Then
                Version = New Version(Reply.Version)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Version
    End Function

    ''' <summary>
    ''' Returns Nothing on timeout or 404.
    ''' </summary>
    Public Shared Function GetFromHttpJolie(pid As String) As XElement
        Dim Profile As XElement = Nothing
        Dim Message As String = String.Empty

        Try
            Dim ResultString As String

            ResultString = GetProfile(pid)
            If ResultString = cErrTimeout Then
                MessageBox.Show("Timeout", My.Application.Info.ProductName)
            Else
                Dim request = JsonConvert.DeserializeObject(Of TCPResult)(ResultString)

                If request.HTTPResult = "200" Then
                    Profile = XElement.Parse(request.RawData)
                Else
                    If request.HTTPResult <> "404" Then
                        Message = $"Unexpected response: {request.HTTPResult} - {request.Description}"
                        ' Any other status is thrown with a known message so the handler below can
                        ' end the program.
                        Throw New Exception(Message)
                    End If
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
            ' Only the exception thrown above ends the process, matched by its message text.
            If ex.Message = Message Then Environment.Exit(0)
        End Try

        Return Profile
    End Function

    Public Shared Function GetResult(Command As String) As TCPResult
        Try
            Dim Reply As String = GetResponse(Command)

            If Reply <> cErrTimeout Then
                Return JsonConvert.DeserializeObject(Of TCPResult)(Reply)
            Else
                ' "0" marks a local failure, never a status sent by the plugin.
                Return New TCPResult With {.Description = cErrTimeout, .HTTPResult = "0"}
            End If
        Catch ex As Exception
            clsError.ShowError(ex)

            Return New TCPResult With {.Description = ex.Message, .HTTPResult = "0"}
        End Try
    End Function

    Public Shared Sub SelectProfile(ID As String)
        Try
            Dim result As TCPResult = JsonConvert.DeserializeObject(Of TCPResult)(GetResponse($"?cmd=""select""&pid=""{ID}"""))

            ' Success here is judged by Description, not HTTPResult.
            If result.Description = "OK" Then
                BringWindowToFront()
            Else
                MessageBox.Show(result.Description, "OverviewCheck", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Sub EditProfile(ID As String)
        Try
            Dim Reply As String
            Dim result As TCPResult

            ' The window is raised before the menu is triggered.
            BringWindowToFront()

            Reply = GetResponse("?cmd=""trigger""&form=""main""&menu=""mainform""&menupath=""dvd""&menuitem=""edit""")
            If Reply <> cErrTimeout Then
                result = JsonConvert.DeserializeObject(Of TCPResult)(Reply)
            Else
                result = New TCPResult With {.Description = "Timeout", .HTTPResult = "0"}
            End If

            If result.HTTPResult <> "200" Then
                MessageBox.Show(result.Description, "OverviewCheck", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class

''' <summary>
''' Filled from the plugin's JSON by field name. Fields missing from a reply keep their empty
''' defaults.
''' </summary>
Public Class TCPResult
    Public RequestUrl As String = ""
    Public HTTPResult As String = ""
    Public Description As String = ""
    Public Elevated As String = ""
    Public Version As String = ""
    Public RawData As String = ""
End Class
