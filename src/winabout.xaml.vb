Imports System.IO
Imports System.Web
Imports System.Windows
Imports System.Diagnostics
Imports System.Reflection.Assembly
Imports System.Windows.Navigation

Partial Public Class winAbout
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
    Private Sub hlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs) Handles hlink.RequestNavigate
        Try
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
            ' Marking it handled stops the window from navigating to the link itself.
            e.Handled = True
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' The date shown beside the version is the executable file's last write time.
            Dim dt As DateTime = New FileInfo(Reflection.Assembly.GetExecutingAssembly().Location).LastWriteTime

            txtProgram.Text = My.Application.Info.ProductName
            With My.Application.Info.Version
                txtVersion.Text = $"Version {.Major}.{.Minor}.{.Build} {dt.ToShortDateString()}"
            End With
            txtCopyright.Text = My.Application.Info.Copyright
            Dim strNewVer As String = clsUpdate.CheckUpdate()
            ' An empty result from CheckUpdate means there is no newer version, so the
            ' current-version border is shown.
            If strNewVer = String.Empty Then
                brdCurrent.Visibility = Visibility.Visible
            Else
                brdNewVersion.Visibility = Visibility.Visible
                txtNewVer.Text = $"Version {strNewVer} is available."
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
End Class
