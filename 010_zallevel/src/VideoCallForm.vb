' A window hosts a WebView2 browser for a video session, restores and saves its size, position and
' pin state through a user configuration object, and asks before closing. The constructor starts
' browser setup, Load sizes the form from its owner and then applies any saved placement, and
' FormClosing decides whether to cancel, prompt or let the close through. The shared _should_close
' flag lets closes started by page script, or already confirmed by the user, skip the prompt.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.IO

Public Class VideoCallForm
    ''' <summary>
    ''' Threshold passed to IsOnScreen when deciding whether a saved placement may be restored.
    ''' </summary>
    Const MIN_VISIBLE_ON_SCREEN As Double = 0.5
    Property Owner As BrowserForm

    Private _pinned As Boolean = False
    Public Property Pinned As Boolean
        Get
            Return _pinned
        End Get
        Set(value As Boolean)
            _pinned = value
            ' Pinning keeps the window above other windows through TopMost.
            Me.TopMost = _pinned
        End Set
    End Property

    ''' <summary>
    ''' Set just before Close so that FormClosing neither prompts nor cancels.
    ''' </summary>
    Public _should_close As Boolean = False

    Sub New(url As String, caption As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.MinimumSize = New Size(500, 500)
        Me.Text = caption

        Me.InitialiseBrowser(New UriBuilder(url).Uri)

    End Sub


    ''' <summary>
    ''' Serves both as the host-object callback and as the WindowCloseRequested handler, so page
    ''' script can end the session without the confirmation box.
    ''' </summary>
    Private Sub CloseWindowMethod()
        ' A JavaScript gesture called us home.  Just go.
        Me._should_close = True
        Me.Close()
    End Sub

    Private Sub ApplyLastPlacement()
        Try
            Dim cfg As New configuration.user
            ' Setting the checkbox raises CheckedChanged, which sets Pinned, so the pin state is
            ' restored even when the early returns below skip the placement.
            Me.PinCheckBox.Checked = cfg.videoFormPinned
            ' Placements that are missing, minimized or too far off screen are ignored, and the
            ' size chosen in Load stays in effect.
            If cfg.videoFormState Is Nothing Then Return
            If cfg.videoFormState.State = FormWindowState.Minimized Then Return
            If Not cfg.videoFormState.IsOnScreen(MIN_VISIBLE_ON_SCREEN) Then Return

            cfg.videoFormState.ApplyTo(Me)

        Catch ex As Exception
            MyTrace.Main.TraceEvent(TraceEventType.Error, 0, "VideoCallForm.ApplyLastPlacement: {0}", ex.Message)
        End Try
    End Sub


    Private Sub RememberPlacement()
        Dim bChanged As Boolean = False

        Try
            Dim cfg As New configuration.user

            ' The configuration is only persisted when the pin state or the placement differs from
            ' what was stored.
            bChanged = (cfg.videoFormPinned <> Me.Pinned)

            Dim current As WindowPlacement = WindowPlacement.From(Me)
            If Not current.Equals(cfg.videoFormState) Then
                bChanged = True
            End If


            If bChanged Then
                cfg.videoFormPinned = Me.Pinned
                cfg.videoFormState = current
                cfg.Persist()
            End If

        Catch ex As Exception
            MyTrace.Main.TraceEvent(TraceEventType.Error, 0, "VideoCallForm.RememberPlacement: {0}", ex.Message)
        End Try
    End Sub

    Private Sub VideoCallForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not Me.Owner Is Nothing Then
            ' Defaults to two thirds of the owner's size, so an owner of 1200 by 900 gives 800 by
            ' 600.
            Me.Size = New Size(Me.Owner.Size.Width * (2.0F / 3.0F),
                               Me.Owner.Size.Height * (2.0F / 3.0F))
        Else
            Me.Size = New Size(800, 600)
        End If

        ' Runs after the default sizing so that a valid saved placement takes precedence.
        ApplyLastPlacement()
    End Sub


    Private Sub PinCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles PinCheckBox.CheckedChanged
        Me.Pinned = Me.PinCheckBox.Checked

        If Me.PinCheckBox.Checked Then
            Me.PinCheckBox.BackColor = Color.FromArgb(235, 0, 0)
        Else
            Me.PinCheckBox.BackColor = Color.FromArgb(80, 80, 84)
        End If
    End Sub

    ' ----------------------------------------------------

    Private Async Sub InitialiseBrowser(uri As Uri)
        Dim webviewEnvironment As CoreWebView2Environment

        Dim userDataFolder As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Evvovel Desktop Client",
            "WebView2UserData")

        webviewEnvironment = Await CoreWebView2Environment.CreateAsync(Nothing, userDataFolder)

        ' The host object and handlers are attached before Source is set, so the first page can
        ' already reach videoFunctions and request a close.
        Await Me.webView.EnsureCoreWebView2Async(webviewEnvironment)

        Dim scriptObject As New VideoFunctions(AddressOf Me.CloseWindowMethod)
        Me.webView.CoreWebView2.AddHostObjectToScript("videoFunctions", scriptObject)

        AddHandler Me.webView.CoreWebView2.ContextMenuRequested, AddressOf HandleContextMenuRequested.Handle

        AddHandler Me.webView.CoreWebView2.WindowCloseRequested, AddressOf Me.CloseWindowMethod
        Me.webView.Source = uri
    End Sub

    ' ----------------------------------------------------

    Private Async Sub VideoCallForm_Closing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not Me._should_close Then
            ' When the owner is closing, the close is cancelled without a prompt.
            If e.CloseReason = CloseReason.FormOwnerClosing Then
                ' has to be silent about it
                e.Cancel = True
                Return
            Else
                Select Case MessageBox.Show(
                    "End this video session, are you sure?",
                    "Confirmation",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Information,
                MessageBoxDefaultButton.Button1)
                    Case vbYes
                        ' The current close is cancelled and a new one is started with the flag
                        ' set, which runs this handler again without prompting.
                        e.Cancel = True
                        Me._should_close = True
                        Me.Close()
                    Case vbNo
                        e.Cancel = True
                    Case Else
                End Select
            End If
        End If

        ' Runs on every path except the silent cancel, including a declined close, so the
        ' placement is also saved while the window stays open.
        Me.RememberPlacement()
    End Sub

End Class
