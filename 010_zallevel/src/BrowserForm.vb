Imports zallevel.Controls

Public Class BrowserForm
    Implements IBrowserForm

    Public ReadOnly Property IsClosed As Boolean Implements IBrowserForm.IsClosed
    Public Property SwitchingMode As Boolean = False Implements IBrowserForm.SwitchingMode

    Private Property IBrowserForm_WindowState As FormWindowState Implements IBrowserForm.WindowState
        Get
            Return MyBase.WindowState
        End Get
        Set(value As FormWindowState)
            MyBase.WindowState = value
        End Set
    End Property

    Private WithEvents _clinicalUIInteraction As ClinicalUIInteractionManager
    Private WithEvents _pageCertificate As New CertificateForPage
    Private _myHTTPServer As HttpFileServer
    ReadOnly hs As HostScript
    ReadOnly clinicalThread As IStaThread
    ReadOnly isFirst As Boolean
    Private WithEvents WpfToolstrip As ToolstripLibrary.Toolstrip

    Public Event Closing As IBrowserForm.ClosingEventHandler Implements IBrowserForm.Closing

    Private ReadOnly StartUrl As String
    Public Sub New(_clinicalThread As IStaThread, url As String, Optional _isFirst As Boolean = False)
        StartUrl = url
        clinicalThread = _clinicalThread
        isFirst = _isFirst

        Me.InitializeComponent()
        WpfToolstrip = New ToolstripLibrary.Toolstrip With {.DevMode = configuration.application.GetInstance().DevAids}
        Me.ElementHost1.Child = WpfToolstrip
        WpfToolstrip.InitializeComponent()

        Me.Text = "Evvovel Client"
        Me.WindowState = FormWindowState.Maximized

        hs = HostScript.GetInstance()
        hs.InitialiseNotificationManager(NotifyIcon1, webView)

        _clinicalUIInteraction = hs.Current.ClinicalSystem
        If _clinicalUIInteraction IsNot Nothing Then
            _clinicalUIInteraction.RaiseEvents = True
        End If
    End Sub

    Private Sub OnPageLoad(s As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2ContentLoadingEventArgs)
        _pageCertificate.PageLoaded(New Uri(webView.CoreWebView2.Source))
    End Sub


    Public Shadows Sub Show() Implements IBrowserForm.Show
        MyBase.Show()
    End Sub

    Public Shadows Sub Close() Implements IBrowserForm.Close
        MyBase.Close()
    End Sub

    Public Shadows Sub Activate() Implements IBrowserForm.Activate
        MyBase.Activate()
    End Sub

    Private Sub BrowerForm_OnClosing(s As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        RaiseEvent Closing(s, e)
    End Sub

    Sub SetInJavaScriptRepo(name As String, functionsObject As Object) Implements IBrowserForm.SetInJavaScriptRepo
        webView.CoreWebView2.AddHostObjectToScript(name, functionsObject)
    End Sub

    Private Function ApplicationIcon() As Drawing.Icon
        Return My.Resources.evvovel_desktop_client
    End Function


    Private Function FirstPage(url As String) As String
        If Not String.IsNullOrEmpty(url) Then
            ' explicit start page
            Return url
        ElseIf Not String.IsNullOrEmpty(configuration.cmdLineSwitch.StartAt) Then
            ' explicit start page
            Return configuration.cmdLineSwitch.StartAt
        ElseIf configuration.application.GetInstance().DevAids Then
            ' app default has not been specified (i.e. for production mode), 
            ' so we fall through to a well known home page (/index.htm)
            Return Pages.WellKnownURLs.Home().AbsoluteUri
        Else
            Return configuration.application.GetInstance().StartAt
        End If

    End Function


    Private Sub NavigateTo(address As String)

        If address Is Nothing Then Throw New ArgumentNullException("address")
        If zallevel.CustomProtocol.SameScheme(address) Then
            address = address.Remove(0, "zallevel".Length)
            address = "https" & address
        End If

        Dim builder As New UriBuilder(address)
        Dim uri = builder.Uri
        webView?.CoreWebView2.Navigate(uri.ToString())
    End Sub

    Public Async Function InitialiseWebView2() As Task Implements IBrowserForm.InitialiseWebView2
        Dim userDataFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evvovel Desktop Client", "WebView2UserData")
        Dim webViewEnvironment As Microsoft.Web.WebView2.Core.CoreWebView2Environment
        webViewEnvironment = Await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(Nothing, userDataFolder, Nothing)
        Await webView.EnsureCoreWebView2Async(webViewEnvironment)
    End Function

    Private Function SettingsDialog() As Boolean
        Dim userChoseUpdate As Boolean
        Using dlg = New SettingsForm()
            dlg.Owner = Me
            userChoseUpdate = dlg.ShowDialog() = DialogResult.OK
        End Using

        If userChoseUpdate Then
            Dim u = New configuration.user()
            ReinitialiseClinicalUIInteractionManager(u.API)
        End If
        Return userChoseUpdate
    End Function

    Private Sub SettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnSettingsClicked
        SettingsDialog()
    End Sub

    Private Sub BrowserForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' We're in trouble in here.  We have seen instances where the temp files do not get deleted, 
        ' at least under those circumstances when the application is in multiple layers - is that why 
        ' we kill ourself instead of backing straight out?

        ' Particularly in the situation when we've been switched to developer mode
        ' (where the domain is not expected to be secure - i.e. when we're hacking) it would be 
        ' really nice if we didn't delete the temp - otherwise - hack - restart - lost temp - drat

        MyTrace.Main.TraceEvent(TraceEventType.Verbose, 0, "BrowserForm_FormClosed")

        hs.KillNotificationManager()
        Try
            If _myHTTPServer IsNot Nothing Then
                _myHTTPServer.Dispose()
            End If

            If Not SwitchingMode Then
                If _clinicalUIInteraction IsNot Nothing Then
                    _clinicalUIInteraction.RaiseEvents = False
                End If
                MyFolders.ClearTemp(1)
            End If
        Catch ex As Exception
            MyTrace.Main.TraceEvent(TraceEventType.Error, 0, "BrowserForm_FormClosed: {0}", ex)
        End Try
        MyTrace.Main.TraceEvent(TraceEventType.Information, 0, "{0} closed", Process.GetCurrentProcess.MainModule.FileName)
    End Sub

    Public Sub Logout() Implements IBrowserForm.Logout
        webView.ExecuteScriptAsync("(() => {const event = new CustomEvent('logout');window.document.dispatchEvent(event);})()").Wait(500)

    End Sub

    Private Sub BrowserForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        _IsClosed = True
    End Sub


    Private Sub HandleSourceChange(sender As Object, args As Microsoft.Web.WebView2.Core.CoreWebView2SourceChangedEventArgs)

        ' this seems to be one at a time with the setting of the NativeBrowserAddressText and so on
        Me.BeginInvokeOnUiThread(
            Sub()
                WpfToolstrip.AddressBarText = webView.Source.ToString
            End Sub)
    End Sub

    Private Sub WebViewHandleNewWindowRequested(s As Object, args As Microsoft.Web.WebView2.Core.CoreWebView2NewWindowRequestedEventArgs)
        HandleNewWindowRequested.Handle(s, Me, args)
    End Sub

    Private Sub HandleNavigationStart()
        Me.BeginInvokeOnUiThread(Sub() Me.ToolStripStatusLabel1.Text = "Loading")
    End Sub

    Private Sub HandleNavigationComplete()
        Me.BeginInvokeOnUiThread(Sub() Me.ToolStripStatusLabel1.Text = "Done")
    End Sub

    Private Sub HandlePermissionRequested(s As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2PermissionRequestedEventArgs)
        If e.PermissionKind = Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.MultipleAutomaticDownloads AndAlso
            New Uri(e.Uri).Host.EndsWith(".clinical-portal.example") Then
            e.State = Microsoft.Web.WebView2.Core.CoreWebView2PermissionState.Allow
        End If
    End Sub

    Private Function GetUserPrefs() As configuration.user
        Dim u As New configuration.user()
        If Not u.Exists AndAlso IO.File.Exists(IO.Path.Combine(MyFolders.InstalledPath, "preset.xml")) Then

            ' pick up our default settings from preset.xml - if they exist
            ' Manage exceptions as there's a real risk of user and system homedir being out of sync
            Dim problemWithPresetFile As Exception = Nothing ' variable instead of exception handling makes debugging easier
            Try
                u.Load(IO.Path.Combine(MyFolders.InstalledPath, "preset.xml"))
                u.Persist()
            Catch ex As configuration.SettingFormatException
                problemWithPresetFile = ex
            Catch ex As System.Xml.XmlException
                problemWithPresetFile = ex
            End Try

            If problemWithPresetFile IsNot Nothing Then
                MessageBox.Show("Unable to use presets" & vbNewLine &
                                "Please contact your administrator - there is a problem with preset.xml",
                                "Warning",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
                MyTrace.Main.TraceEvent(TraceEventType.Error, 0, "There was a problem loading preset.xml: {0}", problemWithPresetFile.Message)
            End If
        End If
        Return u
    End Function

    Private Sub ReinitialiseClinicalUIInteractionManager(apiId As calvovio.library.ClinicalAPI.identifiers)
        ' because whilst it's parented here, we want it loaded before 
        ' our javascript calls need him

        If _clinicalUIInteraction IsNot Nothing Then
            _clinicalUIInteraction.RaiseEvents = False
            _clinicalUIInteraction = Nothing
        End If

        clinicalThread.Clear()
        SendClinicalStateChangeEvent(ConnectionStates.Connecting)
        _clinicalUIInteraction =
            New ClinicalUIInteractionManager(clinicalThread)

        ' for the moment, we just want to allow either (a) not expected or (b) 
        ' but supported - where we can properly supply the interface (our js
        ' interface shim is still in flux)

        Dim isSupportedApi As Boolean = False
        If apiId <> Nothing Then
            isSupportedApi = calvovio.library.ClinicalAPI.IsSupportedId(apiId)
        End If
        If isSupportedApi Then
            _clinicalUIInteraction.RaiseEvents = True
        Else
            If _clinicalUIInteraction.APIID = Nothing Then
                SendClinicalStateChangeEvent(ConnectionStates.NotExpected)
            Else
                SendClinicalStateChangeEvent(ConnectionStates.Disabled)
            End If
        End If
        HostScript.GetInstance().InitialiseClinicalUIInteractionManager(_clinicalUIInteraction)
    End Sub


    Private Sub OnUserLoggedIn() Handles _clinicalUIInteraction.UserLoggedIn
        ' what I'm trying to do is get rid of a slight flash from white 
        ' to yellow in the banner when logging in

        Me.InvokeOnUiThread(Sub()
                                webView.CoreWebView2.ExecuteScriptAsync(
                                   "(() => {const event = new Event('clinicalConnected');window.document.dispatchEvent(event);})()")
                            End Sub)

    End Sub

    Private Sub SendClinicalStateChangeEvent(state As ConnectionStates)
        Me.InvokeOnUiThread(Sub()
                                webView.CoreWebView2.ExecuteScriptAsync(
                                   "(() => {const event = new CustomEvent('clinicalStateChanged', " &
                                   "{'detail': '" & state.ToString() & "'});" &
                                   "window.document.dispatchEvent(event);})()")
                            End Sub)

    End Sub

    Private Sub OnStateChange(sender As Object, eventArgs As StateChangeEventArgs) Handles _clinicalUIInteraction.StateChanged
        Dim outState = ConnectionStates.Unknown
        Select Case eventArgs.NewState
            Case ClinicalUIInteractionManager.States.Connecting
                outState = ConnectionStates.Connecting
            Case ClinicalUIInteractionManager.States.LoggedIn
                outState = ConnectionStates.Connected
            Case ClinicalUIInteractionManager.States.LoggedOut
                outState = ConnectionStates.Disconnected
        End Select
        SendClinicalStateChangeEvent(outState)
    End Sub

    Private Sub _clinicalUIInteraction_UserLoggedIn(sender As Object, e As EventArgs) Handles _clinicalUIInteraction.UserLoggedIn
        HostScript.GetInstance().Current.UnpinAll()
    End Sub

    Private Sub _clinicalUIInteraction_UserLoggedOut(sender As Object, e As EventArgs) Handles _clinicalUIInteraction.UserLoggedOut
        HostScript.GetInstance().Current.UnpinAll()
    End Sub


    Private Sub HomePageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnHomePageClicked
        NavigateTo(Pages.WellKnownURLs.Home.ToString)
    End Sub


    Private Sub SupportSessionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnSupportClicked
        ' Redirect to support page
        Process.Start("http://www.vendor-site.example/support")
    End Sub

    Private Sub UserDataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnUserDataClicked

        wiggly.lib.Explorer.RevealFolder(MyFolders.UserApplicationData)
    End Sub

    Private Sub InstalledPathToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnInstalledPathClicked
        Dim entryAssembly As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
        wiggly.lib.Explorer.RevealFolder(IO.Path.GetDirectoryName(entryAssembly.Location))
    End Sub
    Private Sub TempDataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnTempDataClicked
        wiggly.lib.Explorer.RevealFolder(MyFolders.UserTemp)
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnAboutClicked
        If Not AboutForm.Visible Then
            AboutForm.Show(Me)
        End If
        AboutForm.Activate()
    End Sub

    Private Sub AddressField_KeyPress(sender As Object, e As EventArgs) Handles WpfToolstrip.OnEnterPressed
        NavigateTo(WpfToolstrip.AddressBarText.Trim)
    End Sub

    Private Sub HideUpdateResultPanels()
        UpdateIsReadyPanel.Visible = False
        NoUpdatesPanel.Visible = False
        CannotInstallUpdatePanel.Visible = False
        InstallationCompletePanel.Visible = False

    End Sub

    Private Sub InitialiseInternalWebServer()
        Dim exceptionOccurred As Boolean = False
        Do
            Try
                _myHTTPServer = New HttpFileServer()
                exceptionOccurred = False
            Catch ex As Net.HttpListenerException
                exceptionOccurred = (MessageBox.Show($"Error starting my internal web server:{vbNewLine}{vbNewLine}{ex.Message}{vbNewLine}{vbNewLine}Retry?", "Error", MessageBoxButtons.RetryCancel, MessageBoxIcon.Error) = DialogResult.Retry)
            End Try
        Loop While exceptionOccurred
    End Sub

    Private Sub RestartWithDevAidsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnRestartInDevModeClicked
        Dim selfRestart As New SelfRestart(webView.Source) With {.devAids = True}
        selfRestart.RestartMe()
    End Sub


    Private Sub EmitConfigFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnEmitConfigClicked
        Dim suggestedFilename As String = InternalCopyOfAppConfig.DefaultFileName


        ' so the filespec we try to put in the text box ends up as this
        Dim fileExtensionWithoutDot = IO.Path.GetExtension(suggestedFilename).TrimStart("."c)

        Using theDialog As New SaveFileDialog
            With theDialog
                .CheckFileExists = False
                .CheckPathExists = True
                .DefaultExt = fileExtensionWithoutDot
                .FileName = suggestedFilename
                .Filter = $"{fileExtensionWithoutDot} files (*.{fileExtensionWithoutDot})|*.{fileExtensionWithoutDot}|All files (*.*)|*.*"
                .FilterIndex = 1
                .InitialDirectory = IO.Path.GetDirectoryName(suggestedFilename)
                .OverwritePrompt = True
                .Title = "Emit .config file"
            End With

            If theDialog.ShowDialog() = DialogResult.Cancel Then
                ' bale
            Else
                Try
                    InternalCopyOfAppConfig.SaveTo(theDialog.FileName)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    Private Sub LogFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnLogFileClicked
        If MyTrace.FileLog Is Nothing Then
            MessageBox.Show("FileLog not found.  Maybe logging is off at the moment?", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            wiggly.lib.Explorer.RevealFolder(IO.Path.GetDirectoryName(MyTrace.FileLog.FullLogFileName))
        End If
    End Sub

    Private Sub TailLogFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnTailLogClicked
        If MyTrace.FileLog Is Nothing Then
            MessageBox.Show("FileLog not found.  Maybe logging is off at the moment?", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            Dim logFile As String = MyTrace.FileLog.FullLogFileName
            Dim todaysFile As String = $"{IO.Path.GetFileNameWithoutExtension(logFile)}-{Today:yyyy-MM-dd}{IO.Path.GetExtension(logFile)}"
            Dim todaysFullLogFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(logFile), todaysFile)

            ' single quotes are doubled so the path stays a literal inside the PowerShell string
            Dim scriptBit As String = $"{{Get-Content '{todaysFullLogFile.Replace("'", "''")}' -wait}}"
            Dim argument As String = $"-noexit -command ""& {scriptBit}"""

            Process.Start("powershell.exe", argument)
        End If
    End Sub

    Private Shared Function ThisIsASecurePage(certificate As Security.Cryptography.X509Certificates.X509Certificate, domain As String) As Boolean
        ' should just be the one certificate - in ClinicalAboutBlank.aspx.vb and Common.ashx in signenrolments

        Dim result As Boolean
        If configuration.application.GetInstance().AllowInsecurePageToAccessAPI Then
            result = True
        Else
            If certificate Is Nothing Then
                Dim URI As New Uri(domain)
                If URI.Host = "localhost" AndAlso URI.Port = 8349 Then
                    ' not a secure page but from our server - the 8349 should be from a constant somewhere
                    result = True
                Else
                    result = configuration.application.GetInstance().AllowInsecurePageToAccessAPI
                End If
            Else
                ' secure page - we listen to the whitelist
                Dim whiteList = configuration.application.GetInstance().CertificateWhiteList
                Dim foundCertificate = False
                For Each v In whiteList
                    If certificate.Subject.ToLowerInvariant() = v.ToLowerInvariant() Then
                        foundCertificate = True
                        Exit For
                    End If
                Next
                result = foundCertificate
            End If
        End If
        Return result

    End Function

    Private Sub _pageCertificate_CertificateLoaded(sender As Object, e As EventArgs) Handles _pageCertificate.CertificateLoaded
        ' This is part of a wider allowance of the sort of shenanigans that you can get up to with JavaScript -
        ' for instance, you may very quickly alternate your page between a clinical AboutBlank.aspx page and something totally 
        ' different.

        ' Normally a Page will be secure and a Certificate will be returned when user navigates to the clinical AboutBlank.aspx page.
        ' [Note that Certificate can be got whilst LastCertificate is opaque as far as I can tell on this machine]
        ' If given Page first then there's an event that clears the certificate and possibly some thread bashing to worry about as well.
        ' If JS then allows user to wander off the page and back, then the Certificate will be unknown and the LastCertificate
        ' will be unrecoverable - I can't think of an event for this and finally here's the point - rather than just blindly 
        ' suppress the connection by clearing the event raising flag down below, here we will explicitly shutdown the existing 
        ' APIs.
        ' There is also the possibility that something has already been delivered to something local - leave it open until
        ' presented with different page for now - edge case.

        Dim useThisId As calvovio.library.ClinicalAPI.identifiers = Nothing

        If ThisIsASecurePage(_pageCertificate.Certificate, _pageCertificate.Domain) Then
            ' bingo!
            Dim configuredConnection = New configuration.user()
            useThisId = configuredConnection.API
        Else
            MyTrace.Main.TraceEvent(TraceEventType.Verbose, 0, "Failed to validate domain " & _pageCertificate.Domain)
        End If

        If useThisId = Nothing OrElse
           If(_clinicalUIInteraction?.RaiseEvents, False) = False Then
            ReinitialiseClinicalUIInteractionManager(useThisId)
        End If
    End Sub

    Private Sub _pageCertificate_Failed(sender As Object, e As CertificateForPage.FailedEventArgs) Handles _pageCertificate.Failed
        MyTrace.Main.TraceEvent(TraceEventType.Verbose, 0, "Failed to validate domain " & _pageCertificate.Domain)

        Dim apiToUse As calvovio.library.ClinicalAPI.identifiers = Nothing
        If configuration.application.GetInstance().AllowInsecurePageToAccessAPI Then
            ' So any page will trigger a clinical API load - side effect of a global config option, intended to be a short term fix for 
            ' all of them sitting on http AboutBlanks.
            Dim configuredConnection = New configuration.user()
            apiToUse = configuredConnection.API
        End If

        If apiToUse = Nothing OrElse
           If(_clinicalUIInteraction?.RaiseEvents, False) = False Then
            ReinitialiseClinicalUIInteractionManager(apiToUse)
        End If

    End Sub

    Private Sub CannotInstallUpdateLinkLabel_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles CannotInstallUpdateLinkLabel.LinkClicked
        If e.Link.LinkData Is Nothing Then Throw New InvalidOperationException("Shouldn't have a LinkClicked event if there's no related exception recorded")

        Dim dialogue As New ErrorDetailForm() With {.theException = CType(e.Link.LinkData, Exception)}
        dialogue.Show(Me)
    End Sub

    Private Sub DebugThisPageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnDebugClicked
        webView.CoreWebView2.OpenDevToolsWindow()
    End Sub

    Private Sub StatusMenuItem_Click(sender As Object, e As EventArgs) Handles WpfToolstrip.OnSystemStatusClicked
        System.Diagnostics.Process.Start("https://status.vendor-site.example/")
    End Sub


    Private Async Sub BrowserForm_Load(sender As Object, e As EventArgs
                                      ) Handles MyBase.Load


        Me.Icon = ApplicationIcon()

        ' Add a UserAgent string so we can tell whether a page has come from a supplier and 
        ' so we don't do something silly like adding the wrong APIObject into our page.
        Dim appVer = FileVersionInfo _
                    .GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location) _
                    .ProductVersion
        With webView.CoreWebView2.Settings
            .UserAgent &= " Zallevel/" & appVer
        End With

        webView.CoreWebView2.AddHostObjectToScript("zallevelFunctions", hs.Current)

        AddHandler webView.CoreWebView2.SourceChanged, AddressOf HandleSourceChange
        AddHandler webView.CoreWebView2.NewWindowRequested, AddressOf WebViewHandleNewWindowRequested
        AddHandler webView.NavigationStarting, Sub() HandleNavigationStart()
        AddHandler webView.NavigationCompleted, Sub() HandleNavigationComplete()

        AddHandler webView.CoreWebView2.ContextMenuRequested,
            AddressOf HandleContextMenuRequested.Handle

        AddHandler webView.CoreWebView2.ContentLoading, AddressOf OnPageLoad
        AddHandler webView.CoreWebView2.PermissionRequested, AddressOf HandlePermissionRequested

        webView.Source = New Uri(FirstPage(StartUrl))

        MyTrace.Main.TraceEvent(TraceEventType.Information, 0, Environment.CommandLine)

        ' "Version" here on out.
        MyTrace.Main.TraceEvent(TraceEventType.Information, 0, "Version: {0}", FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetEntryAssembly.Location).FileVersion)
        MyTrace.Main.TraceEvent(TraceEventType.Information, 0, "Working Directory: {0}", IO.Directory.GetCurrentDirectory)

        If configuration.cmdLineSwitch.ShowSyntax Then
            MessageBox.Show(configuration.cmdLineSwitch.ExpectedSyntax, "Command Line Syntax", MessageBoxButtons.OK, MessageBoxIcon.Information)
            System.Windows.Forms.Application.Exit()

        Else

            Me.SeparateToolstripFromTheRestPanel.Height = 1
            Me.SeparateToolstripFromTheRestPanel.BackColor = SystemColors.ControlDark
            Me.ToolStripStatusLabel1.Text = String.Empty
            Me.ToolStripProgressBar1.Visible = False
            ' ok, where do we put our browser?
            ' For now - inside - a panel - with a margin

            Dim innerBounds = Screen.PrimaryScreen.WorkingArea
            innerBounds.Inflate(-50, -50)
            Me.Bounds = innerBounds

            Try
                CustomProtocol.Register()
            Catch ex As Exception
                MyTrace.Main.TraceEvent(TraceEventType.Error, 0, "CustomProtocol.Register: {0}", ex)
            End Try

            Dim u = GetUserPrefs()

            If configuration.application.GetInstance().DevAids Then
                InitialiseInternalWebServer()
            End If

            If u.Exists Then
                MyTrace.Main.TraceEvent(TraceEventType.Information, 0, "User preferences found, MetaVersion={0}", u.MetaVersion)
                If u.Migrate Then
                    MyTrace.Main.TraceEvent(TraceEventType.Information, 0, "User preferences migrated to MetaVersion {0}", u.MetaVersion)
                End If
            Else
                SettingsDialog()
            End If

            ' a bit more setup and tidying up.
            Dim restartStatus = configuration.cmdLineSwitch.RestartedAfterUpgrade
            If restartStatus.HasValue = False OrElse
               restartStatus.Value Then
                If Me.isFirst AndAlso restartStatus.HasValue Then
                    Me.InstallationCompletePanel.Visible = True
                End If
            End If
        End If
    End Sub

End Class
