Imports System.IO
Imports System.Net

''' <summary>
''' The link to HTTPJolie, the HTTP service of the collection program. It is called from worker
''' tasks, so it shows no window itself.
''' </summary>
Public Class clsJolie

	''' <summary>
	''' Sends Query, which starts with "?cmd=", as an HTTP GET to the address in the settings. The
	''' Uri escapes the quotes, and the trailing space some callers leave is trimmed.
	''' </summary>
	Public Shared Function GetResult(Query As String) As TCPResult
		Dim Result As New TCPResult

		If Not clsSettings.UseHttpJolie Then
			Result.Description = "The HTTP connection is turned off in the settings."
			Return Result
		End If

		Try
			Dim Request As WebRequest = WebRequest.Create(New Uri($"http://{clsSettings.IpAddress}:{clsSettings.PortNum}/{Query.Trim}"))
			Dim Response As HttpWebResponse
			Try
				Response = Request.GetResponse
			Catch ex As WebException When ex.Response IsNot Nothing
				' An error status still has a status text and a body.
				Response = ex.Response
			End Try

			Using Response
				Result.HTTPResult = CInt(Response.StatusCode).ToString
				Result.Description = Response.StatusDescription
				Using sr As New StreamReader(Response.GetResponseStream)
					Result.RawData = sr.ReadToEnd
				End Using
			End Using
		Catch ex As Exception
			Result.Description = ex.Message
		End Try

		Return Result
	End Function

	''' <summary>
	''' The version of HTTPJolie, or 0.0 when it cannot be had.
	''' </summary>
	Public Shared Function Ping() As Version
		Dim Result As TCPResult = GetResult("?cmd=""version""")
		Dim JolieVersion As Version = Nothing

		If Result.HTTPResult = "200" AndAlso Version.TryParse(Result.RawData.Trim, JolieVersion) Then Return JolieVersion
		Return New Version(0, 0)
	End Function

End Class
