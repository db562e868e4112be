' Lets a COM script client attach files to a patient's clinical record along with coded metadata,
' with both inputs passed as JSON strings, and reports 13 as its version. AttachMultiple runs its
' whole body inside the inherited MakeCall: it checks the inputs, deserializes them with fastJSON,
' converts each coded entry, maps the patient id to its local form, and passes everything to
' ClinicalSystem, tracing the outcome.
Imports System.Threading.Tasks
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports calvovio.library

''' <summary>
''' This version includes
''' - Version
''' - AttachMultiple
''' </summary>
<System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(true)>
Public Class HostScriptv13
    Inherits HostScriptv12

    Public Overrides Async Function Version() As Task(Of String)
        Return Await Me.MakeCall(Function() 13)
    End Function

    Public Async Function AttachMultiple(params As String, codes As String) _
        As Task(Of String)
        Return Await Me.MakeCall(Function()
                                     MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "AttachMultiple")
                                     Try
                                         ' Both strings are required. A missing one fails before
                                         ' any parsing starts, and the Catch below traces and
                                         ' rethrows it.
                                         If (params Is Nothing OrElse IsDBNull(params)) Then
                                             Throw New ArgumentNullException("params")
                                         End If
                                         If (codes Is Nothing OrElse IsDBNull(codes)) Then
                                             Throw New ArgumentNullException("coding")
                                         End If
                                         Dim attach_params = DirectCast(fastJSON.JSON.ToObject(params, GetType(attach_params_multiple_files)), attach_params_multiple_files)
                                         Dim metadata = New calvovio.library.domain.coded_data_list
                                         ' codes must be a JSON array of codedDataWithValue
                                         ' objects. Each one is converted with codedData.From into
                                         ' the coded_data_list that is sent as metadata, so an
                                         ' empty array gives empty metadata.
                                         Dim codedData = fastJSON.JSON.ToObject(codes, GetType(List(Of domain.codedDataWithValue)))
                                         For Each src As domain.codedDataWithValue In codedData
                                             Dim dest = domain.codedData.From(src)
                                             metadata.Add(dest)
                                         Next
                                         ' The id is rewritten to its localId form before the
                                         ' attach call, because that call reads it from
                                         ' attach_params.
                                         attach_params.PatientId = Me.TranslatePatientId(attach_params.PatientId, PatientIdDialects.localId)
                                         Dim result = Me.ClinicalSystem.AttachFileToClinicalMultiple(attach_params, metadata)
                                         MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "AttachMultiple: result=""{0}""", result)
                                         Return result
                                     Catch ex As Exception
                                         MyTrace.HostScript.TraceEvent(TraceEventType.Error, 0, "AttachMultiple: {0}", ex)
                                         ' Throw with no argument keeps the original stack trace
                                         ' after the error is traced.
                                         Throw
                                     End Try
                                 End Function)
    End Function


End Class
