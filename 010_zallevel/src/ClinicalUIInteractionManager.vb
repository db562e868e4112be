Option Explicit On
Imports calvovio.library
Imports calvovio.library.domain
Imports System.IO
Imports calvovio.library.ClinicalAPI
Imports zallevel.domain

'''
''' Provides the highest level UI access to EMIS-web, abstracted away in a
''' simpler format.
'''
Public Class ClinicalUIInteractionManager
    Implements IClinicalUIInteractionManager

    Public Event UserLoggedIn(sender As Object, e As EventArgs) Implements IClinicalUIInteractionManager.UserLoggedIn
    Public Event UserLoggedOut(sender As Object, e As EventArgs) Implements IClinicalUIInteractionManager.UserLoggedOut
    Public Event StateChanged(sender As Object, e As StateChangeEventArgs) Implements IClinicalUIInteractionManager.StateChanged

    Private _timer As New Threading.Timer(AddressOf doTick)

    '' Configuration singleton
    Private _config As configuration.user

    ''' <summary>
    ''' Holds a Task which will be completed when all pending state gathering activities have done
    ''' (and subsequently no more state changes really should occur).
    ''' If Nothing, no task has even been started
    ''' </summary>
    Private stateGathering As Task

    '' Our reference to another thread which we use to send emis web initialisation calls into
    Private ReadOnly clinicalThread As IStaThread

    Private _theAPI As IClinicalAPI

    Private clincalActive As Boolean

    Private _staff As calvovio.library.domain.staff
    Private _organisation As calvovio.library.domain.organisation

    Property ClinicalActive As Boolean Implements IClinicalUIInteractionManager.ClinicalActive
        Get
            Return clincalActive
        End Get
        Private Set(value As Boolean)
            clincalActive = value
        End Set
    End Property

    ReadOnly Property APIID As ClinicalAPI.identifiers Implements IClinicalUIInteractionManager.APIID
        Get
            Return _config.API
        End Get
    End Property

    ReadOnly Property Staff As calvovio.library.domain.staff Implements IClinicalUIInteractionManager.Staff
        Get
            If _state <> States.LoggedIn Then
                Throw New InvalidOperationException("API is not connected")
            End If

            Return _staff
        End Get
    End Property

    ReadOnly Property Organisation As calvovio.library.domain.organisation Implements IClinicalUIInteractionManager.Organisation
        Get
            If _state <> States.LoggedIn Then
                Throw New InvalidOperationException("API is not connected")
            End If

            Return _organisation
        End Get
    End Property

    Public Sub New(_clinicalThread As IStaThread)
        clinicalThread = _clinicalThread

        '' +++ setup / initialize the configuration
        _config = New configuration.user
        If _config.Exists Then
            _config.Load()
        End If

    End Sub


    ''' <summary>
    ''' If our timed checks are running, pauses them
    ''' </summary>
    Private Sub PauseTimer()
        _timer.Change(-1, -1)
    End Sub

    ''' <summary>
    ''' If our timer is off, set it going again
    ''' </summary>
    Private Sub ResumeTimer(immediate As Boolean)
        If immediate Then
            _timer.Change(0, 1000)
        Else
            _timer.Change(1000, 1000)
        End If
    End Sub

    '' +++ provide callbacks to retrieve settings from persistent (backed-by-disk)
    '' storage so that we can properly re-setup with no user interaction...

    Private Sub GetSettingForAPI(sender As Object, args As GetSettingEventArgs)
        If args Is Nothing Then Throw New ArgumentNullException("args")
        If args.key Is Nothing Then Throw New ArgumentNullException("args.key")

        If _config.Store.ContainsKey(args.key) Then
            args.value = _config.Store.Item(args.key)
        Else
            args.value = Nothing
        End If
    End Sub

    Private Sub PersistSettingForAPI(sender As Object, args As PersistSettingEventArgs)
        If args Is Nothing Then Throw New ArgumentNullException("args")
        If args.key Is Nothing Then Throw New ArgumentNullException("args.key")

        If args.value = Nothing Then
            _config.Store.Remove(args.key)
        Else
            _config.Store(args.key) = args.value
        End If

        _config.Persist()

    End Sub

    Private Sub StateHasChanged(newState As States)
        MyTrace.ClinicalUIInteractionManager.TraceEvent(TraceEventType.Verbose, 0, "StateHasChanged.  Was {0} now {1}", _state, newState)
        RaiseEvent StateChanged(Me, New StateChangeEventArgs(newState, _state))
        _state = newState
        Select Case _state
            Case States.LoggedIn
                RaiseEvent UserLoggedIn(Me, EventArgs.Empty)

            Case States.LoggedOut
                RaiseEvent UserLoggedOut(Me, EventArgs.Empty)
        End Select
    End Sub

    '' If we believe ourself to be connected to the clinical API
    '' completely disconnect and close down that API operation.
    '' On completion of this method there should be no chance of any
    '' subsequent call to the API succeeding
    Private Sub Teardown()
        '' Nothing to do if never setup?
        If _theAPI IsNot Nothing Then
            _theAPI.Teardown()
            _theAPI = Nothing
        End If
        _staff = Nothing
        _organisation = Nothing
    End Sub

    '' API calls are made via zallevel.iop.globalthread 
    '' This function makes the appropriate wrapping call, captures any calvovio exceptions 
    '' and attempts to re-connect, re-login etc if the exception was specific to a closed session
    Private Function MakeCall(Of T)(action As Func(Of T)) As T
        Try
            Return action.Invoke()
        Catch excp As MISISAPIException
            '' If we believe the exception was caused by a session which is now closed and can be reopened, make one last attempt
            If CanRetryAfterReconnection(excp.Message) Then
                '' Now teardown our API, including the underlying HTTP layer which is the root cause of the "closed session".
                Teardown()

                '' Force machine down to the closed state...
                Dim neWState As States = GatherState()

                If neWState = States.LoggedIn Then
                    Return action.Invoke()
                End If

                '' +++ we're in some other state, raise an exception, could not re-establish connection to API
                If excp.Message.ToLower.Contains("no connection could be made because the target machine actively refused it") AndAlso excp.Message.ToLower.Contains("emis api failed when calling clinical system") Then
                    Throw New InvalidOperationException("Connection to EMIS failed, please restart EMIS Web")
                Else
                    Throw New InvalidOperationException("API is not connected")
                End If
            End If

            '' No choice but to throw this exception up the stack
            Throw
        End Try
    End Function
    Private Sub MakeCall(action As Action)
        MakeCall(Of Object)(Function()
                                action.Invoke()

                                Return Nothing
                            End Function)
    End Sub

    '' Does the supplied error message indicate that we were attempting to do something
    '' in an already open session with the underlying http layer, and that we now need to
    '' reconnect
    Private Function CanRetryAfterReconnection(message As String) As Boolean
        Dim l As String = message.ToLower

        Return l.Contains("the session has expired or is not valid") _
            OrElse l.Contains("invalid sessionid") _
            OrElse l.Contains("invalid session id") _
            OrElse l.Contains("no connection could be made because the target machine actively refused it")
    End Function


    Function Attachments(patientId As String, startDate As Date) As calvovio.library.domain.patient_attachment_download_list
        If String.IsNullOrEmpty(patientId) Then Throw New ArgumentNullException("patientId")

        Return MakeCall(Of calvovio.library.domain.patient_attachment_download_list)(Function() As calvovio.library.domain.patient_attachment_download_list
                                                                                      Return _theAPI.patient_attachments(patientId, startDate)
                                                                                  End Function)
    End Function

    Private Function GatherState() As States
        Dim api As IClinicalAPI
        Dim st As New Stopwatch

        Try
            If MyTrace.ClinicalUIInteractionManager.Switch.ShouldTrace(TraceEventType.Verbose) Then
                st.Start()
            End If
            '' Are we even setup?
            If _theAPI Is Nothing Then

                '' Get a new API, not yet not setup
                api = FromId(_config.API)

                '' Does the API object think the clinical system is present/active at all?
                If api.is_active = False Then
                    ClinicalActive = False
                    MyTrace.ClinicalUIInteractionManager.TraceEvent(TraceEventType.Verbose, 0, "GatherState: Clinical is_active=false")
                    Return States.LoggedOut
                End If
                ClinicalActive = True

                '' Setup will post the message to the interaction thread and 
                '' await the reply.  THIS WILL TAKE TIME AND IS A VERY BAD THING
                '' TO DO FROM THE UI THREAD.  BUT IT HAS TO HAPPEN OR NO INITIALISATION.
                Dim logFile As XMLLogFile = Nothing
                If configuration.application.GetInstance().DevAids Then
                    logFile = New XMLLogFile(XMLLogFile.UserApplicationData)
                End If

                If TypeOf (api) Is IClinicalAPIPersistentSettings Then
                    Dim cast As IClinicalAPIPersistentSettings = CType(api, IClinicalAPIPersistentSettings)
                    AddHandler cast.GetSetting, AddressOf GetSettingForAPI
                    AddHandler cast.PersistSetting, AddressOf PersistSettingForAPI
                End If

                '' A Setup call will go immediately to the javascript interaction function
                '' and start EMIS Web (usually)
                Try
                    clinicalThread.Send(Sub() api.Setup(logFile, _config.ConnectionParameters, IClinicalAPI.Options.Synchronise))
                Catch calvovioAuth As MISISAPILogonException
                    MyTrace.ClinicalUIInteractionManager.TraceEvent(TraceEventType.Error, 0, "GatherState: CALVOVIO Exception in Setup: {0}", calvovioAuth)
                    '' EMIS WEB / HealthWatch defaults to logged out
                    Return States.LoggedOut
                End Try
            Else
                api = _theAPI
                If api.is_active = False Then
                    MyTrace.ClinicalUIInteractionManager.TraceEvent(TraceEventType.Verbose, 0, "GatherState: Clinical is_active=false")
                    Teardown()
                    Return States.LoggedOut
                End If

            End If

            '' +++ Don't blow a gasket if we've already been setup and the session is active

            If _staff Is Nothing Then
                Try
                    _staff = api.staff_getcurrent()
                Catch excp As MISISAPIException
                    MyTrace.ClinicalUIInteractionManager.TraceEvent(TraceEventType.Error, 0, "GatherState: Exception in staff_getcurrent: {0}", excp)
                    If api IsNot _theAPI Then api.Teardown()
                    Teardown()
                    Return States.LoggedOut
                End Try
            End If

            '' lazy-load
            If _organisation Is Nothing Then
                Try
                    _organisation = api.primary_organisation
                Catch excp As MISISAPIException
                    MyTrace.ClinicalUIInteractionManager.TraceEvent(TraceEventType.Error, 0, "GatherState: Exception in primary_organisation: {0}", excp)
                    If api IsNot _theAPI Then api.Teardown()
                    Teardown()
                    Return States.LoggedOut
                End Try
            End If

            '' if there were previous attempts to read the staff (meaning emisweb is probably
            '' on the loading / login screen), but it has now successfully completed the 
            '' login process
            _theAPI = api
            Return States.LoggedIn

        Catch excp As Exception
            MyTrace.ClinicalUIInteractionManager.TraceEvent(TraceEventType.Error, 0, "GatherState: Unhandled exception: {0}", excp)
            Throw
        Finally
            If MyTrace.ClinicalUIInteractionManager.Switch.ShouldTrace(TraceEventType.Verbose) Then
                st.Stop()
                MyTrace.ClinicalUIInteractionManager.TraceEvent(TraceEventType.Verbose, 0, "GatherState->{0}, elapsed={1}", GatherState, st.Elapsed)
            End If
        End Try

    End Function


    Function IsClinicalConnectionExpected() As Boolean Implements IClinicalUIInteractionManager.IsClinicalConnectionExpected
        '' no / 0 clinical system should always act as if it were connected
        Return APIID <> ClinicalAPI.identifiers.none AndAlso APIID <> CType(0, ClinicalAPI.identifiers)
    End Function

    Private Sub CheckForChangeOfState()

        '' Wrapping call in a task allows detection of which state 
        '' changes might be still in progress by the .NET framework.
        '' It can also be used to just let these changes gather asynchronously
        '' We'll run this task / thread immediately
        Dim gatheringTask As New Task(Sub()

                                      End Sub)

        stateGathering = gatheringTask
        Try
            '' causes configuration to be saved if changed by
            '' the underlying API
            Dim updatedState As States = GatherState()
            If updatedState <> _state Then
                StateHasChanged(updatedState)

            End If
        Finally
            '' Then really kick it off
            gatheringTask.Start()
        End Try

    End Sub


    Private Sub doTick()

        '' prevent some reentrancy issues
        PauseTimer()

        Try

            '' Check for and raise events for any state changes
            CheckForChangeOfState()

        Catch ex As Exception
            MyTrace.ClinicalUIInteractionManager.TraceEvent(TraceEventType.Error, 0, "{0}", ex)
        Finally
            ResumeTimer(False)
        End Try

    End Sub


#Region "State Machinery"

    '' Physical state (if any) we are currently operating in
    Public Enum States

        LoggedOut

        '' API states(variations) in which we expect to be in one of the many LoggedIn states
        '' or possibly LoggedOut (should the login be aborted or fail)
        LoggedIn
        Connecting

    End Enum

    Private _raiseEvents As Boolean = False
    ReadOnly Property State As States Implements IClinicalUIInteractionManager.State
        Get
            Return _state
        End Get
    End Property
    Property RaiseEvents As Boolean Implements IClinicalUIInteractionManager.RaiseEvents
        Get
            Return _raiseEvents
        End Get
        Set(value As Boolean)
            _raiseEvents = value
            If value Then
                ResumeTimer(True)
            Else
                PauseTimer()
            End If
        End Set
    End Property
    Private _state As States = States.Connecting

    Public Function AttachFileToClinicalRecord(params As attach_params_file, coding As coded_data) As String Implements IClinicalUIInteractionManager.AttachFileToClinicalRecord
        Dim codeList As New coded_data_list()
        If coding IsNot Nothing Then
            codeList.Add(coding)
        End If

        Return AttachFileToClinicalRecordWithCodes(params, codeList)
    End Function

    Public Function AttachFileToClinicalRecordWithCodes(params As attach_params_file, codes As coded_data_list) As String Implements IClinicalUIInteractionManager.AttachFileToClinicalRecordWithCodes
        Dim file_list(-1) As attach_params_file
        If params.Data IsNot Nothing Then
            file_list = New attach_params_file() {params}
        End If

        Dim multiples As attach_params_multiple_files = CType(params, attach_params_multiple_files)
        multiples.Title = params.Title
        multiples.Attachments = file_list

        Return AttachFileToClinicalMultiple(multiples, codes)
    End Function

    Public Function AttachFileToClinicalMultiple(params As attach_params_multiple_files, codes As coded_data_list) As String Implements IClinicalUIInteractionManager.AttachFileToClinicalMultiple
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        If params Is Nothing Then Throw New ArgumentNullException("params")
        If String.IsNullOrEmpty(params.PatientId) Then Throw New ArgumentNullException("PatientId")
        If String.IsNullOrEmpty(params.StaffId) Then Throw New ArgumentNullException("StaffId")
        If Not params.DateAttached.HasValue Then Throw New ArgumentNullException("DateAttached")

        '' create the CALVOVIO domain descriptor for the document
        Dim details As New patient_attachment_info() With {
            .Id = params.PatientId,
            .Title = params.Title,
            .Heading = params.Heading,
            .Detail = params.Detail,
            .DateAttached = params.DateAttached.Value,
            .StaffId = params.StaffId,
            .StaffGUID = params.StaffGuid
        }

        If params.Urls IsNot Nothing Then
            For Each ipar As attach_params_url In params.Urls
                Dim src As New calvovio.library.domain.attachment_url() With {.Url = ipar.Url, .Comments = ipar.Comments}
                details.Urls.Add(src)
            Next
        End If

        If codes IsNot Nothing Then
            details.Coding.AddRange(codes)
        End If

        Dim items As New List(Of calvovio.library.domain.patient_attachment_data)
        If params.Attachments IsNot Nothing Then
            For Each iparAttachment As attach_params_file In params.Attachments

                ' Strategy for now is to take a 'sanitized' version of the original name only if necessary.
                Dim att As New calvovio.library.domain.patient_attachment_data() With {.Name = SanitizeName(iparAttachment.Name)}
                Try
                    att.Data = Convert.FromBase64String(iparAttachment.Data)
                Catch ex As FormatException

                    Throw New ArgumentException("Could not convert Data. A valid base64 string is required", ex)
                End Try
                items.Add(att)

            Next
        End If

        Dim results() As calvovio.library.domain.patient_attachment_data = items.ToArray
        '' add these to the database, gather the reference ids
        Return MakeCall(Of String)(Function() _theAPI.patient_attach(params.PatientId, details, results, False))
    End Function

    '' strategy now is to replace all invalid file path characters with
    '' and underscore character '_'
    'https:'github.com/mono/mono/blob/master/mcs/class/corlib/System.IO/Path.cs
    Private Function SanitizeName(name As String) As String
        '' The '?' need to be replaced because windows chokes to death on these things
        For Each invalidCharacter As Char In Path.GetInvalidFileNameChars
            name = Replace(name, invalidCharacter, "_")
        Next
        Dim chars As New List(Of Char)
        For Each c As Char In name.ToCharArray
            If c >= " " AndAlso c <= "z" Then
                chars.Add(c)
            Else
                chars.Add("_"c)
            End If
        Next

        Return New String(chars.ToArray)

    End Function


    Public Function AttachBPReadingToClinicalRecord(params As attach_params_bp) As String Implements IClinicalUIInteractionManager.AttachBPReadingToClinicalRecord
        If _state <> States.LoggedIn Then Throw New InvalidOperationException("API is not connected")

        If params Is Nothing Then Throw New ArgumentNullException("params")
        If String.IsNullOrEmpty(params.PatientId) Then Throw New ArgumentNullException("PatientId")
        If String.IsNullOrEmpty(params.StaffId) Then Throw New ArgumentNullException("StaffId")
        If Not params.DateAttached.HasValue Then Throw New ArgumentNullException("DateAttached")

        If params.Systolic <= 0 Then Throw New ArgumentOutOfRangeException("Systolic", params.Systolic, "Must be a numeric value > 0")
        If params.Diastolic <= 0 Then Throw New ArgumentOutOfRangeException("Diastolic", params.Diastolic, "Must be a numeric value > 0")

        Return MakeCall(Of String)(Function() _theAPI.patient_attach_bp(params))

    End Function

    Public Function PatientAppointments(patientId As String, startDate As Date, endDate As Date) As calvovio.library.domain.appointment_slot_list Implements IClinicalUIInteractionManager.PatientAppointments
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If
        If String.IsNullOrEmpty(patientId) Then Throw New ArgumentNullException("PatientId")

        Return MakeCall(Of calvovio.library.domain.appointment_slot_list)(Function() _theAPI.patient_appointments(patientId, startDate, endDate, False))

    End Function

    Public Function PatientAttachmentList(patientId As String, startDate As Date) As calvovio.library.domain.patient_attachment_download_list Implements IClinicalUIInteractionManager.PatientAttachmentList
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If
        If String.IsNullOrEmpty(patientId) Then Throw New ArgumentNullException("PatientId")

        Return MakeCall(Of calvovio.library.domain.patient_attachment_download_list)(Function() _theAPI.patient_attachments(patientId, startDate))
    End Function

    Public Function PatientAttachment(patientId As String, attachmentId As String) As calvovio.library.domain.patient_attachment_data Implements IClinicalUIInteractionManager.PatientAttachment
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If
        If String.IsNullOrEmpty(patientId) Then Throw New ArgumentNullException("PatientId")
        If String.IsNullOrEmpty(attachmentId) Then Throw New ArgumentNullException("attachmentId")

        Return MakeCall(Of calvovio.library.domain.patient_attachment_data)(Function() _theAPI.patient_attachment(patientId, attachmentId))
    End Function

    Public Sub RevealPatient(patientId As String) Implements IClinicalUIInteractionManager.RevealPatient
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        '' Why is this called via the UI interation thread?  partly because we might want it to be done
        '' but partly becuase emis web (like a dog) probably will not accept its main window to be brought to the
        '' foreground except by the *exact* same thread as created the initial instance...

        clinicalThread.Send(Sub() MakeCall(Sub() _theAPI.patient_setcurrent(patientId)))

    End Sub


    Function SearchForPatient(criteria As zallevel.domain.patient_search_criteria) As zallevel.domain.patient_search_results Implements IClinicalUIInteractionManager.SearchForPatient
        If criteria Is Nothing Then Throw New ArgumentNullException("criteria")

        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If
        Dim results As zallevel.domain.patient_search_results
        If Not criteria.SomethingSet Then
            results = zallevel.domain.patient_search_results.Empty()
        Else
            results = New domain.patient_search_results(MakeCall(Of calvovio.library.domain.patient_search_results)(Function() _theAPI.patient_search(criteria)))
        End If
        Return results
    End Function


    '' WARNING this API call is not reliable, or should be used purely for informative use
    '' see the docs on the iClinicalAPI for more info
    Friend Function NationalPIDToLocal(nationalId As String) As String
        If String.IsNullOrEmpty(nationalId) Then Throw New ArgumentNullException("nationalId")
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If
        Return MakeCall(Of String)(Function()
                                       Return _theAPI.patient_nationalId_to_localId(nationalId)
                                   End Function)
    End Function
    Private Function IClinicalUIInteractionManager_NationalPIDToLocal(nationalId As String) As String Implements IClinicalUIInteractionManager.NationalPIDToLocal
        Return NationalPIDToLocal(nationalId)
    End Function

    Public Function BookedAppointments(minsBefore As Integer, minsAfter As Integer) As calvovio.library.domain.appointment_slot_list Implements IClinicalUIInteractionManager.BookedAppointments
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        Return MakeCall(Of calvovio.library.domain.appointment_slot_list)(Function() _theAPI.get_booked_appointments(minsBefore, minsAfter, False))

    End Function


    Function StaffAppointments(startDate As Date, endDate As Date, staffId As String) As calvovio.library.domain.appointment_slot_list Implements IClinicalUIInteractionManager.StaffAppointments
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        If String.IsNullOrEmpty(staffId) Then Throw New ArgumentNullException("staffId")

        '' Note this call ensures only the absolute minimum set of
        '' data is retrieved so as to ensure speed.

        '' This does not return until all available appointments have been retrieved

        Return MakeCall(Of calvovio.library.domain.appointment_slot_list)(Function() _theAPI.staff_appointments(startDate, endDate, staffId, True))

    End Function


    Function GetAvailableAppointments(startDate As Date, endDate As Date, Optional slotType As String = Nothing, Optional includePast As Boolean = False) As calvovio.library.domain.appointment_slot_list Implements IClinicalUIInteractionManager.GetAvailableAppointments
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If


        Return MakeCall(Of calvovio.library.domain.appointment_slot_list)(
            Function() _theAPI.get_appointment_slots(startDate, endDate, slotType, includePast))
    End Function


    Public Function PaginatedGetAvailableAppointments(startDate As Date, endDate As Date, Optional slotTypes() As String = Nothing, Optional locations() As String = Nothing, Optional clinicians() As String = Nothing, Optional minGroups As Integer = 10) As calvovio.library.domain.appointment_slot_list Implements IClinicalUIInteractionManager.PaginatedGetAvailableAppointments
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If
        Return MakeCall(Of calvovio.library.domain.appointment_slot_list)(Function() _theAPI.paginated_get_appointment_slots(startDate, endDate, slotTypes, locations, clinicians, minGroups))
    End Function

    Public Function CountAvailableAppointments(startDate As Date, endDate As Date, Optional slotTypes() As String = Nothing, Optional locations() As String = Nothing, Optional clinicians() As String = Nothing) As Integer Implements IClinicalUIInteractionManager.CountAvailableAppointments
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If
        Return MakeCall(Of Integer)(Function() _theAPI.count_appointment_slots(startDate, endDate, slotTypes, locations, clinicians))
    End Function


    Function StaffList() As calvovio.library.domain.staff_list
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        Return MakeCall(Of calvovio.library.domain.staff_list)(Function() _theAPI.staff_list)
    End Function


    Function BookAppointment(id As String, staffId As String, appointmentId As String, startDate As Date) As String Implements IClinicalUIInteractionManager.BookAppointment
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        Return MakeCall(Of String)(Function() _theAPI.book_appointment(id, staffId, appointmentId, startDate))
    End Function


    Function CancelAppointment(patientId As String, appointmentId As String) As String Implements IClinicalUIInteractionManager.CancelAppointment
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        Return MakeCall(Of String)(Function() _theAPI.cancel_appointment(patientId, appointmentId))
    End Function


    Function AppointmentSlotTypeList() As calvovio.library.domain.appointment_slot_type_list
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        Return MakeCall(Of calvovio.library.domain.appointment_slot_type_list)(Function() _theAPI.appointment_slot_types)
    End Function


    Function ArrivePatient(id As String, appointmentId As String) As String Implements IClinicalUIInteractionManager.ArrivePatient
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        Return MakeCall(Of String)(Function() _theAPI.arrive_patient(id, appointmentId))
    End Function


    Function FetchPatient(id As String) As calvovio.library.domain.patient Implements IClinicalUIInteractionManager.FetchPatient
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        '' Dont want the extended demographic because it takes far longer to
        '' run as it by definition is populating a lot of information that we almost never intend
        '' to use.
        Return MakeCall(Of calvovio.library.domain.patient)(Function() _theAPI.patient_demographic(id, False))
    End Function

    '' Gather the list of appointment owners
    Function AppointmentOwners() As IEnumerable(Of appointment_owner) Implements IClinicalUIInteractionManager.AppointmentOwners
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        Return MakeCall(Of IEnumerable(Of appointment_owner))(Function() _theAPI.appointment_owners)
    End Function

    Function GetLocations() As IEnumerable(Of calvovio.library.domain.site) Implements IClinicalUIInteractionManager.GetLocations

        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If

        Return MakeCall(Of IEnumerable(Of calvovio.library.domain.site))(Function() _theAPI.locations)
    End Function


    '' Must always be called via a strict path, ie
    '' the JS must be active and responsive in the HTML page
    '' and the user must not be changing pages
    Function AttachToClinical(id As String, info As Object, freeText As Object, codes As Object, urls As Object, attachments As Object) As String Implements IClinicalUIInteractionManager.AttachToClinical
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If
        If String.IsNullOrEmpty(id) Then Throw New ArgumentNullException("id")

        '' create the CALVOVIO domain descriptor for the document
        Dim details As New patient_attachment_info() With {
            .Id = id,
            .Title = info.Title,
            .Heading = info.Heading,
            .DateAttached = info.DateAttached,
            .StaffId = info.StaffId,
            .StaffGUID = info.StaffGuid
        }

        Dim text As New List(Of String)
        If freeText IsNot Nothing Then
            For Each ipar As String In freeText
                text.Add(ipar)
            Next
        End If

        Dim items_urls As New List(Of calvovio.library.domain.attachment_url)
        If urls IsNot Nothing Then
            For Each ipar As Object In CType(urls, IEnumerable(Of Object))
                Dim src As New calvovio.library.domain.attachment_url() With {.Url = ipar.Url, .Comments = ipar.Comments}
                items_urls.Add(src)
            Next
        End If

        Dim cds As New List(Of calvovio.library.domain.coded_data)
        If codes IsNot Nothing Then
            For Each ipar As Object In CType(codes, IEnumerable(Of Object))
                Dim dataValue As Object = If(ipar Is Nothing, Nothing, ipar.DataValue)
                Dim item As New calvovio.library.domain.coded_data()
                item.CodeScheme = ipar.CodeScheme
                item.CodeValue = ipar.CodeValue
                item.CodeTerm = ipar.CodeTerm
                item.CodeDescriptionId = ipar.CodeDescriptionId
                item.Value = If(dataValue Is Nothing, Nothing, dataValue.Value)
                item.Units = If(dataValue Is Nothing, Nothing, dataValue.UOM)
                item.Description = If(dataValue Is Nothing, Nothing, dataValue.Description)
                item.FreeText = If(dataValue Is Nothing, Nothing, dataValue.FreeText)
                Dim domP = item
                cds.Add(domP)
            Next
        End If

        Dim items As New List(Of calvovio.library.domain.patient_attachment_data)
        If attachments IsNot Nothing Then
            For Each ipar As Object In CType(attachments, IEnumerable(Of Object))
                ' Strategy for now is to take a 'sanitized' version of the original name only if necessary.
                Dim att As New calvovio.library.domain.patient_attachment_data() With {.Name = SanitizeName(ipar.Name)}
                Try
                    att.Data = Convert.FromBase64String(ipar.Data)
                Catch ex As FormatException
                    Throw New ArgumentException("Could not convert Data. A valid base64 string is required", ex)
                End Try
                items.Add(att)
            Next
        End If

        '' add these to the page + database, gather the reference ids
        Return MakeCall(Of String)(Function() _theAPI.base_attach(id, details, text, cds, items_urls, items))
    End Function

    Async Function GetCurrentPatient() As Task(Of calvovio.library.domain.patient) Implements IClinicalUIInteractionManager.GetCurrentPatient
        Dim pid As String = Await GetCurrentPatientId()

        '' Dont want the extended demographic because it takes far longer to
        '' run as it by definition is populating a lot of information that we almost never intend
        '' to use.
        Return MakeCall(Of calvovio.library.domain.patient)(Function() _theAPI.patient_demographic(pid, False))
    End Function

    Async Function GetCurrentPatientId() As Task(Of String) Implements IClinicalUIInteractionManager.GetCurrentPatientId
        If _state <> States.LoggedIn Then
            Throw New InvalidOperationException("API is not connected")
        End If
        Dim currentId As String = Nothing

        Await clinicalThread.Post(Sub()
                                      currentId = MakeCall(Of String)(Function() _theAPI.patient_getcurrent)
                                  End Sub)
        Return currentId
    End Function

    ''' <summary>
    ''' see IClinicalUIInteractionManager for information
    ''' </summary>
    Async Function IsConnectedToClinical() As Task(Of Boolean) _
        Implements IClinicalUIInteractionManager.IsConnectedToClinical

        '' force a state update
        If stateGathering Is Nothing Then
            doTick()
        End If

        Await stateGathering

        Return _state = States.LoggedIn
    End Function

#End Region
End Class
