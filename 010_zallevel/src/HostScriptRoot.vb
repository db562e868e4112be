Imports System.Threading
Imports System.Threading.Tasks
Imports calvovio.library
Imports calvovio.library.domain
Imports Microsoft.Web.WebView2.WinForms
Imports staff = zallevel.domain.staff
Imports zallevelDomain = zallevel.domain
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

<ComVisible(True)> <PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public MustInherit Class HostScriptRoot
    Implements IHostScriptRoot

    'Something which all HostScriptRoots must have is an access to the fastJson parameters. This is used to serialise and deserialise objects for transmitting back to the Javascript on the background browser
    Private _serialisationParameters As fastJSON.JSONParameters = New fastJSON.JSONParameters() With {.ShowReadOnlyProperties = True, .UseExtensions = False}
    Protected ReadOnly Property serialisationParameters As fastJSON.JSONParameters
        Get
            Return _serialisationParameters
        End Get
    End Property

    Private _clinicalSystem As IClinicalUIInteractionManager
    'we cannot defer instantiation of the clinical system by having a lazy instance in the evvovel ClinicalUIInteractionManager
    'due to limitations in the VB.net compiler vis-a-vis referencing earlier compiled assemblies which feature lazy
    'loading. Previously, this was done the same way as here, but was refactored into ou existing ClinicalUIInteractionManager
    'to provide a level of abstraction - however, extensive testing can confirm that the "Lazy" feature cannot be compiled
    'into the downlevel assembly twice. The compiler gets confused. For a detailed explanation of this occurrence, please consult
    'the ClinicalUIInteractionManager source
    Public Property ClinicalSystem As IClinicalUIInteractionManager Implements IHostScriptRoot.ClinicalSystem
        Get
            Return _clinicalSystem
        End Get
        Set(value As IClinicalUIInteractionManager)
            _clinicalSystem = value
        End Set
    End Property

    ''' <summary>
    ''' Unpin any pinned objects.
    ''' </summary>
    Public Sub UnpinAll() Implements IHostScriptRoot.UnpinAll
        'lose any existing task
        _patientFetched = False
        _patient = Nothing
    End Sub


    'we fetch patients like this because it can take some little time to get the patient from the datasource, and because it's expensive to keep refetching it.
    Dim _patientFetched As Boolean = False
    Dim _patient As Task(Of patient)


    'the host script is responsible for
    'intercepting window.external.Notification function calls and routing them
    'to the appropriate class to deal with it.

    'we configure this by means of a collection 'Notifiers'
    'since this is likely to be system specific it is a customisation point.
    Protected WithEvents _notifier As NotificationManager

    Friend Sub InitialiseNotificationManager(notifier As NotifyIcon, webBrowserCtrl As WebView2) Implements IHostScriptRoot.InitialiseNotificationManager
        _notifier = New NotificationManager(notifier, webBrowserCtrl)
    End Sub

    Friend Sub KillNotificationManager() Implements IHostScriptRoot.KillNotificationManager
        _notifier.Dispose()
    End Sub

    Protected Function CalculateApiState() As domain.browserInfo.APIStates
        Select Case _clinicalSystem?.State <> ClinicalUIInteractionManager.States.LoggedIn
            Case True
                Return domain.browserInfo.APIStates.Unavailable
        End Select

        Try
            Call currentStaff().Wait()
            Return domain.browserInfo.APIStates.Connected
        Catch ex As Exception
            MyTrace.HostScript.TraceEvent(TraceEventType.Error, 0, "browserInfo: Exception in CalculateAPIState getting current staff: {0}", ex)
            Return domain.browserInfo.APIStates.Unavailable
        End Try
    End Function

    Protected Async Function FetchPatient() As Task(Of zallevelDomain.patient)
        If Not _patientFetched OrElse _patient.IsCanceled OrElse _patient.IsFaulted Then
            _patient = _clinicalSystem.GetCurrentPatient()
            _patientFetched = True
        End If

        Dim dest = Await _patient

        Return zallevelDomain.patient.From(dest)
    End Function

    Async Function currentStaff() As Task(Of String)
        Return Await MakeCall(Function() staff.From(ClinicalSystem.Staff))
    End Function

    Protected Async Function MakeCall(callback As Action) As Task
        Await MakeCall(Function()
                           callback()
                           Return Nothing
                       End Function)
    End Function

    'this should be a neatly incapsulated way of offloading the marshalling of all 
    'calls in to SystemTrayMenu (including calls back to the browser thread) to a separate thread, having 
    'caught any exceptions, and then returning the response to the caller to be handled
    Protected Async Function MakeCall(callback As Func(Of Object)) As Task(Of String)

        Dim theResult As Object = Nothing
        Try
            theResult = Await Task.Run(callback)
        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
        Return fastJSON.JSON.ToJSON(New WebViewResponse With {.result = theResult}, serialisationParameters)
    End Function
End Class
