' Looks up a remote versions list to see whether a newer release of a program exists. Each
' CheckUpdate overload reduces its input to a program name and a three-part version, then calls
' the core overload. That overload loads the list into the shared dictionary through
' BuildDictionary and compares versions with NewExists, which reads that dictionary and so must
' run after it. An empty string means there is no update or the check failed; otherwise the listed
' version is returned.
Imports System.Net
Imports System.Net.NetworkInformation

Public Class clsUpdate

    Private Shared dict As Dictionary(Of String, String)
    Const VersionFile = "http://updates.example/Versions.txt"

    Public Shared Function CheckUpdate(ProgName As String, CurrentVersion As String) As String
        Try
            If Not NetworkInterface.GetIsNetworkAvailable Then Return String.Empty
            If Not BuildDictionary() Then Return String.Empty
            If Not dict.ContainsKey(ProgName) Then Return String.Empty
            ' An exact string match skips the numeric comparison.
            If dict(ProgName) = CurrentVersion Then Return String.Empty
            Dim NewVersion = dict(ProgName)
            If Not NewExists(ProgName, CurrentVersion) Then Return String.Empty
            Return NewVersion
        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function

    Public Shared Function CheckUpdate(assembly As System.Reflection.Assembly) As String
        Dim AssemblyVersion = assembly.FullName.Split(","c)(1).Split("="c)(1).Split("."c)
        Dim ProgName = assembly.FullName.Split(","c)(0)
        Dim CurrentVersion = String.Join(".", AssemblyVersion(0), AssemblyVersion(1), AssemblyVersion(2))
        Return CheckUpdate(ProgName, CurrentVersion)
    End Function

    Public Shared Function CheckUpdate() As String
        Dim BaseVersion = My.Application.Info.Version
        Dim CurrentVersion = String.Format("{0}.{1}.{2}", BaseVersion.Major, BaseVersion.Minor, BaseVersion.Build)
        Dim ProgName = My.Application.Info.ProductName
        Return CheckUpdate(ProgName, CurrentVersion)
    End Function

    Private Shared Function BuildDictionary() As Boolean
        Dim RetVal As Boolean = False
        Try
            ' The dictionary is rebuilt on every call, so entries from an earlier check do not
            ' carry over.
            dict = New Dictionary(Of String, String)
            Dim request = New WebClient
            Dim stream As IO.Stream         'This is our file, the versions.txt
            Dim sr As IO.StreamReader       'This is the object that reads the file
            Try
                request.Headers.Add("User-Agent: Other")
                stream = request.OpenRead(VersionFile)
            Catch ex As Exception
                Return False
            End Try
            sr = New IO.StreamReader(stream)
            While sr.Peek >= 0
                ' Split with no arguments splits on whitespace. Only lines with exactly two fields
                ' (name, version) are kept, and RetVal becomes True once any such line is found.
                Dim CurLine = sr.ReadLine.Split
                If CurLine.Count = 2 Then
                    ' A repeated name makes Add throw. The outer Catch reports it and returns
                    ' whatever RetVal held.
                    dict.Add(CurLine(0), CurLine(1))
                    RetVal = True
                End If
            End While
            ' Closing the reader closes the download stream too.
            sr.Close()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return RetVal
    End Function

    Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean
        Try
            Dim curver = CurrentVersion.Split("."c)
            Dim newver = dict(ProgName).Split("."c)
            ' Compares major, then minor, then build as integers. For example, current 1.9.5
            ' against listed 1.10.0 has equal majors and 9 < 10, so it returns True. Equal
            ' versions fall through to False.
            If CInt(curver(0)) > CInt(newver(0)) Then Return False
            If CInt(curver(0)) < CInt(newver(0)) Then Return True
            If CInt(curver(1)) > CInt(newver(1)) Then Return False
            If CInt(curver(1)) < CInt(newver(1)) Then Return True
            If CInt(curver(2)) > CInt(newver(2)) Then Return False
            If CInt(curver(2)) < CInt(newver(2)) Then Return True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return False
    End Function
End Class
