Namespace Global.ProfilerData
    ''' <summary>
    ''' An actor entry of a DVD's Actors section, or an episode divider kept there.
    ''' </summary>
    Public Class clsActor
        Inherits clsPerson

        Public Role As String

        Public Sub New(Entry As XElement)
            MyBase.New(Entry)
            Role = GetText(Entry, "Role")
        End Sub
    End Class
End Namespace
