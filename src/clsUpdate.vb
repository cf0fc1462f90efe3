Imports System.Net
Imports System.Net.NetworkInformation
Imports System.IO

Public Class clsUpdate

	' This class checks the internet for new versions

	'The format of each line in the versions file should be:
	' Application Version
	' (separated by white space)
	' Where Application is the name of the application and version is the concatenation of the three 
	' AssemblyVersion parts (Major.Minor.Maintenance)

	' -------------------------------------------------------------------------------

	Private Shared dict As Dictionary(Of String, String)

	' -------------------------------------------------------------------------------

	Private Const VersionFile As String = "http://updates.example/Versions.txt"

	' -------------------------------------------------------------------------------

	Public Shared Function CheckUpdate(ProgName As String, CurrentVersion As String) As String

		Try
			' Without a network, return at once and skip the download.
			If Not NetworkInterface.GetIsNetworkAvailable Then Return String.Empty
			If Not BuildDictionary() Then Return String.Empty							' No version file
			If dict.ContainsKey(ProgName) = False Then Return String.Empty 				' No such application in dictionary
			' An exact string match needs no numeric comparison.
			If dict(ProgName) = CurrentVersion Then Return String.Empty 				' Perfect match => no need to update
			Dim LatestVersion As String = dict(ProgName)
			' The comparison is numeric, so a listed 1.10.0 counts as newer than a current 1.9.0.
			If Not NewExists(ProgName, CurrentVersion) Then Return String.Empty 		' CurrentVersion is newer than ProgName listed in dictionary => no need to update
			Return LatestVersion														' ProgName in dictionary is newer than CurrentVersion => ask user
		Catch ex As Exception
			clsError.ShowError(ex)
			Return String.Empty
		End Try


	End Function

	'------------------------------------------------------------------------------

	Public Shared Function CheckUpdate(assembly As Reflection.Assembly) As String

		' Splits AssemblyName to extract major, minor, build (but not revision) to call underlying function

		Dim fn() As String = assembly.FullName.Split(","c)

		Dim prodname As String = fn(0)

		Dim ver() As String = ((fn(1).Split("="c))(1)).Split("."c)
		Dim cv As String = String.Join(".", ver(0), ver(1), ver(2))

		Return CheckUpdate(prodname, cv)

	End Function

	'------------------------------------------------------------------------------

	Public Shared Function CheckUpdate() As String

		Dim ver As Version = My.Application.Info.Version
		Dim strVer As String = $"{ver.Major}.{ver.Minor}.{ver.Build}"

		Return CheckUpdate(My.Application.Info.ProductName, strVer)

	End Function

	'------------------------------------------------------------------------------

	Private Shared Function BuildDictionary() As Boolean

		' Downloads the file and returns true if at least one line retrieved, false else

		Dim HasEntries As Boolean = False

		Try
			' The dictionary is rebuilt on every check from a fresh download.
			dict = New Dictionary(Of String, String)
			Dim wb As New WebClient()

			Dim stream As Stream
			Dim line As String
			Dim s() As String

			Try
				wb.Headers.Add("User-Agent: Other")
				stream = wb.OpenRead(VersionFile)
			Catch ex As Exception
				' A failed download returns False without showing an error.
				Return False
			Finally
				wb.Dispose()
			End Try

			' Closing the reader closes the stream and with it the connection, also after a throw.
			Using sr As New StreamReader(stream)

				Do While sr.Peek >= 0
					line = sr.ReadLine
					' Split() breaks on each single whitespace character, so a line with a doubled
					' separator gives extra tokens and is skipped.
					s = line.Split()
					If s.Count = 2 Then
						' A duplicate application name throws here, leaving the lines read so far in
						' the dictionary.
						dict.Add(s(0), s(1))
						HasEntries = True
					End If
				Loop
			End Using
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

		Return HasEntries


	End Function

	'------------------------------------------------------------------------------

	Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean

		' Parameters:
		' ProgName = Name of application
		' CurrentVersion = Version of currently running version

		' Returns:
		' True	  = ProgName has newer Version than CurrentVersion
		' False   = ProgName has same or older Version than CurrentVersion (or error)

		Try
			Dim current() As String = CurrentVersion.Split("."c)
			Dim listed() As String = dict(ProgName).Split("."c)

			' Parts are compared in order, e.g. current 1.2.3 against listed 1.3.0 returns True at
			' the minor part. Missing or non-numeric parts throw and give False.
			If CInt(current(0)) > CInt(listed(0)) Then Return False
			If CInt(current(0)) < CInt(listed(0)) Then Return True
			If CInt(current(1)) > CInt(listed(1)) Then Return False
			If CInt(current(1)) < CInt(listed(1)) Then Return True
			If CInt(current(2)) > CInt(listed(2)) Then Return False
			If CInt(current(2)) < CInt(listed(2)) Then Return True
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

		' This is reached when all three parts are numerically equal, e.g. "01.2.3" and "1.2.3".
		Return False

	End Function

	'------------------------------------------------------------------------------

End Class
