' Dialog for building an ordered list of sort fields, each marked ASC or DESC from its paired
' radio button. The list is kept as comma-separated text in txtSort and read back through
' SortFields. Each add button disables itself so a field appears only once, while Clear empties
' the text and re-enables them all. OK and Cancel set DialogResult, which closes the window when
' it is shown with ShowDialog.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for winSort.xaml
''' </summary>
Partial Public Class winSort

    Public ReadOnly Property SortFields As String
        Get
            Return txtSort.Text
        End Get
    End Property

    Private Sub AddToSort(SortField As String, ASC As Boolean)
        Try
            Dim SortText As String
            ' For example, adding Name ascending and then Title descending gives "Name ASC, Title
            ' DESC".
            If ASC Then SortText = String.Format("{0} ASC", SortField) Else SortText = String.Format("{0} DESC", SortField)
            ' The first entry gets no leading comma separator.
            If txtSort.Text = String.Empty Then
                txtSort.Text = SortText
            Else
                txtSort.Text &= String.Format(", {0}", SortText)
            End If
            ' Clear becomes available as soon as there is at least one entry.
            btnClear.IsEnabled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnAddBY_Click(sender As Object, e As RoutedEventArgs) Handles btnAddBY.Click
        AddToSort("BirthYear", rbByASC.IsChecked.Value)
        ' Disabling the button stops the same field from being added twice until Clear re-enables
        ' it.
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnAddCoC_Click(sender As Object, e As RoutedEventArgs) Handles btnAddCoC.Click
        AddToSort("CastOrCrew", rbCoCASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnAddName_Click(sender As Object, e As RoutedEventArgs) Handles btnAddName.Click
        AddToSort("Name", rbNameASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnAddProd_Click(sender As Object, e As RoutedEventArgs) Handles btnAddProd.Click
        AddToSort("ProdYear", rbProdASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnAddReason_Click(sender As Object, e As RoutedEventArgs) Handles btnAddReason.Click
        AddToSort("Reason", rbReasonASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnAddTitle_Click(sender As Object, e As RoutedEventArgs) Handles btnAddTitle.Click
        AddToSort("Title", rbTitleASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' A False result tells the caller to ignore whatever is in SortFields.
        DialogResult = False
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        Try
            txtSort.Text = String.Empty
            btnAddBY.IsEnabled = True
            btnAddCoC.IsEnabled = True
            btnAddName.IsEnabled = True
            btnAddProd.IsEnabled = True
            btnAddTitle.IsEnabled = True
            btnAddReason.IsEnabled = True
            ' With the text empty there is nothing to clear, so Clear stays off until AddToSort
            ' enables it again.
            btnClear.IsEnabled = False
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        DialogResult = True
    End Sub
End Class
