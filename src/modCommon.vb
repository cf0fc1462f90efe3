''' <summary>
''' Holds program-wide variables, with two strings starting empty and the other fields left
''' uninitialized, plus ToTitleCase, which forwards to clsTitleCase.ToTitleCase.
''' </summary>
Module modCommon

	Public g_SearchedName As String = String.Empty
	Public g_CreditList As List(Of clsCreditInfo)
	Public g_CommonNames As String = String.Empty
	Public g_AlternateList As SortedList(Of String, String)
	Public g_StartTime As Date
	Public g_DataPath As String

	Public Function ToTitleCase(Indata As String) As String
		Return clsTitleCase.ToTitleCase(Indata)
	End Function

End Module
