' Adds a way for script clients to read the patient currently selected in ClinicalSystem, and
' reports 12 as its version. Both calls go through the inherited MakeCall.
Imports System.Threading.Tasks
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

''' <summary>
''' This version includes
''' - Version
''' - GetCurrentPatientId
''' </summary>
<System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(true)>
Public Class HostScriptv12
    Inherits HostScriptv11

    Public Overrides Async Function Version() As Task(Of String)
        Return Await Me.MakeCall(Function() 12)
    End Function

    Public Async Function GetCurrentPatientId() As Task(Of String)
        Return Await Me.MakeCall(AddressOf Me.FetchCurrentPatientId)
    End Function

    Private Function FetchCurrentPatientId() As Object
        Try
            Dim current = ClinicalSystem.GetCurrentPatientId()
            ' Blocks on the ClinicalSystem task so that MakeCall receives a plain value. A
            ' cancelled task comes out of Wait as an AggregateException that wraps an
            ' OperationCanceledException, and both handlers turn either form into a "task
            ' cancelled" exception. Any other failure propagates unchanged.
            current.Wait()
            Return current.Result
        Catch ex As OperationCanceledException
            Throw New Exception("task cancelled", ex)
        Catch ex As AggregateException When TypeOf ex.InnerException Is OperationCanceledException
            Throw New Exception("task cancelled", ex.InnerException)
        End Try
    End Function


End Class
