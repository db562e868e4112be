''' <summary>
''' Extends HostScriptv1 with a patient-id dialect setting and three script-callable helpers.
''' TranslatePatientId reads the stored dialect unless the caller passes a nonzero one. It then
''' either passes a local id through or converts a national number via ClinicalSystem. Sleep,
''' SpawnNotification and Log each run their work inside MakeCall, await it, and trace through
''' MyTrace.HostScript. The class is COM-visible with a dual interface and demands full trust from
''' callers.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Class HostScriptv2
    Inherits HostScriptv1

#Region "When the difference between a valid .s in zallevel and a .js in chromium and an .csx in roslyn matters"

    ''' <summary>
    ''' Defaults to NHSNumber, so a script that never sets the dialect has its ids translated from
    ''' national numbers.
    ''' </summary>
    Private _patientIdDialect As PatientIdDialects = PatientIdDialects.NHSNumber
    Public Property PatientIdDialect As PatientIdDialects
        Get
            Return _patientIdDialect
        End Get
        Set(value As PatientIdDialects)
            _patientIdDialect = value
        End Set
    End Property

    Public Sub SetPatientIdDialect(value As PatientIdDialects)
        PatientIdDialect = value
    End Sub
    ''' <summary>
    ''' No return type is declared, so the enum value comes back boxed as Object.
    ''' </summary>
    Public Function GetPatientIdDialect()
        Return PatientIdDialect
    End Function

    ''' <summary>
    ''' A zero argument means "use the instance setting", so an enum member whose value is zero
    ''' cannot be chosen explicitly. For example, with the argument left at 0 and PatientIdDialect
    ''' set to localId, "123" comes back unchanged.
    ''' </summary>
    Protected Overrides Function TranslatePatientId(inputPatientId As String, Optional givenPatientIdDialect As PatientIdDialects = 0) As String
        ' Null and empty ids are rejected before any dialect is chosen, so neither branch ever
        ' sees them.
        If String.IsNullOrEmpty(inputPatientId) Then Throw New ArgumentNullException(NameOf(inputPatientId))
        Dim dialect As PatientIdDialects = If(givenPatientIdDialect = 0, PatientIdDialect, givenPatientIdDialect)
        Select Case dialect
            Case PatientIdDialects.localId
                MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "TranslatePatient: Using localId dialect, no translation needed on {0}", inputPatientId)
                Return inputPatientId
            Case PatientIdDialects.NHSNumber
                Dim translated As String = ClinicalSystem.NationalPIDToLocal(inputPatientId)
                MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "TranslatePatient: Using NHSNumber dialect, before=""{0}"", after=""{1}""", inputPatientId, translated)
                Return translated
            ' Any dialect value other than the two handled, including an out-of-range value stored
            ' through the property, ends here.
            Case Else
                Throw New InvalidOperationException("Unexpected PatientIdDialect")
        End Select
    End Function
#End Region

#Region "Methods to get old HostScript to behave like new HostScript"
    ''' <summary>
    ''' Thread.Sleep blocks whichever thread MakeCall runs the delegate on for the full timeout; the
    ''' returned task completes only after that.
    ''' </summary>
    Public Async Function Sleep(millisecondsTimeout As Integer) As Task
        Await MakeCall(Sub()
                           MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "Sleep: millisecondsTimeout={0}", millisecondsTimeout)
                           System.Threading.Thread.Sleep(millisecondsTimeout)
                           MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "Sleep: Finished")
                       End Sub)
    End Function

#End Region

    ''' <summary>
    ''' Takes a JSON string, deserializes it with fastJSON into a domain.notification, and returns
    ''' "ok" or "ignored". Failures are traced at Error level and rethrown to the caller.
    ''' </summary>
    Public Async Function SpawnNotification(params As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "SpawnNotification")
                                  Try
                                      If params Is Nothing Then Throw New ArgumentNullException(NameOf(params))
                                      Dim n As domain.notification = fastJSON.JSON.ToObject(params, GetType(domain.notification))

                                      Dim retval As String
                                      ' AndAlso short-circuits, so Spawn is never called on a
                                      ' missing or disposed notifier. Only a true result from
                                      ' Spawn yields "ok".
                                      If _notifier IsNot Nothing AndAlso Not _notifier.Disposed AndAlso _notifier.Spawn(n) Then retval = "ok" Else retval = "ignored"
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "SpawnNotification: {0}", retval)
                                      Return retval
                                  Catch ex As Exception
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Error, 0, "SpawnNotification: {0}", ex)
                                      Throw
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' Null and empty messages are replaced with visible markers, so each call still produces a
    ''' readable trace entry.
    ''' </summary>
    Public Async Function Log(message As String) As Task
        Await MakeCall(Sub()
                           If message Is Nothing Then message = "[null]"
                           If message = String.Empty Then message = "[empty string]"
                           MyTrace.HostScript.TraceEvent(TraceEventType.Information, 0, message)
                       End Sub)
    End Function
End Class
