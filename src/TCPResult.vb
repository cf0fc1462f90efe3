''' <summary>
''' One answer of HTTPJolie.
''' </summary>
Public Class TCPResult

	''' <summary>
	''' The HTTP status code as text, e.g. "200"; empty when no answer came.
	''' </summary>
	Public Property HTTPResult As String = String.Empty
	''' <summary>
	''' The status text, or the reason when no answer came.
	''' </summary>
	Public Property Description As String = String.Empty
	Public Property RawData As String = String.Empty

End Class
