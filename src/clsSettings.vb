Imports Microsoft.Win32
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The program's settings, kept in the registry under the key that clsWindowPosition uses.
''' </summary>
Public Class clsSettings

	''' <summary>
	''' clsJolie.GetResult builds every request address from IpAddress and PortNum, so these two
	''' decide where HTTPJolie is looked for.
	''' </summary>
	Public Shared Property IpAddress As String = "127.0.0.1"
	Public Shared Property PortNum As Integer = 80
	Public Shared Property UseHttpJolie As Boolean = True
	Public Shared Property UseLocalIP As Boolean
	''' <summary>
	''' Milliseconds to wait for the next page while scraping.
	''' </summary>
	Public Shared Property ScrapeDelay As Integer = 1000
	Public Shared Property IgnoreProdYear As Boolean
	Public Shared Property SupressNameSuggestions As Boolean
	Public Shared Property HasExclusions As Boolean
	''' <summary>
	''' A comma-separated list whose entries clsExclude.IsExcluded trims and looks for inside a
	''' title; it is consulted only while HasExclusions is True.
	''' </summary>
	Public Shared Property Exclusions As String = "{ZZZ}"
	''' <summary>
	''' When True, only titles flagged as television can be excluded; other titles pass even if they
	''' contain an exclusion text.
	''' </summary>
	Public Shared Property ExcludeOnlyGenreTV As Boolean
	Public Shared Property DownloadCollection As String = "Owned"
	''' <summary>
	''' Defaults to the user's Documents folder until a saved value replaces it in Load.
	''' </summary>
	Public Shared Property LastSavePath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

	Private Shared Function OpenKey() As RegistryKey
		' CreateSubKey opens the key writable under HKEY_CURRENT_USER, creating it on first use,
		' so Load and Save never get Nothing for a missing key; both dispose it through Using.
		Return Registry.CurrentUser.CreateSubKey($"Software\Sample Author\{My.Application.Info.ProductName}", True)
	End Function

	''' <summary>
	''' A value that was never saved keeps its current, default value.
	''' </summary>
	Public Shared Sub Load()
		Try
			Using rk As RegistryKey = OpenKey()
				' GetValue returns the stored object, or the current property value as the
				' default, and the assignment converts it back to the property's type.
				IpAddress = rk.GetValue("IpAddress", IpAddress)
				PortNum = rk.GetValue("PortNum", PortNum)
				' SetValue stores a Boolean as the text "True" or "False" (only Integer values
				' become DWORDs), so the Boolean settings come back as strings and are converted
				' here.
				UseHttpJolie = rk.GetValue("UseHttpJolie", UseHttpJolie)
				UseLocalIP = rk.GetValue("UseLocalIP", UseLocalIP)
				ScrapeDelay = rk.GetValue("ScrapeDelay", ScrapeDelay)
				IgnoreProdYear = rk.GetValue("IgnoreProdYear", IgnoreProdYear)
				SupressNameSuggestions = rk.GetValue("SupressNameSuggestions", SupressNameSuggestions)
				HasExclusions = rk.GetValue("HasExclusions", HasExclusions)
				Exclusions = rk.GetValue("Exclusions", Exclusions)
				ExcludeOnlyGenreTV = rk.GetValue("ExcludeOnlyGenreTV", ExcludeOnlyGenreTV)
				DownloadCollection = rk.GetValue("DownloadCollection", DownloadCollection)
				LastSavePath = rk.GetValue("LastSavePath", LastSavePath)
			End Using
		Catch ex As Exception
			' A failure part-way keeps the values already read and leaves the rest at their
			' current values.
			clsError.ShowError(ex)
		End Try
	End Sub

	Public Shared Sub Save()
		Try
			Using rk As RegistryKey = OpenKey()
				' Every setting is written on each Save, so a later Load finds all of them, not
				' just the ones that were changed.
				rk.SetValue("IpAddress", IpAddress)
				rk.SetValue("PortNum", PortNum)
				rk.SetValue("UseHttpJolie", UseHttpJolie)
				rk.SetValue("UseLocalIP", UseLocalIP)
				rk.SetValue("ScrapeDelay", ScrapeDelay)
				rk.SetValue("IgnoreProdYear", IgnoreProdYear)
				rk.SetValue("SupressNameSuggestions", SupressNameSuggestions)
				rk.SetValue("HasExclusions", HasExclusions)
				rk.SetValue("Exclusions", Exclusions)
				rk.SetValue("ExcludeOnlyGenreTV", ExcludeOnlyGenreTV)
				rk.SetValue("DownloadCollection", DownloadCollection)
				rk.SetValue("LastSavePath", LastSavePath)
			End Using
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	''' <summary>
	''' This machine's first IPv4 address, or the loopback address when it has none.
	''' </summary>
	Public Shared Function GetIpAddress() As String
		' The first InterNetwork (IPv4) entry in the host's address list wins; IPv6 entries are
		' skipped.
		For Each Address As IPAddress In Dns.GetHostEntry(Dns.GetHostName).AddressList
			If Address.AddressFamily = AddressFamily.InterNetwork Then Return Address.ToString
		Next
		' Reached when the host has only IPv6 addresses or none at all.
		Return "127.0.0.1"
	End Function

End Class
