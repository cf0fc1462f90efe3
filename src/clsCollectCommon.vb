Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web

''' <summary>
''' Collects, in the background, the other names that the forum's common-name thread lists
''' together with a person. Each post of the thread names one person per line.
''' </summary>
Public Class clsCollectCommon

	''' <summary>
	''' The address of the common-name thread. Like clsUpdate's VersionFile, this is a placeholder.
	''' </summary>
	Private Const CommonNamesThread As String = "http://commonnames.example/Forums.aspx"

	Private Shared ReadOnly m_ReadLock As New Object

	Public Event Done()

	Public Property Alternates As New List(Of String)
	Public Property SearchedName As String

	''' <summary>
	''' Gathers the names in the background and raises Done on the thread that called Collect.
	''' </summary>
	Public Sub Collect(Name As String)
		SearchedName = Name
		Dim Caller As SynchronizationContext = SynchronizationContext.Current

		Task.Run(Sub()
					 Try
						 Alternates = Gather(Name)
					 Catch
						 ' No names are found; Done still reports the end.
					 End Try
					 If Caller Is Nothing Then
						 RaiseEvent Done()
					 Else
						 Caller.Post(Sub(state) RaiseEvent Done(), Nothing)
					 End If
				 End Sub)
	End Sub

	''' <summary>
	''' Reads the thread once per run into g_CommonNames; a failed read leaves it Nothing.
	''' </summary>
	Private Shared Sub ReadThread()
		SyncLock m_ReadLock
			If g_CommonNames Is Nothing OrElse g_CommonNames.Length > 0 Then Return  ' Already read, or failed.
			Try
				Using wb As New WebClient()
					wb.Headers.Add("User-Agent: Other")
					g_CommonNames = wb.DownloadString(CommonNamesThread)
				End Using
			Catch ex As Exception
				g_CommonNames = Nothing
			End Try
		End SyncLock
	End Sub

	''' <summary>
	''' A post is the text between two tags other than line breaks, with one name to a line. The
	''' other names of each post that names the person are returned once each, in the order found.
	''' </summary>
	Private Shared Function Gather(Name As String) As List(Of String)
		Dim Names As New List(Of String)
		ReadThread()
		If g_CommonNames Is Nothing Then Return Names

		Dim Searched As String = StripYear(Name)
		For Each Post As String In Regex.Split(g_CommonNames, "<(?!br\b)[^>]*>", RegexOptions.IgnoreCase)
			Dim Lines As New List(Of String)
			For Each Line As String In Regex.Split(Post, "<br\b[^>]*>", RegexOptions.IgnoreCase)
				Line = StripYear(HttpUtility.HtmlDecode(Line))
				If Line <> String.Empty Then Lines.Add(Line)
			Next

			If Lines.Exists(Function(l) String.Equals(l, Searched, StringComparison.OrdinalIgnoreCase)) Then
				For Each Line As String In Lines
					If Not String.Equals(Line, Searched, StringComparison.OrdinalIgnoreCase) AndAlso
						Not Names.Exists(Function(n) String.Equals(n, Line, StringComparison.OrdinalIgnoreCase)) Then Names.Add(Line)
				Next
			End If
		Next
		Return Names
	End Function

	''' <summary>
	''' "John Smith (1950)" gives "John Smith".
	''' </summary>
	Private Shared Function StripYear(Name As String) As String
		Return Regex.Replace(Name, "\s*\(\d{4}\)\s*$", String.Empty).Trim
	End Function

End Class
