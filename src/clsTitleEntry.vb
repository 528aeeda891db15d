Public Class clsTitleEntry
    Public Title As String
    Public ID As String
    Public ProdYear As Integer
    ''' <summary>
    ''' Persons starts empty and holds person IDs added by callers.
    ''' </summary>
    Public Persons As New List(Of String) 'ID

    Public Sub New(Title As String, ID As String, ProdYear As Integer)
        Me.Title = Title
        Me.ID = ID
        Me.ProdYear = ProdYear
    End Sub
End Class
