' Tracks the authority of the page being shown and fetches its TLS certificate on a background
' worker, then raises CertificateLoaded or Failed. PageLoaded is the entry point. DoWork sends a
' request to the authority and takes the certificate from the request's service point. The
' completion handler turns errors, cancellation and empty results into Failed.
Imports System.ComponentModel
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

Public Class CertificateForPage
    Public Property Domain As String
    Public Property Certificate As X509Certificate
    Public Class FailedEventArgs
        Inherits EventArgs
        Public Property [Error] As Exception
    End Class
    Public Event CertificateLoaded(sender As Object, e As EventArgs)
    Public Event Failed(sender As Object, e As FailedEventArgs)
    Private WithEvents _fetch As New BackgroundWorker With {
        .WorkerSupportsCancellation = True
    }
    Public Sub PageLoaded(source As Uri)
        If source Is Nothing Then Throw New ArgumentNullException("source")

        Dim left = source.GetLeftPart(UriPartial.Authority)
        If String.Compare(left, Me.Domain) <> 0 Then
            If String.Compare(source.Scheme, System.Uri.UriSchemeHttps, True) = 0 Then
                Me.Certificate = Nothing
                Me.Domain = left
                ' A busy BackgroundWorker cannot be started again, so it is cancelled and
                ' replaced. Reassigning a WithEvents field detaches the handlers from the old
                ' worker, so the old worker's completion is never reported.
                If _fetch.IsBusy Then
                    _fetch.CancelAsync()
                    _fetch = New BackgroundWorker With {
                        .WorkerSupportsCancellation = True
                    }
                End If
                _fetch.RunWorkerAsync(Me.Domain)
            Else
                ' Non-HTTPS pages have no certificate, so CertificateLoaded is raised at once with
                ' Certificate left as Nothing.
                Me.Domain = left
                Me.Certificate = Nothing
                TriggerLoadedEvent()
            End If
        End If
    End Sub
    Public Sub Cancel()
        _fetch.CancelAsync()
    End Sub
    Private Sub DoWork(sender As Object, e As DoWorkEventArgs) Handles _fetch.DoWork
        Dim uri = CStr(e.Argument)
        If MyTrace.Main.Switch.ShouldTrace(TraceEventType.Verbose) Then
            MyTrace.Main.TraceEvent(TraceEventType.Verbose, 0, "Fetching certificate from {0}", uri)
        End If
        Dim req As HttpWebRequest
        Try
            req = WebRequest.Create(uri)
        Catch ex As NotSupportedException
            ' Returning leaves Result as Nothing, which the completion handler reports through
            ' Failed with no error.
            Return
        End Try
        Dim resp As HttpWebResponse = req.GetResponse()
        resp.Close()
        ' Cancellation is checked only once, after the whole request has finished.
        If sender.CancellationPending Then
            e.Cancel = True
        Else
            Dim cert = req.ServicePoint.Certificate
            e.Result = cert
        End If
    End Sub
    Private Sub fetch_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles _fetch.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            MyTrace.Main.TraceEvent(TraceEventType.Warning, 0, "Problem loading certificate: {0}", e.Error)
            TriggerFailedEvent(e.Error)
        ElseIf e.Cancelled Then
            MyTrace.Main.TraceEvent(TraceEventType.Verbose, 0, "Certificate load cancelled")
            ' Failed carries a null Error both for cancellation and for a missing certificate.
            ' Only real exceptions fill it.
            TriggerFailedEvent(Nothing)
        ElseIf e.Result Is Nothing Then
            MyTrace.Main.TraceEvent(TraceEventType.Verbose, 0, "Certificate could not be loaded")
            TriggerFailedEvent(Nothing)
        Else
            MyTrace.Main.TraceEvent(TraceEventType.Verbose, 0, "Certificate loaded")
            Certificate = CType(e.Result, X509Certificate)
            TriggerLoadedEvent()
        End If
    End Sub

    Private Sub TriggerLoadedEvent()
        RaiseEvent CertificateLoaded(Me, EventArgs.Empty)
    End Sub

    Private Sub TriggerFailedEvent(ex As Exception)
        Dim args = New FailedEventArgs With {
            .[Error] = ex
        }
        RaiseEvent Failed(Me, args)
    End Sub
End Class
