''' <summary>
''' One credit of the searched person on one profile. ucLookup creates it, ucAnalyzer reads it, and
''' Save and Load write and read it as JSON through the constructor's parameter names.
''' </summary>
Public Class clsCreditInfo

	Public Property Title As String
	Public Property OriginalTitle As String
	Public Property PID As String
	Public Property Role As String
	Public Property ProdYear As Integer
	Public Property Locality As String
	Public Property Media As String
	Public Property Release As Date
	Public Property DpCredit As String
	Public Property Uncredited As Boolean
	Public Property BirthYear As Integer
	Public Property CreditedAs As String

	Public Sub New(Title As String, OriginalTitle As String, PID As String, Role As String, ProdYear As Integer,
				   Locality As String, Media As String, Release As Date, DpCredit As String, Uncredited As Boolean,
				   BirthYear As Integer, CreditedAs As String)

		Me.Title = Title
		Me.OriginalTitle = OriginalTitle
		Me.PID = PID
		Me.Role = Role
		Me.ProdYear = ProdYear
		Me.Locality = Locality
		Me.Media = Media
		Me.Release = Release
		Me.DpCredit = DpCredit
		Me.Uncredited = Uncredited
		Me.BirthYear = BirthYear
		Me.CreditedAs = CreditedAs

	End Sub

End Class
