' Extends the version 17 COM-visible host script with appointment calls and reports version 18.
' Every method wraps its work in a lambda handed to the inherited MakeCall and awaits it. Date
' arguments arrive as strings and are parsed with Convert.ToDateTime before ClinicalSystem is
' called. Patient ids are translated into the localId dialect, while staff and appointment ids go
' through unchanged. Slot lists are shaped by appointmentSlots.From, and slot types come from a
' record built directly over the clinical system object.
Imports System.Runtime.InteropServices
Imports calvovio

<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Public Class HostScriptv18
    Inherits HostScriptv17

    ''' <summary>
    ''' Overrides the inherited number so callers see 18 at this level.
    ''' </summary>
    Public Overrides Async Function Version() As Task(Of String)
        Return Await MakeCall(Function() 18)
    End Function

    Public Async Function AppointmentOwners() As Task(Of String)
        Return Await MakeCall(Function()
                                  Return ClinicalSystem.AppointmentOwners()
                              End Function)
    End Function

    ''' <summary>
    ''' slotType defaults to Nothing and includePast to False, and both are passed straight through
    ''' to ClinicalSystem.
    ''' </summary>
    Public Async Function GetAvailableAppointments(startDateString As String, endDateString As String, Optional slotType As String = Nothing, Optional includePast As Boolean = False) As Task(Of String)
        Return Await MakeCall(Function()
                                  If String.IsNullOrEmpty(startDateString) Then Throw New ArgumentNullException("startDateString")
                                  If String.IsNullOrEmpty(endDateString) Then Throw New ArgumentNullException("endDateString")
                                  ' Both dates parse with the current culture; unparseable text
                                  ' throws FormatException before ClinicalSystem is reached.
                                  Dim startDate As DateTime = Convert.ToDateTime(startDateString)
                                  Dim endDate As DateTime = Convert.ToDateTime(endDateString)
                                  Return domain.appointmentSlots.From(ClinicalSystem.GetAvailableAppointments(startDate, endDate, slotType, includePast))
                              End Function)
    End Function

    ''' <summary>
    ''' Only the three id arguments are checked for null or empty values.
    ''' </summary>
    Public Async Function BookAppointment(inputPatientId As String, inputStaffId As String, inputAppointmentId As String, startDateString As String) As Task(Of String)
        Return Await MakeCall(Function()
                                  If String.IsNullOrEmpty(inputPatientId) Then Throw New ArgumentNullException("inputPatientId")
                                  If String.IsNullOrEmpty(inputStaffId) Then Throw New ArgumentNullException("inputStaffId")
                                  If String.IsNullOrEmpty(inputAppointmentId) Then Throw New ArgumentNullException("inputAppointmentId")
                                  Dim inputPatientUid As String = TranslatePatientId(inputPatientId, HostScriptv1.PatientIdDialects.localId)
                                  ' startDateString has no prior check: Convert.ToDateTime turns
                                  ' Nothing into DateTime.MinValue, while an empty string throws
                                  ' FormatException.
                                  Dim startDate As DateTime = Convert.ToDateTime(startDateString)
                                  Return ClinicalSystem.BookAppointment(inputPatientUid, inputStaffId, inputAppointmentId, startDate)
                              End Function)
    End Function

    Public Async Function AppointmentSlotTypes() As Task(Of String)
        Return Await MakeCall(Function()
                                  ' DirectCast throws InvalidCastException unless ClinicalSystem
                                  ' is actually a ClinicalUIInteractionManager.
                                  Return New domain.appointmentSlotTypeRecord(DirectCast(ClinicalSystem, ClinicalUIInteractionManager))
                              End Function)
    End Function

End Class
