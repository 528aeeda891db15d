' Stand-in for DVD Profiler's HTTPJolie plugin, which needs DVD Profiler on Windows. It loads a
' collection export and answers on 127.0.0.1 as the plugin does: for each connection one request
' line, ?cmd="name"&key="value"&..., and one line of JSON back. It prints each request and what
' it did. Start: JolieServer.exe collection.xml [port] (under Mono: mono JolieServer.exe ...).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Public Class JolieServer
    Public Const Version As String = "1.0"

    ''' <summary>
    ''' The fields of the program's TCPResult.
    ''' </summary>
    Private Class Reply
        Public RequestUrl As String
        Public HTTPResult As String = "200"
        Public Description As String = "OK"
        Public Version As String = JolieServer.Version
        Public RawData As String = ""
    End Class

    Private ReadOnly m_CollectionFile As String
    Private ReadOnly m_Collection As XDocument
    Private ReadOnly m_Listener As TcpListener
    Private ReadOnly m_Flagged As New List(Of String)

    Public Shared Sub Main(Args() As String)
        Dim Port As Integer = If(Args.Length > 1, CInt(Args(1)), 41415)
        Dim Server As New JolieServer(Args(0), Port)
        Console.WriteLine($"HTTPJolie stand-in {Version} on 127.0.0.1:{Port}, collection {Args(0)}")
        Server.Serve()
    End Sub

    Public Sub New(CollectionFile As String, Port As Integer)
        m_CollectionFile = CollectionFile
        m_Collection = XDocument.Load(CollectionFile)
        m_Listener = New TcpListener(IPAddress.Loopback, Port)
        m_Listener.Start()
    End Sub

    ''' <summary>
    ''' Answers one connection after another; it does not return.
    ''' </summary>
    Public Sub Serve()
        Do
            Using Client As TcpClient = m_Listener.AcceptTcpClient
                Dim Stream As NetworkStream = Client.GetStream
                Dim Request As String = If(New StreamReader(Stream).ReadLine, String.Empty)
                Dim Result As Reply = Answer(Request)
                Console.WriteLine($"{Request} -> {Result.HTTPResult} {Result.Description}")

                Dim Writer As New StreamWriter(Stream)
                Writer.WriteLine(JsonConvert.SerializeObject(Result))
                Writer.Flush()
            End Using
        Loop
    End Sub

    Private Function Answer(Request As String) As Reply
        Dim Result As New Reply With {.RequestUrl = Request}
        ' Command and key names are read without regard to case.
        Dim Args As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Pair As Match In Regex.Matches(Request, "(\w+)=""([^""]*)""")
            Args(Pair.Groups(1).Value) = Pair.Groups(2).Value
        Next
        Dim Command As String = Nothing
        Dim PID As String = Nothing
        Args.TryGetValue("cmd", Command)
        Args.TryGetValue("pid", PID)
        Dim Name As String = LCase(Command)

        Try
            Select Case Name
                Case "ping", "trigger"
                Case "flag"
                    m_Flagged.Add(PID)
                Case "xml", "select", "setdata"
                    Dim DVD As XElement = m_Collection.Root.Elements("DVD").FirstOrDefault(Function(d) CStr(d.Element("ID")) = PID)
                    If DVD Is Nothing Then
                        Result.HTTPResult = "404"
                        Result.Description = "Profile not found"
                    ElseIf Name = "xml" Then
                        Result.RawData = DVD.ToString
                    ElseIf Name = "setdata" Then
                        SetData(DVD, Args("item"), Args("file"))
                    End If
                Case Else
                    Result.HTTPResult = "400"
                    Result.Description = $"Unknown command: {Command}"
            End Select
        Catch ex As Exception
            Result.HTTPResult = "500"
            Result.Description = ex.Message
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Replaces the profile's cast or crew with the root element of the file and saves the
    ''' collection, so the change is there when the file is opened again.
    ''' </summary>
    Private Sub SetData(DVD As XElement, Item As String, FileName As String)
        Dim Section As String
        Select Case LCase(Item)
            Case "cast" : Section = "Actors"
            Case "crew" : Section = "Credits"
            Case Else : Throw New ArgumentException($"Unknown item: {Item}")
        End Select

        DVD.Element(Section).ReplaceWith(XDocument.Load(FileName).Root)
        m_Collection.Save(m_CollectionFile)
    End Sub
End Class
