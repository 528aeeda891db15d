Namespace Global.ProfilerData
    ''' <summary>
    ''' One DVD element of the export. Cast and Crew keep the episode dividers in file order, while
    ''' Actors and Credits hold the persons alone.
    ''' </summary>
    Public Class clsProfile
        Public ID As String
        Public Title As String
        Public OriginalTitle As String
        Public ProductionYear As Integer
        Public MediaTypes As New List(Of String)
        Public Cast As New List(Of clsActor)
        Public Crew As New List(Of clsCredit)
        Public Actors As New List(Of clsActor)
        Public Credits As New List(Of clsCredit)

        Public Sub New(DVD As XElement)
            ' Stays Nothing when the ID element is missing, while the two titles below fall back
            ' to an empty string.
            ID = CStr(DVD.Element("ID"))
            Title = If(CStr(DVD.Element("Title")), String.Empty)
            OriginalTitle = If(CStr(DVD.Element("OriginalTitle")), String.Empty)
            ' An empty year reads as 0.
            ProductionYear = CInt(Val(CStr(DVD.Element("ProductionYear"))))

            ' Each child element is checked in file order. A standard type is a flag whose text is
            ' True, and it is added under its element name, so DVD and BluRay flags give {"DVD",
            ' "BluRay"}. A CustomMediaType is added by its text unless that text is empty.
            For Each MediaType As XElement In DVD.Elements("MediaTypes").Elements
                If MediaType.Name.LocalName = "CustomMediaType" Then
                    If MediaType.Value <> String.Empty Then MediaTypes.Add(MediaType.Value)
                ElseIf MediaType.Value = "True" Then
                    MediaTypes.Add(MediaType.Name.LocalName)
                End If
            Next

            ' An Actor goes into Cast and Actors as the same object. An Episode divider goes into
            ' Cast alone, with its Caption as FullName. Any other element, including other
            ' dividers, is dropped, which keeps the order of the file in Cast.
            For Each Entry As XElement In DVD.Elements("Actors").Elements
                If Entry.Name.LocalName = "Actor" Then
                    Dim Actor As New clsActor(Entry)
                    Cast.Add(Actor)
                    Actors.Add(Actor)
                ElseIf IsEpisode(Entry) Then
                    Cast.Add(New clsActor(Entry))
                End If
            Next

            ' Built the same way as Cast and Actors: Credit entries go into both lists, and
            ' episode dividers go into Crew only.
            For Each Entry As XElement In DVD.Elements("Credits").Elements
                If Entry.Name.LocalName = "Credit" Then
                    Dim Credit As New clsCredit(Entry)
                    Crew.Add(Credit)
                    Credits.Add(Credit)
                ElseIf IsEpisode(Entry) Then
                    Crew.Add(New clsCredit(Entry))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Both names are compared case-sensitively, so a Type other than exactly Episode is not
        ''' taken.
        ''' </summary>
        Private Shared Function IsEpisode(Entry As XElement) As Boolean
            Return Entry.Name.LocalName = "Divider" AndAlso CStr(Entry.Attribute("Type")) = "Episode"
        End Function
    End Class
End Namespace
