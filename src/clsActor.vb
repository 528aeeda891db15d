Namespace Global.ProfilerData
    Public Class clsActor
        Inherits clsPerson

        Public Enum eDividerType
            credit
            creditSubtitle
        End Enum

        Public Role As String
        Public DividerType As eDividerType

        Public Sub New(Entry As XElement)
            MyBase.New(Entry)
            Role = GetText(Entry, "Role")
            DividerType = If(IsDivider(Entry), eDividerType.creditSubtitle, eDividerType.credit)
        End Sub
    End Class
End Namespace
