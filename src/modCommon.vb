' Shared globals for the loaded profiles, plus helpers that turn parts of a profile into display
' text.
Imports ProfilerData
Imports System.Xml.Serialization

Module modCommon
	Public g_ImdbPerson As String = String.Empty
	Public g_Dict As Dictionary(Of String, clsProfile)
	Public g_ByList As SortedList(Of String, clsByEntry)

	''' <summary>
	''' Lists the roles held, in the profile with this ID, by the person called Name whose birth
	''' year is 0, and Name must already be lower case. "Actor" appears at most once, while credit
	''' subtypes appear once per match, giving for example "Actor, Director". An unknown ID ends in
	''' the catch and returns an empty string.
	''' </summary>
	Public Function g_ListCredits(ID As String, Name As String) As String
		Dim Result As String = String.Empty
		Try
			Dim mList As New List(Of String)

			With g_Dict(ID)
				For Each Act In .Actors
					If (Act.FullName.ToLower = Name AndAlso Act.BirthYear = 0) Then
						mList.Add("Actor")
						Exit For
					End If
				Next

				For Each Crd In .Credits
					If (Crd.FullName.ToLower = Name AndAlso Crd.BirthYear = 0) Then
						mList.Add(Crd.CreditSubtype)
					End If
				Next
				Result = String.Join(", ", mList.ToArray)
			End With
		Catch e As Exception
			clsError.ShowError(e)
		End Try

		Return Result
	End Function

	''' <summary>
	''' Splits a "|"-joined episode string, keeps the first three entries and adds "[more]". For
	''' example, "a|b|c|d" gives a, b, c and [more] on separate lines, while three or fewer entries
	''' are returned unchanged.
	''' </summary>
	Public Function g_ListEpisodes(episodes As Object) As String
		Dim Result As String = String.Empty

		Try
			Dim mList As List(Of String) = CType(episodes.split("|"), String()).ToList()

			If (mList.Count > 3) Then
				For intCntr = mList.Count - 1 To 3 Step -1
					mList.RemoveAt(intCntr)
				Next
				mList.Add("[more]")
			End If
			Result = String.Join(vbCrLf, mList.ToArray())
		Catch e As Exception
			clsError.ShowError(e)
		End Try

		Return Result
	End Function

End Module
