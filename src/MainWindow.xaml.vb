' Drives the main window of a birth-year checker. It loads a by-list of documented birth years in
' the background, opens an exported profile collection through ProData, then scans each profile's
' cast and crew on a second worker. Persons with no birth year who appear in the by-list go into
' m_PersonList and the Persons tab. Persons whose year is missing from the by-list, or implausible
' against the production year, become rows in m_DtInvalid, which the grid shows through a
' filtered, sorted DataView. The order is fixed: MainWindow_Loaded builds the table and starts the
' by-list load, FileOpen starts ProData, its completion calls Run, and the scan's completion
' builds the lists and binds the grid. Data shared with other classes travels through g_Dict,
' g_ByList and g_ImdbPerson, and profile edits go through clsCastCrew, clsJolie and clsProfiler.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32
Imports ProfilerData

Public Class MainWindow
    ''' <summary>
    ''' Has the same signature as ArrowEvent, so Dispatcher.Invoke can call ArrowEvent again on the
    ''' UI thread when the browser raises the event from another thread.
    ''' </summary>
    Private Delegate Sub ArrowEventDelegate(sender As Object, e As ucBrowser.ArrowEventArgs)

    ''' <summary>
    ''' These values are assigned to tabMain.SelectedIndex, so their order must match the tab order
    ''' in the tab control: persons, titles, suspicious grid, invalid list, browser.
    ''' </summary>
    Private Enum eTabIndex
        eTabPerson = 0
        eTabTitles
        etabSuspicious
        etabInvalid
        eTabBrowser
    End Enum

    Private m_RedSearch As Boolean = False      ' Filter list persons with red font
    Private m_ShowHideIndex As Integer          ' Keep track of list item index to preserve correct index when curent selected item may have disappeard in filtered list view
    ''' <summary>
    ''' Serves as the Reason text of rows and also appears inside the SetFilter row filter, so both
    ''' uses must stay identical for the Not listed checkbox to match any row.
    ''' </summary>
    Private Const cNotListed As String = "Not in birthyear list"

    ''' <summary>
    ''' m_BgwFlag sends one flag request, m_BgwLoadBy fetches the by-list at startup, and
    ''' m_BgwPersons runs the cast and crew scan that Run starts.
    ''' </summary>
    Private WithEvents m_BgwFlag As New BackgroundWorker
    Private WithEvents m_BgwLoadBy As New BackgroundWorker
    Private WithEvents m_BgwPersons As New BackgroundWorker

    Private m_DataPath As String
    Private m_DataFile As String
    ''' <summary>
    ''' Holds the rows of the suspicious grid. InitializeDatatable creates its columns, and Run
    ''' swaps in an empty clone before each scan.
    ''' </summary>
    Private m_DtInvalid As DataTable
    ''' <summary>
    ''' Holds keys in the form Name|BirthYear|Title, read from and written to Excluded.txt.
    ''' AddToDataTable skips any row whose key is in this list.
    ''' </summary>
    Private m_ExclusionList As New List(Of String)
    Private m_List() As ProData.TitleID
    Private m_objData As ProData
    ''' <summary>
    ''' Keyed by the lower-case name from BuildKey. Each clsReference is built from the key, the
    ''' display name, the first profile ID and the by-list URLs, and later profile IDs are appended
    ''' to its IDs. Because the list is sorted by key, BuildList shows persons in key order.
    ''' </summary>
    Private m_PersonList As New SortedList(Of String, clsReference)
    ''' <summary>
    ''' Sort expression from winSort, passed to the DataView that SetFilter builds. Nothing or an
    ''' empty string leaves the rows in table order.
    ''' </summary>
    Private m_SortFields As String = Nothing
    Private WithEvents m_ToolTip As ToolTip = New ToolTip
    Private m_Debug As Boolean = False

    ''' <summary>
    ''' Arrow buttons enabled state changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub ArrowEvent(sender As Object, e As ucBrowser.ArrowEventArgs)
        ' CheckAccess is false when the event arrives off the UI thread. The method then runs
        ' again through Invoke with the same arguments, so only the UI thread touches the images.
        ' Each direction has an enabled and a disabled image, and exactly one image of each pair
        ' is left visible.
        Try
            If Not Dispatcher.CheckAccess Then
                Dispatcher.Invoke(New ArrowEventDelegate(AddressOf ArrowEvent), sender, e)
            Else
                If e.CanGoBack Then
                    imgBack.Visibility = Visibility.Visible
                    imgBackDisabled.Visibility = Visibility.Hidden
                Else
                    imgBack.Visibility = Visibility.Hidden
                    imgBackDisabled.Visibility = Visibility.Visible
                End If
                If e.CanGoForward Then
                    imgForward.Visibility = Visibility.Visible
                    imgForwardDisabled.Visibility = Visibility.Hidden
                Else
                    imgForward.Visibility = Visibility.Hidden
                    imgForwardDisabled.Visibility = Visibility.Visible
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Filename is typed Object because mnuOpenLast passes its Tag, and it is converted with CStr.
    ''' The method resets everything tied to the previous file and keeps the tabs disabled. It then
    ''' hands the file to a fresh ProData, whose ProgressChanged and RunWorkerCompleted events drive
    ''' the rest of the load. The path is stored as LastUsedFile before loading starts.
    ''' </summary>
    Private Sub FileOpen(Filename As Object)
        Try
            Title = $"BirthYearCheck - {Path.GetFileName(CStr(Filename))}"
            clsSettings.LastUsedFile = CStr(Filename)

            txtShowProcessing.Background = Brushes.Transparent

            ' Empties the table the grid is currently viewing and the person index, so no stale
            ' rows or names remain while the new file loads.
            m_DtInvalid.Clear()
            m_PersonList.Clear()
            cmnuUnhide.Visibility = Visibility.Hidden
            lstPersons.Items.Clear() : lstBirthYears.Items.Clear()
            lstProfiles.Items.Clear() : lstOthers.Items.Clear()
            tabPersons.IsEnabled = False
            tabTitles.IsEnabled = False
            tabBrowser.IsEnabled = False

            ' Catch data loaded event if titles tab should be visible. Removed first, so each
            ' open leaves one handler of each.
            RemoveHandler Titles.TitlesLoaded, AddressOf Titles_Loaded
            RemoveHandler Titles.SwitchToPerson, AddressOf SwitchToPerson
            AddHandler Titles.TitlesLoaded, AddressOf Titles_Loaded
            AddHandler Titles.SwitchToPerson, AddressOf SwitchToPerson

            ' Each open gets a new ProData, so the handlers below belong to this load; the
            ' completion handler reads ProfilerDictionary and TitleList from this instance.
            m_objData = New ProData
            AddHandler m_objData.ProgressChanged, AddressOf objData_ProgressChanged
            AddHandler m_objData.RunWorkerCompleted, AddressOf objData_RunWorkerCompleted

            txtShowProcessing.Text = "Loading the xml file"

            ' Specify progressbar specs
            pbarLoad.Value = 0
            ' ProData reports percentages, so a maximum of 100 fits here. Run later resets the
            ' maximum to the profile count for the scan.
            pbarLoad.Maximum = 100

            ' Results come back through objData_RunWorkerCompleted rather than through a return
            ' value.
            m_objData.Load(CStr(Filename), "")

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Open last used/accessed profiler file
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuOpenLast_Click(sender As Object, e As RoutedEventArgs) _
    Handles mnuOpenLast.Click
        ' The Tag holds the full path that MainWindow_Loaded stores when the last used file still
        ' exists, and that is also when it makes this item visible.
        FileOpen(mnuOpenLast.Tag)
    End Sub

    ''' <summary>
    ''' Select the .xml file to import
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) _
    Handles mnuOpen.Click
        Try
            Dim sFilter As String
            ' The filter string has the form description|pattern, so the dialog offers only .xml
            ' exports.
            sFilter = "Profiler exports (*.xml)|*.xml"

            Dim cDialog As New Microsoft.Win32.OpenFileDialog

            cDialog.Filter = sFilter
            cDialog.FilterIndex = 0
            cDialog.Title = "Select exported collection"
            ' Starts in the export folder read from the registry, or in the dialog's own default
            ' when that lookup fails.
            cDialog.InitialDirectory = GetExportDirectory
            ' ShowDialog returns a nullable Boolean. Only an explicit OK opens the file; a cancel
            ' leaves the current data as it is.
            If cDialog.ShowDialog Then

                FileOpen(cDialog.FileName)

            End If
            cDialog = Nothing

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Retrieve last used export directory
    ''' </summary>
    ''' <returns>Export directory</returns>
    ''' <remarks>Save IO exception</remarks>
    Private Function GetExportDirectory() As String
        ' OpenSubKey returns Nothing when the key is absent, so GetValue then throws. The empty
        ' Catch turns that, and any other registry error, into an empty result.
        Dim sPath As String = String.Empty
        Try
            sPath = CStr(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Invelos Software\DVD Profiler\XMLExport").GetValue("ExportDir"))
        Catch ex As Exception

        End Try

        Return sPath
    End Function

    ''' <summary>
    ''' Update progress from progress thread for the settings.xml file
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub objData_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        Try
            ' ProgressPercentage runs from 0 to 100 here, matching the maximum set in FileOpen.
            txtShowProcessing.Text = $"Processing {e.ProgressPercentage}%"
            pbarLoad.Value = e.ProgressPercentage
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Xml file has been read
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub objData_RunWorkerCompleted(sender As System.Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' A load error returns here, before g_Dict is replaced, and the tabs that FileOpen
        ' disabled stay disabled.
        If e.Error IsNot Nothing Then
            clsError.ShowError(e.Error)
            Exit Sub
        End If

        Try
            ' Published globally so that profile lookups by ID work elsewhere, as GetEpisodes,
            ' ShowImdb and the scan do here.
            g_Dict = m_objData.ProfilerDictionary

            m_List = m_objData.TitleList

            ' work around for processing window update bug
            If e.Cancelled Then
                txtShowProcessing.Text = "Aborted!"
            Else
                txtShowProcessing.Text = $"{g_Dict.Count} profiles loaded."
                pbarLoad.Value = 100
                tabPersons.IsEnabled = True
                tabBrowser.IsEnabled = True
            End If

            ' Run is called on both branches, so a cancelled load still starts the scan over the
            ' dictionary that ProData returned.
            Run()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Select Persons tab and person in that list
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SwitchToPerson(Name As String)
        ' Titles raises SwitchToPerson with a display name. The match on Text is exact and case
        ' sensitive, and only the first match is selected; without a match the Persons tab is
        ' shown and the selection is left as it was.
        Try
            tabMain.SelectedIndex = eTabIndex.eTabPerson
            For i = 0 To lstPersons.Items.Count - 1
                With CType(lstPersons.Items.Item(i), TextBlock)
                    If .Text = Name Then
                        ' Will trigger the selection changed event
                        lstPersons.SelectedIndex = i
                        lstPersons.ScrollIntoView(lstPersons.SelectedItem)
                        Exit For
                    End If
                End With
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The Titles tab, disabled in FileOpen, is enabled only when Titles raises TitlesLoaded.
    ''' </summary>
    Private Sub Titles_Loaded()
        tabTitles.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Check if one person has red font entry
    ''' </summary>
    ''' <param name="Person"></param>
    ''' <returns>True if red</returns>
    ''' <remarks></remarks>
    Private Function IfRedHit(Person As TextBlock) As Boolean
        ' Compares the brush by reference with the DarkRed brush that BuildList gives persons
        ' whose by-list years carry no question mark. Any other brush, including DarkBlue, fails
        ' the filter.
        Dim Result As Boolean = False

        Try
            Result = (Person.Foreground Is Brushes.DarkRed)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Case-insensitive substring test of the display name against the search box; for example 'ar'
    ''' matches both 'Mark' and 'Clara'. An empty search text matches every name.
    ''' </summary>
    Private Function IfSearchHit(Person As TextBlock) As Boolean
        Dim Result As Boolean = False

        Try
            Result = Person.Text.ToLower.Contains(txtSearchPerson.Text.ToLower)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Search person with searchtext
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SearchPerson()
        Try
            ' The Filter predicate on the default view decides which TextBlocks are shown, without
            ' removing any of them from lstPersons.Items.
            Dim RefColl As ItemCollection = CType(CollectionViewSource.GetDefaultView(lstPersons.Items), ItemCollection)
            ' Either branch replaces the red filter, so the next F2 turns it on again.
            m_RedSearch = False
            ' Text made only of spaces counts as empty, so it removes the filter instead of
            ' searching for spaces.
            If txtSearchPerson.Text.Trim = String.Empty Then
                ' Clear filter
                RefColl.Filter = Nothing
                ' Scroll back to start position when filter was applied. An empty list has
                ' nothing to scroll to.
                If m_ShowHideIndex >= 0 AndAlso m_ShowHideIndex < lstPersons.Items.Count Then
                    lstPersons.SelectedIndex = m_ShowHideIndex
                    ' First scroll all to the bottom to get as many persons as possible beneath the selected item we would like to moove into the upper box
                    lstPersons.ScrollIntoView(lstPersons.Items(lstPersons.Items.Count - 1))
                    ' Select item should be moved as far up in the view as possible
                    ' Last item can only move down to the buttom of the view so the selected item will be at the top when it cannot move any more
                    lstPersons.ScrollIntoView(lstPersons.SelectedItem)
                ElseIf lstPersons.Items.Count > 0 Then
                    ' With no stored index in range, the view goes back to the top of the list.
                    lstPersons.ScrollIntoView(lstPersons.Items(0))
                End If
            Else
                ' Store
                m_ShowHideIndex = lstPersons.SelectedIndex
                ' Add new filter
                RefColl.Filter = Function(a As TextBlock) IfSearchHit(a)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Show only persons with red entry
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SearchRed()
        ' Each call flips m_RedSearch, so F2 or the Needed menu alternates between the red-only
        ' view and the full list. The search text is cleared first because the red filter replaces
        ' any name filter rather than combining with it.
        Try
            txtSearchPerson.Text = String.Empty

            m_RedSearch = Not m_RedSearch

            Dim RefColl As ItemCollection = CType(CollectionViewSource.GetDefaultView(lstPersons.Items), ItemCollection)

            If m_RedSearch Then
                ' Remembers the selection so that turning the filter off can return to the same
                ' person.
                m_ShowHideIndex = lstPersons.SelectedIndex
                RefColl.Filter = Function(a As TextBlock) IfRedHit(a)
            Else
                RefColl.Filter = Nothing
                If m_ShowHideIndex >= 0 Then
                    lstPersons.SelectedIndex = m_ShowHideIndex
                    ' First scroll all to the bottom to get as many persons as possible beneath the selected item we would like to moove into the upper box
                    lstPersons.ScrollIntoView(lstPersons.Items(lstPersons.Items.Count - 1))
                    ' Select item should be moved as far up in the view as possible
                    ' Last item can only move down to the buttom of the view so the selected item will be at the top when it cannot move any more
                    lstPersons.ScrollIntoView(lstPersons.SelectedItem)
                Else
                    ' With no stored selection, the view scrolls to the first person.
                    lstPersons.ScrollIntoView(lstPersons.Items(0))
                End If
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub txtSearchPerson_KeyUp(sender As Object, e As KeyEventArgs) _
    Handles txtSearchPerson.KeyUp
        Try
            ' Only Enter applies the search; typing by itself does not filter.
            If e.Key = Key.Enter Then
                SearchPerson()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one suspicious-grid row. The exclusion key Name|BirthYear|Title leaves out Reason, so
    ''' excluding a person for one title suppresses every reason for that title on later scans; a
    ''' key 'X|1990|T' blocks both a not-listed row and an age row. Exclude is '-' when the birth
    ''' year is after the production year, for example 2005 against 2000, and 'No' otherwise;
    ''' ChangeExclusion treats both values as not yet excluded. Crew rows store their credit subtype
    ''' where cast rows store 'Cast'.
    ''' </summary>
    Private Sub AddToDataTable(Name As String, BirthYear As Integer, ProdYear As Integer, Title As String, Reason As String, PID As String, IsCast As Boolean, Role As String)
        Try
            Dim Key As String = $"{Name}|{BirthYear}|{Title}"
            If Not m_ExclusionList.Contains(Key) Then
                Dim Row As DataRow = m_DtInvalid.NewRow

                Row.Item("Name") = Name
                Row.Item("Title") = Title
                Row.Item("BirthYear") = BirthYear
                Row.Item("ProdYear") = ProdYear
                Row.Item("Reason") = Reason
                Row.Item("PID") = PID
                If BirthYear > ProdYear Then
                    Row.Item("Exclude") = "-"
                Else
                    Row.Item("Exclude") = "No"
                End If
                If IsCast Then
                    Row.Item("CastOrCrew") = "Cast"
                Else
                    Row.Item("CastOrCrew") = Role
                End If
                ' Episodes are computed for each row by walking the profile's credit lists. The
                ' '|' separated result feeds the row tooltip and the Invalid tab.
                Row.Item("Episodes") = GetEpisodes(PID, Name)
                ' HideSelectedRow and HideUpdated set this to 'Yes', and the Unhide menu resets
                ' it.
                Row.Item("Hidden") = "No"
                m_DtInvalid.Rows.Add(Row)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Add one person to "needs birthyear" list
    ''' Only add if Fullname (incl. birthyear) and Url are unique
    ''' </summary>
    ''' <param name="Fullname">Person</param>
    ''' <param name="Years">Profile years</param>
    ''' <param name="Url">Reference link</param>
    ''' <remarks></remarks>
    Private Sub AddToOthers(Fullname As String, Years As String, Url As String)
        ' Duplicates are detected by Url alone, which is kept in each entry's Tag, so two names
        ' sharing one documentation link yield a single entry. Every item is a TextBlock while
        ' this runs, because CheckOther adds its string message only after all calls here.
        Try
            Dim AlreadyAdded As Boolean = False
            For Each tblock As TextBlock In lstOthers.Items
                If tblock.Tag = Url Then
                    AlreadyAdded = True
                End If
            Next
            If Not AlreadyAdded Then
                Dim CreditUrl As TextBlock = MakeUrl($"{Fullname} {Years}", Url)
                CreditUrl.Tag = Url
                lstOthers.Items.Add(CreditUrl)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Joins first, middle and last name, replaces doubled spaces with single ones, trims and
    ''' lower-cases. For example 'First', '', 'Last' gives 'First  Last' and then 'first last'. The
    ''' result is the key into g_ByList and m_PersonList.
    ''' </summary>
    Private Function BuildKey(Person As ProfilerData.clsActor) As String
        Dim sKey As String = String.Empty

        Try

            With Person
                sKey = $"{ .FirstName} { .MiddleName} { .LastName}"
                sKey = sKey.Replace("  ", " ").Trim
            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return sKey.ToLower
    End Function

    ''' <summary>
    ''' Applies the same key rule to crew credits, so a person credited in both cast and crew maps
    ''' to one entry.
    ''' </summary>
    Private Function BuildKey(Person As ProfilerData.clsCredit) As String
        Dim sKey As String = String.Empty

        Try

            With Person
                sKey = $"{ .FirstName} { .MiddleName} { .LastName}"
                sKey = sKey.Replace("  ", " ").Trim
            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return sKey.ToLower
    End Function

    ''' <summary>
    ''' Load list of persons according to By-List
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BuildList()
        ' The scan adds a key to m_PersonList only after g_ByList.ContainsKey succeeds, so the
        ' lookup here finds an entry. A person is shown in DarkBlue when any by-list year contains
        ' '?', otherwise in DarkRed. The TextBlock's Tag carries the by-list entry for the detail
        ' lists.
        Try
            For Each Person As clsReference In m_PersonList.Values
                Dim UnsureYear As Boolean = False
                Dim ByEntry = g_ByList.Item(Person.Key)
                For Each ByYear As String In ByEntry.BirthYears
                    If ByYear.Contains("?") Then
                        UnsureYear = True
                    End If
                Next
                Dim tbName As New TextBlock
                tbName.Text = Person.Name
                If UnsureYear Then
                    tbName.Foreground = Brushes.DarkBlue
                Else
                    tbName.Foreground = Brushes.DarkRed
                End If
                tbName.Tag = ByEntry
                lstPersons.Items.Add(tbName)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handle exclusion status
    ''' </summary>
    ''' <returns>True if row should be hidden</returns>
    ''' <remarks></remarks>
    Private Function ChangeExclusion() As Boolean
        ' Toggles the selected row. 'No' or '-' becomes 'Yes', the key is added to m_ExclusionList
        ' and HideSelectedRow is called; any other value becomes 'No' and the key is removed if
        ' present. The key uses the same Name|BirthYear|Title format as AddToDataTable, so the
        ' exclusion takes effect on the next scan and, through Excluded.txt, in later sessions.
        ' The return value tells whether the row is now excluded.
        Dim Result As Boolean = False
        Try
            With CType(grdInvalid.SelectedItem, DataRowView)
                ' Person|BirthYear|Title
                Dim Key As String = $"{ .Item(GetColumnNumber("Name"))}|{ .Item(GetColumnNumber("BirthYear"))}|{ .Item(GetColumnNumber("Title"))}"

                Dim sExcluded As String = CType(.Item(GetColumnNumber("Exclude")), String)
                If (sExcluded = "No") OrElse (sExcluded = "-") Then
                    .Item(GetColumnNumber("Exclude")) = "Yes"
                    m_ExclusionList.Add(Key)
                    Result = True
                    HideSelectedRow()
                Else
                    .Item(GetColumnNumber("Exclude")) = "No"
                    If m_ExclusionList.Contains(Key) Then
                        m_ExclusionList.Remove(Key)
                        Result = False
                    End If
                End If
            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function

    Private Sub Checkbox_Click(sender As Object, e As RoutedEventArgs) _
    Handles chkNotListed.Click, chkTooNew.Click, chkTooOld.Click
        ' Any of the three reason checkboxes rebuilds the grid view with the combined filter.
        SetFilter()
    End Sub

    ''' <summary>
    ''' Handle other persons that may need update
    ''' </summary>
    ''' <param name="ID">ProfileID for other persons list</param>
    ''' <remarks></remarks>
    Private Sub CheckOther(ID As String)
        ' Lists the other persons of profile ID who lack a birth year, appear in m_PersonList and
        ' are not the selected person. Names are matched by lower-cased FullName against the
        ' BuildKey keys. A person must be selected, since ThisPerson comes from
        ' lstPersons.SelectedItem.
        Try
            Dim ThisPerson As String = CType(lstPersons.SelectedItem, TextBlock).Text.ToLower

            lstOthers.Items.Clear()

            With g_Dict.Item(ID)

                Dim tbMsg As New TextBlock
                tbMsg.Text = "Other persons that may need birthyear for this title:"
                lstOthers.Items.Add(tbMsg)

                For Each Cast As ProfilerData.clsActor In .Actors
                    Dim Name As String = Cast.FullName.ToLower
                    If m_PersonList.ContainsKey(Name) AndAlso Not Name = ThisPerson AndAlso Cast.BirthYear = 0 Then
                        Dim Years As String = String.Join(", ", g_ByList.Item(Name).BirthYears)
                        ' Turns the by-list strike tags into parentheses for display, the same
                        ' conversion lstPersons_SelectionChanged applies.
                        Years = Years.Replace("<s>", "(").Replace("</s>", ")").Replace("�", "-")
                        For Each Url As String In g_ByList.Item(Name).URL
                            AddToOthers(Cast.FullName, Years, Url)
                        Next
                    End If
                Next

                ' Search in crew person list

                For Each Crew As ProfilerData.clsCredit In .Credits
                    Dim Name As String = Crew.FullName.ToLower
                    If m_PersonList.ContainsKey(Name) AndAlso Not Name = ThisPerson AndAlso Crew.BirthYear = 0 Then
                        Dim Years As String = String.Join(", ", g_ByList.Item(Name).BirthYears)
                        Years = Years.Replace("<s>", "(").Replace("</s>", ")").Replace("�", "-")
                        For Each Url As String In g_ByList.Item(Name).URL
                            AddToOthers(Crew.FullName, Years, Url)
                        Next
                    End If
                Next

                ' If there are only one item in list -> message about no other persons as exchange that msg to that
                If lstOthers.Items.Count = 1 Then _
                    lstOthers.Items.RemoveAt(0) : lstOthers.Items.Add("No other persons need a birth year for this title!")

            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuByList_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuByList.Click
        Try

            ' ContextMenuOpening enables this item only when the name is in g_ByList, so the
            ' lookup finds an entry.
            Dim sName As String = (CType(CType(grdInvalid.SelectedItem, DataRowView).Row.ItemArray(GetColumnNumber("Name")), String)).ToLower
            Dim objEntry = g_ByList(sName)
            Dim cWin As New winByList(objEntry)
            cWin.Owner = Me
            cWin.ShowDialog()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuExclude_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuExclude.Click
        Try
            ' Does nothing without a selection, since ChangeExclusion reads the selected row.
            If grdInvalid.SelectedIndex >= 0 Then
                ChangeExclusion()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuFlag_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuFlag.Click
        FlagSelectedProfile()
    End Sub

    Private Sub cmnuHideRow_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuHideRow.Click
        HideSelectedRow()
    End Sub

    Private Sub cmnuShowContrib_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuShowContrib.Click
        Try
            ' Opens the contribution-notes page for the selected profile, with its ID appended to
            ' the query string.
            tabMain.SelectedIndex = eTabIndex.eTabBrowser

            Dim URL As String = "http://www.invelos.com/Forums.aspx?task=contributionnotes&type=DVD&ProfileUPC=" & GetSelectedRowID()
            Browser.BrowseTo(URL)

            tabMain.SelectedIndex = eTabIndex.eTabBrowser

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuShowDoc_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuShowDoc.Click
        Try
            Dim NameColumn As Integer = GetColumnNumber("Name")
            Dim Name As String = (CType(CType(grdInvalid.SelectedItem, DataRowView).Row.ItemArray(NameColumn), String)).ToLower

            ' Handles three cases: no URL does nothing, one URL opens directly, and several URLs
            ' let winSelectURL pick one. A cancelled pick leaves the current tab.
            If g_ByList.ContainsKey(Name) Then
                ' Lookup ByList object and collect  all documents/url:s
                Dim objEntry = g_ByList(Name)
                If objEntry.URL.Count = 0 Then
                    ' No URL:s registered
                ElseIf objEntry.URL.Count = 1 Then
                    ' Only one document registered, show it directly
                    tabMain.SelectedIndex = eTabIndex.eTabBrowser
                    Browser.BrowseTo(objEntry.URL(0))
                Else
                    ' More than one url (documentation)
                    Dim cWin As New winSelectURL
                    cWin.Owner = Me
                    For i = 0 To objEntry.URL.Count - 1
                        cWin.AddURL(objEntry.URL(i))
                    Next
                    If cWin.ShowDialog Then
                        tabMain.SelectedIndex = eTabIndex.eTabBrowser
                        Browser.BrowseTo(cWin.SelectedURL)
                    End If
                End If
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Show profiles title in Imdb
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmnuShowImdb_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuShowImdb.Click
        Try
            ' Searches IMDb for the title of the selected row's profile; ShowImdb builds the
            ' query.
            Dim sID As String = GetSelectedRowID()
            ShowImdb(sID)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuUnhide_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuUnhide.Click
        Try
            ' Resets Hidden on each row the grid's view currently lists, and hides the menu item
            ' until another row is hidden.
            cmnuUnhide.Visibility = Visibility.Hidden
            For i = 0 To grdInvalid.Items.Count - 1
                CType(grdInvalid.Items(i), DataRowView).Row.Item("Hidden") = "No"
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Update person birthyear in XML file
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmnuUpdateBY_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuUpdateBY.Click
        Try

            ' Reads the name, birth year and credit type from the selected row. The dialog gets
            ' the by-list entry when the lower-case name is listed, or a blank entry otherwise. On
            ' OK the old and new years go to clsCastCrew: 'Cast' rows to UpdateCastBY, any crew
            ' role to UpdateCrewBY. Its UpdateStarting, UpdateFinished and HideUpdated events,
            ' wired in MainWindow_Loaded, then drive the grid.
            Dim PID As String = GetSelectedRowID
            Dim Name As String = CStr(GetCellValue("Name"))
            Dim sBirthYear As String = CStr(GetCellValue("BirthYear"))
            Dim CastOrCrew As String = CStr(GetCellValue("CastOrCrew"))
            Dim Header As String = $"{Name} ({sBirthYear})"
            ' A birth year of 0 means none is recorded, so the header reads 'Name (No birth year)'
            ' rather than 'Name (0)'.
            If sBirthYear = "0" Then
                Header = $"{Name} (No birth year)"
            End If

            Dim objEntry As clsByEntry

            Dim Win As winNewBY

            If g_ByList.ContainsKey(Name.ToLower) Then
                Win = New winNewBY(Header, g_ByList.Item(Name.ToLower))
            Else
                objEntry = New clsByEntry
                Win = New winNewBY(Header, objEntry)
            End If

            Win.Owner = Me
            If Win.ShowDialog Then
                Dim BirthYear As String = Win.NewBY

                If CastOrCrew = "Cast" Then
                    clsCastCrew.UpdateCastBY(PID, Name, sBirthYear, BirthYear)
                Else
                    clsCastCrew.UpdateCrewBY(PID, Name, sBirthYear, BirthYear)
                End If

            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Handle flagging path
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FlagSelectedProfile()
        ' Does nothing unless UseHttpJolie is set. The grid is disabled before the worker starts
        ' and re-enabled in m_BgwFlag_RunWorkerCompleted, so the selection cannot change during
        ' the request. The profile ID is read on the UI thread and passed in as the worker
        ' argument.
        Try
            If clsSettings.UseHttpJolie Then
                InfoText.ShowInfo("Flagging ...", True)

                Dim ID As String = GetSelectedRowID()
                grdInvalid.IsEnabled = False
                m_BgwFlag.RunWorkerAsync(ID)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the selected row's value at the grid column index of ColName, which relies on the grid
    ''' columns being in the table's column order. When the read fails, the error is shown and an
    ''' empty string is returned.
    ''' </summary>
    Private Function GetCellValue(ColName As String) As Object
        Dim Result As String = String.Empty
        Try
            Result = CStr(CType(grdInvalid.SelectedItem, DataRowView).Row.ItemArray(GetColumnNumber(ColName)))

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Get column number from coolumn header name
    ''' </summary>
    ''' <param name="ColName">Column header text</param>
    ''' <returns>Column number</returns>
    ''' <remarks></remarks>
    Private Function GetColumnNumber(ColName As String) As Integer
        ' Scans every header and keeps the last match; with no match the result stays 0, the first
        ' column. Hidden columns remain in Columns, so PID, Episodes and Hidden still get indices
        ' here.
        Dim Result As Integer = 0
        Try
            Dim Col As List(Of DataGridColumn) = grdInvalid.Columns.ToList
            For i = 0 To Col.Count - 1
                If Col.Item(i).Header = ColName Then
                    Result = i
                End If
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Create list of credited episodes
    ''' </summary>
    ''' <param name="PID">Profile ID</param>
    ''' <param name="Name">Person name</param>
    ''' <returns>Episode list as string array</returns>
    ''' <remarks></remarks>
    Private Function GetEpisodes(PID As String, Name As String) As Object
        ' Walks the profile's Cast list and then its Crew list in order. A creditSubtitle divider
        ' names the current episode, and each later credit whose 'First Middle Last' name equals
        ' Name adds that episode; credits before the first divider are skipped. For example,
        ' dividers E1 and E2 with the person credited under both give 'E1|E2'. The comparison is
        ' case sensitive and untrimmed, so Name must be spelled exactly as that join produces it.
        Dim Result As String = String.Empty

        Try

            Dim Episodes As New List(Of String)
            Dim LastEpisode As String = String.Empty

            With g_Dict.Item(PID)
                ' Cast
                For Each Person As ProfilerData.clsActor In .Cast
                    If Person.DividerType = ProfilerData.clsActor.eDividerType.creditSubtitle Then
                        LastEpisode = Person.FullName
                    ElseIf LastEpisode <> String.Empty AndAlso Person.DividerType = ProfilerData.clsActor.eDividerType.credit Then
                        Dim sFullName As String = $"{Person.FirstName} {Person.MiddleName} {Person.LastName}".Replace("  ", " ")
                        If Name = sFullName Then
                            Episodes.Add(LastEpisode)
                        End If
                    End If
                Next
                ' Crew
                LastEpisode = String.Empty
                ' LastEpisode was reset above, so the episode found in the cast list does not
                ' carry over into the crew list.
                For Each Credit As ProfilerData.clsCredit In .Crew
                    If Credit.DividerType = ProfilerData.clsCredit.eDividerType.creditSubtitle Then
                        LastEpisode = Credit.FullName
                    ElseIf LastEpisode <> String.Empty AndAlso Credit.DividerType = ProfilerData.clsCredit.eDividerType.credit Then
                        Dim sFullName As String = $"{Credit.FirstName} {Credit.MiddleName} {Credit.LastName}".Replace("  ", " ")
                        If Name = sFullName Then
                            Episodes.Add(LastEpisode)
                        End If
                    End If
                Next
            End With
            Result = String.Join("|", Episodes.ToArray)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Retrieve ProfileID (as string) from datagrid "PID" column
    ''' </summary>
    ''' <returns>ProfileID</returns>
    ''' <remarks></remarks>
    Private Function GetSelectedRowID() As String
        ' The PID column is hidden but still holds the profile ID of the selected row. When the
        ' read fails, the error is shown and an empty string is returned.
        Dim Result As String = String.Empty
        Try
            Dim PIDColumn As Integer = GetColumnNumber("PID")
            With CType(grdInvalid.SelectedItem, DataRowView)
                Result = CStr(.Row.ItemArray(PIDColumn))
            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function

    Private Sub grdInvalid_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) _
    Handles grdInvalid.AutoGeneratingColumn
        ' These three columns stay in the table and in Columns but are hidden, which keeps column
        ' indices aligned with ItemArray for GetColumnNumber.
        If e.Column.Header = "PID" OrElse e.Column.Header = "Episodes" OrElse e.Column.Header = "Hidden" Then
            e.Column.Width = 0
            e.Column.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub grdInvalid_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) _
    Handles grdInvalid.ContextMenuOpening
        ' Enable deactivate all menu items
        If grdInvalid.SelectedIndex >= 0 Then
            ' Enable show imdb and exclude person (ctrl-X)
            cmnuShowImdb.IsEnabled = True
            cmnuExclude.IsEnabled = True
            cmnuHideRow.IsEnabled = True
            ' Flagging is offered only while UseHttpJolie is set.
            cmnuFlag.IsEnabled = clsSettings.UseHttpJolie
            ' Whether the name is in g_ByList decides if documentation and by-list editing are
            ' offered.
            Dim NameColumn As Integer = GetColumnNumber("Name")
            Dim Name As String = (CType(CType(grdInvalid.SelectedItem, DataRowView).Row.ItemArray(NameColumn), String)).ToLower
            If g_ByList.ContainsKey(Name) Then
                cmnuShowDoc.Header = "View By-list Documentation" : cmnuShowDoc.IsEnabled = True : cmnuByList.IsEnabled = True
            Else
                cmnuShowDoc.Header = "(Not in By-list)" : cmnuShowDoc.IsEnabled = False : cmnuByList.IsEnabled = False
            End If
        Else
            cmnuShowImdb.IsEnabled = False : cmnuExclude.IsEnabled = False : cmnuHideRow.IsEnabled = False : cmnuShowDoc.IsEnabled = False : cmnuFlag.IsEnabled = False
        End If
    End Sub

    Private Sub grdInvalid_KeyDown(sender As Object, e As KeyEventArgs) _
    Handles grdInvalid.KeyDown
        Try
            If grdInvalid.SelectedIndex >= 0 AndAlso My.Computer.Keyboard.CtrlKeyDown Then
                If e.Key = Key.X Then
                    ChangeExclusion()
                ElseIf e.Key = Key.F Then
                    FlagSelectedProfile()
                ElseIf e.Key = Key.H Then
                    HideSelectedRow()
                ElseIf e.Key = Key.S Then
                    cmnuShowImdb_Click(cmnuShowImdb, Nothing)
                ElseIf e.Key = Key.I Then
                    cmnuInvalid_Click(cmnuInvalid, Nothing)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdInvalid_LoadingRow(sender As Object, e As DataGridRowEventArgs) _
    Handles grdInvalid.LoadingRow
        Try
            If e.Row IsNot Nothing Then
                ' Assemble and show tooltip with episodes
                Dim Episodes As String = CStr(e.Row.Item(GetColumnNumber("Episodes")))
                If Episodes <> String.Empty Then
                    e.Row.ToolTip = g_ListEpisodes(Episodes)
                    ' The tooltip appears after 100 ms, stays for 5 seconds and is placed at the
                    ' mouse position.
                    ToolTipService.SetShowDuration(e.Row, 5000)
                    ToolTipService.SetInitialShowDelay(e.Row, 100)
                    ToolTipService.SetPlacement(e.Row, Primitives.PlacementMode.Mouse)
                Else
                    e.Row.ToolTip = Nothing
                End If
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdInvalid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) _
    Handles grdInvalid.MouseDoubleClick
        If grdInvalid.SelectedIndex >= 0 Then
            ' Copy name to clipboard and select profile
            Clipboard.SetText(CType(CType(grdInvalid.SelectedItem, DataRowView).Row("Name"), String))
            clsProfiler.SelectProfile(GetSelectedRowID())
        End If
    End Sub

    Private Sub grdInvalid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
    Handles grdInvalid.SelectionChanged
        Try
            If grdInvalid.SelectedIndex >= 0 Then
                With CType(grdInvalid.SelectedItem, DataRowView).Row
                    Dim Name As String = CStr(.Item("Name"))
                    Dim CreditType As String = CStr(.Item("CastOrCrew"))
                    ' The window title shows the selected name and credit type after the product
                    ' name and a tab.
                    Me.Title = $"{My.Application.Info.ProductName}{vbTab} {Name} - {CreditType}"
                End With
            Else
                Me.Title = My.Application.Info.ProductName
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles Hidden on the selected row, shows the Unhide menu, then moves the selection down to
    ''' the next row whose Hidden is 'No'. If no such row follows, the selection stays on the
    ''' toggled row.
    ''' </summary>
    Private Sub HideSelectedRow()
        Try
            If grdInvalid.SelectedIndex >= 0 Then
                With CType(grdInvalid.SelectedItem, DataRowView).Row
                    If CType(.Item("Hidden"), String) = "No" Then
                        .Item("Hidden") = "Yes"
                    Else
                        .Item("Hidden") = "No"
                    End If
                    cmnuUnhide.Visibility = Visibility.Visible
                    Dim Found As Boolean = False
                    Dim i As Integer = grdInvalid.SelectedIndex
                    ' i starts at the current row and is advanced before each test, so the current
                    ' row is never selected again, and the loop stops at the last index.
                    While Not Found AndAlso i < grdInvalid.Items.Count - 1
                        i += 1
                        With CType(grdInvalid.Items(i), DataRowView)
                            If .Row("Hidden") = "No" Then
                                Found = True
                                grdInvalid.SelectedIndex = i
                            End If
                        End With
                    End While
                End With

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub hlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Try
            ' switch to the Browser tab
            tabMain.SelectedIndex = eTabIndex.eTabBrowser
            ' Hyperlinks built by MakeUrl open in the internal browser, and setting Handled stops
            ' the event from travelling further.
            Browser.BrowseTo(e.Uri.AbsoluteUri)
            e.Handled = True

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub imgBack_MouseDown(sender As Object, e As MouseButtonEventArgs) _
    Handles imgBack.MouseDown
        Try
            ' Acts only on a left click, and only while the Browser tab is showing.
            If e.ChangedButton = MouseButton.Left AndAlso tabMain.SelectedIndex = eTabIndex.eTabBrowser Then
                Browser.Back()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub imgForward_MouseDown(sender As Object, e As MouseButtonEventArgs) _
    Handles imgForward.MouseDown
        Try
            If e.ChangedButton = MouseButton.Left AndAlso tabMain.SelectedIndex = eTabIndex.eTabBrowser Then
                Browser.Forward()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Defines ten columns in the order the grid auto-generates them, which GetColumnNumber relies
    ''' on. BirthYear and ProdYear are Int32, so sorting and comparisons on them are numeric; the
    ''' other columns are strings. This must run before FileOpen, which clears m_DtInvalid.
    ''' </summary>
    Private Sub InitializeDatatable()
        Try
            m_DtInvalid = New DataTable("Invalid")

            Dim DtcName As New DataColumn("Name")
            Dim DtcBirthYear As New DataColumn("BirthYear", Type.GetType("System.Int32"))
            Dim DtcProdYear As New DataColumn("ProdYear", Type.GetType("System.Int32"))
            Dim DtcCastCrew As New DataColumn("CastOrCrew")
            Dim DtcTitle As New DataColumn("Title")
            Dim DtcReason As New DataColumn("Reason")
            Dim DtcPID As New DataColumn("PID")
            Dim DtcExclude As New DataColumn("Exclude")
            Dim DtcEpisodes As New DataColumn("Episodes")
            Dim DtcHidden As New DataColumn("Hidden")

            With m_DtInvalid
                .Columns.Add(DtcName)
                .Columns.Add(DtcBirthYear)
                .Columns.Add(DtcProdYear)
                .Columns.Add(DtcCastCrew)
                .Columns.Add(DtcTitle)
                .Columns.Add(DtcReason)
                .Columns.Add(DtcPID)
                .Columns.Add(DtcExclude)
                .Columns.Add(DtcEpisodes)
                .Columns.Add(DtcHidden)
            End With

            ' DataContext gets the default view here; ItemsSource is set later by SetFilter and by
            ' the scan's completion.
            grdInvalid.DataContext = m_DtInvalid.DefaultView

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Excluded.txt sits in a folder under the user's application data and holds one key per line.
    ''' The folder is created here so SaveExclusionList can write on exit. Each line is added as
    ''' read, so duplicate lines in the file stay duplicated.
    ''' </summary>
    Private Sub LoadExclusionList()
        Try
            m_DataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PellaRa\BirthYearCheck")
            m_DataFile = Path.Combine(m_DataPath, "Excluded.txt")

            If Not Directory.Exists(m_DataPath) Then
                Directory.CreateDirectory(m_DataPath)
            End If

            If File.Exists(m_DataFile) Then
                For Each line As String In File.ReadAllLines(m_DataFile)
                    m_ExclusionList.Add(line)
                Next
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub lstPersons_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
    Handles lstPersons.SelectionChanged
        ' Fills the detail lists for the chosen person: a bold heading, the by-list years, one
        ' documentation link per URL and one profile entry per ID in the person's reference. The
        ' reference is looked up in m_PersonList by the trimmed, lower-cased display text.
        Try

            ' Catch selection changed that will not be available because ctrl-A has been pushed
            If lstPersons.SelectedIndex >= 0 Then
                ' Simply lookup the original value from m_PersonList
                With CType(lstPersons.SelectedItem, TextBlock)
                    Dim ByEntry As clsByEntry = CType(.Tag, clsByEntry)
                    Dim PersonRef As clsReference = m_PersonList.Item(.Text.Trim.ToLower)

                    lstBirthYears.Items.Clear()
                    lstProfiles.Items.Clear()
                    lstOthers.Items.Clear()

                    Dim tbYear As New TextBlock
                    tbYear.Text = .Text
                    tbYear.FontWeight = FontWeights.Bold
                    tbYear.FontSize = 16
                    lstBirthYears.Items.Add(tbYear)

                    Dim BirthYears As String = String.Join(", ", ByEntry.BirthYears)
                    BirthYears = BirthYears.Replace("<s>", "(").Replace("</s>", ")").Replace("�", "-")
                    lstBirthYears.Items.Add(BirthYears)
                    For Each Url As String In ByEntry.URL
                        lstBirthYears.Items.Add(MakeUrl("Documentation", Url))
                    Next

                    For Each ProfileID As String In PersonRef.IDs
                        With g_Dict.Item(ProfileID)
                            Dim tbProfile As New TextBlock
                            ' g_ListCredits supplies the person's credits in this profile, giving
                            ' text such as 'Title (1999) [A/B] (credits)'.
                            Dim strTitles As String = g_ListCredits(ProfileID, ByEntry.Name.ToLower)
                            Dim MediaTypes As String = String.Join("/", .MediaTypes)
                            tbProfile.Text = $"{ .Title} ({ .ProductionYear}) [{MediaTypes}] ({strTitles})"

                            tbProfile.Tag = ProfileID
                            tbProfile.TextDecorations = TextDecorations.Underline
                            tbProfile.Foreground = Brushes.DarkGreen

                            ' Add some context menu actions
                            Dim cmnu As New ContextMenu
                            Dim cmnuImdb As New MenuItem
                            Dim cmnuTitle As New MenuItem

                            cmnuImdb.Header = "Search IMDb for this title"
                            cmnuImdb.Tag = ProfileID
                            AddHandler cmnuImdb.Click, AddressOf mnuImdb_click

                            cmnuTitle.Header = "Switch to Title view"
                            ' The Titles key joins media types with ', ' while the shown text uses
                            ' '/'; Titles.SwitchToTitle receives this string.
                            cmnuTitle.Tag = $"{ .Title} ({ .ProductionYear}) [{String.Join(", ", .MediaTypes)}]"
                            AddHandler cmnuTitle.Click, AddressOf mnuTitle_Click

                            ' A single click lists the other persons of the title, and a double
                            ' click selects the profile; see tbProfile_MouseDown.
                            AddHandler tbProfile.MouseDown, AddressOf tbProfile_MouseDown

                            cmnu.Items.Add(cmnuImdb)
                            cmnu.Items.Add(cmnuTitle)
                            tbProfile.ContextMenu = cmnu

                            lstProfiles.Items.Add(tbProfile)
                        End With
                    Next


                End With

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) _
    Handles MyBase.Closing
        ' Settings and exclusions are written on every close, so exclusions persist between
        ' sessions.
        clsSettings.Save()
        SaveExclusionList()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) _
    Handles MyBase.Loaded
        Try
            ' Startup order matters. Settings load before the Ping check that reads UseHttpJolie,
            ' and the table is created before any file can be opened. The main menu stays disabled
            ' until the by-list worker succeeds, so no scan can run without g_ByList.
            clsSettings.Load()
            LoadExclusionList()
            ' A zero version from Ping is treated as no response, and ShowHTTPJolieStatus then
            ' switches the setting off.
            If clsSettings.UseHttpJolie AndAlso clsJolie.Ping <> New Version(0, 0) Then
                ' HTTP Jolie responds with a version number
                ShowHTTPJolieStatus(True)
            Else
                ShowHTTPJolieStatus(False)
            End If
            ' clsCastCrew events report birth-year updates: they disable the grid, show the result
            ' and hide the updated rows.
            AddHandler clsCastCrew.UpdateStarting, AddressOf UpdateStarting
            AddHandler clsCastCrew.UpdateFinished, AddressOf UpdateFinished
            AddHandler clsCastCrew.HideUpdated, AddressOf HideUpdated

            InitializeDatatable()

            Dim LastFile As String = clsSettings.LastUsedFile
            ' The reopen item appears only for a file that still exists.
            If LastFile <> String.Empty AndAlso File.Exists(LastFile) Then
                mnuOpenLast.Header = $"Open {Path.GetFileName(LastFile)}"
                mnuOpenLast.Tag = LastFile
                mnuOpenLast.Visibility = Visibility.Visible
            End If

            AddHandler Browser.ArrowControl, AddressOf ArrowEvent

            ' Initiate getting ByList
            txtShowProcessing.Text = "Loading birth year list ..."
            txtShowProcessing.Background = Brushes.LightYellow
            mnuMain.IsEnabled = False
            mnuNeeded.IsEnabled = False
            m_BgwLoadBy.WorkerSupportsCancellation = True
            ' The result arrives in m_BgwLoadBy_RunWorkerCompleted, which re-enables mnuMain on
            ' success.
            m_BgwLoadBy.RunWorkerAsync()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a Hyperlink in a TextBlock so it can sit in a ListBox, with clicks routed to
    ''' hlink_RequestNavigate and the internal browser. The Uri constructor throws for a malformed
    ''' URL; the error is then shown and an empty TextBlock is returned.
    ''' </summary>
    Private Function MakeUrl(Text As String, Url As String) As TextBlock
        Dim Result As New TextBlock
        Try
            Dim lnkRef As New Documents.Run(Text)
            Dim hLink As New Documents.Hyperlink(lnkRef)
            hLink.NavigateUri = New Uri(Url)
            Result.ToolTip = Url
            AddHandler hLink.RequestNavigate, AddressOf hlink_RequestNavigate
            Result.Inlines.Add(hLink)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) _
    Handles mnuAbout.Click
        Try
            Dim cWin As New winAbout
            cWin.ShowDialog()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) _
    Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) _
    Handles mnuHelp.Click
        Try
            ' Opens the help file in the program folder with its associated viewer.
            Process.Start($"{My.Application.Info.DirectoryPath}\BirthYearCheck.chm")

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Open name/profile in Imdb
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Function called from context menu (right click)</remarks>
    Private Sub mnuImdb_click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Could be called with no selection at ALL
            Dim cPerson As New TextBlock
            ' With no selected person, g_ImdbPerson gets the empty text of a new TextBlock. The
            ' menu item's Tag holds the profile ID to search.
            If lstPersons.SelectedIndex >= 0 Then cPerson = CType(lstPersons.SelectedValue, TextBlock)
            g_ImdbPerson = cPerson.Text

            Dim sID As String = CType(CType(sender, MenuItem).Tag, String)
            ShowImdb(sID)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuNeeded_Click(sender As Object, e As RoutedEventArgs) _
    Handles mnuNeeded.Click
        ' The Needed menu toggles the red filter on the Persons or Titles tab;
        ' tabMain_SelectionChanged disables it on the other tabs.
        Select Case tabMain.SelectedIndex
            Case eTabIndex.eTabPerson
                SearchRed()
            Case eTabIndex.eTabTitles
                Titles.SearchRed()
        End Select
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) _
    Handles mnuSettings.Click
        Try
            ' Change recalculating flag as differance may have changed
            ' Get value in CompareDiff as refresh is needed in Run method
            Dim CompareDiff As Integer = clsSettings.MaxAgeDiff

            Dim SettingsWindow As New winSettings
            SettingsWindow.ShowDialog()

            ' The dialog may change UseHttpJolie, so the status line and the flag and update menus
            ' are refreshed to follow it.
            ShowHTTPJolieStatus(clsSettings.UseHttpJolie)

            ' Recalculate only if MaxAgeDiff changed
            If clsSettings.MaxAgeDiff <> CompareDiff Then
                Run()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuSorting_Click(sender As Object, e As RoutedEventArgs) _
    Handles mnuSorting.Click
        ' A new sort reapplies the reason filter with the chosen fields, and an empty choice
        ' clears the sorting text.
        Dim win As New winSort
        If win.ShowDialog Then
            m_SortFields = win.SortFields
            SetFilter()
            If m_SortFields = String.Empty Then
                txtSorting.Text = String.Empty
            Else
                txtSorting.Text = $"Sorting {m_SortFields}"
            End If
        End If
    End Sub

    Private Sub mnuTitle_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim cMenuItem As MenuItem = CType(sender, MenuItem)
            ' Tab number in tabcontrol 
            tabMain.SelectedIndex = eTabIndex.eTabTitles
            Titles.SwitchToTitle(CType(cMenuItem.Tag, String))

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub m_BgwFlag_DoWork(sender As Object, e As DoWorkEventArgs) _
    Handles m_BgwFlag.DoWork
        ' The query names the command and the profile ID, both quoted. Any HTTP result other than
        ' '200' is reported with its description.
        Dim ID As String = CStr(e.Argument)
        ' Runs on the worker thread. The grid stays disabled from FlagSelectedProfile until
        ' completion.
        Dim Result As TCPResult = clsJolie.GetResult($"?cmd=""flag""&pid=""{ID}""")

        If Result.HTTPResult <> "200" Then clsError.ShowError(Result.Description)
    End Sub

    Private Sub m_BgwFlag_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) _
    Handles m_BgwFlag.RunWorkerCompleted
        ' e.Error is set when DoWork threw; the grid is re-enabled in either case.
        If e.Error Is Nothing Then
            InfoText.ShowInfo("Flagged!", False)
        Else
            clsError.ShowError(e.Error)
        End If
        grdInvalid.IsEnabled = True
    End Sub

    Private Sub m_BgwLoadBy_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) _
    Handles m_BgwLoadBy.DoWork
        ' Runs off the UI thread and only assigns g_ByList, which the completion handler then
        ' checks.
        g_ByList = clsBirthYear.GetBirthyearList
    End Sub

    Private Sub m_BgwLoadBy_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_BgwLoadBy.RunWorkerCompleted
        ' A WebException shows only its message, while other errors show the full exception.
        ' Without a list the main menu stays disabled, so no file can be opened.
        If TypeOf e.Error Is System.Net.WebException Then
            clsError.ShowError(e.Error.Message)
        ElseIf e.Error IsNot Nothing Then
            clsError.ShowError(e.Error)
        Else
            Try
                If g_ByList Is Nothing Then
                    txtShowProcessing.Text = "Loading birth year list failed! Program cannot continue!"
                    txtShowProcessing.Background = Brushes.LightSalmon
                Else
                    txtShowProcessing.Text = "Birth year list loaded."
                    txtShowProcessing.Background = Brushes.LightGreen
                    mnuMain.IsEnabled = True
                End If
            Catch ex As Exception
                clsError.ShowError(ex)
            End Try
        End If
    End Sub

    Private Sub m_BgwPersons_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) _
    Handles m_BgwPersons.DoWork
        ' Scans each profile once, checking every actor and every credit. With birth year 0 and a
        ' by-list entry, the person joins m_PersonList and gains this profile ID once. With a
        ' birth year set, a row is added when the name is not in the by-list. When the production
        ' year is known, a row is also added when the birth year is after it or more than
        ' MaxAgeDiff years before it. Actors whose role contains 'archive' skip the age rule; crew
        ' credits do not.
        For i = 0 To g_Dict.Count - 1
            ' Show progress (not to often)
            If i Mod 100 = 0 Then m_BgwPersons.ReportProgress(i)

            Dim Profile As ProfilerData.clsProfile = g_Dict.Values(i)
            Dim ProdYear As Integer = Profile.ProductionYear

            For Each Person As ProfilerData.clsActor In Profile.Actors
                ' A birth year of 0 means none is recorded.
                If Person.BirthYear = 0 Then
                    ' Build person key
                    Dim sKey As String = BuildKey(Person)
                    If g_ByList.ContainsKey(sKey) Then
                        If m_PersonList.ContainsKey(sKey) Then
                            ' Same person added earlier
                            Dim PersonRef As clsReference = m_PersonList.Item(sKey)
                            If Not PersonRef.IDs.Contains(Profile.ID) Then
                                PersonRef.IDs.Add(Profile.ID)
                            End If
                        Else
                            ' new person to list
                            Dim PersonRef As New clsReference(sKey, Person.FullName, Profile.ID, g_ByList(sKey).URL)
                            m_PersonList.Add(sKey, PersonRef)
                        End If
                    End If

                Else
                    ' Handle persons in invalid birthyear
                    ' Check if person is in list
                    Dim sKey As String = BuildKey(Person)
                    If Not g_ByList.ContainsKey(sKey) Then
                        ' add person to invalid name list
                        AddToDataTable(Person.FullName, Person.BirthYear, Profile.ProductionYear, Profile.Title, cNotListed, Profile.ID, True, String.Empty)
                    End If
                    ' A production year of 0 means unknown, so no date comparison is made.
                    If ProdYear > 0 Then
                        ' Example: production 2000 and birth 2005 give 'Prod year 2000 is before
                        ' birth year 2005'. Birth 1900 with MaxAgeDiff 90 gives a gap of 100 > 90
                        ' and the age reason instead. A person can therefore get both a not-listed
                        ' row and an age row.
                        If Person.BirthYear > ProdYear Then
                            AddToDataTable(Person.FullName, Person.BirthYear, Profile.ProductionYear, Profile.Title, $"Prod year {ProdYear} is before birth year {Person.BirthYear}", Profile.ID, True, String.Empty)
                        ElseIf (ProdYear - Person.BirthYear) > clsSettings.MaxAgeDiff AndAlso Not Person.Role.ToLower.Contains("archive") Then
                            ' Filter out persons that should be added to list: year diff > max age differanc AND should not include persons with role = Archive
                            AddToDataTable(Person.FullName, Person.BirthYear, Profile.ProductionYear, Profile.Title, $"Birth year {Person.BirthYear} is {ProdYear - Person.BirthYear} before production year", Profile.ID, True, String.Empty)
                        End If
                    End If
                End If
            Next

            For Each Person As ProfilerData.clsCredit In Profile.Credits
                If Person.BirthYear = 0 Then
                    ' Build person key
                    Dim sKey As String = BuildKey(Person)

                    If g_ByList.ContainsKey(sKey) Then
                        If m_PersonList.ContainsKey(sKey) Then
                            ' Same person added earlier
                            Dim PersonRef As clsReference = m_PersonList.Item(sKey)
                            If Not PersonRef.IDs.Contains(Profile.ID) Then
                                PersonRef.IDs.Add(Profile.ID)
                            End If
                        Else
                            ' New person to list
                            Dim PersonRef As New clsReference(sKey, Person.FullName, Profile.ID, g_ByList(sKey).URL)
                            m_PersonList.Add(sKey, PersonRef)
                        End If
                    End If

                Else
                    ' Handle persons in invalid birthyear
                    ' Check if person is in list
                    Dim sKey As String = BuildKey(Person)
                    If Not g_ByList.ContainsKey(sKey) Then
                        ' Add person to invalid name list
                        AddToDataTable(Person.FullName, Person.BirthYear, Profile.ProductionYear, Profile.Title, cNotListed, Profile.ID, False, Person.CreditSubtype)
                    End If
                    ' Same checks as for actors, except that every crew role is tested against
                    ' MaxAgeDiff.
                    If ProdYear > 0 Then
                        If Person.BirthYear > ProdYear Then
                            AddToDataTable(Person.FullName, Person.BirthYear, Profile.ProductionYear, Profile.Title, $"Prod year {ProdYear} is before birth year {Person.BirthYear}", Profile.ID, False, Person.CreditSubtype)
                        ElseIf ProdYear - Person.BirthYear > clsSettings.MaxAgeDiff Then
                            AddToDataTable(Person.FullName, Person.BirthYear, Profile.ProductionYear, Profile.Title, $"Birth year {Person.BirthYear} is {ProdYear - Person.BirthYear} before production year", Profile.ID, False, Person.CreditSubtype)
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    Private Sub m_BgwPersons_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) _
    Handles m_BgwPersons.ProgressChanged
        ' Runs on the UI thread, so the bar can be set directly.
        pbarLoad.Value = e.ProgressPercentage
    End Sub

    Private Sub m_BgwPersons_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_BgwPersons.RunWorkerCompleted
        ' An error from the scan returns here, leaving the earlier lists and grid in place.
        If e.Error IsNot Nothing Then
            clsError.ShowError(e.Error)
            Exit Sub
        End If

        Try
            ' Empties the Invalid tab for the new scan.
            Invalid.Clear()

            pbarLoad.Value = pbarLoad.Maximum
            txtShowProcessing.Text = $"{m_PersonList.Count} persons listed."
            ' A run from Settings keeps the list of the earlier run.
            lstPersons.Items.Clear()
            BuildList()

            Titles.Go()

            tabSuspicious.IsEnabled = True

            ' Reload datatable to avoid double renewl of datagrid; once to clear and once to update to lates edition
            grdInvalid.ItemsSource = Nothing
            grdInvalid.Items.Clear()
            grdInvalid.ItemsSource = m_DtInvalid.DefaultView

            ' Let just selected search criterias apply to new datatable
            SetFilter()

            ' Change tab to show new list
            tabMain.SelectedIndex = eTabIndex.etabSuspicious
            ' Called directly because the tab may already be selected, in which case no
            ' SelectionChanged event would fire to refresh the count.
            tabMain_SelectionChanged(tabMain, Nothing)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Generate filtered list of unlisted and miss-profiled persons
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Run()
        ' Starts the cast and crew scan. RunWorkerAsync throws while the worker is still busy, and
        ' the Catch turns that into an error message.
        Try
            m_DtInvalid.Clear()
            ' The worker fills a new table with the same columns, which no view of the grid
            ' watches. RunWorkerCompleted binds it.
            m_DtInvalid = m_DtInvalid.Clone
            pbarLoad.Value = 0
            ' Scan progress is the profile index, not a percentage: with 2500 profiles the maximum
            ' is 2499 and DoWork reports 0, 100, ..., 2400.
            pbarLoad.Maximum = g_Dict.Count - 1
            ' Must be True before RunWorkerAsync, otherwise ReportProgress in DoWork throws.
            m_BgwPersons.WorkerReportsProgress = True
            m_BgwPersons.RunWorkerAsync()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Save ignore-list and update data file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveExclusionList()
        Try
            ' Writes when there are exclusions or a file already exists, so removing the last
            ' exclusion empties the file, while an unused list creates no file.
            If m_ExclusionList.Count > 0 OrElse File.Exists(m_DataFile) Then
                File.WriteAllLines(m_DataFile, m_ExclusionList.ToArray)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Combines the checked reasons with OR into a RowFilter; all three give Reason = 'Not in
    ''' birthyear list' OR Reason Like 'Prod year*' OR Reason LIKE 'Birth year*'. With none checked
    ''' the filter is empty and every row shows. A new DataView sorted by m_SortFields replaces the
    ''' grid source, and then the status count is refreshed.
    ''' </summary>
    Private Sub SetFilter()
        Try
            Dim Filter As String = String.Empty
            Dim Cond As New List(Of String)

            If chkNotListed.IsChecked Then Cond.Add($"Reason = '{cNotListed}'")
            If chkTooNew.IsChecked Then Cond.Add("Reason Like 'Prod year*'")
            If chkTooOld.IsChecked Then Cond.Add("Reason LIKE 'Birth year*'")
            Filter = String.Join(" OR ", Cond.ToArray)

            Dim DtView As DataView = New DataView(m_DtInvalid, Filter, m_SortFields, DataViewRowState.CurrentRows)
            grdInvalid.ItemsSource = DtView

            tabMain_SelectionChanged(tabMain, Nothing)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Show http jolie status
    ''' </summary>
    ''' <param name="InUse">Status</param>
    ''' <remarks></remarks>
    Private Sub ShowHTTPJolieStatus(InUse As Boolean)
        ' Sets clsSettings.UseHttpJolie as well as the display, so a failed Ping at startup turns
        ' the setting off. The flag and update-birth-year menus follow it.
        Try
            If InUse Then
                clsSettings.UseHttpJolie = True
                txtShowHTTPJolie.Text = "HTTPJolie will be used"
                txtShowHTTPJolie.Foreground = Brushes.Green
                cmnuFlag.IsEnabled = True
                cmnuUpdateBY.IsEnabled = True
            Else
                clsSettings.UseHttpJolie = False
                cmnuFlag.IsEnabled = False
                cmnuUpdateBY.IsEnabled = False
                txtShowHTTPJolie.Text = "HTTPJolie will not be used"
                txtShowHTTPJolie.Foreground = Brushes.Red
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Search for Url at IMDB.com for the sent profile ID (Profiles.ID)
    ''' </summary>
    ''' <param name="PID">Profile ID</param>
    Private Sub ShowImdb(PID As String)
        Try
            ' Builds an IMDb title search from the profile: the original title when present,
            ' spaces replaced by '+', and only the part before any ':'. Release dates span one
            ' year on either side. Example: 'Some Title: Part Two' from 1999 gives
            ' title=Some+Title and release_date=1998,2000.
            With g_Dict.Item(PID)
                Dim searchstr As String = .Title
                Dim year As Integer = .ProductionYear

                ' Use original title (valid always the original title is in another language than English)
                If .OriginalTitle <> String.Empty Then searchstr = .OriginalTitle

                ' Replace spaces
                searchstr = searchstr.Replace(" ", "+")

                Dim parts As String() = searchstr.Split(":"c)
                If parts.Count > 1 Then
                    ' Search on part before ":"
                    searchstr = parts(0)
                End If

                Dim Url As String = String.Format("https://www.imdb.com/search/title/?title={0}", searchstr) & "&title_type=feature,tv_series,tv_miniseries,tv_movie" & String.Format("&release_date={0},{1}", year - 1, year + 1)

                ShowImdbURL(Url)

            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Show an imdb.com url in internal browser or external browser
    ''' </summary>
    ''' <param name="URL">Url to show</param>
    ''' <remarks></remarks>
    Private Sub ShowImdbURL(URL As String)
        Try
            Dim InternalBrowser As Boolean = False

            ' IfMaximized uses the internal browser only while the window is maximized. Otherwise,
            ' and always for Never, the URL goes to the system handler through Process.Start.
            Select Case clsSettings.ImdbInternal
                Case clsSettings.eImdbInternal.Always
                    InternalBrowser = True
                Case clsSettings.eImdbInternal.Never
                    InternalBrowser = False
                Case clsSettings.eImdbInternal.IfMaximized
                    If WindowState = WindowState.Maximized Then
                        InternalBrowser = True
                    End If
            End Select

            If InternalBrowser Then
                ' Change tab to show new list
                tabMain.SelectedIndex = eTabIndex.eTabBrowser

                Browser.BrowseTo(URL)

            Else
                Process.Start(URL)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub tabMain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabMain.SelectionChanged
        Try
            ' The status line shows the item count of the selected tab's list, and g_ImdbPerson is
            ' cleared on the three list tabs.
            Select Case tabMain.SelectedIndex
                Case eTabIndex.eTabPerson
                    txtShowProcessing.Text = $"{m_PersonList.Count} persons listed."
                    mnuNeeded.IsEnabled = True : g_ImdbPerson = String.Empty
                Case eTabIndex.eTabTitles
                    txtShowProcessing.Text = $"{Titles.lstTitles.Items.Count} titles listed."
                    mnuNeeded.IsEnabled = True : g_ImdbPerson = String.Empty
                Case eTabIndex.etabSuspicious
                    txtShowProcessing.Text = $"{grdInvalid.Items.Count} persons listed."
                    mnuNeeded.IsEnabled = False : g_ImdbPerson = String.Empty
                Case Else
                    txtShowProcessing.Text = String.Empty
                    mnuNeeded.IsEnabled = False
            End Select
            ' Clipboard monitoring runs only while the Browser tab is visible.
            If tabMain.SelectedIndex = eTabIndex.eTabBrowser Then
                Browser.StartMonitoringClipboard()
            Else
                Browser.StopMonitoringClipboard()
            End If
            ' Disable sorting if any other tab than Suspicios is selected
            mnuSorting.IsEnabled = tabMain.SelectedIndex = eTabIndex.etabSuspicious

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    Private Sub tabPersons_KeyUp(sender As Object, e As KeyEventArgs) _
    Handles tabPersons.KeyUp
        Try
            ' Escape clears the name filter and restores the saved position; F2 toggles the red
            ' filter.
            If e.Key = Key.Escape Then
                ' Clear search list
                txtSearchPerson.Text = String.Empty
                SearchPerson()
            End If
            If e.Key = Key.F2 Then
                ' Show only persons with simple red entries
                SearchRed()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub tbProfile_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Try

            Dim ID As String = CType(CType(sender, TextBlock).Tag, String)

            ' A double click raises MouseDown twice, first with ClickCount 1, so CheckOther runs
            ' before the profile is selected. The selection goes through clsJolie when
            ' UseHttpJolie is set and through clsProfiler otherwise.
            If e.ClickCount > 1 Then
                If clsSettings.UseHttpJolie Then
                    clsJolie.SelectProfile(ID)
                Else
                    clsProfiler.SelectProfile(ID)
                End If
            Else
                CheckOther(ID)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub Titles_BrowseTo(URL As String) Handles Titles.BrowseTo
        Try
            tabMain.SelectedIndex = eTabIndex.eTabBrowser

            ' IMDb URLs follow the ImdbInternal setting and may open externally, even though the
            ' Browser tab was already selected.
            If URL.ToLower.Contains("imdb.com") Then
                ShowImdbURL(URL)
            Else
                Browser.BrowseTo(URL)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Update finished in ucTab control
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateFinished(Updated As Boolean)
        ' Pairs with UpdateStarting: the grid is re-enabled whether or not an update took place.
        If Updated Then InfoText.ShowInfo("Updated!", False)
        grdInvalid.IsEnabled = True
    End Sub

    Private Sub UpdateStarting()
        InfoText.ShowInfo("Updating ...", True)
        grdInvalid.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Sets the Hidden column, as Hide row does, so Unhide all rows shows the row again. The
    ''' parameter CastOrCrew is lowercase "cast" or "crew", while the table stores "Cast" or a
    ''' crew role.
    ''' </summary>
    Private Sub HideUpdated(Name As String, BirthYear As String, PID As String, CastOrCrew As String)
        Try
            ' Scans every table row, including rows filtered out of the grid, and matches profile
            ' ID, name and birth year before checking the cast or crew side.
            For i = m_DtInvalid.Rows.Count - 1 To 0 Step -1
                Dim Row As DataRow = m_DtInvalid.Rows(i)
                If PID = Row.Item("PID") AndAlso Row.Item("Name") = Name AndAlso Row.Item("BirthYear") = BirthYear Then
                    If Row.Item("CastOrCrew") = "Cast" AndAlso CastOrCrew = "cast" Then
                        ' The row style collapses the row, whether or not it has a container.
                        Row.Item("Hidden") = "Yes"
                        cmnuUnhide.Visibility = Visibility.Visible
                    ElseIf Row.Item("CastOrCrew") <> "Cast" AndAlso CastOrCrew = "crew" Then
                        Row.Item("Hidden") = "Yes"
                        cmnuUnhide.Visibility = Visibility.Visible
                    End If
                End If
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Function GetGridIndex(Name As String, BirthYear As String, PID As String, CastOrCrew As String) As Integer
        ' Searches the grid from the bottom for a visible row that matches name, birth year,
        ' profile ID and the cast or crew side. Returns that row's index, or -1 when nothing
        ' matches.
        Dim Result As Integer = -1
        Try

            For i = grdInvalid.Items.Count - 1 To 0 Step -1
                Dim Row As DataRow = CType(grdInvalid.Items.Item(i), DataRowView).Row
                Dim strName As String = CType(Row.Item(GetColumnNumber("Name")), String)
                Dim strBirthYear As String = CType(Row.Item(GetColumnNumber("BirthYear")), String)
                Dim strPID As String = CType(Row.Item(GetColumnNumber("PID")), String)
                Dim strCastOrCrew As String = CType(Row.Item(GetColumnNumber("CastOrCrew")), String)
                Dim GridRow As DataGridRow = CType(grdInvalid.ItemContainerGenerator.ContainerFromIndex(i), DataGridRow)
                ' CastOrCrew here is the lowercase 'cast' or 'crew', as in HideUpdated.
                If strName = Name AndAlso strBirthYear = BirthYear AndAlso strPID = PID AndAlso GridRow.Visibility = Visibility.Visible Then
                    If strCastOrCrew = "Cast" AndAlso CastOrCrew = "cast" Then
                        Result = i
                    ElseIf strCastOrCrew <> "Cast" AndAlso CastOrCrew = "crew" Then
                        Result = i
                    End If
                End If
                If Result > -1 Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result
    End Function

    Private Sub mnuTopmost_Click(sender As Object, e As RoutedEventArgs) _
    Handles mnuTopmost.Click
        ' Keeps the window above other windows while the menu item is checked.
        Topmost = mnuTopmost.IsChecked
    End Sub

    Private Sub cmnuInvalid_Click(sender As Object, e As RoutedEventArgs) _
    Handles cmnuInvalid.Click
        ' Moves the selected row to the Invalid tab: its values go to Invalid.AddPerson, the row
        ' leaves m_DtInvalid and the tab is enabled. The next scan clears Invalid and rebuilds the
        ' table, so the move lasts only until then.
        If grdInvalid.SelectedIndex >= 0 Then
            Dim SelectedRow As DataRow = CType(grdInvalid.SelectedItem, DataRowView).Row
            With SelectedRow
                Dim PID As String = CType(.Item("PID"), String)            ' MUST BE STRING!
                Dim Name As String = CType(.Item("Name"), String)            ' MUST BE STRING!
                Dim Title As String = CType(.Item("Title"), String)            ' MUST BE STRING!
                Dim CastCrew As String = CType(.Item("CastOrCrew"), String)            ' MUST BE STRING!
                Dim Episode As String = CType(.Item("Episodes"), String)            ' MUST BE STRING!
                Invalid.AddPerson(PID, Name, Title, CastCrew, Episode)
                m_DtInvalid.Rows.Remove(SelectedRow)

                tabInvalid.IsEnabled = True
            End With
        End If
    End Sub
End Class
