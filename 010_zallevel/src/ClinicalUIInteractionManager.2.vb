' Declares the connection-state enumeration and the contract a host uses to work with a clinical
' system: reading the logged-in organisation and staff, finding and revealing patients, listing,
' booking, arriving and cancelling appointments, and attaching files, coded data and readings to a
' patient record. The connection check and the two current-patient lookups return tasks and must
' be awaited, while the other calls are synchronous. Listeners learn of logins, logouts and state
' changes through the three events.
Imports calvovio.library
Imports calvovio.library.domain
Imports System.Threading.Tasks

''' <summary>
''' Each member has an explicit number, so a value stored or compared as an integer keeps its
''' meaning if the members are reordered.
''' </summary>
Public Enum ConnectionStates
  Unknown = 0
  Disabled = 1
  Disconnected = 2
  Connected = 3
  Connecting = 4
  NotExpected = 5
End Enum

Public Interface IClinicalUIInteractionManager
  Property RaiseEvents As Boolean
  ReadOnly Property State As ClinicalUIInteractionManager.States
  ReadOnly Property Organisation As calvovio.library.domain.organisation
  ReadOnly Property Staff As calvovio.library.domain.staff
  ReadOnly Property APIID As ClinicalAPI.identifiers
  ReadOnly Property ClinicalActive As Boolean

  ' WARNING : do not change method signatures of these events
  Event UserLoggedIn(sender As Object, e As EventArgs)
  Event UserLoggedOut(sender As Object, e As EventArgs)
  Event StateChanged(sender As Object, e As StateChangeEventArgs)

  Function IsClinicalConnectionExpected() As Boolean
  ''' <summary>
  ''' This check returns a task, unlike IsClinicalConnectionExpected, so its result is only known
  ''' once awaited.
  ''' </summary>
  Function IsConnectedToClinical() As Task(Of Boolean)
  Sub RevealPatient(patientId As String)

  Function GetCurrentPatient() As Task(Of patient)
  Function GetCurrentPatientId() As Task(Of String)
  Function SearchForPatient(criteria As zallevel.domain.patient_search_criteria) As zallevel.domain.patient_search_results

  ''' <summary>
  ''' Both multi-code attach calls take a coded_data_list, whereas AttachFileToClinicalRecord below
  ''' takes a single coded_data item.
  ''' </summary>
  Function AttachFileToClinicalRecordWithCodes(params As attach_params_file, codes As coded_data_list) As String
  Function AttachFileToClinicalMultiple(params As attach_params_multiple_files, codes As coded_data_list) As String

  Function PatientAppointments(patientId As String, startDate As DateTime, endDate As DateTime) As appointment_slot_list
  Function PatientAttachmentList(patientId As String, startDate As DateTime) As patient_attachment_download_list
  Function PatientAttachment(patientId As String, attachmentId As String) As patient_attachment_data

  Function ArrivePatient(id As String, appointmentId As String) As String
  Function FetchPatient(id As String) As patient
  Function BookedAppointments(minsBefore As Integer, minsAfter As Integer) As appointment_slot_list
  Function StaffAppointments(startDate As DateTime, endDate As DateTime, staffId As String) As appointment_slot_list

  ''' <summary>
  ''' When omitted, slotType defaults to Nothing and includePast to False.
  ''' </summary>
  Function GetAvailableAppointments(startDate As DateTime, endDate As DateTime, Optional slotType As String = Nothing, Optional includePast as Boolean = false) As appointment_slot_list

  ''' <summary>
  ''' The filter arrays default to Nothing and minGroups to 10 when omitted;
  ''' CountAvailableAppointments takes the same filters without minGroups.
  ''' </summary>
  Function PaginatedGetAvailableAppointments(startDate As DateTime, endDate As DateTime, Optional slotTypes As String() = Nothing, Optional locations As String() = Nothing, Optional clinicians As String() = Nothing, Optional minGroups As Integer = 10) As appointment_slot_list

  Function CountAvailableAppointments(startDate As DateTime, endDate As DateTime, Optional slotTypes As String() = Nothing, Optional locations As String() = Nothing, Optional clinicians As String() = Nothing) As Integer

  Function BookAppointment(id As String, staffId As String, appointmentId As String, startDate As DateTime) As String
  Function CancelAppointment(patientId As String, appointmentId As String) As String
  Function AttachFileToClinicalRecord(params As attach_params_file, coding As calvovio.library.domain.coded_data) As String
  Function NationalPIDToLocal(nationalId As String) As String
  Function AttachBPReadingToClinicalRecord(params As attach_params_bp) As String
  Function AppointmentOwners() As IEnumerable(Of appointment_owner)
  Function GetLocations() As IEnumerable(Of calvovio.library.domain.site)
  ''' <summary>
  ''' Every payload argument is typed Object, so the compiler checks nothing about their shapes at
  ''' the call site.
  ''' </summary>
  Function AttachToClinical(id As String, info As Object, freeText As Object, codes As Object, urls As Object, attachments As Object) As String

End Interface
