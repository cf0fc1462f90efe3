Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports Microsoft.Win32

Public Class ucAnalyzer

    Public Event AnalyzerDone()
    Public Event SearchName(Name As String)

    ''' <summary>
    ''' Used as a sorted set; the values are always empty.
    ''' </summary>
    Dim m_AllCreditRoles As New SortedList(Of String, String)
    Dim m_Alternates As SortedList(Of String, String)

    ''' <summary>
    ''' Declared WithEvents so each new instance is wired to BuildOthers_Done.
    ''' </summary>
    WithEvents m_CollectCommon As clsCollectCommon

    Dim m_CurrPerson As SortedList(Of Integer, clsByCredits)
    ''' <summary>
    ''' Keyed by lowercased name, then by birth year.
    ''' </summary>
    Dim m_PersonList As New SortedList(Of String, SortedList(Of Integer, clsByCredits))
    Dim m_RootItem As TreeViewItem
    Dim m_SelectedFilters As New List(Of String)   ' List of filters to be used when processing g_CreditsList.
    Dim m_ShowImages As Boolean = False            ' Don't show images.
    Dim m_Table As DataTable

    Public WriteOnly Property ShowImages As Boolean
        Set(value As Boolean)
            m_ShowImages = value
        End Set
    End Property


    Private Sub AddChildren(titleItem As TreeViewItem, cGroup As SortedList(Of String, clsCreditInfo))

        Try

            Dim cGroups As New SortedList(Of String, String)
            Dim credit As clsCreditInfo
            Dim lastCredit As clsCreditInfo

            ' Add the first item.
            lastCredit = cGroup.Values(0)
            ' cGroup must hold at least one credit, or Values(0) throws. InitiateTreeView only
            ' creates a group together with its first credit.
            cGroups.Add(lastCredit.Role, "")

            ' Credits that share a PID sit next to each other because cGroup is keyed "PID|index"
            ' and sorted. This loop merges each run of them into one child. For example, one PID
            ' with Director and Cast credits becomes one child showing "Cast, Director".
            For indx = 1 To cGroup.Count - 1

                ' Add the children.
                credit = cGroup.Values(indx)

                ' Check if we have to create a new child.
                If credit.PID = lastCredit.PID Then
                    ' cGroups is used as a sorted set of roles, so a role repeated for the same
                    ' PID is listed once and the joined list comes out in alphabetical order.
                    If Not cGroups.ContainsKey(credit.Role) Then cGroups.Add(credit.Role, "")
                Else

                    Dim roles = String.Join(", ", cGroups.Keys.ToArray)
                    ' The header fields are joined with " | ", and the child menu handlers split
                    ' on "|" and read the PID from field 4, so the order Title, roles, ProdYear,
                    ' Locality, PID must stay as it is.
                    With lastCredit

                        ' Store work into PID.
                        Dim str = $"{ .Title} | { roles} | { .ProdYear} | { .Locality} | " &
                                  $"{ .PID} | { .Media} | { .Release.ToShortDateString}"

                        ' Create the child.
                        Dim child As New TreeViewItem With {.Tag = lastCredit.OriginalTitle, .Header = str}
                        ' SetChildColor reads the root header from tvCredits.Items(0), so the root
                        ' must already be in the tree before children are added.
                        SetChildColor(child, lastCredit)  ' Highlight cast credit.
                        AddHandler child.MouseRightButtonDown, AddressOf ChildItem_MouseRightButtonDown
                        titleItem.Items.Add(child)

                        ' Set up for next one.
                        cGroups.Clear()
                        cGroups.Add(credit.Role, "")
                    End With

                End If

                ' Store last credit pointer.
                lastCredit = credit

            Next

            '
            ' Add last child.
            If lastCredit IsNot Nothing Then
                Dim roles = String.Join(", ", cGroups.Keys.ToArray)
                With lastCredit

                    ' Store work into PID.
                    Dim str = $"{ .Title} | { roles} | { .ProdYear} | { .Locality} | " &
                              $"{ .PID} | { .Media} | { .Release.ToShortDateString}"

                    Dim child As New TreeViewItem With {.Header = str, .Tag = lastCredit.OriginalTitle}
                    SetChildColor(child, lastCredit)  ' Highlight cast credit.
                    AddHandler child.MouseRightButtonDown, AddressOf ChildItem_MouseRightButtonDown
                    titleItem.Items.Add(child)
                End With
            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Serves both the alternate boxes and the other-name boxes; the sender must be a TextBox.
    ''' </summary>
    Private Sub AlternateName_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)

        Try

            Dim tb As TextBox = sender

            RaiseEvent SearchName(tb.Text)

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Person must be lowercased by the caller, because InitiateTreeView looks up m_PersonList with
    ''' name.ToLower. It groups g_CreditList into one bucket per birth year and writes one grid row
    ''' per bucket.
    ''' </summary>
    Public Sub Analyze(Person As String)

        Try
            ' We're going to do a pre-process to the credit table.  The table will have each
            ' person's movies grouped by birthyear and then we'll process several items ...
            ' 1. Count of titles.
            ' 2. Count of profiles.
            ' 3. Count of titles for each credit EXCEPT Cast.
            ' 4. Count of profiles for each credit EXCEPT Cast.
            ' 5. Count of titles for Cast (a single person can have multiply Cast roles in a movie).
            ' 6. Count of profiles for Cast.

            '*** Setup a structure of credits grouped by birth year.
            ' m_CurrPerson is always a new hierarchy, and m_PersonList stores it for this name,
            ' replacing the one of an earlier run.
            m_CurrPerson = New SortedList(Of Integer, clsByCredits)

            ' Start adding people to the list.
            m_PersonList(Person) = m_CurrPerson

            gbOtherNames.Visibility = Visibility.Visible

            '*** We're going assume the people are exact matches to the guy we're looking for!

            ' Group titles by birth year.
            For indx = 0 To g_CreditList.Count - 1

                Dim credit As clsCreditInfo
                credit = g_CreditList.Item(indx)
                Dim birthYear = credit.BirthYear

                ' Put movies into proper by bucket.
                Dim byCred As clsByCredits

                ' Add new item?
                If Not m_CurrPerson.ContainsKey(birthYear) Then

                    ' A birth year of 0 is a bucket of its own, and its row shows the bare name
                    ' with no year.
                    byCred = New clsByCredits(Person, birthYear)
                    m_CurrPerson.Item(birthYear) = byCred

                    ' No.
                Else
                    byCred = m_CurrPerson.Item(birthYear)
                End If

                byCred.Add(credit)

            Next

            ' By loop.
            For Each byCred In m_CurrPerson.Values

                ' Make storage for counts.
                Dim profileTotal As New List(Of String)
                Dim titleTotal As New List(Of String)
                Dim castTitles As New List(Of String)
                Dim castProfiles As New List(Of String)
                Dim crewTitles As New List(Of String)
                Dim crewProfiles As New List(Of String)
                Dim roleList As New SortedList(Of String, Integer)

                ' Bucket loop.  Collect the stats for each bucket.
                For Each credit In byCred.Credits.Values

                    '*** Reformat into title form.
                    Dim strRole = credit.Role.Split(":")(0)
                    ' The filter compares only the part before ":", so "Cast:Voice" is matched by
                    ' the "Cast" filter. An empty m_SelectedFilters lets every role through.
                    If m_SelectedFilters.Count = 0 OrElse m_SelectedFilters.Contains(strRole) Then

                        ' Reset.
                        Dim strTitle = $"{ToTitleCase(credit.OriginalTitle)} ({credit.ProdYear})"
                        ' With IgnoreProdYear set, "Heat (1986)" and "Heat (1995)" count as one
                        ' title, "Heat"; otherwise they count as two.
                        If clsSettings.IgnoreProdYear Then strTitle = $"{ToTitleCase(credit.OriginalTitle)}"

                        '*** Total title and profile counts.
                        If Not titleTotal.Contains(strTitle) Then titleTotal.Add(strTitle)
                        ' Profiles are counted by distinct PID, so two editions of one film count
                        ' as one title but two profiles.
                        If Not profileTotal.Contains(credit.PID) Then profileTotal.Add(credit.PID)

                        '*** Handle cast first.  They have to be handle differently.
                        If credit.Role = "Cast" OrElse credit.Role.StartsWith("Cast:") Then  ' special treatment for Cast
                            ' All Cast variants are registered under the single filter name
                            ' "Cast", which matches the prefix compare above.
                            If Not castTitles.Contains(strTitle) Then castTitles.Add(strTitle)
                            If Not castProfiles.Contains(credit.PID) Then castProfiles.Add(credit.PID)
                            If Not m_AllCreditRoles.ContainsKey("Cast") Then m_AllCreditRoles.Add("Cast", "")

                        Else

                            '*** Handle Crew
                            ' Add movie role count for row display.
                            If Not crewTitles.Contains(strTitle) Then crewTitles.Add(strTitle)

                            ' Add profile count for row display.
                            If Not crewProfiles.Contains(credit.PID) Then crewProfiles.Add(credit.PID)

                            ' RoleList is for the CrewRoles to show a list of the jobs they did and how many.
                            If Not roleList.ContainsKey(credit.Role) Then
                                ' roleList counts credit entries, not distinct titles, so a role
                                ' held twice on one title adds 2 to that role.
                                roleList.Add(credit.Role, 1)
                            Else
                                Dim cnt = roleList.Item(credit.Role)
                                roleList.Item(credit.Role) = cnt + 1
                            End If

                            ' Add to check authority for filter.
                            If Not m_AllCreditRoles.ContainsKey(credit.Role) Then m_AllCreditRoles.Add(credit.Role, "")

                        End If

                    End If

                Next

                '*** Add content to the datagrid.
                Dim nm As String = Person
                ' This name format must match the "Name (year)" form that InitiateTreeView and
                ' btnFilter_Click parse back.
                If byCred.BirthYear > 0 Then nm = $"{Person} ({byCred.BirthYear})"

                BuildStatistics(nm, titleTotal.Count, profileTotal.Count,
                                castTitles.Count, castProfiles.Count, crewTitles.Count, crewProfiles.Count,
                                roleList)

                ' BuildFilters runs once per bucket, and m_AllCreditRoles keeps growing across
                ' people until btnClear_Click.
                BuildFilters()

                ' Select the latest item and update treeview. The grid may be sorted, so the row is
                ' selected as an item, not by its table index.
                grdStats.SelectedItem = m_Table.DefaultView.Cast(Of DataRowView).First(Function(rv) rv.Row Is m_Table.Rows(m_Table.Rows.Count - 1))
                ' The last row is shown after each bucket, so the tree ends on the last row in the
                ' table.
                InitiateTreeView(m_Table.Rows.Count - 1)

            Next

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click

        Try

            m_Table.Clear()

            tvCredits.Items.Clear()
            m_AllCreditRoles.Clear()
            m_SelectedFilters.Clear()

            wrpFilters.Children.Clear()

            wrpAlternate.Children.Clear()
            wrpOthers.Children.Clear()
            gbAlternate.Visibility = Visibility.Collapsed
            gbFilters.Visibility = Visibility.Collapsed
            gbOtherNames.Visibility = Visibility.Collapsed

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try


    End Sub

    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click

        RaiseEvent AnalyzerDone()

    End Sub


    ''' <summary>
    ''' Names are taken from the grid, lowercased and stripped of " (year)" to match the
    ''' m_PersonList keys. Rows for several birth years of one name collapse into one entry.
    ''' </summary>
    Private Sub btnFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnFilter.Click

        Try

            '*** Get the user filters.
            m_SelectedFilters.Clear()

            For indx = 0 To wrpFilters.Children.Count - 1

                Dim cb As CheckBox = wrpFilters.Children(indx)

                If cb.IsChecked Then m_SelectedFilters.Add(cb.Content)

            Next

            '*** Now redo the whole thing.

            ' Get the list of people in this dataTable.
            Dim nameList As New List(Of String)

            ' Put the names in a list so we can re-analyze.
            For indx = 0 To m_Table.Rows.Count - 1

                Dim nm As String = DirectCast(m_Table.Rows(indx).Item("Name"), String).Split("(")(0).Trim.ToLower

                If Not nameList.Contains(nm) Then nameList.Add(nm)

            Next

            ' Clear the data table and reanalyze the whole thing.
            m_Table.Clear()

            For Each person In nameList

                ' Put the person's title data into the credit table.
                g_CreditList.Clear()
                ' g_CreditList is refilled from every stored birth-year bucket of each person
                ' before Analyze regroups it.
                For Each Cred In m_PersonList(person).Values.SelectMany(Function(bc) bc.Credits.Values)
                    g_CreditList.Add(Cred)
                Next

                ' Now call analyze for that person.
                Analyze(person)
            Next

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub btnLoad_Click(sender As Object, e As RoutedEventArgs) Handles btnLoad.Click

        Load()

    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click

        Save()

    End Sub

    Private Sub BuildAlternates(Alternates As SortedList(Of String, String))

        Try

            wrpAlternate.Children.Clear()
            If Alternates.Count = 0 Then

                gbAlternate.Visibility = Visibility.Collapsed

            Else

                gbAlternate.Visibility = Visibility.Visible
                For Each key In Alternates.Keys

                    Dim tb As New TextBox With {.Text = ToTitleCase(key), .IsReadOnly = True,
                                                .BorderThickness = New Thickness(1, 0, 1, 0)}
                    AddHandler tb.MouseDoubleClick, AddressOf AlternateName_MouseDoubleClick

                    wrpAlternate.Children.Add(tb)

                Next

            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    '***
    ' Build the individual filters for the user from the collected credit roles.
    '***
    Private Sub BuildFilters()

        Try

            '*** Remember selected filters.
            Dim selectedFilters As New List(Of String)
            For Each fltr As CheckBox In wrpFilters.Children
                selectedFilters.Add(fltr.Content)
            Next

            wrpFilters.Children.Clear()

            ' With one role or none there is nothing to choose between, so the filter panel is
            ' hidden.
            If m_AllCreditRoles.Count > 1 Then

                gbFilters.Visibility = Visibility.Visible

                For Each key In m_AllCreditRoles.Keys
                    Dim chk As CheckBox
                    ' A box is checked when no filter is active, when its role was selected, or
                    ' when the role is new. selectedFilters holds every role that had a box before
                    ' the rebuild, checked or not.
                    chk = New CheckBox With {.Content = key, .Margin = New Thickness(10, 0, 0, 0)}

                    ' If first time or key is in the list, check it.  Otherwise, uncheck.
                    If m_SelectedFilters.Count = 0 OrElse m_SelectedFilters.Contains(key) _
                        OrElse Not selectedFilters.Contains(key) Then

                        chk.IsChecked = True

                    Else

                        chk.IsChecked = False

                    End If

                    wrpFilters.Children.Add(chk)
                Next
            Else

                gbFilters.Visibility = Visibility.Collapsed

            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    '***
    ' This is called through an event whenever a CollectCommon object find one or more alternate names.
    '***
    Private Sub BuildOthers_Done() Handles m_CollectCommon.Done

        Try

            Dim Others As List(Of String) = m_CollectCommon.Alternates
            Dim Name As String = m_CollectCommon.SearchedName

            BuildOthers_Wrap(Others, Name)

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' The placeholder text stays until the Done event reaches BuildOthers_Done. Assigning a new
    ''' m_CollectCommon moves the WithEvents handler to that object.
    ''' </summary>
    Private Sub BuildOthers_Init(Name As String)

        Try

            wrpOthers.Children.Clear()

            ' Make a text block that references the multi-threaded collect names object.
            Dim txtTb As New TextBlock With {.Text = "Loading common names ..."}

            wrpOthers.Children.Add(txtTb)

            m_CollectCommon = New clsCollectCommon
            m_CollectCommon.Collect(Name)

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Names are compared both as given and lowercased, because the alternate keys can be lowercase
    ''' DpCredit values.
    ''' </summary>
    Private Sub BuildOthers_Wrap(Others As List(Of String), SearchedName As String)

        Try

            wrpOthers.Children.Clear()
            If g_CommonNames IsNot Nothing Then

                For Each txt In Others

                    ' Exclude the same name and any alternates found.
                    If txt <> SearchedName AndAlso Not m_Alternates.ContainsKey(txt) AndAlso
                        Not m_Alternates.ContainsKey(txt.ToLower) Then

                        Dim tb As New TextBox With {.IsReadOnly = True, .Margin = New Thickness(2, 0, 2, 0),
                                                    .BorderThickness = New Thickness(0, 0, 1, 0), .Text = txt}
                        AddHandler tb.MouseDoubleClick, AddressOf AlternateName_MouseDoubleClick

                        wrpOthers.Children.Add(tb)

                    End If

                Next

                ' Is the list empty?
                If wrpOthers.Children.Count = 0 Then
                    Dim txtTb As New TextBlock With {.Text = "No other names found in common name posts"}
                    wrpOthers.Children.Add(txtTb)
                End If

            Else

                Dim txtTb As New TextBlock With {.Text = "Could not access the common name thread!"}
                wrpOthers.Children.Add(txtTb)

            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Finds the row by its title-cased name and overwrites it in place, so rerunning a name and
    ''' birth year updates its row instead of adding a new one.
    ''' </summary>
    Private Sub BuildStatistics(Name As String, TitleCount As Integer, ProfileCount As Integer,
                                CastTitleCount As Integer, CastProfileCount As Integer,
                                CrewTitleCount As Integer, CrewProfileCount As Integer,
                                RoleList As SortedList(Of String, Integer))

        Try

            '*** Create CrewRole list.
            Dim strList As New List(Of String)
            For indx = 0 To RoleList.Count - 1

                ' Chr(160) is a non-breaking space, which keeps a role and its count from wrapping
                ' apart. For example, "Sound Mixer" with 3 becomes "Sound Mixer (3)" with no
                ' breakable spaces.
                Dim roleName = RoleList.Keys(indx).Replace(" ", Chr(160))
                Dim roleCnt = RoleList.Values(indx)
                strList.Add($"{roleName}{Chr(160)}({roleCnt})")

            Next

            ' Check if name is already in datatable.
            Dim dr As DataRow = Nothing
            For Each entry As DataRow In m_Table.Rows
                If entry("Name") = ToTitleCase(Name) Then dr = entry
            Next

            If dr Is Nothing Then

                ' New row.
                dr = m_Table.NewRow
                m_Table.Rows.Add(dr)

            End If

            '*** Store statistics.
            dr("Name") = ToTitleCase(Name)
            dr("Titles") = TitleCount
            dr("Profiles") = ProfileCount
            ' Stored as "titles (profiles)". For example, 12 titles across 15 profiles shows as
            ' "12 (15)".
            dr("Cast") = $"{CastTitleCount} ({CastProfileCount})"
            dr("Crew") = $"{CrewTitleCount} ({CrewProfileCount})"
            dr("CrewRoles") = String.Join(", ", strList.ToArray)

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    '***
    ' This routine will build a treeview out of the datatable credit data for the given person.
    '***
    Private Sub BuildTreeView(CredGroups As SortedList(Of String, SortedList(Of String, clsCreditInfo)),
                              Name As String, BirthYear As Integer)

        ' m_Alternates is reset for each tree, and BuildOthers_Wrap later uses it to exclude
        ' names.
        Try

            ' Reset alternate names list.
            m_Alternates = New SortedList(Of String, String)

            ' Setup treeview.
            tvCredits.Items.Clear()
            m_RootItem = New TreeViewItem With {.Header = Name, .Tag = $"Name: {Name}"}
            AddHandler m_RootItem.MouseRightButtonDown, AddressOf TitleItem_MouseRightButtonDown
            If BirthYear > 0 Then m_RootItem.Header = $"{Name} ({BirthYear})"
            m_RootItem.IsExpanded = True
            tvCredits.Items.Add(m_RootItem)

            '*** Build out the product years.
            For indx = 0 To CredGroups.Count - 1

                Dim credGroup = CredGroups.Values(indx)
                Dim strTitle = CredGroups.Keys(indx)
                Dim profiles As New List(Of String)

                ' Loop through the unique credit infos.
                For Each cred In credGroup.Values

                    ' Store any alternate credited names found.
                    If cred.DpCredit <> Name.ToLower AndAlso Not m_Alternates.ContainsKey(cred.DpCredit) Then
                        ' A DpCredit that differs from the lowercased name is recorded first.
                        ' CreditedAs is considered only when that branch does not apply.
                        m_Alternates.Add(cred.DpCredit, "")
                    ElseIf cred.CreditedAs IsNot Nothing AndAlso cred.CreditedAs <> String.Empty AndAlso
                            cred.CreditedAs.ToLower <> Name.ToLower AndAlso
                            Not m_Alternates.ContainsKey(cred.CreditedAs) Then
                        m_Alternates.Add(cred.CreditedAs, "")
                    End If

                    ' Collect number of profiles.
                    If Not profiles.Contains(cred.PID) Then profiles.Add(cred.PID)

                Next

                Dim profileCount = profiles.Count

                ' Only one profile?
                Dim item As New TreeViewItem
                ' A title shows a bold profile count only when more than one PID credits it.
                If profileCount = 1 Then

                    item.Header = strTitle

                Else

                    Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal}
                    Dim tb1 As New TextBlock
                    Dim tb2 As New TextBlock
                    tb1.Text = strTitle
                    tb2.Text = $"{profileCount} Profiles"
                    tb2.FontWeight = FontWeights.Bold : tb2.Margin = New Thickness(3, 0, 0, 0)
                    sp.Children.Add(tb1)
                    sp.Children.Add(tb2)
                    item.Header = sp

                End If

                ' Childern are always kept by PID because the Role can change.
                m_RootItem.Items.Add(item)
                item.IsExpanded = False
                ' The title Tag holds the title text with its leading space and year, and
                ' cmnuImdb_Click uses it as the search text.
                item.Tag = strTitle
                AddHandler item.MouseRightButtonDown, AddressOf TitleItem_MouseRightButtonDown

                AddChildren(item, credGroup)

            Next


            ' The alternates must be built first, because the other-name list leaves out every
            ' known alternate.
            BuildAlternates(m_Alternates)

            ' We can't build others until known alternate are found.
            BuildOthers_Init(Name)

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' A new menu is built on every right click. Only child items get the PID entries, because only
    ''' child headers are plain strings in the "|" format; title headers can be a StackPanel.
    ''' </summary>
    Private Sub ChildItem_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

        Try

            Dim item As TreeViewItem = sender

            Dim cm As New ContextMenu

            Dim cmuCollaps As New MenuItem With {.Header = "Collapse all titles"}
            AddHandler cmuCollaps.Click, AddressOf cmnuCollaps_Click

            Dim cmuExpand As New MenuItem With {.Header = "Expand all titles"}
            AddHandler cmuExpand.Click, AddressOf cmnuExpand_Click

            Dim cmuCopyPid As New MenuItem With {.Header = "Copy PID"}
            AddHandler cmuCopyPid.Click, AddressOf cmnuCopyPid_Click

            Dim cmuImdb As New MenuItem With {.Header = "IMDB lookup"}
            AddHandler cmuImdb.Click, AddressOf cmnuImdb_Click

            Dim cmuAdd As New MenuItem With {.Header = "Add to collection"}
            AddHandler cmuAdd.Click, AddressOf cmnuAdd_Click

            Dim cmuDisplay As New MenuItem With {.Header = "Display profile"}
            AddHandler cmuDisplay.Click, AddressOf cmnuDisplay_Click

            Dim cmuContrib As New MenuItem With {.Header = "Contribution notes"}
            AddHandler cmuContrib.Click, AddressOf cmnuContrib_Click

            cm.Items.Add(cmuExpand)
            cm.Items.Add(cmuCollaps)
            cm.Items.Add(cmuCopyPid)
            cm.Items.Add(cmuImdb)
            cm.Items.Add(cmuDisplay)
            cm.Items.Add(cmuContrib)
            cm.Items.Add(New Separator)
            cm.Items.Add(cmuAdd)

            item.ContextMenu = cm

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub cmnuCollaps_Click(sender As Object, e As RoutedEventArgs)

        Try

            For Each tvi As TreeViewItem In m_RootItem.Items
                tvi.IsExpanded = False
            Next

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub cmnuContrib_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim hdr = DirectCast(tvCredits.SelectedItem, TreeViewItem).Header
            Dim subs() = DirectCast(hdr, String).Split("|")
            Dim pid = subs(4).Trim

            ' Launch browser.
            Process.Start($"https://www.invelos.com/Forums.aspx?task=contributionnotes&type=DVD&ProfileUPC={pid}")

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub cmnuCopyPid_Click(sender As Object, e As RoutedEventArgs)

        Try

            ' Get the pid.
            Dim subs() = DirectCast(DirectCast(tvCredits.SelectedItem, TreeViewItem).Header, String).Split("|")
            Dim pid = subs(4).Trim

            Clipboard.SetText(pid)

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    Private Sub cmnuDisplay_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim strName As String = tvCredits.Items(0).Header
            Dim subs() = DirectCast(DirectCast(tvCredits.SelectedItem, TreeViewItem).Header, String).Split("|")
            Dim pid = subs(4)

            ' Flag to display images first?
            Dim winDsply As New winDisplay(pid, strName) With {.ShowImages = m_ShowImages}
            winDsply.ShowDialog()

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub cmnuExpand_Click(sender As Object, e As RoutedEventArgs)

        For Each tvi As TreeViewItem In m_RootItem.Items
            tvi.IsExpanded = True
        Next

    End Sub

    Private Sub cmnuImdb_Click(sender As Object, e As RoutedEventArgs)

        Try

            ' Is this based on a name of a title?
            Dim strTbi As String = DirectCast(tvCredits.SelectedItem, TreeViewItem).Tag

            Dim url As String
            ' The root Tag starts with "Name: " and title and child Tags hold a title, so this
            ' prefix picks a name search or a title search.
            If strTbi.StartsWith("Name: ") Then

                ' Name Lookup.
                Dim personName = strTbi.Substring(5)
                url = $"https://www.imdb.com/find/?s=nm&q={personName}&ref_=nv_sr_sm"

            Else

                ' Title lookup.
                url = $"https://www.imdb.com/find?s=tt&q={Uri.EscapeDataString(strTbi)}&ref_=nv_sr_sm"

            End If

            ' Launch browser.
            Process.Start(url)

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub cmnuSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelectAll.Click

        Try

            For indx = 0 To wrpFilters.Children.Count - 1

                DirectCast(wrpFilters.Children(indx), CheckBox).IsChecked = True

            Next

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub cmnuUnselectAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuUnselectAll.Click

        Try

            For indx = 0 To wrpFilters.Children.Count - 1

                DirectCast(wrpFilters.Children(indx), CheckBox).IsChecked = False

            Next

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub grdStats_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) Handles grdStats.PreviewMouseUp

        Try

            ' SelectedIndex is -1 when no row is selected, so a click on empty grid space does
            ' nothing. The grid may be sorted, so the selected row is found in the table by itself.
            If grdStats.SelectedIndex >= 0 Then InitiateTreeView(m_Table.Rows.IndexOf(DirectCast(grdStats.SelectedItem, DataRowView).Row))

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Must run before Analyze or Save use m_Table. The columns are created without a type and so
    ''' default to String, and the grid generates its columns from them.
    ''' </summary>
    Public Sub InitializeDatatable()

        Try

            '*** Create columns.
            m_Table = New DataTable("CreditData")
            Dim clmName As New DataColumn("Name")
            Dim clmTitles As New DataColumn("Titles")
            Dim clmProfiles As New DataColumn("Profiles")
            Dim clmCast As New DataColumn("Cast")
            Dim clmCrew As New DataColumn("Crew")
            Dim clmCrewRoles As New DataColumn("CrewRoles")

            With m_Table.Columns
                .Add(clmName)
                .Add(clmTitles)
                .Add(clmProfiles)
                .Add(clmCast)
                .Add(clmCrew)
                .Add(clmCrewRoles)
            End With

            grdStats.ItemsSource = m_Table.DefaultView

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the tree for one grid row, keeping only credits that pass the current filters.
    ''' </summary>
    Private Sub InitiateTreeView(DbIndex As Integer)

        Try

            ' Reset.
            tvCredits.Items.Clear()
            Dim nameYear As String = m_Table.Rows(DbIndex).Item("Name")

            ' Parse the name from it's year.
            Dim year As Integer
            Dim name As String

            ' The year is the 4 characters after the last "(". For example, "John Smith (1950)"
            ' gives index 11, the name "John Smith" without the trailing space, and the year 1950.
            Dim index = nameYear.LastIndexOf("(")
            If index = -1 Then  ' No year, use a year of 0.
                name = nameYear
                year = 0
            Else
                name = nameYear.Substring(0, index - 1)
                year = nameYear.Substring(index + 1, 4)
            End If

            ' Find the actor by birth year.
            Dim bc = m_PersonList(name.ToLower)(year)

            ' Organize by prodYear and PID.
            Dim yearGroups As New SortedList(Of String, SortedList(Of String, clsCreditInfo))

            ' Loop through all the credit infos for a given person.
            For cIndex = 0 To bc.Credits.Count - 1

                Dim credit = bc.Credits.Values(cIndex)

                ' Combine credit role into cast if required.
                Dim strRole = credit.Role
                ' Folds every "Cast: role" credit into "Cast" so it matches the filter names built
                ' in Analyze; a crew role such as "Casting" keeps its own name.
                If credit.Role.StartsWith("Cast:") Then strRole = "Cast"

                If m_SelectedFilters.Count = 0 OrElse m_SelectedFilters.Contains(strRole) Then

                    Dim title = $" {ToTitleCase(credit.OriginalTitle)} ({credit.ProdYear})"
                    If clsSettings.IgnoreProdYear Then title = $" {ToTitleCase(credit.OriginalTitle)}"

                    ' Collect titles by prodYear and PID.
                    Dim idxPid = $"{credit.PID}|{cIndex}"   ' Create PID key that uniquely identifies each AssignedPerson object.

                    ' The key "PID|cIndex" stays unique even when one PID has several credits on a
                    ' title, and its sort order keeps those credits adjacent for AddChildren.
                    If yearGroups.ContainsKey(title) Then

                        ' Add to the existing title.
                        yearGroups.Item(title).Add(idxPid, credit)

                    Else

                        ' Make it.
                        Dim titleCredits As New SortedList(Of String, clsCreditInfo)
                        titleCredits.Add(idxPid, credit)
                        yearGroups.Add(title, titleCredits)

                    End If

                End If

            Next

            ' Build treeview control.
            BuildTreeView(yearGroups, name, year)

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' The file holds three parts split by the same separator that Save writes: the name, the
    ''' credit JSON, and the alternates JSON.
    ''' </summary>
    Public Sub Load()

        Try

            Dim sc As Char = ChrW(&H1F)

            Dim fd As New OpenFileDialog
            Dim strName As String = String.Empty

            ' Set options for file dialog.
            fd.DefaultExt = ".json"
            fd.FileName = g_SearchedName & ".tclt"
            fd.Filter = "TurboCLT files (*.tclt)|*.tclt"

            ' Default file filter
            fd.FilterIndex = 0

            ' Restore previously selected path or set to last used directory.
            fd.InitialDirectory = clsSettings.LastSavePath

            If fd.ShowDialog Then

                Dim creditData() As String = File.ReadAllText(fd.FileName).Split(sc)

                strName = creditData(0).ToLower.Trim
                ' A file with no separator has no part 1 and throws here, and the Catch shows the
                ' error.
                g_CreditList = JsonConvert.DeserializeObject(Of List(Of clsCreditInfo))(creditData(1))

                ' Store alternates if they are present.
                If creditData.Count = 3 AndAlso creditData(2).StartsWith("[") Then  ' JSON array?

                    ' Older version "tclt" have movie.Description.  Newer ones have array of alternates.
                    m_CollectCommon = New clsCollectCommon
                    ' A third part is read as alternates only when it is a JSON array, so a third
                    ' part in any other form is ignored.
                    m_CollectCommon.Alternates = JsonConvert.DeserializeObject(Of List(Of String))(creditData(2))

                    ' Now run the analysis.
                    Analyze(strName)

                Else

                    Analyze(strName)

                End If

                ' Save directory path if directory changed.  Note, unlike save, not a lot needs to be done on load.
                clsSettings.LastSavePath = Path.GetDirectoryName(fd.FileName)

            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Like btnFilter_Click, g_CreditList is refilled from m_PersonList before each name is analyzed.
    ''' </summary>
    Public Sub ReScan()

        Try

            ' Get the list of people in this dataTable.
            Dim nameList As New List(Of String)

            ' Put the names in a list so we can re-analyze.
            For indx = 0 To m_Table.Rows.Count - 1

                Dim nm As String = DirectCast(m_Table.Rows(indx)(0), String).ToLower.Split("(")(0).Trim

                If Not nameList.Contains(nm) Then nameList.Add(nm)

            Next

            ' Clear the data table and reanalyze the whole thing.
            m_Table.Clear()

            For indx = 0 To nameList.Count - 1

                ' Now finally call analyze for that person.
                g_CreditList.Clear()
                g_CreditList.AddRange(m_PersonList(nameList(indx)).Values.SelectMany(Function(bc) bc.Credits.Values))
                Analyze(nameList(indx))

            Next

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' This writes the selected row's name without its year and all the credits stored for that
    ''' name. The part order and separator must stay matched with Load.
    ''' </summary>
    Public Sub Save()

        Try

            If grdStats.SelectedIndex >= 0 Then
                Dim srcName As String = DirectCast(DirectCast(grdStats.SelectedItem, DataRowView).Item("Name"),
                                                    String).Split("(")(0).Trim

                ' Serialize to a string: the credits of every birth year of the selected name.
                Dim creditData = JsonConvert.SerializeObject(m_PersonList(srcName.ToLower).Values.SelectMany(Function(bc) bc.Credits.Values))
                ' m_CollectCommon must already exist, which it does once a tree or a load has run.
                Dim alternates = JsonConvert.SerializeObject(m_CollectCommon.Alternates)

                ' The separation character for the json information.
                Dim sep As Char = ChrW(&H1F)

                Dim sfd As New SaveFileDialog
                sfd.DefaultExt = ".json" : sfd.FileName = srcName & ".tclt"
                sfd.Filter = "TurboCLT files (*.tclt)|*.tclt" : sfd.FilterIndex = 0 ' Default file filter
                sfd.InitialDirectory = clsSettings.LastSavePath  ' Sets initial directory to the last changed save path.
                If sfd.ShowDialog Then

                    Dim str = $"{srcName}{sep}{creditData}{sep}{alternates}"
                    File.WriteAllText(sfd.FileName, str)

                    ' Save directory path if directory changed.
                    clsSettings.LastSavePath = Path.GetDirectoryName(sfd.FileName)

                End If

            Else
                MessageBox.Show("Nothing to save!", My.Application.Info.ProductName, MessageBoxButton.OK,
                                MessageBoxImage.Exclamation)
            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub SetChildColor(child As TreeViewItem, Cred As clsCreditInfo)

        Try

            ' The root header may carry " (year)", so it is cut at "(" before the compare. One
            ' background marks credits under the searched name and the other marks credits under
            ' any other name.
            Dim strName As String = DirectCast(tvCredits.Items(0), TreeViewItem).Header
            strName = strName.Split("(")(0).Trim

            If Cred.DpCredit.Split("(")(0).Trim.ToLower = strName.ToLower Then
                child.Background = New BrushConverter().ConvertFrom("#E4FCE5")
            Else
                child.Background = New BrushConverter().ConvertFrom("#FCE9F1")
            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Title items and the root offer only expand, collapse and lookup, all of which work from Tag
    ''' and never parse the header.
    ''' </summary>
    Private Sub TitleItem_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

        Try

            Dim item As TreeViewItem = sender
            Dim cm As New ContextMenu

            Dim cmuCollaps As New MenuItem With {.Header = "Collapse all titles"}
            AddHandler cmuCollaps.Click, AddressOf cmnuCollaps_Click

            Dim cmuExpand As New MenuItem With {.Header = "Expand all titles"}
            AddHandler cmuExpand.Click, AddressOf cmnuExpand_Click

            Dim cmuImdb As New MenuItem With {.Header = "IMDB lookup"}
            AddHandler cmuImdb.Click, AddressOf cmnuImdb_Click

            cm.Items.Add(cmuExpand)
            cm.Items.Add(cmuCollaps)
            cm.Items.Add(cmuImdb)

            item.ContextMenu = cm

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' This is a Preview handler, so it runs before the item's own MouseRightButtonDown. It selects
    ''' the item under the mouse so the menu handlers, which read tvCredits.SelectedItem, act on the
    ''' item that was clicked.
    ''' </summary>
    Private Sub tvCredits_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles tvCredits.PreviewMouseRightButtonDown

        Try

            ' Walks up from the visual element that was hit (text, border, expander) to its
            ' TreeViewItem, and gets Nothing when the click lands outside any item.
            Dim treeViewItem As TreeViewItem = VisualUpwardSearch(TryCast(e.OriginalSource, DependencyObject))

            If treeViewItem IsNot Nothing Then
                treeViewItem.IsSelected = True
            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    '***
    ' I'm adding control F in treeview for title or actor search.  This is a catch-all and just looks for
    ' any TreeViewItem with content that contains the searched string, children included, and expands
    ' the parents of the item found.  Another improvement would be to next child search among all children that
    ' match a given string.  This level of sophistication is left for later.
    '***
    Private Sub ucAnalyzer_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

        ' Ctrl+F opens the tree search from anywhere in the control.
        If My.Computer.Keyboard.CtrlKeyDown Then
            If e.Key = Input.Key.F Then clsTreeViewSearch.Search(tvCredits)
        End If


    End Sub


    '***
    ' This little routine allows you to right mouse click and gets the selected item on a treeview, not
    ' just the expander handle.
    '***
    Private Function VisualUpwardSearch(source As DependencyObject) As TreeViewItem

        Dim retVal As TreeViewItem = Nothing

        Try

            While source IsNot Nothing AndAlso Not TypeOf source Is TreeViewItem
                source = VisualTreeHelper.GetParent(source)
            End While

            retVal = TryCast(source, TreeViewItem)

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' The PID is read before the await, while the selection still holds the clicked child. The
    ''' text box is hidden again after the await resumes on the UI thread.
    ''' </summary>
    Private Async Sub cmnuAdd_Click(sender As Object, e As RoutedEventArgs)

        Dim addCollection = clsSettings.DownloadCollection

        ' Get the PID to send.
        Dim subs() = DirectCast(DirectCast(tvCredits.SelectedItem, TreeViewItem).Header, String).Split("|")

        Dim pid = subs(4).Trim

        txtWorking.Visibility = Visibility.Visible

        Dim Cmd = $"?cmd=""add""&pid=""{pid}""&col=""{addCollection}"""

        Await Task.Run(Sub()
                           Dim tcp = clsJolie.GetResult(Cmd)
                           ' HTTPResult is compared as the string "200", and any other value is
                           ' reported with its Description.
                           If tcp.HTTPResult <> "200" Then
                               ' Error.
                               MessageBox.Show($"Error from HTTPJolie when adding profile:{vbCrLf}{tcp.Description}", My.Application.Info.ProductName, MessageBoxButton.OK,
                            MessageBoxImage.Error)
                           End If
                       End Sub)

        txtWorking.Visibility = Visibility.Hidden

    End Sub


End Class
