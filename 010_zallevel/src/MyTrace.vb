''' <summary>
''' Holds the shared trace sources and the file log listener used across the program, so every
''' caller logs through the same objects. Each field is created once, when the class is first used.
''' Most sources are named after the full type name of the class they serve, and one is named
''' "Main". LogFilePath reports the FullLogFileName of the "FileLog" listener.
''' </summary>
Public Class MyTrace

	Public Shared Function ClinicalUIInteractionManager() As TraceSource
		Return _clinicalUIInteractionManager
	End Function

	Public Shared Function FileLog() As Logging.FileLogTraceListener
		Return _fileLog
	End Function

	Public Shared Function LogFilePath() As String
		Return _fileLog.FullLogFileName
	End Function

	Public Shared Function HostScript() As TraceSource
		Return _hostScript
	End Function

	Public Shared Function HttpFileServer() As TraceSource
		Return _httpFileServer
	End Function

	Public Shared Function Main() As TraceSource
		Return _main
	End Function

	Public Shared Function NotificationManager() As TraceSource
		Return _notificationManager
	End Function

	Private Shared _clinicalUIInteractionManager As New TraceSource(GetType(ClinicalUIInteractionManager).FullName)
	Private Shared _fileLog As New Logging.FileLogTraceListener("FileLog")
	Private Shared _hostScript As New TraceSource(GetType(HostScript).FullName)
	Private Shared _httpFileServer As New TraceSource(GetType(HttpFileServer).FullName)
	Private Shared _main As New TraceSource("Main")
	Private Shared _notificationManager As New TraceSource(GetType(NotificationManager).FullName)
End Class
