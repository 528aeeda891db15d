Namespace Global.ProfilerData
    Public Class clsCredit
        Inherits clsPerson

        Public Enum eDividerType
            credit
            creditSubtitle
        End Enum

        Public CreditSubtype As String
        Public DividerType As eDividerType

        Public Sub New(Entry As XElement)
            MyBase.New(Entry)
            CreditSubtype = GetText(Entry, "CreditSubtype")
            DividerType = If(IsDivider(Entry), eDividerType.creditSubtitle, eDividerType.credit)
        End Sub
    End Class
End Namespace
