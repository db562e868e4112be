' Defines a chain of COM-visible script host classes, each inheriting the previous level,
' overriding Version with its own number and adding host-callable methods. Every public method
' passes its work as a delegate to MakeCall and awaits the string that comes back, so argument
' checks and clinical-system calls run inside that delegate.
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports zallevel.domain
<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Public Class HostScriptv17
	Inherits HostScriptv16
	''' <summary>
	''' Each level overrides Version, so a caller sees the number of the most derived class.
	''' </summary>
	Public Overrides Async Function Version() As Task(Of String)
		Return Await MakeCall(Function() 17)
	End Function
	Public Async Function CancelAppointment(patientId As String, appointmentId As String) As Task(Of String)
		Return Await MakeCall(Function()
								  ' These checks sit inside the lambda, so an empty id throws
								  ' while MakeCall runs the delegate rather than before MakeCall
								  ' is reached.
								  If String.IsNullOrEmpty(patientId) Then Throw New ArgumentNullException(NameOf(patientId))
								  If String.IsNullOrEmpty(appointmentId) Then Throw New ArgumentNullException(NameOf(appointmentId))

								  ' The patient id is translated to the local-id dialect first;
								  ' the appointment id is passed unchanged.
								  Return ClinicalSystem.CancelAppointment(TranslatePatientId(patientId, HostScriptv1.PatientIdDialects.localId), appointmentId)
							  End Function)
	End Function

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Public Class HostScriptv16
	Inherits HostScriptv15
	Public Overrides Async Function Version() As Task(Of String)
		Return Await MakeCall(Function() 16)
	End Function
	Public Async Function GetStaffArrivedAppointments(startDateString As String, endDateString As String, staffId As String) As Task(Of String)
		Return Await MakeCall(Function()
								  If String.IsNullOrEmpty(startDateString) Then Throw New ArgumentNullException(NameOf(startDateString))
								  If String.IsNullOrEmpty(endDateString) Then Throw New ArgumentNullException(NameOf(endDateString))
								  If String.IsNullOrEmpty(staffId) Then Throw New ArgumentNullException(NameOf(staffId))

								  ' Convert.ToDateTime uses the current culture, so a string it
								  ' cannot parse raises a FormatException inside MakeCall.
								  Dim startDate As DateTime = Convert.ToDateTime(startDateString)
								  Dim endDate As DateTime = Convert.ToDateTime(endDateString)

								  Return CType(appointmentSlots.From(ClinicalSystem.StaffAppointments(startDate, endDate, staffId)), appointmentSlots)
							  End Function)
	End Function

End Class

<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Public Class HostScriptv15
	Inherits HostScriptv14

	Public Overrides Async Function Version() As Task(Of String)
		Return Await MakeCall(Function() 15)
	End Function
End Class


<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public Class HostScriptv10
	Inherits HostScriptv9

	Private Function GetConnectionState() As Object
		' Unknown is kept when State matches none of the three cases below.
		Dim cs As ConnectionStates = ConnectionStates.Unknown

		' APIID is tested first: None gives NotExpected and alternative gives Connected, whatever
		' RaiseEvents or State hold.
		If Me.ClinicalSystem.APIID = calvovio.library.ClinicalAPI.identifiers.None Then
			cs = ConnectionStates.NotExpected

		ElseIf Me.ClinicalSystem.APIID = calvovio.library.ClinicalAPI.identifiers.alternative Then
			cs = ConnectionStates.Connected

		Else
			If Not Me.ClinicalSystem.RaiseEvents Then
				cs = ConnectionStates.Disabled
			Else
				Select Case Me.ClinicalSystem.State
					Case ClinicalUIInteractionManager.States.Connecting
						cs = ConnectionStates.Connecting
					Case ClinicalUIInteractionManager.States.LoggedIn
						cs = ConnectionStates.Connected
					Case ClinicalUIInteractionManager.States.LoggedOut
						cs = ConnectionStates.Disconnected
				End Select
			End If

		End If

		' The enum name is returned as text, for example "Disabled" when RaiseEvents is false.
		Return cs.ToString
	End Function
	Public Overrides Async Function Version() As Task(Of String)
		Return Await MakeCall(Function() 10)
	End Function
	Public Async Function GetClinicalConnectionStatus() As Task(Of String)
		Return Await MakeCall(AddressOf GetConnectionState)
	End Function

End Class
