' Code-behind for a profile panel that fetches a title's XML record by ID and shows its cast,
' crew, other details and cover images. DisplayProfile is the entry point: it stores the ID and
' the searched person's name, then passes parts of the parsed XML to DisplayCast, DisplayCrew and
' DisplayRawData, and loads covers through DisplayImages when images are on. Cast and crew are
' each rebuilt as a four-column DataTable and bound to a grid. The searched name stored first is
' what marks matching rows, so it must be set before either table is built. The ShowImages setter
' can reload covers later for the stored ID.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports TurboCLT.clsJolie
Imports TurboCLT.clsError

Public Class ucProfileDisplay

    Private Const cEpisodeDivider = "Episode Divider"
    Private Const cGroupDivider = "Group Divider"
    Private Const cEndDivider = "End Divider"
    Private WithEvents m_CastTable As DataTable
    Private WithEvents m_CrewTable As DataTable
    Private m_ShowImages As Boolean
    ''' <summary>
    ''' Empty until DisplayProfile runs. The ShowImages setter uses it to tell whether there is a
    ''' profile whose covers can be loaded.
    ''' </summary>
    Private m_CurrPid As String = String.Empty
    Private m_Title As String
    ''' <summary>
    ''' Set by DisplayProfile and compared against each cast and crew row to fill the IsSearched
    ''' column.
    ''' </summary>
    Private m_SearcheName As String

#Region " Public Properties "
    ''' <summary>
    ''' Holds Nothing until a profile with a Title node has been loaded.
    ''' </summary>
    Public ReadOnly Property Title
        Get
            Return m_Title
        End Get
    End Property

    Public Property ShowImages As Boolean
        Get
            Return m_ShowImages
        End Get
        Set(value As Boolean)
            Try
                m_ShowImages = value
                ' The cover tabs are only usable while images are enabled.
                tiFront.IsEnabled = m_ShowImages
                tiBack.IsEnabled = m_ShowImages
                If Not m_ShowImages Then
                    ' Switches back to the first tab so a now-disabled cover tab does not stay
                    ' selected.
                    tctrl.SelectedIndex = 0
                Else
                    ' Covers are not fetched while images are off, so turning images on fetches
                    ' them now for the profile already shown.
                    If Not m_CurrPid = String.Empty Then DisplayImages(m_CurrPid)
                End If
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Set
    End Property

#End Region
#Region " DataGrid Autogeneration "
    Private Sub AutoGeneratingColumn(sender As Object, e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs) Handles grdCast.AutoGeneratingColumn, grdCrew.AutoGeneratingColumn
        Try
            ' The two flag columns stay in the DataTable rows but are kept out of the grid as
            ' visible columns.
            If e.Column.Header = "IsDivider" Then e.Column.Visibility = System.Windows.Visibility.Collapsed
            If e.Column.Header = "IsSearched" Then e.Column.Visibility = System.Windows.Visibility.Collapsed
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
#End Region

#Region " Display Cast "
    Private Sub DisplayCast(ByVal ActorsNode As Xml.XmlNode)
        Try
            ' A new table is built on every call, so rows from an earlier profile never carry
            ' over.
            m_CastTable = New DataTable("CastData")
            Dim NameColumn As DataColumn = New DataColumn("Name")
            Dim RoleColumn As DataColumn = New DataColumn("Role")
            Dim DividerColumn As DataColumn = New DataColumn("IsDivider", Type.GetType("System.Boolean"))
            Dim SearchedColumn As DataColumn = New DataColumn("IsSearched", Type.GetType("System.Boolean"))
            m_CastTable.Columns.Add(NameColumn)
            m_CastTable.Columns.Add(RoleColumn)
            m_CastTable.Columns.Add(DividerColumn)
            m_CastTable.Columns.Add(SearchedColumn)
            ' Child elements other than Actor and Divider are ignored. A missing attribute throws
            ' inside the loop, which goes to ShowError before ItemsSource is set, so the grid
            ' keeps its previous view.
            For Each x As Xml.XmlNode In ActorsNode.ChildNodes
                Select Case x.Name
                    Case "Actor"
                        ' An empty middle name leaves a double space that Replace collapses, so
                        ' "A", "" and "B" become "A  B" and then "A B".
                        Dim ActorName As String = (x.Attributes("FirstName").Value + " " + x.Attributes("MiddleName").Value + " " + x.Attributes("LastName").Value).Replace("  ", " ")
                        Dim BirthYear As String = x.Attributes("BirthYear").Value
                        ' A birth year of "0" is treated as unknown and left off. Otherwise the
                        ' year is added, giving "A B (1970)".
                        If BirthYear <> "0" Then ActorName += $" ({BirthYear})"
                        Dim CreditedAs As String = x.Attributes("CreditedAs").Value
                        ' The attribute text is converted implicitly to Boolean, so these three
                        ' values must be text that converts to True or False.
                        Dim IsVoice As Boolean = x.Attributes("Voice").Value
                        Dim IsUnCredited As Boolean = x.Attributes("Uncredited").Value
                        Dim IsPuppeteer As Boolean = x.Attributes("Puppeteer").Value
                        Dim CharakterName As String = x.Attributes("Role").Value
                        ' Both sides are cut at the first "(" and lowercased, so the year suffix
                        ' does not count: "A B (1970)" matches a searched name of "a b". The
                        ' CreditedAs side is only lowercased and must equal the cut search name
                        ' exactly.
                        Dim Searched As Boolean = (ActorName.Split("(")(0).ToLower.Trim = m_SearcheName.Split("(")(0).ToLower.Trim) OrElse CreditedAs.ToLower = m_SearcheName.Split("(")(0).ToLower.Trim
                        ' The suffixes are added in a fixed order: Role "Guard" credited as "Man"
                        ' with voice set gives "Guard [Man] (Voice)".
                        If CreditedAs <> String.Empty Then CharakterName += $" [{CreditedAs}]"
                        If IsVoice Then CharakterName += $" (Voice)"
                        If IsUnCredited Then CharakterName += $" (Uncredited)"
                        If IsPuppeteer Then CharakterName += $" (Puppeteer)"
                        Dim row As DataRow = m_CastTable.NewRow
                        row("Name") = ActorName
                        row("Role") = CharakterName
                        row("IsDivider") = False
                        row("IsSearched") = Searched
                        m_CastTable.Rows.Add(row)
                    Case "Divider"
                        Dim DividerType As String = x.Attributes("Type").Value
                        Dim DividerTypeShort As String = String.Empty
                        Dim DividerCaption As String = String.Empty
                        ' For any other Type value, both the label and the caption stay empty, yet
                        ' a divider row is still added.
                        Select Case DividerType
                            Case "Group"
                                DividerTypeShort = cGroupDivider
                                DividerCaption = x.Attributes("Caption").Value
                            Case "Episode"
                                DividerTypeShort = cEpisodeDivider
                                DividerCaption = x.Attributes("Caption").Value
                            Case "EndDiv"
                                DividerTypeShort = cEndDivider
                                DividerCaption = ""
                        End Select
                        Dim row As DataRow = m_CastTable.NewRow
                        ' Divider rows put the divider label in the Name column and the caption in
                        ' the Role column.
                        row("Name") = DividerTypeShort
                        row("Role") = DividerCaption
                        row("IsDivider") = True
                        ' Divider rows are never marked as searched.
                        row("IsSearched") = False
                        m_CastTable.Rows.Add(row)
                End Select
            Next
            grdCast.ItemsSource = m_CastTable.DefaultView
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
#End Region

#Region " Display Crew "
    ''' <summary>
    ''' Builds the crew grid the same way DisplayCast builds the cast grid, using Credit elements
    ''' and their CreditSubtype as the role.
    ''' </summary>
    Private Sub DisplayCrew(ByVal CreditsNode As Xml.XmlNode)
        Try
            m_CrewTable = New DataTable("CrewData")
            Dim NameColumn As DataColumn = New DataColumn("Name")
            Dim RoleColumn As DataColumn = New DataColumn("Role")
            Dim DividerColumn As DataColumn = New DataColumn("IsDivider", Type.GetType("System.Boolean"))
            Dim SearchedColumn As DataColumn = New DataColumn("IsSearched", Type.GetType("System.Boolean"))
            m_CrewTable.Columns.Add(NameColumn)
            m_CrewTable.Columns.Add(RoleColumn)
            m_CrewTable.Columns.Add(DividerColumn)
            m_CrewTable.Columns.Add(SearchedColumn)
            For Each x As Xml.XmlNode In CreditsNode.ChildNodes
                Select Case x.Name
                    Case "Credit"
                        Dim CreditedPersonName As String = (x.Attributes("FirstName").Value + " " + x.Attributes("MiddleName").Value + " " + x.Attributes("LastName").Value).Replace("  ", " ")
                        Dim BirthYear As String = x.Attributes("BirthYear").Value
                        If BirthYear <> "0" Then CreditedPersonName += $" ({BirthYear})"
                        Dim CreditedAs As String = x.Attributes("CreditedAs").Value
                        Dim CreditSubtype As String = x.Attributes("CreditSubtype").Value
                        ' Unlike the cast match, the full name including any year suffix is
                        ' compared. So "A B (1970)" matches only a search name that lowercases to
                        ' "a b (1970)".
                        Dim Searched As Boolean = (CreditedPersonName.ToLower = m_SearcheName.ToLower) OrElse CreditedAs.ToLower = m_SearcheName.ToLower
                        If CreditedAs <> String.Empty Then CreditSubtype += $" [{CreditedAs}]"
                        Dim row As DataRow = m_CrewTable.NewRow
                        row("Name") = CreditedPersonName
                        row("Role") = CreditSubtype
                        row("IsDivider") = False
                        row("IsSearched") = Searched
                        m_CrewTable.Rows.Add(row)
                    Case "Divider"
                        Dim DividerType As String = x.Attributes("Type").Value
                        Dim DividerTypeShort As String = String.Empty
                        Dim DividerCaption As String = String.Empty
                        Select Case DividerType
                            Case "Group"
                                DividerTypeShort = cGroupDivider
                                DividerCaption = x.Attributes("Caption").Value
                            Case "Episode"
                                DividerTypeShort = cEpisodeDivider
                                DividerCaption = x.Attributes("Caption").Value
                            Case "EndDiv"
                                DividerTypeShort = cEndDivider
                                DividerCaption = ""
                        End Select
                        Dim row As DataRow = m_CrewTable.NewRow
                        row("Name") = DividerTypeShort
                        row("Role") = DividerCaption
                        row("IsDivider") = True
                        row("IsSearched") = False
                        m_CrewTable.Rows.Add(row)
                End Select
            Next
            grdCrew.ItemsSource = m_CrewTable.DefaultView
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
#End Region

#Region " Display Profile "

    Public Sub DisplayProfile(ByVal PID As String, ByVal Name As String)
        Try
            m_CurrPid = PID
            m_SearcheName = Name
            ' Asks GetResult for the XML of this ID. HTTPResult is compared as the string "200".
            Dim TCPResult = GetResult($"?cmd=""xml""&pid=""{PID}""&ol=""true""&pers=""true"" ")
            If TCPResult.HTTPResult = "200" Then
                Dim doc As New Xml.XmlDocument
                doc.LoadXml(TCPResult.RawData)
                ' The record is expected under a DVD root element. A missing Title node throws and
                ' stops everything after it.
                Dim n As Xml.XmlNode = doc.SelectSingleNode("DVD")
                m_Title = n.SelectSingleNode("Title").InnerText
                DisplayCast(n.SelectSingleNode("Actors"))
                DisplayCrew(n.SelectSingleNode("Credits"))
                ' The full DVD node goes to DisplayRawData, which skips the cast and crew parts
                ' that the grids already show.
                DisplayRawData(n)
                ' Covers are requested with the ID read from the returned XML. The ShowImages
                ' setter uses the stored PID argument instead.
                If m_ShowImages Then DisplayImages(n.SelectSingleNode("ID").InnerText)
            Else
                ShowError("Error from HTTPJolie: " + TCPResult.Description)
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub DisplayRawData(ByVal RootNode As Xml.XmlNode)
        Try
            Dim sb As New StringBuilder
            For Each x As Xml.XmlNode In RootNode.ChildNodes
                ' Elements that hold only text still count, because their text is one child node.
                ' Empty elements are skipped.
                If x.Name <> "Actors" AndAlso
                   x.Name <> "Credits" AndAlso
                   x.ChildNodes.Count > 0 Then
                    sb.AppendLine(FormatNode(x, 0))
                End If
            Next
            txtRawData.Text = sb.ToString
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string for a node with no children, which callers use to skip it. Each
    ''' level is indented five more spaces.
    ''' </summary>
    Private Function FormatNode(ByVal Node As Xml.XmlNode, ByVal Level As Integer) As String
        Dim RetVal As New StringBuilder
        Try
            If Node.ChildNodes.Count > 0 Then
                If Level > 0 Then RetVal.Append(New String(" ", Level * 5))
                ' A node with exactly one child prints on one line with that child's InnerText. If
                ' the child is an element, its descendants' text is run together with nothing
                ' between.
                If Node.ChildNodes.Count = 1 Then
                    RetVal.Append($"{Node.Name}: {Node.ChildNodes(0).InnerText}")
                Else
                    RetVal.AppendLine($"{Node.Name}:")
                    For c = 0 To Node.ChildNodes.Count - 1
                        Dim x As Xml.XmlNode = Node.ChildNodes(c)
                        ' For <Format><A>x</A><B>y</B></Format> at level 0 this gives "Format:",
                        ' then "     A: x", then "     B: y". Text-only children recurse into
                        ' their single text node.
                        Dim y As String = FormatNode(x, Level + 1)
                        If y <> String.Empty Then
                            ' No newline is written after the last child, so the caller's
                            ' AppendLine adds exactly one line break per top-level block.
                            If c < (Node.ChildNodes.Count - 1) Then
                                RetVal.AppendLine(y)
                            Else
                                RetVal.Append(y)
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
        Return RetVal.ToString
    End Function

    Private Sub DisplayImages(ByVal PID As String)
        Try
            Dim TempPath As String = Path.GetTempPath
            ' The cover request passes the temp folder. On success, the code expects the files
            ' there as the ID followed by "f.jpg" and "b.jpg".
            Dim TCPResult = GetResult($"?cmd=""covers""&pid=""{PID}""&ol=""true""&file=""{TempPath}""")
            If TCPResult.HTTPResult = "200" Then
                Dim FrontPath As String = Path.Combine(TempPath, PID + "f.jpg")
                Dim BackPath As String = Path.Combine(TempPath, PID + "b.jpg")
                ' GetBitmapImage copies each file into memory first, which is why both files can
                ' be deleted right after loading.
                imgFront.Source = GetBitmapImage(FrontPath)
                imgBack.Source = GetBitmapImage(BackPath)
                If File.Exists(FrontPath) Then File.Delete(FrontPath)
                If File.Exists(BackPath) Then File.Delete(BackPath)
            ElseIf TCPResult.HTTPResult = "400" Then
                Dim uri As New Uri("pack://application:,,,/Resources/NoImage.jpg")
                imgFront.Source = New BitmapImage(uri)
                imgBack.Source = New BitmapImage(uri)
            Else
                ' Any other status is reported in a message box and the current images are left
                ' unchanged.
                MessageBox.Show("I'm sorry! Something went wrong while" + vbCrLf +
                                "HTTPJolie was trying to get the cover:" + vbCrLf + vbCrLf + TCPResult.Description,
                                "DpOnlineBrowser",
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' On any failure, such as a missing cover file, the error is shown and Nothing is returned,
    ''' which leaves that image empty.
    ''' </summary>
    Private Function GetBitmapImage(ByVal Path As String) As BitmapImage
        GetBitmapImage = Nothing
        Try
            Dim ms As New MemoryStream
            GetBitmapImage = New BitmapImage()
            Dim BuffBytes As Byte() = File.ReadAllBytes(Path)
            ms.Write(BuffBytes, 0, BuffBytes.Length)
            ' The stream must be rewound after writing, or the decoder would start reading at its
            ' end and find no data.
            ms.Position = 0
            GetBitmapImage.BeginInit()
            GetBitmapImage.StreamSource = ms
            GetBitmapImage.EndInit()
        Catch ex As Exception
            ShowError(ex)
            GetBitmapImage = Nothing
        End Try
    End Function

End Class
