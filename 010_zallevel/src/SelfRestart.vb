''' <summary>
''' Starts a new copy of the running executable with "-restart" and then ends the current process
''' with exit code 1. Flags for restart-after-upgrade and dev aids are read from configuration in
''' InitialiseProperties and passed on as switches. Any navigateTo Uri is appended last, quoted,
''' using its original string.
''' </summary>
Public Class SelfRestart

	Public Property navigateTo As Uri

	Public Property devAids As Boolean
	Public Property restartAfterUpgrade As Boolean

	Public Sub InitialiseProperties()
		Me._devAids = configuration.application.GetInstance.DevAids
		Me._restartAfterUpgrade = configuration.cmdLineSwitch.RestartedAfterUpgrade.GetValueOrDefault
	End Sub

	Public Sub New()
		Me.InitialiseProperties()
	End Sub

	Public Sub New(ByVal navigateTo As Uri)
		Me.InitialiseProperties()
		Me._navigateTo = navigateTo
	End Sub

	Public Sub RestartMe()
		Dim psi As New ProcessStartInfo(Process.GetCurrentProcess.MainModule.FileName)
		With psi
			.Arguments &= "-restart"

			If Me._restartAfterUpgrade Then
				.Arguments &= " -restartedafterupdate"
			End If
			If Me._devAids Then
				.Arguments &= " -devaids"
			End If
			If Me.navigateTo IsNot Nothing Then
				.Arguments &= " """ & Me.navigateTo.OriginalString & """"
			End If
		End With

		MyTrace.Main.TraceEvent(TraceEventType.Information, 0, "Launch {0} with arguments {1}", psi.FileName, psi.Arguments)
		Process.Start(psi)

		Environment.Exit(1)
	End Sub
End Class
