' Answers XML requests against an ODBC database of patients, staff, appointments, prescriptions,
' coded observations and document attachments. PrepareResponse opens one connection in
' dbConnection, walks the child elements of calvovio/request, and uses CallByName to run the
' public method named after each element, passing the element and a check-only flag. Each answer
' is wrapped in an element of the same name. Before each call the element's cache attribute is
' parsed into the shared field intCache; handlers check Cache_Check_XML with it and save their
' output only when it is zero or more. Handlers format values straight into SQL text through
' NewCommand and emit XML either with XmlWriter or through domain objects' ToXML. Nested id
' classes join key columns with "|" into the slot, prescription, issue and attachment ids that
' later requests parse back.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace calvovio.library
''' <summary>
''' Every public method taking (XmlNode, Boolean) and returning String can be reached by name from a
''' request element, so adding or renaming such a method changes the request vocabulary.
''' </summary>
Public Class cls_Premiere

    ''' <summary>
    ''' Passed as the first argument to every cache check and save in this class, so all cache
    ''' entries written here share this provider key.
    ''' </summary>
    Public Const API_Premiere = 1
    ''' <summary>
    ''' Must be loaded before PrepareResponse runs: it supplies the logging flag, the connection
    ''' settings under /calvovio/provider and the request elements to dispatch.
    ''' </summary>
    Public tXML_Obj As XmlDocument
    ''' <summary>
    ''' Set at the start of each PrepareResponse from /calvovio/logging/provider; run_query is the
    ''' only shown reader, and it then writes its result through _logger.
    ''' </summary>
    Private Log_Host As Boolean = False
    ''' <summary>
    ''' Reset for every request element: -2 when there is no cache attribute, otherwise the parsed
    ''' value, with anything below -2 rejected before dispatch. Handlers pass it as the cache age
    ''' and save results only when it is 0 or more, so -2 and -1 never store anything.
    ''' </summary>
    Private intCache As Integer = -2
    Private strCache As String = ""
    ''' <summary>
    ''' Created and disposed inside PrepareResponse's Using block, so NewCommand and every handler
    ''' only work while that method is dispatching.
    ''' </summary>
    Private dbConnection As OdbcConnection

    Private _logger As XMLLogFile
    Private _tempPath As String
    Private _cachePath As String

    ''' <summary>
    ''' Kept private so that code outside the class cannot create an instance without a logger and
    ''' paths.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Friend limits construction to the same assembly; the three arguments are only stored here.
    ''' </summary>
    Friend Sub New(logger As XMLLogFile, tempPath As String, cachePath As String)
        MyBase.New()

        _logger = logger
        _tempPath = tempPath
        _cachePath = cachePath
    End Sub

    ''' <summary>
    ''' Prefixes the failing function with "cls_Premiere." so every error element names this class
    ''' before delegating to the shared module formatter.
    ''' </summary>
    Protected Function XML_Error(ByVal ErrFunction As String, Optional errDescription As String = "", Optional errMessage As String = "") As String
        Return ModCALVOVIO.XML_Error("cls_Premiere." & ErrFunction, errDescription, errMessage)
    End Function

    ''' <summary>
    ''' Exception overload of the same prefixing wrapper, used where the whole exception is reported
    ''' rather than a description and message.
    ''' </summary>
    Protected Function XML_Error(ByVal ErrFunction As String, ex As Exception) As String
        Return ModCALVOVIO.XML_Error("cls_Premiere." & ErrFunction, ex)
    End Function

    ''' <summary>
    ''' Builds the whole response: reads settings, opens the connection, then for each request
    ''' element writes an opening tag with its echoed attributes, the handler's output or an error,
    ''' and a closing tag. The elements are concatenated with no root element. Connection failures
    ''' return a single error instead of any per-element output.
    ''' </summary>
    Public Function PrepareResponse() As StringBuilder
        ' Logging is on only for the exact text "yes"; any other value, including an empty one,
        ' turns it off for this response.
        Log_Host = (ChkXMLNode(tXML_Obj.SelectSingleNode("/calvovio/logging/provider")) = "yes")
        'Get connection details
        Dim sHost As String = tXML_Obj.SelectSingleNode("/calvovio/provider/host").InnerText
        ' The database name is upper-cased before use, while host, user and password are passed
        ' exactly as configured.
        Dim sDatabase As String = tXML_Obj.SelectSingleNode("/calvovio/provider/db").InnerText.ToUpper
        Dim sUID As String = tXML_Obj.SelectSingleNode("/calvovio/provider/uid").InnerText
        Dim sPWD As String = tXML_Obj.SelectSingleNode("/calvovio/provider/pwd").InnerText

        ' The builder escapes each value into a valid ODBC connection string, so special
        ' characters in the password cannot break the string apart.
        Dim conBuilder As New OdbcConnectionStringBuilder()
        conBuilder.Driver = "INTERSOLV Interbase ODBC Driver (*.gdb)"
        conBuilder("SERVER") = sHost
        ' DATABASE combines host and database as "host:NAME"; for example host "srv1" and db
        ' "main" give "srv1:MAIN".
        conBuilder("DATABASE") = sHost & ":" & sDatabase
        conBuilder("UID") = sUID
        conBuilder("PWD") = sPWD
        conBuilder("OPTION") = "3"
        Dim InterBaseConnect As String = conBuilder.ConnectionString
        ' Constructing the connection can throw on an invalid connection string; the failure
        ' becomes the whole response.
        Try
            dbConnection = New OdbcConnection(InterBaseConnect)
        Catch ex As Exception
            Return New StringBuilder(XML_Error("PrepareResponse", "API Error - dbConnection", ex.Message))
        End Try
        Dim strResult As New StringBuilder
        ' Ending this Using disposes dbConnection, so each PrepareResponse call is one connection
        ' lifetime and nothing may use it afterwards.
        Using dbConnection
            Try
                ' If opening fails, no request element is processed and the error is the only
                ' output.
                dbConnection.Open()
            Catch ex As Exception
                Return New StringBuilder(XML_Error("PrepareResponse", "API Error - dbConnection.Open", ex.Message))
            End Try

            Dim xtranNodes As XmlNode
            xtranNodes = tXML_Obj.SelectSingleNode("calvovio/request")

            Dim intNode, intAttr As Integer
            Dim strThisFunction As String
            ' One argument array reused for every dispatch: slot 0 holds the request element and
            ' slot 1 the check-only flag, matching every handler's (XmlNode, Boolean) signature.
            Dim pXXX() As Object = {Nothing, Nothing}
            ' Process XTRAN command requests
            Dim bCheckOnly As Boolean = False
            ' Elements run in document order on the same connection, so a write request affects
            ' the result of any later read in the same document.
            For intNode = 0 To xtranNodes.ChildNodes.Count - 1
                strThisFunction = LCase(xtranNodes.ChildNodes.Item(intNode).Name)
                ' Comment and text children are skipped so that only real elements are dispatched
                ' and echoed.
                If strThisFunction <> "#comment" And strThisFunction <> "#text" Then
                    bCheckOnly = False
                    ' The element name is echoed lower-cased, which is also the name used for
                    ' dispatch and for the closing tag.
                    strResult.Append("<" & strThisFunction)

                    For intAttr = 0 To xtranNodes.ChildNodes.Item(intNode).Attributes.Count - 1
                        ' Each attribute is copied back with "&" escaped first so that the
                        ' entities added by later replacements are not escaped twice; for example
                        ' a<b&"c" becomes a&lt;b&amp;&quot;c&quot;.
                        strResult.Append(" " & xtranNodes.ChildNodes.Item(intNode).Attributes.Item(intAttr).Name & "=""" & xtranNodes.ChildNodes.Item(intNode).Attributes.Item(intAttr).Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;") & """")
                        ' The mere presence of a check attribute, whatever its value, switches the
                        ' element to check-only mode, in which handlers answer "yes" without doing
                        ' any work.
                        If xtranNodes.ChildNodes.Item(intNode).Attributes.Item(intAttr).Name = "check" Then bCheckOnly = True
                    Next
                    strResult.Append(">")

                    Dim blnProceed As Boolean = True
                    ' A missing or empty cache attribute means -2 for this element; this value
                    ' replaces whatever the previous element set.
                    Dim attrCache As String = ChkXMLAttribute(DirectCast(xtranNodes.ChildNodes.Item(intNode).Attributes.GetNamedItem("cache"), XmlAttribute))
                    If String.IsNullOrEmpty(attrCache) Then
                        intCache = -2
                    Else
                        ' A non-numeric value or one below -2 writes an error inside this
                        ' element's wrapper and skips the dispatch; later elements still run.
                        If Not Integer.TryParse(attrCache, intCache) OrElse intCache < -2 Then
                            strResult.Append(XML_Error("PrepareResponse", "Bad value for cache attribute", "If the cache attribute is supplied, it must be a numeric value >= -2"))
                            blnProceed = False
                        End If
                    End If

                    If blnProceed Then
                        Try
                            pXXX(0) = xtranNodes.ChildNodes.Item(intNode)
                            pXXX(1) = bCheckOnly
                            ' CallByName looks up a public method on this instance by the element
                            ' name; VB late binding ignores case, so any casing of a handler name
                            ' resolves.
                            strResult.Append(CallByName(Me, strThisFunction, CallType.Method, pXXX))
                        Catch ex As MissingMemberException
                            If bCheckOnly Then
                                strResult.Append("no")
                            Else
                                strResult.Append(XML_Error("PrepareResponse", "Unknown request", "The function """ & strThisFunction & """ is not recognised"))
                            End If
                        Catch ex As Exception
                            ' Any other failure is written inside this element's wrapper, so one
                            ' failing request does not stop the ones after it.
                            strResult.Append(XML_Error("PrepareResponse", ex))
                        End Try
                    End If

                    ' The closing tag is written on every path, including errors and skipped
                    ' dispatch, so the output stays balanced.
                    strResult.Append("</" & strThisFunction & ">")
                End If
            Next
        End Using
        ' Returned unwrapped; the caller supplies any enclosing root element.
        Return strResult
    End Function

    ''' <summary>
    ''' Every command is bound to the shared dbConnection with no parameters; values reach the SQL
    ''' only through the text that the overloads below format.
    ''' </summary>
    Private Function NewCommand(ByVal text As String) As OdbcCommand
        Dim cmd As New OdbcCommand(text, dbConnection)
        Return cmd
    End Function

    Private Function NewCommand(ByVal text As String, param1 As Object) As OdbcCommand
        ' Single-value overload of the formatting path; format items such as {0:d-MMM-yyyy} use
        ' the current culture, so month abbreviations in the SQL follow that culture.
        Return NewCommand(String.Format(text, param1))
    End Function

    Private Function NewCommand(ByVal text As String, ByVal ParamArray params() As Object) As OdbcCommand
        ' Several values fill {0}, {1} and so on by position; arguments without a matching
        ' placeholder are ignored, which lets callers pass a fixed list and add placeholders
        ' conditionally.
        Return NewCommand(String.Format(text, params))
    End Function

    ''' <summary>
    ''' Writers from here omit the XML declaration and use fragment conformance, so a handler can
    ''' emit several top-level elements that are embedded in the response. Callers must Close the
    ''' writer before reading sb, or buffered output is missing.
    ''' </summary>
    Private Function NewXMLWriter(sb As StringBuilder) As XmlWriter
        If sb Is Nothing Then Throw New ArgumentNullException("sb")

        Dim settings As New XmlWriterSettings
        settings.OmitXmlDeclaration = True
        settings.ConformanceLevel = ConformanceLevel.Fragment
        Return XmlWriter.Create(sb, settings)
    End Function

    ''' <summary>
    ''' Normalises a column value: DBNull gives returnIfNull, Nothing stays Nothing (returnIfNull is
    ''' not applied), strings are trimmed at both ends, and other values are returned unchanged. For
    ''' example "ABC  " becomes "ABC".
    ''' </summary>
    Private Function IfNull(objectToTest As Object, returnIfNull As Object) As Object
        If Convert.IsDBNull(objectToTest) Then
            Return returnIfNull
        ElseIf objectToTest Is Nothing Then
            Return objectToTest
        ElseIf TypeOf (objectToTest) Is String Then
            ' Premiere likes to use trailing spaces in some fields e.g. REFERRALS.REASON
            Return objectToTest.trim
        Else
            Return objectToTest
        End If
    End Function

    ''' <summary>
    ''' Only an upper-case Y or N is accepted; any other character throws, which in staff_list turns
    ''' the whole list into one error.
    ''' </summary>
    Private Function InterbaseCharToBoolean(c As Char) As Boolean
        Select Case c
            Case CChar("N") : Return False
            Case CChar("Y") : Return True
            Case Else : Throw New Exception(String.Format("Unexpected value: expected Y or N"))
        End Select
    End Function

    ''' <summary>
    ''' True when the trimmed user function exactly matches one of the listed codes; the match is
    ''' case-sensitive and an empty or missing value is never a consultant.
    ''' </summary>
    Private Function IsAConsultant(userFunction As String) As Boolean
        If String.IsNullOrEmpty(userFunction) Then Return False
        Return Not (Array.IndexOf(New String() {
                                  "GP",
                                  "LGP",
                                  "TGP",
                                  "PN",
                                  "M",
                                  "NEBP",
                                  "CHIR",
                                  "DEN",
                                  "DIET",
                                  "OST",
                                  "ST"
                                  }, userFunction.Trim) = -1)

    End Function

    ''' <summary>
    ''' True for the listed registration status values; patient_demographic uses it to write
    ''' registration/current as yes or no.
    ''' </summary>
    Private Function IsCurrent(regStatus As Integer) As Boolean
        Return Not (Array.IndexOf(New Integer() {
                                  -2,
                                  1,
                                  2,
                                  20,
                                  21
                                  }, regStatus) = -1)
    End Function

    ''' <summary>
    ''' Reads the storage root used for attachment files, cached under a fixed key with the
    ''' request's intCache age. UD_STR1 is the base and UD_STR2 is appended; a leading separator is
    ''' removed from the second part because Path.Combine would otherwise return it alone. For
    ''' example "D:\Store" and "\Docs" give "D:\Store\Docs".
    ''' </summary>
    Private Function AttachmentStorageRootPath() As String
        Dim cacheKey As String = "DocumentStorageRootPath"
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        ' An empty cached string is treated as a miss, so an empty root is read from the database
        ' again each time.
        If cacheResult <> String.Empty Then Return cacheResult

        Using command = NewCommand("SELECT * FROM MEDIAID")
            Using reader = command.ExecuteReader()
                ' Only the first MEDIAID row is used; with no row the exception reaches the
                ' callers, which report it as an attachment storage root error.
                If Not reader.Read() Then Throw New Exception("Record not found in MEDIAID")

                Dim result As String = String.Empty
                If Not Convert.IsDBNull(reader("UD_STR1")) Then
                    result = reader("UD_STR1")
                End If
                If Not Convert.IsDBNull(reader("UD_STR2")) Then
                    result = Path.Combine(result, reader("UD_STR2").TrimStart(Path.DirectorySeparatorChar))
                End If

                ' Saved only for a non-negative intCache, matching the handlers' rule.
                If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result)
                Return result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Looks up a Read code's rows with TERMCODE '00', cached as a DataTable under
    ''' "FindReadCode|code". A Nothing code becomes an empty string, and single quotes are doubled
    ''' so the value stays inside the SQL literal. The table is saved only when cacheAgeMins is zero
    ''' or more.
    ''' </summary>
    Private Function FindReadCode(cacheAgeMins As Integer, code As String) As DataTable
        Dim cacheKey As String = String.Join("|", {"FindReadCode", code})
        Dim result As DataTable = Cache_Check_DataTable(API_Premiere, cacheKey, cacheAgeMins)

        If result Is Nothing Then
            Using command = NewCommand("SELECT * FROM READCODE WHERE READCODE='{0}' AND TERMCODE='00'", If(code, String.Empty).Replace("'", "''"))
                Using reader = command.ExecuteReader
                    result = New DataTable
                    result.TableName = "READCODE"

                    result.Load(reader)
                End Using
            End Using

            If cacheAgeMins >= 0 Then Cache_Save_DataTable(API_Premiere, cacheKey, result)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns a test's text lines in TLINE order, cached under a key built from every identifying
    ''' value. The key keeps the date to the second while the SQL compares only the day part.
    ''' </summary>
    Private Function FindTestText(cacheAgeMins As Integer, patientId As Integer, odate As Date, visitNo As Integer, observationNo As Integer, testId As Integer) As DataTable
        Dim cacheKey As String = String.Join("|", {
                                             "FindTestText",
                                             patientId,
                                             odate.ToString("yyyyMMddHHmmss"),
                                             visitNo,
                                             observationNo,
                                             testId
                                             })
        Dim result As DataTable = Cache_Check_DataTable(API_Premiere, cacheKey, cacheAgeMins)

        If result Is Nothing Then
            ' The day is formatted as d-MMM-yyyy inside quotes, as in the other date filters in
            ' this class; the integer keys go in unquoted.
            Using command = NewCommand("SELECT TLINE, TCOMMENT FROM TESTTEXT WHERE PATIENTID={0} AND ODATE='{1:d-MMM-yyyy}' AND VISITNO={2} AND OBSERVNO={3} AND TESTID={4} ORDER BY TLINE", patientId, odate, visitNo, observationNo, testId)
                Using reader = command.ExecuteReader
                    result = New DataTable
                    result.TableName = "TESTTEXT"

                    result.Load(reader)
                End Using
            End Using

            If cacheAgeMins >= 0 Then Cache_Save_DataTable(API_Premiere, cacheKey, result)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Maps the drug columns of a prescription row. DrugName joins DRUG, FORMULATYPE and STRENGTH
    ''' with single spaces; a null part becomes an empty string, so DRUG "X", a null FORMULATYPE and
    ''' STRENGTH "5mg" give "X  5mg".
    ''' </summary>
    Private Function NewMedicationObject(row As OdbcDataReader) As domain.medication
        If row Is Nothing Then Throw New ArgumentNullException("row")

        Return New domain.medication With {
            .DrugId = CStr(IfNull(row("DRUG_CODE"), Nothing)),
            .DrugName = CStr(IfNull(row("DRUG"), Nothing) & " " & IfNull(row("FORMULATYPE"), Nothing) & " " & IfNull(row("STRENGTH"), Nothing)),
            .Dosage = CStr(IfNull(row("DIRECTIONS"), Nothing)),
            .DosageAbbreviation = Nothing,
            .Quantity = CStr(IfNull(row("SUPPLYQTY"), Nothing)),
            .UOM = CStr(IfNull(row("SUPPLYUNIT"), Nothing))
        }
    End Function

    ''' <summary>
    ''' Builds a prescription from a PRESCRIPTION row that also carries PERSONSEEN from MEDICALLOG,
    ''' so callers must select that joined column. The type and status are worked out here and not
    ''' read directly.
    ''' </summary>
    Private Function NewPrescriptionObject(row As OdbcDataReader) As domain.medication_prescription
        If row Is Nothing Then Throw New ArgumentNullException("row")

        Dim pres As New domain.medication_prescription
        pres.PatientId = CStr(row("PATIENTID"))
        ' The id joins ODATE, VISITNO and OBSERVNO as "yyyyMMdd|visit|observation" through
        ' PrescriptionId.
        pres.Id = New PrescriptionId(row("ODATE"), row("VISITNO"), row("OBSERVNO")).ToString
        pres.WrittenById = CStr(row("PERSONSEEN"))
        ' The writer and the authoriser both come from the visit's PERSONSEEN, since no separate
        ' authoriser column is read.
        pres.AuthorisedById = CStr(row("PERSONSEEN"))

        pres.DateWritten = CDate(row("ODATE"))
        pres.DateLastIssued = IfNull(row("LASTISSUEDATE"), Nothing)

        ' A null EXPIREDATE marks an acute prescription and any expiry date marks a repeat;
        ' patient_medication relies on the same split when choosing its two queries.
        If Convert.IsDBNull(row("EXPIREDATE")) Then
            pres.Type = IClinicalAPI.PrescriptionType.Acute
        Else
            pres.Type = IClinicalAPI.PrescriptionType.Repeat
        End If

        ' SCRIPTTYPE "F" means inactive and any other value means active, before the expiry checks
        ' below.
        If row("SCRIPTTYPE") = "F" Then
            pres.Status = IClinicalAPI.PrescriptionStatus.Inactive
        Else
            pres.Status = IClinicalAPI.PrescriptionStatus.Active
        End If

        ' Repeat prescriptions - check for expiry
        Dim intIssues, intMaz As Integer
        ' Only active repeats can become Expired: first by issue count, then by expiry date.
        If pres.Type = IClinicalAPI.PrescriptionType.Repeat AndAlso
            pres.Status = IClinicalAPI.PrescriptionStatus.Active Then
            ' Expired when both counts parse, the authorised count is positive and the issues have
            ' reached it; for example 6 issues of 6 authorised expires, while SCRIPTAUTH 0 or
            ' non-numeric skips this check.
            If Integer.TryParse(CStr(row("SCRIPTISS")), intIssues) AndAlso
            Integer.TryParse(row("SCRIPTAUTH"), intMaz) AndAlso
            intMaz > 0 AndAlso
            intIssues >= intMaz Then
                pres.Status = IClinicalAPI.PrescriptionStatus.Expired
            End If

            ' Repeat prescriptions - check for expiry
            If pres.Type = IClinicalAPI.PrescriptionType.Repeat AndAlso
            pres.Status = IClinicalAPI.PrescriptionStatus.Active Then
                ' DBNull would give Date.MaxValue, which never expires, although this branch is
                ' only reached for rows that have an expiry date.
                Dim dateExpires = CDate(IfNull(row("EXPIREDATE"), Date.MaxValue))
                ' The comparison uses the current time, so an expiry date stored as midnight
                ' counts as passed from the start of that day onward.
                If Date.Now > dateExpires Then
                    pres.Status = IClinicalAPI.PrescriptionStatus.Expired
                End If
            End If
        End If

        pres.Medication = NewMedicationObject(row)

        pres.Duration = CStr(IfNull(row("SUPPLYDURATION"), Nothing))

        pres.PatientText = Nothing
        pres.PharmacyText = Nothing

        Return pres
    End Function

    ''' <summary>
    ''' Builds one issue record; issueDateColumnName selects the column used both as IssueDate and
    ''' as the fourth part of the id. patient_medication passes ISSUEDATE for repeat issues and
    ''' ODATE for acute prescriptions.
    ''' </summary>
    Private Function NewMedicationIssueObject(row As OdbcDataReader, issueDateColumnName As String) As domain.medication_issue
        If row Is Nothing Then Throw New ArgumentNullException("row")

        Dim record As New domain.medication_issue

        record.PatientId = CStr(row("PATIENTID"))
        record.IssuedById = CStr(row("PERSONSEEN"))
        record.IssueDate = CDate(row(issueDateColumnName))
        record.Medication = NewMedicationObject(row)
        record.Id = New MedicationIssueId(
                row("ODATE"),
                row("VISITNO"),
                row("OBSERVNO"),
                row(issueDateColumnName)).ToString

        Return record
    End Function

    ''' <summary>
    ''' Values of AP_DATA.APPTCOLOR: only Normal slots count as Available, other colours are
    ''' Unavailable, and EndSlot rows are excluded from the slot queries and from booking.
    ''' </summary>
    Private Enum APPTCOLOR
        Normal = 2
        Reserved = 3
        [Break] = 4
        EndSlot = 5
    End Enum

    ''' <summary>
    ''' Values stored in AP_DATA.AP_STATE; UpdateSlotStatus and CancelSlot write them back as
    ''' integers.
    ''' </summary>
    Private Enum AP_STATE
        PendingAttendance = 0
        Attended = 1
        Cancelled = 2
        DidNotAttend = 3
    End Enum

    ''' <summary>
    ''' Parses a time column stored as "HH:mm" text, such as "09:05". DBNull returns Date.MinValue,
    ''' which UpdateSlotStatus reads as no time recorded. Because NoCurrentDateDefault is set, the
    ''' date part of the result is the minimum date, so callers use only TimeOfDay.
    ''' </summary>
    Protected Shared Function TimeColToDateTime(timeCol As Object) As DateTime
        If Convert.IsDBNull(timeCol) Then
            Return Date.MinValue
        End If

        Dim expected = New String() {"HH:mm"}
        Dim timeValue As DateTime
        If Not DateTime.TryParseExact(CStr(timeCol), expected, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, timeValue) Then
            ' Any other text throws a FormatException that names the accepted pattern; the
            ' handlers' outer Try turns it into an error element.
            Throw New FormatException(String.Format("Time value was not in an expected format ({0})", String.Join(", ", expected)))
        End If

        Return timeValue
    End Function

    ''' <summary>
    ''' Combines a Date column with a "HH:MM" time column into a datetime value.
    ''' </summary>
    ''' <param name="dateCol">The date</param>
    ''' <param name="timeCol">A time value stored as text in format "HH:MM" or DBNull/Nothing/empty string</param>
    Protected Shared Function CombinedDateTime(dateCol As Date, timeCol As String) As Date
        ' A missing or empty time leaves the date unchanged, so a slot without THISTIME starts at
        ' midnight.
        If Convert.IsDBNull(timeCol) OrElse String.IsNullOrEmpty(timeCol) Then Return dateCol

        ' The parsed time of day is added to the date; for example a day plus "14:30" gives that
        ' day at 14:30.
        Return dateCol.Add(TimeColToDateTime(timeCol).TimeOfDay)
    End Function

    ''' <summary>
    ''' Derives a slot's status from AP_STATE plus the time and patient columns of the current row.
    ''' appointment_slots uses it for filtering and LoadFullAppointmentObject for the reported
    ''' status.
    ''' </summary>
    Private Function CalculateSlotStatus(reader As OdbcDataReader) As AppointmentSlotInFull.SlotStatus
        Select Case reader("AP_STATE")
            ' For pending slots the checks run from furthest progressed to least: seen, then
            ' arrived, then booked, then colour. For example a row with TIMEARRIVED set and
            ' TIMESEEN null is Waiting even if PATIENTID is 0.
            Case AP_STATE.PendingAttendance
                If Not Convert.IsDBNull(reader("TIMESEEN")) Then
                    Return AppointmentSlotInFull.SlotStatus.BeingSeen
                ElseIf Not Convert.IsDBNull(reader("TIMEARRIVED")) Then
                    Return AppointmentSlotInFull.SlotStatus.Waiting
                ElseIf IfNull(reader("PATIENTID"), 0) <> 0 Then
                    Return AppointmentSlotInFull.SlotStatus.Booked
                ElseIf reader("APPTCOLOR") <> APPTCOLOR.Normal Then
                    Return AppointmentSlotInFull.SlotStatus.Unavailable
                Else
                    Return AppointmentSlotInFull.SlotStatus.Available
                End If
            ' Attended slots are Left once TIMELEFT is set and BeingSeen otherwise, matching how
            ' UpdateSlotStatus writes those two states.
            Case AP_STATE.Attended
                If Not Convert.IsDBNull(reader("TIMELEFT")) Then
                    Return AppointmentSlotInFull.SlotStatus.Left
                End If
                Return AppointmentSlotInFull.SlotStatus.BeingSeen
            Case AP_STATE.Cancelled
                Return AppointmentSlotInFull.SlotStatus.Cancelled
            Case AP_STATE.DidNotAttend
                Return AppointmentSlotInFull.SlotStatus.DNA
            Case Else
                ' An unknown state throws, which fails the whole request that is reading the row.
                Throw New Exception("Unexpected AP_DATA.AP_STATE")
        End Select
    End Function

    ''' <summary>
    ''' Fills the fields shared by brief and full slots: the id from date, time, user and location,
    ''' the patient, and the start time. A slot with no id and no names has no patient; one with
    ''' names but no id keeps PatientId empty and shows a name instead.
    ''' </summary>
    Private Sub LoadBriefAppointmentObject(ByVal reader As OdbcDataReader, slot As AppointmentSlotInBrief)
        If reader Is Nothing Then Throw New ArgumentNullException("reader")
        If slot Is Nothing Then Throw New ArgumentNullException("slot")

        slot.Id = New AppointmentSlotId(reader).ToString

        ' All three patient columns must be empty before the slot is treated as having no patient.
        If IfNull(reader("PATIENTID"), 0) = 0 AndAlso
        Convert.IsDBNull(reader("PATIENTFORENAME")) AndAlso
        Convert.IsDBNull(reader("PATIENTSURNAME")) Then
            slot.PatientId = Nothing
            slot.PatientName = Nothing
        Else
            ' A null PATIENTID becomes "0" here, which the next test treats as an unregistered
            ' patient.
            slot.PatientId = IfNull(reader("PATIENTID"), 0)
            If slot.PatientId = "0" Then
                slot.PatientId = Nothing

                Dim forename = CStr(IfNull(reader("PATIENTFORENAME"), Nothing))
                Dim surname = CStr(IfNull(reader("PATIENTSURNAME"), Nothing))

                ' The name is written as surname, then ", " and forename when a forename exists,
                ' for example "SURNAME, FORENAME".
                slot.PatientName = surname
                If Not String.IsNullOrEmpty(forename) Then
                    slot.PatientName &= ", " & forename
                End If

                If String.IsNullOrEmpty(slot.PatientName) Then
                    ' Used when the slot carries neither an id nor any name text, for example
                    ' names stored as empty strings.
                    slot.PatientName = "* Unregistered Patient"
                End If
            End If
        End If

        ' Duration is not taken from the row, so it is left unset.
        slot.StartTime = CombinedDateTime(reader("APPDATE"), reader("THISTIME"))
        slot.Duration = Nothing
    End Sub

    ''' <summary>
    ''' Adds the full-detail fields on top of LoadBriefAppointmentObject, so the brief fields must
    ''' be filled first.
    ''' </summary>
    Private Sub LoadFullAppointmentObject(ByVal reader As OdbcDataReader, slot As AppointmentSlotInFull)
        If reader Is Nothing Then Throw New ArgumentNullException("reader")
        If slot Is Nothing Then Throw New ArgumentNullException("slot")

        LoadBriefAppointmentObject(reader, slot)

        ' Session type 0 is reported as type "0" named "BREAK"; book_appointment refuses these
        ' slots.
        If reader("SESSIONTYPE") = 0 Then
            slot.TypeId = CStr(0)
            slot.TypeDescription = "BREAK"
        Else
            slot.TypeId = reader("SESSIONTYPE")
            ' SLOTTYPENAME comes from the AP_PLACE join in appointment_slot, so this method needs
            ' a query that selects that alias.
            slot.TypeDescription = CStr(IfNull(reader("SLOTTYPENAME"), Nothing))
        End If

        slot.SiteId = reader("LOCATION")
        ' The slot's USERID is the only session holder added.
        slot.SessionHolders.Add(reader("USERID"))
        slot.ConsultingRoomId = reader("ROOM")

        ' Premiere doesn't offer multiple notes
        If Not Convert.IsDBNull(reader("PATIENTTEXT")) Then
            ' Stored under the "notes" context, the single context advertised by
            ' appointment_configuration and the one read by book_appointment.
            slot.Notes.Add("notes", CStr(reader("PATIENTTEXT")))
        End If

        If Not Convert.IsDBNull(reader("TIMEARRIVED")) Then
            ' Arrival and departure are placed on the slot's own day, using only the time of day
            ' from the text column.
            slot.ArrivalTime = slot.StartTime.Date.Add(TimeColToDateTime(reader("TIMEARRIVED")).TimeOfDay)
        End If

        If Not Convert.IsDBNull(reader("TIMELEFT")) Then
            slot.DepartureTime = slot.StartTime.Date.Add(TimeColToDateTime(reader("TIMELEFT")).TimeOfDay)
        End If

        slot.ConsultingStaffId = Nothing

        ' Status is computed last from the same row, using the rules in CalculateSlotStatus.
        slot.Status = CalculateSlotStatus(reader)
    End Sub

    ''' <summary>
    ''' Moves a booked slot to a new attendance state. It reads the current times, requires exactly
    ''' one slot row for that patient, works out the new times, and writes them back with one UPDATE
    ''' whose affected row count must be 1.
    ''' </summary>
    Private Function UpdateSlotStatus(slotId As AppointmentSlotId, patientId As Integer, newStatus As Integer) As String
        Dim presentDateTime As DateTime = DateTime.Now()
        Dim arrivedDateTime As DateTime
        Dim seenDateTime As DateTime
        Dim leftDateTime As DateTime
        Dim apState As AP_STATE

        ' {0} is used twice, once as the day and once as the time, so one date value identifies
        ' the slot; the PATIENTID match means only the booked patient's slot can change.
        Const selectSql = "SELECT * FROM AP_DATA WHERE APPDATE='{0:d-MMM-yyyy}' AND THISTIME='{0:HH:mm}' AND USERID={1} AND LOCATION={2} AND PATIENTID={3}"
        Using command = NewCommand(selectSql, slotId.AppointmentDate, slotId.UserId, slotId.LocationId, patientId)
            Using reader = command.ExecuteReader
                If Not reader.Read Then Return XML_Error("UpdateSlotStatus", "Appointment slot not found", slotId.ToString)

                ' Missing times come back as Date.MinValue, which the Select below and the UPDATE
                ' builder treat as NULL.
                arrivedDateTime = TimeColToDateTime(reader("TIMEARRIVED"))
                seenDateTime = TimeColToDateTime(reader("TIMESEEN"))
                leftDateTime = TimeColToDateTime(reader("TIMELEFT"))

                ' A second row means the key is not unique, and nothing is updated.
                If reader.Read Then Return XML_Error("UpdateSlotStatus", "Multiple matching appointment slots found", slotId.ToString)
            End Using
        End Using

        ' Booked clears every time; Waiting sets arrival to now; BeingSeen keeps any earlier
        ' arrival and sets seen to now; Left fills any missing arrival or seen time and sets left
        ' to now; DNA changes only the state and keeps the times.
        Select Case newStatus
            Case AppointmentSlotInFull.SlotStatus.Booked
                arrivedDateTime = Date.MinValue
                seenDateTime = Date.MinValue
                leftDateTime = Date.MinValue
                apState = AP_STATE.PendingAttendance

            Case AppointmentSlotInFull.SlotStatus.Waiting
                arrivedDateTime = presentDateTime
                seenDateTime = Date.MinValue
                leftDateTime = Date.MinValue
                apState = AP_STATE.PendingAttendance

            Case AppointmentSlotInFull.SlotStatus.BeingSeen
                If arrivedDateTime = Date.MinValue Then arrivedDateTime = presentDateTime
                seenDateTime = presentDateTime
                leftDateTime = Date.MinValue
                apState = AP_STATE.Attended

            Case AppointmentSlotInFull.SlotStatus.Left
                If arrivedDateTime = Date.MinValue Then arrivedDateTime = presentDateTime
                If seenDateTime = Date.MinValue Then seenDateTime = presentDateTime
                leftDateTime = presentDateTime
                apState = AP_STATE.Attended

            Case AppointmentSlotInFull.SlotStatus.DNA
                apState = AP_STATE.DidNotAttend

            Case Else
                ' Cancelled never gets here, since appointment_slot_status sends it to CancelSlot;
                ' any other value is refused.
                Return XML_Error("UpdateSlotStatus", "Argument error", "newStatus only allowed to be Booked, Waiting, BeingSeen, Left or DidNotAttend")
        End Select

        Const updateSqlBuilder = "UPDATE AP_DATA SET"
        ' Placeholders {4} to {6} are added only for times that are set, and String.Format ignores
        ' unused arguments. For example Waiting at 10:15 gives TIMEARRIVED='10:15', TIMESEEN=NULL,
        ' TIMELEFT=NULL, AP_STATE=0.
        Dim updateSql As New StringBuilder(updateSqlBuilder)
        If arrivedDateTime = Date.MinValue Then
            updateSql.Append(" TIMEARRIVED=NULL")
        Else
            updateSql.Append(" TIMEARRIVED='{4:HH:mm}'")
        End If
        If seenDateTime = Date.MinValue Then
            updateSql.Append(", TIMESEEN=NULL")
        Else
            updateSql.Append(", TIMESEEN='{5:HH:mm}'")
        End If
        If leftDateTime = Date.MinValue Then
            updateSql.Append(", TIMELEFT=NULL")
        Else
            updateSql.Append(", TIMELEFT='{6:HH:mm}'")
        End If
        updateSql.Append(", AP_STATE={7}")
        ' The WHERE clause repeats the select's slot and patient match, so the update hits the
        ' same row that was just checked.
        updateSql.Append(" WHERE APPDATE='{0:d-MMM-yyyy}' AND THISTIME='{0:HH:mm}' AND USERID={1} AND LOCATION={2} AND PATIENTID={3}")

        ' The argument order is fixed by the placeholder numbers used above: slot key 0 to 3, the
        ' three times 4 to 6, the state 7.
        Using updateCommand = NewCommand(updateSql.ToString, slotId.AppointmentDate, slotId.UserId, slotId.LocationId, patientId, arrivedDateTime, seenDateTime, leftDateTime, CInt(apState))
            ' 0 rows means the slot changed or vanished after the read; more than 1 reports
            ' duplicates, and only exactly 1 is success.
            Select Case updateCommand.ExecuteNonQuery
                Case 0
                    Return XML_Error("UpdateSlotStatus", "Appointment slot not found", slotId.ToString)
                Case 1
                    Return "<result>OK</result>"
                Case Else
                    Return XML_Error("UpdateSlotStatus", "Multiple matching appointment slots found", slotId.ToString)
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Frees a booked slot by clearing the patient, booking and attendance columns and resetting
    ''' the state to pending. It matches on PATIENTID, so only the patient who holds the booking can
    ''' be cancelled; otherwise 0 rows change and "not found (or perhaps booked)" is returned.
    ''' </summary>
    Private Function CancelSlot(slotId As AppointmentSlotId, patientId As Integer) As String
        ' Do everything required to reinstate the appointment slot

        Const updateSql = "UPDATE AP_DATA SET PATIENTID=0, TIMEARRIVED=NULL, TIMESEEN=NULL, TIMELEFT=NULL, NOTES=NULL, PATIENTSURNAME=NULL, PATIENTFORENAME=NULL, PATIENTTEXT=NULL, DATEMADE=NULL, TIMEMADE=NULL, MADEBY=NULL, AP_STATE={4} WHERE APPDATE='{0:d-MMM-yyyy}' AND THISTIME='{0:HH:mm}' AND USERID={1} AND LOCATION={2} AND PATIENTID={3}"
        Using updateCommand = NewCommand(updateSql, slotId.AppointmentDate, slotId.UserId, slotId.LocationId, patientId, CInt(AP_STATE.PendingAttendance))
            Select Case updateCommand.ExecuteNonQuery
                Case 0
                    Return XML_Error("CancelSlot", "Appointment slot not found (or perhaps booked)", slotId.ToString)
                Case 1
                    Return "<result>OK</result>"
                Case Else
                    Return XML_Error("CancelSlot", "Multiple matching appointment slots found", slotId.ToString)
            End Select
        End Using
    End Function

#Region "Patient Demographics"

    Public Function patient_referral_set(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        ' Check mode answers "yes"; otherwise the shared module's referral handler does the work.
        If bIsTest Then Return "yes"

        Return XML_Patient_Referral_Set(oNode)
    End Function

    ''' <summary>
    ''' Lists every USERDETAILS row as a staff element, cached as one string under a fixed key.
    ''' Forenames are split into a first name and the rest; consult and active are worked out from
    ''' USERFUNCTION and USERSTATUS.
    ''' </summary>
    Public Function staff_list(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Const cacheKey As String = "staff_list"
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)

        ' Any non-empty cached string is returned as the full answer without querying.
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Using command = NewCommand("SELECT * FROM USERDETAILS")
                Using reader = command.ExecuteReader
                    Dim result = New StringBuilder
                    With NewXMLWriter(result)
                        Do While reader.Read
                            Dim strForename = CStr(IfNull(reader("FORENAMES"), String.Empty))
                            Dim strMidnames = strForename
                            ' The first space splits the names: "AAA BBB CCC" gives forename "AAA"
                            ' and middlenames "BBB CCC"; with no space the middle names are empty.
                            If InStr(1, strForename, " ") <> 0 Then strForename = Left(strForename, InStr(1, strForename, " ") - 1)
                            If InStr(1, strMidnames, " ") <> 0 Then
                                strMidnames = Right(strMidnames, Len(strMidnames) - InStr(1, strMidnames, " "))
                            Else
                                strMidnames = ""
                            End If

                            .WriteStartElement("staff")
                            ' USERNO is the staff id that other requests accept as staff_id.
                            .WriteAttributeString("ID", reader("USERNO"))
                            .WriteElementString("staff_guid", Nothing)
                            .WriteElementString("title", CleanText(IfNull(reader("TITLE"), Nothing)))
                            ' Initials are taken from the whole FORENAMES text, not from the split
                            ' first name.
                            .WriteElementString("initials", CleanText(GetInitials(CStr(IfNull(reader("FORENAMES"), Nothing)), "")))
                            .WriteElementString("forename", CleanText(strForename))
                            .WriteElementString("middlenames", CleanText(strMidnames))
                            .WriteElementString("surname", CleanText(IfNull(reader("SURNAME"), Nothing)))
                            ' A missing sex is written as "U"; any stored value is written
                            ' unchanged.
                            .WriteElementString("sex", CStr(IfNull(reader("SEX"), "U")))
                            .WriteElementString("mnemonic", CleanText(IfNull(reader("LOGIN"), Nothing)))
                            .WriteElementString("consult", IIf(IsAConsultant(CStr(IfNull(reader("USERFUNCTION"), Nothing))), "yes", "no"))
                            .WriteElementString("active", IIf(InterbaseCharToBoolean(reader("USERSTATUS")), "yes", "no"))
                            .WriteElementString("category", CleanText(IfNull(reader("USERFUNCTION"), Nothing)))
                            .WriteEndElement()
                        Loop
                        ' Closing flushes the writer into result before the string is cached and
                        ' returned.
                        .Close()

                        If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result.ToString)
                        Return result.ToString
                    End With
                End Using
            End Using
        Catch ex As Exception
            ' One bad row, such as an unexpected USERSTATUS, turns the whole list into a single
            ' error.
            Return XML_Error("staff_list", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns up to size patient ids, in ascending order, starting from the first id at or above
    ''' start. oNodeSize holds the start attribute and oNodeStart the size attribute, and they are
    ''' parsed in that pairing below. For example start=100, size=3 returns the first three
    ''' PATIENTIDs that are 100 or more, which need not be consecutive.
    ''' </summary>
    Public Function patient_list(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"
        Dim oNodeSize As XmlNode = oNode.Attributes.GetNamedItem("start")
        Dim oNodeStart As XmlNode = oNode.Attributes.GetNamedItem("size")
        If oNodeSize Is Nothing OrElse oNodeStart Is Nothing Then Return XML_Error("patient_list", "Missing attributes", "The XML is missing some required information")

        Dim strPatientStart As Integer
        Dim strPatientSize As Integer

        ' Start needs only to be numeric, so zero or negative values list from the lowest id.
        If Not Integer.TryParse(oNodeSize.InnerText, strPatientStart) Then Return XML_Error("patient_list", "Invalid start attribute", "Must be numeric")

        ' Size must be positive; the loop counts it down to stop reading.
        If Not Integer.TryParse(oNodeStart.InnerText, strPatientSize) OrElse strPatientSize <= 0 Then Return XML_Error("patient_list", "Invalid size attribute", "Must be numeric and > 0")

        ' Start and size together form the cache key, so every page is cached on its own.
        Dim cacheKey As String = String.Join("|", {
                                             "patient_list",
                                             strPatientStart,
                                             strPatientSize
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Using command = NewCommand("SELECT * FROM PATMAIN WHERE PATIENTID >= {0} ORDER BY PATIENTID ASC", strPatientStart)
                Using reader = command.ExecuteReader
                    Dim result As New StringBuilder
                    With NewXMLWriter(result)
                        Do While reader.Read AndAlso strPatientSize > 0
                            strPatientSize -= 1
                            .WriteElementString("id", CStr(IfNull(reader("PATIENTID"), Nothing)))
                        Loop
                        .Close()

                        If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result.ToString)
                        Return result.ToString
                    End With
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("patient_list", ex)
        End Try
    End Function

    ''' <summary>
    ''' Lists the ids of patients whose demographics changed within a day range. Missing dates
    ''' default to a fixed early start and today; only type "demographic" is implemented, and the
    ''' other known types return "Not supported".
    ''' </summary>
    Public Function patient_changed(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim dtStart As Date = New Date(1900, 1, 1)
        Dim dtEnd As Date = Date.Today

        ' First check inputs
        If ChkXMLAttribute(oNode.Attributes("dtg_start")) <> "" Then
            Try
                ' Parsed against the shared INPUT_ATTRIBUTE_DATE_FORMATS list with the invariant
                ' culture; a parse failure returns the parser's message.
                dtStart = Date.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg_start")), INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Return XML_Error("patient_changed", "Bad start date attribute", ex.Message)
            End Try
        End If
        ' Times are dropped from both ends so the range covers whole days.
        dtStart = dtStart.Date

        If ChkXMLAttribute(oNode.Attributes("dtg_end")) <> "" Then
            Try
                dtEnd = Date.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg_end")), INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Return XML_Error("patient_changed", "Bad end date attribute", ex.Message)
            End Try
        End If
        dtEnd = dtEnd.Date

        ' Equal start and end days are allowed and select a single day.
        If dtStart > dtEnd Then
            Return XML_Error("patient_changed", "Bad date attributes", "You have specified an End date that is before the start date")
        End If

        Dim strType As String
        strType = ChkXMLAttribute(CType(oNode.Attributes.GetNamedItem("type"), XmlAttribute))

        Select Case strType
            Case "demographic"

                Dim cacheKey As String = String.Join("|", {
                                                     "patient_changed",
                                                     dtStart.ToString("yyyyMMdd"),
                                                     dtEnd.ToString("yyyyMMdd"),
                                                     strType
                                                     })
                Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
                If cacheResult <> String.Empty Then Return cacheResult

                Try
                    ' BETWEEN includes both end days, so a change on the end day is listed.
                    Using command = NewCommand("SELECT * FROM PATMAIN WHERE PDUPDATED BETWEEN '{0:d-MMM-yyyy}' AND '{1:d-MMM-yyyy}'", dtStart, dtEnd)
                        Using reader = command.ExecuteReader
                            Dim result As New StringBuilder
                            With NewXMLWriter(result)
                                Do While reader.Read
                                    .WriteElementString("id", CStr(IfNull(reader("PATIENTID"), Nothing)))
                                Loop
                                .Close()

                                If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result.ToString)
                                Return result.ToString
                            End With
                        End Using
                    End Using
                Catch ex As Exception
                    Return XML_Error("patient_changed", ex)
                End Try

            Case "clinical", "referral", "request"
                Return XML_Error("patient_changed", "Not supported", "patient_changed with type=clinical, referral or request is on the TODO list")

            ' An empty or missing type gets its own message, distinct from an unknown type.
            Case ""
                Return XML_Error("patient_changed", "Bad attribute", "A value is required for ""type""")

            Case Else
                Return XML_Error("patient_changed", "Bad attribute", "Unrecognised type attribute")

        End Select
    End Function

    ''' <summary>
    ''' Writes one patient's personal, registration, address and contact details from PATMAIN, with
    ''' religion and grid reference from PATOTHER and a date of death from PATREGISTRATION. The
    ''' PATMAIN and PATOTHER readers stay open together until the XML is complete.
    ''' </summary>
    Public Function patient_demographic(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String

        If bIsTest Then Return "yes"

        Dim oNodeId As XmlNode = oNode.Attributes.GetNamedItem("id")
        If oNodeId Is Nothing Then Return XML_Error("patient_demographic", "Missing id attribute", "The XML is missing some required information")

        Dim patientId As Integer
        If Not Integer.TryParse(oNodeId.InnerText, patientId) OrElse patientId <= 0 Then
            Return XML_Error("patient_demographic", "Invalid id attribute", "Must be numeric and > 0")
        End If

        Dim cacheKey As String = String.Join("|", {"patient_demographic", patientId})
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Using mainCommand = NewCommand("SELECT * FROM PATMAIN WHERE PATIENTID={0}", patientId)
                Using mainReader = mainCommand.ExecuteReader
                    ' Get patient data
                    Using otherCommand = NewCommand("SELECT * FROM PATOTHER WHERE PATIENTID={0}", patientId)
                        Using otherReader = otherCommand.ExecuteReader
                            ' The patient row is required; a missing PATOTHER row only leaves
                            ' religion and position empty.
                            If Not mainReader.Read Then
                                Return XML_Error("patient_demographic", "Record not found in PATMAIN", "Patient not found")
                            End If

                            Dim strPatReligion As String
                            Dim strPatPos As String
                            If otherReader.HasRows Then
                                ' Only the first PATOTHER row is used.
                                otherReader.Read()
                                strPatReligion = CStr(IfNull(otherReader("RELIGION"), Nothing))
                                strPatPos = CStr(IfNull(otherReader("PATGRIDREF"), Nothing))
                            End If

                            ' A null REGSTATUS counts as 0, which also triggers the
                            ' PATREGISTRATION lookup below.
                            Dim regStatus As Integer = IfNull(mainReader("REGSTATUS"), 0)
                            Dim dtDeadDate As Date?
                            If regStatus = 0 OrElse regStatus = 3 Then
                                ' Ordered by ODATE, so the earliest matching registration row
                                ' gives dtDeadDate, which is written as dod.
                                Using deathCommand = NewCommand("SELECT * FROM PATREGISTRATION WHERE PATIENTID={0} AND REGSTATUS IN (0, 3) AND CLOSUREREASON=1 ORDER BY ODATE ASC", patientId)
                                    Using deathReader = deathCommand.ExecuteReader
                                        If deathReader.HasRows Then
                                            deathReader.Read()
                                            dtDeadDate = deathReader("ODATE")
                                        End If
                                    End Using
                                End Using
                            End If

                            Dim strPatForen = CStr(IfNull(mainReader("FORENAMES"), String.Empty))
                            Dim strPatMidNa = strPatForen
                            ' Same first-space split as staff_list: "AAA BBB CCC" gives forename
                            ' "AAA" and middle names "BBB CCC".
                            If InStr(1, strPatForen, " ") <> 0 Then strPatForen = Left(strPatForen, InStr(1, strPatForen, " ") - 1)
                            If InStr(1, strPatMidNa, " ") <> 0 Then
                                strPatMidNa = Right(strPatMidNa, Len(strPatMidNa) - InStr(1, strPatMidNa, " "))
                            Else
                                strPatMidNa = ""
                            End If

                            Dim patTel As defTelephone, patMob As defTelephone
                            ' PHONE goes to patTel and WORKPHONE to patMob; a null column leaves
                            ' that structure at its default with no number.
                            If Not Convert.IsDBNull(mainReader("PHONE")) Then patTel = GetTelephoneParts(CStr(mainReader("PHONE")))
                            If Not Convert.IsDBNull(mainReader("WORKPHONE")) Then patMob = GetTelephoneParts(CStr(mainReader("WORKPHONE")))

                            ' Pull results together
                            Dim result As New StringBuilder

                            With NewXMLWriter(result)
                                .WriteStartElement("personal")

                                .WriteElementString("title", CleanText(IfNull(mainReader("TITLE"), Nothing)))
                                .WriteElementString("initials", CleanText(GetInitials(CStr(IfNull(mainReader("FORENAMES"), Nothing)), "")))
                                .WriteElementString("forename", CleanText(strPatForen))
                                .WriteElementString("middlenames", CleanText(strPatMidNa))
                                .WriteElementString("surname", CleanText(IfNull(mainReader("SURNAME"), Nothing)))
                                .WriteElementString("alias", Nothing)
                                If Convert.IsDBNull(mainReader("SEX")) Then
                                    .WriteElementString("sex", Nothing)
                                Else
                                    Dim SEX As Char = mainReader("SEX")
                                    ' F and M, in either case, are written as stored; any other
                                    ' value is written as "I", and a null gives an empty element.
                                    Select Case UCase(SEX)
                                        Case "F", "M"
                                            .WriteElementString("sex", SEX)
                                        Case Else
                                            .WriteElementString("sex", "I")
                                    End Select
                                End If
                                If Convert.IsDBNull(mainReader("DOFB")) Then
                                    .WriteElementString("dob", Nothing)
                                Else
                                    Dim PDoB = CDate(mainReader("DOFB"))
                                    .WriteElementString("dob", PDoB.ToString("yyyy-MM-dd"))
                                End If
                                ' dod is written only when the PATREGISTRATION lookup found a row.
                                If dtDeadDate Is Nothing Then
                                    .WriteElementString("dod", Nothing)
                                Else
                                    .WriteElementString("dod", dtDeadDate.Value.ToString("yyyy-MM-dd"))
                                End If
                                .WriteElementString("nhs", IfNull(mainReader("NHSNO"), Nothing))
                                .WriteElementString("ethnicity", Nothing)
                                .WriteElementString("religion", CleanText(strPatReligion))
                                .WriteElementString("language_list", Nothing)

                                .WriteEndElement()  ' personal

                                ' Registration
                                .WriteStartElement("registration")
                                ' current is derived from REGSTATUS through IsCurrent.
                                .WriteElementString("current", IIf(IsCurrent(regStatus), "yes", "no"))
                                .WriteElementString("patient_guid", Nothing)
                                .WriteElementString("reg_gp_id", IfNull(mainReader("REGISTEREDGP"), Nothing))
                                .WriteElementString("reg_gp_guid", Nothing)
                                .WriteElementString("usual_gp_id", IfNull(mainReader("GPUSUALLYSEEN"), Nothing))
                                .WriteElementString("usual_gp_guid", Nothing)

                                .WriteEndElement()  ' registration

                                ' Demographic stuff
                                .WriteStartElement("address_list")
                                ' Home address
                                .WriteStartElement("address")
                                .WriteStartElement("postal")
                                ' The postal element's id is the patient id.
                                .WriteAttributeString("id", patientId)
                                .WriteElementString("title", "home")
                                .WriteElementString("address_1", CleanText(IfNull(mainReader("ADDRESS1"), Nothing)))
                                .WriteElementString("address_2", CleanText(IfNull(mainReader("ADDRESS2"), Nothing)))
                                .WriteElementString("address_3", CleanText(IfNull(mainReader("ADDRESS3"), Nothing)))
                                .WriteElementString("address_4", CleanText(IfNull(mainReader("ADDRESS4"), Nothing)))
                                .WriteElementString("address_5", CleanText(IfNull(mainReader("ADDRESS5"), Nothing)))
                                .WriteElementString("postcode", CleanText(IfNull(mainReader("POSTCODE"), Nothing)))
                                .WriteElementString("country", Nothing)
                                .WriteEndElement()  ' postal

                                .WriteElementString("position", CleanText(strPatPos))

                                .WriteStartElement("contact_list")
                                ' A land-line PHONE is written in the home address's contact list,
                                ' which is why the top-level list below skips it.
                                If patTel.Type = "land" Then
                                    .WriteRaw(GetTelephoneXML(patTel, patientId, "Home"))
                                End If
                                .WriteEndElement()  ' contact_list
                                .WriteEndElement()  ' address
                                .WriteEndElement()  ' address_list

                                .WriteStartElement("contact_list")
                                ' In the top-level list a mobile PHONE is labelled "Mobile
                                ' telephone" and any other non-land type has no label.
                                If Not String.IsNullOrEmpty(patTel.Number) Then
                                    Select Case patTel.Type
                                        Case "land"
                                            ' done earlier in the home address
                                        Case "mobile"
                                            .WriteRaw(GetTelephoneXML(patTel, patientId, "Mobile telephone"))
                                        Case Else
                                            .WriteRaw(GetTelephoneXML(patTel, patientId, ""))
                                    End Select
                                End If
                                If Not String.IsNullOrEmpty(patMob.Number) Then
                                    ' WORKPHONE is labelled "Mobile telephone" when its type is
                                    ' mobile, and "Work" otherwise.
                                    Select Case patMob.Type
                                        Case "mobile"
                                            .WriteRaw(GetTelephoneXML(patMob, patientId, "Mobile telephone"))
                                        Case Else
                                            .WriteRaw(GetTelephoneXML(patMob, patientId, "Work"))
                                    End Select
                                End If
                                .WriteEndElement()  ' contact_list

                                ' Close must run before result is read, or the last buffered
                                ' elements are missing.
                                .Close()

                                If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result.ToString)
                                Return result.ToString
                            End With
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("patient_demographic", ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Lists one patient's slots between start and end, both inclusive and to the minute, as brief
    ''' slots. Both bounds must use "yyyy-MM-dd HH:mm:ss", and the patient id must be positive.
    ''' </summary>
    Public Function patient_appointments(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim oPatientId As XmlNode = oNode.Attributes.GetNamedItem("patient_id")
        Dim oStart As XmlNode = oNode.Attributes.GetNamedItem("start")
        Dim oEnd As XmlNode = oNode.Attributes.GetNamedItem("end")

        If oPatientId Is Nothing OrElse
            oStart Is Nothing OrElse
            oEnd Is Nothing Then
            Return XML_Error("patient_appointments", "Missing attributes", "The XML is missing some required information")
        End If


        Dim PatientId As Integer
        If Not Integer.TryParse(oPatientId.InnerText, PatientId) OrElse PatientId <= 0 Then
            Return XML_Error("patient_appointments", "Invalid patient_id attribute", "Must be numeric and > 0")
        End If

        Dim strgApptStart As DateTime
        Dim strgApptEnd As DateTime

        If Not DateTime.TryParseExact(oStart.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, strgApptStart) Then Return XML_Error("patient_appointments", "Invalid attribute", "The start attribute could not be converted to a date/time")
        If Not DateTime.TryParseExact(oEnd.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, strgApptEnd) Then Return XML_Error("patient_appointments", "Invalid attribute", "The end attribute could not be converted to a date/time")

        ' The key keeps the bounds to the minute, which is the precision the SQL compares at.
        Dim cacheKey As String = String.Join("|", {
                                             "patient_appointments",
                                             PatientId,
                                             strgApptStart.ToString("yyyyMMddHHmm"),
                                             strgApptEnd.ToString("yyyyMMddHHmm")
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Dim appointments As New AppointmentSlotList
            ' The range is split across the date and text time columns: on the start day the time
            ' must be at or after the start time, on the end day at or before the end time, and
            ' any day between is included whole. THISTIME is compared as text, which orders
            ' correctly because "HH:mm" is zero-padded.
            Using command = NewCommand("SELECT slot.* FROM AP_DATA slot WHERE slot.PATIENTID={0} AND ((slot.APPDATE='{1:d-MMM-yyyy}' AND slot.THISTIME>='{1:HH:mm}') OR slot.APPDATE>'{1:d-MMM-yyyy}') AND ((slot.APPDATE='{2:d-MMM-yyyy}' AND slot.THISTIME<='{2:HH:mm}') OR slot.APPDATE<'{2:d-MMM-yyyy}')", PatientId, strgApptStart, strgApptEnd)
                Using reader = command.ExecuteReader
                    Do While reader.Read
                        Dim info As New AppointmentSlotInBrief
                        LoadBriefAppointmentObject(reader, info)
                        appointments.Add(info)
                    Loop
                End Using
            End Using

            ' The list's ToXML produces the fragment that is cached and returned.
            Dim result As String = appointments.ToXML

            If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result)

            Return result
        Catch ex As Exception
            Return XML_Error("patient_appointments", ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds one MEDLOGOBSERV row inside the caller's transaction. EDATE repeats the observation
    ''' date and ETIME is written unquoted as "HHmm" digits. observationName is not escaped, and the
    ''' only callers pass the fixed names "Free Text" and "Hyperlink".
    ''' </summary>
    Private Function InsertObservation(tx As OdbcTransaction, patientId As Integer, attachDate As Date, visitId As Integer, observationId As Integer, observationName As String, linkId As Integer) As Boolean
        Using command = NewCommand("INSERT INTO MEDLOGOBSERV (PATIENTID,ODATE,VISITNO,OBSERVNO,OBSERVNAME,LINKNO,EDATE,ETIME,EUSER) VALUES ({0},'{1:d-MMM-yyyy}',{2},{3},'{4}',{5},'{1:d-MMM-yyyy}',{1:HHmm},1)", patientId, attachDate, visitId, observationId, observationName, linkId)
            command.Transaction = tx
            ' True only when exactly one row was inserted; patient_attach stops on False.
            Return command.ExecuteNonQuery = 1
        End Using
    End Function

    Private Function InsertFreeText(tx As OdbcTransaction, patientId As Integer, attachDate As Date, visitId As Integer, observationId As Integer, text As String) As Boolean
        ' Single quotes in the text are doubled so they stay inside the SQL literal.
        Using command = NewCommand("INSERT INTO FREETEXT (PATIENTID,ODATE,VISITNO,OBSERVNO,TLINE) VALUES ({0}, '{1:d-MMM-yyyy}', {2}, {3}, '{4}')", patientId, attachDate, visitId, observationId, text.Replace("'", "''"))
            command.Transaction = tx
            Return command.ExecuteNonQuery = 1
        End Using
    End Function

    ''' <summary>
    ''' Files a document or note in a patient's record. It validates input and decodes any file,
    ''' writes the file, locks the record in CONTROLOCK, then inserts a visit, observations and text
    ''' or hyperlink rows in one transaction. The lock is always removed, and the file is deleted
    ''' unless the transaction committed.
    ''' </summary>
    Public Function patient_attach(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        ' With dry_run="yes" the request is validated and any base64 decoded, but nothing is
        ' written.
        Dim dryRun As Boolean = (ChkXMLAttribute(CType(oNode.Attributes.GetNamedItem("dry_run"), XmlAttribute)) = "yes")

        Dim oNodePatId As XmlNode = oNode.Attributes.GetNamedItem("id")
        If oNodePatId Is Nothing Then Return XML_Error("patient_attach", "Missing id attribute", "The XML is missing some required information")

        Dim patientId As Integer
        If Not Integer.TryParse(oNodePatId.InnerText, patientId) OrElse patientId <= 0 Then
            Return XML_Error("patient_attach", "Invalid id attribute", "Must be numeric and > 0")
        End If

        ' staff_id is read from a child element, not an attribute, and becomes PERSONSEEN on the
        ' new visit.
        Dim oNodeStaffId As XmlNode = oNode.SelectSingleNode("staff_id")
        If oNodeStaffId Is Nothing Then Return XML_Error("patient_attach", "Missing staff_id attribute", "The XML is missing some required information")

        Dim staffId As Integer
        If Not Integer.TryParse(oNodeStaffId.InnerText, staffId) OrElse staffId <= 0 Then
            Return XML_Error("patient_attach", "Invalid staff_id attribute", "Must be numeric and > 0")
        End If

        Dim dateOut As Date
        ' With no dtg element the entry is dated today.
        If oNode.SelectSingleNode("dtg") Is Nothing Then
            dateOut = Date.Today
        Else
            Try
                dateOut = Date.ParseExact(ChkXMLNode(oNode.SelectSingleNode("dtg")), INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Return XML_Error("patient_attach", "Bad <dtg> element", ex.Message)
            End Try
        End If
        Dim strgAttachHead As String = ChkXMLNode(oNode.SelectSingleNode("heading"))
        ' Text over 255 characters is cut to 252 plus "...", exactly 255; a 300-character heading
        ' becomes 255.
        If strgAttachHead.Length > 255 Then strgAttachHead = strgAttachHead.Substring(0, 252) & "..."

        Dim strgAttachShort As String = ChkXMLNode(oNode.SelectSingleNode("title"))
        If strgAttachShort.Length > 255 Then strgAttachShort = strgAttachShort.Substring(0, 252) & "..."

        Dim strgAttach As String = ChkXMLNode(oNode.SelectSingleNode("detail"))
        If strgAttach.Length > 255 Then strgAttach = strgAttach.Substring(0, 252) & "..."
        ' detail is required, because it becomes either the final free-text line or the hyperlink
        ' description.
        If String.IsNullOrEmpty(strgAttach) Then Return XML_Error("patient_attach", "Invalid attribute", "Value required  for ""detail"" element")

        ' bFileWritten drives the cleanup in the outer Finally; it is true only between writing
        ' the file and committing.
        Dim bFileWritten As Boolean = False, strgAttachFileOut As String = Nothing
        Dim relativePath As String = Nothing, strgAttachFileName As String = Nothing
        Try
            Dim fileNode = oNode.SelectSingleNode("file")
            If fileNode Is Nothing Then
                ' A dry run with no file returns once the text checks pass.
                If dryRun Then Return "<result>OK</result>"
            Else
                strgAttachFileName = ChkXMLNode(fileNode.SelectSingleNode("name"))
                Dim attachmentStorageRoot As String = Nothing
                Try
                    attachmentStorageRoot = AttachmentStorageRootPath()
                Catch ex As Exception
                    Return XML_Error("patient_attach", ex.GetType().Name, String.Format("Error retrieving attachmentStorageRoot: {0}", ex.Message))
                End Try
                ' The stored path is DOCSTORAGE\year\month abbreviation\32 lower-case hex digits
                ' plus the original extension, relative to the storage root, for example
                ' "scan.pdf" gives a .pdf name; the month uses the current culture.
                relativePath = String.Format("DOCSTORAGE\{0:yyyy}\{0:MMM}\{1}{2}", dateOut, Guid.NewGuid.ToString("N").ToLower, Path.GetExtension(strgAttachFileName))
                strgAttachFileOut = Path.Combine(attachmentStorageRoot, relativePath)

                Dim fileBinary As Byte()
                Try
                    ' Invalid base64 is reported before anything is written to disk or the
                    ' database.
                    fileBinary = Convert.FromBase64String(ChkXMLNode(fileNode.SelectSingleNode("base64")))
                Catch ex As Exception
                    Return XML_Error("patient_attach", ex.GetType().Name, String.Format("Error decoding base64 data: {0}", ex.Message))
                End Try

                ' A dry run with a file stops here, after the root lookup and the decode.
                If dryRun Then Return "<result>OK</result>"

                Try
                    ' Missing year and month folders are created before the write.
                    Directory.CreateDirectory(Path.GetDirectoryName(strgAttachFileOut))
                    File.WriteAllBytes(strgAttachFileOut, fileBinary)
                Catch ex As Exception
                    Return XML_Error("patient_attach", ex.GetType().Name, String.Format("Error writing to {0}: {1}", strgAttachFileOut, ex.Message))
                End Try

                ' From here on, any error or early return deletes the file in the outer Finally.
                bFileWritten = True
            End If

            ' Any existing CONTROLOCK row for the patient means the record is open elsewhere, and
            ' the attach is refused, naming the lock's USERNO.
            Using othercommand = NewCommand("SELECT * FROM CONTROLOCK WHERE PATUSERNO={0}", patientId)
                Using openObjReader = othercommand.ExecuteReader
                    If openObjReader.HasRows Then
                        openObjReader.Read()
                        Return XML_Error("patient_attach", String.Format("Record currently open by User {0}", openObjReader("USERNO")), "Please try again later")
                    End If
                End Using
            End Using

            ' The same timestamp is used for the insert and the delete, so the Finally below
            ' removes exactly this lock row.
            Dim presentDateTime As Date = Date.Now
            Try
                ' Locks the record as USERNO 1 with flag 'P'; the DELETE in the Finally matches
                ' these same values.
                Using command = NewCommand("INSERT INTO CONTROLOCK (USERNO, PATUSERNO, LOCKDATE, LOCKTIME, PATUSERFLAG) VALUES (1, {0}, '{1:d-MMM-yyyy}', '{1:HHmm}', 'P')", patientId, presentDateTime)
                    If command.ExecuteNonQuery <> 1 Then
                        Return XML_Error("patient_attach", "Failed to lock patient record")
                    End If
                End Using

                Dim visitId, binding, seq As Integer
                ' The new visit number is one more than the highest for that patient and day, or 1
                ' when there is none; for example visits 1 and 2 give 3.
                Using othercommand = NewCommand("SELECT MAX(VISITNO) AS AnyVisits FROM MEDICALLOG WHERE PatientID={0} AND ODATE='{1:d-MMM-yyyy}'", patientId, dateOut)
                    Dim TempVisitsID As Object = othercommand.ExecuteScalar
                    If Convert.IsDBNull(TempVisitsID) Then
                        visitId = 1
                    Else
                        visitId = TempVisitsID + 1
                    End If
                End Using

                binding = 0
                ' binding numbers the observations 1, 2, 3 within the new visit; seq is written as
                ' every observation's LINKNO.
                seq = 1   ' used to figure out if these observations were entered during a consultation or attached to somewhere else in the system

                ' The visit and all its observation rows are committed together or rolled back
                ' together.
                Dim transaction = dbConnection.BeginTransaction

                Try
                    ' The visit is recorded with USERNO 1, contact type 'II' and the given staff
                    ' member as PERSONSEEN.
                    Using command = NewCommand("INSERT INTO MEDICALLOG (PATIENTID,ODATE,VISITNO,USERNO,CONTACTTYPE,PERSONSEEN) VALUES ({0},'{1:d-MMM-yyyy}',{2},1,'II',{3})", patientId, dateOut, visitId, staffId)
                        command.Transaction = transaction

                        If command.ExecuteNonQuery <> 1 Then
                            Return XML_Error("patient_attach", "Failed to add MEDICALLOG record", "")
                        End If
                    End Using

                    ' heading and title, when present, each get their own Free Text observation
                    ' before the detail; with both present they are observations 1 and 2 and the
                    ' detail is 3.
                    If Not String.IsNullOrEmpty(strgAttachHead) Then
                        binding += 1
                        If Not InsertObservation(transaction, patientId, dateOut, visitId, binding, "Free Text", seq) Then
                            Return XML_Error("patient_attach", "Failed to add MEDLOGOBSERV record", "")
                        End If
                        If Not InsertFreeText(transaction, patientId, dateOut, visitId, binding, strgAttachHead) Then
                            Return XML_Error("patient_attach", "Failed to add FREETEXT record", "")
                        End If
                    End If
                    If Not String.IsNullOrEmpty(strgAttachShort) Then
                        binding += 1
                        If Not InsertObservation(transaction, patientId, dateOut, visitId, binding, "Free Text", seq) Then
                            Return XML_Error("patient_attach", "Failed to add MEDLOGOBSERV record", "")
                        End If
                        If Not InsertFreeText(transaction, patientId, dateOut, visitId, binding, strgAttachShort) Then
                            Return XML_Error("patient_attach", "Failed to add FREETEXT record", "")
                        End If
                    End If

                    binding += 1
                    ' The last observation is "Hyperlink" when a file was supplied and "Free Text"
                    ' otherwise; its number becomes part of the returned document_id.
                    If Not InsertObservation(transaction, patientId, dateOut, visitId, binding, IIf(fileNode Is Nothing, "Free Text", "Hyperlink"), seq) Then
                        Return XML_Error("patient_attach", "Failed to add MEDLOGOBSERV record", "")
                    End If

                    If fileNode Is Nothing Then
                        If Not InsertFreeText(transaction, patientId, dateOut, visitId, binding, strgAttach) Then
                            Return XML_Error("patient_attach", "Failed to add FREETEXT record", "")
                        End If
                    Else
                        ' HPATH holds the relative path that patient_attachment joins to the
                        ' storage root, DESCRIPTION the detail and SPATH the original file name it
                        ' returns; MEDIAID is written as 1.
                        Using command = NewCommand("INSERT INTO HYPERLINK (PATIENTID,ODATE,VISITNO,OBSERVNO,HPATH,MEDIAID,DESCRIPTION,SPATH) VALUES ({0}, '{1:d-MMM-yyyy}', {2}, {3}, '{4}', 1, '{5}', '{6}')", patientId, dateOut, visitId, binding, relativePath, strgAttach.Replace("'", "''"), strgAttachFileName.Replace("'", "''"))
                            command.Transaction = transaction

                            If command.ExecuteNonQuery <> 1 Then
                                Return XML_Error("patient_attach", "Failed to add HYPERLINK record", "")
                            End If
                        End Using
                    End If

                    transaction.Commit()

                    ' After a commit the file belongs to the record, so the outer Finally must not
                    ' delete it.
                    bFileWritten = False

                    ' Returns "yyyyMMdd|visit|observation" for the last observation, the same form
                    ' patient_attachments lists and patient_attachment parses; for example visit
                    ' 3, observation 3 ends in "|3|3".
                    Return String.Format("<document_id>{0}</document_id>", New AttachmentId(dateOut, visitId, binding).ToString)
                Catch
                    ' Rolls back and rethrows so the outer Catch reports the error and the outer
                    ' Finally deletes the written file.
                    transaction.Rollback()
                    Throw
                End Try
            Finally
                ' Runs on every exit after the lock insert, including early Returns and
                ' exceptions, so the record is not left locked.
                Using command = NewCommand("DELETE FROM CONTROLOCK WHERE USERNO=1 AND PATUSERNO={0} AND LOCKDATE='{1:d-MMM-yyyy}' AND LOCKTIME='{1:HHmm}'", patientId, presentDateTime)
                    command.ExecuteNonQuery()
                End Using
            End Try
        Catch ex As Exception
            Return XML_Error("patient_attach", ex)
        Finally
            ' A file written without a committed record is deleted; a failure to delete is ignored
            ' so it cannot hide the response.
            If bFileWritten Then
                Try
                    File.Delete(strgAttachFileOut)
                Catch ex As Exception
                    ' Ignore
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Key of an attachment's HYPERLINK row: observation date, visit and observation number,
    ''' serialised as "yyyyMMdd|visit|observation".
    ''' </summary>
    Private Class AttachmentId
        Private _attachmentDate As Date
        Private _visitId As Integer
        Private _observationId As Integer

        Public Overrides Function ToString() As String
            Return String.Format("{0:yyyyMMdd}|{1}|{2}", _attachmentDate, _visitId, _observationId)
        End Function

        Public Property AttachmentDate As Date
            Get
                Return _attachmentDate
            End Get
            Set(value As Date)
                _attachmentDate = value
            End Set
        End Property

        Public Property VisitId As Integer
            Get
                Return _visitId
            End Get
            Set(value As Integer)
                _visitId = value
            End Set
        End Property

        Public Property ObservationId As Integer
            Get
                Return _observationId
            End Get
            Set(value As Integer)
                _observationId = value
            End Set
        End Property

        Public Sub New(attachmentDate As Date, visitId As Integer, observationId As Integer)
            _attachmentDate = attachmentDate
            _visitId = visitId
            _observationId = observationId
        End Sub

        ''' <summary>
        ''' Splits on "|" and needs at least three parts; extra parts are ignored, so
        ''' "yyyyMMdd|3|3|9" parses like "yyyyMMdd|3|3". Each bad part throws its own message, which
        ''' patient_attachment passes back.
        ''' </summary>
        Public Shared Function Parse(fromString As String) As AttachmentId
            If String.IsNullOrEmpty(fromString) Then Throw New ArgumentNullException("fromString")

            Dim parts() As String = fromString.Split("|")
            If parts.Length < 3 Then Throw New Exception("Should contain 3 parts separated by ""|""")

            Dim newId As Date
            If Not Date.TryParseExact(parts(0), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, newId) Then
                Throw New Exception("1st part is invalid")
            End If

            Dim visitId As Integer
            If Not Integer.TryParse(parts(1), visitId) Then
                Throw New Exception("2nd part is invalid")
            End If

            Dim observationId As Integer
            If Not Integer.TryParse(parts(2), observationId) Then
                Throw New Exception("3rd part is invalid")
            End If

            Return New AttachmentId(newId, visitId, observationId)
        End Function

        ''' <summary>
        ''' Wraps Parse and returns False on any failure instead of throwing.
        ''' </summary>
        Public Shared Function TryParse(fromString As String, ByRef result As AttachmentId) As Boolean
            Try
                result = Parse(fromString)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Lists a patient's HYPERLINK rows dated on or after dtg, or from a fixed early date when dtg
    ''' is absent. Each one gets the document_id that patient_attachment accepts. The title is
    ''' always "Clinical document" and the coding is empty.
    ''' </summary>
    Public Function patient_attachments(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim oNodePatId As XmlNode = oNode.Attributes.GetNamedItem("id")
        If oNodePatId Is Nothing Then Return XML_Error("patient_attachments", "Missing id attribute", "The XML is missing some required information")

        Dim patientId As Integer
        If Not Integer.TryParse(oNodePatId.InnerText, patientId) OrElse patientId <= 0 Then
            Return XML_Error("patient_attachments", "Invalid id attribute", "Must be numeric and > 0")
        End If

        Dim dateOut As DateTime
        If oNode.Attributes.GetNamedItem("dtg") Is Nothing Then
            dateOut = New DateTime(1971, 1, 1)
        Else
            Try
                dateOut = Date.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg")), INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Return XML_Error("patient_attachments", "Bad attribute", ex.Message)
            End Try
        End If
        ' The time is dropped, so the whole start day is included.
        dateOut = dateOut.Date

        Dim cacheKey As String = String.Join("|", {
                                             "patient_attachments",
                                             patientId,
                                             dateOut.ToString("yyyyMMdd")
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Using command = NewCommand("SELECT * FROM HYPERLINK WHERE PATIENTID={0} AND ODATE>='{1:d-MMM-yyyy}'", patientId, dateOut)
                Using reader = command.ExecuteReader
                    ' Get patient data
                    Dim result As New StringBuilder
                    With NewXMLWriter(result)
                        Do While reader.Read
                            ' The id comes from the same three columns that patient_attach wrote,
                            ' giving the same string it returned.
                            Dim attachmentId = New AttachmentId(CDate(reader("ODATE")), CInt(reader("VISITNO")), CInt(reader("OBSERVNO")))

                            .WriteStartElement("attachment")
                            .WriteElementString("document_id", attachmentId.ToString)
                            .WriteElementString("dtg", Convert.ToDateTime(reader("ODATE")).ToString("yyyy-MM-dd"))
                            .WriteElementString("title", "Clinical document")
                            .WriteElementString("detail", CleanText(IfNull(reader("DESCRIPTION"), Nothing)))
                            .WriteRaw(GetCodingXML(Nothing))
                            .WriteEndElement()
                        Loop
                        .Close()

                        If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result.ToString)
                        Return result.ToString
                    End With
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("patient_attachments", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns one stored file as name, path, md5 and base64, found by patient id and a document_id
    ''' of the form patient_attach returned. The HYPERLINK row gives the relative file path and the
    ''' original name; the bytes are read from the storage root plus HPATH.
    ''' </summary>
    Public Function patient_attachment(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim oNodeId As XmlNode = oNode.Attributes.GetNamedItem("id")
        If oNodeId Is Nothing Then Return XML_Error("patient_attachment", "Missing id attribute", "The XML is missing some required information")

        Dim patientId As Integer
        If Not Integer.TryParse(oNodeId.InnerText, patientId) OrElse patientId <= 0 Then
            Return XML_Error("patient_attachment", "Invalid id attribute", "Must be numeric and > 0")
        End If

        Dim oNodeDocumentId As XmlNode = oNode.Attributes.GetNamedItem("document_id")
        If oNodeDocumentId Is Nothing Then Return XML_Error("patient_attachment", "Missing document_id attribute", "The XML is missing some required information")

        Dim documentId As AttachmentId

        Try
            ' Parse failures are reported with AttachmentId's part-by-part messages.
            documentId = AttachmentId.Parse(oNodeDocumentId.InnerText)
        Catch ex As Exception
            Return XML_Error("patient_attachment", "Invalid document_id attribute", ex.Message)
        End Try

        Dim cacheKey As String = String.Join("|", {
                                             "patient_attachment",
                                             patientId,
                                             oNodeDocumentId.InnerText
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            ' The patient id is part of the match, so a document_id only works for the patient it
            ' was filed under.
            Using command = NewCommand("SELECT * FROM HYPERLINK WHERE PATIENTID={0} AND ODATE='{1:d-MMM-yyyy}' AND VISITNO={2} AND OBSERVNO={3}", patientId, documentId.AttachmentDate, documentId.VisitId, documentId.ObservationId)
                Using reader = command.ExecuteReader
                    ' Get patient data

                    If Not reader.Read Then Return XML_Error("patient_attachment", "Record not found in HYPERLINK", "Attachment not found")

                    Dim attachmentStorageRoot As String = Nothing
                    Try
                        attachmentStorageRoot = AttachmentStorageRootPath()
                    Catch ex As Exception
                        Return XML_Error("patient_attachment", ex.GetType().Name, String.Format("Error retrieving attachmentStorageRoot: {0}", ex.Message))
                    End Try

                    ' HPATH is relative, so the file is found under the root currently stored in
                    ' MEDIAID.
                    Dim fsPath As String = Path.Combine(attachmentStorageRoot, CStr(IfNull(reader("HPATH"), String.Empty)))
                    Dim attachmentName As String = CStr(IfNull(reader("SPATH"), String.Empty))

                    Dim fileData() As Byte
                    Try
                        fileData = File.ReadAllBytes(fsPath)
                    Catch ex As Exception
                        Return XML_Error("patient_attachment", ex.GetType().Name, String.Format("Error reading {0}: {1}", fsPath, ex.Message))
                    End Try

                    ' Don't want the whole WriteRaw() shaboodle on such large datasets.

                    Dim result As New StringBuilder
                    With NewXMLWriter(result)
                        .WriteStartElement("file")
                        ' SPATH is split into file name and directory; a bare name gives an empty
                        ' path.
                        .WriteElementString("name", Path.GetFileName(attachmentName))
                        .WriteElementString("path", Path.GetDirectoryName(attachmentName))
                        Using str = New MemoryStream(fileData)
                            ' The digest is taken over the same bytes that are encoded below, so a
                            ' client can check the decoded content against it.
                            .WriteElementString("md5", Stream_MD5(str))
                        End Using
                        .WriteStartElement("base64")
                        ' The bytes are base64-encoded straight into the writer instead of being
                        ' built as a separate string.
                        .WriteBase64(fileData, 0, fileData.Length)
                        .WriteEndElement()
                        .WriteEndElement()
                        .Close()

                        ' When caching is on, the cached entry holds the whole base64 content.
                        If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result.ToString)
                        Return result.ToString
                    End With
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("patient_attachment", ex)
        End Try
    End Function

#Region "Patient Prescriptions"

    ''' <summary>
    ''' Lists a patient's prescriptions, optionally filtered by status and type lists separated by
    ''' "|". Status and type are worked out in NewPrescriptionObject, with Expired computed in code,
    ''' so filtering happens after each row is mapped and not in SQL.
    ''' </summary>
    Public Function patient_prescriptions(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim ONodePat As XmlNode = oNode.Attributes.GetNamedItem("id")
        If ONodePat Is Nothing Then Return XML_Error("patient_prescriptions", "Missing id attribute", "The XML is missing some required information")
        Dim PatientId As Integer
        If Not Integer.TryParse(ONodePat.InnerText, PatientId) OrElse PatientId <= 0 Then
            Return XML_Error("patient_prescriptions", "Invalid id attribute", "Must be numeric and > 0")
        End If

        Dim strgStatus As XmlNode = oNode.Attributes.GetNamedItem("status")
        Dim status() As IClinicalAPI.PrescriptionStatus = Nothing
        If strgStatus IsNot Nothing Then
            Dim invalidStati As Boolean = False
            Try
                status = StringToPrescriptionStatusArray(strgStatus.InnerText, "|")
            Catch ex As ArgumentException
                invalidStati = True
            End Try
            ' A list that fails to parse or parses to nothing is refused; only ArgumentException
            ' is caught here, so other failures reach PrepareResponse.
            If invalidStati OrElse status.Length = 0 Then
                Return XML_Error("patient_prescriptions", "Invalid attribute", "status attribute (if specified) must contain one or more valid prescription stati separated by | characters")
            End If
        End If

        Dim strgType As XmlNode = oNode.Attributes.GetNamedItem("type")
        Dim types() As IClinicalAPI.PrescriptionType = Nothing
        If strgType IsNot Nothing Then
            Dim invalidTypes As Boolean = False
            Try
                types = StringToPrescriptionTypeArray(strgType.InnerText, "|")
            Catch ex As ArgumentException
                invalidTypes = True
            End Try
            If invalidTypes OrElse types.Length = 0 Then
                Return XML_Error("patient_prescriptions", "Invalid attribute", "type attribute (if specified) must contain one or more valid prescription types separated by | characters")
            End If
        End If

        ' Inside the key the lists are joined with "~" so they cannot be confused with the "|"
        ' separating the key's parts; a Nothing list stands for no filter.
        Dim cacheKey As String = String.Join("|", {
                                             "patient_prescriptions",
                                             PatientId,
                                             PrescriptionStatusArrayToString(status, "~"),
                                             PrescriptionTypeArrayToString(types, "~")
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Dim result As New domain.medication_prescription_list
        Try
            ' The join with MEDICALLOG supplies PERSONSEEN, which NewPrescriptionObject reads for
            ' the writer and authoriser.
            Using command = NewCommand("SELECT p.*, v.PERSONSEEN FROM PRESCRIPTION p INNER JOIN MEDICALLOG v ON v.PATIENTID=p.PATIENTID AND v.ODATE=p.ODATE AND v.VISITNO=p.VISITNO WHERE p.PATIENTID={0}", PatientId)
                Using reader = command.ExecuteReader
                    Do While reader.Read
                        Dim obj = NewPrescriptionObject(reader)
                        ' A Nothing array lets every row through; otherwise the computed value
                        ' must appear in the requested list.
                        If (status Is Nothing OrElse Array.IndexOf(status, obj.Status) <> -1) AndAlso
                            (types Is Nothing OrElse Array.IndexOf(types, obj.Type) <> -1) Then result.Add(obj)
                    Loop
                End Using
            End Using

            Dim strgResultOut As String = result.ToXML

            If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, strgResultOut)

            Return strgResultOut
        Catch ex As Exception
            Return XML_Error("patient_prescriptions", ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Lists medication issues in a date range. Repeat prescriptions (with EXPIREDATE) contribute
    ''' one entry per PRESCRIPTLOG issue dated in range, and acute ones (without) contribute the
    ''' prescription itself, dated by ODATE. drug_id optionally restricts both queries.
    ''' </summary>
    Public Function patient_medication(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim ONodePat As XmlNode = oNode.Attributes.GetNamedItem("id")
        Dim ONodeS As XmlNode = oNode.Attributes.GetNamedItem("dtg_start")
        Dim ONodeE As XmlNode = oNode.Attributes.GetNamedItem("dtg_end")
        Dim ONodeI As XmlNode = oNode.Attributes.GetNamedItem("drug_id")

        If ONodePat Is Nothing Then Return XML_Error("patient_medication", "Missing id attribute", "The XML is missing some required information")
        Dim PatientId As Integer
        If Not Integer.TryParse(ONodePat.InnerText, PatientId) OrElse PatientId <= 0 Then
            Return XML_Error("patient_medication", "Invalid id attribute", "Must be numeric and > 0")
        End If

        Dim strgDateOutS As DateTime
        If ONodeS Is Nothing Then
            ' With no dtg_start the range starts 150 years before today; with no dtg_end it ends
            ' today.
            strgDateOutS = Date.Today.AddYears(-150)
        Else
            If Not DateTime.TryParseExact(ONodeS.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, strgDateOutS) Then
                Return XML_Error("patient_medication", "Invalid attribute", "The dtg_start attribute could not be converted to a date/time")
            End If
        End If

        Dim strgDateOutE As DateTime
        If ONodeE Is Nothing Then
            strgDateOutE = Date.Today
        Else
            If Not DateTime.TryParseExact(ONodeE.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, strgDateOutE) Then
                Return XML_Error("patient_medication", "Invalid attribute", "The dtg_end attribute could not be converted to a date/time")
            End If
        End If

        ' Equal start and end are allowed.
        If strgDateOutS > strgDateOutE Then Return XML_Error("patient_medication", "Invalid dtg_start and dtg_end attributes", "dtg_start must be before dtg_end")

        ' drugId stays 0 when drug_id is absent, and 0 means no drug filter; explicit values must
        ' be positive.
        Dim drugId As Integer
        If ONodeI IsNot Nothing Then
            If Not Integer.TryParse(ONodeI.InnerText, drugId) OrElse drugId <= 0 Then
                Return XML_Error("patient_medication", "Invalid drug_id attribute", "Must be numeric and > 0")
            End If
        End If

        Dim cacheKey As String = String.Join("|", {
                                             "patient_medication",
                                             PatientId,
                                             strgDateOutS,
                                             strgDateOutE,
                                             drugId
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Dim result As New domain.medication_issue_list
        Try
            ' The bounds are formatted as days, so times in dtg_start and dtg_end are ignored and
            ' BETWEEN includes both whole days.
            Dim sql = "SELECT ph.*, v.PERSONSEEN, pl.ISSUEDATE FROM PRESCRIPTLOG pl INNER JOIN PRESCRIPTION ph ON pl.PATIENTID=ph.PATIENTID AND pl.ODATE=ph.ODATE AND pl.VISITNO=ph.VISITNO AND ph.OBSERVNO=pl.OBSERVNO INNER JOIN MEDICALLOG v ON ph.PATIENTID=v.PATIENTID AND ph.ODATE=v.ODATE AND ph.VISITNO=v.VISITNO WHERE pl.PATIENTID={0} AND ph.EXPIREDATE IS NOT NULL AND pl.ISSUEDATE BETWEEN '{1:d-MMM-yyyy}' AND '{2:d-MMM-yyyy}'"
            If drugId <> 0 Then
                ' {3} is added only when filtering, while drugId is always passed, so the argument
                ' list is the same either way.
                sql += " AND ph.DRUG_CODE={3}"
            End If
            Using medIssuesCommand = NewCommand(sql, PatientId, strgDateOutS, strgDateOutE, drugId)
                Using medIssuesReader = medIssuesCommand.ExecuteReader()
                    Do While medIssuesReader.Read()
                        ' Repeat issues take their date and id suffix from the log's ISSUEDATE.
                        Dim issue = NewMedicationIssueObject(medIssuesReader, "ISSUEDATE")
                        result.Add(issue)
                    Loop
                End Using
            End Using
            ' Acute prescriptions have no issue log here, so each counts as one issue on the date
            ' it was written.
            sql = "SELECT ph.*, v.PERSONSEEN FROM PRESCRIPTION ph INNER JOIN MEDICALLOG v ON ph.PATIENTID=v.PATIENTID AND ph.ODATE=v.ODATE AND ph.VISITNO=v.VISITNO WHERE ph.PATIENTID={0} AND ph.EXPIREDATE IS NULL AND ph.ODATE BETWEEN '{1:d-MMM-yyyy}' AND '{2:d-MMM-yyyy}'"
            If drugId <> 0 Then
                sql += " AND ph.DRUG_CODE={3}"
            End If
            Using medIssuesCommand = NewCommand(sql, PatientId, strgDateOutS, strgDateOutE, drugId)
                Using medIssuesReader = medIssuesCommand.ExecuteReader()
                    Do While medIssuesReader.Read()
                        Dim issue = NewMedicationIssueObject(medIssuesReader, "ODATE")
                        result.Add(issue)
                    Loop
                End Using
            End Using

            Dim output = result.ToXML()
            If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, output)
            Return output
        Catch ex As Exception
            Return XML_Error("patient_medication", ex)
        End Try

    End Function

#Region "Patient Coded Data"

    ''' <summary>
    ''' Returns coded observations for one patient, matching requested READ2 codes. Some header
    ''' codes map to fixed observation names; the rest are matched as prefixes of Read codes from
    ''' the morbidity, occupation, referral and test tables. Terms missing from the row come from
    ''' READCODE, and extra values are added by observation type.
    ''' </summary>
    Public Function patient_coded_data(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim oNodePat As XmlNode = oNode.Attributes.GetNamedItem("id")
        Dim oNodeScheme As XmlNode = oNode.Attributes.GetNamedItem("scheme")
        Dim oNodeCodes As XmlNode = oNode.Attributes.GetNamedItem("codes")
        Dim oNodeSep As XmlNode = oNode.Attributes.GetNamedItem("sep_char")

        If oNodePat Is Nothing OrElse oNodeScheme Is Nothing OrElse oNodeCodes Is Nothing Then Return XML_Error("patient_coded_data", "Missing attribute", "The XML is missing some required information")
        Dim PatientId As Integer
        If Not Integer.TryParse(oNodePat.InnerText, PatientId) OrElse PatientId <= 0 Then
            Return XML_Error("patient_coded_data", "Invalid id attribute", "Must be numeric and > 0")
        End If

        Dim Scheme As String = oNodeScheme.InnerText
        If String.IsNullOrEmpty(Scheme) Then
            Return XML_Error("patient_coded_data", "Invalid scheme attribute", "Cannot be empty")
        ElseIf Scheme <> "READ2" Then
            ' Only the exact scheme "READ2" is accepted.
            Return XML_Error("patient_coded_data", "Invalid scheme attribute", "Only READ2 is supported")
        End If

        Dim sepChar As String = "|"
        If oNodeSep IsNot Nothing Then sepChar = oNodeSep.InnerText

        Dim codes As String() = oNodeCodes.InnerText.Split(sepChar)
        ' Split always returns at least one element, so an empty list is caught by the InnerText
        ' check.
        If codes.Length = 0 OrElse String.IsNullOrEmpty(oNodeCodes.InnerText) Then
            Return XML_Error("patient_coded_data", "Invalid codes attribute", "Cannot be empty")
        End If

        ' These four names are always queried; their value of Nothing means the code must come
        ' from the prefix matching below.
        Dim codeToDescriptionMapping As New Dictionary(Of String, String)()
        codeToDescriptionMapping.Add("Morbidity", Nothing)
        codeToDescriptionMapping.Add("Occupation", Nothing)
        codeToDescriptionMapping.Add("Referral", Nothing)
        codeToDescriptionMapping.Add("Test", Nothing)

        ' Nasty hack: we ask for data by READ2 heading, but want the value filtered/sorted by code
        ' If Read2 - establish list of headings for matching the next section
        ' Standardise the code list

        If Scheme.StartsWith("READ") Then
            Dim headingstoMatch As String
            For intMatch = 0 To codes.Length - 1
                ' Trailing dots are ignored when comparing with the header list; for example
                ' "22A.." matches "22A".
                headingstoMatch = codes(intMatch).TrimEnd(".")
                Select Case headingstoMatch
                    Case "137"
                        ' A header code is stored as given, dots included, against its observation
                        ' name and left unchanged in codes. Repeating the same header, such as
                        ' "137" and "137.", makes Add throw before the Try below.
                        codeToDescriptionMapping.Add("Smoker", codes(intMatch))
                        Continue For

                    Case "229"
                        codeToDescriptionMapping.Add("Height", codes(intMatch))
                        Continue For

                    Case "22A"
                        codeToDescriptionMapping.Add("Weight", codes(intMatch))
                        Continue For

                    Case "22K"
                        codeToDescriptionMapping.Add("Body Mass Index", codes(intMatch))
                        Continue For

                    Case "246"
                        codeToDescriptionMapping.Add("Blood Pressure", codes(intMatch))
                        Continue For

                End Select
                ' Other codes lose their trailing dots so they can act as plain prefixes; "X12.."
                ' becomes "X12".
                codes(intMatch) = codes(intMatch).TrimEnd(".")
            Next
        End If

        ' The key uses the normalised codes, so "X12" and "X12.." share a cache entry.
        Dim cacheKey As String = String.Join("|", {"patient_coded_data", PatientId, Scheme, String.Join(",", codes)})
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Dim result As New domain.coded_data_list
            ' One row per MEDLOGOBSERV entry with a requested name, left-joined on the full
            ' observation key to each detail table; only the table matching that observation
            ' usually fills its columns, and the others come back null.
            Dim cmdText As String = "SELECT MLO.*, BMI.BODYMASSINDEX, BP.SYSTOLIC, BP.DIASTOLIC, H.HEIGHT," &
            " MOR.READCODE AS MOR_READCODE, MOR.TERMCODE AS MOR_TERMCODE, MOR.MORBIDITY," &
            " OCC.READCODE AS OCC_READCODE, OCC.TERMCODE AS OCC_TERMCODE, OCC.OCCUPATION," &
            " REF.READCODE AS REF_READCODE, REF.TERMCODE AS REF_TERMCODE, REF.REASON AS REF_REASON, REF.REFERREDAS, REF.COMMENT AS REF_COMMENT," &
            " SMO.SMOKER, SMO.SMOKERTYPE, SMO.AMOUNT AS SMO_AMOUNT," &
            " TST.TESTID AS TST_TESTID, TST.READCODE AS TST_READCODE, TST.TERMCODE AS TST_TERMCODE, TST.TEST AS TST_TEST, TST.SAMPLE AS TST_SAMPLE, TST.RESULT AS TST_INDICATOR, TST.COMPARATOR AS TST_COMPARATOR, TST.NUMRESULT AS TST_NUMRESULT, TST.NONNUMERICRESULT AS TST_NONNUMERICRESULT, TST.RESULTUNITS AS TST_RESULTUNITS, TST.RANGE AS TST_RANGE, TST.COLLECTDATE AS TST_COLLECTDATE, TST.REPORTDATE AS TST_REPORTDATE," &
            " W.WEIGHT" &
            " FROM MEDLOGOBSERV MLO" &
            " LEFT OUTER JOIN BODYMASS BMI ON BMI.PATIENTID=MLO.PATIENTID AND BMI.ODATE=MLO.ODATE AND BMI.VISITNO=MLO.VISITNO AND BMI.OBSERVNO = MLO.OBSERVNO" &
            " LEFT OUTER JOIN BP ON BP.PATIENTID=MLO.PATIENTID AND BP.ODATE=MLO.ODATE AND BP.VISITNO=MLO.VISITNO AND BP.OBSERVNO = MLO.OBSERVNO" &
            " LEFT OUTER JOIN HEIGHT H ON H.PATIENTID=MLO.PATIENTID AND H.ODATE=MLO.ODATE AND H.VISITNO=MLO.VISITNO AND H.OBSERVNO = MLO.OBSERVNO" &
            " LEFT OUTER JOIN MORBIDITY MOR ON MOR.PATIENTID=MLO.PATIENTID AND MOR.ODATE=MLO.ODATE AND MOR.VISITNO=MLO.VISITNO AND MOR.OBSERVNO = MLO.OBSERVNO" &
            " LEFT OUTER JOIN OCCUPATION OCC ON OCC.PATIENTID=MLO.PATIENTID AND OCC.ODATE=MLO.ODATE AND OCC.VISITNO=MLO.VISITNO AND OCC.OBSERVNO = MLO.OBSERVNO" &
            " LEFT OUTER JOIN REFERRAL REF ON REF.PATIENTID=MLO.PATIENTID AND REF.ODATE=MLO.ODATE AND REF.VISITNO=MLO.VISITNO AND REF.OBSERVNO = MLO.OBSERVNO" &
            " LEFT OUTER JOIN SMOKER SMO ON SMO.PATIENTID=MLO.PATIENTID AND SMO.ODATE=MLO.ODATE AND SMO.VISITNO=MLO.VISITNO AND SMO.OBSERVNO = MLO.OBSERVNO" &
            " LEFT OUTER JOIN TEST TST ON TST.PATIENTID=MLO.PATIENTID AND TST.ODATE=MLO.ODATE AND TST.VISITNO=MLO.VISITNO AND TST.OBSERVNO = MLO.OBSERVNO" &
            " LEFT OUTER JOIN WEIGHT W ON W.PATIENTID=MLO.PATIENTID AND W.ODATE=MLO.ODATE AND W.VISITNO=MLO.VISITNO AND W.OBSERVNO = MLO.OBSERVNO" &
            " WHERE MLO.PATIENTID={0} AND MLO.OBSERVNAME IN ('{1}')"

            ' Names are joined with "','" inside the quoted placeholder, giving for example IN
            ' ('Morbidity','Occupation','Referral','Test','Smoker').
            Using command = NewCommand(cmdText, PatientId, String.Join("','", codeToDescriptionMapping.Keys.ToArray()))

                Using reader = command.ExecuteReader
                    Do While reader.Read
                        Dim code As String = Nothing
                        Dim description As String = Nothing

                        ' For a header-mapped name the requested code is used directly and its
                        ' term is looked up later.
                        If codeToDescriptionMapping.ContainsKey(reader("OBSERVNAME")) Then
                            code = codeToDescriptionMapping(reader("OBSERVNAME"))
                            description = Nothing
                        End If

                        ' Otherwise the first requested prefix that starts any of the morbidity,
                        ' occupation, referral or test Read codes, checked in that order, supplies
                        ' the code and the term from the same row. For example prefix "X12"
                        ' matches MOR_READCODE "X1234".
                        If String.IsNullOrEmpty(code) Then
                            ' Code appears too many times and cannot distinguish between multiple codes beginning with the same digit.
                            Dim codeStem As String
                            For cc As Integer = 0 To codes.Length - 1
                                codeStem = codes(cc)

                                If CStr(IfNull(reader("MOR_READCODE"), String.Empty)).StartsWith(codeStem) Then
                                    code = reader("MOR_READCODE")
                                    description = CStr(IfNull(reader("MORBIDITY"), Nothing))
                                    Exit For
                                ElseIf CStr(IfNull(reader("OCC_READCODE"), String.Empty)).StartsWith(codeStem) Then
                                    code = reader("OCC_READCODE")
                                    description = CStr(IfNull(reader("OCCUPATION"), Nothing))
                                    Exit For
                                ElseIf CStr(IfNull(reader("REF_READCODE"), String.Empty)).StartsWith(codeStem) Then
                                    code = reader("REF_READCODE")
                                    description = CStr(IfNull(reader("REF_REASON"), Nothing))
                                    Exit For
                                ElseIf CStr(IfNull(reader("TST_READCODE"), String.Empty)).StartsWith(codeStem) Then
                                    code = reader("TST_READCODE")
                                    description = CStr(IfNull(reader("TST_TEST"), Nothing))
                                    Exit For
                                End If
                            Next
                        End If

                        ' Rows with no code, such as a Test row whose Read code matches no
                        ' requested prefix, are left out.
                        If Not String.IsNullOrEmpty(code) Then
                            Dim codedDataValue As New domain.coded_data
                            codedDataValue.CodeValue = code
                            codedDataValue.CodeScheme = "READ2"

                            If description Is Nothing Then
                                ' The term is looked up with a one-minute cache age, and used only
                                ' when exactly one READCODE row matches.
                                Using readCodeTable As DataTable = FindReadCode(1, code)
                                    If readCodeTable.Rows.Count = 1 Then
                                        description = CStr(IfNull(readCodeTable.Rows(0)("TERM60"), Nothing))
                                    End If
                                End Using
                            End If
                            codedDataValue.CodeTerm = description

                            codedDataValue.Extension = Nothing
                            codedDataValue.AssignedDate = IfNull(reader("ODATE"), Nothing)

                            ' Most observation names add no extra values; the listed cases add
                            ' measurements or details from their joined table.
                            Select Case reader("OBSERVNAME")
                                Case "75+ Check" ' "Elderly or Ill Patient Check"
                                Case "Accident/Emergency"
                                Case "Admission"
                                Case "Advice"
                                Case "Alcohol"
                                Case "Allergy"
                                Case "Ante-natal Details"
                                Case "Blood Pressure"
                                    codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.systolic, CStr(IfNull(reader("SYSTOLIC"), Nothing)), "hh Mg")
                                    codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.diastolic, CStr(IfNull(reader("DIASTOLIC"), Nothing)), "hh Mg")
                                Case "Body Mass Index"
                                    codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.bmi, CStr(IfNull(reader("BODYMASSINDEX"), Nothing)))
                                Case "Cancelled"
                                Case "Cervical Cytology"
                                Case "Contraception"
                                Case "Day Hospital Admission"
                                Case "Day Hospital Discharge"
                                Case "Daycase"
                                Case "Delivery"
                                Case "Discharge"
                                Case "Domiciliary"
                                Case "Free Text"
                                Case "Height"
                                    codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.height, CStr(IfNull(reader("HEIGHT"), Nothing)), "m")
                                Case "Hyperlink"
                                Case "Immunisation"
                                Case "Maternity Booking"
                                Case "Morbidity"
                                Case "Non-attender"
                                Case "Occupation"
                                Case "Outpatient"
                                Case "Post-natal Details"
                                Case "Prescription"
                                Case "Procedure"
                                Case "Referral"
                                    codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.referral_reason, CStr(IfNull(reader("REF_REASON"), Nothing)))
                                    codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.referred_as, CStr(IfNull(reader("REFERREDAS"), Nothing)))
                                    codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.referral_comment, CStr(IfNull(reader("REF_COMMENT"), Nothing)))
                                Case "Registration"
                                Case "Smoker"
                                    codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.smoker, CStr(IfNull(reader("SMOKER"), Nothing)))
                                    If Not Convert.IsDBNull(reader("SMO_AMOUNT")) Then
                                        ' With an amount, the unit is the smoker type plus "/day":
                                        ' amount 10 and type "cig" give value "10" with unit
                                        ' "cig/day". With only a type, the type itself is the
                                        ' value.
                                        codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.smoker_consumption, CStr(reader("SMO_AMOUNT")), CStr(IfNull(reader("SMOKERTYPE"), "")) & "/day")
                                    ElseIf Not Convert.IsDBNull(reader("SMOKERTYPE")) Then
                                        codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.smoker_consumption, CStr(reader("SMOKERTYPE")))
                                    End If
                                Case "Test"
                                    If Not Convert.IsDBNull(reader("TST_SAMPLE")) Then codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.test_sample_number, IfNull(reader("TST_SAMPLE"), Nothing))
                                    If Not Convert.IsDBNull(reader("TST_INDICATOR")) Then codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.test_abnormal_indication, IfNull(reader("TST_INDICATOR"), Nothing))
                                    If Not Convert.IsDBNull(reader("TST_NUMRESULT")) Then
                                        ' A comparator is put before the number with a space: "<"
                                        ' and 5 give "< 5", with the result units attached.
                                        Dim strgVal As String = String.Empty
                                        If Not Convert.IsDBNull(reader("TST_COMPARATOR")) Then
                                            strgVal = reader("TST_COMPARATOR")
                                            strgVal = strgVal & " "
                                        End If
                                        strgVal = strgVal & reader("TST_NUMRESULT")
                                        codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.test_result, strgVal, CStr(IfNull(reader("TST_RESULTUNITS"), Nothing)))
                                    Else
                                        If Not Convert.IsDBNull(reader("TST_NONNUMERICRESULT")) Then codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.test_result, CStr(IfNull(reader("TST_NONNUMERICRESULT"), Nothing)))
                                    End If
                                    If Not Convert.IsDBNull(reader("TST_RANGE")) Then codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.test_range, IfNull(reader("TST_RANGE"), Nothing))
                                    If Not Convert.IsDBNull(reader("TST_COLLECTDATE")) Then codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.test_sample_collection_dtg, CDate(reader("TST_COLLECTDATE")).ToString("yyyy-MM-dd HH:mm:ss"))
                                    If Not Convert.IsDBNull(reader("TST_REPORTDATE")) Then codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.test_report_dtg, CDate(reader("TST_REPORTDATE")).ToString("yyyy-MM-dd HH:mm:ss"))
                                    ' Each TESTTEXT line becomes its own test comment, in line
                                    ' order, cached with the request's intCache age.
                                    Using table = FindTestText(intCache, reader("PATIENTID"), reader("ODATE"), reader("VISITNO"), reader("OBSERVNO"), reader("TST_TESTID"))
                                        For Each textRow As DataRow In table.Rows
                                            codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.test_comment, CStr(IfNull(textRow("TCOMMENT"), Nothing)))
                                        Next
                                    End Using
                                Case "Unknown"
                                Case "Weight"
                                    codedDataValue.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.weight, CStr(IfNull(reader("WEIGHT"), Nothing)), "kg")
                            End Select

                            result.Add(codedDataValue)
                        End If
                    Loop
                End Using
            End Using

            Dim output As String = result.ToXML

            If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, output)
            Return output
        Catch ex As Exception
            Return XML_Error("patient_coded_data", ex)
        End Try
    End Function

#End Region

#Region "Misc"

    ''' <summary>
    ''' Answers "yes" in check mode; otherwise it returns Nothing, leaving the wrapper element
    ''' empty.
    ''' </summary>
    Public Function testing(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"
    End Function

    ''' <summary>
    ''' Runs the query attribute as SQL text and writes each row as a row element with one child per
    ''' column, named after the column. Null columns are written as the text "&lt;NULL&gt;". Errors
    ''' are not caught here and become an error in PrepareResponse.
    ''' </summary>
    Public Function run_query(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim strgQuery As String = ChkXMLAttribute(CType(oNode.Attributes.GetNamedItem("query"), XmlAttribute))
        If strgQuery = "" Then Return XML_Error("testing", "Missing query", "The XML is missing some required information")

        Dim results As New StringBuilder
        Dim settings As New XmlWriterSettings
        settings.OmitXmlDeclaration = True
        settings.ConformanceLevel = ConformanceLevel.Fragment
        settings.NewLineChars = vbCrLf
        Dim writer As XmlWriter = XmlWriter.Create(results, settings)

        Using command As OdbcCommand = NewCommand(strgQuery)
            Using reader = command.ExecuteReader
                Do While reader.Read
                    writer.WriteStartElement("row")
                    For i = 0 To reader.FieldCount - 1
                        ' Column names are used as element names, so a name that is not valid in
                        ' XML makes the writer throw.
                        writer.WriteStartElement(reader.GetName(i))
                        If IsDBNull(reader(i)) Then
                            writer.WriteValue("<NULL>")
                        Else
                            writer.WriteValue(reader(i))
                        End If
                        writer.WriteEndElement()
                    Next
                    writer.WriteEndElement()
                Loop
            End Using
        End Using
        ' Closing flushes the writer before the result is logged and returned.
        writer.Close()
        ' The log file name is the query with spaces turned to underscores and asterisks removed,
        ' so "SELECT * FROM X" becomes "SELECT__FROM_X.xml".
        If Log_Host Then _logger.WriteFile(results.ToString(), strgQuery.Replace(" ", "_").Replace("*", "") & ".xml")
        Return results.ToString()
    End Function

#End Region

#Region "Appointments"
    ''' <summary>
    ''' Key of an AP_DATA slot: start to the minute, user and location, joined as
    ''' "yyyyMMddHHmm|user|location". For example a slot at 14:30 for user 12 at location 3 ends in
    ''' "1430|12|3".
    ''' </summary>
    Private Class AppointmentSlotId
        Private Const sepchar As Char = "|"
        Private _appointmentDate As Date
        Private _userId, _locationId As Integer

        Public Overrides Function ToString() As String
            Return String.Join(sepchar, _appointmentDate.ToString("yyyyMMddHHmm"), _userId, _locationId)
        End Function

        Public Property AppointmentDate As Date
            Get
                Return _appointmentDate
            End Get
            Set(value As Date)
                _appointmentDate = value
            End Set
        End Property

        Public Property UserId As Integer
            Get
                Return _userId
            End Get
            Set(value As Integer)
                _userId = value
            End Set
        End Property

        Public Property LocationId As Integer
            Get
                Return _locationId
            End Get
            Set(value As Integer)
                _locationId = value
            End Set
        End Property

        Public Sub New(appointmentDate As Date, userId As Integer, locationId As Integer)
            _appointmentDate = appointmentDate
            _userId = userId
            _locationId = locationId
        End Sub

        ''' <summary>
        ''' Reads the key from the slot row, combining APPDATE with the THISTIME text as
        ''' CombinedDateTime does.
        ''' </summary>
        Public Sub New(reader As OdbcDataReader)
            If reader Is Nothing Then Throw New ArgumentNullException("reader")

            _appointmentDate = cls_Premiere.CombinedDateTime(CDate(reader("APPDATE")), CStr(reader("THISTIME")))
            _userId = reader("USERID")
            _locationId = reader("LOCATION")
        End Sub

        Public Shared Function Parse(fromString As String) As AppointmentSlotId
            ' Only Nothing is rejected up front; an empty string splits into one part and fails
            ' the count check.
            If fromString Is Nothing Then Throw New ArgumentNullException("fromString")

            Dim parts() As String = fromString.Split(sepchar)
            ' At least three parts are needed and any extra parts are ignored.
            If parts.Length < 3 Then Throw New Exception(String.Format("Should contain 3 parts separated by ""{0}""", sepchar))

            Dim appointmentDate As DateTime
            If Not DateTime.TryParseExact(parts(0), "yyyyMMddHHmm", CultureInfo.InvariantCulture, DateTimeStyles.None, appointmentDate) Then Throw New Exception("1st part is invalid")

            Dim userId As Integer
            If Not Integer.TryParse(parts(1), userId) Then Throw New Exception("2nd part is invalid")

            Dim locationId As Integer
            If Not Integer.TryParse(parts(2), locationId) Then Throw New Exception("3rd part is invalid")

            Return New AppointmentSlotId(appointmentDate, userId, locationId)
        End Function

        Public Shared Function TryParse(fromString As String, ByRef result As AppointmentSlotId) As Boolean
            Try
                result = Parse(fromString)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Key of a prescription: the date it was written, visit and observation number, as
    ''' "yyyyMMdd|visit|observation".
    ''' </summary>
    Private Class PrescriptionId
        Private _dateWritten As Date
        Private _visitId As Integer
        Private _observationId As Integer

        Public Overrides Function ToString() As String
            Return String.Format("{0:yyyyMMdd}|{1}|{2}", _dateWritten, _visitId, _observationId)
        End Function

        Public Property DateWritten As Date
            Get
                Return _dateWritten
            End Get
            Set(value As Date)
                _dateWritten = value
            End Set
        End Property

        Public Property VisitId As Integer
            Get
                Return _visitId
            End Get
            Set(value As Integer)
                _visitId = value
            End Set
        End Property

        Public Property ObservationId As Integer
            Get
                Return _observationId
            End Get
            Set(value As Integer)
                _observationId = value
            End Set
        End Property

        Public Sub New(dateWritten As Date, visitId As Integer, observationId As Integer)
            _dateWritten = dateWritten
            _visitId = visitId
            _observationId = observationId
        End Sub

        ''' <summary>
        ''' Splits on "|", needs at least three parts, and reports the first part that fails to
        ''' parse.
        ''' </summary>
        Public Shared Function Parse(fromString As String) As PrescriptionId
            If String.IsNullOrEmpty(fromString) Then Throw New ArgumentNullException("fromString")

            Dim parts() As String = fromString.Split("|")
            If parts.Length < 3 Then Throw New Exception("Should contain 3 parts separated by ""|""")

            Dim newId As DateTime
            If Not DateTime.TryParseExact(parts(0), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, newId) Then
                Throw New Exception("1st part is invalid")
            End If

            Dim visitId As Integer
            If Not Integer.TryParse(parts(1), visitId) Then
                Throw New Exception("2nd part is invalid")
            End If

            Dim observationId As Integer
            If Not Integer.TryParse(parts(2), observationId) Then
                Throw New Exception("3rd part is invalid")
            End If

            Return New PrescriptionId(newId, visitId, observationId)
        End Function

        Public Shared Function TryParse(fromString As String, ByRef result As PrescriptionId) As Boolean
            Try
                result = Parse(fromString)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Extends the prescription key with the issue date as a fourth "yyyyMMdd" part, so repeated
    ''' issues of one prescription get different ids.
    ''' </summary>
    Private Class MedicationIssueId
        Inherits PrescriptionId

        Private _dateIssued As Date

        Public Overrides Function ToString() As String
            Return String.Format("{0:yyyyMMdd}|{1}|{2}|{3:yyyyMMdd}", DateWritten, VisitId, ObservationId, _dateIssued)
        End Function

        Public Property DateIssued As Date
            Get
                Return _dateIssued
            End Get
            Set(value As Date)
                _dateIssued = value
            End Set
        End Property

        Public Sub New(dateWritten As Date, visitId As Integer, observationId As Integer, dateIssued As Date)
            MyBase.New(dateWritten, visitId, observationId)
            _dateIssued = dateIssued
        End Sub

        ''' <summary>
        ''' Hides the base Parse; needs at least four parts, parses the first three as the base
        ''' class does, and adds the issue date.
        ''' </summary>
        Public Overloads Shared Function Parse(fromString As String) As MedicationIssueId
            If String.IsNullOrEmpty(fromString) Then Throw New ArgumentNullException("fromString")

            Dim parts() As String = fromString.Split("|")
            If parts.Length < 4 Then Throw New Exception("Should contain 4 parts separated by ""|""")

            Dim newId As DateTime
            If Not DateTime.TryParseExact(parts(0), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, newId) Then
                Throw New Exception("1st part is invalid")
            End If

            Dim visitId As Integer
            If Not Integer.TryParse(parts(1), visitId) Then
                Throw New Exception("2nd part is invalid")
            End If

            Dim observationId As Integer
            If Not Integer.TryParse(parts(2), observationId) Then
                Throw New Exception("3rd part is invalid")
            End If

            Dim dateIssued As DateTime
            If Not DateTime.TryParseExact(parts(3), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, dateIssued) Then
                Throw New Exception("4th part is invalid")
            End If

            Return New MedicationIssueId(newId, visitId, observationId, dateIssued)
        End Function

        ''' <summary>
        ''' Returns False on any parse failure instead of throwing.
        ''' </summary>
        Public Overloads Shared Function TryParse(fromString As String, ByRef result As MedicationIssueId) As Boolean
            Try
                result = Parse(fromString)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class


    'Get Types and Sites
    Public Function appointment_configuration(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        ' Reports appointment types (AP_PLACE rows with TYPEID 2), sites (PRACTICEADD), rooms
        ' (AP_PLACE rows with TYPEID 0) and the single note context. The result is cached under a
        ' fixed key with the request's intCache age.
        If bIsTest Then Return "yes"

        Dim cacheKey As String = String.Join("|", {
                                             "appointment_configuration"
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Dim result As New StringBuilder()
            Dim settings = New XmlWriterSettings
            settings.OmitXmlDeclaration = True
            settings.ConformanceLevel = ConformanceLevel.Fragment
            Dim writer As XmlWriter = XmlWriter.Create(result, settings)

            With writer
                .WriteStartElement("appointment_type_list")
                Using commandType As OdbcCommand = NewCommand("SELECT * FROM AP_PLACE WHERE TYPEID=2")
                    Using readerType As OdbcDataReader = commandType.ExecuteReader
                        Do While readerType.Read
                            .WriteStartElement("appointment_type")
                            ' Type ids are the ITEMID values that appear as SESSIONTYPE on slots;
                            ' appointment_slot joins on TYPEID 2 to name them.
                            .WriteElementString("id", readerType("ITEMID"))
                            .WriteElementString("description", CleanText(IfNull(readerType("ITEMSTRING"), Nothing)))
                            .WriteEndElement()
                        Loop
                    End Using
                End Using
                .WriteEndElement()

                .WriteStartElement("site_list")
                Using commandSite As OdbcCommand = NewCommand("SELECT * FROM PRACTICEADD")
                    Using readerSite As OdbcDataReader = commandSite.ExecuteReader
                        Do While readerSite.Read
                            .WriteStartElement("site")
                            .WriteElementString("id", readerSite("PRACTICEID"))
                            ' The site's first address line is used as its name.
                            .WriteElementString("name", CleanText(IfNull(readerSite("ADDRESS1"), Nothing)))
                            .WriteEndElement()
                        Loop
                    End Using
                End Using
                .WriteEndElement()

                .WriteStartElement("room_list")
                Using commandRoom As OdbcCommand = NewCommand("SELECT * FROM AP_PLACE WHERE TYPEID=0")
                    Using readerRoom As OdbcDataReader = commandRoom.ExecuteReader
                        Do While readerRoom.Read
                            .WriteStartElement("room")
                            .WriteElementString("id", readerRoom("ITEMID"))
                            .WriteElementString("name", CleanText(IfNull(readerRoom("ITEMSTRING"), Nothing)))
                            .WriteEndElement()
                        Loop
                    End Using
                End Using
                .WriteEndElement()

                .WriteStartElement("note_context_list")
                ' "notes" is the context under which LoadFullAppointmentObject stores PATIENTTEXT
                ' and from which book_appointment reads its note.
                .WriteElementString("context", "notes")
                .WriteEndElement()

                ' Closing flushes the writer so result holds all four lists before caching.
                .Close()
            End With

            If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result.ToString)

            Return result.ToString
        Catch ex As Exception
            Return XML_Error("appointment_configuration", ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns one slot in full detail for a slot_id of the form AppointmentSlotId produces. The
    ''' type name comes from a left join to AP_PLACE, and end slots are never returned.
    ''' </summary>
    Public Function appointment_slot(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim oNodeSID As XmlNode = oNode.Attributes.GetNamedItem("slot_id")

        If oNodeSID Is Nothing Then Return XML_Error("appointment_slot", "Missing attributes", "The XML is missing some required information")

        Dim slotId As AppointmentSlotId
        Try
            slotId = AppointmentSlotId.Parse(oNodeSID.InnerText)
        Catch ex As Exception
            Return XML_Error("appointment_slot", "Invalid slot_id attribute", ex.Message)
        End Try

        Dim cacheKey As String = String.Join("|", {
                                             "appointment_slot",
                                             slotId.ToString
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Dim selectSql As String = "SELECT slot.*, slottype.ITEMSTRING AS SLOTTYPENAME" &
                                      " FROM AP_DATA slot" &
                                      " LEFT OUTER JOIN AP_PLACE slottype ON slottype.TYPEID=2 AND slottype.ITEMID=slot.SESSIONTYPE" &
                                      " WHERE slot.APPDATE='{0:d-MMM-yyyy}' AND slot.THISTIME='{0:HH:mm}' AND slot.LOCATION={1} AND slot.USERID={2} AND APPTCOLOR<>" & APPTCOLOR.EndSlot
            Using command = NewCommand(selectSql, slotId.AppointmentDate, slotId.LocationId, slotId.UserId)
                Using reader = command.ExecuteReader
                    ' Only the first matching row is used.
                    If Not reader.Read() Then Return XML_Error("appointment_slot", "Cannot get information", "Slot not found")

                    Dim info As New AppointmentSlotInFull
                    LoadFullAppointmentObject(reader, info)

                    Dim result As String = info.ToXML

                    If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result)

                    Return result
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("appointment_slot", ex)
        End Try
    End Function

    ''' <summary>
    ''' Lists slots between start and end, both inclusive, with optional site, staff and status
    ''' filters. Site and staff are added to the SQL only when non-zero, so 0 means all; the status
    ''' filter runs in code, after CalculateSlotStatus has been worked out for each row.
    ''' </summary>
    Public Function appointment_slots(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim oNodeStart As XmlNode = oNode.Attributes.GetNamedItem("start")
        Dim oNodeEnd As XmlNode = oNode.Attributes.GetNamedItem("end")
        Dim oNodeSite As XmlNode = oNode.Attributes.GetNamedItem("site")
        Dim oNodeStaff As XmlNode = oNode.Attributes.GetNamedItem("staff_id")
        Dim oNodeStat As XmlNode = oNode.Attributes.GetNamedItem("status")

        If oNodeStart Is Nothing OrElse oNodeEnd Is Nothing Then Return XML_Error("appointment_slots", "Missing attributes", "The XML is missing some required information")

        Dim dtStart As DateTime
        If Not DateTime.TryParseExact(oNodeStart.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtStart) Then Return XML_Error("appointment_slots", "Invalid attribute", "The start attribute could not be converted to a date/time")
        Dim dtEnd As DateTime
        If Not DateTime.TryParseExact(oNodeEnd.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtEnd) Then Return XML_Error("appointment_slots", "Invalid attribute", "The end attribute could not be converted to a date/time")

        Dim siteId As Integer = 0
        If oNodeSite IsNot Nothing Then
            ' A site of 0 is accepted and means no site filter.
            If Not Integer.TryParse(ChkXMLNode(oNodeSite), siteId) Then Return XML_Error("appointment_slots", "Invalid attribute", "If specified, the site attribute must be numeric")
        End If

        Dim RequiredStaffId As Integer = 0
        ' staff_id, when present, must be positive, since 0 is reserved for "no filter".
        If oNodeStaff IsNot Nothing AndAlso (Not Integer.TryParse(oNodeStaff.InnerText, RequiredStaffId) OrElse RequiredStaffId <= 0) Then Return XML_Error("appointment_slots", "Invalid staffId attribute", "Must be numeric and > 0")

        Dim status() As AppointmentSlotInFull.SlotStatus = Nothing
        If oNodeStat IsNot Nothing Then
            Try
                status = AppointmentSlotInFull.StringToSlotStatusArray(oNodeStat.InnerText, "|")
            Catch ex As ArgumentException
                Return XML_Error("appointment_slots", "Invalid attribute", "status attribute (if specified) must contain one or more valid stati separated by | characters")
            End Try
            ' A status attribute that names no status is refused rather than read as no filter.
            If status.Length = 0 Then
                Return XML_Error("appointment_slots", "Invalid attribute", "status attribute (if specified) must contain one or more valid stati separated by | characters")
            End If
        End If

        ' Every filter is in the key; status values are joined with "," so they do not clash with
        ' the "|" separator.
        Dim cacheKey As String = String.Join("|", {
                                             "appointment_slots",
                                             dtStart.ToString("yyyyMMddHHmm"),
                                             dtEnd.ToString("yyyyMMddHHmm"),
                                             siteId,
                                             RequiredStaffId,
                                             AppointmentSlotInFull.SlotStatusArrayToString(status, ",")
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Dim appointments As New AppointmentSlotList
            ' Same inclusive minute-level range as patient_appointments, with end slots left out.
            Dim selectSql As String = "SELECT slot.* FROM AP_DATA slot WHERE APPTCOLOR<>" & APPTCOLOR.EndSlot & " AND ((slot.APPDATE='{0:d-MMM-yyyy}' AND slot.THISTIME>='{0:HH:mm}') OR slot.APPDATE>'{0:d-MMM-yyyy}') AND ((slot.APPDATE='{1:d-MMM-yyyy}' AND slot.THISTIME<='{1:HH:mm}') OR slot.APPDATE<'{1:d-MMM-yyyy}')"
            If siteId <> 0 Then
                selectSql = selectSql & " AND slot.LOCATION={2}"
            End If
            If RequiredStaffId <> 0 Then
                selectSql = selectSql & " AND slot.USERID={3}"
            End If
            Using command = NewCommand(selectSql, dtStart, dtEnd, siteId, RequiredStaffId)
                Using reader = command.ExecuteReader
                    Do While reader.Read
                        If status IsNot Nothing Then
                            ' Statuses are computed only when filtering, so an unexpected AP_STATE
                            ' fails the request only then.
                            Dim slotStatus = CalculateSlotStatus(reader)
                            If Array.IndexOf(status, slotStatus) = -1 Then Continue Do
                        End If

                        Dim info As New AppointmentSlotInBrief
                        LoadBriefAppointmentObject(reader, info)
                        appointments.Add(info)
                    Loop
                End Using
            End Using

            Dim result As String = appointments.ToXML

            If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result)

            Return result
        Catch ex As Exception
            Return XML_Error("appointment_slots", ex)
        End Try
    End Function

    ''' <summary>
    ''' Lists slots in a range that are currently Booked, Waiting or BeingSeen, optionally for one
    ''' site. Unlike appointment_slots, the status is required, exactly one is allowed, and it is
    ''' turned into SQL conditions instead of using CalculateSlotStatus.
    ''' </summary>
    Public Function surgery_attendees(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim oNodeStart As XmlNode = oNode.Attributes.GetNamedItem("start")
        Dim oNodeEnd As XmlNode = oNode.Attributes.GetNamedItem("end")
        Dim oNodeSite As XmlNode = oNode.Attributes.GetNamedItem("site")
        Dim oNodeStat As XmlNode = oNode.Attributes.GetNamedItem("status")

        If oNodeStart Is Nothing OrElse oNodeEnd Is Nothing OrElse oNodeStat Is Nothing Then Return XML_Error("surgery_attendees", "Missing attributes", "The XML is missing some required information")

        Dim dtStart As DateTime
        If Not DateTime.TryParseExact(oNodeStart.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtStart) Then Return XML_Error("surgery_attendees", "Invalid attribute", "The start attribute could not be converted to a date/time")
        Dim dtEnd As DateTime
        If Not DateTime.TryParseExact(oNodeEnd.InnerText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtEnd) Then Return XML_Error("surgery_attendees", "Invalid attribute", "The end attribute could not be converted to a date/time")

        Dim siteId As Integer = 0
        If oNodeSite IsNot Nothing AndAlso Not Integer.TryParse(ChkXMLNode(oNodeSite), siteId) Then Return XML_Error("surgery_attendees", "Invalid attribute", "If specified, the site attribute must be numeric")

        Dim status As AppointmentSlotInFull.SlotStatus
        Try
            status = AppointmentSlotInFull.StringToSlotStatus(oNodeStat.InnerText)
        Catch ex As ArgumentException
            Return XML_Error("surgery_attendees", "Invalid attribute", "status attribute must be one of Booked, Waiting or BeingSeen.")
        End Try
        ' Only these three statuses can be expressed by the SQL conditions below.
        Select Case status
            Case AppointmentSlotInFull.SlotStatus.Booked,
                AppointmentSlotInFull.SlotStatus.Waiting,
                AppointmentSlotInFull.SlotStatus.BeingSeen
                ' Required result: see if there are any bookings for the day
            Case Else
                Return XML_Error("surgery_attendees", "Invalid attribute", "status attribute must be one of Booked, Waiting or BeingSeen.")
        End Select

        Dim cacheKey As String = String.Join("|", {
                                             "surgery_attendees",
                                             dtStart.ToString("yyyyMMddHHmm"),
                                             dtEnd.ToString("yyyyMMddHHmm"),
                                             siteId,
                                             status.ToString
                                             })
        Dim cacheResult As String = Cache_Check_XML(API_Premiere, cacheKey, intCache)
        If cacheResult <> String.Empty Then Return cacheResult

        Try
            Dim appointments As New AppointmentSlotList
            Dim selectSql As String = "SELECT slot.* FROM AP_DATA slot WHERE ((slot.APPDATE='{0:d-MMM-yyyy}' AND slot.THISTIME>='{0:HH:mm}') OR slot.APPDATE>'{0:d-MMM-yyyy}') AND ((slot.APPDATE='{1:d-MMM-yyyy}' AND slot.THISTIME<='{1:HH:mm}') OR slot.APPDATE<'{1:d-MMM-yyyy}')"
            If siteId <> 0 Then
                selectSql = selectSql & " AND slot.LOCATION={2}"
            End If
            Select Case status
                Case AppointmentSlotInFull.SlotStatus.Booked
                    ' Booked means a pending slot with a patient id or name and no arrival time.
                    selectSql = selectSql & " AND (slot.PATIENTID<>0 OR PATIENTFORENAME<>'' OR PATIENTSURNAME<>'') AND slot.AP_STATE=" & AP_STATE.PendingAttendance & " AND slot.TIMEARRIVED IS NULL"
                Case AppointmentSlotInFull.SlotStatus.Waiting
                    ' Waiting means pending, arrived and not yet seen.
                    selectSql = selectSql & " AND slot.AP_STATE=" & AP_STATE.PendingAttendance & " AND slot.TIMEARRIVED IS NOT NULL AND slot.TIMESEEN IS NULL"
                Case AppointmentSlotInFull.SlotStatus.BeingSeen
                    ' BeingSeen means attended and not yet left.
                    selectSql = selectSql & " AND slot.AP_STATE=" & AP_STATE.Attended & " AND slot.TIMELEFT IS NULL"
                Case Else
                    ' Kept as a guard; validation above already limits status to the three handled
                    ' cases.
                    Return XML_Error("surgery_attendees", "Logic error", "Should not have reached this branch.")
            End Select

            Using command = NewCommand(selectSql, dtStart, dtEnd, siteId)
                Using reader = command.ExecuteReader
                    Do While reader.Read
                        Dim info As New AppointmentSlotInBrief
                        LoadBriefAppointmentObject(reader, info)
                        appointments.Add(info)
                    Loop
                End Using
            End Using

            Dim result As String = appointments.ToXML

            If intCache >= 0 Then Cache_Save_XML(API_Premiere, cacheKey, result)

            Return result
        Catch ex As Exception
            Return XML_Error("surgery_attendees", ex)
        End Try
    End Function

    ''' <summary>
    ''' Changes a booked slot's state for the patient who holds it. Cancelled goes to CancelSlot,
    ''' which frees the slot; the other five allowed states go to UpdateSlotStatus. Both match on
    ''' patient_id, so a wrong patient returns "not found".
    ''' </summary>
    Public Function appointment_slot_status(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim oNodeSlot As XmlNode = oNode.Attributes.GetNamedItem("slot_id")
        Dim oNodeNewStatus As XmlNode = oNode.Attributes.GetNamedItem("new_status")
        Dim oNodePatient As XmlNode = oNode.Attributes.GetNamedItem("patient_id")

        If oNodeSlot Is Nothing OrElse oNodeNewStatus Is Nothing OrElse oNodePatient Is Nothing Then Return XML_Error("appointment_slot_status", "Missing attributes", "The XML is missing some required information")

        Dim slotId As AppointmentSlotId
        Try
            slotId = AppointmentSlotId.Parse(oNodeSlot.InnerText)
        Catch ex As Exception
            Return XML_Error("appointment_slot_status", "Invalid attribute", "slot_id attribute: " & ex.Message)
        End Try

        Dim patientId As Integer

        If Not Integer.TryParse(oNodePatient.InnerText, patientId) OrElse patientId <= 0 Then
            Return XML_Error("appointment_slot_status", "Invalid attribute", "patient_id must be numeric and > 0")
        End If

        ' An empty new_status is refused before parsing so it gets its own message.
        If String.IsNullOrEmpty(oNodeNewStatus.InnerText) Then
            Return XML_Error("appointment_slot_status", "Invalid attribute", "Value required for new_status attribute")
        End If

        Dim newStatus As AppointmentSlotInFull.SlotStatus
        Try
            newStatus = AppointmentSlotInFull.StringToSlotStatus(oNodeNewStatus.InnerText)
        Catch ex As ArgumentException
            Return XML_Error("appointment_slot_status", "Invalid attribute", "Unexpected value for new_status attribute")
        End Try

        Select Case newStatus
            Case AppointmentSlotInFull.SlotStatus.Booked,
                AppointmentSlotInFull.SlotStatus.Waiting,
                AppointmentSlotInFull.SlotStatus.BeingSeen,
                AppointmentSlotInFull.SlotStatus.Left,
                AppointmentSlotInFull.SlotStatus.DNA
                Return UpdateSlotStatus(slotId, patientId, newStatus)
            Case AppointmentSlotInFull.SlotStatus.Cancelled
                Return CancelSlot(slotId, patientId)
            Case Else
                Return XML_Error("appointment_slot_status", "Invalid attribute", "This API only allows new_status to be Booked, Waiting, BeingSeen, Left, DidNotAttend or Cancelled")
        End Select
    End Function

    ''' <summary>
    ''' Books a free slot for a patient, copying the patient's names from PATMAIN and recording the
    ''' booking time and staff member. The slot must exist once, be unbooked, not a break and not an
    ''' end slot. The UPDATE repeats the "empty" conditions, so a slot taken between the check and
    ''' the write changes 0 rows and is reported, not overwritten.
    ''' </summary>
    Public Function book_appointment(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest Then Return "yes"

        Dim oNodeSlot As XmlNode = oNode.Attributes.GetNamedItem("slot_id")
        Dim oNodePatient As XmlNode = oNode.Attributes.GetNamedItem("patient_id")
        Dim oNodeStaff As XmlNode = oNode.Attributes.GetNamedItem("staff_id")
        ' The note is the note_list entry whose context is "notes", the one context
        ' appointment_configuration advertises.
        Dim oNodeNote As XmlNode = oNode.SelectSingleNode("note_list/note[@context='notes']")

        If oNodeSlot Is Nothing OrElse oNodePatient Is Nothing OrElse oNodeStaff Is Nothing Then Return XML_Error("book_appointment", "Missing attributes", "The XML is missing some required information")

        Dim slotId As AppointmentSlotId
        Try
            slotId = AppointmentSlotId.Parse(oNodeSlot.InnerText)
        Catch ex As Exception
            Return XML_Error("book_appointment", "Invalid attribute", "slot_id attribute: " & ex.Message)
        End Try

        Dim patientId As Integer

        If Not Integer.TryParse(oNodePatient.InnerText, patientId) OrElse patientId <= 0 Then
            Return XML_Error("book_appointment", "Invalid attribute", "patient_id must be numeric and > 0")
        End If

        Dim staffId As Integer
        If Not Integer.TryParse(oNodeStaff.InnerText, staffId) OrElse staffId <= 0 Then
            Return XML_Error("book_appointment", "Invalid attribute", "staff_id must be numeric and > 0")
        End If

        Dim presentDateTime As DateTime = Date.Now()

        Dim strNote As String
        If oNodeNote IsNot Nothing Then
            strNote = oNodeNote.InnerText
            ' Notes over 200 characters are cut to 197 plus "...", exactly 200.
            If strNote.Length > 200 Then strNote = strNote.Substring(0, 197) & "..."
        End If

        Dim forename, surname As String

        Using commandPat As OdbcCommand = NewCommand("SELECT * FROM PATMAIN WHERE PATIENTID={0}", patientId)
            Using readerPat As OdbcDataReader = commandPat.ExecuteReader
                ' The patient must exist; the error message is the patient id.
                If Not readerPat.Read Then Return XML_Error("book_appointment", "Patient not found", patientId)

                forename = readerPat("FORENAMES")
                surname = readerPat("SURNAME")
            End Using
        End Using

        ' Check slot is bookable
        ' * Empty booking slot
        ' * Available - not break, not locked
        Const selectSql = "SELECT * FROM AP_DATA WHERE APPDATE='{0:d-MMM-yyyy}' AND THISTIME='{0:HH:mm}' AND USERID={1} AND LOCATION={2}"
        Using command = NewCommand(selectSql, slotId.AppointmentDate, slotId.UserId, slotId.LocationId)
            Using reader = command.ExecuteReader
                If Not reader.Read Then Return XML_Error("book_appointment", "Appointment slot not found", slotId.ToString)

                ' Any patient id or name on the slot means it is already booked.
                If reader("PATIENTID") <> 0 OrElse
                    Not Convert.IsDBNull(reader("PATIENTSURNAME")) OrElse
                    Not Convert.IsDBNull(reader("PATIENTFORENAME")) Then Return XML_Error("book_appointment", "Appointment already booked", slotId.ToString)

                ' Session type 0 is a break, as in LoadFullAppointmentObject, and cannot be
                ' booked.
                If reader("SESSIONTYPE") = 0 Then Return XML_Error("book_appointment", "Cannot allocate break slots", slotId.ToString)
                If reader("APPTCOLOR") = APPTCOLOR.EndSlot Then Return XML_Error("book_appointment", "Cannot allocate end slot", slotId.ToString)

                ' A second matching row means the slot key is not unique, so nothing is booked.
                If reader.Read Then Return XML_Error("book_appointment", "Multiple matching appointment slots found", slotId.ToString)
            End Using
        End Using

        ' Names and the note have single quotes doubled; a missing note writes SQL NULL and not an
        ' empty string. NOTES is set to 'N', and DATEMADE and TIMEMADE take the current day and
        ' "HH:mm" time.
        Using command = NewCommand("UPDATE AP_DATA SET PATIENTID={3}, PATIENTSURNAME='{4}', PATIENTFORENAME='{5}', AP_STATE={6}, NOTES='N', PATIENTTEXT={7}, DATEMADE='{8:d-MMM-yyyy}', TIMEMADE='{8:HH:mm}', MADEBY={9} WHERE APPDATE='{0:d-MMM-yyyy}' AND THISTIME='{0:HH:mm}' AND USERID={1} AND LOCATION={2} AND PATIENTID=0 AND PATIENTSURNAME IS NULL AND PATIENTFORENAME IS NULL".ToString, slotId.AppointmentDate, slotId.UserId, slotId.LocationId, patientId, surname.Replace("'", "''"), forename.Replace("'", "''"), CInt(AP_STATE.PendingAttendance), If(String.IsNullOrEmpty(strNote), "NULL", "'" & strNote.Replace("'", "''") & "'"), presentDateTime, staffId)
            ' Exactly one changed row means success; 0 means the slot was taken or changed after
            ' the checks above.
            Select Case command.ExecuteNonQuery
                Case 0
                    Return XML_Error("book_appointment", "Appointment slot not found (or perhaps booked)", slotId.ToString)
                Case 1
                    Return "<result>OK</result>"
                Case Else
                    Return XML_Error("book_appointment", "Multiple matching appointment slots found", slotId.ToString)
            End Select
        End Using
    End Function

#End Region

End Class
End Namespace
