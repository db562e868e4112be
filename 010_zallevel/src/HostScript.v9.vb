' Adds a connection-status query and reports version 9. IsClinicalConnected starts from whether
' ClinicalSystem's state is LoggedIn. When asked to wait, it blocks on IsConnectedToClinical
' instead and uses that answer. If the ClinicalSystem instance was replaced during the wait, it
' asks the new instance once more.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Threading.Tasks
Imports calvovio.library

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Class HostScriptv9
    Inherits HostScriptv8

    Public Overrides Async Function Version() As Task(Of String)
        Return Await MakeCall(Function() 9)
    End Function

    ''' <summary>
    ''' Constructed so there is only a single thread call per entry.
    ''' </summary>
    Public Async Function IsClinicalConnected(Optional waitForConnectionAttempt As Boolean = True) As Task(Of String)
        Return Await MakeCall(Function()
                                  ' This is the result returned when waitForConnectionAttempt is
                                  ' False, with no blocking.
                                  Dim r = ClinicalSystem.State = ClinicalUIInteractionManager.States.LoggedIn
                                  If waitForConnectionAttempt Then
                                      ' Keeps the current instance so a replacement made during
                                      ' the wait can be detected by reference.
                                      Dim clinical As IClinicalUIInteractionManager = ClinicalSystem
                                      Dim task0 = ClinicalSystem.IsConnectedToClinical
                                      ' Blocks the MakeCall body until the check finishes. A
                                      ' faulted task surfaces here as an AggregateException.
                                      task0.Wait()
                                      ' If ClinicalSystem was swapped, the first answer describes
                                      ' the old instance, so the new one is asked again. This
                                      ' retry happens only once.
                                      If clinical IsNot ClinicalSystem Then
                                          task0 = ClinicalSystem.IsConnectedToClinical
                                          task0.Wait()
                                      End If
                                      ' When waiting, the task result replaces the LoggedIn check
                                      ' entirely.
                                      r = task0.Result
                                  End If

                                  Return r
                              End Function)

    End Function

End Class
