' Runs a batch of XML requests and builds the XML reply. PrepareResponse walks the child elements
' of calvovio/request and echoes each one with its escaped attributes. It then calls, late-bound
' by the lower-cased element name, a public method of this class that takes (XmlNode, Boolean) and
' returns a fragment. Each such method answers "yes" in check mode. Otherwise the mail methods
' build SMTP or POP3 clients through the Parse*Attribute helpers, which return error text; the
' client builders turn that text into InvalidAttributeException for the callers to report.
' PrepareResponse sets Log_Host and _logIndex, which the POP3 trace handler later reads, so it
' must run first.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.Net.Mail
Imports calvovio.library.Net.Mail

Namespace calvovio.library

Public Class cls_NonClinical
    Public Const API_NonClinical As Integer = -1
    ''' <summary>
    ''' Must be loaded before PrepareResponse runs; both the logging flag and the request list are
    ''' read from it.
    ''' </summary>
    Public tXML_Obj As XmlDocument

    ''' <summary>
    ''' Set afresh by each PrepareResponse call and read by the POP3 methods to decide whether to
    ''' attach TraceHost.
    ''' </summary>
    Private Log_Host As Boolean = False

    ''' <summary>
    ''' Holds the parsed cache attribute of the request being processed: -2 when the attribute is
    ''' absent or empty, and values below -2 are rejected.
    ''' </summary>
    Dim intCache As Integer = -2               ' Default cache for no entry in response XML file
    Dim strCache As String = ""

    ''' <summary>
    ''' TraceHost writes through this logger to the entry numbered _logIndex.
    ''' </summary>
    Private _logger As XMLLogFile
    Private _logIndex As Integer
    Private _tempPath As String
    Private _cachePath As String

    Private Sub New()
        ' Don't allow instantiation without explicit logger
    End Sub

    ''' <summary>
    ''' Only code in the same assembly can construct the class, and it must supply the logger and
    ''' both paths.
    ''' </summary>
    Friend Sub New(logger As XMLLogFile, tempPath As String, cachePath As String)
        _logger = logger
        _tempPath = tempPath
        _cachePath = cachePath
    End Sub

    ''' <summary>
    ''' Carries the failing attribute's name so the mail methods can report "Invalid &lt;name&gt;
    ''' attribute" with the parser's message as detail.
    ''' </summary>
    Private Class InvalidAttributeException
        Inherits Exception

        Private _attributeName As String
        Public Property AttributeName As String
            Get
                Return _attributeName
            End Get
            Set(value As String)
                _attributeName = value
            End Set
        End Property

        Public Sub New(attributeName As String, message As String)
            MyBase.New(message)
            _attributeName = attributeName
        End Sub
    End Class

    ''' <summary>
    ''' Handler for Pop3Client.Trace; it is attached only when Log_Host is True, which is also the
    ''' only case where _logIndex has been assigned.
    ''' </summary>
    Private Sub TraceHost(str As String)
        _logger.WriteLineToTextFile(_logIndex, str)
    End Sub

    ''' <summary>
    ''' Prefixes the function name with the class name and delegates to the library-wide XML_Error.
    ''' </summary>
    Protected Function XML_Error(ErrFunction As String, Optional errDescription As String = "", Optional errMessage As String = "") As String
        Return calvovio.library.XML_Error("cls_NonClinical." & ErrFunction, errDescription, errMessage)
    End Function

    ' Standard exception handling function which prepares a standard XML response
    ' message for 'normal' errors.
    Protected Function XML_Error(ErrFunction As String, ex As Exception) As String
        Return calvovio.library.XML_Error("cls_NonClinical." & ErrFunction, ex)
    End Function

    ''' <summary>
    '''     Run each request in the XML file and prepare the response
    ''' </summary>
    Public Function PrepareResponse() As System.Text.StringBuilder
        ' Logging is on only when the provider text equals "yes" exactly. One index is reserved
        ' per call, so every request in the batch logs to the same entry.
        Log_Host = ChkXMLNode(tXML_Obj.SelectSingleNode("/calvovio/logging/provider")) = "yes"
        If Log_Host Then _logIndex = _logger.NextIndex
        Dim sbXML As New System.Text.StringBuilder
        ' Needs a calvovio/request element; each of its element children is one request, handled
        ' in document order.
        Dim oFunction As XmlNode = tXML_Obj.SelectSingleNode("calvovio/request")
        Dim i As Integer, s As String
        Dim y As Integer
        Dim bIsTest As Boolean = False

        ' This bit of code enables the 'check' functions, which verify that the code bit
        ' runs but don't do the actual job. This can be useful for 'pinging' the host or
        ' to prevent misdirected instructions from inadvertently triggering the actual
        ' function.
        For i = 0 To oFunction.ChildNodes.Count - 1
            ' Comment and text nodes are skipped. The lower-cased name is used both for the echoed
            ' tag and as the method name to call.
            s = LCase(oFunction.ChildNodes.Item(i).Name)
            If s <> "#comment" And s <> "#text" Then
                ' Reset for each request. The mere presence of a check attribute switches on test
                ' mode, so check="no" still makes the request a test.
                bIsTest = False
                ' Construct and open the response XML element
                sbXML.Append("<" & s)
                ' Maintain a copy of all the attributes used by the function
                For y = 0 To oFunction.ChildNodes.Item(i).Attributes.Count - 1
                    ' and output them
                    sbXML.Append(" " & oFunction.ChildNodes.Item(i).Attributes.Item(y).Name &
                                 "=""" & oFunction.ChildNodes.Item(i).Attributes.Item(y).Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;") & """")
                    ' If check attribute is present, set bIsTest
                    If oFunction.ChildNodes.Item(i).Attributes.Item(y).Name = "check" Then bIsTest = True
                Next y
                ' Values were escaped with & replaced first so the entities added afterwards are
                ' not escaped again, e.g. a="x<y" is echoed as a="x&lt;y".
                sbXML.Append(">")
                ' Copy a new instance of the parent node before obtaining common attributes
                Dim oSubFunction As XmlNode = oFunction.CloneNode(False)

                ' Obtain common attributes
                Dim common_attributes_ok As Boolean = True

                ' Cache parameters
                Dim strCache As String = ChkXMLAttribute(oFunction.ChildNodes.Item(i).Attributes.GetNamedItem("cache"))
                ' Absent or empty means -2. A non-numeric value or one below -2, e.g. cache="-3",
                ' adds an error inside the echoed element and skips the call, but the element is
                ' still closed below.
                If String.IsNullOrEmpty(strCache) Then
                    intCache = -2
                ElseIf Not Integer.TryParse(strCache, intCache) OrElse intCache < -2 Then
                    sbXML.Append(XML_Error("PrepareResponse", "Bad value for cache attribute", "If the cache attribute is supplied, it must be a numeric value >= -2"))
                    common_attributes_ok = False
                End If

                'call the function
                If common_attributes_ok Then
                    Try
                        ' Every request method receives its own element and the test flag, in that
                        ' order, so each callable request must be a public method with exactly
                        ' this signature.
                        Dim params(1) As Object
                        params(0) = oFunction.ChildNodes.Item(i)
                        params(1) = bIsTest
                        sbXML.Append(CallByName(Me, s, CallType.Method, params))
                    Catch ex1 As MissingMemberException
                        ' An unknown name answers "no" in check mode, which lets a client probe
                        ' whether a request exists without triggering an error.
                        If bIsTest Then
                            sbXML.Append("no")
                        Else
                            sbXML.Append(XML_Error("PrepareResponse", "Unknown request", "The function """ & s & """ is not recognised"))
                        End If
                    Catch ex2 As Exception
                        ' Any other failure becomes an error fragment inside this request's
                        ' element, and the loop continues with the next request.
                        sbXML.Append(XML_Error("PrepareResponse", ex2))
                    End Try
                End If
                ' Tidy up and move to next function
                sbXML.Append("</" & s & ">")
            End If
        Next i
        ' The reply is a sequence of sibling elements with no single root element.
        Return sbXML
    End Function

    ''' <summary>
    ''' Returns an empty string on success or an error message. Empty text counts as missing; when
    ''' an optional attribute is missing, value is left untouched, so the caller's initial value
    ''' acts as the default.
    ''' </summary>
    Private Function ParseStringAttribute(node As XmlNode, mandatory As Boolean, ByRef value As String) As String
        If node Is Nothing OrElse String.IsNullOrEmpty(node.InnerText) Then
            If mandatory Then
                Return "Attribute is missing"
            End If
        Else
            value = node.InnerText
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Unlike the string parser, an attribute that is present but empty is reported as non-numeric
    ''' rather than missing. An optional attribute that is missing keeps the caller's default.
    ''' </summary>
    Private Function ParseIntegerAttribute(node As XmlNode, mandatory As Boolean, ByRef value As Integer) As String
        If node Is Nothing Then
            If mandatory Then
                Return "Attribute is missing"
            End If
        Else
            If Not Integer.TryParse(node.InnerText, value) Then
                Return "Numeric value required"
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Matching is case-insensitive because the text is lower-cased, e.g. "YES" and "True" give
    ''' True, while "1" gives the error message.
    ''' </summary>
    Private Function ParseBooleanAttribute(node As XmlNode, mandatory As Boolean, ByRef value As Boolean) As String
        If node Is Nothing Then
            If mandatory Then
                Return "Attribute is missing"
            End If
        Else
            Select Case node.InnerText.ToLower
                Case "yes", Boolean.TrueString.ToLower
                    value = True
                Case "no", Boolean.FalseString.ToLower
                    value = False
                Case Else
                    Return String.Format("Boolean value (yes, no, {0} or {1}) required", Boolean.TrueString, Boolean.FalseString)
            End Select
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Attributes are checked in the order hostname, ssl, port, username, password, and the first
    ''' failure throws. ssl defaults to True. A port that is missing or 0 becomes 587 with SSL or 25
    ''' without, e.g. ssl="no" and no port gives 25.
    ''' </summary>
    Private Function NewSMTPClientObject(oNode As XmlNode) As System.Net.Mail.SmtpClient
        Dim strError As String
        Dim port As Integer = 0
        Dim ssl As Boolean = True
        Dim hostname As String
        strError = ParseStringAttribute(oNode.Attributes.GetNamedItem("hostname"), True, hostname)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("hostname", strError)
        End If
        strError = ParseBooleanAttribute(oNode.Attributes.GetNamedItem("ssl"), False, ssl)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("ssl", strError)
        End If
        strError = ParseIntegerAttribute(oNode.Attributes.GetNamedItem("port"), False, port)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("port", strError)
        End If
        If port = 0 Then
            If ssl Then port = 587 Else port = 25
        End If
        Dim username As String
        strError = ParseStringAttribute(oNode.Attributes.GetNamedItem("username"), True, username)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("username", strError)
        End If
        Dim password As String
        strError = ParseStringAttribute(oNode.Attributes.GetNamedItem("password"), True, password)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("password", strError)
        End If
        Dim client As New System.Net.Mail.SmtpClient() With {
            .Host = hostname,
            .Port = port,
            .EnableSsl = ssl,
            .Credentials = New System.Net.NetworkCredential(username, password)
        }
        Return client
    End Function

    ''' <summary>
    ''' Same validation order and rules as the SMTP builder, but a port that is missing or 0 becomes
    ''' 995 with SSL or 110 without.
    ''' </summary>
    Private Function NewPOP3ClientObject(oNode As XmlNode) As Net.Mail.Pop3Client
        Dim strError As String
        Dim port As Integer = 0
        Dim ssl As Boolean = True
        Dim hostname As String
        strError = ParseStringAttribute(oNode.Attributes.GetNamedItem("hostname"), True, hostname)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("hostname", strError)
        End If
        strError = ParseBooleanAttribute(oNode.Attributes.GetNamedItem("ssl"), False, ssl)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("ssl", strError)
        End If
        strError = ParseIntegerAttribute(oNode.Attributes.GetNamedItem("port"), False, port)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("port", strError)
        End If
        If port = 0 Then
            If ssl Then port = 995 Else port = 110
        End If
        Dim username As String
        strError = ParseStringAttribute(oNode.Attributes.GetNamedItem("username"), True, username)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("username", strError)
        End If
        Dim password As String
        strError = ParseStringAttribute(oNode.Attributes.GetNamedItem("password"), True, password)
        If Not String.IsNullOrEmpty(strError) Then
            Throw New InvalidAttributeException("password", strError)
        End If
        Dim client As New Net.Mail.Pop3Client(hostname, port, ssl, username, password)

        Return client
    End Function

    ''' <summary>
    ''' Wraps the message in a MailMessage to use its ToXML. The writer is closed before sb is read
    ''' so all output is flushed. The XML declaration is omitted so the fragment can sit inside the
    ''' reply.
    ''' </summary>
    Private Function MessageToXML(msg As Net.Mail.MailMessageEx) As String
        Dim sb As New System.Text.StringBuilder
        Dim settings As New XmlWriterSettings
        settings.OmitXmlDeclaration = True
        Dim w As XmlWriter = XmlWriter.Create(sb, settings)

        Using m As New Net.Mail.MailMessage(msg)
            m.ToXML(w)
        End Using
        w.Close()

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Produces &lt;messages&gt;&lt;total&gt;n&lt;/total&gt;…&lt;/messages&gt;, where total is the
    ''' mailbox count and may exceed the number of messages written when a limit applied.
    ''' </summary>
    Private Function MessagesToXML(messages As List(Of Net.Mail.MailMessageEx), ofTotal As Integer) As String
        Dim sb As New System.Text.StringBuilder
        Dim settings As New XmlWriterSettings
        settings.OmitXmlDeclaration = True
        Dim w As XmlWriter = XmlWriter.Create(sb, settings)

        w.WriteStartElement("messages")
        ' ofTotal is an Integer passed where a string is expected, which compiles only because
        ' Option Strict is Off.
        w.WriteElementString("total", ofTotal)
        For Each msg As Net.Mail.MailMessageEx In messages
            Using m As New Net.Mail.MailMessage(msg)
                m.ToXML(w)
            End Using
        Next
        w.WriteEndElement()
        w.Close()

        Return sb.ToString
    End Function

    ''' <summary>
    ''' In normal mode the reply is whatever XML_Sys_Info returns.
    ''' </summary>
    Public Function sys_info(oNode As XmlNode, bIsTest As Boolean) As String
        If bIsTest Then
            Return "yes"
        Else
            Return XML_Sys_Info()
        End If
    End Function

    ''' <summary>
    ''' Both api and older_than_mins are mandatory integers and are validated before any purge, e.g.
    ''' older_than_mins="abc" returns an error and purges nothing.
    ''' </summary>
    Public Function cache_purge(oNode As XmlNode, bIsTest As Boolean) As String
        If bIsTest Then
            Return "yes"
        Else
            Dim strError As String
            Dim api As Integer
            strError = ParseIntegerAttribute(oNode.Attributes.GetNamedItem("api"), True, api)
            If Not String.IsNullOrEmpty(strError) Then
                Return XML_Error("cache_purge", "Error with api attribute", strError)
            End If
            Dim older_than_mins As Integer
            strError = ParseIntegerAttribute(oNode.Attributes.GetNamedItem("older_than_mins"), True, older_than_mins)
            If Not String.IsNullOrEmpty(strError) Then
                Return XML_Error("cache_purge", "Error with older_than_mins attribute", strError)
            End If
            Try
                ModCALVOVIO.Cache_Purge(api, older_than_mins)
            Catch ex As Exception
                Return XML_Error("cache_purge", ex)
            End Try
            Return "<result>OK</result>"
        End If
    End Function

    ''' <summary>
    ''' Client construction errors are reported as attribute errors. The client is disposed on every
    ''' path after construction: explicitly when the mail element is missing, and otherwise in
    ''' Finally, which also runs when the Catch returns.
    ''' </summary>
    Public Function mail_send(oNode As XmlNode, bIsTest As Boolean) As String
        If bIsTest Then
            ' Return true if the necessary bits are there to make the request run OK.
            Return "yes"
        Else
            Dim client As System.Net.Mail.SmtpClient
            Try
                client = NewSMTPClientObject(oNode)
            Catch ex As InvalidAttributeException
                Return XML_Error("mail_send", String.Format("Invalid {0} attribute", ex.AttributeName), ex.Message)
            End Try

            Dim mailNode As XmlNode = oNode.SelectSingleNode("mail")
            If mailNode Is Nothing Then
                client.Dispose()
                Return XML_Error("mail_send", "mail element missing")
            End If

            Try
                Using msg As Net.Mail.MailMessage = Net.Mail.MailMessage.FromXML(mailNode)
                    ' If there's no message-id, generate one
                    If Not msg.MessageEx.HasHeader("message-id") Then
                        msg.MessageEx.MessageId = String.Format("{0:yyyyMMddHHmmssfff}.CALVOVIO.{1}@{2}",
                                                                Date.Now,
                                                                Process.GetCurrentProcess.Id,
                                                                msg.MessageEx.From.Host)
                    End If
                    client.Send(msg.BasicMessage)
                End Using
            Catch ex As Exception
                Return XML_Error("mail_send", ex)
            Finally
                client.Dispose()
            End Try

            Return "<result>OK</result>"
        End If
    End Function

    ''' <summary>
    ''' limit is optional, and when it is absent, 0 or negative, every message's headers are
    ''' fetched. Only attribute errors are handled here; POP3 failures reach the generic handler in
    ''' PrepareResponse.
    ''' </summary>
    Public Function mail_fetchheaders(oNode As XmlNode, bIsTest As Boolean) As String
        If bIsTest Then
            ' Return true if the necessary bits are there to make the request run OK.
            Return "yes"
        Else
            Dim strError As String
            Dim limit As Integer
            strError = ParseIntegerAttribute(oNode.Attributes.GetNamedItem("limit"), False, limit)
            If Not String.IsNullOrEmpty(strError) Then
                Return XML_Error("mail_fetchheaders", "Error with limit attribute", strError)
            End If

            Dim ofTotal As Integer
            Dim fetched As New List(Of Net.Mail.MailMessageEx)

            Try
                Using pop3 As Net.Mail.Pop3Client = NewPOP3ClientObject(oNode)
                    If Log_Host Then
                        AddHandler pop3.Trace, AddressOf TraceHost
                    End If
                    pop3.Authenticate()

                    Dim list As List(Of Pop3ListItem) = pop3.List()
                    ofTotal = list.Count
                    For Each item As Pop3ListItem In list
                        ' Top with 0 lines fetches only the headers. If the header fetch reports
                        ' no size, the size from the LIST reply is used instead.
                        Dim headers As Net.Mail.MailMessageEx = pop3.Top(item.MessageId, 0)
                        If headers.Octets = 0 Then headers.Octets = item.Octets
                        fetched.Add(headers)
                        ' For example, limit="2" on a mailbox of five messages returns two header
                        ' sets with total 5.
                        If limit > 0 AndAlso fetched.Count = limit Then
                            ' We've hit the limit set by the client so stop here
                            Exit For
                        End If
                    Next
                    ' QUIT is sent inside the Using block so the session ends properly before the
                    ' client is disposed.
                    pop3.Quit()
                End Using
            Catch ex As InvalidAttributeException
                Return XML_Error("mail_fetchheaders", String.Format("Invalid {0} attribute", ex.AttributeName), ex.Message)
            End Try

            Return MessagesToXML(fetched, ofTotal)
        End If
    End Function

    ''' <summary>
    ''' Finds the message by scanning every listed item and fetching its headers, stopping at the
    ''' first match. It then retrieves the full message and optionally marks it for deletion. If
    ''' nothing matches, it returns a "Not found" error.
    ''' </summary>
    Public Function mail_fetch(oNode As XmlNode, bIsTest As Boolean) As String
        If bIsTest Then
            ' Return true if the necessary bits are there to make the request run OK.
            Return "yes"
        Else
            Dim strError As String
            Dim messageid As String
            strError = ParseStringAttribute(oNode.Attributes.GetNamedItem("messageid"), True, messageid)
            If Not String.IsNullOrEmpty(strError) Then
                Return XML_Error("mail_fetch", "Error with messageid attribute", strError)
            End If
            Dim delete As Boolean = False
            strError = ParseBooleanAttribute(oNode.Attributes.GetNamedItem("delete"), False, delete)
            If Not String.IsNullOrEmpty(strError) Then
                Return XML_Error("mail_fetch", "Error with delete attribute", strError)
            End If

            Dim fetched As MailMessageEx = Nothing

            Try
                Using pop3 As Net.Mail.Pop3Client = NewPOP3ClientObject(oNode)
                    If Log_Host Then
                        AddHandler pop3.Trace, AddressOf TraceHost
                    End If
                    pop3.Authenticate()

                    For Each item As Pop3ListItem In pop3.List()
                        ' The server's Message-ID has its angle brackets removed and is compared
                        ' exactly and case-sensitively, e.g. "<abc@host>" matches
                        ' messageid="abc@host" but not "ABC@host".
                        If Replace(Replace(pop3.Top(item.MessageId, 0).MessageId, "<", ""), ">", "") = messageid Then
                            fetched = pop3.RetrMailMessageEx(item)
                            If fetched.Octets = 0 Then fetched.Octets = item.Octets
                            ' In POP3, DELE only marks the message; the removal is committed by
                            ' the QUIT that follows.
                            If delete Then pop3.Dele(item)
                            Exit For
                        End If
                    Next
                    pop3.Quit()
                End Using
            Catch ex As InvalidAttributeException
                Return XML_Error("mail_fetch", String.Format("Invalid {0} attribute", ex.AttributeName), ex.Message)
            End Try

            If fetched Is Nothing Then
                Return XML_Error("mail_fetch", "Not found", "Message is not in the mailbox")
            End If

            Return MessageToXML(fetched)
        End If
    End Function

    ''' <summary>
    ''' Uses the same header scan and matching as mail_fetch but only marks the first match for
    ''' deletion. ok records whether any message matched, so that an unmatched id is reported as
    ''' "Not found".
    ''' </summary>
    Public Function mail_delete(oNode As XmlNode, bIsTest As Boolean) As String
        If bIsTest Then
            ' Return true if the necessary bits are there to make the request run OK.
            Return "yes"
        Else
            Dim strError As String
            Dim messageid As String
            strError = ParseStringAttribute(oNode.Attributes.GetNamedItem("messageid"), True, messageid)
            If Not String.IsNullOrEmpty(strError) Then
                Return XML_Error("mail_delete", "Error with messageid attribute", strError)
            End If

            Dim ok As Boolean = False

            Try
                Using pop3 As Net.Mail.Pop3Client = NewPOP3ClientObject(oNode)
                    If Log_Host Then
                        AddHandler pop3.Trace, AddressOf TraceHost
                    End If
                    pop3.Authenticate()

                    For Each item As Pop3ListItem In pop3.List()
                        If Replace(Replace(pop3.Top(item.MessageId, 0).MessageId, "<", ""), ">", "") = messageid Then
                            pop3.Dele(item)
                            ok = True
                            Exit For
                        End If
                    Next
                    pop3.Quit()
                End Using
            Catch ex As InvalidAttributeException
                Return XML_Error("mail_delete", String.Format("Invalid {0} attribute", ex.AttributeName), ex.Message)
            End Try

            If Not ok Then
                Return XML_Error("mail_delete", "Not found", "Message is not in the mailbox")
            End If

            Return "<result>OK</result>"
        End If
    End Function

End Class

End Namespace
