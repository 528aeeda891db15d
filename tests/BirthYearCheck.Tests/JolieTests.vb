Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

Public Class JolieTests
    Private Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>
    ''' One test: clsJolie keeps one shared client, and a connect that fails after a first
    ''' success goes to the error window, so the silent plugin is asked first.
    ''' </summary>
    <Fact>
    Public Sub JolieTalksToThePlugin()
        clsSettings.IpAddress = "127.0.0.1"
        clsSettings.PortNum = CStr(FreePort())
        Assert.Equal(New Version(0, 0), clsJolie.Ping)

        Dim Collection As String = Path.GetTempFileName
        File.Copy("collection.xml", Collection, True)
        Dim Server As New Stubs.JolieServer(Collection, CInt(clsSettings.PortNum))
        Dim ServerThread As New Thread(AddressOf Server.Serve) With {.IsBackground = True}
        ServerThread.Start()

        Assert.Equal(New Version(Stubs.JolieServer.Version), clsJolie.Ping)

        Dim Profile As TCPResult = clsJolie.GetResult("?cmd=""xml""&pid=""0000000000101.4""")
        Assert.Equal("200", Profile.HTTPResult)
        Dim Actors As XElement = XElement.Parse(Profile.RawData).Element("Actors")
        Assert.Equal(4, Actors.Elements("Actor").Count)
        Assert.Contains("<Actors>", Profile.RawData)

        Assert.Equal("404", clsJolie.GetResult("?cmd=""xml""&pid=""nothing""").HTTPResult)
    End Sub
End Class
