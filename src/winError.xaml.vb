' Shows an exception's details in a modal window where the user can close it or open a mail
' message carrying them. The constructor stores the exception and the Loaded handler fills the
' fields from it. The email handler then reads those fields back instead of the exception.
Imports System.Windows
Imports System.Text

Public Class winError
    Private m_Ex As Exception
    Public Sub New(ex As Exception)
        InitializeComponent()
        m_Ex = ex
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
    Private Sub winError_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        With My.Application.Info
            txtProgram.Text = .ProductName
            txtVersion.Text = $"{.Version.Major}.{.Version.Minor}.{.Version.Build}"
        End With
        txtTime.Text = Now.ToShortDateString() + " " + Now.ToLongTimeString()
        txtOS.Text = My.Computer.Info.OSFullName

        txtError.Text = FilterErrorText(m_Ex.ToString())

    End Sub
    ''' <summary>
    ''' Keeps the first segment, which is the message line, and each later segment containing
    ''' ".vb:", which are the stack frames with source locations. Later segments still begin with a
    ''' line feed, so the result keeps its line breaks.
    ''' </summary>
    Private Function FilterErrorText(ErrorText As String) As String
        Dim sa() As String = ErrorText.Split(vbCr)
        Dim sb As StringBuilder = New StringBuilder()

        sb.Append(sa(0))
        For Each s As String In sa
            If s.Contains(".vb:") Then
                sb.Append(s)
            End If
        Next

        Return sb.ToString

    End Function

    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click
        Try
            Dim mailto As String = "support@turboclt.example"
            Dim subject As String = $"Error in {txtProgram.Text}"
            ' A mailto subject and body must be URL-encoded, which writes line breaks as %0D%0A. The
            ' error text was split on carriage returns, so only its line feeds are left.
            Dim Body As String = $"{txtProgram.Text} ver. {txtVersion.Text}{vbCrLf}Time: {txtTime.Text}{vbCrLf}OS: {txtOS.Text}{vbCrLf}{vbCrLf}{txtError.Text.Replace(vbLf, vbCrLf)}"
            Process.Start($"mailto:{mailto}?subject={Uri.EscapeDataString(subject)}&body={Uri.EscapeDataString(Body)}")
        Catch ex As Exception
            MessageBox.Show("Unable to create email")
        Finally
            ' Runs whether or not the mail client opened, so the window closes either way.
            Close()
        End Try
    End Sub


End Class
