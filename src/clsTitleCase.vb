Imports System.Globalization

Public Class clsTitleCase

	''' <summary>
	''' Capitalises each word, e.g. "john smith (1950)" gives "John Smith (1950)". Only the letter
	''' case changes, so the lowercased result is the lowercased input.
	''' </summary>
	Public Shared Function ToTitleCase(Text As String) As String
		Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(Text)
	End Function

End Class
