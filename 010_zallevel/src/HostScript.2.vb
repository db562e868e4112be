''' <summary>
''' Forwards notification-manager setup and teardown to Current, an IHostScriptRoot implementation
''' created as a HostScriptv22 along with each HostScript. GetInstance creates one shared instance
''' on first call and then keeps returning it. InitialiseClinicalUIInteractionManager sets
''' Current.ClinicalSystem and calls UnpinAll before raising ClinicalSystemChanged, so handlers
''' already see the new system.
''' </summary>
Public Class HostScript
	Implements IHostScript

	Public Event ClinicalSystemChanged As IHostScript.ClinicalSystemChangedEventHandler Implements IHostScript.ClinicalSystemChanged

	Public ReadOnly Property Current As IHostScriptRoot Implements IHostScript.Current
		Get
			Return _Current
		End Get
	End Property

	Public Sub InitialiseClinicalUIInteractionManager(obj As IClinicalUIInteractionManager) Implements IHostScript.InitialiseClinicalUIInteractionManager
		With Me.Current
			.ClinicalSystem = obj
			.UnpinAll()
			RaiseEvent ClinicalSystemChanged(Me, EventArgs.Empty)
		End With
	End Sub

	Public Sub InitialiseNotificationManager(ByVal notifier As NotifyIcon, ByVal webBrowserCtrl As Microsoft.Web.WebView2.WinForms.WebView2)
		Me.Current.InitialiseNotificationManager(notifier, webBrowserCtrl)
	End Sub

	Public Sub KillNotificationManager()
		Me.Current.KillNotificationManager()
	End Sub

	Public Sub New()
	End Sub

	Public Shared Function GetInstance() As HostScript
		If _instance Is Nothing Then
			_instance = New HostScript
		End If
		Return _instance
	End Function

	Private Shared _instance As HostScript

	Private _Current As IHostScriptRoot = New HostScriptv22

End Class
