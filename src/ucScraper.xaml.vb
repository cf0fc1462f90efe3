' Drives a WebView2 browser on a credit search site and collects the PID values from every results
' page of a credited-name search. When a navigation completes, the page HTML is read through
' script. On a results page the browser is disabled, the searched name and page count are
' recorded, and then either the single page is parsed directly or page 1 is posted back and the
' BackgroundWorker is started. The worker does no work. Its completion handler runs on the UI
' thread, parses the HTML held in m_Data, posts back to the next page, waits m_Sleep, reads again
' and restarts the worker, until the last page, an abort or an error. ScrapeDone delivers the
' result, and UpdateProgress is raised once per parsed page.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports Newtonsoft.Json
Imports System.Web
Imports Microsoft.Web.WebView2.Core

Partial Public Class ucScraper

#Region "Constants"
    ''' <summary>
    ''' Marks the start of the results table on a one-page result; the text from here to the next
    ''' cTableEnd is what GetPids parses in that case.
    ''' </summary>
    Private Const cCreditsStart As String = "<tr class=""CreditDiv"">"
    ''' <summary>
    ''' On multi-page results, parsing starts at the first cTableEnd after this pager link and stops
    ''' at cGreyRow.
    ''' </summary>
    Private Const cPagerLink As String = "<a href=""javascript:__doPostBack"

    Private Const cTableEnd As String = "</table>"

    Private Const cGreyRow As String = "</tr><tr style=""background-color:#E0E0E0;"">"
#End Region

#Region "Variables"

    ''' <summary>
    ''' Set only by the Abort button; it is checked once per page in the completion handler, so an
    ''' abort takes effect after the current page is parsed.
    ''' </summary>
    Private m_AbortCalled As Boolean
    ''' <summary>
    ''' Accumulates PIDs across all pages without duplicates; it is cleared at the start of each
    ''' scrape and on any abort or failure.
    ''' </summary>
    Private m_AllPids As New List(Of String)

    ''' <summary>
    ''' Used only for its completion event: DoWork is empty, so each RunWorkerAsync call just
    ''' schedules RunWorkerCompleted back on the UI thread.
    ''' </summary>
    Private WithEvents m_bgw As New BackgroundWorker

    ''' <summary>
    ''' HTML of the page most recently read by GetContent; String.Empty means the read failed or
    ''' returned nothing.
    ''' </summary>
    Private m_Data As String
    ''' <summary>
    ''' Comma-joined PIDs of the previously parsed page; if the next page yields the same string,
    ''' the new page had not loaded yet.
    ''' </summary>
    Public m_OldPids As String

    ''' <summary>
    ''' Number of the next page to parse; it advances only after a non-empty page has been parsed.
    ''' </summary>
    Private m_PageNum As Integer = 1
    ''' <summary>
    ''' Delay in milliseconds between a postback and reading the page, refreshed from settings on
    ''' every navigation.
    ''' </summary>
    Private m_Sleep As Integer

    Public NumPages As Integer

#End Region

#Region "Delegates"

    ''' <summary>
    ''' Receives the collected PIDs; the list is empty after an abort or error, and Nothing when the
    ''' search found zero titles.
    ''' </summary>
    Public Delegate Sub ScrapeDoneEventHandler(PidList As List(Of String))
    Public Event ScrapeDone As ScrapeDoneEventHandler

    Public Delegate Sub UpdateProgressEventHandler(Progress As Integer)
    Public Event UpdateProgress As UpdateProgressEventHandler

#End Region

#Region "Subs"

#Region "Constructor"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region 'Constructor

#Region "BackgroundWorker"

    Private Sub m_bgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_bgw.DoWork

    End Sub

    ''' <summary>
    ''' Parses one page and chains to the next. Each pass ends in exactly one of three ways: a new
    ''' RunWorkerAsync call, a retry of the same page, or ScrapeFinished.
    ''' </summary>
    Private Async Sub m_bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
        Try
            If m_Data <> String.Empty Then
                RaiseEvent UpdateProgress(m_PageNum)
                ' The extracted block starts at the first "</table>" after the pager link and runs
                ' up to the grey row; if any marker is missing, Substring throws and the Catch
                ' ends the scrape.
                Dim intStart As Integer = m_Data.IndexOf(cPagerLink)
                Dim intEnd As Integer = m_Data.Substring(intStart).IndexOf(cTableEnd)
                Dim intDataStart As Integer = intStart + intEnd
                Dim intDataLength As Integer = m_Data.Substring(intDataStart).IndexOf(cGreyRow)
                Dim strData As String = m_Data.Substring(intDataStart, intDataLength)

                Dim PidList As List(Of String) = GetPids(strData)
                AddToAllPids(PidList)
                m_PageNum += 1

                If m_AbortCalled Then

                    m_AllPids.Clear()
                    btnAbort.Visibility = Windows.Visibility.Collapsed
                    m_OldPids = String.Empty
                    ScrapeFinished(m_AllPids)

                ElseIf m_PageNum <= NumPages Then
                    Await GetPage(m_PageNum)
                    ' GetPage returns once the postback script has run, not when the new page has
                    ' loaded. This pause lets the next page appear before GetContent reads it; it is
                    ' awaited, so the window stays live and Abort is seen.
                    Await Task.Delay(m_Sleep)
                    m_Data = Await GetContent()

                    ' This string comes from the page just parsed, not from the page just read,
                    ' and it is compared with the page parsed before it.
                    Dim strPids As String = String.Join(",", PidList.ToArray)

                    ' Identical PIDs on two consecutive pages are taken to mean the postback had
                    ' not finished within m_Sleep, so the whole result is discarded.
                    If strPids = m_OldPids Then
                        MessageBox.Show(String.Format("Scrape delay {0} mSec is too short!", m_Sleep) & vbCrLf & "Change it in Settings!", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        m_AllPids.Clear()
                        btnAbort.Visibility = Windows.Visibility.Collapsed
                        m_OldPids = String.Empty
                        ScrapeFinished(m_AllPids)
                    Else
                        m_OldPids = strPids
                        ' The worker is no longer busy while its completion event runs, so
                        ' restarting it from here is allowed and queues the next parse.
                        m_bgw.RunWorkerAsync(m_PageNum)
                    End If
                Else
                    ' The last page is compared with the one before it as well.
                    If String.Join(",", PidList.ToArray) = m_OldPids Then
                        MessageBox.Show(String.Format("Scrape delay {0} mSec is too short!", m_Sleep) & vbCrLf & "Change it in Settings!", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        m_AllPids.Clear()
                    End If
                    btnAbort.Visibility = Windows.Visibility.Collapsed
                    m_OldPids = String.Empty
                    ScrapeFinished(m_AllPids)
                End If
            ElseIf m_AbortCalled Then
                ' Abort also ends a page that keeps reading back empty.
                m_AllPids.Clear()
                btnAbort.Visibility = Windows.Visibility.Collapsed
                m_OldPids = String.Empty
                ScrapeFinished(m_AllPids)
            Else
                ' Empty content means the read failed. m_PageNum was not advanced, so the same
                ' page is requested and read again until it reads or Abort is clicked.
                Await GetPage(m_PageNum)
                Await Task.Delay(m_Sleep)
                m_Data = Await GetContent()
                m_bgw.RunWorkerAsync(m_PageNum)

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
            ' A failed page ends the scrape as an abort does, so the browser is enabled again.
            m_AllPids.Clear()
            btnAbort.Visibility = Windows.Visibility.Collapsed
            m_OldPids = String.Empty
            ScrapeFinished(m_AllPids)
        End Try
    End Sub

#End Region 'BackgroundWork

#Region "Misc"

    Private Sub AddToAllPids(Pids As List(Of String))
        Try
            For Each Pid As String In Pids
                If Not m_AllPids.Contains(Pid) Then
                    m_AllPids.Add(Pid)
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnAbort_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnAbort.Click
        m_AbortCalled = True
    End Sub

    ''' <summary>
    ''' Normalises a PID cell. "Disc:" values skip six characters, so the colon and the character
    ''' after it are dropped, then an "I" is prefixed and hyphens are removed. For example, "Disc:
    ''' 12-34" becomes "I1234", and "0123-45" becomes "012345". Input shorter than six characters
    ''' throws, and String.Empty is returned.
    ''' </summary>
    Private Function FixPidData(PidData As String) As String
        Dim PidTrimmed As String = String.Empty

        Try
            If PidData.StartsWith("Disc:") Then
                PidTrimmed = "I" & PidData.Substring(6).Replace("-", "")
            Else
                PidTrimmed = PidData.Replace("-", "")
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return PidTrimmed
    End Function

    ''' <summary>
    ''' Reads the count in the "(" that follows "credited in the following" and rounds up to pages
    ''' of 25. For example, 60 titles gives 60 \ 25 = 2 with remainder 10, so 3 pages, while 50
    ''' titles gives 2 pages. On a parse error the result is 0.
    ''' </summary>
    Private Function GetNumPages() As Integer
        Dim PageCount As Integer
        Try
            Dim intStart As Integer = m_Data.IndexOf("credited in the following")
            Dim intCountStart As Integer = m_Data.Substring(intStart).IndexOf("(") + intStart + 1
            ' Only the ten characters after "(" are examined, and the count is the text before the
            ' first space.
            Dim intNumTitles As Integer = CInt((m_Data.Substring(intCountStart, 10)).Split(" "c)(0))

            Dim Remainder As Integer = intNumTitles Mod 25
            PageCount = intNumTitles \ 25
            If Remainder > 0 Then
                PageCount = PageCount + 1
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return PageCount
    End Function

    ''' <summary>
    ''' Walks the block by string offsets. Each pass moves past the next two "&lt;td align"
    ''' occurrences and the following "&gt;", then takes the text up to "&lt;/td&gt;" as one PID.
    ''' Duplicates within the page are skipped. The loop ends when no "&lt;/td&gt;" remains, or
    ''' through the Catch when an offset runs past the end; the PIDs gathered so far are returned
    ''' either way.
    ''' </summary>
    Private Function GetPids(Data As String) As List(Of String)
        Dim PidList As New List(Of String)

        Try
            Dim intRecordNum As Integer = 0
            intRecordNum = Data.Substring(intRecordNum).IndexOf("<tr onmouseover")
            ' A match at offset 0 counts as not found, so the block must not begin with the row
            ' marker.
            Do While intRecordNum > 0
                intRecordNum += Data.Substring(intRecordNum).IndexOf("<td align") + 1
                intRecordNum += Data.Substring(intRecordNum).IndexOf("<td align") + 1
                intRecordNum += (Data.Substring(intRecordNum + 1).IndexOf(">")) + 2
                Dim intLength As Integer = Data.Substring(intRecordNum).IndexOf("</td>")
                If intLength > -1 Then
                    Dim PidData As String = Data.Substring(intRecordNum, intLength)
                    Dim FixedData As String = FixPidData(PidData)
                    If Not PidList.Contains(FixedData) Then
                        PidList.Add(FixedData)
                    End If
                Else
                    intRecordNum = 0
                End If
            Loop
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return PidList
    End Function

    ''' <summary>
    ''' Copies the search box's value into g_SearchedName in lower case, trimmed and HTML-decoded.
    ''' The +7 skips `value="`, so `value="X &amp;amp; Y"` yields "x &amp; y".
    ''' </summary>
    Private Sub GetSearchedName()
        Try
            Dim StartIndex As Integer = m_Data.IndexOf("<input name=""ctl00$cphMain$txtCredit""")
            Dim SearchedIndex As Integer = m_Data.Substring(StartIndex).IndexOf("value=")
            Dim StartNameIndex As Integer = StartIndex + SearchedIndex + 7
            Dim EndNameIndex As Integer = m_Data.Substring(StartNameIndex).IndexOf(ControlChars.Quote)
            g_SearchedName = HttpUtility.HtmlDecode(m_Data.Substring(StartNameIndex, EndNameIndex).ToLower.Trim)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub Restart()
        webView.Source = New Uri("https://www.invelos.com")
        webView.Source = New Uri("https://www.invelos.com/Database.aspx?task=credits")
    End Sub

    ''' <summary>
    ''' Re-enables the browser before raising ScrapeDone, so handlers see the control usable again.
    ''' </summary>
    Private Sub ScrapeFinished(Data As List(Of String))
        webView.IsEnabled = True
        RaiseEvent ScrapeDone(Data)
    End Sub

#End Region

#End Region 'Subs

#Region "Functions"

    ''' <summary>
    ''' ExecuteScriptAsync returns the script result as JSON, so the HTML arrives as a quoted JSON
    ''' string and is deserialized back to plain text. "null" and every exception produce
    ''' String.Empty, which callers treat as a failed read.
    ''' </summary>
    Private Async Function GetContent() As Task(Of String)
        Dim strResult As String = String.Empty
        Try
            Dim jsonString As String = String.Empty
            jsonString = Await webView.CoreWebView2.ExecuteScriptAsync("document.body.outerHTML")
            If jsonString IsNot Nothing AndAlso jsonString <> String.Empty AndAlso jsonString <> "null" Then
                strResult = JsonConvert.DeserializeObject(jsonString).ToString()
            End If
        Catch
        End Try
        Return strResult
    End Function

#End Region 'Functions

#Region "Tasks"

    ''' <summary>
    ''' Call PageNum $(PageNum) in invelos. This prepares data for call to
    ''' GetContent();
    ''' </summary>
    ''' <param name="PageNum"></param>
    ''' <returns></returns>
    Private Async Function GetPage(PageNum As Integer) As Task
        ' Runs the page's postback for the credit-profile grid with argument "Page$N". It returns
        ' when the script has run, before the new page has loaded.
        Await webView.CoreWebView2.ExecuteScriptAsync(String.Format("__doPostBack('ctl00$cphMain$gvCreditProfiles','Page${0}')", PageNum))
    End Function

#End Region 'Tasks

    Public Async Sub SearchCLT(SearchName As String)
        ' Serializing the name as JSON turns it into a valid script string literal with quotes
        ' escaped; a Nothing name is sent as an empty string.
        Await webView.CoreWebView2.ExecuteScriptAsync("document.getElementsByName('ctl00$cphMain$txtCredit')[0].value = " & JsonConvert.SerializeObject(If(SearchName, String.Empty)) & ";")
        ' Clicking search submits the form, and the resulting navigation raises
        ' NavigationCompleted, which starts the scrape.
        Await webView.CoreWebView2.ExecuteScriptAsync("document.getElementsByName('ctl00$cphMain$btnCreditSearch')[0].click();")
    End Sub

#Region "webView"

    Private Async Sub webView_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles webView.NavigationCompleted
        Try
            webView.CoreWebView2.Settings.IsGeneralAutofillEnabled = Not clsSettings.SupressNameSuggestions

            m_Sleep = clsSettings.ScrapeDelay

            m_Data = Await GetContent()
            ' Empty reads and login pages are ignored, so nothing starts until a credit results
            ' page has been loaded.
            If m_Data = String.Empty OrElse m_Data.Contains("If you already have an account") OrElse m_Data.Contains("Returning User") Then
                Return
            End If
            If m_Data.Contains("is credited in the following") Then
                webView.IsEnabled = False
                m_AbortCalled = False
                btnAbort.Visibility = Windows.Visibility.Visible
                m_PageNum = 1
                m_AllPids.Clear()
                GetSearchedName()
                g_StartTime = Now
                NumPages = GetNumPages()
                Dim StartIndex As Integer = m_Data.IndexOf(cCreditsStart)
                Select Case NumPages
                    Case 0
                    Case 1
                        Dim EndIndex As Integer = m_Data.Substring(StartIndex).IndexOf(cTableEnd)
                        Dim Data As String = m_Data.Substring(StartIndex, EndIndex)
                        Dim PidList As List(Of String) = GetPids(Data)
                        m_OldPids = String.Empty
                        btnAbort.Visibility = Windows.Visibility.Collapsed
                        ScrapeFinished(PidList)
                    Case Else
                        ' m_Data still holds page 1 as read above, and the first worker completion
                        ' parses it before requesting page 2.
                        Await GetPage(1)

                        m_bgw.RunWorkerAsync()

                End Select
                ' With zero titles the Select does nothing, and subscribers receive Nothing rather
                ' than an empty list.
                If NumPages = 0 Then ScrapeFinished(Nothing)

            ElseIf m_Data.Contains("Enter the credited name exactly") Then

            End If
        Catch ex As Exception
            clsError.ShowError(ex)
            ' A scrape that had started ends as an abort does, so the browser is enabled again.
            If Not webView.IsEnabled Then
                btnAbort.Visibility = Windows.Visibility.Collapsed
                m_OldPids = String.Empty
                ScrapeFinished(New List(Of String))
            End If
        End Try
    End Sub

#End Region 'webView

End Class
