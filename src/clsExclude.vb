Public Class clsExclude

	''' <summary>
	''' A title is excluded when it contains one of the comma-separated Exclusions texts, such as
	''' "{ZZZ}". With ExcludeOnlyGenreTV set, only titles flagged IsTelevision (Television genre) are
	''' excluded. Each excluded title is written to the lookup's log.
	''' </summary>
	Public Shared Function IsExcluded(Title As String, IsTelevision As Boolean) As Boolean
		If Not clsSettings.HasExclusions Then Return False
		If clsSettings.ExcludeOnlyGenreTV AndAlso Not IsTelevision Then Return False

		For Each Exclusion As String In clsSettings.Exclusions.Split(","c)
			If Exclusion.Trim <> String.Empty AndAlso Title.Contains(Exclusion.Trim) Then
				clsLogger.Log(Title)
				Return True
			End If
		Next
		Return False
	End Function

End Class
