' Serves the pages built into the assembly over HTTP on a background thread. New registers the
' prefix and starts the listener before it starts the Listen thread. That thread blocks in
' GetContext and passes each request to Serve. Serve maps the URL to an embedded resource, falls
' back to the 404 page when there is none, picks a content type from the extension and copies the
' stream into the response. Dispose closes the listener, so the pending GetContext throws one of
' the two caught exceptions and the loop ends.
Imports System.Net
Imports System.Threading

''' <summary>
''' The dev-aids web server: answers http://localhost:8349/ with the pages built into this
''' assembly (Pages.FromResource) and with the 404 page for any other address. New throws
''' HttpListenerException when the address cannot be listened on.
''' </summary>
Public Class HttpFileServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()

    Public Sub New()
        Dim prefix As String = String.Format("http://{0}:{1}/", Pages.HostName, Pages.Port)
        _listener.Prefixes.Add(prefix)
        _listener.Start()
        ' IsBackground lets the process exit even if Dispose was never called to stop this thread.
        Dim listening As New Thread(AddressOf Listen) With {.IsBackground = True, .Name = "HttpFileServer"}
        listening.Start()
        MyTrace.HttpFileServer.TraceEvent(TraceEventType.Information, 0, "Listening on {0}", prefix)
    End Sub

    Private Sub Listen()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As HttpListenerException
                Exit While
            Catch ex As ObjectDisposedException
                Exit While
            End Try
            Try
                Serve(context)
            Catch ex As Exception
                MyTrace.HttpFileServer.TraceEvent(TraceEventType.Error, 0, "{0}: {1}", context.Request.Url, ex)
            End Try
        End While
    End Sub

    Private Shared Sub Serve(context As HttpListenerContext)
        Dim url As Uri = context.Request.Url
        Dim response As HttpListenerResponse = context.Response
        Dim page As IO.Stream = Pages.FromResource(url)
        If page Is Nothing Then
            MyTrace.HttpFileServer.TraceEvent(TraceEventType.Warning, 0, "Not found: {0}", url)
            url = Pages.WellKnownURLs.FourOFour()
            page = Pages.FromResource(url)
            response.StatusCode = 404
        End If
        ' The extension is taken from the URL actually served. After the 404 fallback, the 404
        ' page's address decides the type, not the requested one.
        Select Case IO.Path.GetExtension(url.AbsolutePath).ToLowerInvariant()
            Case ".htm", ".html"
                response.ContentType = "text/html"
            Case ".js"
                response.ContentType = "application/javascript"
            Case Else
                response.ContentType = "application/octet-stream"
        End Select
        Using page
            response.ContentLength64 = page.Length
            page.CopyTo(response.OutputStream)
        End Using
        response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
