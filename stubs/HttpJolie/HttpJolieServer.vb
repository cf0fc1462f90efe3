' A stand-in for HTTPJolie, the HTTP service of the collection program, which cannot be had here.
' It serves a DVD-profile collection file on 127.0.0.1 and answers the commands TurboCLT sends,
' with parameters written name="value".
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class HttpJolieServer

	Private Shared ReadOnly BuiltInCollections As String() = {"Owned", "Ordered", "Wishlist"}

	Private ReadOnly m_Listener As New HttpListener
	Private ReadOnly m_CollectionPath As String
	Private ReadOnly m_Version As String
	Private ReadOnly m_Collection As New XmlDocument

	Public Sub New(CollectionPath As String, Port As Integer, Optional Version As String = "1.61")
		m_CollectionPath = Path.GetFullPath(CollectionPath)
		m_Version = Version
		m_Collection.Load(m_CollectionPath)
		m_Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
	End Sub

	Public Sub Start()
		m_Listener.Start()
		Dim Worker As New Thread(AddressOf Serve) With {.IsBackground = True}
		Worker.Start()
	End Sub

	Public Sub [Stop]()
		m_Listener.Close()
	End Sub

	Private Sub Serve()
		Do
			Dim Context As HttpListenerContext
			Try
				Context = m_Listener.GetContext()
			Catch ex As Exception
				Return  ' Stopped.
			End Try
			Answer(Context)
		Loop
	End Sub

	Private Sub Answer(Context As HttpListenerContext)
		Dim Status As Integer = 200
		Dim Description As String = "OK"
		Dim Body As String

		Try
			Body = Execute(ParseQuery(Context.Request.RawUrl))
		Catch ex As Exception
			Status = 400
			Description = ex.Message
			Body = ex.Message
		End Try

		With Context.Response
			.StatusCode = Status
			.StatusDescription = Description
			Dim Data As Byte() = Encoding.UTF8.GetBytes(Body)
			.ContentType = "text/xml; charset=utf-8"
			.OutputStream.Write(Data, 0, Data.Length)
			.Close()
		End With
	End Sub

	''' <summary>
	''' name="value" pairs, URL-decoded, with the quotes and surrounding spaces taken off.
	''' </summary>
	Private Shared Function ParseQuery(RawUrl As String) As Dictionary(Of String, String)
		Dim Args As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		Dim Start As Integer = RawUrl.IndexOf("?"c)
		If Start < 0 Then Return Args

		For Each Pair As String In RawUrl.Substring(Start + 1).Split("&"c)
			Dim Parts As String() = Uri.UnescapeDataString(Pair).Split({"="c}, 2)
			If Parts.Length = 2 Then Args(Parts(0).Trim) = Parts(1).Trim.Trim(""""c).Trim
		Next
		Return Args
	End Function

	Private Function Execute(Args As Dictionary(Of String, String)) As String
		SyncLock m_Collection
			Select Case Arg(Args, "cmd")
				Case "version"
					Return m_Version

				Case "xml"
					If Arg(Args, "col") <> "byid" Then Return RequireDvd(Args).OuterXml
					Dim Result As New StringBuilder("<Collection>")
					For Each ID As String In Arg(Args, "idlist").Split(","c)
						Dim Dvd As XmlNode = FindDvd(ID.Trim)
						If Dvd IsNot Nothing Then Result.Append(Dvd.OuterXml)
					Next
					Return Result.Append("</Collection>").ToString

				Case "covers"
					Dim ID As String = RequireDvd(Args)("ID").InnerText
					Dim Copied As Integer = 0
					For Each Side As String In {"f", "b"}
						Dim Source As String = Path.Combine(Path.GetDirectoryName(m_CollectionPath), ID & Side & ".jpg")
						If File.Exists(Source) Then
							File.Copy(Source, Path.Combine(Arg(Args, "file"), ID & Side & ".jpg"), True)
							Copied += 1
						End If
					Next
					If Copied = 0 Then Throw New InvalidOperationException($"No covers for profile {ID}")
					Return String.Empty

				Case "add"
					RequireDvd(Args)("CollectionType").InnerText = Arg(Args, "col")
					m_Collection.Save(m_CollectionPath)
					Return String.Empty

				Case "getdata"
					If Arg(Args, "item") <> "customcollections" Then Throw New InvalidOperationException("Unknown item")
					Dim Names = m_Collection.SelectNodes("/Collection/DVD/CollectionType").Cast(Of XmlNode).
						Select(Function(n) n.InnerText).Where(Function(n) Not BuiltInCollections.Contains(n)).Distinct
					Return New XElement("CustomCollections", Names.Select(Function(n) New XElement("Collection", n))).ToString

				Case Else
					Throw New InvalidOperationException("Unknown command")
			End Select
		End SyncLock
	End Function

	Private Shared Function Arg(Args As Dictionary(Of String, String), Name As String) As String
		Dim Value As String = String.Empty
		Args.TryGetValue(Name, Value)
		Return If(Value, String.Empty)
	End Function

	Private Function FindDvd(ID As String) As XmlNode
		For Each Dvd As XmlNode In m_Collection.SelectNodes("/Collection/DVD")
			If ID <> String.Empty AndAlso Dvd("ID").InnerText = ID Then Return Dvd
		Next
		Return Nothing
	End Function

	Private Function RequireDvd(Args As Dictionary(Of String, String)) As XmlNode
		Dim Dvd As XmlNode = FindDvd(Arg(Args, "pid"))
		If Dvd Is Nothing Then Throw New InvalidOperationException($"Unknown profile ID {Arg(Args, "pid")}")
		Return Dvd
	End Function

End Class
