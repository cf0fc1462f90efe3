Imports System.Threading

Public Class CollectCommonTests

	' Three posts of the common-name thread: two name John Smith, one does not.
	Private Const Page As String = "<html><body><table>" &
		"<tr><td class=""post"">John Smith (1950)<br>Johnny Smith<br />J. Smith</td></tr>" &
		"<tr><td class=""post"">Mary Jones<br>Maria Jones</td></tr>" &
		"<tr><td class=""post"">JOHN SMITH<br>Jack Smith<br>Johnny Smith</td></tr>" &
		"</table></body></html>"

	''' <summary>
	''' Stands for the UI thread: Done must be raised through the context that called Collect.
	''' </summary>
	Private Class CallerContext
		Inherits SynchronizationContext
		''' <summary>
		''' Counts the posts so CollectAsync can check that Done went through the caller's context
		''' exactly once.
		''' </summary>
		Public Posted As Integer
		Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
			Posted += 1
			' Runs the callback at once on the posting thread, so Done fires without a message
			' loop.
			d(state)
		End Sub
	End Class

	Private Shared Async Function CollectAsync(name As String) As Task(Of clsCollectCommon)
		Dim collector As New clsCollectCommon
		Dim done As New TaskCompletionSource(Of Boolean)
		AddHandler collector.Done, Sub() done.TrySetResult(True)
		Dim caller As New CallerContext
		Dim previous As SynchronizationContext = SynchronizationContext.Current

		' Collect captures SynchronizationContext.Current when it is called, so the test context
		' is installed only around that call and the previous one is restored immediately after.
		SynchronizationContext.SetSynchronizationContext(caller)
		collector.Collect(name)
		SynchronizationContext.SetSynchronizationContext(previous)

		' If Done is never raised, the 10-second delay finishes first, WhenAny returns it and
		' Assert.Same fails.
		Assert.Same(done.Task, Await Task.WhenAny(done.Task, Task.Delay(10000)))
		Assert.Equal(1, caller.Posted)
		Return collector
	End Function

	<Fact>
	Public Async Function CollectGathersTheOtherNamesOfThePostsNamingThePerson() As Task
		' A non-empty g_CommonNames makes ReadThread return without downloading, so Gather parses
		' this page.
		g_CommonNames = Page
		Dim collector = Await CollectAsync("john smith")

		Assert.Equal("john smith", collector.SearchedName)
		' Post one matches once "(1950)" is stripped and gives Johnny Smith and J. Smith; post two
		' is skipped; post three matches "JOHN SMITH" ignoring case and adds only Jack Smith,
		' because Johnny Smith is already listed.
		Assert.Equal({"Johnny Smith", "J. Smith", "Jack Smith"}, collector.Alternates)
	End Function

	<Fact>
	Public Async Function CollectWithoutTheThreadStillRaisesDone() As Task
		' With Nothing, ReadThread returns at once and Gather finds no names, yet Done must still
		' be raised.
		g_CommonNames = Nothing
		Dim collector = Await CollectAsync("john smith")

		Assert.Empty(collector.Alternates)
	End Function

End Class
