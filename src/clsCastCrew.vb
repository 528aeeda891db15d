' Changes one person's birth year in a profile's cast or crew XML and writes the edited section
' back without blocking the UI. A public update call fetches the profile text into m_FullXML with
' GetXML, and ExtractNode cuts out the Actors or Credits section. The section is loaded into a
' shared XmlDocument, and BuildNameList indexes its people by "name|year". The matching elements
' are then edited, and UpdateProfile hands the document to m_Bgw, whose DoWork saves it to a temp
' file, sends SetData and may flag the profile. All state is shared, so a second update started
' while the worker is busy makes RunWorkerAsync throw, and that error is shown.
Imports System.Xml
Imports System.ComponentModel
Imports System.Windows

Public Class clsCastCrew
    Public Shared Event UpdateStarting()
    ''' <summary>
    ''' Updated is False when the worker failed. The error has been shown by then.
    ''' </summary>
    Public Shared Event UpdateFinished(Updated As Boolean)
    ''' <summary>
    ''' The BirthYear argument carries the old birth year, so listeners can find the entry as it was
    ''' displayed before the change.
    ''' </summary>
    Public Shared Event HideUpdated(Name As String, BirthYear As String, PID As String, CastOrCrew As String)

    ''' <summary>
    ''' Holds the raw reply of the last GetXML call, and is set to empty when that call fails.
    ''' </summary>
    Private Shared m_FullXML As String
    Private Shared m_Node As String
    ''' <summary>
    ''' Reused by every cast update; LoadXml replaces its whole content each time.
    ''' </summary>
    Private Shared m_CastDoc As New XmlDocument
    Private Shared m_CrewDoc As New XmlDocument
    ''' <summary>
    ''' Keyed by "First Middle Last|BirthYear" and rebuilt on every update; only the first person
    ''' with a given key is kept.
    ''' </summary>
    Private Shared m_NameList As Generic.SortedList(Of String, structName)

    Private Structure structName
        Dim FirstName As String
        Dim MiddleName As String
        Dim LastName As String
        Dim BirthYear As String
        Dim FullName As String
    End Structure

    Private Const cApostrophe As String = "'"
    Private Const cQuote As String = """"
    Private Shared WithEvents m_Bgw As New BackgroundWorker
    ''' <summary>
    ''' Set by each public update from AutoFlag and read later by FlagPid on the worker thread, so
    ''' it reflects the most recent call.
    ''' </summary>
    Private Shared ToBeFlagged As Boolean = False

    ''' <summary>
    ''' Bundles the worker's inputs, since RunWorkerAsync accepts a single argument object.
    ''' </summary>
    Private Structure BackGroundParams
        Dim doc As XmlDocument
        Dim PID As String
        Dim CastOrCrew As String
    End Structure

    Public Shared Sub UpdateCastBY(PID As String, Name As String, OldBY As String, NewBY As String)
        Try
            Select Case clsSettings.AutoFlag
                Case clsSettings.eFlagging.All
                    ToBeFlagged = True
                Case clsSettings.eFlagging.Nines
                    ' With the Nines setting, only a new year of "9999" turns flagging on; any
                    ' other year turns it off.
                    ToBeFlagged = NewBY = "9999"
                Case clsSettings.eFlagging.None
                    ToBeFlagged = False
            End Select

            GetXML(PID)
            m_Node = ExtractNode("Actors")

            ' If ExtractNode returned an empty string, LoadXml throws, the Catch shows the error
            ' and nothing is updated.
            m_CastDoc.LoadXml(m_Node)

            BuildNameList(m_CastDoc.SelectNodes("Actors/Actor"))

            UpdateCastDoc(m_CastDoc, Name, OldBY, NewBY, PID)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Sub UpdateCrewBY(PID As String, Name As String, OldBY As String, NewBY As String)
        Try
            Select Case clsSettings.AutoFlag
                Case clsSettings.eFlagging.All
                    ToBeFlagged = True
                Case clsSettings.eFlagging.Nines
                    ToBeFlagged = NewBY = "9999"
                Case clsSettings.eFlagging.None
                    ToBeFlagged = False
            End Select

            GetXML(PID)
            m_Node = ExtractNode("Credits")

            m_CrewDoc.LoadXml(m_Node)

            BuildNameList(m_CrewDoc.SelectNodes("Credits/Credit"))

            UpdateCrewDoc(m_CrewDoc, Name, OldBY, NewBY, PID)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up "Name|OldBY", e.g. "John Smith|1950", in m_NameList. It then selects every Actor
    ''' whose four attributes equal the stored values and sets its BirthYear to NewBy.
    ''' </summary>
    Private Shared Sub UpdateCastDoc(doc As XmlDocument, Name As String, OldBY As String, NewBy As String, PID As String)
        Try
            Dim Fullname As String = String.Format("{0}|{1}", Name, OldBY)
            Dim Actor As structName
            Dim NameSelection As String
            Dim NameHasApos As Boolean
            Dim NameHasQuote As Boolean
            Dim Nodes As XmlNodeList

            If m_NameList.ContainsKey(Fullname) Then
                Actor = m_NameList.Item(Fullname)
                NameHasApos = String.Format("{0}{1}{2}", Actor.FirstName, Actor.MiddleName, Actor.LastName).Contains(cApostrophe)
                NameHasQuote = String.Format("{0}{1}{2}", Actor.FirstName, Actor.MiddleName, Actor.LastName).Contains(cQuote)

                ' An XPath string literal cannot contain its own delimiter, so names with an
                ' apostrophe are quoted with double quotes, and names with both kinds are refused.
                If NameHasApos And NameHasQuote Then
                    MessageBox.Show("Cannot handle names that contain both single and double quotes")
                Else
                    If NameHasApos Then
                        NameSelection = String.Format("/Actors/Actor[@FirstName=""{0}"" and ", Actor.FirstName) & String.Format("@MiddleName=""{0}"" and @LastName =""{1}"" and @BirthYear=""{2}""]", Actor.MiddleName, Actor.LastName, Actor.BirthYear)
                    Else
                        NameSelection = String.Format("/Actors/Actor[@FirstName='{0}' and ", Actor.FirstName) & String.Format("@MiddleName='{0}' and @LastName ='{1}' and @BirthYear='{2}']", Actor.MiddleName, Actor.LastName, Actor.BirthYear)
                    End If

                    ' Duplicate entries with identical attributes all match, and each of them
                    ' receives the new year.
                    Nodes = doc.SelectNodes(NameSelection)

                    For Each Node As XmlElement In Nodes
                        Node.SetAttribute("BirthYear", NewBy)
                    Next

                    ' UpdateProfile only starts the worker, so HideUpdated can fire before the
                    ' profile has been written.
                    UpdateProfile(doc, PID, "cast")
                    ' Only an entry that is being updated is hidden.
                    If clsSettings.AutoHide Then RaiseEvent HideUpdated(Name, OldBY, PID, "cast")
                End If
            Else
                MessageBox.Show(String.Format("{0} ({1}) not found in current cast", Name, OldBY), My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as UpdateCastDoc, applied to Credits/Credit elements and sent to the worker as
    ''' "crew".
    ''' </summary>
    Private Shared Sub UpdateCrewDoc(doc As XmlDocument, Name As String, OldBY As String, NewBy As String, PID As String)
        Try
            Dim Fullname As String = String.Format("{0}|{1}", Name, OldBY)
            Dim Crew As structName
            Dim NameSelection As String
            Dim NameHasApos As Boolean
            Dim NameHasQuote As Boolean
            Dim Nodes As XmlNodeList

            If m_NameList.ContainsKey(Fullname) Then
                Crew = m_NameList.Item(Fullname)
                NameHasApos = String.Format("{0}{1}{2}", Crew.FirstName, Crew.MiddleName, Crew.LastName).Contains(cApostrophe)
                NameHasQuote = String.Format("{0}{1}{2}", Crew.FirstName, Crew.MiddleName, Crew.LastName).Contains(cQuote)

                If NameHasApos And NameHasQuote Then
                    MessageBox.Show("Cannot handle names that contain both single and double quotes")
                Else
                    If NameHasApos Then
                        NameSelection = String.Format("/Credits/Credit[@FirstName=""{0}"" and ", Crew.FirstName) & String.Format("@MiddleName=""{0}"" and @LastName =""{1}"" and @BirthYear=""{2}""]", Crew.MiddleName, Crew.LastName, Crew.BirthYear)
                    Else
                        NameSelection = String.Format("/Credits/Credit[@FirstName='{0}' and ", Crew.FirstName) & String.Format("@MiddleName='{0}' and @LastName ='{1}' and @BirthYear='{2}']", Crew.MiddleName, Crew.LastName, Crew.BirthYear)
                    End If

                    Nodes = doc.SelectNodes(NameSelection)

                    For Each Node As XmlElement In Nodes
                        Node.SetAttribute("BirthYear", NewBy)
                    Next

                    UpdateProfile(doc, PID, "crew")
                    If clsSettings.AutoHide Then RaiseEvent HideUpdated(Name, OldBY, PID, "crew")
                End If

            Else
                MessageBox.Show(String.Format("{0} ({1}) not found in current crew", Name, OldBY), My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Shared Sub UpdateProfile(doc As XmlDocument, PID As String, CastOrCrew As String)
        Try
            Dim Params As New BackGroundParams
            Params.doc = doc
            Params.PID = PID
            Params.CastOrCrew = CastOrCrew

            ' Raised before the worker starts, so listeners see it even if RunWorkerAsync then
            ' throws.
            RaiseEvent UpdateStarting()

            ' Run in worker to avoid blocking UI
            m_Bgw.RunWorkerAsync(Params)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Item returns Nothing for a missing attribute, so any person lacking one of the four
    ''' attributes throws on InnerText. That error is shown, and the list stays filled only up to
    ''' that node.
    ''' </summary>
    Private Shared Sub BuildNameList(NodeList As XmlNodeList)
        Dim Person As structName

        Try
            m_NameList = New Generic.SortedList(Of String, structName)

            For Each Node As XmlNode In NodeList
                Person = New structName
                Person.FirstName = Node.Attributes.Item("FirstName").InnerText
                Person.MiddleName = Node.Attributes.Item("MiddleName").InnerText
                Person.LastName = Node.Attributes.Item("LastName").InnerText
                Person.BirthYear = Node.Attributes.Item("BirthYear").InnerText
                ' First "John", empty middle name, Last "Smith", year "1950" gives "John
                ' Smith|1950", which the replace turns into "John Smith|1950". With an empty first
                ' name a leading space remains, as in " Smith|1950".
                Person.FullName = String.Format("{0} {1} {2}|{3}", Person.FirstName, Person.MiddleName, Person.LastName, Person.BirthYear).Replace("  ", " ")
                If Not m_NameList.ContainsKey(Person.FullName) Then m_NameList.Add(Person.FullName, Person)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Shared Sub GetXML(PID As String)
        Try
            Dim request As TCPResult

            ' A reply other than "200" leaves m_FullXML empty, so ExtractNode finds no tags for
            ' that profile.
            request = clsJolie.GetResult($"?cmd=""xml""&pid=""{PID}""")
            If request.HTTPResult <> "200" Then
                clsError.ShowError(request.Description)
                m_FullXML = String.Empty
            Else
                m_FullXML = request.RawData
            End If
        Catch ex As Exception
            ' The text of an earlier profile must not be edited and written into this one.
            m_FullXML = String.Empty
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text from the first opening tag through the first closing tag, with an XML
    ''' declaration in front, or an empty string on error.
    ''' </summary>
    Private Shared Function ExtractNode(NodeName As String) As String
        Dim Node As String = String.Empty

        Try
            ' Profiler does not include a <Cast> node if there is no cast information
            ' Nor does it return a full xml file! It's Crew or Cast depending on what's requested
            Dim StartNode As String = $"<{NodeName}>"
            Dim StopNode As String = $"</{NodeName}>"
            ' The opening tag must appear exactly as "<Name>"; a tag with attributes is not found.
            ' Then IndexOf gives -1, Substring throws, and an empty string is returned.
            Dim StartIdx As Integer = m_FullXML.IndexOf(StartNode)
            ' With "<Actors>" at index 10 and "</Actors>" (9 characters) at index 50, Length is 50
            ' + 9 - 10 = 49, which ends just after the closing tag.
            Dim Length As Integer = m_FullXML.IndexOf(StopNode) + StopNode.Length - StartIdx
            ' The declaration gives the document an encoding, which XmlDocument.Save uses later
            ' when it writes the temp file.
            Node = "<?xml version=""1.0"" encoding=""windows-1252""?>" & vbCrLf & m_FullXML.Substring(StartIdx, Length)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Node
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread. Exceptions from Save, GetResult or Delete reach
    ''' RunWorkerCompleted as e.Error, while a non-200 SetData reply is only shown here.
    ''' </summary>
    Private Shared Sub m_Bgw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_Bgw.DoWork
        Dim Params As BackGroundParams
        Dim doc As XmlDocument
        Dim PID As String
        Dim CastOrCrew As String
        Dim tempfile As String
        Dim request As TCPResult

        Params = e.Argument
        doc = Params.doc
        PID = Params.PID
        CastOrCrew = Params.CastOrCrew

        ' Doc must be saved as temp file as profiler does not allow string to be passed on (yet)
        tempfile = IO.Path.GetTempFileName
        doc.Save(tempfile)

        ' Update profile
        request = clsJolie.GetResult($"?cmd=""SetData""&PID=""{PID}""&file=""{tempfile}""&item=""{CastOrCrew}""")
        If request.HTTPResult <> "200" Then clsError.ShowError(request.Description)
        IO.File.Delete(tempfile)

        ' Flagging is attempted whatever the SetData reply was.
        FlagPid(PID)
    End Sub

    ''' <summary>
    ''' A BackgroundWorker started from the UI thread raises this event back on that thread, so
    ''' handlers of UpdateFinished can touch the UI.
    ''' </summary>
    Private Shared Sub m_Bgw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_Bgw.RunWorkerCompleted
        If e.Error IsNot Nothing Then clsError.ShowError(e.Error)
        RaiseEvent UpdateFinished(e.Error Is Nothing)
    End Sub

    ''' <summary>
    ''' Flags the profile only when both the HttpJolie connection setting and ToBeFlagged are true.
    ''' </summary>
    Private Shared Sub FlagPid(PID As String)
        Try
            Dim request As TCPResult

            ' Mark profile only when connected to Profiler by HttpJolie
            If Not clsSettings.UseHttpJolie OrElse Not clsCastCrew.ToBeFlagged Then Exit Sub

            request = clsJolie.GetResult($"?cmd=""flag""&pid=""{PID}""")
            If request.HTTPResult <> "200" Then clsError.ShowError(request.Description)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
