Namespace Global.ProfilerData
    ''' <summary>
    ''' What actors and crew credits share: the name parts and birth year of a person, or the
    ''' caption of an episode divider as FullName.
    ''' </summary>
    Public MustInherit Class clsPerson
        Public Enum eDividerType
            credit
            creditSubtitle
        End Enum

        Public FirstName As String
        Public MiddleName As String
        Public LastName As String
        ''' <summary>
        ''' "First Middle Last" with the double space of an empty part collapsed and trimmed, the
        ''' form that MainWindow.BuildKey gives in lower case.
        ''' </summary>
        Public FullName As String
        ''' <summary>
        ''' 0 when the export has no year.
        ''' </summary>
        Public BirthYear As Integer
        Public DividerType As eDividerType

        Protected Sub New(Entry As XElement)
            FirstName = GetText(Entry, "FirstName")
            MiddleName = GetText(Entry, "MiddleName")
            LastName = GetText(Entry, "LastName")
            BirthYear = CInt(Val(GetText(Entry, "BirthYear")))

            If Entry.Name.LocalName = "Divider" Then
                FullName = GetText(Entry, "Caption")
                DividerType = eDividerType.creditSubtitle
            Else
                FullName = $"{FirstName} {MiddleName} {LastName}".Replace("  ", " ").Trim
            End If
        End Sub

        ''' <summary>
        ''' A missing attribute gives an empty string, never Nothing.
        ''' </summary>
        Protected Shared Function GetText(Entry As XElement, Name As String) As String
            Return If(CStr(Entry.Attribute(Name)), String.Empty)
        End Function
    End Class
End Namespace
