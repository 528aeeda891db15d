''' <summary>
''' Groups a key and a name with a list of URLs and a list of IDs; the constructor seeds the ID list
''' with one ID.
''' </summary>
Public Class clsReference
    Public Key As String
    Public Name As String
    Public IDs As New List(Of String)
    Public URL As New List(Of String)

    Public Sub New(Key As String, Name As String, ID As String, URL As List(Of String))
        Me.Key = Key
        Me.Name = Name
        Me.URL = URL

        IDs.Add(ID)
    End Sub
End Class
