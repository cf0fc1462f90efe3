Imports System.Windows

Module clsError
    ''' <summary>
    ''' A worker task cannot create a window, so the error window is shown on the application's UI
    ''' thread. It is modal, so the caller waits until the user closes it.
    ''' </summary>
    Friend Sub ShowError(ex As Exception)
        Application.Current.Dispatcher.Invoke(Sub() Call New winError(ex).ShowDialog())
    End Sub

    ''' <summary>
    ''' Shows the message in the same error window.
    ''' </summary>
    Friend Sub ShowError(message As String)
        ShowError(New Exception(message))
    End Sub
End Module
