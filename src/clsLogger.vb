Imports System.IO

Public Class clsLogger

	Private Shared m_Writer As StreamWriter
	Private Shared m_LogPath As String
	Private Shared ReadOnly m_Lock As New Object

	''' <summary>
	''' Starts a new log file at LogPath, closing the one still open.
	''' </summary>
	Public Shared Sub InitLog(LogPath As String)
		SyncLock m_Lock
			CloseLog()
			m_LogPath = LogPath
			m_Writer = New StreamWriter(LogPath, False) With {.AutoFlush = True}
		End SyncLock
	End Sub

	''' <summary>
	''' Writes one line. ucLookup logs from its worker task, so the writes are locked.
	''' </summary>
	Public Shared Sub Log(Text As String)
		SyncLock m_Lock
			If m_Writer IsNot Nothing Then m_Writer.WriteLine(Text)
		End SyncLock
	End Sub

	Public Shared Sub CloseLog()
		SyncLock m_Lock
			If m_Writer IsNot Nothing Then m_Writer.Close()
			m_Writer = Nothing
		End SyncLock
	End Sub

	''' <summary>
	''' Opens the last log file in the system's viewer.
	''' </summary>
	Public Shared Sub OpenLogFile()
		If m_LogPath IsNot Nothing AndAlso File.Exists(m_LogPath) Then Process.Start(m_LogPath)
	End Sub

End Class
