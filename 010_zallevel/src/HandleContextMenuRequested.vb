' Adds a separator and a "System Status" command to the WebView2 context menu it is attached to.
' Choosing the command opens a status web page.
Imports Microsoft.Web.WebView2.Core

Public Class HandleContextMenuRequested
    Public Shared Sub Handle(s As Object, args As CoreWebView2ContextMenuRequestedEventArgs)
        ' The sender must be the CoreWebView2 that raised the event, because its environment
        ' creates the items.
        Dim core_view = CType(s, CoreWebView2)
        Dim close_button As String = "System Status"
        Dim close_status As CoreWebView2ContextMenuItem = core_view.Environment.CreateContextMenuItem(close_button, Nothing, CoreWebView2ContextMenuItemKind.Command)
        AddHandler close_status.CustomItemSelected, Sub()
                                                        Process.Start("https://status.example/")
                                                    End Sub
        Dim dev_separator As CoreWebView2ContextMenuItem = core_view.Environment.CreateContextMenuItem("", Nothing, CoreWebView2ContextMenuItemKind.Separator)
        ' The separator is added first so it sits between the default items and the new command.
        args.MenuItems.Add(dev_separator)
        args.MenuItems.Add(close_status)

    End Sub
End Class
