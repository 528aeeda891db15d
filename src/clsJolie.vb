' Sends one command line per request to a local service over TCP and reads back a JSON reply that
' Newtonsoft.Json maps onto TCPResult. GetResponse owns the single shared TcpClient: it connects
' using clsSettings.IpAddress and PortNum, writes the command, waits for the reply and closes the
' client again. The public methods build the commands for ping, profile fetch, selection and the
' edit trigger. They then turn the cErrTimeout marker and the HTTPResult codes into return values,
' message boxes or clsError.ShowError.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Xml.Linq
Imports Newtonsoft.Json

Public Class clsJolie
    ''' <summary>
    ''' GetResponse returns this in place of a reply, and it is not JSON, so callers test for it
    ''' before deserializing.
    ''' </summary>
    Public Const cErrTimeout As String = "ERR: Timeout"

    Private Shared m_TcpClient As TcpClient

    Private Shared Function GetProfile(pid As String) As String
        Return GetResponse(String.Format("?cmd=""xml""&pid=""{0}""&ol=""true""&pers=""true""&raw=""true""", pid))
    End Function

    ''' <summary>
    ''' Returns the raw reply, cErrTimeout when no usable reply arrives, or an empty string when the
    ''' first connect fails. It uses the shared m_TcpClient without locking, so calls must not
    ''' overlap.
    ''' </summary>
    Private Shared Function GetResponse(Command As String) As String
        Dim outdata As String = ""

        Try
            If m_TcpClient Is Nothing Then
                Try
                    m_TcpClient = New TcpClient(clsSettings.IpAddress, CInt(clsSettings.PortNum))
                    m_TcpClient.ReceiveTimeout = 100000
                Catch ex As Exception
                    If m_TcpClient IsNot Nothing Then
                        m_TcpClient.Close()
                    End If
                    Return outdata
                End Try
            End If

            ' A client left unconnected by an earlier call is closed and replaced by a new
            ' connection to the same settings.
            If (m_TcpClient.Connected = False) Then
                m_TcpClient.Close()
                m_TcpClient = New TcpClient(clsSettings.IpAddress, CInt(clsSettings.PortNum))
                m_TcpClient.ReceiveTimeout = 100000
            End If

            Try
                Dim SW As StreamWriter = New StreamWriter(m_TcpClient.GetStream())
                Dim SR As StreamReader = New StreamReader(m_TcpClient.GetStream())

                SR.DiscardBufferedData()
                SW.AutoFlush = True

                SW.WriteLine(Command)

                Try
                    ' We are waiting for that first character for a max time of 1 sec.
                    Dim counter As Integer = 0
                    ' Exceptions from Peek are ignored, and counter reaches 10 only if all ten 100
                    ' ms polls saw no data.
                    Do While counter < 10
                        Try
                            If SR.Peek >= 0 Then
                                Exit Do
                            End If
                        Catch ex As Exception

                        End Try
                        Thread.Sleep(100)
                        counter += 1
                    Loop

                    ' Copies what Peek reports as available, then ReadLine adds the rest of the
                    ' current line plus CRLF; if that ReadLine fails, the text already read is
                    ' kept.
                    If SR.Peek >= 0 Then
                        ' We have a character.
                        Dim sb As New StringBuilder
                        While SR.Peek >= 0
                            sb.Append(ChrW(SR.Read))
                        End While
                        outdata = sb.ToString
                        Try
                            outdata = outdata & SR.ReadLine & vbCrLf
                        Catch
                        End Try
                    Else
                        ' No character yet
                        outdata = SR.ReadLine
                        ' Nothing arrived during the poll, so ReadLine above blocked for up to the
                        ' 100 s receive timeout; an empty or Nothing line becomes cErrTimeout.
                        If (String.IsNullOrEmpty(outdata) And counter >= 10) Then
                            outdata = cErrTimeout
                        End If
                    End If

                    SW.Close()
                    SR.Close()
                Catch
                    ' Any write or read failure is reported as cErrTimeout instead of being shown,
                    ' including a ReadLine that throws when the receive timeout runs out.
                    outdata = cErrTimeout
                End Try
            Catch e As Exception
                clsError.ShowError(e)
            End Try

        Catch e As Exception
            clsError.ShowError(e)
        End Try

        If m_TcpClient IsNot Nothing Then
            m_TcpClient.Close()
        End If
        Return outdata
    End Function

    Private Shared Function BringWindowToFront() As Boolean
        Return clsProfiler.BringWindowToFront()
    End Function

    ''' <summary>
    ''' Yields 0.0 unless the reply has HTTPResult "200" and a Version that parses. For example,
    ''' Version "1.2" gives 1.2, while a timeout carries "0" and keeps 0.0.
    ''' </summary>
    Public Shared Function Ping() As System.Version
        Dim Result As New System.Version(0, 0)
        Try
            Dim R As TCPResult = GetResult("?cmd=""ping""")
            If (R IsNot Nothing AndAlso R.HTTPResult = "200") Then
                Result = New System.Version(R.Version)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' A "200" reply parses RawData as XML, "404" quietly returns Nothing, and a timeout shows a
    ''' box and returns Nothing. Any other status is thrown, with its text held in thrownExp.
    ''' </summary>
    Public Shared Function GetFromHttpJolie(pid As String) As XElement
        Dim result As XElement = Nothing
        Dim thrownExp = String.Empty

        Try
            Dim strResponse = GetProfile(pid)

            If (strResponse = cErrTimeout) Then
                MessageBox.Show("Timeout", My.Application.Info.ProductName)
            Else
                Dim JSONResult As TCPResult = JsonConvert.DeserializeObject(Of TCPResult)(strResponse)

                If JSONResult.HTTPResult = "200" Then
                    'success
                    result = XElement.Parse(JSONResult.RawData)
                ElseIf JSONResult.HTTPResult <> "404" Then
                    thrownExp = $"Unexpected response: {JSONResult.HTTPResult} - {JSONResult.Description}"
                    Throw New Exception(thrownExp)
                End If
            End If
        Catch e As Exception
            clsError.ShowError(e)

            ' Only that unexpected-status exception ends the process, with exit code 0, after it
            ' has been shown; JSON or XML parse errors just return Nothing.
            If e.Message = thrownExp Then
                Environment.Exit(0)
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Timeouts and exceptions both become a TCPResult with HTTPResult "0" and the reason in
    ''' Description, so callers can check the status field alone.
    ''' </summary>
    Public Shared Function GetResult(Command As String) As TCPResult
        Try
            Dim strResponse As String = GetResponse(Command)

            If (strResponse <> cErrTimeout) Then
                Dim TCPResult As TCPResult = JsonConvert.DeserializeObject(Of TCPResult)(strResponse)
                Return TCPResult
            Else
                Dim TCPResult As New TCPResult
                TCPResult.Description = cErrTimeout
                TCPResult.HTTPResult = "0"
                Return TCPResult
            End If
        Catch e As Exception
            clsError.ShowError(e)
            Dim TCPResult As New TCPResult
            TCPResult.Description = e.Message
            TCPResult.HTTPResult = "0"
            Return TCPResult
        End Try
    End Function

    ''' <summary>
    ''' Only a Description of exactly "OK" raises the main window, and any other text is shown as a
    ''' warning. A timeout or empty reply makes this fail and reaches clsError.ShowError.
    ''' </summary>
    Public Shared Sub SelectProfile(ID As String)
        Try
            Dim result As TCPResult = JsonConvert.DeserializeObject(Of TCPResult)(GetResponse(String.Format("?cmd=""select""&pid=""{0}""", ID)))
            If (result.Description = "OK") Then
                BringWindowToFront()
            Else
                MessageBox.Show(result.Description, "OverviewCheck", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch e As Exception
            clsError.ShowError(e)
        End Try
    End Sub

    ''' <summary>
    ''' Raises the main window, then triggers the edit item of the main form's menu; any status
    ''' other than "200", including the built-in timeout result, is shown as a warning.
    ''' </summary>
    Public Shared Sub EditProfile(ID As String)
        Try
            BringWindowToFront()

            Dim strResponse = GetResponse("?cmd=""trigger""&form=""main""&menu=""mainform""&menupath=""dvd""&menuitem=""edit""")

            Dim TCPResult As TCPResult

            If (strResponse <> cErrTimeout) Then
                TCPResult = JsonConvert.DeserializeObject(Of TCPResult)(strResponse)
            Else
                TCPResult = New TCPResult
                TCPResult.Description = "Timeout"
                TCPResult.HTTPResult = "0"
            End If

            If (TCPResult.HTTPResult <> "200") Then
                MessageBox.Show(TCPResult.Description, "OverviewCheck", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch e As Exception
            clsError.ShowError(e)
        End Try
    End Sub
End Class

''' <summary>
''' Newtonsoft.Json fills these fields by name. All of them are strings, so status checks compare
''' text such as "200", and fields absent from the reply stay empty.
''' </summary>
Public Class TCPResult
    Public RequestUrl As String = ""
    Public HTTPResult As String = ""
    Public Description As String = ""
    Public Elevated As String = ""
    Public Version As String = ""
    Public RawData As String = ""
End Class
