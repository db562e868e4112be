' Adapts appointment, slot-type and staff data from the shared library into types used by the UI
' layer, and adds a small record of version and API settings. Most adapters either copy a library
' object through the library's Clone or keep a reference to it. The two record classes ask a
' ClinicalUIInteractionManager for their lists once, in the constructor, and keep the converted
' result. browserInfo reads user configuration lazily and caches it for the life of the instance.
Imports calvovio.library

Namespace domain
Public Class appointmentSlots
    Private _appointments As New calvovio.library.domain.appointment_slot_list
    Public Sub New(source As calvovio.library.domain.appointment_slot_list)
        MyBase.New
        ' Keeps the caller's list as it is rather than copying its slots, so later changes to that
        ' list are visible here; the empty list made by the field initialiser is discarded.
        _appointments = source
    End Sub
    Public ReadOnly Property Appointments As calvovio.library.domain.appointment_slot_list
        Get
            Return _appointments
        End Get
    End Property
    Public Shared Function From(source As calvovio.library.domain.appointment_slot_list)
        Return New appointmentSlots(source)
    End Function
End Class

Public Class browserInfo
    Private _prefs As zallevel.configuration.user
    Private ReadOnly Property userPreferences As zallevel.configuration.user
        Get
            ' The user object is created and loaded on first use only; when no saved settings
            ' exist, the defaults of a new user object are kept and cached.
            If _prefs Is Nothing Then
                _prefs = New zallevel.configuration.user
                If _prefs.Exists() Then
                    _prefs.Load()
                End If
            End If
            Return _prefs
        End Get
    End Property
    Public ReadOnly Property version As String
        Get
            ' Reports the file version of the process's entry assembly, or Nothing when that path
            ' is not an existing file.
            Dim fullPath As String = System.Reflection.Assembly.GetEntryAssembly.Location
            Dim res As String = Nothing
            If IO.File.Exists(fullPath) = True Then
                res = FileVersionInfo.GetVersionInfo(fullPath).FileVersion
            End If
            Return res
        End Get
    End Property
    Public ReadOnly Property api As System.Nullable(Of Integer)
        Get
            Dim userPrefs As zallevel.configuration.user = userPreferences
            If userPrefs Is Nothing Then
                Return Nothing
            Else
                ' Converts the configured API setting to an integer; CInt throws if the setting
                ' cannot be converted.
                Return CType(CInt(userPrefs.API), System.Nullable(Of Integer))
            End If
        End Get
    End Property
    Public Enum APIStates
        Unavailable = 0
        Connected = 1
    End Enum
    ''' <summary>
    ''' Defaults to Unavailable, because the zero member is an enum's default value; nothing in this
    ''' class changes it, so callers set it.
    ''' </summary>
    Private _apiState As APIStates
    Public Property apiState As APIStates
        Get
            Return _apiState
        End Get
        Set(value As APIStates)
            _apiState = value
        End Set
    End Property
End Class

Public Class appointmentSlot
    Inherits calvovio.library.domain.appointment_slot
    Public Sub New(source As calvovio.library.domain.appointment_slot)
        MyBase.New

        If source Is Nothing Then Throw New ArgumentNullException("source")
        source.Clone(Me)
    End Sub
    Public Shared Function From(source As calvovio.library.domain.appointment_slot)
        If source Is Nothing Then Throw New ArgumentNullException("source")

        Return New appointmentSlot(source)
    End Function
End Class

Public Class appointmentSlotTypeRecord
    Private _source As ClinicalUIInteractionManager
    Private _slotType As domain.appointmentSlotTypeList
    Private Function InitialiseSlotTypeList() As domain.appointmentSlotTypeList
        Return domain.appointmentSlotTypeList.From(_source.AppointmentSlotTypeList())
    End Function
    Public ReadOnly Property SlotTypes As domain.appointmentSlotTypeList
        Get
            Return _slotType
        End Get
    End Property
    Friend Sub New(source As ClinicalUIInteractionManager)
        MyBase.New
        If source Is Nothing Then Throw New ArgumentNullException("source")
        _source = source
        ' Slot types are fetched and converted once here, so SlotTypes does not reflect later
        ' changes in the manager.
        _slotType = InitialiseSlotTypeList()
    End Sub
End Class

Public Class appointmentSlotTypeList
    Inherits List(Of domain.appointmentSlotType)
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(collection As ICollection)
        MyBase.New(collection)
    End Sub
    Public Sub New(capacity As Integer)
        MyBase.New(capacity)
    End Sub
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder

        For Each entry As domain.appointmentSlotType In Me
            sb.AppendLine(Convert.ToString(entry))
        Next

        Return sb.ToString
    End Function
    Public Shared Function From(source As calvovio.library.domain.appointment_slot_type_list) As domain.appointmentSlotTypeList
        ' Pre-sizes the result to the source's capacity, then converts each entry in order; a null
        ' source raises NullReferenceException at source.Capacity.
        Dim data As New domain.appointmentSlotTypeList(source.Capacity)
        For Each entry As calvovio.library.domain.appointment_slot_type In source
            data.Add(domain.appointmentSlotType.From(entry))
        Next
        Return data
    End Function
End Class

Public Class appointmentSlotType
    Inherits calvovio.library.domain.appointment_slot_type
    Public Sub New()
    End Sub
    Public Shared Function From(source As calvovio.library.domain.appointment_slot_type) As domain.appointmentSlotType
        If source Is Nothing Then Throw New ArgumentNullException("source")

        ' Only Id and Description are carried over, so any other slot-type fields keep their
        ' defaults.
        Return New domain.appointmentSlotType With {.Id = source.Id, .Description = source.Description}
    End Function
End Class

Public Class staffListRecord
    Private _source As ClinicalUIInteractionManager
    Private _staff As domain.staffList
    Private Function InitialiseStaffList() As domain.staffList
        Return domain.staffList.From(_source.StaffList())
    End Function
    Public ReadOnly Property Staff As domain.staffList
        Get
            Return _staff
        End Get
    End Property
    Friend Sub New(source As ClinicalUIInteractionManager)
        MyBase.New
        If source Is Nothing Then Throw New ArgumentNullException("source")
        _source = source
        ' Staff are fetched and converted once here, as with slot types, so Staff does not track
        ' later changes.
        _staff = InitialiseStaffList()
    End Sub
End Class

Public Class appointmentSlotList
    Inherits List(Of domain.appointmentSlot)
    Public Sub New()
    End Sub
    Public Shared Function From(source As calvovio.library.domain.appointment_slot_list)
        Dim data As New domain.appointmentSlotList
        For Each entry As calvovio.library.domain.appointment_slot In source
            ' Each library slot is copied into a new appointmentSlot, so later adds or removals on
            ' the source list do not affect this one.
            data.Add(New domain.appointmentSlot(entry))
        Next
        Return data
    End Function
End Class

Public Class bookedAppointments
    Private _appointments As New domain.appointmentSlotList
    Public Sub New(source As calvovio.library.domain.appointment_slot_list)
        MyBase.New
        For Each bookedAppt As calvovio.library.domain.appointment_slot In source
            ' Unlike appointmentSlots, booked appointments are copied slot by slot rather than
            ' kept as the library list.
            _appointments.Add(New domain.appointmentSlot(bookedAppt))
        Next
    End Sub
    Public ReadOnly Property Appointments As domain.appointmentSlotList
        Get
            Return _appointments
        End Get
    End Property
    Public Shared Function From(source As calvovio.library.domain.appointment_slot_list)
        Return New bookedAppointments(source)
    End Function
End Class
End Namespace
