' A grid control listing people in a DataTable with five text columns: PID, Name, Title, Function
' and Eps. Callers fill it with AddPerson and empty it with Clear. Its context menu removes the
' selected row or saves every PID, one per line, to a .lst file in a folder read from a
' current-user registry value. Double-clicking a row while clsSettings.UseHttpJolie is set copies
' the name to the clipboard and passes the PID to clsJolie.SelectProfile.
Imports System.Windows
Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Web

Public Class ucInvalid
    ''' <summary>
    ''' The grid is bound to this table's DefaultView, so added, removed or cleared rows show up in
    ''' grdInvalid without rebinding.
    ''' </summary>
    Private m_dtInvalid As DataTable

    Public Sub New()
        InitializeComponent()
        ' Must follow InitializeComponent, because InitializeDataTable binds grdInvalid, which
        ' exists only after that call.
        InitializeDataTable()
    End Sub

    Public Sub AddPerson(ByVal PID As String, ByVal Name As String, ByVal Title As String, ByVal CastOrCrew As String, ByVal Episodes As String)
        Try
            Dim row As DataRow

            row = m_dtInvalid.NewRow
            row("PID") = PID
            row("Name") = Name
            row("Title") = Title
            row("Function") = CastOrCrew
            ' The raw Episodes text is stored only after passing through g_ListEpisodes.
            row("Eps") = g_ListEpisodes(Episodes)
            m_dtInvalid.Rows.Add(row)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub Clear()
        m_dtInvalid.Clear()
    End Sub

    Private Sub cmnuRemove_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuRemove.Click
        Try
            ' The menu item is enabled only with a selection, so SelectedItem is a row here. The
            ' values go into a Select filter with single quotes doubled, so "O'Brien" becomes
            ' 'O''Brien'.
            Dim PID As String = CType(grdInvalid.SelectedItem, DataRowView).Row("PID")
            Dim Name As String = CType(grdInvalid.SelectedItem, DataRowView).Row("Name")
            Dim FoundRows() As DataRow = m_dtInvalid.Select($"PID = '{PID.Replace("'", "''")}' AND Name = '{Name.Replace("'", "''")}'")

            ' Exactly one match is required, so if the same PID and Name were added twice, neither
            ' row is removed.
            If FoundRows.Count = 1 Then
                m_dtInvalid.Rows.Remove(FoundRows(0))
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuSaveFlags_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuSaveFlags.Click
        Try
            ' With an empty table, no dialog appears and no file is written.
            If m_dtInvalid.Rows.Count > 0 Then
                Dim sbFlagSet As New Text.StringBuilder
                Dim strFlagSets As String
                Dim dlgSaveFile As Microsoft.Win32.SaveFileDialog

                ' Table order is kept, and AppendLine ends every PID, including the last, with a
                ' newline.
                For iRow As Integer = 0 To m_dtInvalid.Rows.Count - 1
                    Dim strPID As String = CStr(m_dtInvalid.Rows(iRow)("PID"))

                    sbFlagSet.AppendLine(strPID)
                Next

                ' If this key is absent, FlagKey is Nothing and GetValue throws, so clsError shows
                ' the error and no dialog opens.
                Using FlagKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Invelos Software\DVD Profiler")
                    strFlagSets = CStr(FlagKey.GetValue("PathFlagSets"))
                End Using

                dlgSaveFile = New Microsoft.Win32.SaveFileDialog
                dlgSaveFile.DefaultExt = ".lst"
                dlgSaveFile.Filter = "Flag sets (*.lst)|*.lst"
                dlgSaveFile.InitialDirectory = strFlagSets
                dlgSaveFile.Title = "Save as flag set"

                ' Process save file dialog box results
                If dlgSaveFile.ShowDialog() = True Then
                    ' Save document
                    File.WriteAllText(dlgSaveFile.FileName, sbFlagSet.ToString)
                End If

                dlgSaveFile = Nothing
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdInvalid_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles grdInvalid.MouseDoubleClick
        Try
            ' The SelectedIndex test skips double-clicks that leave no row selected, such as those
            ' on empty grid space.
            If clsSettings.UseHttpJolie AndAlso grdInvalid.SelectedIndex >= 0 Then
                Dim PID As String = CStr(CType(grdInvalid.SelectedItem, DataRowView).Row("PID"))

                Clipboard.SetText(CStr(CType(grdInvalid.SelectedItem, DataRowView).Row("Name")))
                clsJolie.SelectProfile(PID)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdInvalid_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles grdInvalid.SelectionChanged
        ' Keeps Remove disabled with no selection, which cmnuRemove_Click depends on for a
        ' non-null SelectedItem.
        cmnuRemove.IsEnabled = grdInvalid.SelectedIndex >= 0
    End Sub

    Private Sub InitializeDataTable()
        Try
            m_dtInvalid = New DataTable("Invalid")

            ' No DataType is given, so every column holds strings.
            Dim ColPID As New DataColumn("PID")
            Dim ColName As New DataColumn("Name")
            Dim ColTitle As New DataColumn("Title")
            Dim ColFunction As New DataColumn("Function")
            Dim ColEps As New DataColumn("Eps")

            Dim ColumnsInvalid As DataColumnCollection = m_dtInvalid.Columns

            ColumnsInvalid.Add(ColPID)
            ColumnsInvalid.Add(ColName)
            ColumnsInvalid.Add(ColTitle)
            ColumnsInvalid.Add(ColFunction)
            ColumnsInvalid.Add(ColEps)

            grdInvalid.ItemsSource = m_dtInvalid.DefaultView
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
