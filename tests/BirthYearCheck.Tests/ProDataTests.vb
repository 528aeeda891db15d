Imports System.ComponentModel
Imports System.Threading
Imports ProfilerData
Imports Xunit

Public Class ProDataTests
    ''' <summary>
    ''' Loads a file as File > Open does, waits for RunWorkerCompleted and gives its error.
    ''' </summary>
    Private Shared Function LoadFile(Data As ProData, FileName As String, Progress As List(Of Integer)) As Exception
        ' Load returns at once while the reading goes on another thread. Done is set by
        ' RunWorkerCompleted, and the wait below blocks until then.
        Dim Done As New ManualResetEventSlim
        Dim Result As Exception = Nothing
        ' With no synchronization context on the test thread, the handlers may run on pool
        ' threads, so Progress is locked at both ends.
        AddHandler Data.ProgressChanged, Sub(s, e)
                                             SyncLock Progress
                                                 Progress.Add(e.ProgressPercentage)
                                             End SyncLock
                                         End Sub
        AddHandler Data.RunWorkerCompleted, Sub(s, e)
                                                ' Result is read only after Done.Wait returns, so it
                                                ' holds the error or Nothing.
                                                Result = e.Error
                                                Done.Set()
                                            End Sub
        Data.Load(FileName, "")
        ' The fact fails after 20 seconds instead of hanging when the event never comes.
        Assert.True(Done.Wait(20000), "RunWorkerCompleted was not raised")
        Return Result
    End Function

    <Fact>
    Public Sub LoadReadsProfilesPersonsAndEpisodes()
        Dim Data As New ProData
        Dim Progress As New List(Of Integer)
        Assert.Null(LoadFile(Data, "collection.xml", Progress))
        SyncLock Progress
            ' For the three DVDs, (i + 1) * 100 \ 3 gives 33, 66 and 100 after the opening 0, so
            ' the last report is 100.
            Assert.Equal(100, Progress.Max)
        End SyncLock

        ' TitleList follows the order of the file.
        Assert.Equal({"0000000000101.4", "0000000000202.4", "0000000000303.4"}, Data.TitleList.Select(Function(t) t.ID))
        Assert.Equal("Harbour Lights", Data.TitleList(1).Title)

        With Data.ProfilerDictionary("0000000000101.4")
            Assert.Equal("The Big Heist", .Title)
            Assert.Equal("Der grosse Coup: Teil 1", .OriginalTitle)
            Assert.Equal(1985, .ProductionYear)
            Assert.Equal({"DVD", "BluRay"}, .MediaTypes)
            Assert.Equal({"John Smith", "Mary Ann Jones", "Peter Old", "Archie Vault"}, .Actors.Select(Function(a) a.FullName))
            ' 0 stands for actors whose export gives no year.
            Assert.Equal({0, 0, 1890, 1880}, .Actors.Select(Function(a) a.BirthYear))
            Assert.Equal("Himself (archive footage)", .Actors(3).Role)
            ' A missing MiddleName reads as empty, and FullName collapses "John  Smith" to "John
            ' Smith".
            Assert.Equal("", .Actors(0).MiddleName)
            Assert.Equal({"Director", "Producer", "Screenwriter"}, .Credits.Select(Function(c) c.CreditSubtype))
            Assert.Equal(1990, .Credits(0).BirthYear)
        End With

        ' Episode dividers stand in Cast and Crew in file order; other dividers are left out.
        With Data.ProfilerDictionary("0000000000202.4")
            Assert.Equal({"Episode 1: Pilot", "Renée Dubois", "Tom Harbor", "Ben Nourl", "Episode 2: Storm", "Tom Harbor"}, .Cast.Select(Function(a) a.FullName))
            ' Cast(4) is the Episode 2 divider. Cast(5) is an actor, which keeps the enum's
            ' default value, credit.
            Assert.Equal(clsActor.eDividerType.creditSubtitle, .Cast(4).DividerType)
            Assert.Equal(clsActor.eDividerType.credit, .Cast(5).DividerType)
            Assert.Equal({"Renée Dubois", "Tom Harbor", "Ben Nourl", "Tom Harbor"}, .Actors.Select(Function(a) a.FullName))
            Assert.Equal({"Episode 1: Pilot", "Lisa Range", "Episode 2: Storm", "Lisa Range"}, .Crew.Select(Function(c) c.FullName))
            Assert.Equal(clsCredit.eDividerType.creditSubtitle, .Crew(2).DividerType)
            ' Credits holds only the two Lisa Range entries, without the dividers.
            Assert.Equal(2, .Credits.Count)
            Assert.Equal("", .OriginalTitle)
        End With

        With Data.ProfilerDictionary("0000000000303.4")
            ' A profile with no year value reads as 0.
            Assert.Equal(0, .ProductionYear)
            Assert.Equal({"VHS"}, .MediaTypes)
            Assert.Empty(.Credits)
        End With
    End Sub

    <Fact>
    Public Sub LoadOfAMissingFileEndsWithTheError()
        Dim Err As Exception = LoadFile(New ProData, "no-such-collection.xml", New List(Of Integer))
        ' The error from XDocument.Load on the worker thread arrives as e.Error; Load itself does
        ' not throw.
        Assert.IsType(Of IO.FileNotFoundException)(Err)
    End Sub
End Class
