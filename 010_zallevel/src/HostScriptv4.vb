''' <summary>
''' Adds queries for booked appointments and the staff list on top of HostScriptv3. Each one runs
''' inside MakeCall against ClinicalSystem and returns a domain object through a Task(Of String).
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Class HostScriptv4
    Inherits HostScriptv3
    ''' <summary>
    ''' The minute window arrives as strings and is converted with CInt. Inputs "30" and "60" become
    ''' BookedAppointments(30, 60); non-numeric text makes CInt throw.
    ''' </summary>
    Public Async Function GetBookedAppointments(minsBefore As String, minsAfter As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  If String.IsNullOrEmpty(minsBefore) Then
                                      Throw New ArgumentNullException(NameOf(minsBefore))
                                  End If
                                  If String.IsNullOrEmpty(minsAfter) Then
                                      Throw New ArgumentNullException(NameOf(minsAfter))
                                  End If
                                  Dim retval As domain.bookedAppointments = domain.bookedAppointments.From(ClinicalSystem.BookedAppointments(CInt(minsBefore), CInt(minsAfter)))
                                  Return retval
                              End Function)
    End Function
    ''' <summary>
    ''' Builds the staff record directly from ClinicalSystem, with no arguments or validation.
    ''' </summary>
    Public Async Function StaffList() As Task(Of String)
        Return Await MakeCall(Function() New domain.staffListRecord(ClinicalSystem))
    End Function
End Class
