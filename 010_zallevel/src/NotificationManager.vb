' Queues notifications and shows them one at a time as tray balloon tips, spaced out by a
' thread-pool timer. Spawn drops any notification whose collapseTag was recently seen for the same
' page origin, queues the rest and starts the timer with no initial delay. Each Tick takes one
' notification and shows it through ShowNow, which moves the call onto the browser control's
' thread; an empty queue hides the icon and stops the timer. Clicking or closing a balloon runs
' the page script function named in the last shown notification. Dispose stops the timer, after
' which nothing more is shown.
Imports System.Threading

Public Class NotificationManager
	Implements IDisposable

	Private WithEvents _notifier As NotifyIcon
	Private _webBrowserCtrl As Microsoft.Web.WebView2.WinForms.WebView2
	Private _notifications As Queue(Of domain.notification) = New Queue(Of domain.notification)
	''' <summary>
	''' The single-argument constructor gives a timer that does not fire until StartTimer calls
	''' Change.
	''' </summary>
	Private _timer As Threading.Timer = New Threading.Timer(AddressOf Tick)
	''' <summary>
	''' Period in milliseconds between balloons while the timer runs. The first delay is passed to
	''' StartTimer separately.
	''' </summary>
	Private _delayBetween As Integer = 10000
	''' <summary>
	''' Read and written only under timerLock. It lets every Spawn call StartTimer without
	''' rescheduling a timer that is already running.
	''' </summary>
	Private _timerStarted As Boolean = False
	''' <summary>
	''' Replaced on each show, so a click or close always acts on the most recent balloon, even if
	''' it was shown for an earlier notification.
	''' </summary>
	Private _lastShown As domain.notification

	Private Sub New()

	End Sub

	Public Sub New(ByVal notifier As NotifyIcon, ByVal webBrowserCtrl As Microsoft.Web.WebView2.WinForms.WebView2)
		If notifier Is Nothing Then
			Throw New ArgumentNullException(NameOf(notifier))
		End If
		If webBrowserCtrl Is Nothing Then
			Throw New ArgumentNullException(NameOf(webBrowserCtrl))
		End If

		Me._notifier = notifier
		notifier.Text = "Evvovel Desktop Client"

		Me._webBrowserCtrl = webBrowserCtrl

		MyTrace.NotificationManager.TraceEvent(TraceEventType.Verbose, 0, "Constructed")
	End Sub

	Private Sub BalloonTipClicked(sender As Object, e As EventArgs) Handles _notifier.BalloonTipClicked
		MyTrace.NotificationManager.TraceEvent(TraceEventType.Verbose, 0, "BalloonTipClicked")
		If _lastShown IsNot Nothing Then
			TriggerJSCallback(_lastShown.onClick, _lastShown)
		End If
	End Sub

	Private Sub BalloonTipClosed(sender As Object, e As EventArgs) Handles _notifier.BalloonTipClosed
		MyTrace.NotificationManager.TraceEvent(TraceEventType.Verbose, 0, "BalloonTipClosed")
		If _lastShown IsNot Nothing Then
			TriggerJSCallback(_lastShown.onClose, _lastShown)
		End If
	End Sub

	' Call appropriate function on our browsing page to notify of an event
	Private Sub TriggerJSCallback(functionName As String, n As domain.notification)
		If String.IsNullOrEmpty(functionName) Then
			MyTrace.NotificationManager.TraceEvent(TraceEventType.Verbose, 0, "TriggerJSCallback: Callback function not named")
			Return
		End If

		' Balloon events can arrive off the control's thread, so the call re-enters itself on that
		' thread with the same arguments.
		If Me._webBrowserCtrl.InvokeRequired Then
			Dim d As New StringArgDomainDotNotificationArgReturningVoidDelegate(AddressOf TriggerJSCallback)
			Me._webBrowserCtrl.Invoke(d, New Object() {functionName, n})
		Else
			MyTrace.NotificationManager.TraceEvent(TraceEventType.Information, 0, "TriggerJSCallback: {0}(""{1}"");", functionName, n.id)
			Try
				' The call is built as name('id'). For example, onClick "a" and id 42 give the
				' script a('42').
				Me._webBrowserCtrl.ExecuteScriptAsync(String.Format("{0}('{1}')", functionName, n.id))
			Catch ex As Exception
				MyTrace.NotificationManager.TraceEvent(TraceEventType.Error, 0, "TriggerJSCallback: {0}", ex)
				Throw
			End Try
		End If
	End Sub

	Private Sub ShowNow(n As domain.notification)
		If Me.disposedValue Then Return
		Try
			' ShowNow is reached from the timer thread, so it re-invokes itself on the control's
			' thread. If the control has been disposed, the exception is swallowed and the balloon
			' is shown on the current thread.
			If Me._webBrowserCtrl.InvokeRequired Then
				Dim d As New DomainDotNotificationArgReturningVoidDelegate(AddressOf ShowNow)
				Me._webBrowserCtrl.Invoke(d, New Object() {n})
				Return
			End If
		Catch ex As ObjectDisposedException
			' Fine, ignore and continue. As soon as we called InvokeRequired something had just been disposed.
			' This is most likely because we're closing down, so carry on and pray that nothing else important
			' happens later on that depends on this notification.
		End Try

		If n Is Nothing Then
			Throw New ArgumentNullException(NameOf(n))
		End If

		' If we get to here, we're all good to show this notification now.
		MyTrace.NotificationManager.TraceEvent(TraceEventType.Verbose, 0, "ShowNow: n.id={0}", n.id)
		Try
			Me._lastShown = n
			With Me._notifier
				.Visible = True
				.BalloonTipTitle = n.title
				.BalloonTipText = n.text
				.BalloonTipIcon = n.icon
				.ShowBalloonTip(n.hideAfter)
			End With
			MyTrace.NotificationManager.TraceEvent(TraceEventType.Verbose, 0, "ShowNow: Success")
		Catch ex As Exception
			MyTrace.NotificationManager.TraceEvent(TraceEventType.Error, 0, "ShowNow: {0}", ex)
			Throw
		End Try
	End Sub

	Private Sub StartTimer(initialPeriod As Integer)
		If Me.disposedValue Then Return
		SyncLock Me.timerLock
			' Leaves a running schedule alone, so a burst of Spawn calls cannot shorten the gap
			' between balloons.
			If Me._timerStarted Then
				Exit Sub
			End If
			' The first tick comes after initialPeriod and later ticks every _delayBetween.
			' Because Spawn passes 0, the first notification shows at once and the rest follow
			' 10000 ms apart.
			Me._timer.Change(initialPeriod, Me._delayBetween)
			Me._timerStarted = True
		End SyncLock
	End Sub

	Private Sub StopTimer()
		SyncLock Me.timerLock
			Me._timer.Change(Timeout.Infinite, Timeout.Infinite)
			Me._timerStarted = False
		End SyncLock
	End Sub

	Private Sub Tick(state As Object)
		Dim n As domain.notification = Nothing
		' This locks the same queue that Spawn locks. An empty queue hides the icon and stops the
		' timer, so the next Spawn restarts it with zero delay.
		SyncLock Me._notifications
			If Me._notifications.Count > 0 Then
				n = Me._notifications.Dequeue
			Else
				Me._notifier.Visible = False
				Me.StopTimer()
			End If
		End SyncLock

		If n IsNot Nothing Then
			Try
				' The error is logged and swallowed, because an exception escaping a timer
				' callback would go unhandled on a pool thread.
				Me.ShowNow(n)
			Catch ex As Exception
				MyTrace.NotificationManager.TraceEvent(TraceEventType.Error, 0, "Tick: {0}", ex)
			End Try
		End If
	End Sub

	Private _elapsedTags As New Queue(Of String)

	Private Const MAX_ELAPSED_TAGS As Integer = 1024

	Private Function AlreadyQueued(url As Uri, tag As String) As Boolean
		If url Is Nothing Then
			Throw New ArgumentNullException(NameOf(url))
		End If

		' With no tag, a notification is never collapsed and nothing is recorded for it.
		If String.IsNullOrEmpty(tag) Then
			Return False
		End If

		' The key is the scheme, host and port part of the Uri, a hyphen, then the tag. The same
		' tag therefore collapses separately for each origin.
		Dim anyTag As String = String.Format("{0}-{1}", url.GetLeftPart(UriPartial.Authority), tag)

		SyncLock Me._elapsedTags
			If Me._elapsedTags.Contains(anyTag) Then
				Return True
			End If

			' This is a bounded first-in-first-out list. At 1024 keys the oldest is dropped, so a
			' tag can be accepted again after 1024 newer distinct keys.
			If Me._elapsedTags.Count >= MAX_ELAPSED_TAGS Then
				Me._elapsedTags.Dequeue()
			End If
			Me._elapsedTags.Enqueue(anyTag)
		End SyncLock

		Return False
	End Function

	Public Function Spawn(n As domain.notification) As Boolean
		If n Is Nothing Then
			Throw New ArgumentNullException(NameOf(n))
		End If

		MyTrace.NotificationManager.TraceEvent(TraceEventType.Verbose, 0, "Spawn: n.id={0}", n.id)

		' Source must not be null, or AlreadyQueued throws. A notification that passes has its tag
		' recorded before it is queued.
		If Me.AlreadyQueued(Me._webBrowserCtrl.Source, n.collapseTag) Then
			MyTrace.NotificationManager.TraceEvent(TraceEventType.Verbose, 0, "Spawn: matched recent collapseTag so ignored")
			Return False
		End If

		SyncLock Me._notifications
			Me._notifications.Enqueue(n)
		End SyncLock
		Me.StartTimer(0)

		Return True
	End Function

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	Public ReadOnly Property Disposed() As Boolean
		Get
			Return Me.disposedValue
		End Get
	End Property

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' A repeated call does nothing. Once disposedValue is set, ShowNow and StartTimer return
		' at once, and notifications still queued are never shown.
		If Not Me.disposedValue Then
			If disposing Then
				Me._timer.Change(Timeout.Infinite, Timeout.Infinite)
				Me._timer.Dispose()
			End If

			Me.disposedValue = True
		End If
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

	Private ReadOnly timerLock As New Object
	Private Delegate Sub DomainDotNotificationArgReturningVoidDelegate(ByVal n As domain.notification)
	Private Delegate Sub StringArgDomainDotNotificationArgReturningVoidDelegate(ByVal functionName As String, ByVal n As domain.notification)

End Class
