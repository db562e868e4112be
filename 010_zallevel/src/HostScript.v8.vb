' Adds attaching a file with clinical codes and listing a patient's appointments in a date range,
' and reports version 8. AttachWithCodes deserializes two JSON strings with fastJSON. It converts
' each codedDataWithValue into a codedData inside a coded_data_list and translates the patient ID
' held in the parameters object. It then passes both to ClinicalSystem, tracing entry, result and
' any error. PatientAppointments parses two date strings, translates the patient ID and wraps the
' ClinicalSystem result in appointmentSlots.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading.Tasks
Imports calvovio.library
Imports fastJSON

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Class HostScriptv8
    Inherits HostScriptv7

    Public Overrides Async Function Version() As Task(Of String)
        Return Await MakeCall(Function() 8)
    End Function

    Public Async Function AttachWithCodes([params] As String, codes As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  ' Runs before any validation, so every call is traced, including
                                  ' ones that later fail.
                                  MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "AttachWithCodes")

                                  Try
                                      If [params] Is Nothing OrElse IsDBNull([params]) Then Throw New ArgumentNullException("params")
                                      If codes Is Nothing OrElse IsDBNull(codes) Then Throw New ArgumentNullException("coding")

                                      ' The params text must match the attach_params_file shape. A
                                      ' parse failure is thrown inside the Try, so it is traced
                                      ' and rethrown like any other error.
                                      Dim inputAttachParams As attach_params_file = JSON.ToObject([params], GetType(attach_params_file))
                                      Dim outputCodedDataList As New calvovio.library.domain.coded_data_list
                                      ' Codes must be a JSON array of codedDataWithValue objects.
                                      ' An empty array yields an empty coded_data_list that is
                                      ' still passed to ClinicalSystem.
                                      Dim deJsonCodes = JSON.ToObject(codes, GetType(List(Of domain.codedDataWithValue)))
                                      For Each inputCode As domain.codedDataWithValue In deJsonCodes
                                          ' Entries are converted one at a time, so the output
                                          ' list keeps the input order.
                                          Dim outputCode As domain.codedData = domain.codedData.From(inputCode)
                                          outputCodedDataList.Add(outputCode)
                                      Next
                                      ' PatientId is overwritten on the deserialized object
                                      ' itself, so ClinicalSystem receives the local-dialect ID
                                      ' inside the same parameters it attaches with.
                                      inputAttachParams.PatientId = TranslatePatientId(inputAttachParams.PatientId, HostScriptv1.PatientIdDialects.localId)
                                      Dim result = ClinicalSystem.AttachFileToClinicalRecordWithCodes(inputAttachParams, outputCodedDataList)

                                      MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "AttachWithCode: result=""{0}""", result)

                                      Return result

                                  Catch ex As Exception
                                      ' The full exception is logged. The bare Throw then rethrows
                                      ' it with its original stack trace, so the error still
                                      ' reaches MakeCall.
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Error, 0, "AttachWithCode: {0}", ex)
                                      Throw
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' Unlike the other methods, this one returns Task(Of Object), carrying the appointmentSlots
    ''' object.
    ''' </summary>
    Public Async Function PatientAppointments(inputPatientId As String, startDateString As String, endDateString As String) As Task(Of Object)
        Return Await MakeCall(Function()
                                  If String.IsNullOrEmpty(inputPatientId) Then
                                      Throw New ArgumentNullException("inputPatientId")
                                  End If
                                  If String.IsNullOrEmpty(startDateString) Then
                                      Throw New ArgumentNullException("startDateString")
                                  End If
                                  If String.IsNullOrEmpty(endDateString) Then
                                      Throw New ArgumentNullException("endDateString")
                                  End If
                                  ' Convert.ToDateTime parses using the current culture, so the
                                  ' day and month order of a numeric date depends on the host's
                                  ' settings. Text that cannot be parsed throws FormatException.
                                  ' Nothing checks that the start date is before the end date.
                                  Dim startDate = Convert.ToDateTime(startDateString)
                                  Dim endDate = Convert.ToDateTime(endDateString)

                                  Dim patientId = TranslatePatientId(inputPatientId, HostScriptv1.PatientIdDialects.localId)
                                  ' The ClinicalSystem result is converted by
                                  ' appointmentSlots.From before it is returned.
                                  Dim appointments As domain.appointmentSlots = domain.appointmentSlots.From(ClinicalSystem.PatientAppointments(patientId, startDate, endDate))
                                  Return appointments
                              End Function)
    End Function


End Class
