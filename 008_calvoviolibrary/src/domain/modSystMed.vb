' Medication, issue and prescription records with XML output. medication writes only its six child
' elements, so medication_issue and medication_prescription each open a <medication> element
' around it. The two list classes wrap their items in <issue_list> and <prescription_list>. Each
' list also has a string overload that returns a fragment with no XML declaration. medication and
' medication_prescription also offer Clone, which copies into an existing target.
Imports System.Xml

Namespace calvovio.library.domain
Public Class medication
    Public Sub New()
    End Sub
    Public Property DrugId As String
    Public Property DrugName As String
    Public Property Dosage As String
    Public Property DosageAbbreviation As String
    Public Property Quantity As String
    Public Property UOM As String
    ''' <summary>
    ''' Writes no enclosing element, so callers must have one open, or the six elements land
    ''' directly in the parent. drug_id is written raw, while the other five go through CleanText.
    ''' </summary>
    Public Sub ToXML(ByVal writer As XmlWriter)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        With writer
            .WriteElementString("drug_id", Me._drugId)
            .WriteElementString("drug_name", CleanText(Me._drugName))
            .WriteElementString("dosage", CleanText(Me._dosage))
            .WriteElementString("dosage_abbreviation", CleanText(Me._dosageAbbreviation))
            .WriteElementString("quantity", CleanText(Me._quantity))
            .WriteElementString("uom", CleanText(Me._UOM))
        End With
    End Sub
    ''' <summary>
    ''' Assigns the six strings. Strings are immutable, so later changes to either object do not
    ''' reach the other.
    ''' </summary>
    Public Sub Clone(ByVal target As medication)
        If target Is Nothing Then Throw New ArgumentNullException("target")
        target.DrugId = Me.DrugId
        target.DrugName = Me.DrugName
        target.Dosage = Me.Dosage
        target.DosageAbbreviation = Me.DosageAbbreviation
        target.Quantity = Me.Quantity
        target.UOM = Me.UOM
    End Sub
End Class

Public Class medication_issue
    Public Sub New()
        ' A new issue starts with an empty medication rather than Nothing.
        _medication = New medication
    End Sub
    Public Property Id As String
    Public Property PatientId As String
    Public Property IssueDate As Date
    Public Property IssuedById As String
    Public Property Medication As medication
    Public Sub ToXML(ByVal writer As XmlWriter)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        With writer
            .WriteStartElement("issue")
            .WriteElementString("id", Me._id)
            .WriteElementString("patient_id", Me._patientId)
            .WriteElementString("issue_dtg", Me._issueDate.ToString("yyyy-MM-dd HH:mm:ss"))
            .WriteElementString("issued_by_id", Me._issuedById)
            ' The <medication> element is always written, and stays empty when Medication has been
            ' set to Nothing.
            .WriteStartElement("medication")
            With writer
                If Me._medication IsNot Nothing Then
                    Me._medication.ToXML(writer)
                End If
            End With
            .WriteEndElement()
            .WriteEndElement()
        End With
    End Sub
End Class
Public Class medication_issue_list
    Inherits Generic.List(Of medication_issue)

    Public Function ToXML() As String
        Dim sb As New Text.StringBuilder
        Dim xmlSettings As New Xml.XmlWriterSettings
        xmlSettings.OmitXmlDeclaration = True
        ' Serialises into a StringBuilder with the declaration omitted and returns the
        ' <issue_list> text after Close has flushed it.
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(sb, xmlSettings)
            Me.ToXML(writer)
            writer.Close()
        End Using
        Return sb.ToString
    End Function
    Public Sub ToXML(ByVal writer As XmlWriter)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        With writer
            .WriteStartElement("issue_list")
            For Each item As medication_issue In Me
                item.ToXML(writer)
            Next item
            .WriteEndElement()
        End With
    End Sub
End Class

Public Class medication_prescription
    Public Sub New()
        ' As with issues, a new prescription starts with an empty medication.
        _medication = New medication
    End Sub
    Public Property Id As String
    Public Property PatientId As String
    Public Property WrittenById As String
    Public Property AuthorisedById As String
    Public Property DateWritten As Date
    Public Property DateLastIssued As Date?
    Public Property Type As IClinicalAPI.PrescriptionType
    Public Property Status As IClinicalAPI.PrescriptionStatus
    Public Property Medication As medication
    Public Property Duration As String
    Public Property PatientText As String
    Public Property PharmacyText As String

    Public Sub ToXML(ByVal writer As XmlWriter)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        With writer
            .WriteStartElement("prescription")
            .WriteElementString("id", Me._id)
            .WriteElementString("patient_id", Me._patientId)
            .WriteElementString("written_by_id", Me._writtenById)
            .WriteElementString("authorised_by_id", Me._authorisedById)
            .WriteElementString("written_dtg", Me._dateWritten.ToString("yyyy-MM-dd HH:mm:ss"))
            With writer
                ' DateLastIssued is nullable, and with no value last_issued_dtg is written as an
                ' empty element.
                .WriteElementString("last_issued_dtg", If(Me._dateLastIssued.HasValue, Me._dateLastIssued.Value.ToString("yyyy-MM-dd HH:mm:ss"), Nothing))
                .WriteElementString("type", Me._type.ToString())
                .WriteElementString("status", Me._status.ToString)
                ' Wrapper always present. medication.ToXML adds its children only when Medication
                ' is not Nothing.
                .WriteStartElement("medication")
                If Me._medication IsNot Nothing Then
                    Me._medication.ToXML(writer)
                End If
                .WriteEndElement()
                .WriteElementString("duration", CleanText(Me._duration))
                .WriteElementString("patient_text", CleanText(Me._patientText))
                .WriteElementString("pharmacy_text", CleanText(Me._pharmacyText))
            End With
            .WriteEndElement()
        End With
    End Sub
    ''' <summary>
    ''' Medication gets a new instance filled by medication.Clone. The other fields are values, a
    ''' nullable date or strings, and are assigned directly.
    ''' </summary>
    Public Sub Clone(ByVal target As medication_prescription)
        If target Is Nothing Then Throw New ArgumentNullException("target")
        target.Id = Me.Id
        target.PatientId = Me.PatientId
        target.WrittenById = Me.WrittenById
        target.AuthorisedById = Me.AuthorisedById
        target.DateWritten = Me.DateWritten
        target.DateLastIssued = Me.DateLastIssued
        target.Type = Me.Type
        target.Status = Me.Status
        If Me.Medication Is Nothing Then
            target.Medication = Nothing
        Else
            target.Medication = New medication
            Me.Medication.Clone(target.Medication)
        End If
        target.Duration = Me.Duration
        target.PatientText = Me.PatientText
        target.PharmacyText = Me.PharmacyText
    End Sub
End Class
Public Class medication_prescription_list
    Inherits Generic.List(Of medication_prescription)
    Public Function ToXML() As String
        Dim sb As New Text.StringBuilder
        Dim xmlSettings As New Xml.XmlWriterSettings
        xmlSettings.OmitXmlDeclaration = True
        ' Same pattern as the issue list: a declaration-free <prescription_list> string read after
        ' Close.
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(sb, xmlSettings)
            Me.ToXML(writer)
            writer.Close()
        End Using
        Return sb.ToString
    End Function
    Public Sub ToXML(ByVal writer As XmlWriter)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        With writer
            .WriteStartElement("prescription_list")
            For Each item As medication_prescription In Me
                item.ToXML(writer)
            Next item
            .WriteEndElement()
        End With
    End Sub
End Class
End Namespace
