' Converts library staff records and lists into this project's staff types by copying fields one
' by one, and prints a list one record per line.
Imports calvovio.library.domain

Namespace domain
Public Class staff
    Inherits calvovio.library.domain.staff

    Public Shared Shadows Function From(ByVal source As calvovio.library.domain.staff) As staff
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' Only the listed fields are copied; any other member of the library staff type keeps its
        ' default in the new object.
        Return New staff With {.ID = source.ID, .AppointmentStaffId = source.AppointmentStaffId, .GUID = source.GUID, .Title = source.Title, .Initials = source.Initials, .Forename = source.Forename, .Middlenames = source.Middlenames, .Surname = source.Surname, .Sex = source.Sex, .Mnemonic = source.Mnemonic, .Consult = source.Consult, .Active = source.Active, .Category = source.Category}
    End Function
End Class

Public Class staffList
    Inherits List(Of staff)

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
        Dim s As New Text.StringBuilder

        For Each st As staff In Me
            ' Each line comes from the record's own ToString through Convert.ToString.
            s.AppendLine(Convert.ToString(st))
        Next

        Return s.ToString
    End Function

    ''' <summary>
    ''' Keeps the source capacity and converts the entries in order. A null entry makes staff.From
    ''' throw ArgumentNullException.
    ''' </summary>
    Public Shared Shadows Function From(ByVal source As calvovio.library.domain.staff_list) As staffList
        Dim result As New staffList(source.Capacity)

        For Each mLSta As calvovio.library.domain.staff In source
            result.Add(staff.From(mLSta))
        Next

        Return result
    End Function
End Class
End Namespace
