' Answers XML requests against a clinical system. PrepareResponse reads provider settings from the
' document in tXML_Obj and sets up one INPS_Vision_API instance. It then walks each child of
' calvovio/request and dispatches it by element name to the public method with the same lowercased
' name, wrapping each result in an element named after the request. Every handler takes the
' request node plus a check flag and returns "yes" without doing work when the flag is set;
' otherwise it validates attributes and either calls the API object or runs ADO queries through
' its ADOConn. The per-request cache setting lives in a shared field, and _api is only set up
' inside PrepareResponse, so handlers depend on being reached from its loop.
Option Strict Off
Option Explicit On
Option Infer On
Imports ADODB
Imports System.Text.RegularExpressions
Imports calvovio.library.domain
Imports calvovio.library.domain.vision
Imports System.Xml

Namespace calvovio.library
    Public Class cls_VISION
        ''' <summary>
        ''' Identifier passed as the first argument of every Cache_Check_DB and Cache_Save_DB call
        ''' in this class, so cache entries written here are filed under it.
        ''' </summary>
        Public Const API_VISION As Integer = 10
        ''' <summary>
        ''' The request document. The caller must assign it before PrepareResponse, which reads the
        ''' logging flag, the provider settings and the request list from it.
        ''' </summary>
        Public tXML_Obj As XmlDocument
        ''' <summary>
        ''' Set at the start of each PrepareResponse from /calvovio/logging/provider. Only the exact
        ''' text "yes" turns it on, and then the constructor's logger is handed to the API's Setup;
        ''' otherwise Nothing is passed.
        ''' </summary>
        Private Log_Host As Boolean = False
        ''' <summary>
        ''' Cache setting for the request currently being dispatched. PrepareResponse overwrites it
        ''' before each request element: -2 when the cache attribute is absent or empty, otherwise
        ''' the parsed value, which must be at least -2. Handlers pass it to every Cache_Check_DB
        ''' call and save fresh recordsets only when it is 0 or more.
        ''' </summary>
        Private intCache As Integer = -2
        ''' <summary>
        ''' Holds whatever the most recent Cache_Check_DB call returned. Nothing means a miss, and
        ''' the handler then opens its own recordset instead.
        ''' </summary>
        Private oCache As Recordset
        ''' <summary>
        ''' Created and set up fresh by each PrepareResponse call and torn down in its Finally
        ''' block. Handlers use it both for typed calls and for its ADOConn connection.
        ''' </summary>
        Private _api As INPS_Vision_API
        Private _logger As XMLLogFile
        Private _tempPath As String
        Private _cachePath As String

        Private Sub New()
            ' hide the default constructor
        End Sub

        ' but allow creation from within the library
        Friend Sub New(logger As XMLLogFile, tempPath As String, cachePath As String)
            ' The values are kept as given. The logger reaches the API only when provider logging
            ' is switched on in the request document.
            _logger = logger
            _tempPath = tempPath
            _cachePath = cachePath
        End Sub
        ''' <summary>
        ''' Both overloads prefix the function name with "cls_VISION." so that errors from the
        ''' shared ModCALVOVIO formatter name this class. The returned string is appended straight
        ''' into the response.
        ''' </summary>
        Protected Function XML_Error(ErrFunction As String, Optional errDescription As String = "", Optional errMessage As String = "") As String
            Return ModCALVOVIO.XML_Error("cls_VISION." & ErrFunction, errDescription, errMessage)
        End Function
        Protected Function XML_Error(ErrFunction As String, ex As Exception) As String
            Return ModCALVOVIO.XML_Error("cls_VISION." & ErrFunction, ex)
        End Function

        ''' <summary>
        ''' Returns the whole response body as a StringBuilder. If API setup fails, the result is
        ''' that single error and Teardown is not called, because the return happens before the Try
        ''' whose Finally tears down. Otherwise each request element produces its own wrapper
        ''' whether it succeeds or fails, so one bad request does not stop the rest. Example:
        ''' &lt;request&gt;&lt;staff_list check=""/&gt;&lt;/request&gt; yields &lt;staff_list
        ''' check=""&gt;yes&lt;/staff_list&gt;.
        ''' </summary>
        Public Function PrepareResponse() As System.Text.StringBuilder
            Dim tSB As System.Text.StringBuilder     'used for building the response
            ' Run the requests
            Log_Host = (ModCALVOVIO.ChkXMLNode(tXML_Obj.SelectSingleNode("/calvovio/logging/provider")) = "yes")

            Dim provider_options As New System.Collections.Specialized.StringDictionary()
            ' The api element must exist, since its Attributes are read directly, and only a
            ' non-empty version attribute is passed on. The db, uid and pwd nodes are read with
            ' InnerText and so must be present, while extra goes through ChkXMLNode.
            Dim version As String = ModCALVOVIO.ChkXMLAttribute(tXML_Obj.SelectSingleNode("/calvovio/provider/api").Attributes.GetNamedItem("version"))
            If version <> "" Then
                provider_options.Add("version", version)
            End If
            provider_options.Add("db", tXML_Obj.SelectSingleNode("/calvovio/provider/db").InnerText)
            provider_options.Add("uid", tXML_Obj.SelectSingleNode("/calvovio/provider/uid").InnerText)
            provider_options.Add("pwd", tXML_Obj.SelectSingleNode("/calvovio/provider/pwd").InnerText)
            provider_options.Add("extra", ModCALVOVIO.ChkXMLNode(tXML_Obj.SelectSingleNode("/calvovio/provider/extra")))
            ' A new API object is made per call. A Setup failure is turned into a one-error
            ' response.
            _api = New INPS_Vision_API()
            Try
                _api.Setup(If(Log_Host, _logger, Nothing), provider_options, IClinicalAPI.Options.None)
            Catch ex As Exception
                Return New Text.StringBuilder(XML_Error("PrepareResponse", ex))
            End Try
            Try
                tSB = New System.Text.StringBuilder()      'used for building the response
                Dim x As Integer
                Dim strRequest As String 'safer to compare lower case
                ' The path has no leading slash, so it is resolved from the document node, which
                ' still reaches the calvovio root element.
                Dim xmlRequest As Xml.XmlNode = tXML_Obj.SelectSingleNode("calvovio/request")
                Dim provider As Object()
                Dim i As Integer
                Dim check As Boolean = False


                For x = 0 To xmlRequest.ChildNodes.Count - 1
                    ' Lowercasing the name both picks the method for CallByName and names the
                    ' wrapper element, so <Patient_List> is answered in <patient_list>. Comment
                    ' and text children are skipped.
                    strRequest = LCase(xmlRequest.ChildNodes.Item(x).Name)
                    If strRequest <> "#comment" And strRequest <> "#text" Then
                        tSB.Append("<" & strRequest)
                        check = False
                        For i = 0 To xmlRequest.ChildNodes.Item(x).Attributes.Count - 1
                            ' Each request attribute is echoed on the wrapper with &, <, > and the
                            ' double quote escaped, letting the caller match responses to
                            ' requests. The mere presence of an attribute named check switches the
                            ' request into test mode, whatever its value.
                            tSB.Append(" " & xmlRequest.ChildNodes.Item(x).Attributes.Item(i).Name & "=""" & xmlRequest.ChildNodes.Item(x).Attributes.Item(i).Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;") & """")
                            If xmlRequest.ChildNodes.Item(x).Attributes.Item(i).Name = "check" Then
                                check = True
                            End If
                        Next
                        tSB.Append(">")
                        Dim cache_ok As Boolean = True
                        ' The cache value is parsed per request. A value such as "abc" or "-3"
                        ' appends an error inside the wrapper and skips the call, while "-2",
                        ' "-1", "0" and larger are accepted.
                        Dim cache_attr_val As String = ModCALVOVIO.ChkXMLAttribute(xmlRequest.ChildNodes.Item(x).Attributes.GetNamedItem("cache"))
                        If String.IsNullOrEmpty(cache_attr_val) Then
                            intCache = -2
                        Else
                            If (Not Integer.TryParse(cache_attr_val, intCache)) OrElse (intCache < -2) Then
                                tSB.Append(XML_Error("PrepareResponse", "Bad value for cache attribute", "If the cache attribute is supplied, it must be a numeric value >= -2"))
                                cache_ok = False
                            End If
                        End If
                        If cache_ok Then
                            Try
                                ' CallByName late-binds to a member of this object with the
                                ' request's lowercased name, passing the node and the check flag
                                ' as its two arguments. Whatever the handler returns is appended
                                ' as-is.
                                provider = {xmlRequest.ChildNodes.Item(x), check}
                                tSB.Append(CallByName(Me, strRequest, CallType.Method, provider))
                            Catch ex1 As MissingMemberException 'No such method
                                ' An unknown name in test mode answers "no". Together with each
                                ' handler's "yes", this lets a caller probe which requests are
                                ' supported.
                                If check Then
                                    tSB.Append("no")
                                Else
                                    tSB.Append(XML_Error("PrepareResponse", "Unknown request", "The function """ & strRequest & """ is not recognised"))
                                End If
                            Catch ex2 As Exception 'Other errors during processing
                                ' Any other exception from dispatch or from the handler, such as a
                                ' missing term element in patient_attach, is reported inside the
                                ' wrapper and the loop moves on.
                                tSB.Append(XML_Error("PrepareResponse", ex2))
                            End Try
                        End If
                        tSB.Append("</" & strRequest & ">")
                    End If
                Next x
                Return tSB
            Finally
                Try
                    ' Teardown runs whether the loop finished or threw. A Teardown exception is
                    ' caught here so it does not escape PrepareResponse.
                    _api.Teardown()
                Catch ex As Exception
                    PrepareResponse = New Text.StringBuilder(XML_Error("PrepareResponse", ex))
                End Try
            End Try
        End Function

        ' following is used by most of the functions to dispose of the recordset objects
        Private Sub Close(ByVal rs As Recordset)
            ' Accepts Nothing. Closes the recordset only if it is open, then releases the COM
            ' wrapper, so the object must not be used afterwards; callers set their variable to
            ' Nothing right after.
            If Not rs Is Nothing Then
                If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
                Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            End If
        End Sub
        Private Function IfNull(objectToTest As Object, returnIfNull As Object) As Object
            ' Returns the replacement only for a database null. Any other value, including
            ' Nothing, comes back unchanged.
            If Convert.IsDBNull(objectToTest) Then Return returnIfNull Else Return objectToTest
        End Function
        Public Function patient_referral_set(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            ' As in every handler here, test mode returns "yes" without touching the API. The real
            ' work is handed to the shared ModCALVOVIO routine.
            If bIsTest Then
                Return "yes"
            Else
                Return ModCALVOVIO.XML_Patient_Referral_Set(oNode)
            End If
        End Function

        Public Function staff_list(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                Dim result As New System.Text.StringBuilder
                Dim staff As List(Of domain.staff)
                Try
                    ' Each staff object writes its own XML into a fragment-level writer with no
                    ' declaration, so the result is a run of sibling elements inside the request
                    ' wrapper. An empty list gives an empty string.
                    staff = _api.staff_list()
                    Dim xml_settings As New Xml.XmlWriterSettings
                    xml_settings.OmitXmlDeclaration = True
                    xml_settings.ConformanceLevel = Xml.ConformanceLevel.Fragment
                    Dim w As Xml.XmlWriter = Xml.XmlWriter.Create(result, xml_settings)
                    For Each s In staff : s.ToXML(w) : Next
                    w.Close()
                Catch ex As Exception
                    Return XML_Error("staff_list", ex)
                End Try
                Return result.ToString
            End If
        End Function

        Public Function patient_list(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                Dim result As New System.Text.StringBuilder
                Dim idstart As Integer = 0
                Dim idsize As Integer = 0
                ' Both start and size must be present and non-empty. Val reads the leading number,
                ' so "10abc" gives 10 and "abc" gives 0, and CInt then rounds. No further range
                ' check is made before the API call.
                If ChkXMLAttribute(oNode.Attributes.GetNamedItem("start")) = "" Or ChkXMLAttribute(oNode.Attributes.GetNamedItem("size")) = "" Then
                    Return XML_Error("patient_list", "Missing attributes", "The XML is missing some required information")
                Else
                    idstart = CInt(Val(ChkXMLAttribute(oNode.Attributes.GetNamedItem("start"))))
                    idsize = CInt(Val(ChkXMLAttribute(oNode.Attributes.GetNamedItem("size"))))
                End If
                Dim ids As List(Of String)
                Try
                    ' Each id comes back as an <id> element whose text is escaped by the writer.
                    ids = _api.patient_list(idstart, idsize)
                    Dim xml_settings As New Xml.XmlWriterSettings
                    xml_settings.OmitXmlDeclaration = True
                    xml_settings.ConformanceLevel = Xml.ConformanceLevel.Fragment
                    Dim w As Xml.XmlWriter = Xml.XmlWriter.Create(result, xml_settings)
                    For Each id In ids
                        w.WriteElementString("id", id)
                    Next
                    w.Close()
                Catch ex As Exception
                    Return XML_Error("patient_list", ex)
                End Try
                Return result.ToString
            End If
        End Function

        Public Function patient_changed(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                patient_changed = ""

                Dim result As New System.Text.StringBuilder
                ' Without dtg_start the range begins at 1900-01-01, and without dtg_end it ends at
                ' the current time, so a request with no dates covers everything up to now.
                Dim startdate As DateTime = New DateTime(1900, 1, 1)
                Dim enddate As DateTime = Now
                Dim validText As String = ""

                If (ChkXMLAttribute(oNode.Attributes("dtg_start")) <> "") Then
                    Try
                        ' Dates must match one of the shared input formats exactly, in the
                        ' invariant culture. A parse failure returns an error carrying the
                        ' exception message.
                        startdate = Date.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg_start")), ModCALVOVIO.INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                    Catch ex As Exception
                        Return XML_Error("patient_changed", "Bad start date attribute", ex.Message)
                    End Try
                End If

                If (ChkXMLAttribute(oNode.Attributes("dtg_end")) <> "") Then
                    Try
                        enddate = Date.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg_end")), ModCALVOVIO.INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                    Catch ex As Exception
                        Return XML_Error("patient_changed", "Bad end date attribute", ex.Message)
                    End Try
                End If

                ' A negative difference in seconds means the end precedes the start. Equal values
                ' pass, giving a zero-length range.
                If DateDiff(DateInterval.Second, startdate, enddate) < 0 Then
                    Return XML_Error("patient_changed", "Bad date attributes", "You have specified an End date that is before the start date")
                End If

                ' type must be exactly clinical, demographic, referral or request, compared
                ' case-sensitively. An absent or empty value gets its own message.
                validText = ChkXMLAttribute(oNode.Attributes.GetNamedItem("type"))
                If validText <> "clinical" AndAlso
                        validText <> "demographic" AndAlso
                        validText <> "referral" AndAlso
                        validText <> "request" Then
                    If validText = "" Then
                        Return XML_Error("patient_changed", "Bad attribute", "A value is required for ""type""")
                    Else
                        Return XML_Error("patient_changed", "Bad attribute", "Unrecognised type attribute")
                    End If
                End If

                Dim ids As List(Of String)
                Try
                    ' The checked type text and both dates go to the API unchanged. Results are
                    ' written as <id> elements, as in patient_list.
                    ids = _api.patient_changed(startdate, enddate, validText)
                    Dim xml_settings As New Xml.XmlWriterSettings
                    xml_settings.OmitXmlDeclaration = True
                    xml_settings.ConformanceLevel = Xml.ConformanceLevel.Fragment
                    Dim w As Xml.XmlWriter = Xml.XmlWriter.Create(result, xml_settings)
                    For Each pid As String In ids
                        w.WriteElementString("id", pid)
                    Next
                    w.Close()
                Catch ex As Exception
                    Return XML_Error("patient_changed", ex)
                End Try
                Return result.ToString

            End If
        End Function

        Public Function patient_demographic(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                Dim result As New System.Text.StringBuilder
                Dim id As String = ModCALVOVIO.ChkXMLAttribute(oNode.Attributes.GetNamedItem("id"))


                ' Only the presence of id is checked here; its format is left to the API. Any API
                ' or serialisation failure becomes an error string.
                If id = "" Then
                    Return XML_Error("patient_demographic", "Missing patient ID", "The XML is missing some required information")
                End If
                Dim p As patient

                Try
                    p = _api.patient_demographic(id)

                    Dim xml_settings As New Xml.XmlWriterSettings
                    xml_settings.OmitXmlDeclaration = True
                    xml_settings.ConformanceLevel = Xml.ConformanceLevel.Fragment
                    Dim w As Xml.XmlWriter = Xml.XmlWriter.Create(result, xml_settings)
                    p.ToXML(w)
                    w.Close()
                Catch ex As Exception
                    Return XML_Error("patient_demographic", ex)
                End Try
                Return result.ToString
            End If
        End Function

        Public Function patient_attach(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                ' Only the exact value "yes" makes this a dry run. The flag is passed to the API,
                ' which decides what a dry run skips.
                Dim dry_run As Boolean = (ChkXMLAttribute(oNode.Attributes.GetNamedItem("dry_run")) = "yes")
                Dim sPatient_ID As String = ChkXMLAttribute(oNode.Attributes.GetNamedItem("id"))
                If sPatient_ID = "" Then
                    Return XML_Error("patient_attach", "Missing patient ID", "The XML is missing some required information")
                End If
                Dim information As New patient_attachment_info()
                ' staff_id is read from a child element, not an attribute, and is required.
                information.StaffId = ChkXMLNode(oNode.SelectSingleNode("staff_id"))
                If information.StaffId = "" Then
                    Return XML_Error("patient_attach", "Missing Staff ID", "The XML is missing some required information")
                End If
                ' A missing or empty <dtg> child stamps the attachment with the current time;
                ' otherwise the text must match the shared input formats.
                If String.IsNullOrEmpty(ChkXMLNode(oNode.SelectSingleNode("dtg"))) Then
                    information.DateAttached = Now()
                Else
                    Try
                        information.DateAttached = Date.ParseExact(ChkXMLNode(oNode.SelectSingleNode("dtg")), ModCALVOVIO.INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                    Catch ex As Exception
                        Return XML_Error("patient_attach", "Bad <dtg> element", ex.Message)
                    End Try
                End If
                information.Heading = ChkXMLNode(oNode.SelectSingleNode("heading"))
                information.Title = ChkXMLNode(oNode.SelectSingleNode("title"))
                information.Detail = ChkXMLNode(oNode.SelectSingleNode("detail"))

                ' Codings are taken from coding_list/coding when any exist, else from direct
                ' coding children. Each must have term, code and scheme children; a missing one
                ' throws outside this method's Try, so PrepareResponse reports it.
                Dim codings As XmlNodeList = oNode.SelectNodes("coding_list/coding")
                If codings.Count = 0 Then codings = oNode.SelectNodes("coding")
                For Each cNode As XmlNode In codings
                    Dim c As New coded_data()
                    c.CodeTerm = cNode.SelectSingleNode("term").InnerText
                    c.CodeValue = cNode.SelectSingleNode("code").InnerText
                    c.CodeScheme = cNode.SelectSingleNode("scheme").InnerText
                    information.Coding.Add(c)
                Next

                Dim a As patient_attachment_data = Nothing
                If ChkXMLNode(oNode.SelectSingleNode("file")) <> "" Then
                    a = New patient_attachment_data()
                    a.Name = ChkXMLNode(oNode.SelectSingleNode("file/name"))
                    a.Data = Convert.FromBase64String(ChkXMLNode(oNode.SelectSingleNode("file/base64")))
                End If

                Try
                    ' Declaring upper bound -1 gives an empty array, so the API always receives an
                    ' array: empty without a file, and one element with it.
                    Dim attachment_array(-1) As patient_attachment_data
                    If Not a Is Nothing Then ReDim attachment_array(0) : attachment_array(0) = a
                    Dim result As String = _api.patient_attach(sPatient_ID, information, attachment_array, dry_run)
                    ' The API's result text is wrapped in <result> without escaping.
                    Return "<result>" & result & "</result>"
                Catch ex As Exception
                    Return XML_Error("patient_attach", ex)
                End Try
            End If
        End Function

        Public Function patient_attachments(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                Dim id As String = ModCALVOVIO.ChkXMLAttribute(oNode.Attributes.GetNamedItem("id"))
                If id = "" Then
                    Return XML_Error("patient_attachments", "Missing patient ID", "The XML is missing some required information")
                End If
                Dim newerthan As DateTime
                ' Without dtg the cut-off passed to the API defaults to 1971-01-01. With dtg, the
                ' text must match the shared input formats.
                If ModCALVOVIO.ChkXMLAttribute(oNode.Attributes.GetNamedItem("dtg")) <> "" Then
                    Try
                        newerthan = Date.ParseExact(ModCALVOVIO.ChkXMLAttribute(oNode.Attributes("dtg")), ModCALVOVIO.INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                    Catch ex As Exception
                        Return XML_Error("patient_attachments", "Bad attribute", ex.Message)
                    End Try
                Else
                    newerthan = New DateTime(1971, 1, 1)
                End If
                Dim result As New System.Text.StringBuilder
                Try
                    ' Each download entry writes its own XML. An empty list yields an empty
                    ' string.
                    Dim dl As List(Of patient_attachment_download) = _api.patient_attachments(id, newerthan)
                    Dim xml_settings As New Xml.XmlWriterSettings
                    xml_settings.OmitXmlDeclaration = True
                    xml_settings.ConformanceLevel = Xml.ConformanceLevel.Fragment
                    Dim w As Xml.XmlWriter = Xml.XmlWriter.Create(result, xml_settings)
                    For Each d As patient_attachment_download In dl
                        d.ToXML(w)
                    Next
                    w.Close()
                Catch ex As Exception
                    Return XML_Error("patient_attachments", ex)
                End Try
                Return result.ToString
            End If
        End Function

        Public Function patient_attachment(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                Dim result As New System.Text.StringBuilder
                Dim id As String = ModCALVOVIO.ChkXMLAttribute(oNode.Attributes.GetNamedItem("id"))


                If id = "" Then
                    Return XML_Error("patient_attachment", "Missing patient ID", "The XML is missing some required information")
                End If
                ' Both the patient id and document_id are required before the API is asked for the
                ' single attachment.
                Dim document_id As String = ModCALVOVIO.ChkXMLAttribute(oNode.Attributes.GetNamedItem("document_id"))
                If document_id = "" Then
                    Return XML_Error("patient_attachment", "Missing document identifier", "The XML is missing some required information")
                End If

                Try
                    Dim a As patient_attachment_data = _api.patient_attachment(id, document_id)
                    Dim xml_settings As New Xml.XmlWriterSettings
                    xml_settings.OmitXmlDeclaration = True
                    xml_settings.ConformanceLevel = Xml.ConformanceLevel.Fragment
                    Dim w As Xml.XmlWriter = Xml.XmlWriter.Create(result, xml_settings)
                    a.ToXML(w)
                    w.Close()
                Catch ex As Exception
                    Return XML_Error("patient_attachment", ex)
                End Try
                Return result.ToString
            End If
        End Function

        ''' <summary>
        ''' Builds &lt;referral&gt; elements from database rows rather than through typed API calls.
        ''' For each referral it reads the linked letter, organisation and department and joins them
        ''' into one summary text. It then picks a UBRN out of that text and scores the text and the
        ''' referral code against the shared referral index to choose a best location and specialty.
        ''' The COM application object and the main recordset are released in the outer Finally,
        ''' including on early returns.
        ''' </summary>
        Public Function patient_referrals(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                patient_referrals = ""

                Dim result As New System.Text.StringBuilder
                Dim referral As defCode
                Dim top_location As Integer, top_specialty As Integer
                Dim hosp_no As String
                Dim hosp_id As Long
                Dim startdate As New DateTime(1900, 1, 1)
                Dim enddate As DateTime = Now()
                Dim i As Integer, j As Integer      'Used as simple loop counters
                Dim s As String, cb_ubrn As String, l As String
                Dim tDefReferralIndex() As defReferralIndex
                Dim WordApp As Object
                Dim oRs, oRs2 As Recordset
                Dim LoopMatch As Integer   'used when matching the summary text

                ' Index entries start at 1, and element 0 serves as the fallback winner for
                ' location and specialty. An index whose upper bound is 0 therefore has nothing to
                ' match and is rejected.
                If UBound(ModCALVOVIO.ReferralIndex) = 0 Then
                    Return XML_Error("patient_referrals", "Missing referral index", "The CALVOVIO needs an XML referral index before it can process this request")
                End If

                hosp_no = ModCALVOVIO.ChkXMLAttribute(oNode.Attributes.GetNamedItem("id"))
                If hosp_no = "" Then
                    Return XML_Error("patient_referrals", "Missing patient ID", "The XML is missing some required information")
                End If
                ' Only text that parses as a Long, such as "12345", is accepted before hosp_no is
                ' placed in the SQL filters; "12a" is refused.
                If Not Long.TryParse(hosp_no, hosp_id) Then
                    Return XML_Error("patient_referrals", "Invalid patient ID", "The patient ID must be numeric")
                End If

                If ModCALVOVIO.ChkXMLAttribute(oNode.Attributes("dtg_start")) <> "" Then
                    Try
                        startdate = Date.ParseExact(ModCALVOVIO.ChkXMLAttribute(oNode.Attributes("dtg_start")), ModCALVOVIO.INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                    Catch ex As Exception
                        Return XML_Error("patient_referrals", "Bad start date attribute", ex.Message)
                    End Try
                End If

                If ModCALVOVIO.ChkXMLAttribute(oNode.Attributes("dtg_end")) <> "" Then
                    Try
                        enddate = Date.ParseExact(ModCALVOVIO.ChkXMLAttribute(oNode.Attributes("dtg_end")), ModCALVOVIO.INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                    Catch ex As Exception
                        Return XML_Error("patient_referrals", "Bad end date attribute", ex.Message)
                    End Try
                End If

                ' As in patient_changed, an end date before the start date is refused.
                If DateDiff(DateInterval.Second, startdate, enddate) < 0 Then
                    Return XML_Error("patient_referrals", "Bad date attributes", "You have specified an End date that is before the start date")
                End If

                ' Arrays are reference types, so this names the shared ModCALVOVIO.ReferralIndex.
                ' The Total values computed below are written into that shared index and
                ' overwritten for each row.
                tDefReferralIndex = ModCALVOVIO.ReferralIndex

                WordApp = Nothing
                oRs = Nothing
                oRs2 = Nothing
                Try
                    ' The application object is started hidden, with alerts off, for
                    ' File_ReadPlainText. If it cannot be created, WordApp stays Nothing and is
                    ' passed on that way.
                    WordApp = CreateObject("Word.application")
                    WordApp.Visible = False
                    WordApp.displayalerts = False
                Catch
                    WordApp = Nothing
                End Try

                Try
                    ' The cache key combines the patient id and both dates in their default string
                    ' form. A hit reuses the cached recordset. A miss runs the query, which keeps
                    ' rows with auditflag 1, the patient's master_id and an eventdate inside the
                    ' inclusive range, and saves the result only when intCache is 0 or more.
                    oCache = Cache_Check_DB(API_VISION, "dbReferral|" & hosp_no & "|" & startdate & "|" & enddate, intCache)
                    If oCache Is Nothing Then
                        oRs = New ADODB.Recordset
                        Try
                            oRs.Open("SELECT * FROM referral WHERE (auditflag=1) AND (eventdate >='" & Format(startdate, "yyyy-MM-dd HH:mm:ss") & "') AND (eventdate <='" & Format(enddate, "yyyy-MM-dd HH:mm:ss") & "') AND (master_id=" & hosp_no & ")", _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                        Catch db_ex As Exception
                            Return XML_Error("patient_referrals", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                        End Try
                        If intCache >= 0 Then Cache_Save_DB(API_VISION, "dbReferral|" & hosp_no & "|" & startdate & "|" & enddate, oRs)
                    Else
                        oRs = oCache
                    End If
                    Try
                        Do Until oRs.EOF
                            cb_ubrn = ""
                            top_location = 0 : top_specialty = 0

                            ' Each row becomes one <referral> element with children in a fixed
                            ' order: coding, empty title, date, staff, decoded status and type,
                            ' cleaned notes, then cb_ubrn, location, specialty and content.
                            result.Append("<referral id=""" & oRs.Fields("entity_id").Value & """>")
                            ' The code is always taken as scheme "Read V2". The same scheme string
                            ' is compared against the index codes further down.
                            referral.Scheme = "Read V2"
                            referral.Code = ModCALVOVIO.GetCode(oRs.Fields("Read_Code").Value, referral.Scheme)
                            referral.Term = CStr(oRs.Fields("read_term").Value)
                            result.Append(ModCALVOVIO.GetCodingXML(referral))
                            result.Append("<title><![CDATA[]]></title>")
                            result.Append("<dtg>" & Format(oRs.Fields("EventDate").Value, "yyyy-MM-dd") & "</dtg>")
                            result.Append("<staff_id>" & oRs.Fields("Clinician").Value & "</staff_id>")
                            result.Append("<status>" & Vision_Referral_Status(oRs.Fields("status").Value) & "</status>")
                            result.Append("<type>" & Vision_Referral_Type(oRs.Fields("inpatient").Value) & "</type>")
                            result.Append("<notes><![CDATA[" & ModCALVOVIO.CleanText(oRs.Fields("text").Value) & "]]></notes>")

                            ' The letter lookup is cached per patient and referral id. Only the
                            ' first matching letters row is read, and its file text comes through
                            ' File_ReadPlainText; with no letter the summary starts empty.
                            Try 'now pull the summary (if required) - returns a list of documents
                                'first the letter
                                oCache = Cache_Check_DB(API_VISION, "dbRefLetter|" & hosp_no & "|" & oRs.Fields("entity_id").Value, intCache)
                                If oCache Is Nothing Then
                                    oRs2 = New ADODB.Recordset
                                    Try
                                        oRs2.Open("SELECT * FROM letters WHERE (auditflag=1) AND (lettertype='LET001') AND (master_id=" & hosp_no & ") AND (source_ty=59) AND (source_id=" & oRs.Fields("entity_id").Value & ")", _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                                    Catch db_ex As Exception
                                        Return XML_Error("patient_referrals", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                                    End Try
                                    ' Only a freshly opened recordset is saved, and only when
                                    ' intCache is 0 or more.
                                    If intCache >= 0 Then Cache_Save_DB(API_VISION, "dbRefLetter|" & hosp_no & "|" & oRs.Fields("entity_id").Value, oRs2)
                                Else
                                    oRs2 = oCache
                                End If

                                ' s is rebuilt for every row: this assignment replaces it, and the
                                ' later lookups only prepend to it.
                                If oRs2.EOF Then s = "" Else s = "Letter: " & ModCALVOVIO.File_ReadPlainText("P:\WORDPROC\CLINCORR\" & oRs2.Fields("filename").Value, WordApp)
                            Finally
                                Close(oRs2)
                                oRs2 = Nothing
                            End Try

                            Try 'Then tell us which organisation/hospital this letter was for
                                ' Organisation and department keys are built from the entity id
                                ' alone, so these cache entries are shared with patient_requests.
                                oCache = Cache_Check_DB(API_VISION, "dbOrg|" & oRs.Fields("organisa").Value, intCache)
                                If oCache Is Nothing Then
                                    oRs2 = New ADODB.Recordset
                                    Try
                                        oRs2.Open("SELECT * FROM organisati WHERE (auditflag=1) AND (entity_id=" & oRs.Fields("organisa").Value & ")", _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                                    Catch db_ex As Exception
                                        Return XML_Error("patient_referrals", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                                    End Try
                                    If intCache >= 0 Then Cache_Save_DB(API_VISION, "dbOrg|" & oRs.Fields("organisa").Value, oRs2)
                                Else
                                    oRs2 = oCache
                                End If

                                ' Because each lookup prepends, the final summary reads Specialty,
                                ' then Location, then Letter, each on its own line when found.
                                If Not oRs2.EOF Then s = "Location: " & oRs2.Fields("name").Value & vbNewLine & s
                            Finally
                                Close(oRs2)
                                oRs2 = Nothing
                            End Try

                            Try 'Finally add the department/speciality (depending on how it is defined)
                                oCache = Cache_Check_DB(API_VISION, "dbDept|" & oRs.Fields("departmnt").Value, intCache)
                                If oCache Is Nothing Then
                                    oRs2 = New ADODB.Recordset
                                    Try
                                        oRs2.Open("SELECT * FROM department WHERE (auditflag=1) AND (entity_id=" & oRs.Fields("departmnt").Value & ")", _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                                    Catch db_ex As Exception
                                        Return XML_Error("patient_referrals", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                                    End Try
                                    If intCache >= 0 Then Cache_Save_DB(API_VISION, "dbDept|" & oRs.Fields("departmnt").Value, oRs2)
                                Else
                                    oRs2 = oCache
                                End If
                                If Not oRs2.EOF Then s = "Specialty: " & oRs2.Fields("name").Value & vbNewLine & s
                            Finally
                                Close(oRs2)
                                oRs2 = Nothing
                            End Try

                            'Spot the UBRN
                            If InStr(s, "UBRN", CompareMethod.Text) <> 0 Then
                                ' The UBRN is the first 12 digits among the 18 characters after
                                ' the first "UBRN", found case-insensitively. Example: "ubrn: 1234
                                ' 5678 9012 ..." takes ": 1234 5678 9012 .", strips the non-digits
                                ' to "123456789012" and keeps all 12. Fewer digits give a shorter
                                ' value.
                                cb_ubrn = Mid(s, InStr(s, "UBRN", CompareMethod.Text) + 4, 18)
                                cb_ubrn = System.Text.RegularExpressions.Regex.Replace(cb_ubrn, "[^0-9]", "")
                                cb_ubrn = Microsoft.VisualBasic.Left(cb_ubrn, 12)
                            End If
                            result.Append("<cb_ubrn>" & cb_ubrn & "</cb_ubrn>")

                            'Cleanup the data......
                            l = s
                            ' Each stop word that is found cuts l just before its first
                            ' occurrence. When a word is absent, InStr returns 0 and Left$ is
                            ' given -1, which throws; the empty Catch turns that into "leave l
                            ' unchanged". Only l is cut, so s keeps the full text for the UBRN and
                            ' the content.
                            For i = 1 To UBound(ReferralSetup.StopWord)
                                Try : l = Left$(l, InStr(l, ReferralSetup.StopWord(i), CompareMethod.Text) - 1)
                                Catch : End Try
                            Next

                            'Identify the best Location and Specialty
                            For i = 1 To UBound(tDefReferralIndex)
                                ' Every entry from 1 is reset for each row, so no score carries
                                ' over from the previous referral. Element 0 is not reset by this
                                ' loop.
                                tDefReferralIndex(i).Total = 0

                                'Check against the Code list first
                                For j = 1 To UBound(tDefReferralIndex(i).Code)
                                    ' A code entry matches when the schemes are equal and the
                                    ' referral code starts with the entry's code, so an entry "AB"
                                    ' matches "AB12" but not "A1". The first hit adds a flat 100
                                    ' and skips text scoring for that entry.
                                    If referral.Scheme = tDefReferralIndex(i).Code(j).Scheme And Left(referral.Code, Len(tDefReferralIndex(i).Code(j).Code)) = tDefReferralIndex(i).Code(j).Code Then
                                        tDefReferralIndex(i).Total += 100
                                        Exit For
                                    End If
                                Next j

                                'If we haven't got a match from the code, try the text
                                If tDefReferralIndex(i).Total = 0 Then
                                    For j = 1 To UBound(tDefReferralIndex(i).Text)
                                        ' InStr finds only the first occurrence of each index text
                                        ' in the cut-down text l, so a phrase repeated in the
                                        ' letter adds its score once.
                                        LoopMatch = InStr(l, tDefReferralIndex(i).Text(j).Text, CompareMethod.Text)
                                        If LoopMatch <> 0 Then
                                            If ModCALVOVIO.ReferralSetup.Weighting Then
                                                ' With weighting on, a hit counts more the earlier
                                                ' it appears. A score of 50 found at position 20 of
                                                ' a 200-character text adds 50 × 180 / 200 = 45,
                                                ' while a hit at position 1 adds 49.75. Without
                                                ' weighting, the full score is added.
                                                tDefReferralIndex(i).Total += (tDefReferralIndex(i).Text(j).Score * ((Len(l) - LoopMatch) / Len(l)))
                                            Else
                                                tDefReferralIndex(i).Total += tDefReferralIndex(i).Text(j).Score
                                            End If
                                        End If
                                    Next j
                                End If
                            Next i

                            For i = 1 To UBound(tDefReferralIndex)
                                ' An entry wins only if it strictly beats the current best and has
                                ' the matching Type. Ties therefore keep the earlier entry, and
                                ' anything not above element 0's Total loses; with no winner, both
                                ' choices stay at element 0.
                                If tDefReferralIndex(i).Total > tDefReferralIndex(top_location).Total And tDefReferralIndex(i).Type = "location" Then top_location = i
                                If tDefReferralIndex(i).Total > tDefReferralIndex(top_specialty).Total And tDefReferralIndex(i).Type = "specialty" Then top_specialty = i
                            Next i
                            ' Scores are truncated with Int for output. A non-empty Secondary
                            ' follows Primary in brackets.
                            result.Append("<location id=""" & tDefReferralIndex(top_location).ID & """ score=""" & Int(tDefReferralIndex(top_location).Total) & """><![CDATA[" & tDefReferralIndex(top_location).Primary & IIf(tDefReferralIndex(top_location).Secondary = "", "", "(" & tDefReferralIndex(top_location).Secondary & ")") & "]]></location>")
                            result.Append("<specialty id=""" & tDefReferralIndex(top_specialty).ID & """ score=""" & Int(tDefReferralIndex(top_specialty).Total) & """><![CDATA[" & tDefReferralIndex(top_specialty).Primary & IIf(tDefReferralIndex(top_specialty).Secondary = "", "", "(" & tDefReferralIndex(top_specialty).Secondary & ")") & "]]></specialty>")

                            ' And binds tighter than Or. The full summary is included when a
                            ' fallback was used and bUnmatchedContent is set, or when both were
                            ' matched and bMatchedContent is set; otherwise content is empty.
                            If (top_location = 0 Or top_specialty = 0) And ModCALVOVIO.ReferralSetup.bUnmatchedContent Or top_location <> 0 And top_specialty <> 0 And ModCALVOVIO.ReferralSetup.bMatchedContent Then
                                result.Append("<content><![CDATA[" & s & "]]></content>")
                            Else
                                result.Append("<content><![CDATA[]]></content>")
                            End If
                            result.Append("</referral>")
                            oRs.MoveNext()
                        Loop
                    Catch ex As Exception
                        ' A failure while reading rows discards everything built so far and
                        ' returns a single error.
                        Return XML_Error("patient_referrals", "Unhandled error", ex.Message)
                    End Try
                Finally
                    ' Runs on every exit from the outer Try, including the early returns from
                    ' failed sub-queries, so the main recordset is closed and the COM application
                    ' is quit.
                    Close(oRs)
                    oRs = Nothing
                    If Not WordApp Is Nothing Then
                        WordApp.quit()
                        WordApp = Nothing
                    End If
                End Try
                Return result.ToString
            End If
        End Function
        ''' <summary>
        ''' Follows the same steps as patient_referrals but over the request table. Rows become
        ''' &lt;request&gt; elements with an empty status, and letters are looked up with a
        ''' different source_ty value. The main and letter cache keys use their own prefixes, while
        ''' the organisation and department keys are shared.
        ''' </summary>
        Public Function patient_requests(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                patient_requests = ""

                Dim result As New System.Text.StringBuilder
                Dim request As defCode
                Dim top_location As Integer, top_specialty As Integer
                Dim hosp_no As String
                Dim hosp_id As Long
                Dim startdate As New DateTime(1900, 1, 1)
                Dim enddate As DateTime = Now()
                Dim i As Integer, j As Integer      'Used as simple loop counters
                Dim s As String, cb_ubrn As String, l As String
                Dim tDefReferralIndex() As defReferralIndex
                Dim WordApp As Object
                Dim oRs, oRs2 As Recordset
                Dim LoopMatch As Integer   'used when matching the summary text

                If UBound(ModCALVOVIO.ReferralIndex) = 0 Then
                    Return XML_Error("patient_requests", "Missing referral index", "The CALVOVIO needs an XML referral index before it can process this request")
                End If

                hosp_no = ModCALVOVIO.ChkXMLAttribute(oNode.Attributes.GetNamedItem("id"))
                If hosp_no = "" Then
                    Return XML_Error("patient_requests", "Missing patient ID", "The XML is missing some required information")
                End If
                If Not Long.TryParse(hosp_no, hosp_id) Then
                    Return XML_Error("patient_requests", "Invalid patient ID", "The patient ID must be numeric")
                End If

                If ModCALVOVIO.ChkXMLAttribute(oNode.Attributes("dtg_start")) <> "" Then
                    Try
                        startdate = Date.ParseExact(ModCALVOVIO.ChkXMLAttribute(oNode.Attributes("dtg_start")), ModCALVOVIO.INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                    Catch ex As Exception
                        Return XML_Error("patient_requests", "Bad start date attribute", ex.Message)
                    End Try
                End If

                If ModCALVOVIO.ChkXMLAttribute(oNode.Attributes("dtg_end")) <> "" Then
                    Try
                        enddate = Date.ParseExact(ModCALVOVIO.ChkXMLAttribute(oNode.Attributes("dtg_end")), ModCALVOVIO.INPUT_ATTRIBUTE_DATE_FORMATS, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                    Catch ex As Exception
                        Return XML_Error("patient_requests", "Bad end date attribute", ex.Message)
                    End Try
                End If

                If DateDiff(DateInterval.Second, startdate, enddate) < 0 Then
                    Return XML_Error("patient_requests", "Bad date attributes", "You have specified an End date that is before the start date")
                End If

                tDefReferralIndex = ModCALVOVIO.ReferralIndex

                oRs = Nothing
                oRs2 = Nothing
                WordApp = Nothing
                Try
                    WordApp = CreateObject("Word.application")
                    WordApp.Visible = False
                    WordApp.displayalerts = False
                Catch
                    WordApp = Nothing
                End Try

                Try
                    ' The dbRequest prefix keeps these cached recordsets apart from referral ones
                    ' for the same patient and dates.
                    oCache = Cache_Check_DB(API_VISION, "dbRequest|" & hosp_no & "|" & startdate & "|" & enddate, intCache)
                    If oCache Is Nothing Then
                        oRs = New ADODB.Recordset
                        Try
                            oRs.Open("SELECT * FROM request WHERE (auditflag=1) AND (eventdate >='" & Format(startdate, "yyyy-MM-dd HH:mm:ss") & "') AND (eventdate <='" & Format(enddate, "yyyy-MM-dd HH:mm:ss") & "') AND (master_id=" & hosp_no & ")", _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                        Catch db_ex As Exception
                            Return XML_Error("patient_requests", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                        End Try
                        If intCache >= 0 Then Cache_Save_DB(API_VISION, "dbRequest|" & hosp_no & "|" & startdate & "|" & enddate, oRs)
                    Else
                        oRs = oCache
                    End If
                    Try
                        Do Until oRs.EOF
                            cb_ubrn = ""
                            top_location = 0 : top_specialty = 0

                            result.Append("<request id=""" & oRs.Fields("entity_id").Value & """>")
                            request.Scheme = "Read V2"
                            request.Code = ModCALVOVIO.GetCode(oRs.Fields("Read_Code").Value, request.Scheme)
                            request.Term = CStr(oRs.Fields("read_term").Value)
                            result.Append(ModCALVOVIO.GetCodingXML(request))
                            result.Append("<title><![CDATA[]]></title>")
                            result.Append("<dtg>" & Format(oRs.Fields("EventDate").Value, "yyyy-MM-dd") & "</dtg>")
                            result.Append("<staff_id>" & oRs.Fields("Clinician").Value & "</staff_id>")
                            ' Status is left empty here: the referral status decoder is not
                            ' applied to requests, while the type decoder is.
                            result.Append("<status></status>")
                            result.Append("<type>" & Vision_Referral_Type(oRs.Fields("inpatient").Value) & "</type>")
                            result.Append("<notes><![CDATA[" & ModCALVOVIO.CleanText(oRs.Fields("text").Value) & "]]></notes>")

                            Try 'now pull the summary (if required) - returns a list of documents
                                'first the letter
                                oCache = Cache_Check_DB(API_VISION, "dbReqLetter|" & hosp_no & "|" & oRs.Fields("entity_id").Value, intCache)
                                ' Letter keys use dbReqLetter, so a request and a referral with
                                ' the same entity id do not share a cached letter.
                                If oCache Is Nothing Then
                                    oRs2 = New ADODB.Recordset
                                    Try
                                        oRs2.Open("SELECT * FROM letters WHERE (auditflag=1) AND (master_id=" & hosp_no & ") AND (lettertype='LET001') AND (source_ty=634) AND (source_id=" & oRs.Fields("entity_id").Value & ")", _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                                    Catch db_ex As Exception
                                        Return XML_Error("patient_requests", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                                    End Try
                                    If intCache >= 0 Then Cache_Save_DB(API_VISION, "dbReqLetter|" & hosp_no & "|" & oRs.Fields("entity_id").Value, oRs2)
                                Else
                                    oRs2 = oCache
                                End If
                                If oRs2.EOF Then s = "" Else s = "Letter: " & ModCALVOVIO.File_ReadPlainText("P:\WORDPROC\CLINCORR\" & oRs2.Fields("filename").Value, WordApp)
                            Finally
                                Close(oRs2)
                                oRs2 = Nothing
                            End Try

                            Try 'Then tell us which organisation/hospital this letter was for
                                oCache = Cache_Check_DB(API_VISION, "dbOrg|" & oRs.Fields("organisa").Value, intCache)
                                If oCache Is Nothing Then
                                    oRs2 = New ADODB.Recordset
                                    Try
                                        oRs2.Open("SELECT * FROM organisati WHERE (auditflag=1) AND (entity_id=" & oRs.Fields("organisa").Value & ")", _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                                    Catch db_ex As Exception
                                        Return XML_Error("patient_requests", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                                    End Try
                                    If intCache >= 0 Then Cache_Save_DB(API_VISION, "dbOrg|" & oRs.Fields("organisa").Value, oRs2)
                                Else
                                    oRs2 = oCache
                                End If
                                If Not oRs2.EOF Then s = "Location: " & oRs2.Fields("name").Value & vbNewLine & s
                            Finally
                                Close(oRs2)
                                oRs2 = Nothing
                            End Try

                            Try 'Finally add the department/speciality (depending on how it is defined)
                                oCache = Cache_Check_DB(API_VISION, "dbDept|" & oRs.Fields("departmnt").Value, intCache)
                                If oCache Is Nothing Then
                                    oRs2 = New ADODB.Recordset
                                    Try
                                        oRs2.Open("SELECT * FROM department WHERE (auditflag=1) AND (entity_id=" & oRs.Fields("departmnt").Value & ")", _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                                    Catch db_ex As Exception
                                        Return XML_Error("patient_requests", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                                    End Try
                                    If intCache >= 0 Then Cache_Save_DB(API_VISION, "dbDept|" & oRs.Fields("departmnt").Value, oRs2)
                                Else
                                    oRs2 = oCache
                                End If
                                If Not oRs2.EOF Then s = "Specialty: " & oRs2.Fields("name").Value & vbNewLine & s
                            Finally
                                Close(oRs2)
                                oRs2 = Nothing
                            End Try

                            'Spot the UBRN
                            If InStr(s, "UBRN", CompareMethod.Text) <> 0 Then
                                cb_ubrn = Mid(s, InStr(s, "UBRN", CompareMethod.Text) + 4, 18)
                                cb_ubrn = System.Text.RegularExpressions.Regex.Replace(cb_ubrn, "[^0-9]", "")
                                cb_ubrn = Left(cb_ubrn, 12)
                            End If
                            result.Append("<cb_ubrn>" & cb_ubrn & "</cb_ubrn>")

                            'Cleanup the data......
                            l = s
                            For i = 1 To UBound(ReferralSetup.StopWord)
                                Try : l = Left$(l, InStr(l, ReferralSetup.StopWord(i), CompareMethod.Text) - 1)
                                Catch : End Try
                            Next

                            'Identify the best Location and Specialty
                            For i = 1 To UBound(tDefReferralIndex)
                                tDefReferralIndex(i).Total = 0

                                'Check against the Code list first
                                For j = 1 To UBound(tDefReferralIndex(i).Code)
                                    If request.Scheme = tDefReferralIndex(i).Code(j).Scheme And Left(request.Code, Len(tDefReferralIndex(i).Code(j).Code)) = tDefReferralIndex(i).Code(j).Code Then
                                        tDefReferralIndex(i).Total += 100
                                        Exit For
                                    End If
                                Next j

                                'If we haven't got a match from the code, try the text
                                If tDefReferralIndex(i).Total = 0 Then
                                    For j = 1 To UBound(tDefReferralIndex(i).Text)
                                        LoopMatch = InStr(l, tDefReferralIndex(i).Text(j).Text, CompareMethod.Text)
                                        If LoopMatch <> 0 Then
                                            If ModCALVOVIO.ReferralSetup.Weighting Then
                                                tDefReferralIndex(i).Total += (tDefReferralIndex(i).Text(j).Score * ((Len(l) - LoopMatch) / Len(l)))
                                            Else
                                                tDefReferralIndex(i).Total += tDefReferralIndex(i).Text(j).Score
                                            End If
                                        End If
                                    Next j
                                End If
                            Next i

                            For i = 1 To UBound(tDefReferralIndex)
                                If tDefReferralIndex(i).Total > tDefReferralIndex(top_location).Total And tDefReferralIndex(i).Type = "location" Then top_location = i
                                If tDefReferralIndex(i).Total > tDefReferralIndex(top_specialty).Total And tDefReferralIndex(i).Type = "specialty" Then top_specialty = i
                            Next i
                            'ADD OUTPUT
                            result.Append("<location id=""" & tDefReferralIndex(top_location).ID & """ score=""" & Int(tDefReferralIndex(top_location).Total) & """><![CDATA[" & tDefReferralIndex(top_location).Primary & IIf(tDefReferralIndex(top_location).Secondary = "", "", "(" & tDefReferralIndex(top_location).Secondary & ")") & "]]></location>")
                            result.Append("<specialty id=""" & tDefReferralIndex(top_specialty).ID & """ score=""" & Int(tDefReferralIndex(top_specialty).Total) & """><![CDATA[" & tDefReferralIndex(top_specialty).Primary & IIf(tDefReferralIndex(top_specialty).Secondary = "", "", "(" & tDefReferralIndex(top_specialty).Secondary & ")") & "]]></specialty>")

                            If (top_location = 0 Or top_specialty = 0) And ModCALVOVIO.ReferralSetup.bUnmatchedContent Or top_location <> 0 And top_specialty <> 0 And ModCALVOVIO.ReferralSetup.bMatchedContent Then
                                result.Append("<content><![CDATA[" & s & "]]></content>")
                            Else
                                result.Append("<content><![CDATA[]]></content>")
                            End If
                            result.Append("</request>")
                            oRs.MoveNext()
                        Loop
                    Catch ex As Exception
                        Return XML_Error("patient_requests", "Unhandled error", ex.Message)
                    End Try
                Finally
                    ' Here the COM application is quit before the main recordset is closed; both
                    ' still happen on every exit.
                    If Not WordApp Is Nothing Then
                        WordApp.quit()
                        WordApp = Nothing
                    End If
                    Close(oRs)
                    oRs = Nothing
                End Try

                Return result.ToString
            End If
        End Function

        ''' <summary>
        ''' Requires an id attribute holding a positive integer; status and type are optional
        ''' pipe-separated lists. An omitted list is passed to the API as Nothing, while a present
        ''' one must parse to at least one value.
        ''' </summary>
        Public Function patient_prescriptions(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If

            Dim id As Xml.XmlNode = oNode.Attributes.GetNamedItem("id")
            Dim status As Xml.XmlNode = oNode.Attributes.GetNamedItem("status")
            Dim type As Xml.XmlNode = oNode.Attributes.GetNamedItem("type")
            If id Is Nothing Then
                Return XML_Error("patient_prescriptions", "Missing id attribute", "The XML is missing some required information")
            End If

            Dim pid As Integer
            ' TryParse rejects non-numbers and values outside the Integer range; zero and
            ' negatives are refused as well.
            If (Not Integer.TryParse(id.InnerText, pid)) OrElse (pid <= 0) Then
                Return XML_Error("patient_prescriptions", "Invalid id attribute", "Must be numeric and > 0")
            End If

            Dim s() As IClinicalAPI.PrescriptionStatus
            Dim t() As IClinicalAPI.PrescriptionType
            If Not status Is Nothing Then
                Dim bad_arg As Boolean = False
                Try
                    ' A parse failure leaves s as Nothing, and OrElse short-circuits so s.Length
                    ' is not read in that case. An empty parsed result is refused too.
                    s = StringToPrescriptionStatusArray(status.InnerText, "|"c)
                Catch e As ArgumentException
                    bad_arg = True
                End Try
                If bad_arg OrElse s.Length = 0 Then
                    Return XML_Error("patient_prescriptions", "Invalid attribute", "status attribute (if specified) must contain one or more valid prescription stati separated by | characters")
                End If
            End If
            If Not type Is Nothing Then
                Dim bad_arg As Boolean = False
                Try
                    t = StringToPrescriptionTypeArray(type.InnerText, "|"c)
                Catch e As ArgumentException
                    bad_arg = True
                End Try
                If bad_arg OrElse t.Length = 0 Then
                    Return XML_Error("patient_prescriptions", "Invalid attribute", "type attribute (if specified) must contain one or more valid prescription types separated by | characters")
                End If
            End If

            Try
                ' pid is turned back into text in normalised form, so " 007" becomes "7". The
                ' returned object serialises itself.
                Return _api.patient_prescriptions(
                    CStr(pid),
                    s,
                    t
                ).ToXML()
            Catch ex As Exception
                Return XML_Error("patient_prescriptions", ex)
            End Try

        End Function

        ''' <summary>
        ''' Both date attributes are optional but, when present, must match exactly yyyy-MM-dd
        ''' HH:mm:ss, unlike the shared format list the other handlers accept.
        ''' </summary>
        Public Function patient_medication(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If

            Dim id As Xml.XmlNode = oNode.Attributes.GetNamedItem("id")
            Dim dtg_start As Xml.XmlNode = oNode.Attributes.GetNamedItem("dtg_start")
            Dim dtg_end As Xml.XmlNode = oNode.Attributes.GetNamedItem("dtg_end")
            If id Is Nothing Then
                Return XML_Error("patient_medication", "Missing id attribute", "The XML is missing some required information")
            End If

            Dim pid As Integer
            If (Not Integer.TryParse(id.InnerText, pid)) OrElse (pid <= 0) Then
                Return XML_Error("patient_medication", "Invalid id attribute", "Must be numeric and > 0")
            End If

            Dim dtgStart As DateTime
            If dtg_start Is Nothing Then
                ' The defaults run from 150 years before today's date to 23:59:59 today.
                dtgStart = DateTime.Today.AddYears(-150)
            Else
                If Not DateTime.TryParseExact(
                    dtg_start.InnerText,
                    "yyyy-MM-dd HH:mm:ss",
                    Globalization.CultureInfo.InvariantCulture,
                    Globalization.DateTimeStyles.None,
                    dtgStart
                ) Then
                    Return XML_Error("patient_medication", "Invalid attribute", "The dtg_start attribute could not be converted to a date/time")
                End If
            End If

            Dim dtgEnd As DateTime
            If dtg_end Is Nothing Then
                dtgEnd = DateTime.Today.Add(New TimeSpan(23, 59, 59))
            Else
                If Not DateTime.TryParseExact(
                    dtg_end.InnerText,
                    "yyyy-MM-dd HH:mm:ss",
                    Globalization.CultureInfo.InvariantCulture,
                    Globalization.DateTimeStyles.None,
                    dtgEnd
                ) Then
                    Return XML_Error("patient_medication", "Invalid attribute", "The dtg_end attribute could not be converted to a date/time")
                End If
            End If

            ' Equal start and end are allowed; only a start later than the end is refused.
            If DateTime.Compare(dtgStart, dtgEnd) > 0 Then
                Return XML_Error("patient_medication", "Invalid dtg_start and dtg_end attributes", "dtg_start must be before dtg_end")
            End If

            Try
                Return _api.patient_medication(
                    CStr(pid),
                    dtgStart,
                    dtgEnd
                ).ToXML()
            Catch ex As Exception
                Return XML_Error("patient_medication", ex)
            End Try
        End Function

        ''' <summary>
        ''' Requires id, scheme and codes attributes. The scheme must be exactly "READ2", and the
        ''' codes are split on a separator. The full date range from Date.MinValue to Date.MaxValue
        ''' is passed to the API.
        ''' </summary>
        Public Function patient_coded_data(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If

            Dim id As Xml.XmlNode = oNode.Attributes.GetNamedItem("id")
            Dim scheme As Xml.XmlNode = oNode.Attributes.GetNamedItem("scheme")
            Dim codes As Xml.XmlNode = oNode.Attributes.GetNamedItem("codes")
            Dim sep_char As Xml.XmlNode = oNode.Attributes.GetNamedItem("sep_char")
            If id Is Nothing OrElse scheme Is Nothing OrElse codes Is Nothing Then
                Return XML_Error("patient_coded_data", "Missing attribute", "The XML is missing some required information")
            End If

            Dim pid As Integer
            If (Not Integer.TryParse(id.InnerText, pid)) OrElse (pid <= 0) Then
                Return XML_Error("patient_coded_data", "Invalid id attribute", "Must be numeric and > 0")
            End If

            Dim theScheme As String = scheme.InnerText
            If String.IsNullOrEmpty(theScheme) Then
                Return XML_Error("patient_coded_data", "Invalid scheme attribute", "Cannot be empty")
            ElseIf theScheme <> "READ2" Then
                Return XML_Error("patient_coded_data", "Invalid scheme attribute", "Only READ2 is supported")
            End If

            Dim sepChar As String = "|"
            ' CChar keeps only the first character of sep_char, so "|;" splits on "|".
            ' String.Split always returns at least one element, so the empty check rests on the
            ' attribute text itself; "A||B" still yields an empty middle code.
            If Not sep_char Is Nothing Then sepChar = sep_char.InnerText
            Dim theCodes() As String = codes.InnerText.Split(CChar(sepChar))
            If String.IsNullOrEmpty(codes.InnerText) OrElse theCodes.Length = 0 Then
                Return XML_Error("patient_coded_data", "Invalid codes attribute", "Cannot be empty")
            End If

            Try
                Return _api.patient_coded_data(
                    CStr(pid),
                    theScheme,
                    theCodes,
                    Date.MinValue,
                    Date.MaxValue
                ).ToXML()
            Catch ex As Exception
                Return XML_Error("patient_coded_data", ex)
            End Try

        End Function

        ''' <summary>
        ''' Dumps every row of the named table, with the table name placed directly after SELECT *
        ''' FROM. Each row becomes a &lt;row&gt; with one child per field, named after the column
        ''' and holding the value's default string form, inserted without escaping.
        ''' </summary>
        Public Function testing(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            Else
                testing = ""

                Dim result As New System.Text.StringBuilder
                Dim oRs As Recordset = Nothing
                Dim table As String

                table = ModCALVOVIO.ChkXMLAttribute(oNode.Attributes.GetNamedItem("table"))
                If table = "" Then Return XML_Error("testing", "Missing table name", "The XML is missing some required information")

                oRs = New ADODB.Recordset
                Try
                    Try
                        oRs.Open("SELECT * FROM " & table, _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                    Catch db_ex As Exception
                        Return XML_Error("testing", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                    End Try
                    Try
                        Do Until oRs.EOF
                            result.Append("<row>")
                            Dim i As Integer
                            For i = 0 To (oRs.Fields.Count - 1)
                                result.AppendFormat("<{0}>{1}</{0}>", oRs.Fields(i).Name, oRs.Fields(i).Value)
                            Next
                            result.Append("</row>")
                            oRs.MoveNext()
                        Loop
                        ' Returning inside the Try still runs the Finally, so the recordset is
                        ' closed on success and on both error paths.
                        Return result.ToString
                    Catch db_ex As Exception
                        Return XML_Error("testing", "API Error - VisOLEDB recordset", "Failure reading database: " & db_ex.Message)
                    End Try
                Finally
                    Close(oRs)
                    oRs = Nothing
                End Try
            End If
        End Function

        ''' <summary>
        ''' Runs the text of the query attribute as given and writes each row through an XmlWriter,
        ''' so element text is escaped by the writer. Error messages name "testing" rather than this
        ''' method.
        ''' </summary>
        Public Function run_query(oNode As Xml.XmlNode, bIsTest As Boolean) As String
            If bIsTest Then
                Return "yes"
            End If

            Dim rs As Recordset = Nothing
            Dim query As String = ModCALVOVIO.ChkXMLAttribute(oNode.Attributes.GetNamedItem("query"))
            If query = "" Then
                Return XML_Error("testing", "Missing query", "The XML is missing some required information")
            End If

            Dim sb As New System.Text.StringBuilder
            Dim wrtr_settings As New Xml.XmlWriterSettings
            wrtr_settings.OmitXmlDeclaration = True
            wrtr_settings.ConformanceLevel = Xml.ConformanceLevel.Fragment
            Dim xml_wrtr As Xml.XmlWriter = Xml.XmlWriter.Create(sb, wrtr_settings)
            rs = New ADODB.Recordset
            Try

                Dim n As Integer = 0
                Try
                    rs.Open(query, _api.ADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                Catch db_ex As Exception
                    Return XML_Error("testing", "API Error - VisOLEDB recordset", "Failure establishing query: " & db_ex.Message)
                End Try
                Try
                    Do Until rs.EOF
                        ' Rows are numbered from 1 in their n attribute, in the order the
                        ' recordset returns them.
                        n = n + 1
                        xml_wrtr.WriteStartElement("row")
                        xml_wrtr.WriteAttributeString("n", CStr(n))
                        For i As Integer = 0 To (rs.Fields.Count - 1)
                            ' A column name that is not a valid XML name makes the writer throw,
                            ' which is reported as a read failure.
                            xml_wrtr.WriteStartElement(rs.Fields(i).Name)
                            ' A database null becomes the text <NULL>, which the writer escapes as
                            ' &lt;NULL&gt;. Other values go through WriteValue, which formats them
                            ' by their type.
                            If IsDBNull(rs.Fields(i).Value) Then
                                xml_wrtr.WriteValue("<NULL>")
                            Else
                                xml_wrtr.WriteValue(rs.Fields(i).Value)
                            End If
                            xml_wrtr.WriteEndElement()
                        Next
                        xml_wrtr.WriteEndElement()
                        rs.MoveNext()
                    Loop
                Catch db_ex As Exception
                    Return XML_Error("testing", "API Error - VisOLEDB recordset", "Failure reading database: " & db_ex.Message)
                End Try
            Finally
                Close(rs)
                rs = Nothing
            End Try
            ' Closing flushes the writer into sb once all rows are written. The error returns
            ' above hand back only their error string.
            xml_wrtr.Close()
            Return sb.ToString()

        End Function

        ' VISION specific functionality
        '*****************************************************************************
        '**                                                                         **
        '-                                                                           -
        'Internal functions which have been designed to lookup codes and translate  -
        'into something that is a little more meaningful.                           -
        '                                                                           -
        'These functions will return "" if the entry cannot be found                -
        '-                                                                           -
        '**                                                                         **
        '*****************************************************************************
        '
        Private Function Vision_Referral_Status(strStatus As String) As String
            'This function takes in the status identifier and returns
            'the value from the decode table in VISION.

            Vision_Referral_Status = ""
            ' Matching is exact and case-sensitive against the status field of the referral row.
            ' With Option Strict Off, the field value is converted to String on the way in.
            Select Case strStatus
                Case "RFS001" : Vision_Referral_Status = "Referred"
                Case "RFS002" : Vision_Referral_Status = "Appt pending (Practice)"
                Case "RFS003" : Vision_Referral_Status = "Appt pending (Patient)"
                Case "RFS004" : Vision_Referral_Status = "Appt made"
                Case "RFS005" : Vision_Referral_Status = "Referral cancelled"
                Case "RFS006" : Vision_Referral_Status = "Patient seen"
            End Select
            Exit Function
        End Function
        ''' <summary>
        ''' Maps the row's inpatient field to a readable type, for both referrals and requests.
        ''' Matching is exact and case-sensitive, and an unmatched value gives an empty string.
        ''' </summary>
        Private Function Vision_Referral_Type(strType As String) As String
            Vision_Referral_Type = ""
            Select Case strType
                Case "RFT001" : Vision_Referral_Type = "In patient"
                Case "RFT002" : Vision_Referral_Type = "Day case"
                Case "RFT003" : Vision_Referral_Type = "Out patient"
                Case "RFT004" : Vision_Referral_Type = "Domicilllary"
                Case "RFT005" : Vision_Referral_Type = "Direct access"
                Case "RFT006" : Vision_Referral_Type = "PHCT"
                Case "RFT007" : Vision_Referral_Type = "Other"
            End Select
            Exit Function
        End Function

    End Class
End Namespace
