''' <summary>
''' Contract for a browser window: the usual form calls, awaitable WebView2 initialisation,
''' registering a named object for scripts, logout and a closed flag.
''' </summary>
Public Interface IBrowserForm
  Event Closing(s As Object, e As System.ComponentModel.CancelEventArgs)
  Sub Close()
  Sub Show()
  Sub Activate()
  Property WindowState As System.Windows.Forms.FormWindowState
  Function InitialiseWebView2() As System.Threading.Tasks.Task
  Sub SetInJavaScriptRepo(name As String,functionsObject as Object)
  Sub Logout()
  Property SwitchingMode As Boolean
  ReadOnly Property IsClosed As Boolean
End Interface
