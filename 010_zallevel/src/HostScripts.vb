Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Public Class HostScriptv21

  Inherits zallevel.HostScriptv20
  ''' <summary>
  ''' return the API version of this hostscripts class - this should be the same as the clinical system APIs
  ''' </summary>
  ''' <returns>api version</returns>
  Public Overrides Async Function Version() As Task(Of String)

    Return Await MakeCall(Function()
                            Return 21
                          End Function)

  End Function

  ''' <summary>
  ''' Get available appointments for a period and locations
  ''' </summary>
  Public Async Function PaginatedGetAvailableAppointments(startDateString As String, endDateString As String, Optional slotTypesString As String = Nothing, Optional locationsString As String = Nothing, Optional cliniciansString As String = Nothing, Optional minGroups As Integer = 10) As Task(Of String)

    Return Await MakeCall(
          Function()
            If String.IsNullOrEmpty(startDateString) Then
              Throw New ArgumentNullException(NameOf(startDateString))
            End If
            If String.IsNullOrEmpty(endDateString) Then
              Throw New ArgumentNullException(NameOf(endDateString))
            End If
            Dim start = Convert.ToDateTime(startDateString)
            Dim finish = Convert.ToDateTime(endDateString)
            Dim slotTypes() As String = Nothing
            If Not String.IsNullOrEmpty(slotTypesString) Then
              slotTypes = fastJSON.JSON.ToObject(Of String())(slotTypesString)
            End If
            Dim locations() As String = Nothing
            If Not String.IsNullOrEmpty(locationsString) Then
              locations = fastJSON.JSON.ToObject(Of String())(locationsString)
            End If
            Dim clinicians() As String = Nothing
            If Not String.IsNullOrEmpty(cliniciansString) Then
              clinicians = fastJSON.JSON.ToObject(Of String())(cliniciansString)
            End If

            Return domain.appointmentSlots.From(ClinicalSystem.PaginatedGetAvailableAppointments(start, finish, slotTypes, locations, clinicians, minGroups))
          End Function)

  End Function

  ''' <summary>
  ''' Count the number of available appointments for a period and locations
  ''' </summary>
  Public Async Function CountAvailableAppointments(startDateString As String, endDateString As String, Optional slotTypesString As String = Nothing, Optional locationsString As String = Nothing, Optional cliniciansString As String = Nothing) As Task(Of String)

    Return Await MakeCall(
          Function()
            If String.IsNullOrEmpty(startDateString) Then
              Throw New ArgumentNullException(NameOf(startDateString))
            End If
            If String.IsNullOrEmpty(endDateString) Then
              Throw New ArgumentNullException(NameOf(endDateString))
            End If
            Dim start = Convert.ToDateTime(startDateString)
            Dim finish = Convert.ToDateTime(endDateString)
            Dim slotTypes() As String = Nothing
            If Not String.IsNullOrEmpty(slotTypesString) Then
              slotTypes = fastJSON.JSON.ToObject(Of String())(slotTypesString)
            End If
            Dim locations() As String = Nothing
            If Not String.IsNullOrEmpty(locationsString) Then
              locations = fastJSON.JSON.ToObject(Of String())(locationsString)
            End If
            Dim clinicians() As String = Nothing
            If Not String.IsNullOrEmpty(cliniciansString) Then
              clinicians = fastJSON.JSON.ToObject(Of String())(cliniciansString)
            End If

            Return ClinicalSystem.CountAvailableAppointments(start, finish, slotTypes, locations, clinicians)
          End Function)

  End Function

  Public Async Function GetLocations() As Task(Of String)

    Return Await MakeCall(Function() ClinicalSystem.GetLocations())

  End Function

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Public Class HostScriptv20

  Inherits zallevel.HostScriptv19

  ''' <summary>
  ''' return the API version of this hostscripts class - this should be the same as the clinical system APIs
  ''' </summary>
  ''' <returns>api version</returns>
  Public Overrides Async Function Version() As Task(Of String)

    Return Await MakeCall(Function()
                            Return 20
                          End Function)

  End Function

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Public Class HostScriptv19

  Inherits zallevel.HostScriptv18


  ''' <summary>
  ''' return the API version of this hostscripts class - this should be the same as the clinical system APIs
  ''' </summary>
  ''' <returns>api version</returns>
  Public Overrides Async Function Version() As Task(Of String)

    Return Await MakeCall(Function()
                            Return 19
                          End Function)

  End Function

  ''' <summary>
  ''' convert to json AttachmentData then call main attachToClinical
  ''' </summary>
  ''' <param name="inputPatientId">id of the patient</param>
  ''' <param name="info">patient_attachment_info</param>
  ''' <param name="freeText">JSON list of string</param>
  ''' <param name="codes">JSON list of codeDataWithValue</param>
  ''' <param name="urls">JSON list of attachment_uris</param>
  ''' <param name="attachments">JSON list of attachments</param>
  ''' <returns>attachment id</returns>
  Public Async Function AttachToClinical(inputPatientId As String, info As String, freeText As String, codes As String, urls As String, attachments As String) As Task(Of String)
    Return Await MakeCall(Function()
                            If String.IsNullOrEmpty(inputPatientId) Then
                              Throw New ArgumentNullException(NameOf(inputPatientId))
                            End If
                            Dim patientId As String
                            If ClinicalSystem.APIID = calvovio.library.ClinicalAPI.identifiers.askMidge Then
                              patientId = TranslatePatientId(inputPatientId, HostScriptv1.PatientIdDialects.localId)
                            Else
                              patientId = TranslatePatientId(inputPatientId, HostScriptv1.PatientIdDialects.NHSNumber)
                            End If

                            Dim pat_info = fastJSON.JSON.ToObject(info, GetType(calvovio.library.domain.patient_attachment_info))
                            Dim pat_free_text = fastJSON.JSON.ToObject(freeText, GetType(List(Of String)))
                            Dim pat_codes = fastJSON.JSON.ToObject(codes, GetType(List(Of domain.codedDataWithValue)))
                            Dim pat_urls = fastJSON.JSON.ToObject(urls, GetType(List(Of calvovio.library.domain.attachment_url)))
                            Dim pat_attachments = fastJSON.JSON.ToObject(attachments, GetType(List(Of AttachmentData)))
                            Return ClinicalSystem.AttachToClinical(patientId, pat_info, pat_free_text, pat_codes, pat_urls, pat_attachments)
                          End Function)
  End Function

End Class
