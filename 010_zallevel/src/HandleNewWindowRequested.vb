Imports Microsoft.Web.WebView2.Core

Public Class HandleNewWindowRequested
    Private Shared Sub AddSizeAndPosition(ByRef window As Form, windowInfo As CoreWebView2WindowFeatures)
        If windowInfo.Height > 0 Then
            window.Height = CInt(windowInfo.Height)
        End If
        If windowInfo.Width > 0 Then
            window.Width = CInt(windowInfo.Width)
        End If
        If windowInfo.Top > 0 Then
            window.Top = CInt(windowInfo.Top)
        End If
        If windowInfo.Left > 0 Then
            window.Left = CInt(windowInfo.Left)
        End If
    End Sub
    Public Shared Sub Handle(s As Object, owner As BrowserForm, args As CoreWebView2NewWindowRequestedEventArgs)
        Dim handled = False
        Dim unencodedurl = args.Uri.ToString
        Dim caption = args.Name
        Dim windowinfo = args.WindowFeatures
        If unencodedurl.Contains("video_chat") Then
            Dim window As Form = New VideoCallForm(unencodedurl, caption) With {
                .Owner = owner
            }
            AddSizeAndPosition(window, windowinfo)
            window.Show()
            handled = True

        ElseIf unencodedurl.Contains("patient_attachments") Then
            ' we don't need any navigation controls to page through the resultset, as it will all be done by the SPA javascript within the page, so we just launch the URL with a caption in a browser
            Dim window As Form = New BrowserWindowForm(unencodedurl, caption) With {
                .Owner = owner
            }
            AddSizeAndPosition(window, windowinfo)
            window.Show()
            handled = True
        Else
            Try
                Dim ubuilder As New Uri(unencodedurl)
                ' any other web URL lets take it out of the application altogether, and launch it in the users preferred browser
                If (ubuilder.Scheme = Uri.UriSchemeHttp OrElse ubuilder.Scheme = Uri.UriSchemeHttps) AndAlso (unencodedurl.Contains("/arrive") OrElse unencodedurl.Contains("/services") OrElse Not ubuilder.Host.Contains("portal.example") AndAlso Not ubuilder.Host.Contains("signin.example")) Then
                    Diagnostics.Process.Start(unencodedurl)
                    handled = True
                End If
            Catch ex As Exception
            End Try
        End If
        args.Handled = handled
    End Sub

End Class
