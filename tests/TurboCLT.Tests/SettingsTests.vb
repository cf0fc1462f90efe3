''' <summary>
''' Checks that clsSettings survives a Save and Load through the real registry key, and that
''' clsExclude.IsExcluded follows HasExclusions, ExcludeOnlyGenreTV and the television flag, logging
''' exactly the titles it excludes.
''' </summary>
Public Class SettingsTests

	<Fact>
	Public Sub SavedSettingsLoadBack()
		Dim before As String = clsSettings.Exclusions
		Try
			clsSettings.IpAddress = "127.0.0.2"
			clsSettings.PortNum = 8123
			clsSettings.UseHttpJolie = False
			clsSettings.ScrapeDelay = 2500
			clsSettings.Exclusions = "{ZZZ},{TV}"
			clsSettings.Save()
			' Every saved value is overwritten with a different one, so the asserts can pass only
			' if Load reads the registry.
			clsSettings.IpAddress = "0.0.0.0"
			clsSettings.PortNum = 1
			clsSettings.UseHttpJolie = True
			clsSettings.ScrapeDelay = 1
			clsSettings.Exclusions = ""

			clsSettings.Load()

			Assert.Equal("127.0.0.2", clsSettings.IpAddress)
			Assert.Equal(8123, clsSettings.PortNum)
			Assert.False(clsSettings.UseHttpJolie)
			Assert.Equal(2500, clsSettings.ScrapeDelay)
			Assert.Equal("{ZZZ},{TV}", clsSettings.Exclusions)
		Finally
			clsSettings.UseHttpJolie = True
			clsSettings.Exclusions = before
		End Try
	End Sub

	''' <summary>
	''' Row 1: exclusions off. Row 2: "{ZZZ}" is found. Row 3: no text matches. Row 4: TV-only mode
	''' stops a non-TV title before any text is checked. Row 5: a TV title matching "{TV}" is
	''' excluded.
	''' </summary>
	<Theory>
	<InlineData(False, False, "Harbor Lights {ZZZ}", False, False)>
	<InlineData(True, False, "Harbor Lights {ZZZ}", False, True)>
	<InlineData(True, False, "Harbor Lights", False, False)>
	<InlineData(True, True, "Night Shift {TV}", False, False)>
	<InlineData(True, True, "Night Shift {TV}", True, True)>
	Public Sub ExclusionsFollowTheSettingsAndAreLogged(hasExclusions As Boolean, onlyTV As Boolean, title As String, isTelevision As Boolean, expected As Boolean)
		Dim logPath As String = Path.GetTempFileName
		Try
			clsSettings.HasExclusions = hasExclusions
			clsSettings.ExcludeOnlyGenreTV = onlyTV
			' The space before "{TV}" shows that IsExcluded trims each entry before matching.
			clsSettings.Exclusions = "{ZZZ}, {TV}"
			clsLogger.InitLog(logPath)

			Assert.Equal(expected, clsExclude.IsExcluded(title, isTelevision))

			' The log must be closed before the file is read back; the title is in it only when
			' IsExcluded returned True.
			clsLogger.CloseLog()
			Assert.Equal(expected, File.ReadAllLines(logPath).Contains(title))
		Finally
			clsSettings.HasExclusions = False
			clsSettings.ExcludeOnlyGenreTV = False
			File.Delete(logPath)
		End Try
	End Sub

End Class
