' Asks for a birth year for one entry. If the entry already has years, the combo box offers the
' text before the first hyphen of each and disables any that contain a question mark, then adds
' 9999 when settings allow it. If it has none, the box starts empty or at 9999. OK returns the
' parsed year in NewBY with a true dialog result and rejects zero or non-numeric text; Cancel
' returns false. Any selection or text change enables OK.
Imports System.Windows
Imports System.Windows.Controls

Class winNewBY
    Public NewBY As String
    Private m_Header As String
    Private m_ByEntry As clsByEntry

    Public Sub New(Header As String, ByEntry As clsByEntry)
        InitializeComponent()
        m_ByEntry = ByEntry
        m_Header = Header
    End Sub

    Private Sub winNewBY_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            txtHeader.Text = m_Header
            If m_ByEntry.BirthYears.Count > 0 Then
                Dim cbi_ByNotKnown = New ComboBoxItem With {
                    .Content = "9999"
                }

                For Each BY As String In m_ByEntry.BirthYears
                    Dim cbi As New ComboBoxItem
                    cbi.Content = BY.Split("-"c)(0)
                    If BY.Contains("?") Then cbi.IsEnabled = False
                    cboBirthYear.Items.Add(cbi)
                Next

                If clsSettings.Allow9999 Then
                    cboBirthYear.Items.Add(cbi_ByNotKnown)
                End If
            Else
                Title = "Enter new birthyear"
                cboBirthYear.IsDropDownOpen = False
                If clsSettings.Allow9999 Then
                    cboBirthYear.Text = "9999"
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            ' Val reads only the leading number, so "1950-52" gives 1950, while "abc" or an empty
            ' box gives 0 and leads to the warning.
            Dim TmpVal As Integer = CInt(Val(cboBirthYear.Text))
            If TmpVal > 0 Then
                NewBY = CStr(TmpVal)
                DialogResult = True
            Else
                System.Windows.Forms.MessageBox.Show("You can't set birth year to blank or zero!", My.Application.Info.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cboBirthYear_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboBirthYear.SelectionChanged
        btnOK.IsEnabled = True
    End Sub

    ''' <summary>
    ''' This handler has no Handles clause, so it runs only if the markup attaches it to the combo
    ''' box's text change.
    ''' </summary>
    Private Sub ComboBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        btnOK.IsEnabled = True
    End Sub
End Class
