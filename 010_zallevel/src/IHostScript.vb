''' <summary>
''' Declares the script host's root, which holds the clinical system reference, unpins items, and
''' starts or stops notifications for a tray icon and a WebView2 control.
''' </summary>
Public Interface IHostScriptRoot
  Property ClinicalSystem As IClinicalUIInteractionManager
  Sub UnpinAll()
  Sub InitialiseNotificationManager(notifier As System.Windows.Forms.NotifyIcon, webBrowserCtrl As Microsoft.Web.WebView2.WinForms.WebView2)
  Sub KillNotificationManager()
End Interface

''' <summary>
''' Gives access to the current root, takes a clinical manager to initialise, and raises an event
''' when the clinical system changes.
''' </summary>
Public Interface IHostScript
  ReadOnly Property Current As IHostScriptRoot
  Sub InitialiseClinicalUIInteractionManager(obj As IClinicalUIInteractionManager)

  Event ClinicalSystemChanged(ByVal s As Object, ByVal e As EventArgs)
End Interface
