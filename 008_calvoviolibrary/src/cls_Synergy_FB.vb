' Serves XML requests against a Firebird clinical database over ODBC. Each child element of
' calvovio/request becomes a call to the public method of the same lowercased name, and the result
' is wrapped in an echo of that element. PrepareResponse reads the connection details and the
' logging flag from tXML_Obj and opens one connection, which every handler shares through
' NewCommand. It closes that connection once all request elements are done, so handlers can only
' run while PrepareResponse is looping. The read handlers validate their attributes, consult the
' cache through intCache, query the database and write XML fragments, then save to the cache when
' asked; patient_attach writes a file to a share and inserts clinical rows in a transaction under
' a record lock. The nested AttachmentId and AttachmentPath classes encode the document ids
' returned to callers and the file locations stored in the database.
Imports System.Text
Imports System.IO
Imports calvovio.library.ModCALVOVIO
Imports System.Xml
Imports System.Data.Odbc


Namespace calvovio.library
Public Class cls_Synergy_FB

    ''' <summary>
    ''' Returned by API_ID, so it is passed with the key to every cache check and save the handlers
    ''' make.
    ''' </summary>
    Public Const API_Synergy As Integer = 5
    Private Const DefPatRecs As Integer = 64

    ''' <summary>
    ''' Must be assigned before PrepareResponse runs, which reads the provider, logging and request
    ''' sections from it.
    ''' </summary>
    Public tXML_Obj As XmlDocument 'holds the XML request
    ''' <summary>
    ''' Set by PrepareResponse from the logging/provider element; run_query reads it to decide
    ''' whether to write its result to a log file.
    ''' </summary>
    Private Log_Host As Boolean = False  '<logging><provider>yes/no</provider></logging>

    ''' <summary>
    ''' Cache setting for the request element now being handled. PrepareResponse resets it to -2
    ''' when the element has no cache attribute, and otherwise parses it. Each handler passes it to
    ''' Cache_Check_XML and saves its output only when it is 0 or more.
    ''' </summary>
    Private intCache As Integer = -2
    Private strCache As String = ""

    ''' <summary>
    ''' Shared by all instances. patient_attach calls NextId on the open connection to get a new
    ''' ENTRY_ATTRIBUTE id from ID1, and new ENCOUNTER and ENTRY ids from ID2.
    ''' </summary>
    Private Shared ID1 As cls_Synergy_FB_Generator = New cls_Synergy_FB_Generator("ID1_NUM", 30)
    Private Shared ID2 As cls_Synergy_FB_Generator = New cls_Synergy_FB_Generator("ID2_NUM", 30)

    ''' <summary>
    ''' Created and opened by PrepareResponse and disposed by its Using block. Every NewCommand
    ''' binds to it, so handlers can only query while PrepareResponse is iterating the request.
    ''' </summary>
    Private dbConnection As OdbcConnection

    ' values that get fields set when created
    Private _clinicalHostName As String
    Private _logger As XMLLogFile
    Private _tempPath As String
    Private _cachePath As String

    ''' <summary>
    ''' Overridable so a subclass can supply its own id for the cache calls; this class returns
    ''' API_Synergy.
    ''' </summary>
    Protected Overridable ReadOnly Property API_ID As Integer
        Get
            Return API_Synergy
        End Get
    End Property

    ''' <summary>
    ''' Hidden so that instances are only built through the Friend constructor, with a logger and
    ''' paths.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Stores the logger used by run_query and the two paths given by the caller; no connection is
    ''' made until PrepareResponse runs.
    ''' </summary>
    Friend Sub New(logger As XMLLogFile, tempPath As String, cachePath As String)
        _logger = logger
        _tempPath = tempPath
        _cachePath = cachePath
    End Sub

    ''' <summary>
    ''' Prefixes the function name with the class name before delegating, so a failure in
    ''' patient_list is reported as cls_Synergy_FB.patient_list.
    ''' </summary>
    Protected Overloads Function XML_Error(ErrFunction As String, Optional errDescription As String = "", Optional errMessage As String = "") As String
        Return ModCALVOVIO.XML_Error("cls_Synergy_FB." + ErrFunction, errDescription, errMessage)
    End Function

    ''' <summary>
    ''' Same prefixing for exception-based errors; the exception is passed on unchanged with the
    ''' prefixed name.
    ''' </summary>
    Protected Overloads Function XML_Error(ErrFunction As String, ex As Exception) As String
        Return ModCALVOVIO.XML_Error("cls_Synergy_FB." + ErrFunction, ex)
    End Function

    ''' <summary>
    ''' Connects, then walks the request children in document order. For each one it appends an
    ''' opening tag echoing the element name and attributes, then the handler's output or an error,
    ''' then a closing tag. A failing handler only puts an error inside its own element, and the
    ''' loop goes on with the next one. Connection failures return a StringBuilder holding just the
    ''' error.
    ''' </summary>
    Function PrepareResponse() As StringBuilder
        Dim res As StringBuilder
        Dim curNode As XmlNode
        Dim intCounter As Integer
        Dim strNodeName As String
        Dim vData(1) As Object

        ' Any value other than yes, including a missing element, leaves logging off.
        Log_Host = (ChkXMLNode(tXML_Obj.SelectSingleNode("/calvovio/logging/provider")) = "yes")

        Dim clinicalHost As String = tXML_Obj.SelectSingleNode("/calvovio/provider/host").InnerText
        ' The database name is uppercased and joined to the host as host:DB. For example, host h
        ' and db x.fdb give DBNAME h:X.FDB for the Firebird ODBC driver.
        Dim clinicalDatabase As String = tXML_Obj.SelectSingleNode("/calvovio/provider/db").InnerText.ToUpper
        Dim clinicalUserId As String = tXML_Obj.SelectSingleNode("/calvovio/provider/uid").InnerText
        Dim clinicalPassword As String = tXML_Obj.SelectSingleNode("/calvovio/provider/pwd").InnerText
        Dim connectionStringBuilder As New OdbcConnectionStringBuilder
        connectionStringBuilder.Driver = "Firebird/InterBase(r) driver"
        connectionStringBuilder("DBNAME") = clinicalHost & ":" & clinicalDatabase
        connectionStringBuilder("UID") = clinicalUserId
        connectionStringBuilder("PWD") = clinicalPassword
        Try
            ' Constructing the connection only takes the connection string; an unreachable server
            ' fails at Open below instead.
            dbConnection = New OdbcConnection(connectionStringBuilder.ConnectionString)
        Catch ex As Exception
            Return New StringBuilder(XML_Error("PrepareResponse", "API Error - dbConnection", ex.Message))
        End Try
        res = New StringBuilder
        ' Disposing at the end of this block closes the connection, so every handler must be
        ' called from inside it.
        Using dbConnection
            Try
                dbConnection.Open()
            Catch ex1 As Exception
                Return New StringBuilder(XML_Error("PrepareResponse", "API Error - dbConnection.Open", ex1.Message))
            End Try
            ' Kept for AttachmentPath, which builds the network file path from this host name.
            _clinicalHostName = clinicalHost

            ' Look for a "request" block
            curNode = tXML_Obj.SelectSingleNode("calvovio/request")

            ' and process request node ...
            For intCounter = 0 To curNode.ChildNodes.Count - 1
                ' Lowercased so the name matches the handler passed to CallByName and is echoed
                ' the same way in the closing tag.
                strNodeName = LCase(curNode.ChildNodes.Item(intCounter).Name)
                If strNodeName <> "#comment" And strNodeName <> "#text" Then 'ignore comment & whitespace only nodes
                    Dim j As Integer
                    Dim blnCheck As Boolean
                    blnCheck = False
                    res.Append("<" & strNodeName)
                    ' Value returns decoded text, so &, <, > and quotes are escaped again. For
                    ' example, a="x&amp;y" is read as x&y and written back as x&amp;y.
                    For j = 0 To curNode.ChildNodes.Item(intCounter).Attributes.Count - 1 'Write attributes
                        res.Append(" " & curNode.ChildNodes.Item(intCounter).Attributes.Item(j).Name & _
                        "=""" & curNode.ChildNodes.Item(intCounter).Attributes.Item(j).Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;") & """")
                        ' A check attribute with any value turns the call into a capability probe.
                        If curNode.ChildNodes.Item(intCounter).Attributes.Item(j).Name = "check" Then blnCheck = True
                    Next
                    res.Append(">")
                    Dim blnCacheOK As Boolean = True
                    ' An empty or absent cache attribute means -2. A value such as 10 is kept. A
                    ' value of -3, or any text, appends an error and skips the handler, leaving
                    ' the element holding only that error.
                    Dim cacheAttr = ChkXMLAttribute(curNode.ChildNodes.Item(intCounter).Attributes.GetNamedItem("cache"))
                    If String.IsNullOrEmpty(cacheAttr) Then
                        intCache = -2
                    Else
                        If Not Integer.TryParse(cacheAttr, intCache) OrElse intCache < -2 Then
                            res.Append(XML_Error("PrepareResponse", "Bad value for cache attribute", "If the cache attribute is supplied, it must be a numeric value >= -2"))
                            blnCacheOK = False
                        End If
                    End If

                    If blnCacheOK Then
                        Try 'it is possibly an API call.....
                            ' Handlers take the request node and the check flag, passed here in
                            ' that order.
                            vData(0) = curNode.ChildNodes.Item(intCounter)
                            vData(1) = blnCheck
                            ' The element name selects the public method by late binding; a name
                            ' with no matching method raises MissingMemberException, which is
                            ' handled below.
                            res.Append(CallByName(Me, strNodeName, CallType.Method, vData))
                        Catch ex2 As MissingMemberException
                            ' For a probe, an unknown name answers no while known handlers answer
                            ' yes, so a client can ask which requests are supported.
                            If blnCheck Then
                                res.Append("no")
                            Else
                                res.Append(XML_Error("PrepareResponse", "Unknown request", "The function """ & strNodeName & """ is not recognised"))
                            End If
                        Catch ex2 As Exception
                            ' Any other exception from the handler becomes an error for this
                            ' element only.
                            res.Append(XML_Error("PrepareResponse", ex2))
                        End Try
                    End If
                    ' The closing tag is written in every case, so each request element yields a
                    ' balanced element in the response.
                    res.Append("</" & strNodeName & ">")
                End If 'ignore comment & whitespace only nodes
            Next
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Builds a command on the shared connection, which must already be open; that only holds
    ''' inside PrepareResponse.
    ''' </summary>
    Private Function NewCommand(text As String) As OdbcCommand
        Return New OdbcCommand(text, dbConnection)
    End Function

    ''' <summary>
    ''' Values are inserted into the SQL text by String.Format, not as ODBC parameters. Callers must
    ''' therefore double quotes in string values, and any literal braces in the SQL must be written
    ''' as {{ }}.
    ''' </summary>
    Private Function NewCommand(text As String, param1 As Object) As OdbcCommand
        Return NewCommand(String.Format(text, param1))
    End Function

    ''' <summary>
    ''' Array form for SQL needing several values: each {n} placeholder, including formatted ones
    ''' such as {0:yyyyMMdd}, takes params(n).
    ''' </summary>
    Private Function NewCommand(text As String, params() As Object) As OdbcCommand
        Return NewCommand(String.Format(text, params))
    End Function

    ''' <summary>
    ''' Fragment conformance lets a handler write several sibling elements with no root and no XML
    ''' declaration. The writer must be closed before sb is read, or buffered output may be missing.
    ''' </summary>
    Private Function NewXMLWriter(sb As StringBuilder) As XmlWriter
        If sb Is Nothing Then Throw New ArgumentNullException("sb")
        Dim settings As New XmlWriterSettings
        settings.OmitXmlDeclaration = True
        settings.ConformanceLevel = ConformanceLevel.Fragment
        Return XmlWriter.Create(sb, settings)
    End Function

    ''' <summary>
    ''' DBNull gives returnIfNull unchanged, Nothing stays Nothing, strings are trimmed unless
    ''' trimAllowed is False, and anything else is returned as is. For example, "  Smith " gives
    ''' "Smith", and DBNull with fallback 0 gives 0.
    ''' </summary>
    Private Function IfNull(objectToTest As Object, returnIfNull As Object, Optional trimAllowed As Boolean = True) As Object
        If Convert.IsDBNull(objectToTest) Then
            Return returnIfNull
        ElseIf objectToTest Is Nothing Then
            Return objectToTest
        ElseIf TypeOf (objectToTest) Is String Then
            If trimAllowed Then
                Return objectToTest.trim
            Else
                Return objectToTest
            End If
        Else
            Return objectToTest
        End If
    End Function

    ''' <summary>
    ''' Dates are held as yyyyMMdd integers. For 20010203, i \ 10000 gives year 2001, (i Mod 10000)
    ''' \ 100 gives month 2, and i Mod 100 gives day 3. A month or day out of range makes the
    ''' DateTime constructor throw.
    ''' </summary>
    Private Function FirebirdIntegerToDateTime(i As Integer) As DateTime
        Return New DateTime(i \ 10000, (i Mod 10000) \ 100, i Mod 100)
    End Function
    ''' <summary>
    ''' Checks whether a particular role is to be treated as a consultant
    ''' </summary>
    ''' <param name="roleType">role_type.code in Synergy</param>
    ''' <returns>True if the role should be treated as a consultant, False otherwise</returns>
    Private Function IsAConsultant(ByVal roleType%) As Boolean
        ' Returns True only for role codes in the fixed list; for example, 24 gives True and 21
        ' gives False.
        If String.IsNullOrEmpty(roleType) Then
            Return False
        Else
            Return Array.IndexOf({20, 30, 24, 31, 32, 33, 34, 35, 36, 37}, roleType) <> -1
        End If
    End Function
#Region "CALVOVIO functions"
    ''' <summary>
    ''' Answers yes to a probe; otherwise it hands the node to XML_Patient_Referral_Set and returns
    ''' that output unchanged.
    ''' </summary>
    Function patient_referral_set(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest = True Then
            Return "yes"
        Else 'do work !
            Return XML_Patient_Referral_Set(oNode)
        End If

    End Function
    'staff_list : returns a list of staff at the site (all are considered as current)
    Function staff_list(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String

        'check XML has a header block 'calvovio', a general section 'calvovio/provider' and then look for the request
        'this is now done in clsProfile.GetResponse BEFORE calling PrepareResponse

        If bIsTest = True Then
            Return "yes"
        Else 'do work !

            ' staff_list takes no parameters, so one fixed key covers every call; a non-empty
            ' cached value is returned before the database is touched.
            Dim cachekey As String = "staff_list"
            'check the cache....
            Dim cachedValue As String = Cache_Check_XML(API_ID, cachekey, intCache)
            If cachedValue <> String.Empty Then
                Return cachedValue
            End If

            'query the STAFF table
            Try
                ' Reads every STAFF row, dormant ones included, so the active element is the only
                ' place dormancy shows.
                Using staffCommand As OdbcCommand = NewCommand("SELECT * FROM STAFF")
                    Using oDBreader As OdbcDataReader = staffCommand.ExecuteReader
                        'loop through the xResult objects
                        Dim sb As New StringBuilder
                        Dim xmlw As XmlWriter = NewXMLWriter(sb)
                        While oDBreader.Read = True
                            xmlw.WriteStartElement("staff")
                            xmlw.WriteAttributeString("ID", oDBreader.Item("STAFF_ID"))
                            xmlw.WriteElementString("staff_guid", Nothing)
                            xmlw.WriteElementString("title", CleanText(IfNull(oDBreader.Item("TITLE_TEXT"), Nothing, True)))
                            ' Initials are derived from both forenames joined by a space; a null
                            ' second forename contributes an empty part.
                            xmlw.WriteElementString("initials", CleanText(GetInitials(IfNull(oDBreader.Item("FORENAME_1"), Nothing, True) & " " & IfNull(oDBreader.Item("FORENAME_2"), Nothing, True), "")))
                            xmlw.WriteElementString("forename", CleanText(IfNull(oDBreader.Item("FORENAME_1"), Nothing, True)))
                            xmlw.WriteElementString("middlenames", CleanText(IfNull(oDBreader.Item("FORENAME_2"), Nothing, True)))
                            xmlw.WriteElementString("surname", CleanText(IfNull(oDBreader.Item("SURNAME"), Nothing, True)))
                            ' Sex is inferred from the title text rather than read from a column.
                            xmlw.WriteElementString("sex", GetSexByTitle(IfNull(oDBreader.Item("TITLE_TEXT"), Nothing, True)))
                            xmlw.WriteElementString("mnemonic", CleanText(IfNull(oDBreader.Item("STAFF_INITIALS"), Nothing, True)))
                            ' ROLE_TYPE decides the consult value through IsAConsultant's fixed
                            ' list of codes.
                            xmlw.WriteElementString("consult", IIf(IsAConsultant(oDBreader.Item("ROLE_TYPE")), "yes", "no"))
                            ' A null DORMANT_FLAG counts as 0, so only a non-zero flag marks the
                            ' member inactive.
                            xmlw.WriteElementString("active", IIf(IfNull(oDBreader.Item("DORMANT_FLAG"), 0, True) = 0, "yes", "no"))
                            xmlw.WriteEndElement()
                        End While
                        xmlw.Close()

                        'cache result if need be
                        If intCache >= 0 Then Cache_Save_XML(API_ID, cachekey, sb.ToString)

                        ' One staff element per row; a table with no rows gives an empty fragment.
                        Return sb.ToString
                    End Using
                End Using
            Catch ex As Exception
                Return XML_Error("staff_list", ex)
            End Try

        End If
    End Function

    ' patient_list : returns the patient ids from the PATIENT table
    ' requires start & size parameters to make it page-able
    Function patient_list(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String

        'check XML has a header block 'calvovio', a general section 'calvovio/provider' and then look for the request
        'this is now done in clsProfile.GetResponse BEFORE calling PrepareResponse
        If bIsTest = True Then
            Return "yes"
        End If

        ' Both start and size are required; start is a PATIENT_ID lower bound, not a row offset.
        Dim startAttr = oNode.Attributes.GetNamedItem("start")
        Dim sizeAttr = oNode.Attributes.GetNamedItem("size")
        If startAttr Is Nothing OrElse sizeAttr Is Nothing Then
            Return XML_Error("patient_list", "Missing attributes", "The XML is missing some required information")
        End If
        Dim iStart As Integer
        If Not Int32.TryParse(startAttr.InnerText, iStart) Then
            Return XML_Error("patient_list", "Invalid start attribute", "Must be numeric")
        End If
        Dim iSize As Integer
        ' Size must be positive. Start may be any integer, including 0 or a negative value, which
        ' simply includes all ids from the lowest.
        If Not Int32.TryParse(sizeAttr.InnerText, iSize) OrElse iSize <= 0 Then
            Return XML_Error("patient_list", "Invalid size attribute", "Must be numeric and > 0")
        End If

        'this API call has 2 parameters - start & size so do the cache check 
        'the cache key is built from the parameters - function name + start & size
        Dim cachekey As String = String.Join("|", "patient_list", iStart, iSize)
        ' This call will create a new cache object if required
        Dim cacheValue = Cache_Check_XML(API_ID, cachekey, intCache)
        ' The key combines name, start and size. For example, start 100 and size 50 give
        ' patient_list|100|50, so each page is cached separately.
        If cacheValue <> String.Empty Then Return cacheValue

        Try
            ' FIRST n limits the rows returned. With start 100 and size 50, this returns up to 50
            ' ids of 100 or more in ascending order; the next page starts at the last id returned
            ' plus 1.
            Using patientListCommand As OdbcCommand = NewCommand("SELECT FIRST {0} PATIENT_ID FROM PATIENT WHERE PATIENT_ID >= {1} ORDER BY PATIENT_ID ASC", New Object() {iSize, iStart})
                Using reader As OdbcDataReader = patientListCommand.ExecuteReader
                    'loop through the xResult objects
                    Dim sb As New StringBuilder
                    Dim xmlw As XmlWriter = NewXMLWriter(sb)
                    While reader.Read = True
                        ' One id element per row; no matches gives an empty fragment.
                        xmlw.WriteElementString("id", IfNull(reader.Item("PATIENT_ID"), Nothing, True))
                    End While
                    xmlw.Close()

                    'cache result if need be
                    If intCache >= 0 Then Cache_Save_XML(API_ID, cachekey, sb.ToString)

                    Return sb.ToString
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("patient_list", ex)
        End Try
    End Function

    ''' <summary>
    ''' Lists patients whose own row, linked addresses or phones were updated within an inclusive
    ''' date range; only type=demographic is served.
    ''' </summary>
    Function patient_changed(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String

        If bIsTest = True Then
            Return "yes"
        End If

        ' Get the start and end times for which changed patients are requested.
        ' If start isn't specified, start from the beginning of time.
        ' If end isn't specified, end with today.
        Dim dtgStart As DateTime = New DateTime(1900, 1, 1)
        Dim dtgEnd As DateTime = DateTime.Today
        If ChkXMLAttribute(oNode.Attributes("dtg_start")) <> "" Then
            Try
                dtgStart = DateTime.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg_start")), INPUT_ATTRIBUTE_DATE_FORMATS, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Return XML_Error("patient_changed", "Bad start date attribute", ex.Message)
            End Try
        End If
        ' Times are dropped so the range covers whole days; the query compares yyyyMMdd integers.
        dtgStart = dtgStart.Date
        If ChkXMLAttribute(oNode.Attributes("dtg_end")) <> "" Then
            Try
                dtgEnd = DateTime.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg_end")), INPUT_ATTRIBUTE_DATE_FORMATS, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Return XML_Error("patient_changed", "Bad end date attribute", ex.Message)
            End Try
        End If
        dtgEnd = dtgEnd.Date
        ' Equal start and end dates are allowed and select a single day.
        If dtgStart > dtgEnd Then
            Return XML_Error("patient_changed", "Bad date attributes", "You have specified an End date that is before the start date")
        End If

        ' Get the type of changed patients requested.
        Dim strType As String
        strType = ChkXMLAttribute(oNode.Attributes.GetNamedItem("type"))
        Select Case strType
            ' The empty case lets demographic carry on to the query; every other type returns an
            ' error here.
            Case "demographic"

            Case "clinical", "referral", "request"
                Return XML_Error("patient_changed", "Not supported", "patient_changed with type=clinical, referral or request is on the TODO list")

            Case "" 'no attribute
                Return XML_Error("patient_changed", "Bad attribute", "A value is required for ""type""")
            Case Else
                Return XML_Error("patient_changed", "Bad attribute", "Unrecognised type attribute")
        End Select

        ' Now work out what cache key we should be using, based on an API name of 'patient_changed',
        ' and border times and type in the form 'yyyyMMdd'.
        Dim cachekey As String = String.Join("|", "patient_changed", dtgStart.ToString("yyyyMMdd"), dtgEnd.ToString("yyyyMMdd"), strType)
        ' This call will create a new cache object if required
        Dim cacheValue = Cache_Check_XML(API_ID, cachekey, intCache)
        ' The key is patient_changed, then both dates as yyyyMMdd, then the type, joined by |.
        If cacheValue <> String.Empty Then
            ' Return the value from the cache if it was set there
            Return cacheValue
        End If

        ' Query the database table(s) to get a list of changed patients.
        Try
            ' Four selects joined by UNION, which also removes duplicate ids. They cover patient
            ' rows, addresses linked with ADDRESS_LINK_TYPE 2, phones linked with PHONE_LINK_TYPE
            ' 2, and phones linked with type 7 to an address link (reporting that link's
            ' FOREIGN_ID). BETWEEN includes both end days.
            Using patientChangedCommand As OdbcCommand = NewCommand("SELECT PATIENT_ID FROM PATIENT WHERE UPDATED_DATE BETWEEN {0:yyyyMMdd} AND {1:yyyyMMdd} " & _
                                                                    "UNION " & _
                                                                    "SELECT AL.FOREIGN_ID AS PATIENT_ID FROM ADDRESS ADDR INNER JOIN ADDRESSLINK AL ON AL.ADDRESS_ID = ADDR.ADDRESS_ID AND AL.ADDRESS_LINK_TYPE = 2 " & _
                                                                    "WHERE UPDATED_DATE BETWEEN {0:yyyyMMdd} AND {1:yyyyMMdd} " & _
                                                                    "UNION " & _
                                                                    "SELECT PL.FOREIGN_ID AS PATIENT_ID FROM PHONE INNER JOIN PHONELINK PL ON PL.PHONE_ID = PHONE.PHONE_ID AND PL.PHONE_LINK_TYPE = 2 " & _
                                                                    "WHERE UPDATED_DATE BETWEEN {0:yyyyMMdd} AND {1:yyyyMMdd} " & _
                                                                    "UNION " & _
                                                                    "SELECT AL.FOREIGN_ID AS PATIENT_ID FROM PHONE INNER JOIN PHONELINK PL ON PL.PHONE_ID = PHONE.PHONE_ID AND PL.PHONE_LINK_TYPE = 7 INNER JOIN ADDRESSLINK AL ON PL.FOREIGN_ID = AL.ADDRESS_LINK_ID " & _
                                                                    "WHERE UPDATED_DATE BETWEEN {0:yyyyMMdd} AND {1:yyyyMMdd}", New Object() {dtgStart, dtgEnd})
                Using oDBreader As OdbcDataReader = patientChangedCommand.ExecuteReader
                    'loop through the xResult objects
                    Dim sb As New StringBuilder
                    Dim xmlw As XmlWriter = NewXMLWriter(sb)
                    While oDBreader.Read = True
                        ' Ids come in whatever order the UNION yields, as no ORDER BY is applied.
                        xmlw.WriteElementString("id", IfNull(oDBreader.Item("PATIENT_ID"), Nothing, True))
                    End While
                    xmlw.Close()

                    'cache result if need be
                    If intCache >= 0 Then Cache_Save_XML(API_ID, cachekey, sb.ToString)

                    Return sb.ToString
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("patient_changed", ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds the personal, registration, address_list and contact_list sections for one patient
    ''' from three queries read side by side on the shared connection.
    ''' </summary>
    Function patient_demographic(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String

        'check XML has a header block 'calvovio', a general section 'calvovio/provider' and then look for the request
        'this is now done in clsProfile.GetResponse BEFORE calling PrepareResponse
        If bIsTest = True Then
            Return "yes"
        End If

        Dim idAttr = oNode.Attributes.GetNamedItem("id")
        If idAttr Is Nothing Then
            Return XML_Error("patient_demographic", "Missing id attribute", "The XML is missing some required information")
        End If
        Dim iID As Integer
        ' Zero, negative or non-numeric ids are rejected before the cache or the database is used.
        If Not Int32.TryParse(idAttr.InnerText, iID) OrElse iID <= 0 Then
            Return XML_Error("patient_demographic", "Invalid id attribute", "Must be numeric and > 0")
        End If

        'this API call has 1 parameters - iID so build a cache key & do the check 
        'the cache key is built from the parameters - function name + iID
        Dim cachekey As String = String.Join("|", "patient_demographic", iID)
        ' This call will create a new cache object if required
        Dim cacheValue = Cache_Check_XML(API_ID, cachekey, intCache)
        ' The key is patient_demographic|<id>, for example patient_demographic|42.
        If cacheValue <> String.Empty Then
            Return cacheValue
        End If

        'Fetch the main record along with its main home address, then the other addresses and phone numbers.
        Try
            ' Main query: the patient with, through LEFT JOINs, its ADDRESS_TYPE 1 address linked
            ' with type 2, its PHONE_TYPE_ID 1 phone and its email row. The LEFT JOINs keep a
            ' patient who has none of these. If a join matches several rows, only the first row
            ' read is used below.
            Using patientCommand As OdbcCommand = NewCommand("SELECT * FROM PATIENT P LEFT OUTER JOIN ADDRESSLINK ADDL ON P.PATIENT_ID = ADDL.FOREIGN_ID AND ADDL.ADDRESS_LINK_TYPE = 2 AND ADDL.ADDRESS_TYPE = 1 " & _
                                                                "LEFT OUTER JOIN ADDRESS ADDR ON ADDL.ADDRESS_ID = ADDR.ADDRESS_ID " & _
                                                                "LEFT OUTER JOIN ADDRESSTYPE ADDT ON ADDL.ADDRESS_TYPE = ADDT.ADDRESS_TYPE " & _
                                                                "LEFT OUTER JOIN PHONELINK PHNL ON P.PATIENT_ID = PHNL.FOREIGN_ID AND PHNL.PHONE_LINK_TYPE = 2 AND PHNL.PHONE_TYPE_ID = 1 " & _
                                                                "LEFT OUTER JOIN PHONE ON PHONE.PHONE_ID = PHNL.PHONE_ID " & _
                                                                "LEFT OUTER JOIN PHONETYPE PHNT ON PHNL.PHONE_TYPE_ID = PHNT.PHONE_TYPE_ID " & _
                                                                "LEFT OUTER JOIN EMAIL_ADDRESSES EM ON P.PATIENT_ID = EM.PATIENT_ID " & _
                                                                "WHERE P.PATIENT_ID = {0}", iID)
                Using oDBreader As OdbcDataReader = patientCommand.ExecuteReader
                    ' Other addresses of the patient (ADDRESS_TYPE not 1), each with any phone
                    ' linked to the address link with type 7; an address with several such phones
                    ' yields one row per phone.
                    Using additionalAddressesCommand As OdbcCommand = NewCommand("SELECT * FROM ADDRESSLINK AL INNER JOIN ADDRESS A ON AL.ADDRESS_ID = A.ADDRESS_ID AND AL.ADDRESS_LINK_TYPE = 2 " & _
                                                                            "INNER JOIN ADDRESSTYPE ADDT ON AL.ADDRESS_TYPE = ADDT.ADDRESS_TYPE " & _
                                                                            "LEFT OUTER JOIN PHONELINK PHNL ON AL.ADDRESS_LINK_ID = PHNL.FOREIGN_ID AND PHNL.PHONE_LINK_TYPE = 7 " & _
                                                                            "LEFT OUTER JOIN PHONE ON PHONE.PHONE_ID = PHNL.PHONE_ID " & _
                                                                            "LEFT OUTER JOIN PHONETYPE PHNT ON PHNT.PHONE_TYPE_ID = PHNL.PHONE_TYPE_ID " & _
                                                                            "WHERE AL.FOREIGN_ID = {0} AND AL.ADDRESS_TYPE <> 1", iID)
                        Using oDBAdditionalAddressReader As OdbcDataReader = additionalAddressesCommand.ExecuteReader
                            ' Patient-linked phones other than PHONE_TYPE_ID 1, since the main
                            ' query already supplies that one.
                            Using phoneNumbersCommand As OdbcCommand = NewCommand("SELECT PT.PHONE_TYPE_DESCRIPTION, P.* FROM PHONELINK PL INNER JOIN PHONE P ON PL.PHONE_ID = P.PHONE_ID AND PL.PHONE_LINK_TYPE = 2 " & _
                                                                                    "INNER JOIN PHONETYPE PT ON PL.PHONE_TYPE_ID = PT.PHONE_TYPE_ID WHERE PL.FOREIGN_ID = {0} AND PL.PHONE_TYPE_ID <> 1", iID)
                                Using oDBphoneNumbersReader As OdbcDataReader = phoneNumbersCommand.ExecuteReader
                                    ' All three readers are open before this check, so a missing
                                    ' patient is reported only after all three queries have run.
                                    If Not oDBreader.Read Then
                                        Return XML_Error("patient_demographic", "Record not found in PATIENT", "Patient not found")
                                    End If

                                    Dim sb As New StringBuilder
                                    Dim xmlw As XmlWriter = NewXMLWriter(sb)
                                    xmlw.WriteStartElement("personal") 'personal {title, initials, forename, middlenames, surname, alias, sex, dob, dod,nhs, ethnicity, religion, language_list
                                    xmlw.WriteElementString("title", CleanText(IfNull(oDBreader.Item("TITLE_TEXT"), Nothing, True)))
                                    ' Initials come from all three forename fields joined by
                                    ' spaces; null fields contribute empty parts.
                                    xmlw.WriteElementString("initials", CleanText(GetInitials(IfNull(oDBreader.Item("FORENAME_1"), Nothing, True) & " " & _
                                        IfNull(oDBreader.Item("FORENAME_2"), Nothing, True) & " " & _
                                        IfNull(oDBreader.Item("OTHER_FORENAMES"), Nothing, True), "")))
                                    xmlw.WriteElementString("forename", CleanText(IfNull(oDBreader.Item("FORENAME_1"), Nothing, True)))
                                    ' Middle names join FORENAME_2 and OTHER_FORENAMES with a
                                    ' space before CleanText sees them.
                                    xmlw.WriteElementString("middlenames", CleanText(IfNull(oDBreader.Item("FORENAME_2"), Nothing, True) & " " & _
                                        IfNull(oDBreader.Item("OTHER_FORENAMES"), Nothing, True)))
                                    xmlw.WriteElementString("surname", CleanText(IfNull(oDBreader.Item("SURNAME"), Nothing, True)))
                                    xmlw.WriteElementString("alias", CleanText(IfNull(oDBreader.Item("ALIAS"), Nothing, True)))
                                    ' A null gender writes an empty sex element; 1 maps to M, 2 to
                                    ' F, and any other value to I.
                                    If Convert.IsDBNull(oDBreader.Item("GENDER_TYPE")) Then
                                        xmlw.WriteElementString("sex", Nothing)
                                    Else
                                        Select Case oDBreader.Item("GENDER_TYPE")
                                            Case 1
                                                xmlw.WriteElementString("sex", "M")
                                            Case 2
                                                xmlw.WriteElementString("sex", "F")
                                            Case Else
                                                xmlw.WriteElementString("sex", "I")
                                        End Select
                                    End If
                                    Dim dob As Nullable(Of DateTime)
                                    ' Null or 0 leaves the date unset. An integer that does not
                                    ' form a valid date is swallowed by the empty Catch, so dob is
                                    ' also written empty rather than failing the request.
                                    If IfNull(oDBreader.Item("DATE_OF_BIRTH"), 0, True) > 0 Then
                                        Try
                                            dob = FirebirdIntegerToDateTime(oDBreader.Item("DATE_OF_BIRTH"))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    If dob.HasValue Then
                                        xmlw.WriteElementString("dob", dob.Value.ToString("yyyy-MM-dd"))
                                    Else
                                        xmlw.WriteElementString("dob", Nothing)
                                    End If
                                    Dim dod As Nullable(Of DateTime)
                                    If IfNull(oDBreader.Item("DATE_OF_DEATH"), 0, True) > 0 Then
                                        Try
                                            dod = FirebirdIntegerToDateTime(oDBreader.Item("DATE_OF_DEATH"))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    If dod.HasValue Then
                                        xmlw.WriteElementString("dod", dod.Value.ToString("yyyy-MM-dd"))
                                    Else
                                        xmlw.WriteElementString("dod", Nothing)
                                    End If
                                    xmlw.WriteElementString("nhs", IfNull(oDBreader.Item("NHS_NUMBER"), Nothing, True))
                                    xmlw.WriteElementString("ethnicity", Nothing)
                                    xmlw.WriteElementString("religion", Nothing)
                                    xmlw.WriteElementString("language_list", Nothing)
                                    xmlw.WriteEndElement() 'personal

                                    xmlw.WriteStartElement("registration") 'registration {current, patient_guid, reg_gp_id, reg_gp_guid, usual_gp_id,usual_gp_guid}
                                    ' Not current when a valid date of death was read or
                                    ' MAIN_REG_TYPE is 3; a null MAIN_REG_TYPE counts as 0, which
                                    ' gives current.
                                    xmlw.WriteElementString("current", IIf(dod.HasValue Or IfNull(oDBreader.Item("MAIN_REG_TYPE"), 0, True) = 3, "no", "yes"))
                                    xmlw.WriteElementString("patient_guid", Nothing)
                                    xmlw.WriteElementString("reg_gp_id", IfNull(oDBreader.Item("REGISTERED_GP"), Nothing, True))
                                    xmlw.WriteElementString("reg_gp_guid", Nothing)
                                    xmlw.WriteElementString("usual_gp_id", IfNull(oDBreader.Item("USUALLY_SEEN_GP"), Nothing, True))
                                    xmlw.WriteElementString("usual_gp_guid", Nothing)
                                    xmlw.WriteEndElement() 'registration

                                    'there should be just one active main home address, but as a future proof allow for multiple address
                                    xmlw.WriteStartElement("address_list") ' address_list / address / postal / title, address_1, address_2, address_3, address_4, address_5, postcode, country 
                                                                           '                                       / position 
                                                                           '                                       / contact_list / contact {+ attributes telephone_id, com_tel_type, category } & telephone
                                    xmlw.WriteStartElement("address")
                                    xmlw.WriteStartElement("postal")
                                    xmlw.WriteAttributeString("id", IfNull(oDBreader.Item("ADDRESS_ID"), Nothing, True))
                                    xmlw.WriteElementString("title", IfNull(oDBreader.Item("ADDRESS_TYPE_DESCRIPTION"), Nothing, True))
                                    xmlw.WriteElementString("address_1", CleanText(IfNull(oDBreader.Item("ADDRESS_LINE_1"), Nothing, True)))
                                    xmlw.WriteElementString("address_2", CleanText(IfNull(oDBreader.Item("ADDRESS_LINE_2"), Nothing, True)))
                                    xmlw.WriteElementString("address_3", CleanText(IfNull(oDBreader.Item("ADDRESS_LINE_3"), Nothing, True)))
                                    xmlw.WriteElementString("address_4", CleanText(IfNull(oDBreader.Item("ADDRESS_LINE_4"), Nothing, True)))
                                    xmlw.WriteElementString("address_5", CleanText(IfNull(oDBreader.Item("ADDRESS_LINE_5"), Nothing, True)))
                                    xmlw.WriteElementString("postcode", CleanText(IfNull(oDBreader.Item("POSTCODE"), Nothing, True)))
                                    xmlw.WriteElementString("country", Nothing)
                                    xmlw.WriteEndElement() 'postal
                                    xmlw.WriteElementString("position", Nothing)
                                    If Not String.IsNullOrEmpty(IfNull(oDBreader.Item("PHONE_NUMBER"), Nothing, True)) Then
                                        xmlw.WriteStartElement("contact_list")
                                        Dim theTel As defTelephone = GetTelephoneParts(oDBreader.Item("PHONE_NUMBER"))
                                        ' WriteRaw copies the telephone fragment unescaped, so
                                        ' GetTelephoneXML has to return well-formed XML.
                                        xmlw.WriteRaw(GetTelephoneXML(theTel, oDBreader.Item("PHONE_ID"), oDBreader.Item("PHONE_TYPE_DESCRIPTION")))
                                        xmlw.WriteEndElement() 'contact_list
                                    End If
                                    xmlw.WriteEndElement() 'address

                                    ' Each further address row becomes its own address element
                                    ' after the main one.
                                    While oDBAdditionalAddressReader.Read = True
                                        xmlw.WriteStartElement("address")
                                        xmlw.WriteStartElement("postal")
                                        xmlw.WriteAttributeString("id", oDBAdditionalAddressReader.Item("ADDRESS_ID"))
                                        xmlw.WriteElementString("title", CleanText(oDBAdditionalAddressReader.Item("ADDRESS_TYPE_DESCRIPTION")))
                                        xmlw.WriteElementString("address_1", CleanText(IfNull(oDBAdditionalAddressReader.Item("ADDRESS_LINE_1"), Nothing, True)))
                                        xmlw.WriteElementString("address_2", CleanText(IfNull(oDBAdditionalAddressReader.Item("ADDRESS_LINE_2"), Nothing, True)))
                                        xmlw.WriteElementString("address_3", CleanText(IfNull(oDBAdditionalAddressReader.Item("ADDRESS_LINE_3"), Nothing, True)))
                                        xmlw.WriteElementString("address_4", CleanText(IfNull(oDBAdditionalAddressReader.Item("ADDRESS_LINE_4"), Nothing, True)))
                                        xmlw.WriteElementString("address_5", CleanText(IfNull(oDBAdditionalAddressReader.Item("ADDRESS_LINE_5"), Nothing, True)))
                                        xmlw.WriteElementString("postcode", CleanText(IfNull(oDBAdditionalAddressReader.Item("POSTCODE"), Nothing, True)))
                                        xmlw.WriteElementString("country", Nothing)
                                        xmlw.WriteEndElement() 'postal
                                        xmlw.WriteElementString("position", Nothing)
                                        If Not String.IsNullOrEmpty(IfNull(oDBAdditionalAddressReader.Item("PHONE_NUMBER"), Nothing, True)) Then
                                            xmlw.WriteStartElement("contact_list")
                                            Dim theTel As defTelephone = GetTelephoneParts(oDBAdditionalAddressReader.Item("PHONE_NUMBER"))
                                            xmlw.WriteRaw(GetTelephoneXML(theTel, oDBAdditionalAddressReader.Item("PHONE_ID"), oDBAdditionalAddressReader.Item("PHONE_TYPE_DESCRIPTION")))
                                            xmlw.WriteEndElement() 'contact_list
                                        End If
                                        xmlw.WriteEndElement() 'address
                                    End While
                                    xmlw.WriteEndElement() 'address_list

                                    ' The patient-level contact_list holds the other phones,
                                    ' followed by up to five emails; each email is added only when
                                    ' its column is non-empty after trimming.
                                    xmlw.WriteStartElement("contact_list")
                                    While oDBphoneNumbersReader.Read = True
                                        Dim theTel As defTelephone = GetTelephoneParts(oDBphoneNumbersReader.Item("PHONE_NUMBER")) 'Reads fields: "PHONE_NUMBER", then "PHONE_ID", then "PHONE_TYPE_DESCRIPTION"
                                        xmlw.WriteRaw(GetTelephoneXML(theTel, oDBphoneNumbersReader.Item("PHONE_ID"), oDBphoneNumbersReader.Item("PHONE_TYPE_DESCRIPTION")))
                                    End While
                                    'Home email address
                                    If Not String.IsNullOrEmpty(IfNull(oDBreader.Item("HOME_EMAIL"), Nothing, True)) Then
                                        ' Emails come from the EMAIL_ADDRESSES columns of the
                                        ' first main row. Each is written with the patient id and
                                        ' a category label.
                                        xmlw.WriteRaw(GetEmailXML(oDBreader.Item("HOME_EMAIL"), iID, "Home"))
                                    End If
                                    'Work email address
                                    If Not String.IsNullOrEmpty(IfNull(oDBreader.Item("WORK_EMAIL"), Nothing, True)) Then
                                        xmlw.WriteRaw(GetEmailXML(oDBreader.Item("WORK_EMAIL"), iID, "Work"))
                                    End If
                                    If Not String.IsNullOrEmpty(IfNull(oDBreader.Item("OTHER1_EMAIL"), Nothing, True)) Then
                                        xmlw.WriteRaw(GetEmailXML(oDBreader.Item("OTHER1_EMAIL"), iID, "Other"))
                                    End If
                                    If Not String.IsNullOrEmpty(IfNull(oDBreader.Item("OTHER2_EMAIL"), Nothing, True)) Then
                                        xmlw.WriteRaw(GetEmailXML(oDBreader.Item("OTHER2_EMAIL"), iID, "Other"))
                                    End If
                                    If Not String.IsNullOrEmpty(IfNull(oDBreader.Item("OTHER3_EMAIL"), Nothing, True)) Then
                                        xmlw.WriteRaw(GetEmailXML(oDBreader.Item("OTHER3_EMAIL"), iID, "Other"))
                                    End If
                                    xmlw.WriteEndElement() 'contact_list

                                    ' Closing flushes the writer so sb is complete before it is
                                    ' cached and returned.
                                    xmlw.Close()
                                    'cache result if need be
                                    If intCache >= 0 Then Cache_Save_XML(API_ID, cachekey, sb.ToString)

                                    Return sb.ToString
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("patient_demographic", ex)
        End Try
    End Function

    ''' <summary>
    ''' Files a document or free-text note against a patient. It validates the request and the staff
    ''' defaults, then writes the decoded file to a random path on the host's share. Under a
    ''' CONFIGURATION lock row it inserts ENCOUNTER, two ENTRY rows, ENTRY_ATTRIBUTE for a file and
    ''' EXTENDED_TEXT for long detail in one transaction, then returns the new document id. A
    ''' failure after the file is written deletes the file again.
    ''' </summary>
    Function patient_attach(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest = True Then
            Return "yes"
        End If

        ' dry_run=yes stops the call after validation (and, with a file, after path generation and
        ' base64 decoding), returning <result>OK</result> without writing anything.
        Dim bAttachmentType As Boolean = ChkXMLAttribute(oNode.Attributes.GetNamedItem("dry_run")) = "yes"
        Dim idAttr = oNode.Attributes.GetNamedItem("id")
        If idAttr Is Nothing Then
            Return XML_Error("patient_attach", "Missing id attribute", "The XML is missing some required information")
        End If
        Dim iID As Integer
        If Not Int32.TryParse(idAttr.InnerText, iID) OrElse iID <= 0 Then
            Return XML_Error("patient_attach", "Invalid id attribute", "Must be numeric and > 0")
        End If
        ' staff_id is read from a child element and must be a positive integer.
        Dim staffIdNode = oNode.SelectSingleNode("staff_id")
        If staffIdNode Is Nothing Then
            Return XML_Error("patient_attach", "Missing staff_id attribute", "The XML is missing some required information")
        End If
        Dim staffId As Integer
        If Not Int32.TryParse(staffIdNode.InnerText, staffId) OrElse staffId <= 0 Then
            Return XML_Error("patient_attach", "Invalid staff_id attribute", "Must be numeric and > 0")
        End If
        ' The submission time fills the ENTRY added and updated dates. EntryDate (the optional
        ' dtg, or else this same time) sets the encounter time and the entry start date.
        Dim dtgSentToSynergy As DateTime = Now()
        ' dtg element is optional. If given, we use it for the encounter and entry dates; if not given, use today's date.
        Dim EntryDate As DateTime
        If oNode.SelectSingleNode("dtg") Is Nothing Then
            EntryDate = dtgSentToSynergy
        Else
            Try
                EntryDate = DateTime.ParseExact(ChkXMLNode(oNode.SelectSingleNode("dtg")), INPUT_ATTRIBUTE_DATE_FORMATS, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Return XML_Error("patient_attach", "Bad <dtg> element", ex.Message)
            End Try
        End If
        ' detail element.
        Dim tsplit As New TextSplit(ChkXMLNode(oNode.SelectSingleNode("detail")), 200)
        ' TextSplit breaks the detail with a limit of 200. The first piece goes into
        ' ENTRY.FREE_TEXT and the rest into numbered EXTENDED_TEXT rows.
        Dim detailLines As New Queue(Of String)(tsplit.Lines())
        ' file element (optional).
        Dim freeTextOnly As Boolean
        Dim filename As String
        Dim base64Element As XmlNode
        ' Without a file element the call files free text only. With one, name must carry an
        ' extension, which is reused for the stored file, and base64 must be present.
        Dim fileElement = oNode.SelectSingleNode("file")
        If fileElement Is Nothing Then
            freeTextOnly = True
        Else
            freeTextOnly = False
            Dim nameElement = fileElement.SelectSingleNode("name")
            If nameElement Is Nothing Then
                Return XML_Error("patient_attach", "Missing file/name element", "The XML is missing some required information")
            End If
            filename = nameElement.InnerText
            If String.IsNullOrEmpty(filename) Then
                Return XML_Error("patient_attach", "Empty file/name element", "The XML is missing some required information")
            End If
            If String.IsNullOrEmpty(Path.GetExtension(filename)) Then
                Return XML_Error("patient_attach", "Invalid file/name element", "File extension is required")
            End If
            base64Element = fileElement.SelectSingleNode("base64")
            If base64Element Is Nothing Then
                Return XML_Error("patient_attach", "Missing file/base64 element", "The XML is missing some required information")
            End If
        End If
        ' clinical_id (for ENTRY_ATTRIBUTE).
        Dim clinicalId As Long = Val(ChkXMLNode(oNode.SelectSingleNode("clinical_id")))
        ' coding (for ENTRY).
        Dim codeElement = oNode.SelectSingleNode("coding_list/coding")
        ' coding_list/coding is preferred over a direct coding child. clinical_id above is read
        ' with Val, so a missing or non-numeric value gives 0 and 12a gives 12; it is stored as
        ' PROBLEM_ID.
        If codeElement Is Nothing Then
            codeElement = oNode.SelectSingleNode("coding")
        End If
        Dim code As String
        Dim scheme As String
        ' Without coding, the default code depends on whether a file is attached. The scheme is
        ' then CLINICAL_CODING_SCHEME, which the check below demands in every case.
        If codeElement Is Nothing Then
            ' No coding element supplied.
            ' If file supplied, use Hyperlink readcode. If no attachment, use Free text readcode.
            If freeTextOnly Then
                code = READ_CODE_FREETEXT
            Else
                code = READ_CODE_HYPERLINK
            End If
            scheme = CLINICAL_CODING_SCHEME
        Else
            ' Coding element supplied.
            code = ChkXMLNode(codeElement.SelectSingleNode("code"))
            scheme = ChkXMLNode(codeElement.SelectSingleNode("scheme"))
        End If
        If scheme <> CLINICAL_CODING_SCHEME Then
            Return XML_Error("patient_attach", "Invalid coding/scheme attribute", String.Format("Must be ""{0}""", CLINICAL_CODING_SCHEME))
        End If
        If String.IsNullOrEmpty(code) Then
            Return XML_Error("patient_attach", "Missing coding/code element", "The XML is missing some required information")
        End If


        ' Check patient ID exists.
        Using patientValidate As OdbcCommand = NewCommand("SELECT COUNT(PATIENT_ID) FROM PATIENT WHERE PATIENT_ID = {0}", New Object() {iID})
            ' A count of 0 means the patient id does not exist.
            If patientValidate.ExecuteScalar < 1 Then
                Return XML_Error("patient_attach", "Invalid id attribute", "Not found in database")
            End If
        End Using

        ' Check staff ID exists.
        Dim staffDefaultSite As Integer
        Dim staffDefaultSource As Integer
        Dim staffDefaultType As String
        ' The staff row must exist and carry a default encounter site, source and type, as the
        ' inserts below need all three. A missing default produces an error naming the login, or
        ' the staff id when the login is null.
        Using staffValidate As OdbcCommand = NewCommand("SELECT * FROM STAFF WHERE STAFF_ID = {0}", New Object() {staffId})
            Using staffReader As OdbcDataReader = staffValidate.ExecuteReader
                If Not staffReader.Read Then
                    Return XML_Error("patient_attach", "Invalid staff_id attribute", "Not found in database")
                End If

                ' Check whether default site has been set for current staff user.
                ' Default site is required for every encounter.
                If IsDBNull(staffReader("DEFAULT_ENCOUNTER_SITE")) Then
                    Return XML_Error("patient_attach", "Staff member cannot be used for attaching", _
                               String.Format("Default Encounter Site for staff {0} not set in Synergy", _
                     IfNull(staffReader("LOGIN_NAME"), staffId, True)))
                End If
                staffDefaultSite = staffReader("DEFAULT_ENCOUNTER_SITE")

                ' Check whether default encounter source has been set for current staff user.
                ' Default source is required for every encounter.
                If IsDBNull(staffReader("DEFAULT_ENCOUNTER_SOURCE_INFO")) Then
                    Return XML_Error("patient_attach", "Staff member cannot be used for attaching", _
                               String.Format("Default Encounter Source for staff {0} not set in Synergy", _
                     IfNull(staffReader("LOGIN_NAME"), staffId, True)))
                End If
                staffDefaultSource = staffReader("DEFAULT_ENCOUNTER_SOURCE_INFO")

                ' Check whether default encounter type has been set for current staff user.
                ' Default type is required for every encounter.
                If IsDBNull(staffReader("DEFAULT_ENCOUNTER_TYPE")) Then
                    Return XML_Error("patient_attach", "Staff member cannot be used for attaching", _
                               String.Format("Default Encounter Type for staff {0} not set in Synergy", _
                     IfNull(staffReader("LOGIN_NAME"), staffId, True)))
                End If
                staffDefaultType = staffReader("DEFAULT_ENCOUNTER_TYPE")

            End Using
        End Using

        ' Set once the file is on disk. The outer Finally deletes the file while this is True, so
        ' it is cleared only after commit.
        Dim fileCreated As Boolean = False
        Dim newAttachmentPath As AttachmentPath
        Dim attachmentPathString As String
        Try
            If freeTextOnly Then
                ' No attachment, so there is no need to check path.
                If bAttachmentType Then
                    ' If a dry run is requested, this function is an access test only.
                    Return "<result>OK</result>"
                End If
            Else
                ' Draws random paths until one does not yet exist, so the chosen path was free
                ' when checked.
                Do
                    newAttachmentPath = AttachmentPath.CreateRandom(_clinicalHostName, SHARE_NAME_ON_SERVER, Path.GetExtension(filename))
                    attachmentPathString = newAttachmentPath.AbsolutePath
                Loop While File.Exists(attachmentPathString)

                Dim data As Byte()
                Try
                    ' Decoding happens before the dry-run exit, so a dry run also reports bad
                    ' base64.
                    data = Convert.FromBase64String(base64Element.InnerText)
                Catch exC As Exception
                    Return XML_Error("patient_attach", exC.GetType.Name, String.Format("Error decoding base64 data: {0}", exC.Message))
                End Try

                If bAttachmentType Then
                    ' If a dry run is requested, this function is an access test only.
                    Return "<result>OK</result>"
                End If

                Try
                    ' Creates the two directory levels under the share if needed before writing.
                    Directory.CreateDirectory(Path.GetDirectoryName(attachmentPathString))
                    File.WriteAllBytes(attachmentPathString, data)
                Catch exF As Exception
                    Return XML_Error("patient_attach", exF.GetType.Name, String.Format("Error writing to {0}: {1}", attachmentPathString, exF.Message))
                End Try
                fileCreated = True
            End If

            ' Check whether the record is being edited elsewhere.
            Using patientLockCheck As OdbcCommand = NewCommand("SELECT CONFIG_FIELD_VALUE FROM CONFIGURATION WHERE CONFIG_FIELD_DESCRIPTION LIKE 'Lock:%:{0}'", New Object() {iID})
                ' Any CONFIGURATION row whose description matches Lock:%:<id> counts as the record
                ' being open, whoever holds it.
                Using patientLockReader As OdbcDataReader = patientLockCheck.ExecuteReader
                    If patientLockReader.Read Then
                        Return XML_Error("patient_attach", String.Format("Record currently open by User {0}", patientLockReader("CONFIG_FIELD_VALUE")), "Please try again later")
                    End If
                End Using
            End Using

            Dim lockString As String = String.Format("Lock:1:{0}", iID)
            Try

                ' Claims the lock with description Lock:1:<id> and the staff id as value. The
                ' Finally below deletes only a row matching both, so another user's lock is left
                ' alone.
                Using lockCommand As OdbcCommand = NewCommand("INSERT INTO CONFIGURATION (CONFIG_FIELD_DESCRIPTION, CONFIG_FIELD_VALUE) VALUES ('{0}', {1})", New Object() {lockString, staffId})
                    If lockCommand.ExecuteNonQuery <> 1 Then
                        Return XML_Error("patient_attach", "Failed to lock patient record", "")
                    End If
                End Using

                'Get new Attachment ID before starting the transaction
                Dim attributeId As Integer
                ' Ids are drawn before the transaction starts; an ENTRY_ATTRIBUTE id is only
                ' needed when a file is attached.
                If Not freeTextOnly Then
                    attributeId = ID1.NextId(dbConnection)
                End If
                ' Generate the new ID for the ENCOUNTER, ENTRY and EXTENDED_TEXT records.
                Dim encounterId As Integer = ID2.NextId(dbConnection)
                Dim entryId As Integer = ID2.NextId(dbConnection)
                Dim attachmentIdentifier As AttachmentId
                ' The returned id points at the attribute row for a file (EA|n) or the entry row
                ' for free text (EN|n); patient_attachment accepts both forms.
                If freeTextOnly Then
                    attachmentIdentifier = New AttachmentId(AttachmentIdType.EntryId, entryId)
                Else
                    attachmentIdentifier = New AttachmentId(AttachmentIdType.EntryAttributeId, attributeId)
                End If

                ' make these actions in a single transaction so they all work or all fail together

                ' Begin transaction. From here all code must use cmd.Transaction = transaction
                Dim transaction As OdbcTransaction = dbConnection.BeginTransaction()

                Try
                    ' ENCOUNTER_TIME is formatted HHmmss00, so 14:05:09 gives 14050900. The staff
                    ' id fills both SEEN_BY and RESPONSIBLE_STAFF.
                    Using encounterCommand As OdbcCommand = NewCommand("INSERT INTO ENCOUNTER (ENCOUNTER_ID, LOCATION_ID, SEEN_BY, RESPONSIBLE_STAFF, INFORMATION_SOURCE_TYPE, ENCOUNTER_TIME, PATIENT_ID) " & _
                                                        "VALUES ({0}, {1}, {2}, {2}, {3}, {4:HHmmss00}, {5})", _
                                                        New Object() {encounterId, staffDefaultSite, staffId, staffDefaultSource, EntryDate, iID})
                        encounterCommand.Transaction = transaction
                        If encounterCommand.ExecuteNonQuery <> 1 Then
                            transaction.Rollback()
                            Return XML_Error("patient_attach", "Failed to add ENCOUNTER record", "")
                        End If
                    End Using

                    ' Insert row to ENTRY table.
                    Using entryCommand As OdbcCommand = NewCommand("INSERT INTO ENTRY (ENTRY_ID, ADDED_BY, UPDATED_BY, READ_CODE, TERM_ID, ENCOUNTER_ID, SECURE_TYPE, ADDED_DATE, UPDATED_DATE, FREE_TEXT, DORMANT_FLAG, ENTRY_TYPE, START_DATE, END_DATE, PROBLEM_ID, ENTRY_FLAGS, PATIENT_ID, SUBJECT_TYPE, TERM_TEXT) " & _
                                                        "SELECT {0}, {1}, {1}, READ_CODE, TERM_ID, 0, 1, {2:yyyyMMdd}, {2:yyyyMMdd}, '', 0, 1, {3:yyyyMMdd}, 0, 0, '', {4}, SUBJECT_TYPE, TERM30 " & _
                                                        "FROM READCODE " & _
                                                        "WHERE READ_CODE = '{5}' AND TERM_TYPE = 1", _
                                                        New Object() {encounterId, staffId, dtgSentToSynergy, EntryDate, iID, staffDefaultType.Replace("'", "''")})
                        ' The row above reuses encounterId as its ENTRY_ID, with ENCOUNTER_ID 0
                        ' and ENTRY_TYPE 1, and takes its code, term and subject from READCODE for
                        ' the staff default type. Unless READCODE has exactly one TERM_TYPE 1 row
                        ' for that code, the count differs from 1 and everything rolls back.
                        entryCommand.Transaction = transaction
                        If entryCommand.ExecuteNonQuery <> 1 Then
                            transaction.Rollback()
                            Return XML_Error("patient_attach", "Failed to add ENCOUNTER-ENTRY record", "")
                        End If
                    End Using

                    ' Flag c is set only when a file is attached.
                    Dim entryFlags As String = IIf(freeTextOnly, String.Empty, "c")
                    Dim firstFreeText As String = String.Empty
                    ' Empty detail leaves FREE_TEXT empty and adds no extended text rows.
                    If detailLines.Count > 0 Then
                        firstFreeText = detailLines.Dequeue
                    End If
                    ' The main ENTRY row has ENTRY_TYPE 2 under the new encounter, PROBLEM_ID from
                    ' clinical_id and its start date from EntryDate. The requested code must exist
                    ' in READCODE with TERM_TYPE 1, or no row is inserted and the transaction
                    ' rolls back.
                    Using entryCommand As OdbcCommand = NewCommand("INSERT INTO ENTRY (ENTRY_ID, ADDED_BY, UPDATED_BY, READ_CODE, TERM_ID, ENCOUNTER_ID, SECURE_TYPE, ADDED_DATE, UPDATED_DATE, FREE_TEXT, DORMANT_FLAG, ENTRY_TYPE, START_DATE, END_DATE, PROBLEM_ID, ENTRY_FLAGS, PATIENT_ID, SUBJECT_TYPE, TERM_TEXT) " & _
                                                        "SELECT {0}, {1}, {1}, READ_CODE, TERM_ID, {2}, 1, {3:yyyyMMdd}, {3:yyyyMMdd}, '{4}', 0, 2, {5:yyyyMMdd}, 0, {6}, '{7}', {8}, SUBJECT_TYPE, TERM30 " & _
                                                        "FROM READCODE " & _
                                                        "WHERE READ_CODE = '{9}' AND TERM_TYPE = 1", _
                                                        New Object() {entryId, staffId, encounterId, dtgSentToSynergy, firstFreeText.Replace("'", "''"), EntryDate, clinicalId, entryFlags, iID, code.Replace("'", "''")})
                        entryCommand.Transaction = transaction
                        If entryCommand.ExecuteNonQuery <> 1 Then
                            transaction.Rollback()
                            Return XML_Error("patient_attach", "Failed to add ENTRY record", "")
                        End If
                    End Using

                    ' TYPE_SPECIFIC_INFO stores the relative path and the file name as
                    ' relative|name, which AttachmentPath parses back when the file is read.
                    If Not freeTextOnly Then
                        Using entryAttributeCommand As OdbcCommand = NewCommand("INSERT INTO ENTRY_ATTRIBUTE (ATTRIBUTE_ID, PATIENT_ID, ATTRIBUTE_TYPE, ENTRY_ID, TYPE_SPECIFIC_INFO, NUMERIC_VALUE) " & _
                                                            "VALUES ({0}, {1}, {2}, {3}, '{4}', 0)", _
                                                            New Object() {attributeId, iID, ATTRIBUTE_TYPE_ATTACHMENT, entryId, newAttachmentPath.valueInSynergy.Replace("'", "''")})
                            entryAttributeCommand.Transaction = transaction
                            If entryAttributeCommand.ExecuteNonQuery <> 1 Then
                                transaction.Rollback()
                                Return XML_Error("patient_attach", "Failed to add ENTRY_ATTRIBUTE record", "")
                            End If
                        End Using
                    End If

                    'index = 0 is the AMT Entry, index = 1 is the first Extended Text (Free Text) entry and so on...
                    Dim textIndex As Integer = 1
                    ' The remaining pieces become EXTENDED_TEXT rows numbered from 1; for example,
                    ' three pieces give FREE_TEXT plus rows 1 and 2.
                    While detailLines.Count > 0
                        firstFreeText = detailLines.Dequeue
                        Using extendedTextCommand As OdbcCommand = NewCommand("INSERT INTO EXTENDED_TEXT (EXTENDED_TEXT_TYPE, FOREIGN_ID, EXTENDED_TEXT_SEQUENCE_NO, FREE_TEXT) " & _
                                                            "VALUES ({0}, {1}, {2}, '{3}')", _
                                                            New Object() {EXTENDED_TEXT_TYPE_ENTRY_FREE_TEXT, entryId, textIndex, firstFreeText.Replace("'", "''")})
                            extendedTextCommand.Transaction = transaction
                            If extendedTextCommand.ExecuteNonQuery <> 1 Then
                                transaction.Rollback()
                                Return XML_Error("patient_attach", "Failed to add EXTENDED_TEXT record", "")
                            End If
                        End Using
                        textIndex += 1
                    End While

                    transaction.Commit()

                    fileCreated = False 'to stop the file to be deleted

                    ' String.Format uses AttachmentId.ToString, giving for example
                    ' <document_id>EA|57</document_id>.
                    Return String.Format("<document_id>{0}</document_id>", attachmentIdentifier)

                Catch ex2 As Exception
                    ' Rolls back on any exception, then rethrows so the outer Catch turns it into
                    ' an error and the outer Finally removes the file.
                    transaction.Rollback()
                    Throw
                End Try
            Finally
                ' Runs on every exit once this Try is entered, early returns included; the row is
                ' matched on both description and staff id.
                Using unlockCommand As OdbcCommand = NewCommand("DELETE FROM CONFIGURATION WHERE CONFIG_FIELD_DESCRIPTION = '{0}' AND CONFIG_FIELD_VALUE = {1}", New Object() {lockString, staffId})
                    unlockCommand.ExecuteNonQuery()
                End Using
            End Try


        Catch ex As Exception
            Return XML_Error("patient_attach", ex)
        Finally
            ' Cleanup for failures and rollbacks after the file was written. Delete errors are
            ' ignored, so the original result is what gets returned.
            If fileCreated Then
                Try
                    File.Delete(attachmentPathString)
                Catch ex As Exception
                    ' Ignore exceptions encountered during error processing
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists attachments added for a patient on or after an optional date. Each ENTRY_ATTRIBUTE row
    ''' of the attachment type becomes one attachment element, with the entry's free text followed
    ''' by its extended text pieces.
    ''' </summary>
    Function patient_attachments(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest = True Then
            Return "yes"
        End If

        Dim idAttr = oNode.Attributes.GetNamedItem("id")
        If idAttr Is Nothing Then
            Return XML_Error("patient_attachments", "Missing id attribute", "The XML is missing some required information")
        End If
        Dim iID As Integer
        If Not Int32.TryParse(idAttr.InnerText, iID) OrElse iID <= 0 Then
            Return XML_Error("patient_attachments", "Invalid id attribute", "Must be numeric and > 0")
        End If

        Dim dtgStart As DateTime
        ' Without a dtg attribute, a fixed early default start date applies.
        If oNode.Attributes.GetNamedItem("dtg") Is Nothing Then
            dtgStart = New DateTime(1971, 1, 1)
        Else
            Try
                dtgStart = DateTime.ParseExact(ChkXMLAttribute(oNode.Attributes("dtg")), INPUT_ATTRIBUTE_DATE_FORMATS, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Return XML_Error("patient_attachments", "Bad attribute", ex.Message)
            End Try
        End If
        dtgStart = dtgStart.Date

        'This API call has 2 parameters - iID & dtgStart so do the cache check 
        Dim cachekey As String = String.Join("|", "patient_attachments", iID, dtgStart.ToString("yyyyMMdd"))
        ' This call will create a new cache object if required
        Dim cacheValue = Cache_Check_XML(API_ID, cachekey, intCache)
        If cacheValue <> String.Empty Then Return cacheValue

        Try
            ' ADDED_DATE is compared as a yyyyMMdd integer, including the start day itself.
            Using oComm As OdbcCommand = NewCommand("SELECT E.ENTRY_ID, EA.ATTRIBUTE_ID, E.READ_CODE, E.TERM_TEXT, E.UPDATED_DATE, E.FREE_TEXT " & _
                                                    "FROM ENTRY E " & _
                                                    "INNER JOIN ENTRY_ATTRIBUTE EA ON EA.ENTRY_ID = E.ENTRY_ID " & _
                                                    "WHERE E.PATIENT_ID = {0} AND E.ADDED_DATE >= {1:yyyyMMdd} AND EA.ATTRIBUTE_TYPE = {2}", _
                         New Object() {iID, dtgStart, ATTRIBUTE_TYPE_ATTACHMENT})
                Using oDBreader As OdbcDataReader = oComm.ExecuteReader
                    Dim sb As New StringBuilder
                    Dim xmlw As XmlWriter = NewXMLWriter(sb)
                    Dim codingInfo As defCode

                    'loop through the xResult objects
                    While oDBreader.Read = True

                        ' All three coding fields are set on each row, so nothing carries over
                        ' from the previous attachment.
                        codingInfo.Scheme = CLINICAL_CODING_SCHEME
                        codingInfo.Code = IfNull(oDBreader.Item("READ_CODE"), String.Empty, True)
                        codingInfo.Term = IfNull(oDBreader.Item("TERM_TEXT"), String.Empty, True)

                        ' Text is not trimmed here (trimAllowed is False), so the pieces join
                        ' exactly as stored, with no separator.
                        Dim detail As New StringBuilder(IfNull(oDBreader.Item("FREE_TEXT"), Nothing, False).ToString)

                        'get next pieces of text...
                        Using oCommGet As OdbcCommand = NewCommand("SELECT FREE_TEXT FROM EXTENDED_TEXT WHERE EXTENDED_TEXT_TYPE = {0} AND FOREIGN_ID = {1} ORDER BY EXTENDED_TEXT_SEQUENCE_NO", _
                                                               New Object() {EXTENDED_TEXT_TYPE_ENTRY_FREE_TEXT, oDBreader.Item("ENTRY_ID")})
                            ' A second reader runs on the same connection while the outer reader
                            ' is still open.
                            Using oDBreaderGet As OdbcDataReader = oCommGet.ExecuteReader()
                                While oDBreaderGet.Read = True
                                    detail.Append(IfNull(oDBreaderGet.Item("FREE_TEXT"), Nothing, False).ToString)
                                End While
                            End Using
                        End Using

                        xmlw.WriteStartElement("attachment")
                        ' Always written in the EA form, built from ATTRIBUTE_ID, which
                        ' patient_attachment accepts.
                        xmlw.WriteElementString("document_id", New AttachmentId(AttachmentIdType.EntryAttributeId, oDBreader.Item("ATTRIBUTE_ID")).ToString())
                        ' The reported date is UPDATED_DATE, while the filter above uses
                        ' ADDED_DATE.
                        xmlw.WriteElementString("dtg", FirebirdIntegerToDateTime(oDBreader.Item("UPDATED_DATE")).ToString("yyyy-MM-dd"))
                        xmlw.WriteElementString("title", oDBreader.Item("TERM_TEXT"))
                        xmlw.WriteElementString("detail", CleanText(detail.ToString))

                        xmlw.WriteRaw(GetCodingXML(codingInfo))
                        xmlw.WriteEndElement() 'attachment
                    End While
                    xmlw.Close()

                    'cache result if need be
                    If intCache >= 0 Then Cache_Save_XML(API_ID, cachekey, sb.ToString)

                    Return sb.ToString
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("patient_attachments", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns one attachment file as base64 together with its MD5. The id must resolve to exactly
    ''' one attachment-type ENTRY_ATTRIBUTE row of the given patient whose stored path points to an
    ''' existing file.
    ''' </summary>
    Function patient_attachment(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest = True Then
            Return "yes"
        End If

        Dim idAttr = oNode.Attributes.GetNamedItem("id")
        If idAttr Is Nothing Then
            Return XML_Error("patient_attachment", "Missing id attribute", "The XML is missing some required information")
        End If
        Dim iID As Integer
        If Not Int32.TryParse(idAttr.InnerText, iID) OrElse iID <= 0 Then
            Return XML_Error("patient_attachment", "Invalid id attribute", "Must be numeric and > 0")
        End If

        Dim attachmentIdAttr = oNode.Attributes.GetNamedItem("document_id")
        If attachmentIdAttr Is Nothing Then
            Return XML_Error("patient_attachment", "Missing document_id attribute", "The XML is missing some required information")
        End If
        Dim documentId As AttachmentId
        Try
            ' document_id must be EA|n or EN|n; the message from Parse explains a bad value.
            documentId = AttachmentId.Parse(attachmentIdAttr.InnerText)
        Catch ex As Exception
            Return XML_Error("patient_attachment", "Invalid document_id attribute", ex.Message)
        End Try

        'This API call has 2 parameters - iID & document_id so build a cache key & do the check 
        'the cache key is built from the parameters - function name + iID + document_id
        Dim cachekey As String = String.Join("|", "patient_attachment", iID, documentId.ToString())
        ' This call will create a new cache object if required
        Dim cacheValue = Cache_Check_XML(API_ID, cachekey, intCache)
        If cacheValue <> String.Empty Then Return cacheValue

        Try
            Dim commandText As String
            ' EA ids select the attribute row directly; EN ids are resolved through the entry to
            ' its attribute rows.
            Select Case documentId.IdType
                Case AttachmentIdType.EntryAttributeId
                    commandText = "SELECT * FROM ENTRY_ATTRIBUTE WHERE ATTRIBUTE_ID = {0}"
                Case AttachmentIdType.EntryId
                    commandText = "SELECT EA.* FROM ENTRY EN INNER JOIN ENTRY_ATTRIBUTE EA ON EN.ENTRY_ID = EA.ENTRY_ID WHERE EN.ENTRY_ID = {0}"
            End Select
            Using attachmentCommand As OdbcCommand = NewCommand(commandText, New Object() {documentId.Id})
                Using attachmentReader As OdbcDataReader = attachmentCommand.ExecuteReader
                    If Not attachmentReader.Read Then
                        Return XML_Error("patient_attachment", "Record not found in ENTRY_ATTRIBUTE", "Attachment not found")
                    End If
                    ' Checks run in this order: patient, attribute type, null info, relative path,
                    ' file existence, then uniqueness. The first failing check is the one
                    ' reported.
                    If attachmentReader("PATIENT_ID") <> iID Then
                        Return XML_Error("patient_attachment", "Record found in ENTRY_ATTRIBUTE but different PATIENT_ID", "Attachment not found")
                    End If
                    If attachmentReader("ATTRIBUTE_TYPE") <> ATTRIBUTE_TYPE_ATTACHMENT Then
                        Return XML_Error("patient_attachment", "Record found in ENTRY_ATTRIBUTE but unexpected ATTRIBUTE_TYPE", "Attachment not found")
                    End If
                    If IsDBNull(attachmentReader("TYPE_SPECIFIC_INFO")) Then
                        Return XML_Error("patient_attachment", "Record found in ENTRY_ATTRIBUTE but TYPE_SPECIFIC_INFO is NULL", "Attachment cannot be opened")
                    End If
                    ' Rebuilds the network path from the provider host of this request and the
                    ' stored relative path.
                    Dim storedPath As New AttachmentPath(_clinicalHostName, SHARE_NAME_ON_SERVER, attachmentReader("TYPE_SPECIFIC_INFO"))
                    If String.IsNullOrEmpty(storedPath.RelativePath) Then
                        Return XML_Error("patient_attachment", "Record found in ENTRY_ATTRIBUTE but TYPE_SPECIFIC_INFO doesn't contain relative path", "Attachment cannot be opened")
                    End If

                    Dim absolutePath As String = storedPath.AbsolutePath
                    If Not File.Exists(absolutePath) Then
                        Return XML_Error("patient_attachment", String.Format("Record found in ENTRY_ATTRIBUTE but attachment data file ({0}) not found", absolutePath), "Attachment cannot be opened")
                    End If

                    ' A second row means the id is ambiguous, such as an entry with two attribute
                    ' rows; this is only checked after the first row has passed.
                    If attachmentReader.Read Then
                        Return XML_Error("patient_attachment", "Multiple records found in ENTRY_ATTRIBUTE", "Attachment not found")
                    End If

                    Dim data As Byte()
                    Try
                        data = File.ReadAllBytes(absolutePath)
                    Catch ex As Exception
                        Return XML_Error("patient_attachment", ex.GetType.Name, String.Format("Error reading {0}: {1}", absolutePath, ex.Message))
                    End Try

                    Dim sb As New StringBuilder
                    Dim xmlw As XmlWriter = NewXMLWriter(sb)
                    xmlw.WriteStartElement("file")
                    ' name and path are written as empty elements.
                    xmlw.WriteElementString("name", Nothing)
                    xmlw.WriteElementString("path", Nothing)
                    Using ms As New MemoryStream(data)
                        ' The MD5 is computed over the same bytes that are encoded below.
                        xmlw.WriteElementString("md5", Stream_MD5(ms))
                    End Using
                    xmlw.WriteStartElement("base64")
                    xmlw.WriteBase64(data, 0, data.Length)
                    xmlw.WriteEndElement() 'base64
                    xmlw.WriteEndElement() 'file
                    xmlw.Close()

                    'cache result if need be
                    If intCache >= 0 Then Cache_Save_XML(API_ID, cachekey, sb.ToString)

                    Return sb.ToString
                End Using
            End Using
        Catch ex As Exception
            Return XML_Error("patient_attachment", ex)
        End Try
    End Function

    ''' <summary>
    ''' The two kinds of row a document id can name.
    ''' </summary>
    Private Enum AttachmentIdType
        EntryAttributeId = 0
        EntryId = 1
    End Enum

    ''' <summary>
    ''' Document id exchanged with clients in the form EA|n or EN|n; ToString and Parse are inverses
    ''' for these forms.
    ''' </summary>
    Private Class AttachmentId

        Public Overrides Function ToString() As String
            Dim idTypeString As String
            Select Case _idType
                Case AttachmentIdType.EntryAttributeId
                    idTypeString = "EA"
                Case AttachmentIdType.EntryId
                    idTypeString = "EN"
            End Select
            ' For example, EntryAttributeId 57 gives EA|57.
            Return String.Format("{0}|{1}", idTypeString, _id)
        End Function

        Public Property IdType As AttachmentIdType
        Public Property Id As Integer

        ''' <summary>
        ''' Writes the auto-property backing fields, which VB names _IdType and _Id and matches
        ''' without regard to case.
        ''' </summary>
        Public Sub New(type As AttachmentIdType, id As Integer)
            _idType = type
            _id = id
        End Sub

        Public Shared Function Parse(fromString As String) As AttachmentId
            If String.IsNullOrEmpty(fromString) Then Throw New ArgumentNullException("fromString")
            ' Parts beyond the second are ignored, so EA|57|x parses as EA 57. A type other than
            ' EA or EN, or a non-integer id, throws.
            Dim parts As String() = fromString.Split("|"c)
            If parts.Length < 2 Then
                Throw New Exception("Should contain 2 parts separated by ""|""")
            End If
            Dim idType As AttachmentIdType
            Select Case parts(0)
                Case "EA"
                    idType = AttachmentIdType.EntryAttributeId
                Case "EN"
                    idType = AttachmentIdType.EntryId
                Case Else
                    Throw New Exception("1st part is invalid")
            End Select
            Dim id As Integer
            If Not Integer.TryParse(parts(1), id) Then
                Throw New Exception("2nd part is invalid")
            End If
            Return New AttachmentId(idType, id)
        End Function

        ''' <summary>
        ''' Wraps Parse and reports any failure as False, leaving result unassigned in that case.
        ''' </summary>
        Public Shared Function TryParse(fromString As String, ByRef result As AttachmentId) As Boolean
            Try
                result = AttachmentId.Parse(fromString)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Relates a file under \\host\share to the relative|name text stored in
    ''' ENTRY_ATTRIBUTE.TYPE_SPECIFIC_INFO.
    ''' </summary>
    Private Class AttachmentPath
        Public Property HostName As String
        Public Property ShareName As String
        Public Property RelativePath As String
            Get
                Return _relativePath
            End Get
            Set(value As String)
                If value Is Nothing Then
                    _relativePath = Nothing
                Else
                    ' Primary separators become the alternate one; on Windows, \meddata\x becomes
                    ' /meddata/x, so the stored text uses a single separator.
                    _relativePath = value.Replace(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                End If
            End Set
        End Property

        Public Property OtherPart As String

        Public ReadOnly Property AbsolutePath As String
            Get
                ' Formats as \\host\share followed directly by the relative path, which starts
                ' with / when made by CreateRandom. For example, host h, share SYNERGY and
                ' /meddata/s6000/document/p9/x/k3x9p.pdf give
                ' \\h\SYNERGY/meddata/s6000/document/p9/x/k3x9p.pdf.
                Return String.Format("{0}{0}{1}{0}{2}{3}", Path.DirectorySeparatorChar, _hostName, _shareName, _relativePath)
            End Get
        End Property

        Public ReadOnly Property valueInSynergy As String
            Get
                ' Reverses the constructor's parsing, giving for example
                ' /meddata/s6000/document/p9/x/k3x9p.pdf|k3x9p.
                Return String.Format("{0}|{1}", _relativePath, OtherPart)
            End Get
        End Property

        Private Sub New()
        End Sub

        ''' <summary>
        ''' With no | in the text, the whole text becomes OtherPart and RelativePath stays Nothing,
        ''' which patient_attachment rejects. Otherwise the first two parts become the relative path
        ''' and the other part, and any further parts are dropped.
        ''' </summary>
        Public Sub New(hostName As String, shareName As String, valueInSynergy As String)
            If String.IsNullOrEmpty(hostName) Then Throw New ArgumentNullException("hostName")
            If String.IsNullOrEmpty(shareName) Then Throw New ArgumentNullException("shareName")
            If String.IsNullOrEmpty(valueInSynergy) Then Throw New ArgumentNullException("valueInSynergy")
            _hostName = hostName
            _shareName = shareName
            Dim parts As String() = valueInSynergy.Split("|"c)
            If parts.Length = 1 Then
                _otherPart = parts(0)
            ElseIf parts.Length >= 2 Then
                _relativePath = parts(0)
                _otherPart = parts(1)
            End If
        End Sub

        ''' <summary>
        ''' Builds a path from five random characters: the directory is
        ''' document/&lt;5th&gt;&lt;4th&gt;/&lt;3rd&gt;/ and the file is all five plus the
        ''' extension. For example, k3x9p with .pdf gives /meddata/s6000/document/p9/x/k3x9p.pdf and
        ''' OtherPart k3x9p. Callers still check that the path is unused.
        ''' </summary>
        Public Shared Function CreateRandom(hostName As String, shareName As String, useExtension As String) As AttachmentPath
            If String.IsNullOrEmpty(hostName) Then Throw New ArgumentNullException("hostName")
            If String.IsNullOrEmpty(shareName) Then Throw New ArgumentNullException("shareName")
            Dim rnd As New Random
            Dim sixChars(4) As Char
            For c As Integer = 0 To sixChars.Length - 1
                ' Next(35) gives 0 to 34; values 0 to 9 map to digits and 10 to 34 map to the
                ' letters a to y.
                Dim n As Integer = rnd.Next(35)
                If n < 10 Then
                    sixChars(c) = Chr(n + Asc("0"))
                Else
                    sixChars(c) = Chr(n + Asc("a") - 10)
                End If
            Next
            Dim ap As New AttachmentPath
            ap.HostName = hostName
            ap.ShareName = SHARE_NAME_ON_SERVER
            ' Each Combine result passes through the RelativePath setter, so separators end up as
            ' /.
            ap.RelativePath = Path.Combine("/meddata/s6000/document", sixChars(4) & sixChars(3))
            ap.RelativePath = Path.Combine(ap.RelativePath, sixChars(2))
            ap.RelativePath = Path.Combine(ap.RelativePath, New String(sixChars))
            If Not String.IsNullOrEmpty(useExtension) Then
                ' ChangeExtension accepts the extension with or without its leading dot.
                ap.RelativePath = Path.ChangeExtension(ap.RelativePath, useExtension)
            End If
            ap.OtherPart = New String(sixChars)
            Return ap
        End Function

        Private _relativePath As String
    End Class

    ''' <summary>
    ''' The only coding scheme patient_attach accepts, and the one patient_attachments reports.
    ''' </summary>
    Const CLINICAL_CODING_SCHEME As String = "Read V2"
    ''' <summary>
    ''' ATTRIBUTE_TYPE value marking ENTRY_ATTRIBUTE rows that hold attachment paths; it is used
    ''' both when writing and when listing or reading attachments.
    ''' </summary>
    Const ATTRIBUTE_TYPE_ATTACHMENT As Byte = 99
    Const READ_CODE_ADMIN As String = "@A6.."
    Const READ_CODE_HYPERLINK As String = "@AAB."
    Const READ_CODE_FREETEXT As String = "@AAA."
    ''' <summary>
    ''' EXTENDED_TEXT type for the continuation pieces of an entry's free text.
    ''' </summary>
    Const EXTENDED_TEXT_TYPE_ENTRY_FREE_TEXT As Byte = 1
    ''' <summary>
    ''' Share name placed after the host in every attachment path.
    ''' </summary>
    Const SHARE_NAME_ON_SERVER As String = "SYNERGY"

    Const USER_ID As Byte = 2

    ''' <summary>
    ''' Answers yes to a probe. Without check it returns Nothing, so PrepareResponse writes an empty
    ''' element.
    ''' </summary>
    Function testing(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String

        'check XML has a header block 'calvovio', a general section 'calvovio/provider' and then look for the request
        'this is now done in clsProfile.GetResponse BEFORE calling PrepareResponse

        If bIsTest = True Then
            Return "yes"
        End If
    End Function

    ''' <summary>
    ''' Runs the SQL in the query attribute and returns each row as a row element with one child per
    ''' column, named after the column; the result is not cached.
    ''' </summary>
    Function run_query(ByVal oNode As XmlNode, ByVal bIsTest As Boolean) As String
        If bIsTest = True Then
            Return "yes"
        End If

        ' Return a dataset from the given SQL code.
        Dim query = ChkXMLAttribute(oNode.Attributes.GetNamedItem("query"))
        If query = "" Then
            Return XML_Error("run_query", "Missing query", "The XML is missing some required information")
        End If

        Dim result As New StringBuilder
        Dim settings As New XmlWriterSettings
        settings.OmitXmlDeclaration = True
        settings.ConformanceLevel = ConformanceLevel.Fragment
        settings.NewLineChars = vbCrLf
        Dim writer As XmlWriter = XmlWriter.Create(result, settings)

        ' There is no Try here, so database errors reach the general Catch in PrepareResponse and
        ' become an error for this element.
        Using runQueryCommand As OdbcCommand = NewCommand(query)
            Using runQueryReader As OdbcDataReader = runQueryCommand.ExecuteReader
                While runQueryReader.Read
                    writer.WriteStartElement("row")
                    For field As Integer = 0 To runQueryReader.FieldCount - 1
                        ' Column names become element names, so a name that is not a valid XML
                        ' name makes the writer throw.
                        writer.WriteStartElement(runQueryReader.GetName(field))
                        If IsDBNull(runQueryReader(field)) Then
                            ' Nulls are written as the text <NULL>, which the writer escapes to
                            ' &lt;NULL&gt;.
                            writer.WriteValue("<NULL>")
                        Else
                            writer.WriteValue(runQueryReader(field))
                        End If
                        writer.WriteEndElement()
                    Next
                    writer.WriteEndElement()
                End While
            End Using
        End Using

        writer.Close()

        If Log_Host Then
            ' The log file name comes from the query with spaces turned to underscores and *, <
            ' and > removed; for example, SELECT * FROM STAFF gives SELECT__FROM_STAFF.xml.
            _logger.WriteFile(result.ToString, query.Replace(" ", "_").Replace("*", "").Replace(">", "").Replace("<", "") & ".xml")
        End If

        Return result.ToString

    End Function

#End Region

End Class
End Namespace
