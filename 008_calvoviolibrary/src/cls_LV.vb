' Answers an XML request document by passing each child of /calvovio/request, in document order,
' to a public method of this class with the same lowercased name, using late binding. Each answer
' is written inside an element that echoes the request element's name and attributes. Every
' handler takes the request node and a check flag; when the flag is set it returns "yes" at once,
' and PrepareResponse turns a missing method into "no". PrepareResponse must run first, because it
' builds the back-end object that many handlers call. It also sets the cache value that the
' appointment handlers pass to the API_* lookups for each element. Slot ids are built from
' session, slot and patient keys, and appointment_slot and appointment_slot_status accept those
' strings back as input.
Imports System.Text
Imports System.Xml
Imports System.Globalization
Imports calvovio.library.domain
Imports Calvovio.Library

Namespace calvovio.library
Partial Public Class cls_LV
    Inherits cls_EMIS
    Public Const API_LV = 21
    ''' <summary>
    ''' Parsed request document. PrepareResponse reads the logging, provider and request sections
    ''' from it, so it must be assigned before that call.
    ''' </summary>
    Public tXML_Obj As XmlDocument
    ''' <summary>
    ''' Set on each PrepareResponse call. The logger is handed to the back end only while this is
    ''' True.
    ''' </summary>
    Private Log_Host As Boolean = False
    ''' <summary>
    ''' Captured once, when the instance is created, as the decimal tick count of the local clock.
    ''' </summary>
    Private TimeStamp As String = CStr(DateTime.Now.Ticks)
    ''' <summary>
    ''' Cache setting for the request element being handled. PrepareResponse resets it for each
    ''' element, and the appointment handlers pass it as the first argument of every API_* lookup.
    ''' -2 is both the default and the lowest value accepted.
    ''' </summary>
    Private intCache As Integer = -2
    Private strCache As String = ""

    ''' <summary>
    ''' Back-end object. PrepareResponse creates a new one on every call, so handlers that call it
    ''' only work once PrepareResponse has run.
    ''' </summary>
    Private _api As EMIS_LV_API
    ''' <summary>
    ''' Stored by the Friend constructor. It reaches the back end only when provider logging is
    ''' enabled in the request.
    ''' </summary>
    Private _logger As XMLLogFile
    Private _tempPath As String
    Private _cachePath As String

   ''' <summary>
   ''' Being private, this constructor forces code outside the class to supply a logger and the two
   ''' paths.
   ''' </summary>
   Private Sub New()
      'Not intended to be called
   End Sub

   ''' <summary>
   ''' Only code in the same assembly can create instances. The three values are stored as given,
   ''' with no validation.
   ''' </summary>
   Friend Sub New(ByVal logger As XMLLogFile, ByVal tempPath As String, ByVal cachePath As String)
      _logger = logger
      _tempPath = tempPath
      _cachePath = cachePath
   End Sub

  ''' <summary>
  ''' Prefixes the function name with "cls_LV." before the shared module formats the error fragment,
  ''' so "PrepareResponse" is reported as "cls_LV.PrepareResponse".
  ''' </summary>
  Protected Function XML_Error(ByVal ErrFunction As String, Optional ByVal errDescription As String = "", Optional ByVal errMessage As String = "") As String
    Return ModCALVOVIO.XML_Error("cls_LV." & ErrFunction, errDescription, errMessage)
  End Function

  ''' <summary>
  ''' Exception overload with the same "cls_LV." prefixing, so errors from both overloads name their
  ''' source the same way.
  ''' </summary>
  Protected Function XML_Error(ByVal ErrFunction As String, ByVal ex As Exception) As String
    Return ModCALVOVIO.XML_Error("cls_LV." & ErrFunction, ex)
  End Function

  ''' <summary>
  ''' Reads connection details from tXML_Obj, so it must be set first. Each child of /calvovio/request
  ''' is then answered in document order, and the concatenated fragments are returned.
  ''' </summary>
  Public Function PrepareResponse() As System.Text.StringBuilder
    ' The comparison is case-sensitive, so a value of "Yes" leaves back-end logging off.
    Log_Host = (ChkXMLNode(tXML_Obj.SelectSingleNode("/calvovio/logging/provider")) = "yes")
    Dim credentialsAndOptions As New Collections.Specialized.StringDictionary
    ' The /calvovio/provider/api element must exist, because its Attributes collection is read
    ' directly. The version attribute itself is optional.
    Dim api_ver As String = ChkXMLAttribute(tXML_Obj.SelectSingleNode("/calvovio/provider/api").Attributes.GetNamedItem("version"))
    ' The version key is added only when it has a value, so the back end sees no version entry
    ' otherwise. Each key is added exactly once, so the dictionary's Add never meets a duplicate.
    If (api_ver <> "") Then
      credentialsAndOptions.Add("version", api_ver)
    End If
    ' Each of host, db, uid and pwd must be present under /calvovio/provider. A missing one throws
    ' here, before any request element is handled.
    credentialsAndOptions.Add("host", tXML_Obj.SelectSingleNode("/calvovio/provider/host").InnerText)
    credentialsAndOptions.Add("db", tXML_Obj.SelectSingleNode("/calvovio/provider/db").InnerText)
    credentialsAndOptions.Add("uid", tXML_Obj.SelectSingleNode("/calvovio/provider/uid").InnerText)
    credentialsAndOptions.Add("pwd", tXML_Obj.SelectSingleNode("/calvovio/provider/pwd").InnerText)

    ' A fresh back-end object is built and configured for every call, so settings from an earlier
    ' request document never carry over.
    _api = New EMIS_LV_API
    ' The logger reaches the back end only when /calvovio/logging/provider is exactly "yes";
    ' otherwise Nothing is passed.
    _api.Setup(If(Log_Host, _logger, Nothing), credentialsAndOptions, IClinicalAPI.Options.None)

    ' Collects the wrapped answer of every request element. It is returned as a builder so the
    ' caller can add its own envelope.
    Dim LV_Result As New StringBuilder
    ' Get the request node so we can read the custom element names
    Dim tNode As XmlNode = tXML_Obj.SelectSingleNode("calvovio/request")
    Dim ss As String
    Dim i As Integer
    ' Reused for every element. Index 0 holds the request node and index 1 the check flag,
    ' matching the (XmlNode, Boolean) parameters that every handler declares.
    Dim procArgs(1) As Object
    Dim checkValue As Boolean = False
    ' Children are handled strictly in document order. Comment and text nodes are skipped, so they
    ' produce no output.
    For Idx As Integer = 0 To tNode.ChildNodes.Count - 1
      ' The lowercased name is used both as the method to call and as the echoed wrapper element,
      ' so a request element named Staff_List comes back as staff_list.
      ss = LCase(tNode.ChildNodes.Item(Idx).Name)
      If ss <> "#comment" And ss <> "#text" Then
        LV_Result.Append("<" & ss)
        checkValue = False
        For i = 0 To tNode.ChildNodes.Item(Idx).Attributes.Count - 1
          ' Ampersands are escaped first so that entities added by the later replacements are not
          ' escaped twice. For example, a<"b" becomes a&lt;&quot;b&quot;.
          LV_Result.Append(" " & tNode.ChildNodes.Item(Idx).Attributes.Item(i).Name & "=""" & tNode.ChildNodes.Item(Idx).Attributes.Item(i).Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;") & """")
          ' Only the presence of an attribute named check matters. Even check="no" puts the
          ' element into check mode.
          If tNode.ChildNodes.Item(Idx).Attributes.Item(i).Name = "check" Then checkValue = True
        Next i
        LV_Result.Append(">")
        Dim [continue] As Boolean
        [continue] = True
        ' The cache attribute is read separately for each element, so one element's setting never
        ' leaks into the next.
        Dim cacheAsString As String = ChkXMLAttribute(DirectCast(tNode.ChildNodes.Item(Idx).Attributes.GetNamedItem("cache"), XmlAttribute))
        ' A missing or empty attribute gives -2. A non-numeric value or one below -2 appends an
        ' error inside the wrapper and skips the handler. For example, "-3" and "x" are rejected,
        ' while "-2" and "0" are accepted.
        If String.IsNullOrEmpty(cacheAsString) Then
          intCache = -2
        ElseIf Not Integer.TryParse(cacheAsString, intCache) OrElse intCache < -2 Then
          LV_Result.Append(XML_Error("PrepareResponse", "Bad value for cache attribute", "If the cache attribute is supplied, it must be a numeric value >= -2"))
          [continue] = False
        End If
        If [continue] Then
          Try
            procArgs(0) = tNode.ChildNodes.Item(Idx)
            procArgs(1) = checkValue
            ' Calls the public method of this instance whose name matches the element, passing the
            ' node and check flag, and appends whatever string it returns.
            LV_Result.Append(CallByName(Me, ss, CallType.Method, procArgs))
          Catch ex As MissingMemberException
            ' An unknown name raises MissingMemberException. In check mode the answer is "no",
            ' which pairs with the "yes" that every handler returns, so a caller can find out
            ' which requests are supported.
            If checkValue Then
              LV_Result.Append("no")
            Else
              LV_Result.Append(XML_Error("PrepareResponse", "Unknown request", "The function """ & ss & """ is not recognised"))
            End If
          Catch ex As Exception
            LV_Result.Append(XML_Error("PrepareResponse", ex))
          End Try
        End If
        ' The closing tag is written on every path, so each handled request element gives exactly
        ' one balanced element in the output.
        LV_Result.Append("</" & ss & ">")
      End If
    Next Idx
    Return LV_Result
  End Function

   ''' <summary>
   ''' Both patient fields are cleared first, so a slot whose status is not one of the five listed
   ''' carries no patient. A registered patient keeps the id with a Nothing name. An unregistered
   ''' one keeps only the name.
   ''' </summary>
   Private Sub PopulatePatientInfo(ByVal patientId As String, ByVal patientName As String, ByVal status As AppointmentSlotInFull.SlotStatus, ByVal intoSlot As AppointmentSlotInBrief)
      intoSlot.PatientId = Nothing
      intoSlot.PatientName = Nothing
      Select Case status
         Case AppointmentSlotInFull.SlotStatus.Booked, AppointmentSlotInFull.SlotStatus.Waiting, AppointmentSlotInFull.SlotStatus.BeingSeen, AppointmentSlotInFull.SlotStatus.Arrived, AppointmentSlotInFull.SlotStatus.Left
            ' Populate patient info as seems appropriate
            intoSlot.PatientId = patientId
            ' For an unregistered patient the id is not reported. The supplied name is used
            ' instead, with a placeholder when that name is empty.
            If IsIdOfUnregisteredPatient(intoSlot.PatientId) Then
               intoSlot.PatientId = Nothing
               intoSlot.PatientName = patientName
               ' The assertion only fires in debug builds. Release builds fall through to the
               ' placeholder name below.
               Debug.Assert(Not String.IsNullOrEmpty(intoSlot.PatientName))
               If String.IsNullOrEmpty(intoSlot.PatientName) Then
                  intoSlot.PatientName = "* Unregistered Patient"
               End If
            End If
      End Select
   End Sub

   ''' <summary>
   ''' Status is read through InnerText directly, so a slot node without a Status element throws.
   ''' Only the first patient under PatientList is used.
   ''' </summary>
   Private Sub PopulatePatientInfo(ByVal slotNode As XmlNode, ByVal intoSlot As AppointmentSlotInBrief)
      Dim status As AppointmentSlotInFull.SlotStatus = EMISAppointmentStatusStringToSlotStatus(slotNode.SelectSingleNode("Status").InnerText)
      Dim patientId, patientName As String
      Dim patientList As XmlNode = slotNode.SelectSingleNode("PatientList")
      If patientList IsNot Nothing Then
         ' XPath positions start at 1, so Patient[1] selects the first listed patient.
         patientId = ChkXMLNode(patientList.SelectSingleNode("Patient[1]/DBID"))
         patientName = ChkXMLNode(patientList.SelectSingleNode("Patient[1]/FullName"))
      End If
      PopulatePatientInfo(patientId, patientName, status, intoSlot)
   End Sub

   Private Sub PopulateSlotDateInfo(ByVal sessionNode As XmlNode, ByVal slotNode As XmlNode, ByVal intoSlot As AppointmentSlotInBrief)
      Dim timeNode As XmlNode = slotNode.SelectSingleNode("StartTime")
      ' A slot without its own start time inherits the session's start time. The date always comes
      ' from the session.
      If timeNode Is Nothing OrElse String.IsNullOrEmpty(timeNode.InnerText) Then timeNode = sessionNode.SelectSingleNode("StartTime")
      intoSlot.StartTime = CombinedDateTime(sessionNode.SelectSingleNode("Date"), timeNode)
      Dim duration As TimeSpan
      ' Lengths parse in TimeSpan's standard form, for example "00:10:00" gives ten minutes.
      ' Anything that will not parse assigns Nothing.
      If TimeSpan.TryParse(ChkXMLNode(slotNode.SelectSingleNode("SlotLength")), duration) Then
         intoSlot.Duration = duration
      Else
         intoSlot.Duration = Nothing
      End If
   End Sub

   ''' <summary>
   ''' Builds a brief slot from a patient-appointment record. The patient id is taken from the
   ''' argument, not the node, and the name stays Nothing.
   ''' </summary>
   Private Function NewAppointmentSlotInBriefObject(ByVal patAppointmentNode As XmlNode, ByVal patientId As String) As AppointmentSlotInBrief
      If patAppointmentNode Is Nothing Then Throw New ArgumentNullException("patAppointmentNode")
      Dim slot As New AppointmentSlotInBrief
      slot.PatientId = patientId
      slot.PatientName = Nothing
      Dim timeNode As XmlNode = patAppointmentNode.SelectSingleNode("StartTime")
      ' An empty StartTime is passed on as Nothing, so CombinedDateTime works from the Date
      ' element alone.
      If timeNode Is Nothing OrElse String.IsNullOrEmpty(timeNode.InnerText) Then timeNode = Nothing
      slot.StartTime = CombinedDateTime(patAppointmentNode.SelectSingleNode("Date"), timeNode)
      ' The key combines the record's SlotID, the computed start time, SessionDBID and SiteID. Its
      ' string form is the slot id reported to callers.
      Dim slotKey As New SessionAppointmentSlotId(ChkXMLNode(patAppointmentNode.SelectSingleNode("SlotID")), slot.StartTime, ChkXMLNode(patAppointmentNode.SelectSingleNode("SessionDBID")), ChkXMLNode(patAppointmentNode.SelectSingleNode("SiteID")))
      slot.Id = slotKey.ToString
      Return slot
   End Function

   ''' <summary>
   ''' Builds a brief slot from a session node and one of its slot nodes. Patient and timing details
   ''' come from the two Populate helpers.
   ''' </summary>
   Private Function NewAppointmentSlotInBriefObject(ByVal sessionNode As XmlNode, ByVal slotNode As XmlNode) As AppointmentSlotInBrief
      If sessionNode Is Nothing Then Throw New ArgumentNullException("sessionNode")
      If slotNode Is Nothing Then Throw New ArgumentNullException("slotNode")
      Dim slot As New AppointmentSlotInBrief
      PopulatePatientInfo(slotNode, slot)
      PopulateSlotDateInfo(sessionNode, slotNode, slot)
      ' Same key shape as the patient-record overload, but the ids come from the slot's DBID and
      ' from the session's DBID and Site/DBID.
      Dim slotKey As New SessionAppointmentSlotId(ChkXMLNode(slotNode.SelectSingleNode("DBID")), slot.StartTime, ChkXMLNode(sessionNode.SelectSingleNode("DBID")), ChkXMLNode(sessionNode.SelectSingleNode("Site/DBID")))
      slot.Id = slotKey.ToString
      Return slot
   End Function

   ''' <summary>
   ''' Builds the full slot for appointment_slot. The id is the caller's own searched-for id, so the
   ''' answer carries back exactly the id that was asked about.
   ''' </summary>
   Private Function NewAppointmentSlotObject(ByVal sessionNode As XmlNode, ByVal slotNode As XmlNode, ByVal searchedForId As AppointmentSlotIdBase) As AppointmentSlotInFull
      If sessionNode Is Nothing Then Throw New ArgumentNullException("sessionNode")
      If slotNode Is Nothing Then Throw New ArgumentNullException("slotNode")
      Dim slot As New AppointmentSlotInFull
      PopulatePatientInfo(slotNode, slot)
      PopulateSlotDateInfo(sessionNode, slotNode, slot)
      slot.TypeId = ChkXMLNode(slotNode.SelectSingleNode("Type/TypeID"))
      slot.TypeDescription = ChkXMLNode(slotNode.SelectSingleNode("Type/Description"))
      slot.SiteId = ChkXMLNode(sessionNode.SelectSingleNode("Site/DBID"))
      slot.SessionId = ChkXMLNode(sessionNode.SelectSingleNode("DBID"))
      slot.SessionDescription = ChkXMLNode(sessionNode.SelectSingleNode("Name"))
      ' Every holder's DBID is added in document order. A session with no HolderList gives an
      ' empty holder collection.
      For Each holder As XmlNode In sessionNode.SelectNodes("HolderList/Holder")
         slot.SessionHolders.Add(ChkXMLNode(holder.SelectSingleNode("DBID")))
      Next holder
      ' The status here is read through ChkXMLNode, while PopulatePatientInfo reads the same
      ' Status element through InnerText.
      slot.Status = EMISAppointmentStatusStringToSlotStatus(ChkXMLNode(slotNode.SelectSingleNode("Status")))
      Dim s As String = ChkXMLNode(slotNode.SelectSingleNode("Reason"))
      ' The keys "reason" and "slot note" are the same two contexts that appointment_configuration
      ' reports in note_context_list.
      slot.Notes.Add("reason", s)
      s = ChkXMLNode(slotNode.SelectSingleNode("Notes"))
      slot.Notes.Add("slot note", s)
      slot.Id = searchedForId.ToString
      ' When the caller looked the slot up by a patient-style id, the equivalent session-style id
      ' is also supplied, built from the slot DBID, start time, session and site.
      If TypeOf searchedForId Is PatientAppointmentSlotId Then
         Dim preferredSlotKey As New SessionAppointmentSlotId(ChkXMLNode(slotNode.SelectSingleNode("DBID")), slot.StartTime, slot.SessionId, slot.SiteId)
         slot.PreferredSlotId = preferredSlotKey.ToString
      End If
      Return slot
   End Function


   ''' <summary>
   ''' As in every handler below, a true check flag returns "yes" before any validation, so a check
   ''' request only confirms that the method exists.
   ''' </summary>
   Public Function patient_referral_set(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      Else
         Return ModCALVOVIO.XML_Patient_Referral_Set(oNode)
      End If
   End Function

   ''' <summary>
   ''' Each staff object writes its own XML into one shared writer. Any back-end or writing failure
   ''' replaces the whole answer with an error fragment.
   ''' </summary>
   Public Function staff_list(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      Else
         Dim result As New StringBuilder
         Try
            Dim staff As List(Of staff) = _api.staff_list()
            Dim wrSettings As New XmlWriterSettings
            wrSettings.OmitXmlDeclaration = True
            ' Fragment conformance allows several sibling top-level elements. Leaving out the
            ' declaration keeps the output valid inside the wrapper element.
            wrSettings.ConformanceLevel = ConformanceLevel.Fragment
            Dim xmlWriter As XmlWriter = XmlWriter.Create(result, wrSettings)
            For Each aStaff As staff In staff
               aStaff.ToXML(xmlWriter)
            Next
            ' Closing the writer flushes any buffered output into the StringBuilder. Reading the
            ' builder before this could miss the last elements.
            xmlWriter.Close()
         Catch ex As Exception
            Return XML_Error("staff_list", ex)
         End Try
         Return result.ToString
      End If
   End Function


   ''' <summary>
   ''' Returns one id element per patient id the back end gives for the requested start and size.
   ''' </summary>
   Public Function patient_list(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim result As New StringBuilder
      ' Both attributes are required, and Or evaluates both sides, so either one being missing or
      ' empty gives the same error.
      If ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("start"), XmlAttribute)) = "" Or ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("size"), XmlAttribute)) = "" Then
         Return XML_Error("patient_list", "Missing attributes", "The XML is missing some required information")
      End If
      ' Val reads the leading numeric part, so "10abc" gives 10 and "abc" gives 0. The result is
      ' passed on boxed as an Object.
      Dim sdt As Object = Val(ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("start"), XmlAttribute)))
      Dim sie As Object = Val(ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("size"), XmlAttribute)))
      Try
         Dim pats As List(Of String) = _api.patient_list(sdt, sie)
         Dim wrSettings As New XmlWriterSettings
         wrSettings.OmitXmlDeclaration = True
         wrSettings.ConformanceLevel = ConformanceLevel.Fragment
         Dim xmlWriter As XmlWriter = XmlWriter.Create(result, wrSettings)
         For Each item As String In pats
            xmlWriter.WriteElementString("id", item)
         Next item
         xmlWriter.Close()
      Catch ex As Exception
         Return XML_Error("patient_list", ex)
      End Try
      Return result.ToString
   End Function

   ''' <summary>
   ''' Lists ids of patients changed within a time window. With no dtg_start or dtg_end given, the
   ''' window runs from a fixed early date up to the current time.
   ''' </summary>
   Public Function patient_changed(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim result As New StringBuilder
      Dim dtgStart As New DateTime(1900, 1, 1)
      Dim dtgEnd As DateTime = Now
      Dim type As String = ""
      If ChkXMLAttribute(oNode.Attributes("dtg_start")) <> "" Then
         Try
            ' The accepted formats come from INPUT_ATTRIBUTE_DATE_FORMATS. A parse failure returns
            ' an error that carries the parser's message.
            dtgStart = DateTime.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg_start")), INPUT_ATTRIBUTE_DATE_FORMATS, CultureInfo.InvariantCulture, DateTimeStyles.None)
         Catch ex As Exception
            Return XML_Error("patient_changed", "Bad start date attribute", ex.Message)
         End Try
      End If
      If ChkXMLAttribute(oNode.Attributes("dtg_end")) <> "" Then
         Try
            dtgEnd = DateTime.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg_end")), INPUT_ATTRIBUTE_DATE_FORMATS, CultureInfo.InvariantCulture, DateTimeStyles.None)
         Catch ex As Exception
            Return XML_Error("patient_changed", "Bad end date attribute", ex.Message)
         End Try
      End If
      ' A negative number of seconds means the end is before the start. Equal times are allowed,
      ' so a zero-length window still reaches the back end.
      If DateDiff(DateInterval.Second, dtgStart, dtgEnd) < 0 Then
         Return XML_Error("patient_changed", "Bad date attributes", "You have specified an End date that is before the start date")
      End If

      type = ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("type"), XmlAttribute))
      ' The check is case-sensitive, so "Clinical" is reported as unrecognised, while an empty or
      ' missing value gets its own message.
      If type <> "demographic" And type <> "clinical" And type <> "referral" And type <> "request" Then
         If type = "" Then
            Return XML_Error("patient_changed", "Bad attribute", "Empty or missing ""type"" attribute")
         Else
            Return XML_Error("patient_changed", "Bad attribute", "Unrecognised ""type"" attribute")
         End If
      End If

      Try
         Dim pats As List(Of String) = _api.patient_changed(dtgStart, dtgEnd, type)
         Dim wrSettings As New XmlWriterSettings
         wrSettings.OmitXmlDeclaration = True
         wrSettings.ConformanceLevel = ConformanceLevel.Fragment
         Dim xmlWriter As XmlWriter = XmlWriter.Create(result, wrSettings)
         For Each item As String In pats
            xmlWriter.WriteElementString("id", item)
         Next item
         xmlWriter.Close()
      Catch ex As Exception
         Return XML_Error("patient_changed", ex)
      End Try

      Return result.ToString
   End Function

   ''' <summary>
   ''' Requires a non-empty id attribute. The answer is the patient object's own XML.
   ''' </summary>
   Public Function patient_demographic(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim result As New StringBuilder
      Dim id As String = ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("id"), XmlAttribute))
      If id = "" Then
         Return XML_Error("patient_demographic", "Missing patient ID", "The XML is missing some required information")
      End If

      Try
         Dim pat As patient = _api.patient_demographic(id)
         Dim wrSettings As New XmlWriterSettings
         wrSettings.OmitXmlDeclaration = True
         wrSettings.ConformanceLevel = ConformanceLevel.Fragment
         Dim xmlWriter As XmlWriter = XmlWriter.Create(result, wrSettings)
         pat.ToXML(xmlWriter)
         xmlWriter.Close()
      Catch ex As Exception
         Return XML_Error("patient_demographic", ex)
      End Try
      Return result.ToString
   End Function

   ''' <summary>
   ''' Gathers attachment details from child elements, then hands them to the back end. Only the
   ''' exact value "yes" in dry_run turns on a dry run.
   ''' </summary>
   Public Function patient_attach(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim isDryRun As Boolean = ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("dry_run"), XmlAttribute)) = "yes"
      Dim id As String = ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("id"), XmlAttribute))
      If id = "" Then
         Return XML_Error("patient_attach", "Missing patient ID", "The XML is missing some required information")
      End If

      Dim pai As New patient_attachment_info
      pai.StaffId = ChkXMLNode(oNode.SelectSingleNode("staff_id"))
      If pai.StaffId = "" Then
         Return XML_Error("patient_attach", "Missing Staff ID", "The XML is missing some required information")
      End If
      pai.StaffGUID = ChkXMLNode(oNode.SelectSingleNode("staff_guid"))
      If pai.StaffGUID = "" Then
         Return XML_Error("patient_attach", "Missing Staff GUID", "The XML is missing some required information")
      End If
      ' With no dtg element the current local time is used. Otherwise dtg must match one of
      ' INPUT_ATTRIBUTE_DATE_FORMATS.
      If String.IsNullOrEmpty(ChkXMLNode(oNode.SelectSingleNode("dtg"))) Then
         pai.DateAttached = Now
      Else
         Try
            pai.DateAttached = DateTime.ParseExact(ChkXMLNode(oNode.SelectSingleNode("dtg")), INPUT_ATTRIBUTE_DATE_FORMATS, CultureInfo.InvariantCulture, DateTimeStyles.None)
         Catch ex As Exception
            Return XML_Error("patient_attach", "Bad <dtg> element", ex.Message)
         End Try
      End If
      pai.Heading = ChkXMLNode(oNode.SelectSingleNode("heading"))
      pai.Title = ChkXMLNode(oNode.SelectSingleNode("title"))
      pai.Detail = ChkXMLNode(oNode.SelectSingleNode("detail"))
      Dim codingList As XmlNodeList = oNode.SelectNodes("coding_list/coding")
      ' Codings nested in coding_list are used when present; otherwise bare coding children are
      ' read. Each coding must contain term, code and scheme. A missing one throws outside this
      ' method's Try, and PrepareResponse's general catch turns that into the error fragment.
      If codingList.Count = 0 Then codingList = oNode.SelectNodes("coding")
      For Each node As XmlNode In codingList
         Dim codedItem As New coded_data
         codedItem.CodeTerm = node.SelectSingleNode("term").InnerText
         codedItem.CodeValue = node.SelectSingleNode("code").InnerText
         codedItem.CodeScheme = node.SelectSingleNode("scheme").InnerText
         pai.Coding.Add(codedItem)
      Next node

      Dim patFile As patient_attachment_data = Nothing
      ' The test is on the file element's combined text. The base64 content is decoded here, so
      ' invalid base64 likewise throws outside the Try.
      If ChkXMLNode(oNode.SelectSingleNode("file")) <> "" Then
         patFile = New patient_attachment_data() With {.Name = ChkXMLNode(oNode.SelectSingleNode("file/name")), .Data = System.Convert.FromBase64String(ChkXMLNode(oNode.SelectSingleNode("file/base64")))}
      End If

      Try
         ' Starts as an empty array, so the back end always receives an array, holding either no
         ' files or the single decoded file.
         Dim files(-1) As patient_attachment_data
         If patFile IsNot Nothing Then files = New patient_attachment_data() {patFile}
         Dim result As String = _api.patient_attach(id, pai, files, isDryRun)
         ' The back end's string is placed inside a result element as it is returned.
         Return "<result>" & result & "</result>"
      Catch ex As Exception
         Return XML_Error("patient_attach", ex)
      End Try

   End Function

   ''' <summary>
   ''' Lists a patient's attachments from a given time. With no dtg attribute, a fixed early date is
   ''' used, so all attachments are included.
   ''' </summary>
   Public Function patient_attachments(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim result As New StringBuilder
      Dim id As String = ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("id"), XmlAttribute))
      If id = "" Then
         Return XML_Error("patient_attachments", "Missing patient ID", "The XML is missing some required information")
      End If

      Dim startTime As DateTime
      If ChkXMLAttribute(oNode.Attributes("dtg")) <> "" Then
         Try
            startTime = DateTime.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg")), INPUT_ATTRIBUTE_DATE_FORMATS, CultureInfo.InvariantCulture, DateTimeStyles.None)
         Catch ex As Exception
            Return XML_Error("patient_attachments", "Bad attribute", ex.Message)
         End Try
      Else
         startTime = New DateTime(1971, 1, 1)
      End If

      Try
         Dim attachments As List(Of patient_attachment_download) = _api.patient_attachments(id, startTime)
         Dim wrSettings As New XmlWriterSettings
         wrSettings.OmitXmlDeclaration = True
         wrSettings.ConformanceLevel = ConformanceLevel.Fragment
         Dim xmlWriter As XmlWriter = XmlWriter.Create(result, wrSettings)
         For Each attachment As patient_attachment_download In attachments
            attachment.ToXML(xmlWriter)
         Next
         xmlWriter.Close()
      Catch ex As Exception
         Return XML_Error("patient_attachments", ex)
      End Try
      Return result.ToString
   End Function

   ''' <summary>
   ''' Both the patient id and the document_id must be non-empty before the back end is asked for
   ''' the single attachment.
   ''' </summary>
   Public Function patient_attachment(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim result As New StringBuilder
      Dim id As String = ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("id"), XmlAttribute))
      If id = "" Then
         Return XML_Error("patient_attachment", "Missing patient ID", "The XML is missing some required information")
      End If
      Dim document_id As String = ChkXMLAttribute(DirectCast(oNode.Attributes.GetNamedItem("document_id"), XmlAttribute))
      If document_id = "" Then
         Return XML_Error("patient_attachment", "Missing document identifier", "The XML is missing some required information")
      End If

      Try
         Dim attachment As patient_attachment_data = _api.patient_attachment(id, document_id)
         Dim wrSettings As New XmlWriterSettings
         wrSettings.OmitXmlDeclaration = True
         wrSettings.ConformanceLevel = ConformanceLevel.Fragment
         Dim xmlWriter As XmlWriter = XmlWriter.Create(result, wrSettings)

         attachment.ToXML(xmlWriter)

         xmlWriter.Close()
      Catch ex As Exception
         Return XML_Error("patient_attachment", ex)
      End Try
      Return result.ToString
   End Function

   ''' <summary>
   ''' Outside check mode this always answers with an empty string.
   ''' </summary>
   Public Function patient_requests(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim result As String = ""

      result = New StringBuilder().ToString
      Return result
   End Function

   ''' <summary>
   ''' The id must parse as a positive Int32, so "0" and "12a" are rejected. "0042" is accepted and
   ''' sent as "42", because CStr formats the parsed number.
   ''' </summary>
   Public Function patient_prescriptions(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If

      Dim numericId As Integer
      Dim status() As IClinicalAPI.PrescriptionStatus
      Dim type() As IClinicalAPI.PrescriptionType

      Dim idNode As XmlNode = oNode.Attributes.GetNamedItem("id")
      Dim statusNode As XmlNode = oNode.Attributes.GetNamedItem("status")
      Dim typeNode As XmlNode = oNode.Attributes.GetNamedItem("type")

      If idNode Is Nothing Then
         Return XML_Error("patient_prescriptions", "Missing id attribute", "The XML is missing some required information")
      ElseIf Not Integer.TryParse(idNode.InnerText, numericId) OrElse numericId <= 0 Then
         Return XML_Error("patient_prescriptions", "Invalid id attribute", "Must be numeric and > 0")
      End If

      ' Status and type are optional, pipe-separated lists. When an attribute is absent its array
      ' stays Nothing and is passed that way to the back end.
      If statusNode IsNot Nothing Then
         Dim bStatusError As Boolean = False
         Try
            status = ModCALVOVIO.StringToPrescriptionStatusArray(statusNode.InnerText, "|"c)
         Catch ex As ArgumentException
            bStatusError = True
         End Try
         ' OrElse keeps Length from being read when parsing failed and the array is still Nothing.
         ' An empty parsed list is rejected too.
         If bStatusError OrElse status.Length = 0 Then
            Return XML_Error("patient_prescriptions", "Invalid attribute", "status attribute (if specified) must contain one or more valid prescription stati separated by | characters")
         End If
      End If
      If typeNode IsNot Nothing Then
         Dim bTypeError As Boolean = False
         Try
            type = ModCALVOVIO.StringToPrescriptionTypeArray(typeNode.InnerText, "|"c)
         Catch ex As ArgumentException
            bTypeError = True
         End Try
         If bTypeError OrElse type.Length = 0 Then
            Return XML_Error("patient_prescriptions", "Invalid attribute", "type attribute (if specified) must contain one or more valid prescription types separated by | characters")
         End If
      End If


      Try
         Return _api.patient_prescriptions(CStr(numericId), status, type).ToXML
      Catch ex As Exception
         Return XML_Error("patient_prescriptions", ex)
      End Try

   End Function

   ''' <summary>
   ''' Medication for a patient within a time window. Both dates must match "yyyy-MM-dd HH:mm:ss"
   ''' exactly. Without them the window runs from 150 years before today up to now.
   ''' </summary>
   Public Function patient_medication(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If

      Dim numericId As Integer
      Dim dtgStart As DateTime
      Dim dtgEnd As DateTime

      Dim idNode As XmlNode = oNode.Attributes.GetNamedItem("id")
      Dim dtgStartNode As XmlNode = oNode.Attributes.GetNamedItem("dtg_start")
      Dim dtgEndNode As XmlNode = oNode.Attributes.GetNamedItem("dtg_end")

      If idNode Is Nothing Then
         Return XML_Error("patient_medication", "Missing id attribute", "The XML is missing some required information")
      ElseIf Not Integer.TryParse(idNode.InnerText, numericId) OrElse numericId <= 0 Then
         Return XML_Error("patient_medication", "Invalid id attribute", "Must be numeric and > 0")
      End If

      If dtgStartNode Is Nothing Then
         dtgStart = Date.Today.AddYears(-150)
      ElseIf Not DateTime.TryParseExact(dtgStartNode.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtgStart) Then
         Return XML_Error("patient_medication", "Invalid attribute", "The dtg_start attribute could not be converted to a date/time")
      End If

      If dtgEndNode Is Nothing Then
         dtgEnd = Date.Now
      ElseIf Not DateTime.TryParseExact(dtgEndNode.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtgEnd) Then
         Return XML_Error("patient_medication", "Invalid attribute", "The dtg_end attribute could not be converted to a date/time")
      End If

      ' Only a start after the end is rejected, so equal start and end times are allowed.
      If DateTime.Compare(dtgStart, dtgEnd) > 0 Then
         Return XML_Error("patient_medication", "Invalid dtg_start and dtg_end attributes", "dtg_start must be before dtg_end")
      End If

      Try
         Return _api.patient_medication(CStr(numericId), dtgStart, dtgEnd).ToXML
      Catch ex As Exception
         Return XML_Error("patient_medication", ex)
      End Try

   End Function

   ''' <summary>
   ''' Coded entries for a patient, filtered by scheme and a list of codes. Date limits are MinValue
   ''' to MaxValue, so no date restriction reaches the back end.
   ''' </summary>
   Public Function patient_coded_data(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If

      Dim numericId As Integer
      Dim scheme As String
      Dim codes() As String

      Dim idNode As XmlNode = oNode.Attributes.GetNamedItem("id")
      Dim schemeNode As XmlNode = oNode.Attributes.GetNamedItem("scheme")
      Dim codesNode As XmlNode = oNode.Attributes.GetNamedItem("codes")
      Dim sepCharNode As XmlNode = oNode.Attributes.GetNamedItem("sep_char")

      If idNode Is Nothing OrElse schemeNode Is Nothing OrElse codesNode Is Nothing Then
         Return XML_Error("patient_coded_data", "Missing attribute", "The XML is missing some required information")
      ElseIf Not Integer.TryParse(idNode.InnerText, numericId) OrElse numericId <= 0 Then
         Return XML_Error("patient_coded_data", "Invalid id attribute", "Must be numeric and > 0")
      Else
         scheme = schemeNode.InnerText
         If String.IsNullOrEmpty(scheme) Then Return XML_Error("patient_coded_data", "Invalid scheme attribute", "Cannot be empty")
         Dim codeSeparator As String = "|"
         ' Only the first character of sep_char is used as the separator, because of the CChar
         ' conversion. Without sep_char, "A|B" splits into A and B.
         If sepCharNode IsNot Nothing Then codeSeparator = sepCharNode.InnerText
         codes = codesNode.InnerText.Split(CChar(codeSeparator))
         ' Splitting an empty string yields one empty element, so the length test alone would pass
         ' it. The IsNullOrEmpty test on the raw text is what rejects an empty codes attribute.
         If codes.Length = 0 OrElse String.IsNullOrEmpty(codesNode.InnerText) Then Return XML_Error("patient_coded_data", "Invalid codes attribute", "Cannot be empty")
      End If

      Try
         Return _api.patient_coded_data(CStr(numericId), scheme, codes, DateTime.MinValue, DateTime.MaxValue).ToXML
      Catch ex As Exception
         Return XML_Error("patient_coded_data", ex)
      End Try

   End Function

   ''' <summary>
   ''' Today is both ends of the range, and only the first configuration node is used. It produces
   ''' appointment types from SlotType ID and Display, and sites from Site DBID and Name. It also
   ''' writes an empty room list and a fixed pair of note contexts.
   ''' </summary>
   Public Function appointment_configuration(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim configurationNodes As XmlNodeList
      ' Like every API_* helper here, a non-empty return string is a ready-made error fragment and
      ' is passed back unchanged.
      Dim configurationErrorResult As String = API_GetAppointmentConfiguration(intCache, Date.Today, Date.Today, configurationNodes)
      If Not String.IsNullOrEmpty(configurationErrorResult) Then Return configurationErrorResult
      If configurationNodes Is Nothing OrElse configurationNodes.Count = 0 Then Return XML_Error("appointment_configuration", "Could not get data", "configurationNodes Is Nothing")
      Dim allConfigs As New StringBuilder
      Dim wrSettings As New XmlWriterSettings()
      wrSettings.OmitXmlDeclaration = True
      wrSettings.ConformanceLevel = ConformanceLevel.Fragment
      Dim xmlWriter As XmlWriter = XmlWriter.Create(allConfigs, wrSettings)

      ' Do nothing with <contracted_events> element
      Dim slotTypeListNode As XmlNode = configurationNodes(0).SelectSingleNode("SlotTypeList")
      ' Returning here abandons the half-written builder, so the caller receives only the error
      ' and no partial configuration.
      If slotTypeListNode Is Nothing Then
         Return XML_Error("appointment_configuration", "SlotTypeList node not found", "")
      End If
      xmlWriter.WriteStartElement("appointment_type_list")
      For Each slotType As XmlNode In slotTypeListNode.SelectNodes("SlotType")
         xmlWriter.WriteStartElement("appointment_type")
         xmlWriter.WriteElementString("id", ChkXMLNode(slotType.SelectSingleNode("ID")))
         xmlWriter.WriteElementString("description", ChkXMLNode(slotType.SelectSingleNode("Display")))
         xmlWriter.WriteEndElement()
      Next
      ' Do nothing with <appointment_state_list> element
      xmlWriter.WriteEndElement()
      Dim siteListNode As XmlNode = configurationNodes(0).SelectSingleNode("SiteList")
      If siteListNode Is Nothing Then
         Return XML_Error("appointment_configuration", "SiteList node not found", "")
      End If
      xmlWriter.WriteStartElement("site_list")
      For Each site As XmlNode In siteListNode.SelectNodes("Site")
         xmlWriter.WriteStartElement("site")
         xmlWriter.WriteElementString("id", ChkXMLNode(site.SelectSingleNode("DBID")))
         xmlWriter.WriteElementString("name", ChkXMLNode(site.SelectSingleNode("Name")))
         ' Do nothing with <practitioner_list> element
         xmlWriter.WriteEndElement()
      Next
      xmlWriter.WriteEndElement()
      ' Do nothing with the site_group_list element
      ' Return an empty room_list element (EMIS does not supply room information)
      xmlWriter.WriteStartElement("room_list")
      xmlWriter.WriteEndElement()

      ' Do nothing with the prescriber_list element
      ' Do nothing with note_format_list element

      xmlWriter.WriteStartElement("note_context_list")
      ' These two contexts match the note keys that NewAppointmentSlotObject fills, so clients can
      ' match notes to contexts.
      xmlWriter.WriteElementString("context", "reason")
      xmlWriter.WriteElementString("context", "slot note")
      xmlWriter.WriteEndElement()

      xmlWriter.Close()
      Return allConfigs.ToString
   End Function

   ''' <summary>
   ''' Requires patient_id, start and end, with the dates in "yyyy-MM-dd HH:mm:ss" form. The range
   ''' is queried in chunks, and all found appointments are joined into one list.
   ''' </summary>
   Public Function patient_appointments(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim errorResult As Object = Nothing
      Dim patientIdNode As XmlNode = oNode.Attributes.GetNamedItem("patient_id")
      Dim startNode As XmlNode = oNode.Attributes.GetNamedItem("start")
      Dim endNode As XmlNode = oNode.Attributes.GetNamedItem("end")
      If patientIdNode Is Nothing OrElse startNode Is Nothing OrElse endNode Is Nothing Then
         Return XML_Error("patient_appointments", "Missing attributes", "The XML is missing some required information")
      End If
      Dim dStart, dEnd As Date
      If Not DateTime.TryParseExact(startNode.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dStart) Then
         Return XML_Error("patient_appointments", "Invalid attribute", "The start attribute could not be converted to a date/time")
      End If
      If Not DateTime.TryParseExact(endNode.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dEnd) Then
         Return XML_Error("patient_appointments", "Invalid attribute", "The end attribute could not be converted to a date/time")
      End If

      Dim patientId As String = patientIdNode.InnerText
      Dim resultList As New AppointmentSlotList
      ' 89 days 23:59:59 means that a chunk starting at midnight on day 0 ends at 23:59:59 on day
      ' 89, covering 90 whole days. The next chunk then starts at midnight on day 90.
      Dim incrDate As New TimeSpan(89, 23, 59, 59)
      Dim currDate As DateTime = dStart
      Dim slotList As XmlNodeList
      Dim stopDate As DateTime
      ' Each chunk's end is clamped to dEnd, so the loop stops once a chunk ends exactly at dEnd.
      ' When start is after end, that happens after a single call.
      Do
         stopDate = currDate.Add(incrDate) ' So "from" and "to" dates are both included (hence time is "00:00:00 to 23:59:59" for a 3-month period)
         If DateTime.Compare(stopDate, dEnd) > 0 Then stopDate = dEnd
         ' An error from any chunk is returned at once, and slots already collected from earlier
         ' chunks are dropped.
         errorResult = API_GetPatientAppointments(intCache, patientId, currDate, stopDate, slotList)
         If Not String.IsNullOrEmpty(errorResult) Then
            Return errorResult
         End If
         If slotList IsNot Nothing Then
            For Each patAppointmentNode As XmlNode In slotList
               Dim slot As AppointmentSlotInBrief = NewAppointmentSlotInBriefObject(patAppointmentNode, patientId)
               resultList.Add(slot)
            Next
         End If
         ' If we are doing more than one "interval scan", make sure the current date doesn't overlap as we might accidentally get the last appointment 
         ' from one "interval scan" and the first appointment from the next (they'd both occur on that "crossover date")
         currDate = stopDate.AddSeconds(1)
      Loop Until DateTime.Compare(stopDate, dEnd) = 0
      Return resultList.ToXML
   End Function

   ''' <summary>
   ''' Resolves a slot id to full slot details. A patient-style id is first turned into a
   ''' session-style key through the patient's appointments. Then the session is found among the
   ''' site's sessions, and the slot among the session's slots.
   ''' </summary>
   Public Function appointment_slot(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim errorResult As Object = Nothing
      Dim slotIdNode As XmlNode = oNode.Attributes.GetNamedItem("slot_id")
      If slotIdNode Is Nothing Then
         Return XML_Error("appointment_slot", "Missing attributes", "The XML is missing some required information")
      End If
      Dim id As AppointmentSlotIdBase
      Try
         id = AppointmentSlotIdBase.Parse(slotIdNode.InnerText)
      Catch ex As Exception
         Return XML_Error("appointment_slot", "Invalid slot_id attribute", ex.Message)
      End Try

      Dim searchForSessionKey As SessionAppointmentSlotId
      ' Select Case True runs the first branch whose TypeOf test holds, choosing by the parsed
      ' id's concrete type.
      Select Case True
         Case TypeOf id Is SessionAppointmentSlotId
            searchForSessionKey = DirectCast(id, SessionAppointmentSlotId)
         Case TypeOf id Is PatientAppointmentSlotId
            Dim patKey As PatientAppointmentSlotId = DirectCast(id, PatientAppointmentSlotId)
            If patKey.BookedToUnregisteredPatient Then
               Return XML_Error("appointment_slot", "Cannot get information", "The slot is booked to an unregistered patient")
            End If
            Dim slotList As XmlNodeList
            ' Only the id's own date is searched, since OnDate is used for both start and end.
            errorResult = API_GetPatientAppointments(intCache, patKey.PatientId, patKey.OnDate, patKey.OnDate, slotList)
            If Not String.IsNullOrEmpty(errorResult) Then Return errorResult
            If slotList Is Nothing Then Return XML_Error("appointment_slot", "Cannot get information", "No slots for patient")
            Dim patientSlotNode As XmlNode = FindNodeInList(slotList, "SlotID", patKey.SlotId)
            If patientSlotNode Is Nothing Then Return XML_Error("appointment_slot", "Cannot get information", "Slot not found amongst patient's appointments")
            ' The session and site are taken from the patient record through InnerText, so a
            ' record without SessionDBID or SiteID throws.
            searchForSessionKey = New SessionAppointmentSlotId(id.SlotId, id.OnDate, patientSlotNode.SelectSingleNode("SessionDBID").InnerText, patientSlotNode.SelectSingleNode("SiteID").InnerText)
      End Select
      Dim sessionList As XmlNodeList
      ' Sessions are fetched for the key's site on that single date, and the session is then
      ' picked out by DBID.
      errorResult = API_GetAppointmentSessions(intCache, searchForSessionKey.SiteId, searchForSessionKey.OnDate, searchForSessionKey.OnDate, sessionList)
      If Not String.IsNullOrEmpty(errorResult) Then Return errorResult
      If sessionList Is Nothing Then Return XML_Error("appointment_slot", "Cannot get information", "Session not found")
      Dim sessionNode As XmlNode = FindNodeInList(sessionList, "DBID", searchForSessionKey.SessionId)
      If sessionNode Is Nothing Then Return XML_Error("appointment_slot", "Cannot get information", "Session not found")

      Dim slotsInSession As XmlNodeList
      ' The slots of the matching session are fetched, and the wanted slot is picked out by DBID,
      ' which the key carries as SlotId.
      errorResult = API_GetSlotsForSession(intCache, searchForSessionKey.SessionId, slotsInSession)
      If Not String.IsNullOrEmpty(errorResult) Then Return errorResult
      If slotsInSession Is Nothing Then Return XML_Error("appointment_slot", "Cannot get information", "No slots in session")
      Dim slotNode As XmlNode = FindNodeInList(slotsInSession, "DBID", searchForSessionKey.SlotId)
      If slotNode Is Nothing Then Return XML_Error("appointment_slot", "Cannot get information", "Slot not found in session")
      Dim slot As AppointmentSlotInFull = NewAppointmentSlotObject(sessionNode, slotNode, id)
      Return slot.ToXML
   End Function


   ''' <summary>
   ''' Lists slots between start and end, optionally narrowed by site, holder and status. Sessions
   ''' that overlap the range are expanded into slots, and each slot is kept only if its own start
   ''' falls inside the range.
   ''' </summary>
   Public Function appointment_slots(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim errorResult As Object = Nothing
      Dim startNode As XmlNode = oNode.Attributes.GetNamedItem("start")
      Dim endNode As XmlNode = oNode.Attributes.GetNamedItem("end")
      Dim siteNode As XmlNode = oNode.Attributes.GetNamedItem("site")
      Dim staffIdNode As XmlNode = oNode.Attributes.GetNamedItem("staff_id")
      Dim statusNode As XmlNode = oNode.Attributes.GetNamedItem("status")

      If startNode Is Nothing OrElse endNode Is Nothing Then
         Return XML_Error("appointment_slots", "Missing attributes", "The XML is missing some required information")
      End If
      Dim dStart, dEnd As Date
      If Not DateTime.TryParseExact(startNode.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dStart) Then
         Return XML_Error("appointment_slots", "Invalid attribute", "The start attribute could not be converted to a date/time")
      End If
      If Not DateTime.TryParseExact(endNode.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dEnd) Then
         Return XML_Error("appointment_slots", "Invalid attribute", "The end attribute could not be converted to a date/time")
      End If
      ' Load (but don't validate) site, staff_id and status arguments
      Dim siteId As Integer = 0
      ' An absent site stays 0 and is passed to the session lookup as is. A present but
      ' non-numeric value is rejected.
      If siteNode IsNot Nothing AndAlso Not Integer.TryParse(ChkXMLNode(siteNode), siteId) Then Return XML_Error("appointment_slots", "Invalid attribute", "If specified, the site attribute must be numeric")
      Dim staffId As String = Nothing
      If staffIdNode IsNot Nothing Then staffId = staffIdNode.InnerText

      Dim statuses() As AppointmentSlotInFull.SlotStatus
      If statusNode IsNot Nothing Then
         Dim bStatusError As Boolean = False
         Try
            ' Without a status attribute statuses stays Nothing, which later disables the status
            ' filter entirely.
            statuses = AppointmentSlotInFull.StringToSlotStatusArray(statusNode.InnerText, "|"c)
         Catch ex As ArgumentException
            bStatusError = True
         End Try
         If bStatusError OrElse statuses.Length = 0 Then
            Return XML_Error("appointment_slots", "Invalid attribute", "status attribute (if specified) must contain one or more valid stati separated by | characters")
         End If
      End If
      Dim resultList As New AppointmentSlotList
      Dim sessionList As XmlNodeList
      errorResult = API_GetAppointmentSessions(intCache, siteId, dStart, dEnd, sessionList)
      If Not String.IsNullOrEmpty(errorResult) Then Return errorResult
      If sessionList IsNot Nothing Then
         For Each sessionNode As XmlNode In sessionList
            ' DateTime.TryParseExact will validate the values are numeric and within range, no need to check beforehand
            Dim dateNode As XmlNode = sessionNode.SelectSingleNode("Date") ' DD/MM/YYYY - UK Format
            Dim startNode2 As XmlNode = sessionNode.SelectSingleNode("StartTime") ' HH:mm:ss
            Dim endNode2 As XmlNode = sessionNode.SelectSingleNode("EndTime") ' HH:mm:ss
            If dateNode Is Nothing OrElse startNode2 Is Nothing OrElse endNode2 Is Nothing Then Return XML_Error("appointment_slots", "Could not parse session start date/time", "An XML element is missing")
            Dim dateAsString As String = dateNode.InnerText
            Dim dateAndStartTime As DateTime
            ' The date and time strings are joined with nothing between them, which is why the
            ' format string has no separator either. A session on a given day at "09:00:00" parses
            ' to that day at nine.
            If Not DateTime.TryParseExact(dateAsString & startNode2.InnerText, "dd/MM/yyyyHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dateAndStartTime) Then Return XML_Error("appointment_slots", "Could not parse date/time", "AppointmentSession/Date and AppointmentSession/StartTime")
            Dim dateAndEndTime As DateTime
            If Not DateTime.TryParseExact(dateAsString & endNode2.InnerText, "dd/MM/yyyyHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dateAndEndTime) Then Return XML_Error("appointment_slots", "Could not parse date/time", "AppointmentSession/Date and AppointmentSession/EndTime")

            ' A session is kept when it ends at or after the range start and starts at or before
            ' the range end, so sessions that only partly overlap are still included.
            If DateTime.Compare(dateAndEndTime, dStart) >= 0 AndAlso DateTime.Compare(dateAndStartTime, dEnd) <= 0 Then
               ' With no staff_id every session passes. Otherwise the session must list a holder
               ' whose DBID equals the value exactly.
               If String.IsNullOrEmpty(staffId) OrElse (sessionNode.SelectSingleNode(String.Format("HolderList/Holder[DBID='{0}']", staffId)) IsNot Nothing) Then
                  ' Get Slots within session
                  Dim sessionId As XmlNode = sessionNode.SelectSingleNode("DBID")
                  If sessionId Is Nothing Then Return XML_Error("appointment_slots", "AppointmentSession/DBID element missing", "")
                  Dim slotList As XmlNodeList
                  errorResult = API_GetSlotsForSession(intCache, sessionId.InnerText, slotList)
                  If Not String.IsNullOrEmpty(errorResult) Then Return errorResult
                  ' A session whose slot lookup returns no list is skipped, and processing moves
                  ' on to the next session.
                  If slotList Is Nothing Then Continue For
                  For Each slot As XmlNode In slotList
                     Dim slotStartTime As XmlNode = slot.SelectSingleNode("StartTime")
                     Dim slotDateTime As DateTime
                     If slotStartTime Is Nothing OrElse String.IsNullOrEmpty(slotStartTime.InnerText) Then
                        ' If the slot start time is empty, use the session start date/time (what't the point of a zero-length slot?)
                        slotDateTime = dateAndStartTime
                     Else
                        ' Parsing "HH:mm:ss" alone attaches the current date, so only the time of
                        ' day is kept and added to the session's date on the next line.
                        If Not DateTime.TryParseExact(slotStartTime.InnerText, "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, slotDateTime) Then Return XML_Error("appointment_slots", "Could not parse date/time", "Slot/StartTime")
                        slotDateTime = dateAndStartTime.Date.Add(slotDateTime.TimeOfDay)
                     End If
                     ' Both ends are inclusive, so a slot starting exactly at the end time is
                     ' listed.
                     If DateTime.Compare(slotDateTime, dStart) >= 0 AndAlso DateTime.Compare(slotDateTime, dEnd) <= 0 Then
                        If statuses IsNot Nothing Then
                           Dim statusNode2 As XmlNode = slot.SelectSingleNode("Status")
                           If statusNode2 Is Nothing Then Return XML_Error("appointment_slots", "Slot/Status element missing", "")
                           Dim slotStatus As AppointmentSlotInFull.SlotStatus = EMISAppointmentStatusStringToSlotStatus(statusNode2.InnerText)
                           ' Continue For here skips only this slot, because it applies to the
                           ' innermost loop over slots.
                           If Array.IndexOf(statuses, slotStatus) = -1 Then
                              Continue For
                           End If
                        End If
                        Dim slotInfo As AppointmentSlotInBrief = NewAppointmentSlotInBriefObject(sessionNode, slot)
                        resultList.Add(slotInfo)
                     End If
                  Next
               End If
               ' else the session is for a different person than the one we want
            End If
            ' else the session is out of the interval
         Next
      End If
      Return resultList.ToXML
   End Function

   ''' <summary>
   ''' Lists patients in one state between start and end. The state decides which back-end lookup is
   ''' used, and the optional site narrows the result.
   ''' </summary>
   Public Function surgery_attendees(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim errorResult As Object = Nothing
      Dim startNode As XmlNode = oNode.Attributes.GetNamedItem("start")
      Dim endNode As XmlNode = oNode.Attributes.GetNamedItem("end")
      Dim siteNode As XmlNode = oNode.Attributes.GetNamedItem("site")
      Dim statusNode As XmlNode = oNode.Attributes.GetNamedItem("status")

      If startNode Is Nothing OrElse endNode Is Nothing OrElse statusNode Is Nothing Then
         Return XML_Error("surgery_attendees", "Missing attributes", "The XML is missing some required information")
      End If
      Dim dStart, dEnd As Date
      If Not DateTime.TryParseExact(startNode.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dStart) Then
         Return XML_Error("surgery_attendees", "Invalid attribute", "The start attribute could not be converted to a date/time")
      End If
      If Not DateTime.TryParseExact(endNode.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dEnd) Then
         Return XML_Error("surgery_attendees", "Invalid attribute", "The end attribute could not be converted to a date/time")
      End If
      ' Load the optional site argument
      Dim siteId As Integer = 0
      If siteNode IsNot Nothing AndAlso Not Integer.TryParse(ChkXMLNode(siteNode), siteId) Then Return XML_Error("surgery_attendees", "Invalid attribute", "If specified, the site attribute must be numeric")

      Dim status As AppointmentSlotInFull.SlotStatus
      Try
         status = AppointmentSlotInFull.StringToSlotStatus(statusNode.InnerText)
      Catch ex As ArgumentException
         Return XML_Error("surgery_attendees", "Invalid attribute", "status attribute must be one of booked, waiting or beingseen.")
      End Try

      Dim resultList As New AppointmentSlotList
      Dim patientList As XmlNodeList
      ' Booked uses a lookup without the site, and the site is then filtered below. Waiting and
      ' BeingSeen pass the site to their lookups. Any other parsed status is rejected.
      Select Case status
         Case AppointmentSlotInFull.SlotStatus.Booked
            errorResult = API_GetBookedPatients(intCache, dStart, dEnd, patientList)
         Case AppointmentSlotInFull.SlotStatus.Waiting
            errorResult = API_GetArrived(intCache, dStart, dEnd, siteId, patientList)
         Case AppointmentSlotInFull.SlotStatus.BeingSeen
            errorResult = API_GetSentIn(intCache, dStart, dEnd, siteId, patientList)
         Case Else
            Return XML_Error("surgery_attendees", "Invalid attribute", "status attribute must be one of Booked, Waiting or BeingSeen.")
      End Select
      If Not String.IsNullOrEmpty(errorResult) Then Return errorResult
      If patientList IsNot Nothing Then
         For Each patientNode As XmlNode In patientList
            ' The site filter for booked patients is applied only when a site was given.
            ' Appointments with no AppointmentSite are kept.
            If status = AppointmentSlotInFull.SlotStatus.Booked AndAlso siteId <> 0 Then
               Dim appointmentSite As String = ChkXMLNode(patientNode.SelectSingleNode("Appointment/AppointmentSite"))
               If Not String.IsNullOrEmpty(appointmentSite) AndAlso appointmentSite <> siteId.ToString Then
                  ' The appointment is for a different site to the required
                  Continue For
               End If
            End If
            Dim patientId As String = ChkXMLNode(patientNode.SelectSingleNode("Patient/DBID"))
            Dim slot As New AppointmentSlotInBrief
            ' FamilyName is what PopulatePatientInfo keeps as the display name, and only for
            ' unregistered patients.
            PopulatePatientInfo(patientId, ChkXMLNode(patientNode.SelectSingleNode("Patient/FamilyName")), status, slot)
            slot.StartTime = CombinedDateTime(patientNode.SelectSingleNode("Appointment/Date"), patientNode.SelectSingleNode("Appointment/Time"))
            ' Attendee slots get patient-style ids, built from Appointment/ID/DBID, which must be
            ' present, the start time and the patient id.
            Dim slotKey As New PatientAppointmentSlotId(patientNode.SelectSingleNode("Appointment/ID/DBID").InnerText, slot.StartTime, patientId)
            slot.Id = slotKey.ToString
            resultList.Add(slot)
         Next
      End If
      Return resultList.ToXML
   End Function


   ''' <summary>
   ''' Changes a slot's state for a patient. Waiting, Left and BeingSeen go through one status call,
   ''' and Cancelled goes through a cancellation call. Any other target status is refused.
   ''' </summary>
   Public Function appointment_slot_status(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If
      Dim slotIdNode As XmlNode = oNode.Attributes.GetNamedItem("slot_id")
      Dim patientIdNode As XmlNode = oNode.Attributes.GetNamedItem("patient_id")
      Dim newStatusNode As XmlNode = oNode.Attributes.GetNamedItem("new_status")
      If slotIdNode Is Nothing OrElse patientIdNode Is Nothing OrElse newStatusNode Is Nothing Then
         Return XML_Error("appointment_slot_status", "Missing attributes", "The XML is missing some required information")
      End If
      Dim id As AppointmentSlotIdBase
      Try
         ' The slot id may be of either kind. Only its SlotId is used below.
         id = AppointmentSlotIdBase.Parse(slotIdNode.InnerText)
      Catch ex As Exception
         Return XML_Error("appointment_slot_status", "Invalid slot_id attribute", ex.Message)
      End Try
      Dim patientId As String = patientIdNode.InnerText
      If String.IsNullOrEmpty(patientId) Then Return XML_Error("appointment_slot_status", "Invalid attribute", "Value required for patient_id attribute")
      If String.IsNullOrEmpty(newStatusNode.InnerText) Then Return XML_Error("appointment_slot_status", "Invalid attribute", "Value required for new_status attribute")
      Dim newStatus As AppointmentSlotInFull.SlotStatus
      Try
         newStatus = AppointmentSlotInFull.StringToSlotStatus(newStatusNode.InnerText)
      Catch ex As ArgumentException
         Return XML_Error("appointment_slot_status", "Invalid attribute", "Unexpected value for new_status attribute")
      End Try

      Dim errorResult As String
      ' Waiting, Left and BeingSeen pass 1, 2 and 3 respectively. The slot and patient ids are
      ' converted with CInt, so non-numeric values throw, and PrepareResponse reports that as an
      ' error.
      Select Case newStatus
         Case AppointmentSlotInFull.SlotStatus.Waiting
            errorResult = API_SetAppointmentStatusEx(CInt(id.SlotId), CInt(patientId), 1)
         Case AppointmentSlotInFull.SlotStatus.Left
            errorResult = API_SetAppointmentStatusEx(CInt(id.SlotId), CInt(patientId), 2)
         Case AppointmentSlotInFull.SlotStatus.BeingSeen
            errorResult = API_SetAppointmentStatusEx(CInt(id.SlotId), CInt(patientId), 3)
         Case AppointmentSlotInFull.SlotStatus.Cancelled
            errorResult = API_CancelAppointment(CInt(id.SlotId), CInt(patientId))
         Case Else
            Return XML_Error("appointment_slot_status", "Invalid attribute", "This API only allows new_status to be Waiting, BeingSeen, Left or Cancelled")
      End Select
      ' An empty return string from the helper means success, which is reported as a result
      ' element containing OK.
      If String.IsNullOrEmpty(errorResult) Then Return "<result>OK</result>"
      Return errorResult
   End Function

   ''' <summary>
   ''' Returns the inner XML of the first configuration node for today, or Nothing when none is
   ''' returned.
   ''' </summary>
   Public Function TestGetStuff(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
      If bIsTest Then
         Return "yes"
      End If

      Dim configurationNodes As XmlNodeList
      Dim configurationErrorResult As String = API_GetAppointmentConfiguration(intCache, Date.Today, Date.Today, configurationNodes)
      If Not String.IsNullOrEmpty(configurationErrorResult) Then Return configurationErrorResult
      If configurationNodes Is Nothing Then Return Nothing
      ' The Return inside the loop ends the method on the first iteration, so only the first node
      ' is ever used.
      For Each someNode As XmlNode In configurationNodes
         Return someNode.InnerXml
      Next

      Return Nothing
   End Function

End Class
End Namespace
