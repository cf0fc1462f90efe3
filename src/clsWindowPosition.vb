Imports Microsoft.Win32
Imports System.Windows

Public Class clsWindowPosition

	Private Shared rk As RegistryKey

	Public Shared Sub SetWindowPos(Win As Window)

		Try
			' The key is opened before the Shift check and kept, because SaveWindowPos writes
			' through it. Holding Shift skips only the restore.
			rk = Registry.CurrentUser.CreateSubKey($"Software\Sample Author\{My.Application.Info.ProductName}", True)

			If My.Computer.Keyboard.ShiftKeyDown Then Return
			If rk Is Nothing Then Return

			' The default -1 means nothing has been saved yet.
			Dim State As WindowState = CInt(rk.GetValue("State", -1))
			If State <= -1 Then Return

			Win.WindowState = State
			Win.Top = CDbl(rk.GetValue("Top"))
			Win.Left = CDbl(rk.GetValue("Left"))
			Win.Height = CDbl(rk.GetValue("Height"))
			Win.Width = CDbl(rk.GetValue("Width"))
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	'-----------------------------------------------------------------------------------

	Public Shared Sub SaveWindowPos(Win As Window)

		Try
			' DWord values are 32-bit integers, so fractional sizes and positions are not kept. A
			' minimized window is saved as normal, so the next start does not open out of sight.
			rk.SetValue("State", If(Win.WindowState = WindowState.Minimized, WindowState.Normal, Win.WindowState), RegistryValueKind.DWord)
			rk.SetValue("Left", Win.Left, RegistryValueKind.DWord)
			rk.SetValue("Top", Win.Top, RegistryValueKind.DWord)
			rk.SetValue("Height", Win.Height, RegistryValueKind.DWord)
			rk.SetValue("Width", Win.Width, RegistryValueKind.DWord)
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

End Class
