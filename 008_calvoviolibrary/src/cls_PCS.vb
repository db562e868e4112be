' Answers XML requests about patients and appointments by calling the EMIS-facing API_ methods and
' turning their XML replies into domain objects that are serialised back to XML strings. Each
' handler takes a request node whose attributes carry the parameters, plus a test flag; with the
' flag set it only answers "yes". Otherwise it validates the attributes and returns an XML_Error
' string on the first problem, then fetches raw data. It builds objects through the private
' New...Object and Populate... helpers, filters them, and returns the list's ToXML. The slot ids
' written by the listing handlers are the ones appointment_slot and appointment_slot_status parse
' back.
Imports System.Globalization
Imports System.Text
Imports System.Xml
Imports calvovio.library.domain

Namespace calvovio.library
    Public Class cls_PCS
        Inherits cls_EMIS

        Public Const API_PCS As Integer = 23

        Public tXML_Obj As XmlDocument
        Private Log_Host As Boolean = False
        ''' <summary>
        ''' Passed as the first argument of every data-fetching API_ call in this class; the two
        ''' calls that change or cancel an appointment do not take it.
        ''' </summary>
        Dim intCache As Integer = -2
        Dim strCache As String = ""

        Dim objPCS As Object
        ''' <summary>
        ''' The Friend constructor fills this and the two path fields below; the private
        ''' parameterless constructor leaves all three as Nothing.
        ''' </summary>
        Private _logger As XMLLogFile
        Private _tempPath As String
        Private _cachePath As String

        ''' <summary>
        ''' Hides the base XML_Error so every error raised in this class carries a "cls_PCS." prefix
        ''' before being passed to ModCALVOVIO.XML_Error. For example XML_Error("appointment_slot",
        ''' ...) reports the function as cls_PCS.appointment_slot. Handlers return this string in
        ''' place of their normal XML result, which is how callers see failures.
        ''' </summary>
        Protected Shadows Function XML_Error(ErrFunction As String,
                Optional errDescription As String = "",
                Optional errMessage As String = "") As String
            Return ModCALVOVIO.XML_Error("cls_PCS." & ErrFunction, errDescription, errMessage)
        End Function
        ''' <summary>
        ''' Exception form of the same wrapper; it adds the class prefix and hands the exception on
        ''' as given.
        ''' </summary>
        Protected Shadows Function XML_Error(ErrFunction As String, ex As Exception) As String
            Return ModCALVOVIO.XML_Error("cls_PCS." & ErrFunction, ex)
        End Function

        ''' <summary>
        ''' To be used only after the EMIS request has previously been submitted.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' NOP
        End Sub

        ''' <summary>
        ''' Friend, so instances can only be created from within the same assembly; it only stores
        ''' its three arguments and makes no API call.
        ''' </summary>
        Friend Sub New(logger As XMLLogFile, tempPath As String, cachePath As String)
            _logger = logger
            _tempPath = tempPath
            _cachePath = cachePath
        End Sub

        ''' <summary>
        ''' Searches every node matching the relative XPath under parentNode, not just the first,
        ''' and returns True on the first whose whole InnerText equals value. No match, or no node
        ''' at that path, gives False. appointment_slots uses it to test staff against all session
        ''' holders, and patient_coded_data to test the Scheme of a Code node.
        ''' </summary>
        Private Shared Function HasNodeWithText(parentNode As XmlNode, path As String, value As String) As Boolean
            For Each child As XmlNode In parentNode.SelectNodes(path)
                If child.InnerText = value Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Sets the patient fields of a slot from an id and name already extracted. Both fields are
        ''' cleared first, so the result depends only on the arguments. Free, unbookable and
        ''' cancelled slots keep no patient. Any other status keeps the id and leaves the name
        ''' Nothing, unless the id is flagged as an unregistered patient's. In that case the id is
        ''' dropped and the name kept, with a fixed placeholder when empty. Example: a Booked slot
        ''' with a registered id keeps only the id; with an unregistered id and empty name it gets
        ''' only the placeholder name.
        ''' </summary>
        Private Sub PopulatePatientInfo(patientId As String,
                patientName As String,
                status As AppointmentSlotInFull.SlotStatus,
                intoSlot As AppointmentSlotInBrief)
            intoSlot.PatientId = Nothing
            intoSlot.PatientName = Nothing
            Select Case status
                Case AppointmentSlotInFull.SlotStatus.Available, AppointmentSlotInFull.SlotStatus.Unbookable, AppointmentSlotInFull.SlotStatus.Cancelled
                    ' NOP (leave Nothing)
                Case Else
                    intoSlot.PatientId = patientId
                    If cls_EMIS.IsIdOfUnregisteredPatient(intoSlot.PatientId) Then
                        ' Unregistered patient
                        intoSlot.PatientId = Nothing
                        intoSlot.PatientName = patientName
                        If String.IsNullOrEmpty(intoSlot.PatientName) Then
                            ' Provide a dummy name
                            intoSlot.PatientName = "* Unregistered Patient"
                        End If
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' XML-reading front end for the overload above. The status comes from the slot's own
        ''' Status element, which must exist because its InnerText is read directly. Only the first
        ''' Patient inside PatientList is used; with no PatientList the id and name stay Nothing, so
        ''' such a booked slot ends up with no patient id.
        ''' </summary>
        Private Sub PopulatePatientInfo(slotNode As XmlNode, intoSlot As AppointmentSlotInBrief)
            Dim slotStatus As AppointmentSlotInFull.SlotStatus = EMISAppointmentStatusStringToSlotStatus(slotNode.SelectSingleNode("Status").InnerText)
            Dim patientId As String
            Dim patientName As String
            Dim patientListNode As XmlNode
            patientListNode = slotNode.SelectSingleNode("PatientList")
            If Not patientListNode Is Nothing Then
                patientId = ChkXMLNode(patientListNode.SelectSingleNode("Patient[1]/DBID"))
                patientName = ChkXMLNode(patientListNode.SelectSingleNode("Patient[1]/FullName"))
            End If
            PopulatePatientInfo(patientId, patientName, slotStatus, intoSlot)
        End Sub

        ''' <summary>
        ''' Fills StartTime and Duration. The slot's own StartTime is used when present and
        ''' non-empty, otherwise the session's StartTime; either way it is combined with the
        ''' session's Date, because the slot supplies no date here. This is the same fallback
        ''' appointment_slots uses when filtering, so the filtered time and the written time come
        ''' from the same elements.
        ''' </summary>
        Private Sub PopulateSlotDateInfo(sessionNode As XmlNode, slotNode As XmlNode, intoSlot As AppointmentSlotInBrief)
            Dim startTimeNode As XmlNode
            Dim slotLength As TimeSpan

            startTimeNode = slotNode.SelectSingleNode("StartTime")
            If startTimeNode Is Nothing OrElse String.IsNullOrEmpty(startTimeNode.InnerText) Then
                startTimeNode = sessionNode.SelectSingleNode("StartTime")
            End If
            intoSlot.StartTime = CombinedDateTime(sessionNode.SelectSingleNode("Date"), startTimeNode)
            ' TimeSpan.TryParse reads "00:10:00" as ten minutes but a bare "10" as ten days. A
            ' missing or unparsable SlotLength sets Duration to Nothing instead of failing the
            ' slot.
            If TimeSpan.TryParse(ChkXMLNode(slotNode.SelectSingleNode("SlotLength")), slotLength) Then
                intoSlot.Duration = slotLength
            Else
                intoSlot.Duration = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Builds a brief slot from one entry of a patient's appointment list, where the patient is
        ''' already known. The supplied id is stored as is and no name is set. Date and time come
        ''' from the entry itself, and an empty StartTime is turned into Nothing before
        ''' CombinedDateTime is called. The id is a SessionAppointmentSlotId from SlotID, start
        ''' time, SessionDBID and SiteID, the form appointment_slot resolves directly through site
        ''' and session.
        ''' </summary>
        Private Function NewAppointmentSlotInBriefObject(patAppointmentNode As XmlNode, patientId As String) As AppointmentSlotInBrief
            If patAppointmentNode Is Nothing Then
                Throw New ArgumentNullException("patAppointmentNode")
            End If

            Dim item As New AppointmentSlotInBrief
            Dim id As SessionAppointmentSlotId
            Dim startTimeNode As XmlNode

            ' Unlike the session-based overload, this path does not go through
            ' PopulatePatientInfo, so an unregistered patient's id is kept here as given.
            item.PatientId = patientId
            item.PatientName = Nothing

            startTimeNode = patAppointmentNode.SelectSingleNode("StartTime")
            If startTimeNode Is Nothing OrElse String.IsNullOrEmpty(startTimeNode.InnerText) Then
                startTimeNode = Nothing
            End If
            item.StartTime = CombinedDateTime(patAppointmentNode.SelectSingleNode("Date"), startTimeNode)
            id = New SessionAppointmentSlotId(ChkXMLNode(patAppointmentNode.SelectSingleNode("SlotID")),
                item.StartTime,
                ChkXMLNode(patAppointmentNode.SelectSingleNode("SessionDBID")),
                ChkXMLNode(patAppointmentNode.SelectSingleNode("SiteID")))
            item.Id = id.ToString

            Return item
        End Function

        ''' <summary>
        ''' Builds a brief slot from a session node and one of its slot nodes, as appointment_slots
        ''' does for each slot that passes its filters. Patient data and timing come from the two
        ''' Populate helpers. The id combines the slot DBID, the computed start time, the session
        ''' DBID and the session's Site/DBID, so the start time must be set before the id is built.
        ''' </summary>
        Private Function NewAppointmentSlotInBriefObject(sessionNode As XmlNode, slotNode As XmlNode) As AppointmentSlotInBrief
            If sessionNode Is Nothing Then
                Throw New ArgumentNullException("sessionNode")
            End If
            If slotNode Is Nothing Then
                Throw New ArgumentNullException("slotNode")
            End If

            Dim item As New AppointmentSlotInBrief
            Dim id As SessionAppointmentSlotId

            PopulatePatientInfo(slotNode, item)
            PopulateSlotDateInfo(sessionNode, slotNode, item)

            id = New SessionAppointmentSlotId(ChkXMLNode(slotNode.SelectSingleNode("DBID")),
                item.StartTime,
                ChkXMLNode(sessionNode.SelectSingleNode("DBID")),
                ChkXMLNode(sessionNode.SelectSingleNode("Site/DBID")))
            item.Id = id.ToString

            Return item
        End Function

        ''' <summary>
        ''' Builds the full slot returned by appointment_slot. Besides patient and timing it copies
        ''' type, site, session name and id, and the DBID of every session holder, then maps the
        ''' EMIS status. It stores the slot's Reason and Notes under the keys "reason" and "slot
        ''' note", the two note contexts appointment_configuration lists. Id is set to the id the
        ''' caller searched with, so the answer carries the same id as the request.
        ''' </summary>
        Private Function NewAppointmentSlotObject(sessionNode As XmlNode,
                slotNode As XmlNode,
                searchedForId As AppointmentSlotIdBase) As AppointmentSlotInFull
            If sessionNode Is Nothing Then
                Throw New ArgumentNullException("sessionNode")
            End If
            If slotNode Is Nothing Then
                Throw New ArgumentNullException("slotNode")
            End If

            Dim item As New AppointmentSlotInFull
            Dim reason As String
            Dim slotNote As String

            PopulatePatientInfo(slotNode, item)
            PopulateSlotDateInfo(sessionNode, slotNode, item)
            item.TypeId = ChkXMLNode(slotNode.SelectSingleNode("Type/TypeID"))
            item.TypeDescription = ChkXMLNode(slotNode.SelectSingleNode("Type/Description"))

            item.SiteId = ChkXMLNode(sessionNode.SelectSingleNode("Site/DBID"))
            item.SessionId = ChkXMLNode(sessionNode.SelectSingleNode("DBID"))
            item.SessionDescription = ChkXMLNode(sessionNode.SelectSingleNode("Name"))
            For Each e As XmlNode In sessionNode.SelectNodes("HolderList/Holder")
                item.SessionHolders.Add(ChkXMLNode(e.SelectSingleNode("DBID")))
            Next

            ' Read from the same Status element that PopulatePatientInfo used above, so the
            ' patient fields and Status agree.
            item.Status = EMISAppointmentStatusStringToSlotStatus(ChkXMLNode(slotNode.SelectSingleNode("Status")))
            reason = ChkXMLNode(slotNode.SelectSingleNode("Reason"))
            item.Notes.Add("reason", reason)
            slotNote = ChkXMLNode(slotNode.SelectSingleNode("Notes"))
            item.Notes.Add("slot note", slotNote)

            item.Id = searchedForId.ToString
            ' For a patient-based lookup, PreferredSlotId also records the session-based form,
            ' built exactly as in the session overload of NewAppointmentSlotInBriefObject, so the
            ' object carries both id forms.
            If TypeOf searchedForId Is PatientAppointmentSlotId Then
                ' Preserve the searchedForId in the object returned
                item.PreferredSlotId = New SessionAppointmentSlotId(ChkXMLNode(slotNode.SelectSingleNode("DBID")),
                    item.StartTime,
                    item.SessionId,
                    item.SiteId).ToString
            End If

            Return item
        End Function

        ''' <summary>
        ''' Converts a Drug element into a medication. The PreparationID Value must exist and pass
        ''' IsNumeric, and the Scheme must exist; otherwise an exception is thrown rather than an
        ''' error string, and the handlers that reach this do not catch it. The drug name is the
        ''' PreparationID Term, while dosage, quantity and units are read from the Drug element's
        ''' parent (the Medication or Issue element), not from Drug itself.
        ''' </summary>
        Private Function NewMedicationObject(drugNode As XmlNode) As domain.medication
            If drugNode Is Nothing Then
                Throw New ArgumentNullException("drugNode")
            End If
            If drugNode.Name <> "Drug" Then
                Throw New ArgumentException("Is not a <Drug> element", "drugNode")
            End If

            Dim medicationIdNode As XmlNode
            Dim drugId As DrugId

            medicationIdNode = drugNode.SelectSingleNode("PreparationID/Value")
            If medicationIdNode Is Nothing Then
                Throw New ArgumentOutOfRangeException("PreparationID/Value", "element missing")
            End If
            If Not IsNumeric(medicationIdNode.InnerText) Then
                Throw New ArgumentOutOfRangeException("PreparationID/Value", medicationIdNode.InnerText, "element expected to be numeric")
            End If

            Dim drugSchemeNode As XmlNode
            drugSchemeNode = drugNode.SelectSingleNode("PreparationID/Scheme")
            If drugSchemeNode Is Nothing Then
                Throw New ArgumentOutOfRangeException("PreparationID/Scheme element missing")
            End If
            ' The DrugId's string form becomes medication.DrugId; patient_medication compares it
            ' with DrugId.Parse(...).ToString, so both sides go through the same DrugId
            ' formatting.
            drugId = New DrugId(CInt(medicationIdNode.InnerText), drugSchemeNode.InnerText)

            Return New domain.medication With {
                .DrugId = drugId.ToString,
                .DrugName = ChkXMLNode(drugNode.SelectSingleNode("PreparationID/Term")),
                .Dosage = ChkXMLNode(drugNode.ParentNode.SelectSingleNode("Dosage")),
                .DosageAbbreviation = Nothing,
                .Quantity = ChkXMLNode(drugNode.ParentNode.SelectSingleNode("Quantity")),
                .UOM = ChkXMLNode(drugNode.ParentNode.SelectSingleNode("QuantityUnits"))
            }
        End Function

        ''' <summary>
        ''' Converts a Medication element of the medical record into a prescription for patientId.
        ''' OriginalAuthor/SystemDate is required and must match one of the two day-first formats,
        ''' with or without a time. DateLastIssue is optional, but when present it must also parse:
        ''' an empty element throws, while a missing one leaves the date Nothing. Format failures
        ''' throw FormatException, which patient_prescriptions does not catch.
        ''' </summary>
        Private Function NewPrescriptionObject(medicationNode As XmlNode, patientId As String) As medication_prescription
            Dim medicalRecordDateFormats As String() = {"dd/MM/yyyy", "dd/MM/yyyy HH:mm:ss"}

            If medicationNode Is Nothing Then
                Throw New ArgumentNullException("medicationNode")
            End If
            If medicationNode.Name <> "Medication" Then
                Throw New ArgumentException("Is not a <Medication> element", "medicationNode")
            End If

            Dim item As New medication_prescription
            Dim aDateTime As DateTime
            Dim dateNode As XmlNode
            Dim issueCount As Integer
            Dim authoriseCount As Integer

            item.PatientId = patientId

            item.Id = ChkXMLNode(medicationNode.SelectSingleNode("GUID"))
            item.WrittenById = ChkXMLNode(medicationNode.SelectSingleNode("OriginalAuthor/User/RefID"))
            item.AuthorisedById = ChkXMLNode(medicationNode.SelectSingleNode("AuthorisedUserID/RefID"))
            dateNode = medicationNode.SelectSingleNode("OriginalAuthor/SystemDate")
            If dateNode Is Nothing OrElse String.IsNullOrEmpty(dateNode.InnerText) Then
                Throw New FormatException("OriginalAuthor/SystemDate element missing")
            End If
            If DateTime.TryParseExact(dateNode.InnerText,
                    medicalRecordDateFormats,
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.None, aDateTime) Then
                item.DateWritten = aDateTime
            Else
                Throw New FormatException(String.Format("OriginalAuthor/SystemDate element was not in the expected format ({0})", medicalRecordDateFormats(0)))
            End If
            dateNode = medicationNode.SelectSingleNode("DateLastIssue")
            If dateNode Is Nothing Then
                item.DateLastIssued = Nothing
            Else
                If DateTime.TryParseExact(dateNode.InnerText,
                    medicalRecordDateFormats,
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.None, aDateTime) Then
                    item.DateLastIssued = aDateTime
                Else
                    Throw New FormatException(String.Format("DateLastIssue element was not in the expected format ({0})", medicalRecordDateFormats(0)))
                End If
            End If

            item.Type = cls_EMIS.EMISPrescriptionTypeStringToPrescriptionType(ChkXMLNode(medicationNode.SelectSingleNode("PrescriptionType")))
            item.Status = cls_EMIS.EMISPrescriptionStatusStringToPrescriptionStatus(ChkXMLNode(medicationNode.SelectSingleNode("Status")))
            ' Worked example: a Repeat, Active item with AuthorisedIssue 6 and IssueCount 6
            ' becomes Expired; with IssueCount 5 it stays Active. AuthorisedIssue 0, or either
            ' count missing or non-numeric, leaves the status unchanged. This runs before
            ' patient_prescriptions applies its status filter, so a request for Expired can match
            ' these items.
            If item.Type = IClinicalAPI.PrescriptionType.Repeat AndAlso
                    item.Status = IClinicalAPI.PrescriptionStatus.Active AndAlso
                    Integer.TryParse(ChkXMLNode(medicationNode.SelectSingleNode("IssueCount")), issueCount) AndAlso
                    Integer.TryParse(ChkXMLNode(medicationNode.SelectSingleNode("AuthorisedIssue")), authoriseCount) AndAlso
                    authoriseCount > 0 AndAlso
                    issueCount >= authoriseCount Then
                ' EMIS Web does not seem to have an "expired" status, but we can easily infer for legacy EMIS one
                item.Status = IClinicalAPI.PrescriptionStatus.Expired
            End If

            ' The Drug child is required, as NewMedicationObject throws ArgumentNullException when
            ' it is absent.
            item.Medication = NewMedicationObject(medicationNode.SelectSingleNode("Drug"))

            item.Duration = ChkXMLNode(medicationNode.SelectSingleNode("Duration"))
            item.PatientText = ChkXMLNode(medicationNode.SelectSingleNode("RxText"))
            item.PharmacyText = ChkXMLNode(medicationNode.SelectSingleNode("PharmacyText"))

            Return item
        End Function

        ''' <summary>
        ''' Converts an Issue element of the medication-issue reply into a medication_issue.
        ''' AssignedDate is required and only the date-only day-first format is accepted, so every
        ''' IssueDate falls at midnight, which matters to the time bounds in patient_medication. A
        ''' missing or misformatted date throws FormatException.
        ''' </summary>
        Private Function NewMedicationIssueObject(issueNode As XmlNode, patientId As String) As medication_issue
            If issueNode Is Nothing Then
                Throw New ArgumentNullException("issueNode")
            End If
            If issueNode.Name <> "Issue" Then
                Throw New ArgumentException("Is not an <Issue> element", "issueNode")
            End If

            Dim item As New medication_issue
            Dim aDateTime As DateTime
            Dim assignedDateNode As XmlNode
            Const issueDateFormat As String = "dd/MM/yyyy"

            item.PatientId = patientId
            item.Id = ChkXMLNode(issueNode.SelectSingleNode("GUID"))
            item.IssuedById = ChkXMLNode(issueNode.SelectSingleNode("IssuerID/RefID"))
            assignedDateNode = issueNode.SelectSingleNode("AssignedDate")
            If assignedDateNode Is Nothing OrElse String.IsNullOrEmpty(assignedDateNode.InnerText) Then
                Throw New FormatException("AssignedDate element missing")
            End If
            If DateTime.TryParseExact(assignedDateNode.InnerText,
                    issueDateFormat,
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.None, aDateTime) Then
                item.IssueDate = aDateTime
            Else
                Throw New FormatException(String.Format("AssignedDate element was not in the expected format ({0})", issueDateFormat))
            End If

            item.Medication = NewMedicationObject(issueNode.SelectSingleNode("Drug"))
            Return item
        End Function

        ''' <summary>
        ''' Like every handler in this class, it returns "yes" without reading oNode when bIsTest is
        ''' set; otherwise it hands the node to XML_Patient_Referral_Set.
        ''' </summary>
        Function patient_referral_set(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Return XML_Patient_Referral_Set(oNode)
        End Function

        ''' <summary>
        ''' Lists the attachments in a patient's medical record as attachment elements. The id
        ''' attribute is required and only has to parse as an integer; unlike the other patient
        ''' handlers, zero and negatives are not rejected. The optional dtg attribute sets the
        ''' earliest AssignedDate to include, and defaults to a fixed early date so that everything
        ''' is returned. The whole record is fetched and the filtering is done here.
        ''' </summary>
        Public Function patient_attachments(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim patientId As String = ChkXMLAttribute(oNode.Attributes.GetNamedItem("id"))
            If patientId = "" Then
                Return XML_Error("patient_attachments", "Missing patient ID",
                                     "The XML is missing some required information")
            End If
            Dim numericPatientId As Integer
            If Not Integer.TryParse(patientId, numericPatientId) Then
                Return XML_Error("patient_attachments", "Invalid id attribute",
                                 "Must be numeric")
            End If

            Dim comparisonDate As DateTime
            If ChkXMLAttribute(oNode.Attributes("dtg")) <> "" Then
                Try
                    ' ParseExact throws on a mismatch and its message becomes the error's message,
                    ' so a malformed dtg gives an error instead of being ignored.
                    comparisonDate = DateTime.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg")), INPUT_ATTRIBUTE_DATE_FORMATS, CultureInfo.InvariantCulture, DateTimeStyles.None)
                Catch ex As Exception
                    Return XML_Error("patient_attachments", "Bad attribute",
                                     ex.Message)
                End Try
            Else
                ' Give the earliest possible date (an arbitrary constant)
                comparisonDate = New DateTime(1971, 1, 1)
            End If

            Dim errorResult As String
            Dim patientRecord As XmlDocument
            ' A non-empty string from API_GetMedicalRecord means failure and is returned to the
            ' caller as is; on success patientRecord holds the record document. The other handlers
            ' follow the same pattern.
            errorResult = API_GetMedicalRecord(intCache, numericPatientId, patientRecord)
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If

            Dim nodeList As XmlNodeList
            Dim item As XmlNode
            Dim aDateTime As DateTime
            Dim result As New StringBuilder
            Dim codingDef As defCode

            ' //Attachment finds attachment elements at any depth, so their nesting in the reply
            ' does not matter.
            nodeList = patientRecord.SelectNodes("//Attachment")

            ' Any exception inside this loop discards the partly built output and returns a single
            ' error, so the caller gets either the full list or an error.
            Try
                For Each item In nodeList
                    aDateTime = cls_EMIS.APIXMLElementToDate(item.SelectSingleNode("AssignedDate")).Value
                    ' Need to do the dtg comparison here as it is a "time" filter
                    If aDateTime >= comparisonDate Then
                        ' The comparison above is inclusive: an attachment assigned exactly at
                        ' comparisonDate is listed.
                        result.Append("<attachment>")

                        result.Append("<document_id><![CDATA[" & ChkXMLNode(item.SelectSingleNode("GUID")) & "]]></document_id>")
                        ' Only the date is written, as yyyy-MM-dd, so any time part of
                        ' AssignedDate is dropped.
                        result.Append("<dtg>" & Format(aDateTime, "yyyy-MM-dd") & "</dtg>")
                        result.Append("<title><![CDATA[" & CleanText(ChkXMLNode(item.SelectSingleNode("DisplayTerm"))) & "]]></title>")
                        result.Append("<detail><![CDATA[" & CleanText(ChkXMLNode(item.SelectSingleNode("DescriptiveText"))) & "]]></detail>")
                        ' The scheme is resolved first because GetCode needs it to format the raw
                        ' TermID value. All three codingDef fields are reassigned for each
                        ' attachment, so nothing carries over from the previous one.
                        codingDef.Scheme = CodingScheme(ChkXMLNode(item.SelectSingleNode("TermID/Scheme")))
                        codingDef.Code = ModCALVOVIO.GetCode(ChkXMLNode(item.SelectSingleNode("TermID/Value")), codingDef.Scheme)
                        codingDef.Term = CleanText(ChkXMLNode(item.SelectSingleNode("TermID/Term")))
                        result.Append(ModCALVOVIO.GetCodingXML(codingDef))

                        result.Append("</attachment>")
                    End If
                Next
            Catch ex As Exception
                Return XML_Error("patient_attachments", "API Error - GetCodedRecord (XML)",
                                                     "Failure whilst parsing the returned XML: " & ex.Message)
            End Try

            Return result.ToString

        End Function

        ''' <summary>
        ''' Lists a patient's prescriptions from the full medical record; id must be a positive
        ''' integer. status and type are optional |-separated lists, and when given each must parse
        ''' and be non-empty. A prescription is kept only if its status and its type are both in the
        ''' given lists. An omitted attribute leaves its array Nothing, which the loop treats as no
        ''' filter: a type list naming only repeats, with no status, returns repeats in every
        ''' status.
        ''' </summary>
        Function patient_prescriptions(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim nodeId As XmlNode = oNode.Attributes.GetNamedItem("id")
            Dim nodeStatus As XmlNode = oNode.Attributes.GetNamedItem("status")
            Dim nodeType As XmlNode = oNode.Attributes.GetNamedItem("type")
            Dim patientId As Integer
            Dim statusesToInclude As IClinicalAPI.PrescriptionStatus()
            Dim typesToInclude As IClinicalAPI.PrescriptionType()
            Dim invalidStatus As Boolean
            Dim invalidType As Boolean
            Dim prescriptions As medication_prescription_list
            Dim errorResult As String
            Dim patientRecord As XmlDocument
            Dim medicationNode As XmlNode
            Dim medication As medication_prescription

            If nodeId Is Nothing Then
                Return XML_Error("patient_prescriptions", "Missing id attribute",
                                     "The XML is missing some required information")
            End If
            If Not Integer.TryParse(nodeId.InnerText, patientId) OrElse patientId <= 0 Then
                Return XML_Error("patient_prescriptions", "Invalid id attribute",
                                 "Must be numeric and > 0")
            End If
            If nodeStatus IsNot Nothing Then
                Try
                    ' A parse failure leaves statusesToInclude Nothing; the OrElse below stops at
                    ' invalidStatus, so Length is never read on it. The type check works the same
                    ' way.
                    statusesToInclude = ModCALVOVIO.StringToPrescriptionStatusArray(nodeStatus.InnerText, "|"c)
                Catch ex As ArgumentException
                    invalidStatus = True
                End Try
                If invalidStatus OrElse statusesToInclude.Length = 0 Then
                    Return XML_Error("patient_prescriptions", "Invalid attribute",
                                 "status attribute (if specified) must contain one or more valid prescription stati separated by | characters")
                End If
            End If
            If nodeType IsNot Nothing Then
                Try
                    typesToInclude = ModCALVOVIO.StringToPrescriptionTypeArray(nodeType.InnerText, "|"c)
                Catch ex As ArgumentException
                    invalidType = True
                End Try
                If invalidType OrElse typesToInclude.Length = 0 Then
                    Return XML_Error("patient_prescriptions", "Invalid attribute",
                                 "type attribute (if specified) must contain one or more valid prescription types separated by | characters")
                End If
            End If

            errorResult = API_GetMedicalRecord(intCache, patientId, patientRecord)
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If

            prescriptions = New medication_prescription_list
            ' Every Medication element is converted before the filters run, so one malformed
            ' element throws out of this method even if the filters would have excluded it.
            For Each medicationNode In patientRecord.SelectNodes("//Medication")
                medication = NewPrescriptionObject(medicationNode, CStr(patientId))
                If statusesToInclude Is Nothing OrElse Array.IndexOf(statusesToInclude, medication.Status) <> -1 Then
                    If typesToInclude Is Nothing OrElse Array.IndexOf(typesToInclude, medication.Type) <> -1 Then
                        prescriptions.Add(medication)
                    End If
                End If
            Next

            Return prescriptions.ToXML

        End Function

        ''' <summary>
        ''' Lists a patient's medication issues between dtg_start and dtg_end, both optional and in
        ''' yyyy-MM-dd HH:mm:ss form, optionally restricted to one drug. Missing bounds default to
        ''' 150 years before today and to the current moment. Equal bounds are accepted; a start
        ''' after the end is an error.
        ''' </summary>
        Function patient_medication(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim nodeId As XmlNode = oNode.Attributes.GetNamedItem("id")
            Dim nodeDtgStart As XmlNode = oNode.Attributes.GetNamedItem("dtg_start")
            Dim nodeDtgEnd As XmlNode = oNode.Attributes.GetNamedItem("dtg_end")
            Dim nodeDrug As XmlNode = oNode.Attributes.GetNamedItem("drug_id")
            Dim patientId As Integer
            Dim dtgStart As DateTime
            Dim dtgEnd As DateTime
            Dim drugIdFilter As DrugId
            Dim errorResult As String
            Dim rawIssues As XmlDocument
            Dim issues As calvovio.library.domain.medication_issue_list
            Dim item As XmlNode
            Dim issue As calvovio.library.domain.medication_issue

            If nodeId Is Nothing Then
                Return XML_Error("patient_medication", "Missing id attribute",
                                     "The XML is missing some required information")
            End If
            If Not Integer.TryParse(nodeId.InnerText, patientId) OrElse patientId <= 0 Then
                Return XML_Error("patient_medication", "Invalid id attribute",
                                 "Must be numeric and > 0")
            End If
            If nodeDtgStart Is Nothing Then
                dtgStart = DateTime.Today.AddYears(-150)
            Else
                If Not DateTime.TryParseExact(nodeDtgStart.InnerText,
                        "yyyy-MM-dd HH:mm:ss",
                        CultureInfo.InvariantCulture,
                        DateTimeStyles.None, dtgStart) Then
                    Return XML_Error("patient_medication", "Invalid attribute",
                        "The dtg_start attribute could not be converted to a date/time")
                End If
            End If
            If nodeDtgEnd Is Nothing Then
                dtgEnd = DateTime.Now
            Else
                If Not DateTime.TryParseExact(nodeDtgEnd.InnerText,
                        "yyyy-MM-dd HH:mm:ss",
                        CultureInfo.InvariantCulture,
                        DateTimeStyles.None, dtgEnd) Then
                    Return XML_Error("patient_medication", "Invalid attribute",
                        "The dtg_end attribute could not be converted to a date/time")
                End If
            End If
            If dtgStart > dtgEnd Then
                Return XML_Error("patient_medication", "Invalid dtg_start and dtg_end attributes",
                                 "dtg_start must be before dtg_end")
            End If

            If nodeDrug IsNot Nothing Then
                Try
                    drugIdFilter = DrugId.Parse(nodeDrug.InnerText)
                Catch ex As Exception
                    Return XML_Error("patient_medication", "Invalid drug_id attribute",
                                     ex.Message)
                End Try
            End If

            ' Only the start bound goes to API_GetMedicationIssues; the end bound and the drug
            ' filter are applied in the loop below.
            errorResult = API_GetMedicationIssues(intCache, patientId, dtgStart, rawIssues)
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If

            issues = New medication_issue_list
            For Each item In rawIssues.SelectNodes("//Issue")
                ' Because IssueDate has no time, a dtg_start of 12:00:00 excludes issues from that
                ' same day, while a dtg_end of 00:00:00 still includes issues from the end day.
                issue = NewMedicationIssueObject(item, CStr(patientId))
                ' Need to apply dtg filter here as "time" filter
                If issue.IssueDate >= dtgStart AndAlso issue.IssueDate <= dtgEnd Then
                    ' A missing drug_id leaves drugIdFilter Nothing, which keeps every issue;
                    ' otherwise the two DrugIds' string forms must match exactly.
                    If drugIdFilter Is Nothing OrElse issue.Medication.DrugId = drugIdFilter.ToString Then
                        issues.Add(issue)
                    End If
                End If
            Next item

            Return issues.ToXML

        End Function

        ''' <summary>
        ''' Returns a patient's coded entries whose code is in a requested list. id, scheme and
        ''' codes are required, and sep_char sets the separator for codes, defaulting to |. The
        ''' coded record is fetched whole. Each Code node whose Scheme equals scheme is tested
        ''' against the list, and a match is filled with the term, date, descriptive text and
        ''' numeric value found beside it in its parent element.
        ''' </summary>
        Function patient_coded_data(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim nodeId As XmlNode, nodeScheme As XmlNode, nodeCodes As XmlNode, nodeCodeSeparator As XmlNode
            Dim patientId As Integer, codeScheme As String, codeSeparator As String
            Dim codesToInclude As String()
            Dim patientRecord As XmlDocument
            Dim results As domain.coded_data_list
            Dim errorResult As String
            Dim codeTerm As XmlNode

            nodeId = oNode.Attributes.GetNamedItem("id")
            nodeScheme = oNode.Attributes.GetNamedItem("scheme")
            nodeCodes = oNode.Attributes.GetNamedItem("codes")
            nodeCodeSeparator = oNode.Attributes.GetNamedItem("sep_char")
            If nodeId Is Nothing OrElse nodeScheme Is Nothing OrElse
                    nodeCodes Is Nothing Then
                Return XML_Error("patient_coded_data", "Missing attribute",
                                     "The XML is missing some required information")
            End If
            If Not Integer.TryParse(nodeId.InnerText, patientId) OrElse
                    patientId <= 0 Then
                Return XML_Error("patient_coded_data", "Invalid id attribute",
                                 "Must be numeric and > 0")
            End If
            codeScheme = nodeScheme.InnerText
            If String.IsNullOrEmpty(codeScheme) Then
                Return XML_Error("patient_coded_data", "Invalid scheme attribute",
                                 "Cannot be empty")
            End If
            codeSeparator = "|"
            If nodeCodeSeparator IsNot Nothing Then
                codeSeparator = nodeCodeSeparator.InnerText
            End If
            ' CChar keeps only the first character of sep_char, so a separator of ", " splits on
            ' the comma alone and leaves leading spaces on later codes. With the default
            ' separator, "A1|B2" gives the two entries A1 and B2.
            codesToInclude = nodeCodes.InnerText.Split(CChar(codeSeparator))
            ' An empty codes attribute is rejected here, before any API call is made.
            If codesToInclude.Length = 0 OrElse String.IsNullOrEmpty(nodeCodes.InnerText) Then
                Return XML_Error("patient_coded_data", "Invalid codes attribute",
                                 "Cannot be empty")
            End If

            errorResult = API_GetCodedRecord(intCache, patientId, patientRecord)
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If

            If codeScheme.StartsWith("READ") Then
                ' Trailing dots get lost in the API output, meaning our data then does not match the records in the DB,
                ' so make sure we do not search for trailing dots.
                For i As Integer = 0 To codesToInclude.Length - 1
                    ' For example "A1B.." becomes "A1B"; codes without trailing dots are
                    ' unchanged.
                    codesToInclude(i) = codesToInclude(i).TrimEnd(New Char() {"."c})
                Next
            End If

            results = New domain.coded_data_list
            ' //Code matches Code elements anywhere in the record. The other fields of a match are
            ' read from the Code element's parent, so TermID, AssignedDate, DescriptiveText and
            ' NumericValue must be siblings of Code.
            For Each item As XmlNode In patientRecord.SelectNodes("//Code")
                ' HasNodeWithText compares the whole Scheme text exactly, so a request for one
                ' scheme never picks up codes of another.
                If Not HasNodeWithText(item, "Scheme", codeScheme) Then Continue For
                Dim result As New domain.coded_data

                Dim itemElement As XmlNode = item.SelectSingleNode("Value")
                If itemElement IsNot Nothing Then
                    result.CodeValue = itemElement.InnerText

                    itemElement = item.SelectSingleNode("Scheme")
                    If itemElement IsNot Nothing Then
                        result.CodeScheme = itemElement.InnerText

                        ' Look for CodeValue amongst the list of codes to filter the results on
                        Dim wantThisItem As Boolean = False
                        ' READ codes match by case-insensitive prefix, so a requested A1 also
                        ' selects A1B and A1B2; other schemes need an exact, case-sensitive match.
                        ' An empty requested entry, as left by a trailing separator, matches every
                        ' READ code, because every string starts with the empty string.
                        If result.CodeScheme.StartsWith("READ") Then
                            For Each potentialCode As String In codesToInclude
                                wantThisItem = result.CodeValue.StartsWith(potentialCode, StringComparison.InvariantCultureIgnoreCase)
                                If wantThisItem Then Exit For
                            Next potentialCode
                        Else
                            wantThisItem = Array.IndexOf(codesToInclude, result.CodeValue) <> -1
                        End If
                        If wantThisItem Then
                            codeTerm = item.ParentNode.SelectSingleNode("TermID/Term")
                            If codeTerm IsNot Nothing Then
                                result.CodeTerm = codeTerm.InnerText
                            End If
                            codeTerm = item.ParentNode.SelectSingleNode("AssignedDate")
                            If codeTerm IsNot Nothing Then
                                Dim assignedDate As DateTime
                                ' AssignedDate must be day-first with no time. A present but
                                ' unparsable date throws FormatException out of the handler
                                ' instead of skipping the entry.
                                If Not DateTime.TryParseExact(codeTerm.InnerText, "dd/MM/yyyy", CultureInfo.InvariantCulture,
                                        DateTimeStyles.None, assignedDate) Then
                                    Throw New FormatException(String.Format("AssignedDate element was not in the expected format ({0})", "dd/MM/yyyy"))
                                End If
                                result.AssignedDate = assignedDate
                            End If
                            codeTerm = item.ParentNode.SelectSingleNode("DescriptiveText")
                            If codeTerm IsNot Nothing Then
                                result.Extension = codeTerm.InnerText
                            End If
                            Dim valueNode As XmlNode = item.ParentNode.SelectSingleNode("NumericValue")
                            If valueNode IsNot Nothing Then
                                ' At most one value is recorded per entry, since only the first
                                ' NumericValue beside the Code is read.
                                Dim recordedVal As New coded_data_value
                                itemElement = valueNode.SelectSingleNode("Value")
                                If itemElement IsNot Nothing Then
                                    recordedVal.Value = itemElement.InnerText
                                End If
                                itemElement = valueNode.SelectSingleNode("Units")
                                If itemElement IsNot Nothing Then
                                    recordedVal.UOM = itemElement.InnerText
                                End If
                                result.CodedDataValues.Add(recordedVal)
                            End If
                            ' With no descriptive text, the first numeric value stands in as the
                            ' extension, followed by its units after a space when present. Value
                            ' 120 with Units mmHg gives "120 mmHg"; Value 120 with no units gives
                            ' "120".
                            If String.IsNullOrEmpty(result.Extension) AndAlso result.CodedDataValues.Count <> 0 Then
                                result.Extension = result.CodedDataValues(0).Value
                                If Not String.IsNullOrEmpty(result.CodedDataValues(0).UOM) Then result.Extension &= " " & result.CodedDataValues(0).UOM
                            End If

                            results.Add(result)
                        End If
                    End If

                End If

            Next item

            Return results.ToXML

        End Function

        Function testing(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
        End Function

        ''' <summary>
        ''' Describes today's appointment configuration: the slot types and sites of the first
        ''' configuration node, an empty room_list, and a note_context_list naming reason and slot
        ''' note. Those two are the keys NewAppointmentSlotObject uses for slot notes. Output is a
        ''' run of sibling elements written through an XmlWriter into a StringBuilder.
        ''' </summary>
        Function appointment_configuration(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim errorResult As String
            Dim configurationNodes As XmlNodeList
            Dim slotTypeNodes As XmlNode
            Dim resultXML As StringBuilder
            Dim xmlWriterSettings As XmlWriterSettings
            Dim result As XmlWriter

            errorResult = API_GetAppointmentConfiguration(intCache, DateTime.Today, DateTime.Today, configurationNodes)
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If
            If configurationNodes Is Nothing OrElse configurationNodes.Count = 0 Then
                Return XML_Error("appointment_configuration",
                        "Could not get data", "configurationNodes Is Nothing")
            End If

            resultXML = New StringBuilder

            ' Fragment conformance lets several top-level lists be written without a single root
            ' element, and no XML declaration is written ahead of them.
            xmlWriterSettings = New XmlWriterSettings With {.OmitXmlDeclaration = True, .ConformanceLevel = ConformanceLevel.Fragment}
            result = XmlWriter.Create(resultXML, xmlWriterSettings)

            ' We are only interested in the slot types for this method
            slotTypeNodes = configurationNodes.Item(0).SelectSingleNode("SlotTypeList")
            If slotTypeNodes Is Nothing Then
                Return XML_Error("appointment_configuration", "SlotTypeList node not found", "")
            End If
            result.WriteStartElement("appointment_type_list")
            For Each item As XmlNode In slotTypeNodes.SelectNodes("SlotType")
                result.WriteStartElement("appointment_type")
                result.WriteElementString("id", ChkXMLNode(item.SelectSingleNode("ID")))
                result.WriteElementString("description", ChkXMLNode(item.SelectSingleNode("Display")))
                result.WriteEndElement()
            Next item
            result.WriteEndElement()
            ' For the time being do not populate an appointment_provider_list or scheduler_list, as for EMIS Web, these are defined
            ' in terms of the appointment sessions, and this information becomes available with the appointment_slots API
            Dim sites As XmlNode = configurationNodes.Item(0).SelectSingleNode("SiteList")
            If sites Is Nothing Then
                Return XML_Error("appointment_configuration", "SiteList node not found", "")
            End If
            result.WriteStartElement("site_list")
            For Each item As XmlNode In sites.SelectNodes("Site")
                result.WriteStartElement("site")
                result.WriteElementString("id", ChkXMLNode(item.SelectSingleNode("DBID")))
                result.WriteElementString("name", ChkXMLNode(item.SelectSingleNode("Name")))
                result.WriteEndElement()
            Next item
            result.WriteEndElement()
            ' room_list is written empty, so the element is present even though no rooms are
            ' reported.
            result.WriteStartElement("room_list")
            result.WriteEndElement()
            result.WriteStartElement("note_context_list")
            result.WriteElementString("context", "reason")
            result.WriteElementString("context", "slot note")
            result.WriteEndElement()

            ' Close flushes the writer into resultXML; reading the StringBuilder before this could
            ' return incomplete output.
            result.Close()

            Return resultXML.ToString

        End Function

        ''' <summary>
        ''' Lists a patient's appointments between start and end by calling
        ''' API_GetPatientAppointments over consecutive windows of just under 90 days. Every
        ''' returned entry becomes a brief slot with a session-based id. patient_id, start and end
        ''' are all required; patient_id is passed on as text with no further checks.
        ''' </summary>
        Function patient_appointments(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim errorResult = Nothing
            Dim rawPatientAppointments As XmlNodeList
            Dim patientAppointmentList As AppointmentSlotList
            Dim dtgStart As DateTime
            Dim dtgEnd As DateTime
            Dim nStartNode As XmlNode
            Dim nEndNode As XmlNode
            Dim nPatientNode As XmlNode
            Dim patientId As String
            ' 89 days 23:59:59 is one second short of 90 days. Together with the one-second step
            ' at the end of the loop, consecutive windows cover the range with no overlap and no
            ' gap at whole-second resolution.
            Dim thousandBusinessDays = New TimeSpan(89, 23, 59, 59)
            Dim tmp As DateTime

            ' Get the parameters that describe the patient and the time frame (usually 1 month) that we want
            nPatientNode = oNode.Attributes.GetNamedItem("patient_id")
            nStartNode = oNode.Attributes.GetNamedItem("start")
            nEndNode = oNode.Attributes.GetNamedItem("end")
            If nPatientNode Is Nothing OrElse nStartNode Is Nothing OrElse nEndNode Is Nothing Then
                Return XML_Error("patient_appointments", "Missing attributes",
                                 "The XML is missing some required information")
            End If
            If Not DateTime.TryParseExact(nStartNode.InnerText,
                "yyyy-MM-dd HH:mm:ss",
                CultureInfo.InvariantCulture,
                DateTimeStyles.None, dtgStart) Then
                Return XML_Error("patient_appointments", "Invalid attribute",
                    "The start attribute could not be converted to a date/time")
            End If
            If Not DateTime.TryParseExact(nEndNode.InnerText,
                "yyyy-MM-dd HH:mm:ss",
                CultureInfo.InvariantCulture,
                DateTimeStyles.None, dtgEnd) Then
                Return XML_Error("patient_appointments", "Invalid attribute",
                    "The end attribute could not be converted to a date/time")
            End If

            patientId = nPatientNode.InnerText

            ' Now collect all the data from the various EMIS API calls, in a series of short periods of time
            patientAppointmentList = New AppointmentSlotList
            tmp = dtgStart
            ' lessThanOneThousandBusinessDayPeriodEnd will be the end time of the current period of time we are querying over.
            Dim lessThanOneThousandBusinessDayPeriodEnd As DateTime
            Do
                ' tmp will be the start time of the current period of time we are querying over
                ' Each loop of the Do construct obtains up to (but not including) 90 days worth of appointment and slot data.
                ' If that was the last period of time we wanted data for then we will exit the Do...Loop on this pass.
                Dim rawPatientSlot As XmlNode
                ' Worked example: start at 00:00:00 on day 0 and end at 23:59:59 on day 99. The
                ' first query runs from day 0 00:00:00 to day 89 23:59:59. The second starts at
                ' day 90 00:00:00, and its nominal end is clamped to the requested end on day 99,
                ' after which the loop stops.
                lessThanOneThousandBusinessDayPeriodEnd = tmp.Add(thousandBusinessDays)
                If lessThanOneThousandBusinessDayPeriodEnd > dtgEnd Then
                    ' We have gone beyond the last period of time we wanted data for: use that date instead
                    lessThanOneThousandBusinessDayPeriodEnd = dtgEnd
                End If
                errorResult = API_GetPatientAppointments(intCache, patientId, tmp, lessThanOneThousandBusinessDayPeriodEnd, rawPatientAppointments)
                ' A failed window returns its error at once, and slots gathered from earlier
                ' windows are discarded.
                If Not String.IsNullOrEmpty(errorResult) Then
                    Return errorResult
                End If
                If rawPatientAppointments IsNot Nothing Then
                    For Each rawPatientSlot In rawPatientAppointments
                        Dim patientSlot As AppointmentSlotInBrief
                        patientSlot = NewAppointmentSlotInBriefObject(rawPatientSlot, patientId)
                        patientAppointmentList.Add(patientSlot)
                    Next
                End If
                ' The loop stops only when the window end equals dtgEnd, which the clamp above
                ' makes true on the final window. If end is not after start, the very first window
                ' is clamped to end, so exactly one query is made.
                tmp = lessThanOneThousandBusinessDayPeriodEnd.AddSeconds(1)
            Loop Until lessThanOneThousandBusinessDayPeriodEnd = dtgEnd

            ' Output the patient appointments
            Return patientAppointmentList.ToXML
        End Function

        ''' <summary>
        ''' Returns the full details of one slot, accepting either id form produced in this class. A
        ''' session-based id is used directly. A patient-based id is first turned into a
        ''' session-based one by finding the patient's appointment with that SlotID on the id's
        ''' date. The session is then found among the site's sessions on that date, and the slot
        ''' among that session's slots; both nodes feed NewAppointmentSlotObject.
        ''' </summary>
        Function appointment_slot(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim errorResult = Nothing
            Dim nIdNode As XmlNode
            Dim searchedForSlotId As AppointmentSlotIdBase
            Dim rawPatientSessionData As XmlNodeList
            Dim rawSessionData As XmlNodeList
            Dim rawSessionSlotData As XmlNodeList
            Dim patientSessionData As XmlNode
            Dim sessionData As XmlNode
            Dim sessionSlotData As XmlNode
            Dim sessionId As SessionAppointmentSlotId

            ' Get the parameters that describe the slot id
            nIdNode = oNode.Attributes.GetNamedItem("slot_id")
            If nIdNode Is Nothing Then
                Return XML_Error("appointment_slot", "Missing attributes",
                                 "The XML is missing some required information")
            End If
            Try
                ' Parse decides the concrete id type, and the Select Case True below branches on
                ' it, taking the first TypeOf that matches.
                searchedForSlotId = AppointmentSlotIdBase.Parse(nIdNode.InnerText)
            Catch ex As Exception
                Return XML_Error("appointment_slot", "Invalid slot_id attribute",
                                 ex.Message)
            End Try
            Select Case True
                Case TypeOf searchedForSlotId Is SessionAppointmentSlotId
                    sessionId = DirectCast(searchedForSlotId, SessionAppointmentSlotId)
                Case TypeOf searchedForSlotId Is PatientAppointmentSlotId
                    Dim patientSlotId As PatientAppointmentSlotId = DirectCast(searchedForSlotId, PatientAppointmentSlotId)
                    If patientSlotId.BookedToUnregisteredPatient Then
                        ' Cannot currently ID slots uniquely for unregistered patients,
                        ' so for the time being we cannot look up the PCS_PatientAppointments data for them
                        Return XML_Error("appointment_slot", "Cannot get information",
                                         "The slot is booked to an unregistered patient")
                    End If
                    ' Look up the session data for this record, as the API call below will not give us that outside of the context of a
                    ' session, and we need the holder urn for the unique ID
                    errorResult = API_GetPatientAppointments(intCache, patientSlotId.PatientId, patientSlotId.OnDate, patientSlotId.OnDate, rawPatientSessionData)
                    If Not String.IsNullOrEmpty(errorResult) Then
                        Return errorResult
                    End If
                    If rawPatientSessionData Is Nothing Then
                        Return XML_Error("appointment_slot", "Cannot get information",
                                         "No slots for patient")
                    End If
                    ' Pick up the patient session data for the specific slot requested
                    patientSessionData = ModCALVOVIO.FindNodeInList(rawPatientSessionData, "SlotID", patientSlotId.SlotId)
                    If patientSessionData Is Nothing Then
                        Return XML_Error("appointment_slot", "Cannot get information",
                                         "Slot not found amongst patient's appointments")
                    End If
                    ' The session-based id keeps the searched slot id and date and takes
                    ' SessionDBID and SiteID from the matching entry; both elements must be
                    ' present, since their InnerText is read directly.
                    sessionId = New SessionAppointmentSlotId(searchedForSlotId.SlotId,
                                            searchedForSlotId.OnDate,
                                        patientSessionData.SelectSingleNode("SessionDBID").InnerText,
                                        patientSessionData.SelectSingleNode("SiteID").InnerText)

            End Select

            ' Look up the session data for this record, as the API call below will not give us that outside of the context of a session.
            errorResult = API_GetAppointmentSessions(intCache, sessionId.SiteId, sessionId.OnDate, sessionId.OnDate, rawSessionData)
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If
            If rawSessionData Is Nothing Then
                Return XML_Error("appointment_slot", "Cannot get information",
                                 "Session not found")
            End If
            sessionData = ModCALVOVIO.FindNodeInList(rawSessionData, "DBID", sessionId.SessionId)
            If sessionData Is Nothing Then
                Return XML_Error("appointment_slot", "Cannot get information",
                                 "Session not found")
            End If

            ' Now get the slot data
            errorResult = API_GetSlotsForSession(intCache, sessionId.SessionId, rawSessionSlotData)
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If
            If rawSessionSlotData Is Nothing Then
                Return XML_Error("appointment_slot", "Cannot get information",
                                 "No slots in session")
            End If
            sessionSlotData = ModCALVOVIO.FindNodeInList(rawSessionSlotData, "DBID", sessionId.SlotId)
            If sessionSlotData Is Nothing Then
                Return XML_Error("appointment_slot", "Cannot get information",
                                 "Slot not found in session")
            End If

            ' Send the XML data on to create a new object and thence an XML document
            Return NewAppointmentSlotObject(sessionData, sessionSlotData, searchedForSlotId).ToXML

        End Function

        ''' <summary>
        ''' Lists brief slots whose start falls within start and end. They can optionally be limited
        ''' to one site, to sessions held by one staff member, and to a set of statuses. Sessions
        ''' for the site and range are fetched once. Each overlapping session that passes the staff
        ''' filter has its slots fetched, and each slot is filtered on its own start time and status
        ''' before a brief object is built.
        ''' </summary>
        Function appointment_slots(oNode As XmlNode, bIsTest As Boolean) As String
            Dim nStartNode As XmlNode
            Dim nEndNode As XmlNode
            Dim nSiteNode As XmlNode
            Dim nStaffIdNode As XmlNode
            Dim nStatusNode As XmlNode
            Dim dtgStart As DateTime
            Dim dtgEnd As DateTime
            Dim siteId As Integer
            Dim userId As String
            Dim includeStatusList As AppointmentSlotInFull.SlotStatus()
            Dim emisAppointmentSessions As XmlNodeList
            Dim emisAppointmentSession As XmlNode
            Dim emisSlots As XmlNodeList
            Dim emisSlot As XmlNode
            Dim slotDate As DateTime
            Dim slotStartTime As DateTime
            Dim slotStatus As AppointmentSlotInFull.SlotStatus
            Dim newItem As AppointmentSlotInBrief
            Dim itemList As AppointmentSlotList
            Dim errorResult As String

            If bIsTest Then
                Return "yes"
            End If

            ' Get the parameters that describe the time frame (usually 1 month) that we want slot data for.
            nStartNode = oNode.Attributes.GetNamedItem("start")
            nEndNode = oNode.Attributes.GetNamedItem("end")
            nSiteNode = oNode.Attributes.GetNamedItem("site")
            nStaffIdNode = oNode.Attributes.GetNamedItem("staff_id")
            nStatusNode = oNode.Attributes.GetNamedItem("status")
            If nStartNode Is Nothing OrElse nEndNode Is Nothing Then
                Return XML_Error("appointment_slots", "Missing attributes",
                                     "The XML is missing some required information")
            End If
            If Not DateTime.TryParseExact(nStartNode.InnerText,
                    "yyyy-MM-dd HH:mm:ss",
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.None, dtgStart) Then
                Return XML_Error("appointment_slots", "Invalid attribute",
                    "The start attribute could not be converted to a date/time")
            End If
            If Not DateTime.TryParseExact(nEndNode.InnerText,
                    "yyyy-MM-dd HH:mm:ss",
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.None, dtgEnd) Then
                Return XML_Error("appointment_slots", "Invalid attribute",
                    "The end attribute could not be converted to a date/time")
            End If
            ' site defaults to 0 when absent, and that value is passed to
            ' API_GetAppointmentSessions as is.
            siteId = 0
            If nSiteNode IsNot Nothing AndAlso
                    Not Integer.TryParse(ModCALVOVIO.ChkXMLNode(nSiteNode), siteId) Then
                Return XML_Error("appointment_slots", "Invalid attribute",
                                     "If specified, the site attribute must be numeric")
            End If
            ' With no staff_id, userId stays Nothing and the holder check below passes every
            ' session.
            If nStaffIdNode IsNot Nothing Then
                userId = nStaffIdNode.InnerText
            End If
            ' An omitted status leaves includeStatusList Nothing, which turns off status
            ' filtering; an attribute that fails to parse, or parses to nothing, is an error.
            If nStatusNode IsNot Nothing Then
                Try
                    includeStatusList = AppointmentSlotInFull.StringToSlotStatusArray(nStatusNode.InnerText, "|"c)
                Catch ex As ArgumentException
                    Return XML_Error("appointment_slots", "Invalid attribute",
                        "status attribute (if specified) must contain one or more valid stati separated by | characters")
                End Try
                If includeStatusList.Length = 0 Then
                    Return XML_Error("appointment_slots", "Invalid attribute",
                        "status attribute (if specified) must contain one or more valid stati separated by | characters")
                End If
            End If

            itemList = New AppointmentSlotList

            ' Get all the slots for all the appointment sessions at this Site, for this time frame
            errorResult = API_GetAppointmentSessions(intCache, siteId, dtgStart, dtgEnd, emisAppointmentSessions)
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If

            If emisAppointmentSessions IsNot Nothing Then
                For Each emisAppointmentSession In emisAppointmentSessions
                    ' Jump out of the loop early if possible as the slot data can potentially be very large and this API call is relatively performance intensive
                    Dim emisAppointmentSessionDateNode As XmlNode
                    Dim emisAppointmentSessionStartTimeNode As XmlNode
                    Dim emisAppointmentSessionEndTimeNode As XmlNode
                    Dim sessionStartDateTime As DateTime
                    Dim sessionEndDateTime As DateTime
                    emisAppointmentSessionDateNode = emisAppointmentSession.SelectSingleNode("Date")
                    emisAppointmentSessionStartTimeNode = emisAppointmentSession.SelectSingleNode("StartTime")
                    emisAppointmentSessionEndTimeNode = emisAppointmentSession.SelectSingleNode("EndTime")
                    ' A session missing Date, StartTime or EndTime stops the whole request with an
                    ' error rather than being skipped.
                    If emisAppointmentSessionDateNode Is Nothing OrElse
                            emisAppointmentSessionStartTimeNode Is Nothing OrElse
                            emisAppointmentSessionEndTimeNode Is Nothing Then
                        Return XML_Error("appointment_slots",
                                         "Could not parse session start date/time",
                                         "An XML element is missing")
                    End If
                    ' Date and time are joined without a separator, which is why the format is
                    ' "dd/MM/yyyyHH:mm:ss"; a Date in dd/MM/yyyy form followed by StartTime
                    ' 09:00:00 parses to nine o'clock that day.
                    If Not DateTime.TryParseExact(emisAppointmentSessionDateNode.InnerText & emisAppointmentSessionStartTimeNode.InnerText,
                            "dd/MM/yyyyHH:mm:ss",
                            CultureInfo.InvariantCulture,
                            DateTimeStyles.None, sessionStartDateTime) Then
                        Return XML_Error("appointment_slots",
                                         "Could not parse date/time",
                                         "AppointmentSession/Date and AppointmentSession/StartTime")
                    End If
                    If Not DateTime.TryParseExact(emisAppointmentSessionDateNode.InnerText & emisAppointmentSessionEndTimeNode.InnerText,
                            "dd/MM/yyyyHH:mm:ss",
                            CultureInfo.InvariantCulture,
                            DateTimeStyles.None, sessionEndDateTime) Then
                        Return XML_Error("appointment_slots",
                                         "Could not parse date/time",
                                         "AppointmentSession/Date and AppointmentSession/EndTime")
                    End If
                    ' Overlap test, inclusive at both ends: a session from 09:00 to 12:00 is kept
                    ' for a 10:00 to 11:00 request, and its slots are then filtered one by one.
                    If sessionEndDateTime >= dtgStart AndAlso sessionStartDateTime <= dtgEnd Then
                        ' staff_id is matched against every holder of the session, not only the
                        ' first.
                        If String.IsNullOrEmpty(userId) OrElse HasNodeWithText(emisAppointmentSession, "HolderList/Holder/DBID", userId) Then
                            ' OK we can get ourselves some data from this session
                            Dim emisAppointmentSessionIdElem As XmlNode
                            emisAppointmentSessionIdElem = emisAppointmentSession.SelectSingleNode("DBID")
                            If emisAppointmentSessionIdElem Is Nothing Then
                                Return XML_Error("appointment_slots",
                                                 "AppointmentSession/DBID element missing", "")
                            End If
                            errorResult = API_GetSlotsForSession(intCache, emisAppointmentSessionIdElem.InnerText, emisSlots)
                            If Not String.IsNullOrEmpty(errorResult) Then
                                Return errorResult
                            End If

                            ' Loop through the individual Slots in this Session
                            For Each emisSlot In emisSlots
                                Dim slotStartTimeNode As XmlNode
                                ' A slot without its own start time takes the session's start time
                                slotStartTimeNode = emisSlot.SelectSingleNode("StartTime")
                                ' The StartTime element must exist on every slot, as its InnerText
                                ' is read directly; only an empty value falls back to the session
                                ' start.
                                If String.IsNullOrEmpty(slotStartTimeNode.InnerText) Then
                                    slotDate = sessionStartDateTime
                                Else
                                    If Not DateTime.TryParseExact(slotStartTimeNode.InnerText, "HH:mm:ss", CultureInfo.InvariantCulture,
                                        DateTimeStyles.None, slotStartTime) Then
                                        Return XML_Error("appointment_slots",
                                                         "Could not parse date/time",
                                                         "Slot/StartTime")
                                    End If
                                    ' The slot's time of day is placed on the session's date and
                                    ' then compared inclusively with start and end. With a 10:00
                                    ' to 11:00 request, a slot at 09:30 in a 09:00 session is
                                    ' dropped and one at 10:30 is kept.
                                    slotDate = sessionStartDateTime.Date.Add(slotStartTime.TimeOfDay)
                                End If
                                ' Need to check extended time as comparison is not exact (e.g. follow-up may be from 1400 to 1600 but then listed
                                ' as 1426 to 1535).
                                If slotDate >= dtgStart AndAlso slotDate <= dtgEnd Then
                                    ' Status is taken from the slot's own Status element. A
                                    ' missing Status element only stops the request when a status
                                    ' filter was asked for.
                                    If includeStatusList IsNot Nothing Then
                                        'Need to get status of this slot, no matter with parent's status or patient's information is available or not.
                                        'Otherwise, the record may get missed.
                                        Dim statusNode = emisSlot.SelectSingleNode("Status")
                                        If statusNode Is Nothing Then
                                            Return XML_Error("appointment_slots", "Slot/Status element missing",
                                                             "")
                                        End If
                                        slotStatus = EMISAppointmentStatusStringToSlotStatus(statusNode.InnerText)
                                        If Array.IndexOf(includeStatusList, slotStatus) = -1 Then Continue For
                                    End If

                                    ' The brief object recomputes its start time from the same
                                    ' elements through PopulateSlotDateInfo, so the filtered time
                                    ' and the output time agree.
                                    newItem = NewAppointmentSlotInBriefObject(emisAppointmentSession, emisSlot)
                                    itemList.Add(newItem)
                                End If
                            Next emisSlot
                        End If
                    End If
                Next
            End If
            Return itemList.ToXML

        End Function

        ''' <summary>
        ''' Lists patients at one stage of attendance between start and end: booked, waiting or
        ''' being seen. Each stage is fetched through a different API_ method. start, end and status
        ''' are required, while site is optional and defaults to 0. Each returned entry becomes a
        ''' brief slot with a patient-based id, which appointment_slot and appointment_slot_status
        ''' accept back.
        ''' </summary>
        Function surgery_attendees(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim errorResult = Nothing
            Dim nStartNode As XmlNode
            Dim nEndNode As XmlNode
            Dim nStatusNode As XmlNode
            Dim nSiteNode As XmlNode
            Dim dtgStart As DateTime
            Dim dtgEnd As DateTime
            Dim siteId As Integer
            Dim slotStatus As AppointmentSlotInFull.SlotStatus
            Dim rawPatientAppointments As XmlNodeList
            Dim filteredItems As AppointmentSlotList

            ' Get the parameters that describe the state (usually state = "At Surgery") and time frame (usually one day) that we want the patients for.
            nStartNode = oNode.Attributes.GetNamedItem("start")
            nEndNode = oNode.Attributes.GetNamedItem("end")
            nSiteNode = oNode.Attributes.GetNamedItem("site")
            nStatusNode = oNode.Attributes.GetNamedItem("status")
            If nStartNode Is Nothing OrElse
                    nEndNode Is Nothing OrElse
                    nStatusNode Is Nothing Then
                Return XML_Error("surgery_attendees", "Missing attributes",
                                     "The XML is missing some required information")
            End If
            If Not DateTime.TryParseExact(nStartNode.InnerText,
                    "yyyy-MM-dd HH:mm:ss",
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.None, dtgStart) Then
                Return XML_Error("surgery_attendees", "Invalid attribute",
                    "The start attribute could not be converted to a date/time")
            End If
            If Not DateTime.TryParseExact(nEndNode.InnerText,
                    "yyyy-MM-dd HH:mm:ss",
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.None, dtgEnd) Then
                Return XML_Error("surgery_attendees", "Invalid attribute",
                    "The end attribute could not be converted to a date/time")
            End If
            siteId = 0
            If nSiteNode IsNot Nothing AndAlso
                    Not Integer.TryParse(ModCALVOVIO.ChkXMLNode(nSiteNode), siteId) Then
                Return XML_Error("surgery_attendees", "Invalid attribute",
                                     "If specified, the site attribute must be numeric")
            End If
            Try
                ' A status that parses but is not one of the three handled below is rejected by
                ' the Case Else.
                slotStatus = AppointmentSlotInFull.StringToSlotStatus(nStatusNode.InnerText)
            Catch ex As ArgumentException
                Return XML_Error("surgery_attendees", "Invalid attribute",
                        "status attribute must be one of booked, waiting or beingseen.")
            End Try
            Select Case slotStatus
                Case AppointmentSlotInFull.SlotStatus.Booked
                    ' Only this query takes no site argument, which is why site filtering for
                    ' booked entries happens in the loop below.
                    errorResult = API_GetBookedPatients(intCache, dtgStart, dtgEnd, rawPatientAppointments)
                Case AppointmentSlotInFull.SlotStatus.Waiting
                    errorResult = API_GetArrived(intCache, dtgStart, dtgEnd, siteId, rawPatientAppointments)
                Case AppointmentSlotInFull.SlotStatus.BeingSeen
                    errorResult = API_GetSentIn(intCache, dtgStart, dtgEnd, siteId, rawPatientAppointments)
                Case Else
                    Return XML_Error("surgery_attendees", "Invalid attribute",
                                     "status attribute must be one of Booked, Waiting or BeingSeen.")
            End Select
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If

            filteredItems = New AppointmentSlotList
            If rawPatientAppointments IsNot Nothing Then
                For Each item As XmlNode In rawPatientAppointments
                    Dim patientId As String
                    Dim filteredItem As AppointmentSlotInBrief
                    Dim itemId As PatientAppointmentSlotId

                    If slotStatus = AppointmentSlotInFull.SlotStatus.Booked AndAlso
                            siteId <> 0 Then
                        ' There seems to be a bug in the EMIS API whereby the site attribute is ignored when slotStatus = AppointmentSlotInFull.SlotStatus.Booked
                        Dim apptSite As String = ModCALVOVIO.ChkXMLNode(item.SelectSingleNode("Appointment/AppointmentSite"))
                        ' An entry with no AppointmentSite is kept; only one whose site is present
                        ' and differs is skipped. With site 5, entries at site 5 or with no site
                        ' are kept and those at site 7 are skipped.
                        If Not String.IsNullOrEmpty(apptSite) AndAlso
                                apptSite <> siteId.ToString Then
                            Continue For
                        End If
                    End If

                    patientId = ModCALVOVIO.ChkXMLNode(item.SelectSingleNode("Patient/DBID"))
                    filteredItem = New AppointmentSlotInBrief
                    ' The family name is passed as the name. The status here is never Available,
                    ' Unbookable or Cancelled, so the patient id is kept unless it is an
                    ' unregistered patient's id.
                    PopulatePatientInfo(patientId,
                                        ModCALVOVIO.ChkXMLNode(item.SelectSingleNode("Patient/FamilyName")),
                                        slotStatus,
                                        filteredItem)
                    filteredItem.StartTime = CombinedDateTime(item.SelectSingleNode("Appointment/Date"), item.SelectSingleNode("Appointment/Time"))
                    ' The id combines the appointment DBID, the computed start time and the
                    ' patient id; Appointment/ID/DBID must exist, since its InnerText is read
                    ' directly.
                    itemId = New PatientAppointmentSlotId(item.SelectSingleNode("Appointment/ID/DBID").InnerText,
                                                      filteredItem.StartTime,
                                                      patientId)
                    filteredItem.Id = itemId.ToString
                    filteredItems.Add(filteredItem)
                Next item
            End If

            Return filteredItems.ToXML

        End Function

        ''' <summary>
        ''' Changes the attendance state of an appointment, or cancels it. slot_id, patient_id and
        ''' new_status are required, and slot_id may be either id form because only its SlotId is
        ''' used. Waiting, Left and BeingSeen each go to API_SetAppointmentStatusEx with their own
        ''' numeric code, Cancelled goes to API_CancelAppointment, and any other status is rejected.
        ''' Success is reported as a fixed OK result element.
        ''' </summary>
        Function appointment_slot_status(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim nSlotIdNode As XmlNode = oNode.Attributes.GetNamedItem("slot_id")
            Dim nPatientIdNode As XmlNode = oNode.Attributes.GetNamedItem("patient_id")
            Dim nNewStatusNode As XmlNode = oNode.Attributes.GetNamedItem("new_status")
            Dim newStatus As AppointmentSlotInFull.SlotStatus
            Dim slotId As AppointmentSlotIdBase
            Dim patientId As String
            Dim errorResult As String

            If nSlotIdNode Is Nothing OrElse
                    nPatientIdNode Is Nothing OrElse
                    nNewStatusNode Is Nothing Then
                Return XML_Error("appointment_slot_status", "Missing attributes",
                                     "The XML is missing some required information")
            End If

            Try
                slotId = AppointmentSlotIdBase.Parse(nSlotIdNode.InnerText)
            Catch ex As Exception
                Return XML_Error("appointment_slot_status", "Invalid slot_id attribute",
                                 ex.Message)
            End Try
            ' patient_id and the slot's SlotId must be convertible by CInt at the calls below;
            ' only emptiness is checked here.
            patientId = nPatientIdNode.InnerText
            If String.IsNullOrEmpty(patientId) Then
                Return XML_Error("appointment_slot_status", "Invalid attribute",
                                                "Value required for patient_id attribute")
            End If
            If String.IsNullOrEmpty(nNewStatusNode.InnerText) Then
                Return XML_Error("appointment_slot_status", "Invalid attribute",
                                                "Value required for new_status attribute")
            End If
            Try
                newStatus = AppointmentSlotInFull.StringToSlotStatus(nNewStatusNode.InnerText)
            Catch ex As ArgumentException
                Return XML_Error("appointment_slot_status", "Invalid attribute",
                                                "Unexpected value for new_status attribute")
            End Try
            Select Case newStatus
                Case AppointmentSlotInFull.SlotStatus.Waiting
                    errorResult = API_SetAppointmentStatusEx(CInt(slotId.SlotId), CInt(patientId), 1)
                Case AppointmentSlotInFull.SlotStatus.Left
                    errorResult = API_SetAppointmentStatusEx(CInt(slotId.SlotId), CInt(patientId), 2)
                Case AppointmentSlotInFull.SlotStatus.BeingSeen
                    errorResult = API_SetAppointmentStatusEx(CInt(slotId.SlotId), CInt(patientId), 3)
                Case AppointmentSlotInFull.SlotStatus.Cancelled
                    errorResult = API_CancelAppointment(CInt(slotId.SlotId), CInt(patientId))
                Case Else
                    Return XML_Error("appointment_slot_status", "Invalid attribute",
                                                "This API only allows new_status to be Waiting, BeingSeen, Left or Cancelled")
            End Select
            If String.IsNullOrEmpty(errorResult) Then
                Return "<result>OK</result>"
            Else
                Return errorResult
            End If
        End Function

        ''' <summary>
        ''' Returns the inner XML of the first node in today's appointment configuration, or Nothing
        ''' when the list is empty; later nodes are never returned.
        ''' </summary>
        Function TestGetStuff(oNode As XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If
            Dim configurationNodes As XmlNodeList
            Dim errorResult = API_GetAppointmentConfiguration(intCache, DateTime.Today, DateTime.Today, configurationNodes)
            If Not String.IsNullOrEmpty(errorResult) Then
                Return errorResult
            End If
            For Each item As XmlNode In configurationNodes
                Return item.InnerXml
            Next item
            Return Nothing
        End Function

    End Class
End Namespace
