' Extends the version 10 COM-visible host script with two patient attachment calls and reports
' version 11. Each public method does its work in a lambda passed to the inherited MakeCall and
' awaits the result, so argument and parsing errors are raised inside that call. Patient ids first
' pass through TranslatePatientId with the localId dialect before ClinicalSystem is queried.
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports calvovio

''' <summary>
''' AutoDual with ComVisible exposes the public members to COM clients through a dual interface; the
''' FullTrust demand requires callers to hold full trust.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public Class HostScriptv11
    Inherits HostScriptv10

    ''' <summary>
    ''' Overrides the inherited number so callers see 11 at this level.
    ''' </summary>
    Public Overrides Async Function Version() As Task(Of String)
        Return Await MakeCall(Function() 11)
    End Function

    Public Async Function PatientAttachmentList(inputPatientId As String, startDateString As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  ' Both null and empty strings are rejected with
                                  ' ArgumentNullException.
                                  If String.IsNullOrEmpty(inputPatientId) Then Throw New ArgumentNullException("inputPatientId")
                                  If String.IsNullOrEmpty(startDateString) Then Throw New ArgumentNullException("startDateString")
                                  ' Convert.ToDateTime parses with the current culture, so day and
                                  ' month order depends on the host locale, and unparseable text
                                  ' throws FormatException.
                                  Dim startDate As DateTime = Convert.ToDateTime(startDateString)
                                  Dim inputPatientUid As String = TranslatePatientId(inputPatientId, HostScriptv1.PatientIdDialects.localId)
                                  ' The raw attachment list from ClinicalSystem is reshaped by
                                  ' attachmentDownloadList.From before being returned.
                                  Return domain.attachmentDownloadList.From(ClinicalSystem.PatientAttachmentList(inputPatientUid, startDate))
                              End Function)
    End Function

    Public Async Function FetchPatientAttachment(inputPatientId As String, attachmentId As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  If String.IsNullOrEmpty(inputPatientId) Then Throw New ArgumentNullException("inputPatientId")
                                  If String.IsNullOrEmpty(attachmentId) Then Throw New ArgumentNullException("attachmentId")
                                  Dim inputPatientUid As String = TranslatePatientId(inputPatientId, HostScriptv1.PatientIdDialects.localId)
                                  ' The attachment id is passed through unchanged; only the
                                  ' patient id is translated.
                                  Return ClinicalSystem.PatientAttachment(inputPatientUid, attachmentId)
                              End Function)
    End Function

End Class
