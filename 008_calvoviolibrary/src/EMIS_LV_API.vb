' Wraps a late-bound LV object, held in objLV, as an IClinicalAPI. patient_changed asks that
' object for patients changed since a start time and collects their DBIDs, while the shared New*
' helpers turn single XML elements from its replies into domain objects. Each call to objLV
' reports failure in two ways, through its return value and through an outcome code, and both are
' checked before any XML is read. Raw reply XML goes to _logger only when one is set. The helpers
' read some fields from the element they are given and others from its parent, so the node they
' receive must still sit inside its enclosing record; the issue and prescription helpers hand
' their <Drug> child on to NewMedicationObject.
Imports CALVOVIO.Library.domain

Namespace calvovio.library
Public Class EMIS_LV_API
    Inherits cls_EMIS
    Implements IClinicalAPI


    ''' <summary>
    ''' Late-bound, so member calls such as GetChangedPatientsMR are resolved at run time, and their
    ''' parameters and results are Object.
    ''' </summary>
    Private objLV As Object
    ''' <summary>
    ''' Optional; every write through it is guarded, so leaving it Nothing just turns off logging of
    ''' reply XML.
    ''' </summary>
    Private _logger As XMLLogFile
    Private _options As IClinicalAPI.Options

    ''' <summary>
    ''' Hands out the underlying objLV itself, so callers can reach members that this class does not
    ''' wrap.
    ''' </summary>
    Public ReadOnly Property handle() As Object Implements IClinicalAPI.handle
        Get
            handle = objLV
        End Get
    End Property

    Public Sub Teardown() Implements IClinicalAPI.Teardown

    End Sub

    ''' <summary>
    ''' Returns the DBIDs of patients changed since filterStart; filterEnd only takes part in the
    ''' order check. "demographic" makes a single GetChangedPatients call. "clinical", "referral"
    ''' and "request" all map to GetChangedPatientsMR and keep calling it, appending each reply's
    ''' IDs, until it reports outcome 3. The list is not de-duplicated.
    ''' </summary>
    Public Function patient_changed(filterStart As Date, filterEnd As Date, filterType As String) As System.Collections.Generic.List(Of String) Implements IClinicalAPI.patient_changed

        Dim lngOutcome As Object, xmlDoc As System.Xml.XmlDocument, patientNode As System.Xml.XmlNode
        Dim varErrMessage As Object, varXMLOut As Object, strAPIMethodName As String

        Dim strPatients As New List(Of String)

        'NB. filterEnd Is ignored here As the API does Not support it

        varXMLOut = Nothing
        varErrMessage = Nothing
        lngOutcome = Nothing
        strAPIMethodName = ""

        'Sanity check our filter start and end
        If filterStart < #1/1/1900# Then filterStart = #1/1/1900#
        ' Runs after the 1900 floor is applied, so an end earlier than that floor also fails here.
        ' Equal start and end pass, because only a negative second count throws.
        If DateDiff(DateInterval.Second, filterStart, filterEnd) < 0 Then Throw New MISISAPIException("Bad date attributes", "You have specified an End date that is before the start date")

        ' Rejects an empty or unknown filterType before any API call is made.
        Select Case filterType
            Case "demographic"

            Case "clinical", "referral", "request"
                ' The MR variants move the start forward one whole day, keeping the time, before
                ' the first call. For example, 09:30 on one day is sent as 09:30 on the next. The
                ' end check has already run, so the shifted start may fall after filterEnd without
                ' error.
                filterStart = DateAdd(DateInterval.Day, 1, filterStart)
            Case ""
                Throw New MISISAPIException("Bad attribute", "Value required for filterType")
            Case Else
                Throw New MISISAPIException("Bad attribute", "Unrecognised value for ""filterType""")
        End Select
        ' Each pass resets the three out variables, so a value left over from the previous call
        ' cannot be mistaken for this call's reply.
        Do
            varXMLOut = Nothing
            varErrMessage = Nothing
            lngOutcome = Nothing

            Select Case filterType
                Case "clinical", "referral", "request"
                    'Create a clinical list
                    strAPIMethodName = "GetChangedPatientsMR"
                    ' A return value other than 1 means the call itself failed; the error text is
                    ' included only when the API filled varErrMessage. The start is sent as
                    ' day-first text to minute precision, "dd/MM/yyyy HH:mm".
                    If objLV.GetChangedPatientsMR(strSessionID, Format(filterStart, "dd/MM/yyyy HH:mm"), varXMLOut, varErrMessage, lngOutcome) <> 1 Then Throw New MISISAPIException("API Error - GetChangedPatientsMR (Method)", IIf(Len(varErrMessage) <> 0, varErrMessage, ""))

                    Select Case lngOutcome
                        Case 1
                            'All went well
                        Case 2
                            'Error
                            Throw New MISISAPIException("API Error - GetChangedPatientsMR (Outcome)", "Access denied" & IIf(Len(varErrMessage) <> 0, " " & varErrMessage, ""))
                        ' Outcome 3 leaves the loop before this reply is logged or parsed, so the
                        ' IDs gathered by earlier passes are returned as they stand.
                        Case 3
                            Exit Do
                        Case Else
                            'Unknown outcome
                            Throw New MISISAPIException("API Error - GetChangedPatientsMR (Outcome)", "Unknown outcome code: " & lngOutcome & IIf(Len(varErrMessage) <> 0, " " & varErrMessage, ""))
                    End Select

                    ' Reached only after outcome 1, so denied or unknown outcomes never reach the
                    ' log.
                    If Not _logger Is Nothing Then _logger.Write(varXMLOut, "GetChangedPatientsMR_out")

                Case "demographic"
                    'Create a demographic list
                    strAPIMethodName = "GetChangedPatients"
                    If objLV.GetChangedPatients(strSessionID, Format(filterStart, "dd/MM/yyyy HH:mm"), varXMLOut, varErrMessage, lngOutcome) <> 1 Then Throw New MISISAPIException("API Error - GetChangedPatients (Method)", IIf(Len(varErrMessage) <> 0, varErrMessage, ""))

                    Select Case lngOutcome
                        Case 1
                            'All went well
                        Case 2
                            'Error
                            Throw New MISISAPIException("API Error - GetChangedPatients (Outcome)", "Access denied" & IIf(Len(varErrMessage) <> 0, " " & varErrMessage, ""))
                        ' The demographic call runs only once, so outcome 3 here returns the list
                        ' while it is still empty.
                        Case 3
                            Return strPatients
                        Case Else
                            'Unknown outcome
                            Throw New MISISAPIException("API Error - GetChangedPatients (Outcome)", "Unknown outcome code: " & lngOutcome & IIf(Len(varErrMessage) <> 0, " " & varErrMessage, ""))
                    End Select

                    If Not _logger Is Nothing Then _logger.Write(varXMLOut, "GetChangedPatients_out")
            End Select
            ' A fresh document is built on each pass; the IDs survive between passes in
            ' strPatients, not in the document.
            xmlDoc = New System.Xml.XmlDocument
            Try
                xmlDoc.LoadXml(varXMLOut)
            Catch ex As Exception
                Throw New MISISAPIException("API Error - " & strAPIMethodName & " (XML)", "Failed to Load the returned XML: " + ex.Message)
            End Try
            Try
                ' Only Patient elements under the root PatientMatches/PatientList are read. A
                ' Patient without DBID makes InnerText fail on Nothing, and the Catch rewraps that
                ' as a parsing failure named after strAPIMethodName.
                For Each patientNode In xmlDoc.SelectNodes("PatientMatches/PatientList/Patient")
                    strPatients.Add(patientNode.SelectSingleNode("DBID").InnerText)
                Next

            Catch ex As Exception
                Throw New MISISAPIException("API Error - " & strAPIMethodName & " (XML)", "Failure whilst parsing the returned XML: " + ex.Message)
            End Try

        Loop While Not filterType = "demographic"

        Return strPatients

    End Function

    ''' <summary>
    ''' True when FindWindow_Title gives back anything other than vbNullString for the window title
    ''' "LV for Windows".
    ''' </summary>
    Public Function is_active() As Boolean Implements IClinicalAPI.is_active

        Return FindWindow_Title("LV for Windows") <> vbNullString
    End Function

    ''' <summary>
    ''' Builds a coded_data from a &lt;Code&gt; element. Value and Scheme come from the Code element
    ''' itself, while the term, AssignedDate, DescriptiveText and NumericValue are read from its
    ''' parent, so the Code node must sit inside its clinical record. Any missing part is left
    ''' unset; only a date that is present but badly formatted throws.
    ''' </summary>
    Private Shared Function NewCodedData(codedDataNode As Xml.XmlNode) As coded_data

        If codedDataNode Is Nothing Then
            Throw New ArgumentNullException("codedDataNode")
        End If

        If Not codedDataNode.Name = "Code" Then
            Throw New ArgumentException("Must be a <Code> element", "codedDataNode")
        End If
        Dim result As New domain.coded_data()

        Dim valueNode As Xml.XmlNode = codedDataNode.SelectSingleNode("Value")
        If Not valueNode Is Nothing Then
            result.CodeValue = valueNode.InnerText
        End If
        Dim schemeNode As Xml.XmlNode = codedDataNode.SelectSingleNode("Scheme")
        If Not schemeNode Is Nothing Then
            result.CodeScheme = schemeNode.InnerText
        End If
        Dim termNode As Xml.XmlNode = codedDataNode.ParentNode.SelectSingleNode("TermID/Term")
        If Not termNode Is Nothing Then
            result.CodeTerm = termNode.InnerText
        End If
        Dim assignedDateNode As Xml.XmlNode = codedDataNode.ParentNode.SelectSingleNode("AssignedDate")
        If Not assignedDateNode Is Nothing Then
            Dim parsedDate As DateTime
            ' Only day-first "dd/MM/yyyy" in the invariant culture is accepted, so a trailing time
            ' or an empty element fails and throws.
            If Not DateTime.TryParseExact(assignedDateNode.InnerText, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) Then
                Throw New FormatException(String.Format("AssignedDate element was not in the expected format ({0})", "dd/MM/yyyy"))
            End If
            result.AssignedDate = parsedDate
        End If

        Dim extensionNode As Xml.XmlNode = codedDataNode.ParentNode.SelectSingleNode("DescriptiveText")
        If Not extensionNode Is Nothing Then
            result.Extension = extensionNode.InnerText
        End If

        ' At most one value is read, because SelectSingleNode yields a single NumericValue and
        ' that becomes one coded_data_value.
        Dim valueDataNode As Xml.XmlNode = codedDataNode.ParentNode.SelectSingleNode("NumericValue")
        If Not valueDataNode Is Nothing Then
            Dim cdv As New coded_data_value()

            valueNode = valueDataNode.SelectSingleNode("Value")
            If Not valueNode Is Nothing Then
                cdv.Value = valueNode.InnerText
            End If
            Dim unitsNode As Xml.XmlNode = valueDataNode.SelectSingleNode("Units")
            If Not unitsNode Is Nothing Then
                cdv.UOM = unitsNode.InnerText
            End If
            result.CodedDataValues.Add(cdv)
        End If
        ' With no descriptive text, the extension falls back to the numeric value and its units.
        ' For example, Value "7.2" and Units "mmol/L" give "7.2 mmol/L", or just "7.2" when Units
        ' is absent or empty.
        If String.IsNullOrEmpty(result.Extension) AndAlso result.CodedDataValues.Count <> 0 Then
            result.Extension = result.CodedDataValues(0).Value
            If Not String.IsNullOrEmpty(result.CodedDataValues(0).UOM) Then
                result.Extension &= " " & result.CodedDataValues(0).UOM
            End If
        End If


        Return result
    End Function

    ''' <summary>
    ''' Builds a medication from a &lt;Drug&gt; element. The preparation ID value and scheme are
    ''' both required, and the value must pass IsNumeric before CInt turns it into a DrugId, whose
    ''' text becomes DrugId. The name comes from PreparationID/Term inside Drug, while dosage,
    ''' abbreviation, quantity and units are read from the Drug element's parent.
    ''' </summary>
    Private Shared Function NewMedicationObject(drugNode As Xml.XmlNode) As medication

        If drugNode Is Nothing Then
            Throw New ArgumentNullException("drugNode")
        End If
        If Not drugNode.Name = "Drug" Then
            Throw New ArgumentException("Is not a <Drug> element", "drugNode")
        End If

        Dim preparationIdValue As Xml.XmlNode = drugNode.SelectSingleNode("PreparationID/Value")
        If preparationIdValue Is Nothing Then
            Throw New ArgumentOutOfRangeException("PreparationID/Value", "element missing")
        End If
        If Not IsNumeric(preparationIdValue.InnerText) Then
            Throw New ArgumentOutOfRangeException("PreparationID/Value", preparationIdValue.InnerText, "element expected to be numeric")
        End If
        Dim preparationIdScheme As Xml.XmlNode = drugNode.SelectSingleNode("PreparationID/Scheme")
        If preparationIdScheme Is Nothing Then
            Throw New ArgumentOutOfRangeException("PreparationID/Scheme element missing")
        End If
        Dim drugIdentifier As New DrugId(CInt(preparationIdValue.InnerText), preparationIdScheme.InnerText)

        ' Each optional field goes through ChkXMLNode, which receives Nothing when that element is
        ' absent.
        Return New medication() With {
          .DrugId = drugIdentifier.ToString(),
          .DrugName = ChkXMLNode(drugNode.SelectSingleNode("PreparationID/Term")),
            .Dosage = ChkXMLNode(drugNode.ParentNode.SelectSingleNode("Dosage")),
            .DosageAbbreviation = ChkXMLNode(drugNode.ParentNode.SelectSingleNode("DoseAbbreviation")),
            .Quantity = ChkXMLNode(drugNode.ParentNode.SelectSingleNode("Quantity")),
            .UOM = ChkXMLNode(drugNode.ParentNode.SelectSingleNode("QuantityUnits"))
         }

    End Function

    ''' <summary>
    ''' Builds a medication_issue from an &lt;Issue&gt; element for the given patient. AssignedDate
    ''' is mandatory here, unlike in NewCodedData, and must be "dd/MM/yyyy". A missing &lt;Drug&gt;
    ''' child reaches NewMedicationObject as Nothing and makes it throw ArgumentNullException.
    ''' </summary>
    Private Shared Function NewMedicationIssueObject(issueNode As Xml.XmlNode, patientId As String) As medication_issue

        If issueNode Is Nothing Then
            Throw New ArgumentNullException("issueNode")
        End If

        If Not issueNode.Name = "Issue" Then
            Throw New ArgumentException("Is not an <Issue> element", "issueNode")
        End If
        Dim result As New medication_issue() With {
        .PatientId = patientId,
        .Id = ChkXMLNode(issueNode.SelectSingleNode("GUID")),
          .IssuedById = ChkXMLNode(issueNode.SelectSingleNode("IssuerID/RefID"))
       }
        Dim assignedDateNode As Xml.XmlNode = issueNode.SelectSingleNode("AssignedDate")
        If assignedDateNode Is Nothing OrElse String.IsNullOrEmpty(assignedDateNode.InnerText) Then
            Throw New FormatException("AssignedDate element missing")
        End If
        Dim parsedDate As DateTime
        If Not DateTime.TryParseExact(assignedDateNode.InnerText, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) Then
            Throw New FormatException(String.Format("AssignedDate element was not in the expected format ({0})", "dd/MM/yyyy"))
        End If
        result.IssueDate = parsedDate

        Dim drugNode As Xml.XmlNode = issueNode.SelectSingleNode("Drug")
        result.Medication = NewMedicationObject(drugNode)


        Return result
    End Function
    ''' <summary>
    ''' Builds a medication_prescription from a &lt;Medication&gt; element. Its dates accept either
    ''' a bare "dd/MM/yyyy" or "dd/MM/yyyy HH:mm:ss". OriginalAuthor/SystemDate is required, while
    ''' DateLastIssue is optional.
    ''' </summary>
    Private Shared Function NewPrescriptionObject(medicationNode As Xml.XmlNode, patientId As String) As medication_prescription

        Dim strDateFormats() As String = {"dd/MM/yyyy", "dd/MM/yyyy HH:mm:ss"},
        parsedDate As DateTime
        If medicationNode Is Nothing Then
            Throw New ArgumentNullException("medicationNode")
        End If
        If Not medicationNode.Name = "Medication" Then
            Throw New ArgumentException("Is not a <Medication> element", "medicationNode")
        End If
        Dim result As New medication_prescription() With {
        .PatientId = patientId,
        .Id = ChkXMLNode(medicationNode.SelectSingleNode("GUID")),
          .WrittenById = ChkXMLNode(medicationNode.SelectSingleNode("OriginalAuthor/User/RefID")),
          .AuthorisedById = ChkXMLNode(medicationNode.SelectSingleNode("AuthorisedUserID/RefID"))
       }
        Dim SystemDateNode As Xml.XmlNode = medicationNode.SelectSingleNode("OriginalAuthor/SystemDate")
        If SystemDateNode Is Nothing OrElse String.IsNullOrEmpty(SystemDateNode.InnerText) Then
            Throw New FormatException("OriginalAuthor/SystemDate element missing")
        End If
        If Not DateTime.TryParseExact(SystemDateNode.InnerText, strDateFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) Then
            Throw New FormatException(String.Format("OriginalAuthor/SystemDate element was not in the expected format ({0})", "dd/MM/yyyy"))
        End If
        result.DateWritten = parsedDate

        SystemDateNode = medicationNode.SelectSingleNode("DateLastIssue")


        ' An absent DateLastIssue leaves the last issue unset, but an element that is present and
        ' empty fails the parse and throws.
        If SystemDateNode Is Nothing Then
            result.DateLastIssued = Nothing
        Else
            If Not DateTime.TryParseExact(SystemDateNode.InnerText, strDateFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) Then
                Throw New FormatException(String.Format("DateLastIssue element was not in the expected format ({0})", "dd/MM/yyyy"))
            End If
            result.DateLastIssued = parsedDate
        End If
        ' The Type and Status text is turned into enum values by shared helpers on cls_EMIS.
        result.Type = cls_EMIS.EMISPrescriptionTypeStringToPrescriptionType(ChkXMLNode(medicationNode.SelectSingleNode("PrescriptionType")))
        result.Status = cls_EMIS.EMISPrescriptionStatusStringToPrescriptionStatus(ChkXMLNode(medicationNode.SelectSingleNode("Status")))

        Dim drugNode As Xml.XmlNode = medicationNode.SelectSingleNode("Drug")
        result.Medication = NewMedicationObject(drugNode)
        result.Duration = ChkXMLNode(medicationNode.SelectSingleNode("Duration"))

        result.PatientText = Nothing
        result.PharmacyText = Nothing


        Return result
    End Function

    ''' <summary>
    ''' The three names that identify a connection. A new array is built on every read, so a caller
    ''' that changes it does not affect later reads.
    ''' </summary>
    Public ReadOnly Property KeyParameterNames As String() Implements IClinicalAPI.KeyParameterNames
        Get
            Return New String() {"host", "db", "uid"}
        End Get
    End Property

End Class
End Namespace
