Imports System.Runtime.InteropServices
Imports System.Runtime.ExceptionServices

''' <summary>
''' host script object, typically called via Javascript
''' </summary>
<Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
<System.Runtime.InteropServices.ComVisible(True)>
<Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)>
Public Class HostScriptv1
    Inherits HostScriptRoot

#Region "Patient Id translation"

    Public Enum PatientIdDialects
        localId
        NHSNumber
    End Enum


    ''' <summary>
    ''' Do any necessary translation from the given (input) patient id, which may be a local ID or an NHS number.
    ''' The default implementation here is a no-op.
    ''' </summary>
    ''' <param name="inputPatientId"></param>
    ''' <param name="givenPatientIdDialect"></param>
    ''' <returns></returns>
    Protected Overridable Function TranslatePatientId(inputPatientId As String, Optional givenPatientIdDialect As PatientIdDialects = PatientIdDialects.localId) As String
        If String.IsNullOrEmpty(inputPatientId) Then
            Throw New ArgumentNullException(NameOf(inputPatientId))
        End If
        Return inputPatientId
    End Function

#End Region

    Public Async Function browserInfo() As Task(Of String)
        Return Await MakeCall(Function()
                                  Dim result As New domain.browserInfo()

                                  Try
                                      result.apiState = CalculateApiState()
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "browserInfo: apiState={0}", result.apiState)
                                  Catch ex As Exception
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Error, 0, "browserInfo: Exception in CalculateAPIState: {0}", ex)
                                      If ex.Message.Contains("has been refused connection permission by the SystmOne user") Then
                                          result.apiState = domain.browserInfo.APIStates.Unavailable
                                      Else
                                          Throw
                                      End If
                                  End Try

                                  Return result
                              End Function)
    End Function

    ''' <summary>
    ''' The idea here is to provide a way for the browser to verify that it's connected to the correct
    ''' local host (i.e. it's the one that rendered certain page content that has since been changed.)
    ''' </summary>
    ''' <returns></returns>
    Public Async Function currentOrganisation() As Task(Of String)
        Return Await MakeCall(Function() domain.organisation.From(ClinicalSystem.Organisation))
    End Function

    Public Async Function currentPatient() As Task(Of String)
        Return Await MakeCall(Function()
                                  ' The user's selected patient as shown in the front-end
                                  Try
                                      Dim fetchTask As Task(Of domain.patient) = FetchPatient()
                                      fetchTask.Wait()
                                      Return fetchTask.Result
                                  Catch ex As AggregateException
                                      ExceptionDispatchInfo.Capture(ex.InnerExceptions(0)).Throw()
                                      Return Nothing
                                  Catch ex1 As OperationCanceledException
                                      ' Not sure if this can happen.
                                      Throw New Exception("task cancelled", ex1)
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' Attach binary information to the current document.
    ''' </summary>
    ''' <param name="params">JSON object containing binary document to be attached at the currently selected patient.</param>
    ''' <returns>JSON object containing the identifier of the newly created document.</returns>
    Public Async Function Attach(params As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "Attach")
                                  Try
                                      ' The actual host method to be called.
                                      If params Is Nothing Then
                                          Throw New ArgumentNullException("params")
                                      End If
                                      Dim theParams As calvovio.library.attach_params_file = fastJSON.JSON.ToObject(params, GetType(calvovio.library.attach_params_file))
                                      theParams.PatientId = TranslatePatientId(theParams.PatientId, PatientIdDialects.localId)
                                      Dim result As String = ClinicalSystem.AttachFileToClinicalRecord(theParams, Nothing)
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "Attach: result=""{0}""", result)
                                      Return result
                                  Catch ex As Exception
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Error, 0, "Attach: {0}", ex)
                                      Throw
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' Attach binary information to the current document, which will be shown in SystmOne's BP graph.
    ''' </summary>
    ''' <param name="params">JSON object containing binary document to be attached, along with metadata, at the currently selected patient.</param>
    ''' <returns>JSON object containing the identifier of the newly created document.</returns>
    Public Async Function Attach_BP_demo(params As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  Try
                                      ' The actual host method to be called.
                                      If params Is Nothing Then
                                          Throw New ArgumentNullException("params")
                                      End If
                                      Dim theParams As calvovio.library.attach_params_bp = fastJSON.JSON.ToObject(params, GetType(calvovio.library.attach_params_bp))
                                      theParams.PatientId = TranslatePatientId(theParams.PatientId, PatientIdDialects.localId)
                                      Dim result As String = ClinicalSystem.AttachBPReadingToClinicalRecord(theParams)
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "Attach_BP_demo: result=""{0}""", result)
                                      Return result
                                  Catch ex As Exception
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Error, 0, "Attach_BP_demo: {0}", ex)
                                      Throw
                                  End Try
                              End Function)
    End Function

    Public Overridable Async Function RevealPatient(patientId As String) As Task
        Await MakeCall(Sub()
                           MyTrace.HostScript.TraceEvent(TraceEventType.Verbose, 0, "RevealPatient: patientId=""{0}""", patientId)
                           Try
                               If String.IsNullOrEmpty(patientId) Then
                                   Throw New ArgumentNullException(NameOf(patientId))
                               End If
                               patientId = TranslatePatientId(patientId, PatientIdDialects.localId)
                               ClinicalSystem.RevealPatient(patientId)
                           Catch ex As Exception
                               MyTrace.HostScript.TraceEvent(TraceEventType.Error, 0, "RevealPatient: {0}", ex)
                               ' Pass the exception thru to the promise
                               Throw
                           End Try
                       End Sub)
    End Function

    ''' <summary>
    ''' Attempt to find the identify of one or more patients given at least a surname.
    ''' </summary>
    ''' <param name="criteria"></param>
    ''' <returns></returns>
    Public Async Function SearchForPatient(criteria As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  Try
                                      If criteria Is Nothing Then
                                          Throw New ArgumentNullException(NameOf(criteria))
                                      End If
                                      Dim searchCriteria As New domain.patient_search_criteria()
                                      Dim input As domain.PatientSearchInput = fastJSON.JSON.ToObject(criteria, GetType(domain.PatientSearchInput))
                                      ' Copy input parameters
                                      searchCriteria.Surname = input.Surname
                                      searchCriteria.Forename = input.Forename
                                      searchCriteria.PostCode = input.PostCode
                                      searchCriteria.Sex = input.Sex
                                      searchCriteria.NHS = input.NHS
                                      If input.DateOfBirth.HasValue Then
                                          searchCriteria.DateOfBirth = input.DateOfBirth.Value
                                      End If
                                      Return ClinicalSystem.SearchForPatient(searchCriteria)
                                  Catch ex As AggregateException
                                      Dim firstInner As Exception = ex.InnerExceptions.First
                                      MyTrace.HostScript.TraceEvent(TraceEventType.Error, 0, "SearchForPatient: exception={0}", firstInner)
                                      ' Pass the exception thru to the promise
                                      ExceptionDispatchInfo.Capture(firstInner).Throw()
                                      Return Nothing
                                  Catch ex1 As OperationCanceledException
                                      ' Not sure if this can happen.
                                      Throw New Exception("task cancelled", ex1)
                                  End Try
                              End Function)
    End Function

End Class
