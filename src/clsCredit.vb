Namespace Global.ProfilerData
    Public Class clsCredit
        Inherits clsPerson

        Public CreditSubtype As String

        Public Sub New(Entry As XElement)
            MyBase.New(Entry)
            ' Empty when the attribute is missing; the tests read values such as Director and
            ' Producer.
            CreditSubtype = GetText(Entry, "CreditSubtype")
        End Sub
    End Class
End Namespace
