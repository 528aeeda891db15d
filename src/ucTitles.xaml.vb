' Lists titles whose cast or crew include people with a zero birth year who also have an entry in
' g_ByList, and shows those people as links for the selected title. Go clears the control and
' starts a BackgroundWorker. DoWork fills m_TitleList from g_Dict off the UI thread, then
' RunWorkerCompleted calls BuildList, which creates one TextBlock per title and raises
' TitlesLoaded. Enter in the search box, Escape and F2 swap list filters, and these share
' m_ShowHideIndex to restore the selection. Links and menus do not navigate themselves; they raise
' BrowseTo or SwitchToPerson for the host.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports ProfilerData

Public Class ucTitles


    Public Event BrowseTo(URL As String)
    Public Event SwitchToPerson(Name As String)
    Public Event TitlesLoaded()

    ''' <summary>
    ''' DoWork writes m_TitleList on a worker thread, and BuildList reads it only after
    ''' RunWorkerCompleted, so nothing else should touch the list while the worker runs.
    ''' </summary>
    Private WithEvents m_bgw As New ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Keyed "Title|ID", so entries sort by title and two profiles with the same title still get
    ''' distinct keys.
    ''' </summary>
    Private m_TitleList As New SortedList(Of String, clsTitleEntry)
    ''' <summary>
    ''' True while the red-only filter is on; SearchRed toggles it and SearchTitle resets it.
    ''' </summary>
    Private m_RedSearch As Boolean = False
    ''' <summary>
    ''' Selected index saved just before a filter is applied and restored when the filter is
    ''' removed; -1 means nothing was selected.
    ''' </summary>
    Private m_ShowHideIndex As Integer

    Private Function IfRedHit(tb As TextBlock) As Boolean
        Dim ReturnValue As Boolean = False

        Try
            ' Reference comparison: BuildList assigns the shared Brushes.DarkRed instance, so this
            ' matches exactly the titles it coloured red.
            ReturnValue = (tb.Foreground Is Brushes.DarkRed)

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return ReturnValue
    End Function

    Private Function IfSearchHit(tb As TextBlock) As Boolean
        Dim ReturnValue As Boolean = False

        Try
            ' Case-insensitive substring match on the whole display text, so the year and media
            ' types are searchable too; "1979" matches "Title (1979) [DVD]".
            ReturnValue = tb.Text.ToLower.Contains(txtSearchTitle.Text.ToLower)

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return ReturnValue
    End Function

    Public Sub SearchRed()

        Try
            txtSearchTitle.Text = String.Empty
            ' Each call flips the state, so F2 alternates between red-only and the full list; the
            ' search text is cleared because the red filter replaces any title search.
            m_RedSearch = Not m_RedSearch
            Dim myView As ItemCollection = CollectionViewSource.GetDefaultView(lstTitles.Items)

            If m_RedSearch Then
                m_ShowHideIndex = lstTitles.SelectedIndex
                ' The filter receives each item as Object, and it is passed on as the TextBlock
                ' that BuildList added.
                myView.Filter = Function(a) IfRedHit(a)

            Else
                myView.Filter = Nothing
                If m_ShowHideIndex >= 0 Then
                    lstTitles.SelectedIndex = m_ShowHideIndex
                    ' Scrolling to the last item first means the next ScrollIntoView moves upward
                    ' to the selection, placing it at the top of the visible area instead of at
                    ' the bottom edge.
                    lstTitles.ScrollIntoView(lstTitles.Items(lstTitles.Items.Count - 1))
                    lstTitles.ScrollIntoView(lstTitles.SelectedItem)

                Else
                    ' With no saved selection, the view returns to the start of the list.
                    lstTitles.ScrollIntoView(lstTitles.Items(0))

                End If
            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub SearchTitle()

        Try
            Dim myView As ItemCollection = CollectionViewSource.GetDefaultView(lstTitles.Items)
            ' Either branch replaces the red filter, so the next F2 turns it on again.
            m_RedSearch = False

            If txtSearchTitle.Text.Trim = String.Empty Then
                myView.Filter = Nothing
                ' An empty list has nothing to scroll to.
                If m_ShowHideIndex >= 0 AndAlso m_ShowHideIndex < lstTitles.Items.Count Then
                    lstTitles.SelectedIndex = m_ShowHideIndex
                    lstTitles.ScrollIntoView(lstTitles.Items(lstTitles.Items.Count - 1))
                    lstTitles.ScrollIntoView(lstTitles.SelectedItem)

                ElseIf lstTitles.Items.Count > 0 Then
                    lstTitles.ScrollIntoView(lstTitles.Items(0))

                End If
            Else
                ' Saving the selection before filtering lets clearing the search return to the
                ' same row.
                m_ShowHideIndex = lstTitles.SelectedIndex
                myView.Filter = Function(a) IfSearchHit(a)

            End If


        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub txtSearchTitle_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearchTitle.KeyUp

        Try
            If e.Key = Key.Enter Then SearchTitle()

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub ucTitles_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        Try
            ' Escape works anywhere in the control: the empty text makes SearchTitle take its
            ' clearing branch, which removes any filter, the red one included.
            If e.Key = Key.Escape Then
                txtSearchTitle.Text = String.Empty
                SearchTitle()
            End If
            If e.Key = Key.F2 Then SearchRed()

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Both menu items carry the person's display name in Tag for their click handlers.
    ''' </summary>
    Private Sub AddContextMenu(tbTitle As TextBlock, Name As String)

        Try
            Dim cm As New ContextMenu
            Dim mnuImdb As New MenuItem
            Dim mnuPerson As New MenuItem

            mnuImdb.Header = "Search IMDb for this person"
            mnuImdb.Tag = Name
            AddHandler mnuImdb.Click, AddressOf mnuImdb_Click

            mnuPerson.Header = "Switch to Person view"
            mnuPerson.Tag = Name
            AddHandler mnuPerson.Click, AddressOf mnuPerson_Click

            cm.Items.Add(mnuImdb)
            cm.Items.Add(mnuPerson)

            tbTitle.ContextMenu = cm

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Items are added in the key order of m_TitleList, and this must run only after DoWork has
    ''' filled that list.
    ''' </summary>
    Private Sub BuildList()

        Try
            For Each item In m_TitleList.Values
                Dim tb As New TextBlock
                ' Display text such as "Title (1979) [DVD, VHS]"; SwitchToTitle and the header in
                ' lstTitles_SelectionChanged both depend on this exact format.
                tb.Text = $"{item.Title} ({item.ProdYear}) [{String.Join(", ", g_Dict(item.ID).MediaTypes)}]"
                tb.Tag = item
                tb.Foreground = Brushes.DarkBlue
                AddHandler tb.MouseDown, AddressOf tbTitles_MouseDown

                For Each Name As String In item.Persons
                    ' DoWork only adds names that were keys of g_ByList, so this lookup finds each
                    ' one.
                    Dim lclByEntry = g_ByList(Name)

                    ' A title turns red when at least one listed person has birth years without
                    ' "?"; BirthYears {"1950?"} leaves it blue, while {"1950"} makes it red, and
                    ' it stays red.
                    If Not String.Join("", lclByEntry.BirthYears).Contains("?") Then
                        tb.Foreground = Brushes.DarkRed
                    End If
                Next

                lstTitles.Items.Add(tb)
            Next

            RaiseEvent TitlesLoaded()

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Public Sub Go()

        Try
            ' Clearing first leaves the control empty while the worker runs; calling Go while the
            ' worker is still busy makes RunWorkerAsync throw, and the Catch reports it.
            m_TitleList.Clear()
            lstTitles.Items.Clear()
            lstPersons.Items.Clear()

            m_bgw.RunWorkerAsync()

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub hlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)

        Try
            ' The host does the navigating, and Handled stops the Hyperlink from handling the
            ' request further.
            RaiseEvent BrowseTo(e.Uri.AbsoluteUri)
            e.Handled = True

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub lstTitles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstTitles.SelectionChanged

        Try
            If lstTitles.SelectedIndex >= 0 Then
                lstPersons.Items.Clear()
                Dim tb As TextBlock = lstTitles.SelectedItem
                Dim TitleID = TryCast(tb.Tag, clsTitleEntry).ID
                Dim tbTitle As New TextBlock
                ' Header is the display text up to the first "(", so "Title (1979) [DVD]" gives
                ' "Title " with its trailing space.
                tbTitle.Text = tb.Text.Split("(")(0)
                tbTitle.FontSize = 16
                tbTitle.FontWeight = FontWeights.Bold
                lstPersons.Items.Add(tbTitle)
                Dim te As clsTitleEntry = tb.Tag

                For Each Name As String In te.Persons
                    Dim ByEntry = g_ByList(Name)
                    ' Birth years are joined, and their markup is turned into brackets for
                    ' display.
                    Dim by As String = (String.Join(", ", ByEntry.BirthYears)).Replace("<s>", "(").Replace("</s>", ")").Replace("�", "-")
                    Dim Text As String = $"{ByEntry.Name} {by}"
                    Dim Credits As String = g_ListCredits(TitleID, Name)

                    ' One link per URL, so a person with several URLs appears several times and a
                    ' person with none does not appear.
                    For Each URL In ByEntry.URL
                        Dim tbUrl = MakeUrl(Text, URL, Credits)
                        AddContextMenu(tbUrl, ByEntry.Name)

                        lstPersons.Items.Add(tbUrl)
                    Next
                Next
            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' If Url is not a valid absolute URI, the Uri constructor throws, the error is shown, and an
    ''' empty TextBlock is returned.
    ''' </summary>
    Private Function MakeUrl(Text As String, Url As String, Credits As String) As TextBlock
        Dim ReturnValue As New TextBlock

        Try
            Dim run As New Run($"{Text} ({Credits})")
            Dim link As New Hyperlink(run)
            link.NavigateUri = New Uri(Url)
            AddHandler link.RequestNavigate, AddressOf hlink_RequestNavigate

            ReturnValue.Inlines.Add(link)

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return ReturnValue
    End Function

    Private Sub mnuImdb_Click(sender As Object, e As RoutedEventArgs)

        Try
            Dim Name = CStr(CType(sender, MenuItem).Tag)
            ' Person search (s=nm), with the name escaped for the query string.
            Dim URL = $"https://www.imdb.com/find?s=nm&q={Uri.EscapeDataString(Name)}&ref_=nv_sr_sm"
            RaiseEvent BrowseTo(URL)

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub mnuPerson_Click(sender As Object, e As RoutedEventArgs)
        ' Tag holds ByEntry.Name as set in AddContextMenu, not the lower-cased key.
        RaiseEvent SwitchToPerson(CType(sender, MenuItem).Tag)
    End Sub

    Private Sub m_bgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_bgw.DoWork

        Try
            For Each Prof In g_Dict.Values
                Dim te As New clsTitleEntry(Prof.Title, Prof.ID, Prof.ProductionYear)

                For Each Person In Prof.Actors
                    ' Lower-cased names are what is looked up in g_ByList and stored in Persons.
                    Dim PersonName = Person.FullName.ToLower

                    ' A person qualifies only with BirthYear 0 and an entry in g_ByList; the
                    ' Contains check keeps someone listed as both actor and crew from appearing
                    ' twice.
                    If Person.BirthYear = 0 AndAlso g_ByList.ContainsKey(PersonName) AndAlso Not te.Persons.Contains(PersonName) Then
                        te.Persons.Add(PersonName)

                    End If
                Next

                For Each Person In Prof.Credits
                    Dim PersonName = Person.FullName.ToLower

                    If Person.BirthYear = 0 AndAlso g_ByList.ContainsKey(PersonName) AndAlso Not te.Persons.Contains(PersonName) Then
                        te.Persons.Add(PersonName)

                    End If
                Next

                ' Titles without any qualifying person are left out.
                If te.Persons.Count > 0 Then
                    Dim Key = $"{Prof.Title}|{Prof.ID}"
                    ' Add throws on a repeated key, and the Catch then shows the error and ends
                    ' the whole loop.
                    m_TitleList.Add(Key, te)

                End If
            Next

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub m_bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
        ' RunWorkerCompleted runs on the thread that called RunWorkerAsync, so BuildList can
        ' create controls here.
        BuildList()

    End Sub

    Public Sub SwitchToTitle(Title As String)

        Try
            For IDX = 0 To lstTitles.Items.Count - 1
                ' Exact match on the full display text from BuildList; the first match wins, and
                ' no match leaves the selection unchanged.
                If CType(lstTitles.Items(IDX), TextBlock).Text = Title Then
                    lstTitles.SelectedIndex = IDX
                    lstTitles.ScrollIntoView(lstTitles.SelectedItem)
                    Exit For

                End If
            Next

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub tbTitles_MouseDown(sender As Object, e As MouseButtonEventArgs)

        Try
            ' Only double clicks act, and the first click of the pair has already selected the
            ' row, so SelectedItem is the clicked title.
            If e.ClickCount > 1 Then
                Dim te As clsTitleEntry = CType(lstTitles.SelectedItem, TextBlock).Tag
                If clsSettings.UseHttpJolie Then
                    clsJolie.SelectProfile(te.ID)
                Else
                    clsProfiler.SelectProfile(te.ID)
                End If
            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub cmnuImdb_Click(sender As Object, e As RoutedEventArgs) Handles cmnuImdb.Click

        Try
            If lstTitles.SelectedIndex >= 0 Then
                Dim te As clsTitleEntry = CType(lstTitles.SelectedItem, TextBlock).Tag
                ' Title search (s=tt) using the entry's title alone, without year or media types.
                Dim URL = $"https://www.imdb.com/find?s=tt&q={Uri.EscapeDataString(te.Title)}&ref_=nv_sr_sm"
                RaiseEvent BrowseTo(URL)

            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

End Class
