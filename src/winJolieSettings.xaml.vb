' Dialog that loads the saved settings into its controls when it loads, validates them and writes
' them back on OK, and closes with a false result on Cancel. The download combo is filled by
' pinging the server through clsJolie. When the reported version is not 0.0, the dialog asks the
' server for its custom collections as XML and lists them after three fixed names. The exclusion
' text box and TV checkbox follow the exclusion checkbox, from the saved value at load and from
' the box on each click. Each handler passes its exceptions to clsError.ShowError instead of
' letting them propagate.
Imports System.Xml
Imports System.Net
Imports System.Windows

Public Class winJolieSettings

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.DialogResult = False

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Try
            Dim listErrors As New List(Of String)
            Dim ipA As IPAddress = Nothing

            ' All three checks run before anything is saved, so every problem is reported at once
            ' and no setting changes unless the list stays empty.
            If Not IPAddress.TryParse(txtIpAddress.Text, ipA) Then
                listErrors.Add("Invalid IP Address")
            End If

            ' IsNumeric also accepts decimals such as "12.5", which CInt below rounds to 12.
            If Not IsNumeric(txtPortNum.Text) Then
                listErrors.Add("Port number must be numeric")
            End If

            If Not IsNumeric(txtScrapeDelay.Text) Then
                listErrors.Add("Scrape delay must be numeric")
            End If

            If listErrors.Count = 0 Then

                clsSettings.IpAddress = txtIpAddress.Text
                clsSettings.PortNum = CInt(txtPortNum.Text)
                clsSettings.UseHttpJolie = chkUseJolie.IsChecked.Value
                clsSettings.UseLocalIP = chkUseLocalIP.IsChecked.Value
                clsSettings.ScrapeDelay = CInt(txtScrapeDelay.Text)
                clsSettings.IgnoreProdYear = chkIgnoreProdYear.IsChecked.Value
                clsSettings.SupressNameSuggestions = chkSupress.IsChecked.Value
                clsSettings.HasExclusions = chkExclude.IsChecked.Value
                clsSettings.Exclusions = txtExclude.Text
                clsSettings.ExcludeOnlyGenreTV = chkTelevison.IsChecked.Value

                ' With no selection, for instance when the server gave no collections, the
                ' previously stored download collection is kept.
                If cboDownload.SelectedValue IsNot Nothing Then
                    clsSettings.DownloadCollection = CStr(cboDownload.SelectedValue)
                End If

                ' A true DialogResult closes a dialog opened with ShowDialog and returns True to
                ' its caller.
                Me.DialogResult = True

            Else
                ' For example, a bad IP and a bad port give "Error: Invalid IP Address, Port
                ' number must be numeric", and the dialog stays open for correction.
                MessageBox.Show(String.Format("Error: {0}", String.Join(", ", listErrors.ToArray)))
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub winJolieSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            chkUseJolie.IsChecked = clsSettings.UseHttpJolie
            chkUseLocalIP.IsChecked = clsSettings.UseLocalIP
            txtIpAddress.Text = clsSettings.IpAddress
            txtPortNum.Text = CStr(clsSettings.PortNum)

            ' With local IP ticked, the stored address in the box is replaced by GetIpAddress, so
            ' that address is what OK saves.
            If chkUseLocalIP.IsChecked.GetValueOrDefault Then
                txtIpAddress.Text = clsSettings.GetIpAddress
            End If

            txtScrapeDelay.Text = clsSettings.ScrapeDelay.ToString
            chkIgnoreProdYear.IsChecked = clsSettings.IgnoreProdYear
            chkSupress.IsChecked = clsSettings.SupressNameSuggestions
            chkExclude.IsChecked = clsSettings.HasExclusions
            txtExclude.Text = clsSettings.Exclusions
            txtExclude.IsEnabled = clsSettings.HasExclusions
            chkTelevison.IsChecked = clsSettings.ExcludeOnlyGenreTV
            chkTelevison.IsEnabled = clsSettings.HasExclusions

            ' Filled last, so a server failure is reported only after every other field already
            ' shows its stored value.
            PopulateDownloadCombo()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only ticking is handled; unticking leaves the local address in the box.
    ''' </summary>
    Private Sub chkUseLocalIP_Checked(sender As Object, e As RoutedEventArgs) Handles chkUseLocalIP.Checked
        txtIpAddress.Text = clsSettings.GetIpAddress
    End Sub

    Private Sub PopulateDownloadCombo()

        Try
            ' A 0.0 version is taken to mean no server, and the combo is left empty.
            Dim version As Version = clsJolie.Ping
            If version <> New Version(0, 0) Then

                Dim listCustomCollectionNames As New List(Of String)

                Dim result As TCPResult = clsJolie.GetResult("?cmd=""getdata""&item=""customcollections""")

                Dim xmlDoc As New XmlDocument
                xmlDoc.LoadXml(result.RawData)

                Dim xmlNodeList As XmlNodeList = xmlDoc.SelectNodes("CustomCollections/Collection")

                With listCustomCollectionNames
                    ' The three built-in names always come first, followed by the server's custom
                    ' collections in document order.
                    .Add("Owned")
                    .Add("Ordered")
                    .Add("Wishlist")
                    For Each xmlNode As XmlNode In xmlNodeList
                        .Add(xmlNode.InnerText)
                    Next
                End With

                ' The loop index matches the combo position because items are added in list order.
                ' If names repeat, the last matching one ends up selected.
                For count As Integer = 0 To listCustomCollectionNames.Count - 1
                    Dim str As String = listCustomCollectionNames.Item(count)
                    cboDownload.Items.Add(str)
                    If str = clsSettings.DownloadCollection Then
                        cboDownload.SelectedIndex = count
                    End If
                Next

            End If


        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub chkExclude_Click(sender As Object, e As RoutedEventArgs) Handles chkExclude.Click

        Try
            ' Mirrors what Loaded does from the saved HasExclusions value, but using the box's
            ' current state.
            txtExclude.IsEnabled = chkExclude.IsChecked.Value
            chkTelevison.IsEnabled = chkExclude.IsChecked.Value

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try


    End Sub

End Class
