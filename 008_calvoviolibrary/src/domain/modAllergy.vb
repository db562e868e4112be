' Defines the allergy record and its list, with XML output and deep copy. allergy.ToXML writes one
' <allergy> element. It hands coded values to coded_data.ToXML and the drug to medication.ToXML
' inside a <to_drug> wrapper. allergy_list.ToXML wraps the items in <allergy_list>, and its string
' overload builds a writer over a StringBuilder with no XML declaration.
Imports System.Xml

Namespace calvovio.library.domain
Public Class allergy
    Public Sub New()
    End Sub
    Public Property Id As String
    Public Property PatientId As String
    Public Property Recorded As Date
    Public Property ClinicianId As String
    Public Property Coding As coded_data
    Public Property Text As String
    Public Property ReactionType As IClinicalAPI.ReactionType
    Public Property Severity As IClinicalAPI.AllergySeverity
    Public Property Certainty As IClinicalAPI.Certainty
    Public Property ToDrug As medication
    Public Property Reaction As coded_data

    ''' <summary>
    ''' Reads the backing fields of the auto-implemented properties directly. Scalar fields always
    ''' produce an element, empty when Nothing, while Coding, ToDrug and Reaction are left out
    ''' entirely when Nothing.
    ''' </summary>
    Public Sub ToXML(ByVal writer As XmlWriter)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        With writer
            .WriteStartElement("allergy")
            .WriteElementString("id", Me._id)
            .WriteElementString("patient_id", Me._patientId)
            .WriteElementString("recorded", Me._recorded.ToString("yyyy-MM-dd HH:mm:ss"))
            .WriteElementString("clinician_id", Me._clinicianId)
            If Me._coding IsNot Nothing Then Me._coding.ToXML(writer, "coding")
            .WriteElementString("text", CleanText(Me._text))
            ' Enum ToString gives the member name, or digits for a value the enum does not define.
            .WriteElementString("reaction_type", Me._reactionType.ToString)
            .WriteElementString("severity", Me._severity.ToString)
            .WriteElementString("certainty", Me._certainty.ToString)
            If Me._toDrug IsNot Nothing Then
                ' medication.ToXML writes only child elements, so the wrapper must be opened and
                ' closed here.
                .WriteStartElement("to_drug")
                Me._toDrug.ToXML(writer)
                .WriteEndElement()
            End If
            If Me._reaction IsNot Nothing Then Me._reaction.ToXML(writer, "reaction")
            .WriteEndElement()
        End With
    End Sub
    ''' <summary>
    ''' Copies into a target the caller supplies. Coding, ToDrug and Reaction each get a new
    ''' instance filled by that type's own Clone, so the target shares no nested object with the
    ''' source.
    ''' </summary>
    Public Sub Clone(ByVal target As allergy)
        If target Is Nothing Then Throw New ArgumentNullException("target")
        target.Id = Me.Id
        target.PatientId = Me.PatientId
        target.Recorded = Me.Recorded
        target.ClinicianId = Me.ClinicianId
        If Me.Coding Is Nothing Then
            target.Coding = Nothing
        Else
            target.Coding = New coded_data
            Me.Coding.Clone(target.Coding)
        End If
        target.Text = Me.Text
        target.ReactionType = Me.ReactionType
        target.Severity = Me.Severity
        target.Certainty = Me.Certainty
        If Me.ToDrug Is Nothing Then
            target.ToDrug = Nothing
        Else
            target.ToDrug = New medication
            Me.ToDrug.Clone(target.ToDrug)
        End If
        If Me.Reaction Is Nothing Then
            target.Reaction = Nothing
        Else
            target.Reaction = New coded_data
            Me.Reaction.Clone(target.Reaction)
        End If
    End Sub
End Class
Public Class allergy_list
    Inherits Generic.List(Of allergy)
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal collection As System.Collections.ICollection)
        MyBase.New(collection)
    End Sub
    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub
    Public Function ToXML() As String
        Dim sb As New Text.StringBuilder
        Dim xmlSettings As New Xml.XmlWriterSettings
        xmlSettings.OmitXmlDeclaration = True
        ' Declaration omitted, so the string is a bare <allergy_list> element that can be embedded
        ' in a larger document. Close flushes it before sb is read.
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(sb, xmlSettings)
            Me.ToXML(writer)
            writer.Close()
        End Using
        Return sb.ToString
    End Function
    Public Sub ToXML(ByVal writer As XmlWriter)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        With writer
            .WriteStartElement("allergy_list")
            For Each item As allergy In Me
                item.ToXML(writer)
            Next item
            .WriteEndElement()
        End With
    End Sub
End Class
End Namespace
