Imports System.Windows

Module clsError
    Friend Sub ShowError(ex As Exception)
        Dim win As New winError(ex)
        ' Modal, so the caller waits until the user closes the error window.
        win.ShowDialog()
    End Sub
End Module
