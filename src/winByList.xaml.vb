' Lists the birth years of one entry under its name, read when the window loads from the entry
' passed to the constructor; OK closes the window.
Imports System.Windows

Class winByList
    Private m_ByEntry As clsByEntry

    Public Sub New(ByEntry As clsByEntry)
        InitializeComponent()
        m_ByEntry = ByEntry
    End Sub

    Private Sub winByList_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        txtName.Text = m_ByEntry.Name
        For Each BY In m_ByEntry.BirthYears
            lstYears.Items.Add(BY)
        Next
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub
End Class
