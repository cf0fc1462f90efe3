Imports System.Windows

Module clsError
    Friend Sub ShowError(ex As Exception)
        Dim win As New winError(ex)
        ' Modal, so the caller waits until the user closes the error window.
        win.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shows the message in the same error window. A worker task cannot create a window, so it is
    ''' shown on the application's UI thread, and the caller waits until it is closed.
    ''' </summary>
    Friend Sub ShowError(message As String)
        Application.Current.Dispatcher.Invoke(Sub() ShowError(New Exception(message)))
    End Sub
End Module
