' Adds two patient operations to the COM-visible v6 host script and reports version 7. Each public
' method runs its body through the inherited MakeCall. The patient operations reject empty inputs
' first. They then convert the incoming patient ID to the localId dialect with TranslatePatientId
' and hand it to ClinicalSystem. The class attributes expose an auto-dual COM interface and demand
' full trust from callers.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading.Tasks
Imports calvovio.library

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Class HostScriptv7
    Inherits HostScriptv6

    Public Overrides Async Function Version() As Task(Of String)
        ' Each subclass overrides Version with its own number, and callers at this level receive
        ' 7.
        Return Await MakeCall(Function() 7)
    End Function

    Public Async Function ArrivePatient(inputPatientId As String, inputAppointmentId As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  ' Both Nothing and an empty string raise ArgumentNullException,
                                  ' so TranslatePatientId only ever sees a non-empty ID.
                                  If String.IsNullOrEmpty(inputPatientId) Then
                                      Throw New ArgumentNullException("inputPatientId")
                                  End If
                                  If String.IsNullOrEmpty(inputAppointmentId) Then
                                      Throw New ArgumentNullException("inputAppointmentId")
                                  End If
                                  ' Only the patient ID is translated to the local dialect. The
                                  ' appointment ID goes to ClinicalSystem as given.
                                  Dim patientId = TranslatePatientId(inputPatientId, HostScriptv1.PatientIdDialects.localId)
                                  Return ClinicalSystem.ArrivePatient(patientId, inputAppointmentId)
                              End Function)
    End Function

    Public Async Function FetchPatientByID(inputPatientId As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  If String.IsNullOrEmpty(inputPatientId) Then
                                      Throw New ArgumentNullException("inputPatientId")
                                  End If
                                  Dim patientId = TranslatePatientId(inputPatientId, HostScriptv1.PatientIdDialects.localId)
                                  ' The raw record from ClinicalSystem is wrapped by
                                  ' domain.patient.From before it is returned.
                                  Return domain.patient.From(ClinicalSystem.FetchPatient(patientId))
                              End Function)
    End Function

End Class
