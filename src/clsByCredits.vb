''' <summary>
''' The credits of one person for one birth year. The person is the key that ucAnalyzer stores it
''' under.
''' </summary>
Public Class clsByCredits

	Public ReadOnly Property BirthYear As Integer

	''' <summary>
	''' Keyed by the order of adding, so every credit is kept, also several of one PID, and Values
	''' lists them in the order added.
	''' </summary>
	Public ReadOnly Property Credits As New SortedList(Of Integer, clsCreditInfo)

	Public Sub New(Name As String, BirthYear As Integer)
		Me.BirthYear = BirthYear
	End Sub

	Public Sub Add(Credit As clsCreditInfo)
		Credits.Add(Credits.Count, Credit)
	End Sub

End Class
