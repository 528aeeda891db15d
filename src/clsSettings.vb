' Holds the application settings in shared fields and moves them to and from a key under
' HKEY_CURRENT_USER. Load opens or creates the key, keeps it in m_RegKey and fills each field with
' the stored value or a default. Save writes the fields back through that same key, so Load must
' run first. IpAddress and PortNum feed the TCP connection in clsJolie, and GetIpAddress supplies
' the local address when no address has been chosen.
Imports Microsoft.Win32
Imports System.Net.Sockets
Imports System.Net

Public Class clsSettings
    Private Shared m_RegKey As RegistryKey

    Public Shared LastUsedFile As String
    Public Shared ByListUrl As String

    Public Shared IpAddress As String
    Public Shared PortNum As String
    Public Shared UseHttpJolie As Boolean
    Public Shared UseLocalIP As Boolean

    Public Shared MaxAgeDiff As Integer = 90

    Public Shared ImdbInternal As eImdbInternal
    Public Shared AutoHide As Boolean
    Public Shared AutoFlag As eFlagging

    Public Shared MainWindowTitle As String
    Public Shared Allow9999 As Boolean

    Private Const cLastUsedFile = "LastUsedFile"
    Private Const cByListUrl As String = "ByListUrl"

    Private Const cIpAddress As String = "IpAddress"
    Private Const cPortNum As String = "PortNum"
    Private Const cUseHttpJolie As String = "UseHttpJolie"
    Private Const cUseLocalIp As String = "UseLocalIP"

    Private Const cMaxAgeDiff As String = "MaxAgeDiff"

    Private Const cImdbInternal As String = "ImdbInternal"
    Private Const cAutoHide As String = "AutoHide"
    Private Const cAutoFlag As String = "AutoFlag"
    Private Const cMainWindowTitle As String = "MainWindowTitle"
    Private Const cAllow9999 As String = "Allow9999"

    Public Shared Sub Load()
        Try
            m_RegKey = Registry.CurrentUser.CreateSubKey("Software\Sample Developer\BirthYearCheck")

            With m_RegKey
                LastUsedFile = .GetValue(cLastUsedFile, String.Empty)
                ' Booleans are stored as the strings "True" and "False" and turned back into
                ' Boolean by implicit conversion. MaxAgeDiff and the enums come back as DWord
                ' numbers.
                UseHttpJolie = .GetValue(cUseHttpJolie, "True")
                UseLocalIP = .GetValue(cUseLocalIp, "True")
                MaxAgeDiff = .GetValue(cMaxAgeDiff, 90)
                ImdbInternal = .GetValue(cImdbInternal, eImdbInternal.Always)
                AutoHide = .GetValue(cAutoHide, "True")
                AutoFlag = .GetValue(cAutoFlag, eFlagging.None)
                MainWindowTitle = .GetValue(cMainWindowTitle, "Invelos Software DVD Profiler")
                Allow9999 = .GetValue(cAllow9999, "False")
                ByListUrl = .GetValue(cByListUrl, "http://birthyears.example/ByList.txt")

                ' The default port is read as a number but saved back as a string. It is read
                ' first, as GetIpAddress throws on a machine with no network route.
                PortNum = .GetValue(cPortNum, 41415)
                If (UseLocalIP) Then
                    IpAddress = GetIpAddress()
                Else
                    ' If() calls GetIpAddress only when no address is stored.
                    IpAddress = If(.GetValue(cIpAddress), GetIpAddress())
                End If
            End With
        Catch e As Exception
            clsError.ShowError(e)
        End Try
    End Sub

    Public Shared Sub Save()
        Try
            With m_RegKey
                .SetValue(cLastUsedFile, LastUsedFile, RegistryValueKind.String)
                ' IpAddress is written whatever UseLocalIP is set to; while UseLocalIP is on, Load
                ' ignores the stored value.
                .SetValue(cIpAddress, IpAddress, RegistryValueKind.String)
                .SetValue(cPortNum, PortNum, RegistryValueKind.String)
                .SetValue(cUseHttpJolie, UseHttpJolie.ToString, RegistryValueKind.String)
                .SetValue(cUseLocalIp, UseLocalIP.ToString, RegistryValueKind.String)
                ' Enums are saved by their numeric value, so reordering the members of eFlagging
                ' or eImdbInternal changes the meaning of settings already stored.
                .SetValue(cMaxAgeDiff, MaxAgeDiff, RegistryValueKind.DWord)
                .SetValue(cImdbInternal, ImdbInternal, RegistryValueKind.DWord)
                .SetValue(cAutoHide, AutoHide.ToString, RegistryValueKind.String)
                .SetValue(cAutoFlag, AutoFlag, RegistryValueKind.DWord)
                .SetValue(cMainWindowTitle, MainWindowTitle, RegistryValueKind.String)
                .SetValue(cAllow9999, Allow9999.ToString, RegistryValueKind.String)
                .SetValue(cByListUrl, ByListUrl, RegistryValueKind.String)
            End With
        Catch e As Exception
            clsError.ShowError(e)
        End Try
    End Sub

    Public Enum eFlagging
        None
        All
        Nines
    End Enum

    Public Enum eImdbInternal
        Never
        Always
        IfMaximized
    End Enum

    ''' <summary>
    ''' Connecting a UDP socket sends no packet. It only makes the OS pick a route, so LocalEndPoint
    ''' gives the IPv4 address of the interface that outgoing traffic would use.
    ''' </summary>
    Public Shared Function GetIpAddress() As String
        'https://designingblueprint.com/stackoverflow-to-get-local-ip-address-how-many-ips-can-be-retrieved/
        Using udpSocket As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.IP)
            udpSocket.Connect("8.8.8.8", 65530)
            Dim endPoint As IPEndPoint = udpSocket.LocalEndPoint
            Return endPoint.Address.ToString()
        End Using
    End Function
End Class
