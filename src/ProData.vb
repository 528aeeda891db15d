Imports System.ComponentModel

Namespace Global.ProfilerData
    ''' <summary>
    ''' Reads a DVD Profiler collection export on its own thread. Progress is the percentage of DVD
    ''' elements read, and errors arrive as the RunWorkerCompleted event's e.Error.
    ''' </summary>
    Public Class ProData
        Inherits BackgroundWorker

        Public Structure TitleID
            Public ID As String
            Public Title As String
        End Structure

        Public ProfilerDictionary As New Dictionary(Of String, clsProfile)
        Public TitleList() As TitleID

        Private m_FileName As String

        ''' <summary>
        ''' Reserved is not used.
        ''' </summary>
        Public Sub Load(FileName As String, Reserved As String)
            m_FileName = FileName
            WorkerReportsProgress = True
            RunWorkerAsync()
        End Sub

        Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)
            ' The reader takes the encoding from the file's declaration.
            Dim DVDs As List(Of XElement) = XDocument.Load(m_FileName).Root.Elements("DVD").ToList
            Dim Titles As New List(Of TitleID)
            Dim Percent As Integer = 0

            ReportProgress(0)
            For i As Integer = 0 To DVDs.Count - 1
                Dim Profile As New clsProfile(DVDs(i))
                ProfilerDictionary.Add(Profile.ID, Profile)
                Titles.Add(New TitleID With {.ID = Profile.ID, .Title = Profile.Title})
                ' Reported only when the percentage changes, so a large file does not flood the window.
                If (i + 1) * 100 \ DVDs.Count > Percent Then
                    Percent = (i + 1) * 100 \ DVDs.Count
                    ReportProgress(Percent)
                End If
            Next
            TitleList = Titles.ToArray
        End Sub
    End Class
End Namespace
