Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports HttpJolie

''' <summary>
''' Runs the HttpJolie stand-in in-process on a free loopback port, with a temporary copy of the
''' sample collection, and calls it through clsJolie with the callers' own queries.
''' </summary>
Public Class JolieTests
	Implements IDisposable

	''' <summary>
	''' xUnit creates a new instance for every test, so each test gets its own random folder, which
	''' Dispose deletes.
	''' </summary>
	Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
	Private ReadOnly m_Server As HttpJolieServer

	Public Sub New()
		' Climbs five folders up from the test output folder to reach the sample collection and
		' its cover images.
		Dim sample As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "HttpJolie", "sample")
		Directory.CreateDirectory(m_Folder)
		' The server works on a copy because the "add" command saves collection.xml back to disk.
		For Each file As String In Directory.GetFiles(sample)
			IO.File.Copy(file, Path.Combine(m_Folder, Path.GetFileName(file)))
		Next
		clsSettings.IpAddress = "127.0.0.1"
		clsSettings.PortNum = FreePort()
		clsSettings.UseHttpJolie = True
		' Version "1.75" is the value that the Ping test expects to get back.
		m_Server = New HttpJolieServer(Path.Combine(m_Folder, "collection.xml"), clsSettings.PortNum, "1.75")
		m_Server.Start()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		m_Server.Stop()
		' PingGivesTheVersionOrZeroWithoutAConnection turns UseHttpJolie off during the test; it
		' is set back here because clsSettings is shared by all tests.
		clsSettings.UseHttpJolie = True
		Directory.Delete(m_Folder, True)
	End Sub

	Private Shared Function FreePort() As Integer
		Dim listener As New TcpListener(IPAddress.Loopback, 0)
		listener.Start()
		Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
		listener.Stop()
		Return port
	End Function

	Private Shared Function Ids(rawData As String, path As String) As String()
		Dim doc As New XmlDocument
		doc.LoadXml(rawData)
		Return doc.SelectNodes(path).Cast(Of XmlNode).Select(Function(n) n.InnerText).ToArray
	End Function

	<Fact>
	Public Sub PingGivesTheVersionOrZeroWithoutAConnection()
		' Four cases follow: a real answer, the connection turned off in settings (no request is
		' sent), a stopped server (the exception message goes to Description and HTTPResult stays
		' empty), and a 200 answer whose body is not a version.
		Assert.Equal(New Version(1, 75), clsJolie.Ping)

		clsSettings.UseHttpJolie = False
		Assert.Equal(New Version(0, 0), clsJolie.Ping)

		clsSettings.UseHttpJolie = True
		m_Server.Stop()
		Assert.Equal(New Version(0, 0), clsJolie.Ping)

		clsSettings.PortNum = FreePort()
		Dim garbled As New HttpJolieServer(Path.Combine(m_Folder, "collection.xml"), clsSettings.PortNum, "not a version")
		garbled.Start()
		Assert.Equal(New Version(0, 0), clsJolie.Ping)
		garbled.Stop()
	End Sub

	<Fact>
	Public Sub BatchLookupReturnsTheListedProfiles()
		' ucLookup.BackgroundLookup's query; a single ID gets a trailing comma.
		Dim IDList As String = "025192000003,"
		Dim Result As TCPResult = clsJolie.GetResult($"?cmd=""xml""&col=""byid""&pers=""true""&idlist=""{IDList}""")

		Assert.Equal("200", Result.HTTPResult)
		Assert.Equal({"025192000003"}, Ids(Result.RawData, "/Collection/DVD/ID"))
	End Sub

	<Fact>
	Public Sub ProfileQueryReturnsTheProfileAndRefusesAnUnknownOne()
		' ucProfileDisplay.DisplayProfile's query, trailing space included.
		Dim PID As String = "025192000001"
		' GetResult trims the trailing space before it builds the Uri.
		Dim TCPResult = clsJolie.GetResult($"?cmd=""xml""&pid=""{PID}""&ol=""true""&pers=""true"" ")
		Assert.Equal("200", TCPResult.HTTPResult)
		Assert.Equal({"The Long Road"}, Ids(TCPResult.RawData, "/DVD/Title"))

		PID = "999"
		TCPResult = clsJolie.GetResult($"?cmd=""xml""&pid=""{PID}""&ol=""true""&pers=""true"" ")
		' An unknown PID makes the server answer 400 with the error as its status text; GetResult
		' takes that answer from the WebException, so Description holds "999".
		Assert.NotEqual("200", TCPResult.HTTPResult)
		Assert.Contains("999", TCPResult.Description)
	End Sub

	<Fact>
	Public Sub CoversAreWrittenIntoTheFolder()
		' The server joins the file parameter with "<ID>f.jpg" and "<ID>b.jpg", so the sample
		' folder must hold both cover images for this PID.
		Dim TempPath As String = Path.Combine(m_Folder, "covers") & Path.DirectorySeparatorChar
		Directory.CreateDirectory(TempPath)
		Dim PID As String = "025192000001"

		Dim TCPResult = clsJolie.GetResult($"?cmd=""covers""&pid=""{PID}""&ol=""true""&file=""{TempPath}""")

		Assert.Equal("200", TCPResult.HTTPResult)
		Assert.True(File.Exists(Path.Combine(TempPath, PID + "f.jpg")))
		Assert.True(File.Exists(Path.Combine(TempPath, PID + "b.jpg")))
	End Sub

	<Fact>
	Public Sub AddAndCustomCollections()
		' ucAnalyzer.cmnuAdd_Click sends the PID field of the tree header untrimmed.
		Dim pid = "a | b | 1998 | c | 025192000002 | d".Split("|")(4)
		Dim addCollection = "Loaned"
		Dim tcp = clsJolie.GetResult($"?cmd=""add""&pid=""{pid}""&col=""{addCollection}""")
		Assert.Equal("200", tcp.HTTPResult)

		Dim result As TCPResult = clsJolie.GetResult("?cmd=""getdata""&item=""customcollections""")
		' "Gifts" is already in the sample, and "Loaned" was just added; built-in collection names
		' are filtered out, and the names are sorted because their order follows the document.
		Assert.Equal({"Gifts", "Loaned"}, Ids(result.RawData, "CustomCollections/Collection").OrderBy(Function(n) n))
	End Sub

End Class
