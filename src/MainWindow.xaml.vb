' Main window of a WPF tool that drives a three-stage pipeline of child controls: Scraper collects
' a list of PIDs, Lookup resolves them, and Analyzer shows the results, each stage raising an
' event that this window handles to hide one control and show the next. Only one of the three is
' meant to be visible at a time, and the single progress bar pbar is shared by the scraping and
' lookup stages. Startup and the Settings menu both ping HTTPJolie and refuse versions below
' MinJolieVersion. Closing saves settings and window position and removes temp files.
Imports System.Windows
Imports System.IO

Public Class MainWindow
    ''' <summary>
    ''' Parsed with New Version, so it must stay a valid version string; comparison is per numeric
    ''' part, so for example 1.7 counts as older than 1.61 because 7 is less than 61.
    ''' </summary>
    Private Const MinJolieVersion As String = "1.61"
    ''' <summary>
    ''' The help file is expected beside the executable; its existence is checked at load to enable
    ''' the menu and again on each click.
    ''' </summary>
    Dim m_helpfile As String = Path.Combine(My.Application.Info.DirectoryPath, "TurboCLT.chm")

    ''' <summary>
    ''' Analysis finished: control returns to a restarted Scraper. Save is disabled while the
    ''' analyzer is hidden, and Go Results is enabled so the user can switch back to these results.
    ''' </summary>
    Private Sub Analyzer_AnalyzerDone() Handles Analyzer.AnalyzerDone
        Try
            Analyzer.Visibility = Visibility.Hidden
            Scraper.Visibility = Visibility.Visible
            mnuSave.IsEnabled = False
            mnuGoResults.IsEnabled = True
            pbar.Visibility = Visibility.Visible
            Scraper.Restart()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a fresh search for a name chosen in the analyzer, going straight to the scraper
    ''' without restarting it.
    ''' </summary>
    Private Sub Analyzer_SearchName(Name As String) Handles Analyzer.SearchName
        mnuGoResults.IsEnabled = True
        Analyzer.Visibility = Visibility.Hidden
        Scraper.Visibility = Visibility.Visible
        pbar.Visibility = Visibility.Visible
        Scraper.SearchCLT(Name)
    End Sub

    ''' <summary>
    ''' Cancelled is tri-state: Nothing means the lookup failed, True means it was aborted, False
    ''' means it completed. Both abort cases return to a restarted Scraper, and only completion
    ''' shows the Analyzer; the log is closed in all three cases.
    ''' </summary>
    Private Sub Lookup_LookupDone(Cancelled As Boolean?) Handles Lookup.LookupDone
        Try
            pbar.Value = 0
            If Cancelled Is Nothing Then
                Lookup.Visibility = Visibility.Hidden
                Scraper.Visibility = Visibility.Visible
                MessageBox.Show("Lookup aborted due to error.", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Scraper.Restart()
            ElseIf Cancelled = True Then
                Lookup.Visibility = Visibility.Hidden
                Scraper.Visibility = Visibility.Visible
                MessageBox.Show("Lookup aborted.", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Scraper.Restart()
            Else
                Lookup.Visibility = Visibility.Hidden
                Analyzer.Visibility = Visibility.Visible
                mnuSave.IsEnabled = True
                pbar.Visibility = Visibility.Hidden
                ' Analysis uses the shared g_SearchedName rather than anything passed by the
                ' lookup event.
                Analyzer.Analyze(g_SearchedName)
            End If
            clsLogger.CloseLog()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub Lookup_UpdateProgress(Progress As Integer, Maximum As Integer) Handles Lookup.UpdateProgress
        Try
            ' Maximum is reassigned only when the reported total differs.
            If pbar.Maximum <> Maximum Then pbar.Maximum = Maximum
            pbar.Value = Progress

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Settings and position are saved before temp files are deleted, so a failed delete still
    ''' leaves them stored. The pattern TurboCLT*.tmp does not match TurboCLT.log, so the log file
    ''' is not removed here.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            clsSettings.Save()
            clsWindowPosition.SaveWindowPos(Me)
            'delete all temp files
            For Each tempfile As String In Directory.GetFiles(Path.GetTempPath, "TurboCLT*.tmp")
                File.Delete(tempfile)
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' If the ping returns 0.0 the window stays open, but the Scraper is not shown and the log is
    ''' not started; only a version at or above MinJolieVersion reaches that branch.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            clsSettings.Load()
            clsWindowPosition.SetWindowPos(Me)
            Analyzer.InitializeDatatable()
            g_DataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PellaRa\TurboCLT")
            If Not Directory.Exists(g_DataPath) Then Directory.CreateDirectory(g_DataPath)
            If File.Exists(m_helpfile) Then mnuHelp.IsEnabled = True
            Dim jversion As Version = clsJolie.Ping
            If jversion = New Version(0, 0) Then
                MessageBox.Show("No connection to HTTPJolie." & vbCrLf & "If you have HTTPJolie, check the Options/Settings.", My.Application.Info.ProductName)
            ElseIf jversion < New Version(MinJolieVersion) Then
                MessageBox.Show($"You need HTTPJolie version {MinJolieVersion} or later!", My.Application.Info.ProductName)
                ' Closing from here still raises Closing, so settings and window position are
                ' saved.
                Me.Close()
            Else
                Scraper.Visibility = Visibility.Visible
                clsLogger.InitLog(Path.Combine(Path.GetTempPath, "TurboCLT.log"))
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub MainWindow_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            ' Handled in the tunnelling PreviewKeyDown at window level, so Ctrl+L reaches here
            ' before any focused child control can handle the key.
            If My.Computer.Keyboard.CtrlKeyDown AndAlso (e.Key = Input.Key.L) Then clsLogger.OpenLogFile()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Try
            Dim aboutwin As New winAbout
            aboutwin.ShowDialog()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only swaps visibility, so the Scraper's state is kept for when it is shown again.
    ''' </summary>
    Private Sub mnuGoResults_Click(sender As Object, e As RoutedEventArgs) Handles mnuGoResults.Click
        Scraper.Visibility = Visibility.Hidden
        Analyzer.Visibility = Visibility.Visible
    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click
        Try
            If File.Exists(m_helpfile) Then
                System.Diagnostics.Process.Start(m_helpfile)
            Else
                MessageBox.Show("No help file available.", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Hides both earlier stages and the progress bar before the Analyzer loads saved results, and
    ''' enables Save for them.
    ''' </summary>
    Private Sub mnuLoad_Click(sender As Object, e As RoutedEventArgs) Handles mnuLoad.Click
        Try
            Scraper.Visibility = Visibility.Hidden
            Lookup.Visibility = Visibility.Hidden
            Analyzer.Visibility = Visibility.Visible
            mnuSave.IsEnabled = True
            pbar.Visibility = Visibility.Hidden
            Analyzer.Load()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Try
            ' The old value is kept so the analyzer is rescanned only when this setting actually
            ' changed in the dialog.
            Dim prevIgnoreProdYear As Boolean = clsSettings.IgnoreProdYear
            Dim setwin As New winJolieSettings
            setwin.ShowDialog()
            ' Pinged again because the dialog may have changed the connection; unlike at startup,
            ' a failed ping leaves the panels as they are.
            Dim jversion As Version = clsJolie.Ping
            If jversion = New Version(0, 0) Then
                MessageBox.Show("No connection to HTTPJolie.", My.Application.Info.ProductName)
            ElseIf jversion < New Version(MinJolieVersion) Then
                MessageBox.Show($"You need HTTPJolie version {MinJolieVersion} or later!", My.Application.Info.ProductName)
                Me.Close()
            End If
            If clsSettings.IgnoreProdYear <> prevIgnoreProdYear Then Analyzer.ReScan()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuTopmost_Click(sender As Object, e As RoutedEventArgs) Handles mnuTopmost.Click
        Me.Topmost = Not Me.Topmost
    End Sub

    Private Sub Scraper_ScrapeDone(PidList As List(Of String)) Handles Scraper.ScrapeDone
        'All hits read or search aborted
        Try
            ' Nothing returns silently, while an empty list is treated as an abort and restarts
            ' the scraper.
            If PidList Is Nothing Then Exit Sub
            If PidList.Count = 0 Then
                MessageBox.Show("Scraping aborted!", My.Application.Info.ProductName,
                                 MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Scraper.Restart()
                pbar.Value = 0
            Else
                'Start lookup of PIDs
                pbar.Value = 0
                Scraper.Visibility = Visibility.Hidden
                Lookup.Visibility = Visibility.Visible
                Lookup.Lookup(PidList)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try


    End Sub

    Private Sub Scraper_UpdateProgress(Progress As Integer) Handles Scraper.UpdateProgress
        Try
            ' The first page's report sets the bar's range, so with NumPages = 5 the values run
            ' from 1 to 5 against a maximum of 5.
            If Progress = 1 Then pbar.Maximum = Scraper.NumPages
            pbar.Value = Progress

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try


    End Sub

    Private Sub mnuSave_Click(sender As Object, e As RoutedEventArgs) Handles mnuSave.Click
        Analyzer.Save()
    End Sub

    Private Sub mnuShowImages_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowImages.Click
        ' The Analyzer's image display follows the menu item's checked state.
        Analyzer.ShowImages = mnuShowImages.IsChecked
    End Sub

End Class
