' Looks up one person's credits across a list of profile IDs by fetching collection XML in batches
' on a background task and gathering the matches into shared global lists. Lookup clears
' g_CreditList and g_AlternateList, sets the labels and batch size, then starts BackgroundLookup,
' which splits the IDs into batches, requests each batch through clsJolie.GetResult and hands the
' XML to AnalyzeResult. AnalyzeResult walks each DVD node, and AnalyzeDVD skips excluded titles
' and compares each actor and credit name with g_SearchedName. Matching nodes go to AddCredit,
' which appends a clsCreditInfo, and the others go to CheckAlternate, which records alternate
' credited-as names. Progress and the end of the run are signalled through UpdateProgress and
' LookupDone, and btnAbort cancels between batches through the shared m_cts.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Xml

Public Class ucLookup

    ''' <summary>
    ''' Cancelled is False when all batches finish, True when the token was cancelled, and Nothing
    ''' when an unexpected exception ended the lookup.
    ''' </summary>
    Public Event LookupDone(ByVal Cancelled As Boolean?)
    ''' <summary>
    ''' Raised from the progress callback on the UI thread with the start index of the current batch
    ''' and the total ID count.
    ''' </summary>
    Public Event UpdateProgress(ByVal Progress As Integer, ByVal Maximun As Integer)

    ''' <summary>
    ''' Number of IDs sent per request; Lookup sets it to 5 for 50 or fewer IDs, otherwise 10.
    ''' </summary>
    Private m_BatchBy As Integer = 10
    ''' <summary>
    ''' Created by BackgroundLookup only after the batches are built, so btnAbort does nothing until
    ''' then.
    ''' </summary>
    Private m_cts As CancellationTokenSource
    Private m_PidList As List(Of String)
    Private m_StartTime As DateTime

    ''' <summary>
    ''' Any missing node or attribute, or text that CInt or CBool cannot convert, throws into the
    ''' catch, so that one credit is shown as an error and skipped.
    ''' </summary>
    Private Sub AddCredit(ByVal DvdNode As XmlNode, ByVal CredNode As XmlNode)
        Try
            Dim DB_Title As String = DvdNode.SelectSingleNode("Title").InnerText
            Dim DB_PID As String = DvdNode.SelectSingleNode("ID").InnerText
            Dim DB_Locality As String = DvdNode.SelectSingleNode("ID_LocalityDesc").InnerText
            Dim DB_Prod_Year As Integer = CInt(DvdNode.SelectSingleNode("ProductionYear").InnerText)
            Dim HasCreditedAs As Boolean = (CredNode.Attributes("CreditedAs").Value <> String.Empty)
            Dim DB_Release As XmlNode = DvdNode.SelectSingleNode("Released")
            Dim DB_CreditedAs As String = CredNode.Attributes("CreditedAs").Value
            Dim DB_BirthYear As Integer
            ' Get the birth year by the credentials or by the cast
            If HasCreditedAs Then
                ' A node with a credited-as name gets birth year 0; otherwise an empty BirthYear
                ' text makes CInt throw and the credit is skipped.
                DB_BirthYear = 0
            Else
                DB_BirthYear = CInt(CredNode.Attributes("BirthYear").Value)
            End If


            ' Date can be incomplete only the Year is imoportant, the default is 1901-01-1 but set it to the real value if it exists
            Dim DB_Date As Date = New Date(1901, 1, 1)
            If DB_Release IsNot Nothing AndAlso IsDate(DB_Release.InnerText) Then
                ' Without a Released node, or with a text that is no date, the date stays 1901-01-01.
                DB_Date = CDate(DB_Release.InnerText)
            End If

            Dim DB_Type As String
            Dim DB_Uncredited As Boolean = False

            ' Actors give "Cast", or with role "Bob" give "Cast: Bob"; any other node uses its
            ' CreditSubtype, and its Uncredited stays False.
            If CredNode.Name = "Actor" Then
                Dim DB_Role As String = CredNode.Attributes("Role").Value
                If DB_Role = String.Empty Then
                    DB_Type = "Cast"
                Else
                    DB_Type = String.Format("Cast: {0}", DB_Role)
                End If
                DB_Uncredited = CBool(CredNode.Attributes("Uncredited").Value)
            Else
                DB_Type = CredNode.Attributes("CreditSubtype").Value
            End If

            ' Just to get a full name only 
            Dim DB_FullName As String
            With CredNode
                DB_FullName = String.Format("{0} {1} {2}", .Attributes("FirstName").Value, .Attributes("MiddleName").Value, .Attributes("LastName").Value)
                ' An empty middle name leaves a double space, which becomes single. Like
                ' GetFullName, the result is trimmed, so an empty first or last name leaves no space.
                DB_FullName = DB_FullName.Replace("  ", " ").ToLower.Trim
            End With

            Dim DB_OriginalTitle As String = DvdNode.SelectSingleNode("OriginalTitle").InnerText

            If DB_OriginalTitle = String.Empty Then
                DB_OriginalTitle = DB_Title
            End If

            ' Standarized dash in Original Title
            DB_OriginalTitle = DB_OriginalTitle.Replace(" - ", " – ")

            ' Get all the Media Types
            Dim MediaTypes As New List(Of String)
            ' Only the exact text "true" counts, and types are collected in fixed order, so BluRay
            ' and DVD both true give "BluRay,DVD".
            Dim Media As XmlNode = DvdNode.SelectSingleNode("MediaTypes")

            If Media.SelectSingleNode("UltraHD").InnerText = "true" Then
                MediaTypes.Add("UltraHD")
            End If
            If Media.SelectSingleNode("HDDVD").InnerText = "true" Then
                MediaTypes.Add("HDDVD")
            End If
            If Media.SelectSingleNode("BluRay").InnerText = "true" Then
                MediaTypes.Add("BluRay")
            End If
            If Media.SelectSingleNode("DVD").InnerText = "true" Then
                MediaTypes.Add("DVD")
            End If

            ' Uncredited actors are dropped even when the name matched, so every stored credit
            ' carries Uncredited as False.
            If Not DB_Uncredited Then
                ' Create and assign the value
                Dim Credit As New clsCreditInfo(DB_Title, DB_OriginalTitle, DB_PID, DB_Type, DB_Prod_Year, DB_Locality, String.Join(",", MediaTypes.ToArray), DB_Date, DB_FullName, DB_Uncredited, DB_BirthYear, DB_CreditedAs)

                g_CreditList.Add(Credit)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs for each DVD on the background task, so the global lists are written from that thread
    ''' while the UI waits on the Await.
    ''' </summary>
    Private Sub AnalyzeDVD(ByVal dvdNode As XmlNode)
        Try
            Dim ActorList As XmlNodeList
            Dim DB_Title As String
            Dim Cast As XmlNode
            Dim IsTelevision As Boolean

            ' IsTV?
            DB_Title = dvdNode.SelectSingleNode("Title").InnerText
            ' This is true when any genre text contains "Television", and it is passed on as the
            ' television flag.
            IsTelevision = dvdNode.SelectSingleNode("Genres").InnerText.Contains("Television")

            ' Only return if {ZZZ} is NOT on the title OR if television is not TRUE
            If clsExclude.IsExcluded(DB_Title, IsTelevision) Then
                Exit Sub
            End If

            ' Get the Actor nodes, enumerate in each one of the cast if one has the
            ActorList = dvdNode.SelectSingleNode("Actors").SelectNodes("Actor")
            For Each Cast In ActorList
                ' GetCreditedAs prefers the CreditedAs text, so a node credited as "Johnny Smith"
                ' never matches a search for "John Smith" here and instead goes to CheckAlternate.
                If GetCreditedAs(Cast) = g_SearchedName.ToLower Then
                    AddCredit(dvdNode, Cast)
                Else
                    CheckAlternate(Cast)
                End If
            Next

            Dim Credits As XmlNodeList = dvdNode.SelectSingleNode("Credits").SelectNodes("Credit")
            For Each Credit As XmlNode In Credits

                If GetCreditedAs(Credit) = g_SearchedName.ToLower Then
                    AddCredit(dvdNode, Credit)
                Else
                    CheckAlternate(Credit)
                End If
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Expects a Collection root with DVD children; unparsable XML or a missing root throws into
    ''' the catch and the whole batch is skipped.
    ''' </summary>
    Private Sub AnalyzeResult(ByVal RawData As String)
        Try
            Dim xNodeList As XmlNodeList
            Dim xDocument As New XmlDocument

            ' Load the data into an Xml Document Object and get the DVD(s) nodes
            xDocument.LoadXml(RawData)
            xNodeList = xDocument.SelectSingleNode("Collection").SelectNodes("DVD")

            For Each dvdNode As XmlNode In xNodeList
                AnalyzeDVD(dvdNode)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Cancel only sets the token; the loop checks it at the start of each batch, so the request in
    ''' progress still completes before the lookup stops.
    ''' </summary>
    Private Sub btnAbort_Click(sender As Object, e As RoutedEventArgs) Handles btnAbort.Click
        Try
            If m_cts IsNot Nothing Then
                m_cts.Cancel()
                btnAbort.Content = "Aborting ..."
                btnAbort.IsEnabled = False
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Records the CreditedAs text of a node whose real name equals the searched name, so the
    ''' caller can offer other names the person was credited under.
    ''' </summary>
    Private Sub CheckAlternate(ByVal NameNode As XmlNode)
        Try
            Dim FullName As String
            Dim Alternate As String

            With NameNode
                Dim FirstName As String = .Attributes("FirstName").Value.ToLower
                Dim MiddleName As String = .Attributes("MiddleName").Value.ToLower
                Dim LastName As String = .Attributes("LastName").Value.ToLower

                ' Just to get a full name only 
                FullName = String.Format("{0} {1} {2}", FirstName, MiddleName, LastName)
                ' With FirstName "John", empty MiddleName and LastName "Smith" this gives "john
                ' smith", which the Trim below compares against the lowercased search.
                FullName = FullName.Replace("  ", " ")
                Alternate = .Attributes("CreditedAs").Value
            End With

            If g_SearchedName.ToLower = FullName.Trim Then
                If Alternate <> String.Empty Then
                    ' The key keeps its original casing, and the ContainsKey check avoids the
                    ' exception Add would throw on a duplicate key.
                    If Not g_AlternateList.ContainsKey(Alternate) Then
                        g_AlternateList.Add(Alternate, "")
                    End If
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the lowercased CreditedAs text, or the full name when it is empty; on an error it
    ''' returns an empty string, which will not match a non-empty search.
    ''' </summary>
    Private Function GetCreditedAs(ByVal NameNode As XmlNode) As String
        Dim ReturnText As String = String.Empty
        Dim DB_CreditedAs As String

        Try
            DB_CreditedAs = NameNode.Attributes("CreditedAs").Value
            If DB_CreditedAs = String.Empty Then
                ReturnText = GetFullName(NameNode).ToLower
            Else
                ReturnText = DB_CreditedAs.ToLower
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return ReturnText
    End Function
    ''' <summary>
    ''' With empty first and middle names "  smith" collapses to " smith" and trims to "smith"; with
    ''' all three empty the result is an empty string.
    ''' </summary>
    Private Function GetFullName(ByVal NameNode As XmlNode) As String
        Dim ReturnText As String = String.Empty

        Try
            ' Just to get a full name only 
            With NameNode
                ReturnText = String.Format("{0} {1} {2}", .Attributes("FirstName").Value, .Attributes("MiddleName").Value, .Attributes("LastName").Value)
                ReturnText = ReturnText.Replace("  ", " ").ToLower
            End With
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ReturnText.Trim

    End Function
    ''' <summary>
    ''' Returns as soon as BackgroundLookup reaches its first Await, because that method is an Async
    ''' Sub; callers must wait for LookupDone, not for this call, before reading the lists.
    ''' </summary>
    Public Sub Lookup(ByVal PidList As List(Of String))
        Try
            clsLogger.InitLog(IO.Path.Combine(g_DataPath, "Exclusions.log"))
            clsLogger.Log($"Exclusions for {g_SearchedName}")

            ' Vaciate the list
            g_CreditList = New List(Of clsCreditInfo)
            g_AlternateList = New SortedList(Of String, String)
            txtEstimate.Text = "Estimated time left: N/A"

            If clsSettings.HasExclusions = True Then
                txtName.Text = $"with exclusions for {ToTitleCase(g_SearchedName)}"
            Else
                txtName.Text = $"for {ToTitleCase(g_SearchedName)}"
            End If

            m_StartTime = Now
            m_PidList = PidList

            ' Use smaller batches when there are 50 names or fewer
            m_BatchBy = If(m_PidList.Count <= 50, 5, 10)

            BackgroundLookup()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Async Sub BackgroundLookup()

        Try
            ' Progress captures the UI synchronization context here, so the callback can set
            ' txtProgress and txtEstimate even though Report is called from the background task.
            Dim ProgressReporter As IProgress(Of Integer) = New Progress(Of Integer)(
                Sub(TitlesDone As Integer)
                    RaiseEvent UpdateProgress(TitlesDone, m_PidList.Count)

                    txtProgress.Text = $"{TitlesDone} of {m_PidList.Count}"

                    ' The estimate starts only after more than 10 titles; 20 done in 40 seconds of
                    ' 100 gives 2 seconds per title and 80 left, so 00:02:40.
                    If TitlesDone > 10 Then
                        Dim Elapsed = (Now - m_StartTime)
                        Dim SecondsPerTitle As Single = CSng(Elapsed.TotalSeconds / TitlesDone)
                        Dim Estimated = TimeSpan.FromSeconds((m_PidList.Count - TitlesDone) * SecondsPerTitle)
                        Dim Left = Now + Estimated

                        txtEstimate.Text = $"Estimated time left: {Estimated.ToString("hh\:mm\:ss")} (At {Left.ToLongTimeString})"
                    End If
                End Sub)

            ' This is the count of full batches. For example, 23 titles by 10 gives 2 full batches
            ' and a residual of 3, so BatchCount is 3.
            Dim FullBatches = m_PidList.Count \ m_BatchBy

            ' Break all the connections into small chunks because JoliePHP dies with so many connection at the same time
            Dim Residual As Integer = m_PidList.Count Mod m_BatchBy

            Dim BatchList As New List(Of List(Of String))
            Dim BatchCount As Integer = FullBatches

            'When there is a residual then add another
            If Residual > 0 Then
                BatchCount += 1
            End If

            ' Create the list of few connections
            Await Task.Run(Sub()
                               ' With 23 IDs by 10 the batches hold indexes 0 to 9, 10 to 19 and
                               ' 20 to 22; the check below keeps the last batch from reading past
                               ' the list.
                               For Batch = 0 To BatchCount - 1
                                   Dim PidList As New List(Of String)
                                   For I = Batch * m_BatchBy To ((Batch * m_BatchBy) + m_BatchBy - 1)
                                       If I < m_PidList.Count Then
                                           PidList.Add(m_PidList(I))
                                       End If
                                   Next
                                   BatchList.Add(PidList)
                               Next
                           End Sub)

            ' Created after batching, so an abort during batching is ignored; a fresh source per
            ' run keeps an earlier cancellation from affecting this one.
            m_cts = New CancellationTokenSource
            Dim Token As CancellationToken = m_cts.Token
            Await Task.Run(Sub()
                               For Batch = 0 To BatchCount - 1
                                   Token.ThrowIfCancellationRequested()
                                   Dim PidList As List(Of String) = BatchList(Batch)

                                   Dim IDList As String = String.Join(",", PidList.ToArray)
                                   ' If the list is of 1 name then add a , to leave an empty slot, otherwise CDATA fails
                                   If PidList.Count = 1 Then IDList &= ","
                                   ' Reports the batch start before the request, so the third
                                   ' batch of 10 reports 20, and the count shown never reaches the
                                   ' total.
                                   ProgressReporter?.Report(Batch * m_BatchBy)
                                   Dim Result As TCPResult = clsJolie.GetResult($"?cmd=""xml""&col=""byid""&pers=""true""&idlist=""{IDList}""")

                                   ' Results 200 and 100 are analyzed alike; any other result is
                                   ' shown as an error and the loop continues with the next batch.
                                   If Result.HTTPResult = "200" Then
                                       AnalyzeResult(Result.RawData)
                                   ElseIf Result.HTTPResult = "100" Then
                                       AnalyzeResult(Result.RawData)
                                   Else
                                       clsError.ShowError($"HTTPJolie error: {Result.Description} ({Result.HTTPResult})")
                                   End If
                               Next
                           End Sub)

            RaiseEvent LookupDone(False)
        Catch ex As OperationCanceledException
            ' ThrowIfCancellationRequested inside the task surfaces here through the Await as
            ' OperationCanceledException.
            RaiseEvent LookupDone(True)
        Catch ex As Exception
            clsError.ShowError(ex)
            RaiseEvent LookupDone(Nothing)
        Finally
            ' Runs on the UI thread after the Await, putting back the label and state that
            ' btnAbort_Click changed, whatever the outcome.
            btnAbort.Content = "Abort"
            btnAbort.IsEnabled = True
        End Try
    End Sub

End Class
