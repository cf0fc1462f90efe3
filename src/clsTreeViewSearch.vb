Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Ctrl+F in the analyzer: finds the first tree item whose header contains a text.
''' </summary>
Public Class clsTreeViewSearch

	Public Shared Sub Search(Tree As TreeView)
		Try
			Dim Text As String = InputBox("Search for:", My.Application.Info.ProductName)
			If Text = String.Empty Then Return

			For Each Item As TreeViewItem In Tree.Items
				Dim Found As TreeViewItem = Find(Item, Text)
				If Found IsNot Nothing Then
					' Find has expanded the parents; the layout is updated so the item can be scrolled to.
					Found.IsSelected = True
					Tree.UpdateLayout()
					Found.BringIntoView()
					Return
				End If
			Next

			MessageBox.Show($"""{Text}"" was not found.", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Information)
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	''' <summary>
	''' Searches Item and then its children, depth first, and expands each parent of the item found.
	''' </summary>
	Private Shared Function Find(Item As TreeViewItem, Text As String) As TreeViewItem
		If HeaderText(Item).IndexOf(Text, StringComparison.CurrentCultureIgnoreCase) >= 0 Then Return Item

		For Each Child As TreeViewItem In Item.Items
			Dim Found As TreeViewItem = Find(Child, Text)
			If Found IsNot Nothing Then
				Item.IsExpanded = True
				Return Found
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' A header is a String, or a StackPanel of TextBlocks for titles with several profiles.
	''' </summary>
	Private Shared Function HeaderText(Item As TreeViewItem) As String
		Dim Panel As StackPanel = TryCast(Item.Header, StackPanel)
		If Panel Is Nothing Then Return CStr(Item.Header)
		Return String.Join(" ", Panel.Children.OfType(Of TextBlock).Select(Function(tb) tb.Text))
	End Function

End Class
