' Converts patient attachment lists from the shared library into local lists ordered by attachment
' date, with readable text forms. Each list's From copies every library item through the item's
' constructor, which hands copying to the library's Clone. It then sorts the result with a date
' comparer set to ascending. Comparers and ToString methods come in matching pairs for
' downloadable attachments and attachment info. PatientSearchInput is a plain holder of search
' fields.
Imports calvovio.library

Namespace domain
Public Class attachmentDownloadList
    Inherits List(Of attachmentDownload)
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

        For Each entry As attachmentDownload In Me
            ' Convert.ToString calls each entry's ToString, giving one line per attachment; an
            ' empty list yields an empty string.
            sb.AppendLine(Convert.ToString(entry))
        Next

        Return sb.ToString
    End Function
    Public Shared Function From(source As calvovio.library.domain.patient_attachment_download_list) As attachmentDownloadList
        Dim data As New attachmentDownloadList(source.Capacity)
        For Each entry As calvovio.library.domain.patient_attachment_download In source
            data.Add(New attachmentDownload(entry))
        Next
        ' Sorting happens after all copies are made; List.Sort is not stable, so downloads with
        ' equal dates may not keep their source order.
        data.Sort(New attachmentDownload_compareByDate With {.DateSequence = misc.SortDirection.ascending})
        Return data
    End Function
End Class

Public Class attachmentDownload
    Inherits calvovio.library.domain.patient_attachment_download
    Public Sub New(source As calvovio.library.domain.patient_attachment_download)
        MyBase.New

        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' Fills this new instance from the source through the library's Clone; a null source
        ' throws before any copying.
        source.Clone(Me)
    End Sub
    Public Shared Function From(source As calvovio.library.domain.patient_attachment_download)
        If source Is Nothing Then Throw New ArgumentNullException("source")

        Return New attachmentDownload(source)
    End Function
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(255)

        ' Builds "Id on date, by staff, (file name|size|comments)". An empty Id or a Nothing field
        ' is written as null, and a DateAttached with no value adds no text.
        sb.Append(If(String.IsNullOrEmpty(Id), "null", Id))
        sb.Append(" on ")
        sb.Append(DateAttached)
        sb.Append(", by ")
        sb.Append(If(StaffId, "null"))
        sb.Append(", (")
        sb.Append(If(FileName, "null"))
        sb.Append("|")
        sb.Append(If(FileSize, "null"))
        sb.Append("|")
        sb.Append(If(Comments, "null"))
        sb.Append(")")

        Return sb.ToString
    End Function
End Class

Friend Class attachmentDownload_compareByDate
    Implements IComparer(Of attachmentDownload)
    ''' <summary>
    ''' Ascending is the default, so a comparer created without setting DateSequence sorts oldest
    ''' first.
    ''' </summary>
    Private _dateSequence As misc.SortDirection = misc.SortDirection.ascending
    Public Property DateSequence() As misc.SortDirection
        Get
            Return _dateSequence
        End Get
        Set(value As misc.SortDirection)
            _dateSequence = value
        End Set
    End Property
    Public Function Compare(x As attachmentDownload, y As attachmentDownload) As Integer Implements IComparer(Of attachmentDownload).Compare
        Dim res As Integer

        Select Case _dateSequence
            Case misc.SortDirection.ascending
                ' Nullable.Compare ranks a DateAttached with no value before any date. So,
                ' ascending, items with no date, a later date and an earlier date sort as no date,
                ' earlier, later.
                res = Nullable.Compare(Of Date)(x.DateAttached, y.DateAttached)
            Case misc.SortDirection.descending
                ' Descending swaps the arguments, which also moves items with no date to the end.
                res = Nullable.Compare(Of Date)(y.DateAttached, x.DateAttached)
        End Select

        ' A SortDirection value matched by neither case leaves res at 0, so all items compare
        ' equal.
        Return res
    End Function
End Class

Public Class PatientSearchInput
    Public Property Forename As String
    Public Property Surname As String
    ''' <summary>
    ''' Nullable, so a search can leave out the date of birth.
    ''' </summary>
    Public Property DateOfBirth As Date?
    Public Property PostCode As String
    Public Property NHS As String
    Public Property Sex As String
End Class

Friend Class attachment_compareByDate
    Implements IComparer(Of attachment)
    Private _dateSequence As misc.SortDirection = misc.SortDirection.ascending
    Public Property DateSequence() As misc.SortDirection
        Get
            Return _dateSequence
        End Get
        Set(value As misc.SortDirection)
            _dateSequence = value
        End Set
    End Property
    Public Function Compare(x As attachment, y As attachment) As Integer Implements IComparer(Of attachment).Compare
        Dim res As Integer

        Select Case _dateSequence
            Case misc.SortDirection.ascending
                ' Orders the same way as the download comparer, with items that have no date first
                ' when ascending.
                res = Nullable.Compare(Of Date)(x.DateAttached, y.DateAttached)
            Case misc.SortDirection.descending
                res = Nullable.Compare(Of Date)(y.DateAttached, x.DateAttached)
        End Select

        Return res
    End Function
End Class

Public Class attachment
    Inherits calvovio.library.domain.patient_attachment_info
    Public Sub New(source As calvovio.library.domain.patient_attachment_info)
        MyBase.New

        If source Is Nothing Then Throw New ArgumentNullException("source")
        source.Clone(Me)
    End Sub
    Public Shared Function From(source As calvovio.library.domain.patient_attachment_info)
        If source Is Nothing Then Throw New ArgumentNullException("source")

        Return New attachment(source)
    End Function
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(255)

        ' Uses the same layout as attachmentDownload.ToString, with title, heading and detail
        ' inside the brackets.
        sb.Append(If(String.IsNullOrEmpty(Id), "null", Id))
        sb.Append(" on ")
        sb.Append(DateAttached)
        sb.Append(", by ")
        sb.Append(If(StaffId, "null"))
        sb.Append(", (")
        sb.Append(If(Title, "null"))
        sb.Append("|")
        sb.Append(If(Heading, "null"))
        sb.Append("|")
        sb.Append(If(Detail, "null"))
        sb.Append(")")

        Return sb.ToString
    End Function
End Class

Public Class attachmentList
    Inherits List(Of attachment)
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

        For Each entry As attachment In Me
            sb.AppendLine(Convert.ToString(entry))
        Next

        Return sb.ToString
    End Function
    Public Shared Function From(source As calvovio.library.domain.patient_attachment_info_list) As attachmentList
        ' A null source raises NullReferenceException at source.Capacity.
        Dim data As New attachmentList(source.Capacity)
        For Each entry As calvovio.library.domain.patient_attachment_info In source
            data.Add(New attachment(entry))
        Next
        ' Sorted oldest first after copying, as in attachmentDownloadList.From; items with equal
        ' dates may be reordered.
        data.Sort(New attachment_compareByDate With {.DateSequence = misc.SortDirection.ascending})
        Return data
    End Function
End Class

End Namespace
