Imports Newtonsoft.Json

' Tests that change clsSettings or the shared log must not run in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CreditTests

	''' <summary>
	''' The first two credits share one PID with different roles; the third has BirthYear 0 and a
	''' CreditedAs name, so the round trip covers the less common fields.
	''' </summary>
	Private Shared Function SampleCredits() As List(Of clsCreditInfo)
		Return New List(Of clsCreditInfo) From {
			New clsCreditInfo("The Long Road", "The Long Road", "025192000001", "Cast: Sheriff Cole", 1998, "United States", "DVD", New Date(1999, 5, 4), "john smith", False, 1950, ""),
			New clsCreditInfo("The Long Road", "The Long Road", "025192000001", "Director", 1998, "United States", "DVD", New Date(1999, 5, 4), "john smith", False, 1950, ""),
			New clsCreditInfo("Night Shift: Season 1", "Night Shift", "025192000003", "Cast: Doctor", 2005, "United States", "DVD,BluRay", New Date(2006, 2, 14), "john smith", False, 0, "Johnny Smith")}
	End Function

	<Fact>
	Public Sub SavedResultsLoadBackIntact()
		' As ucAnalyzer.Save writes the file and Load splits and reads it.
		Dim sep As Char = ChrW(&H1F)
		Dim credits As List(Of clsCreditInfo) = SampleCredits()
		Dim creditData As String = JsonConvert.SerializeObject(credits)
		' Saved layout: the searched name, the credits as JSON, then a third JSON array, here
		' empty.
		Dim saved As String = $"john smith{sep}{creditData}{sep}[]"

		' Index 1 of the split is the credits JSON.
		Dim loaded As List(Of clsCreditInfo) = JsonConvert.DeserializeObject(Of List(Of clsCreditInfo))(saved.Split(sep)(1))

		' Comparing the re-serialized text checks every property at once; any property that did
		' not survive deserialization through the constructor's parameter names would change the
		' text.
		Assert.Equal(creditData, JsonConvert.SerializeObject(loaded))
		Assert.Equal(New Date(2006, 2, 14), loaded(2).Release)
		Assert.Equal(0, loaded(2).BirthYear)
		Assert.Equal("Johnny Smith", loaded(2).CreditedAs)
		Assert.Equal("Director", loaded(1).Role)
	End Sub

	<Fact>
	Public Sub ByCreditsKeepsEveryCreditOfOnePidInOrder()
		Dim byCred As New clsByCredits("john smith", 1950)
		' Both credits have the same PID, and clsByCredits keys them by count (0, then 1), so
		' neither replaces the other.
		For Each credit In SampleCredits().Take(2)
			byCred.Add(credit)
		Next

		Assert.Equal(2, byCred.Credits.Count)
		Assert.Equal("Cast: Sheriff Cole", byCred.Credits.Values(0).Role)
		Assert.Equal("Director", byCred.Credits.Values(1).Role)
	End Sub

	<Fact>
	Public Sub TitleCaseChangesOnlyTheCase()
		Assert.Equal("John Smith (1950)", modCommon.ToTitleCase("john smith (1950)"))
	End Sub

End Class
