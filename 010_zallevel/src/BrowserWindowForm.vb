' Shows a web page in a WebView2 control on a form whose title is the given caption. The
' constructor starts browser setup without awaiting it, so it returns before the page loads. Setup
' uses a per-user data folder, loads the URL, exposes the HostScript instance to page script, adds
' the custom context menu, and closes the form when the page asks to close its window.
Imports Microsoft.Web.WebView2.Core

Public Class BrowserWindowForm
    Public Sub New(url As String, caption As String)
        ' This call is required by the designer.
        InitializeComponent()

        InitialiseBrowser(url)
        Me.Text = caption

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Async Sub InitialiseBrowser(url As String)
        Dim userDataFolder As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evvovel Desktop Client", "WebView2UserData")
        Dim env As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, userDataFolder, Nothing)
        Await webView.EnsureCoreWebView2Async(env)

        ' CoreWebView2 exists only after EnsureCoreWebView2Async completes, so every step from
        ' here on depends on the awaits above.
        webView.Source = New UriBuilder(url).Uri
        Dim script = HostScript.GetInstance()
        webView.CoreWebView2.AddHostObjectToScript("zallevelFunctions", script.Current)
        AddHandler webView.CoreWebView2.ContextMenuRequested, AddressOf HandleContextMenuRequested.Handle
        AddHandler webView.CoreWebView2.WindowCloseRequested, AddressOf CloseWindow

    End Sub
    Private Sub CloseWindow()
        Me.Close()
    End Sub
End Class
