' Wraps a MailMessageEx and converts it to and from an XML "mail" element. ToXML writes a header
' section (id, addresses, subject, delivery date, priority, routing) and a content section
' (content type, the body as base64 bytes in its encoding, and each attachment as base64 CDATA).
' FromXML builds a new instance from such an element and reports each malformed part as a
' FormatException naming that element. The private helpers on each side pair up by element shape,
' so addresses, attachments and body encodings written by ToXML are read back by FromXML.
' BasicMessage copies the wrapped message into a plain System.Net.Mail.MailMessage, and Dispose
' passes disposal on to the wrapped message.
Imports System.IO
Imports System.Xml

Namespace calvovio.library

    Public Class MailMessage : Implements IDisposable

#Region "Properties"
        ' ---------------------------------------------------------------------
        Private _msgEx As Net.Mail.MailMessageEx

        ''' <summary>
        ''' Builds a new System.Net.Mail.MailMessage on every read by copying the addresses,
        ''' subject, priority, encodings, headers, body and attachments from the wrapped message.
        ''' </summary>
        Public ReadOnly Property BasicMessage As Net.Mail.MailMessage
            Get
                Dim eml As New Net.Mail.MailMessage

                eml.From = _msgEx.From

                For Each addr As Net.Mail.MailAddress In _msgEx.To
                    eml.To.Add(addr)
                Next

                For Each addr As Net.Mail.MailAddress In _msgEx.CC
                    eml.CC.Add(addr)
                Next

                eml.Subject = _msgEx.Subject
                eml.SubjectEncoding = _msgEx.SubjectEncoding
                eml.Priority = _msgEx.Priority
                eml.BodyEncoding = _msgEx.BodyEncoding
                eml.DeliveryNotificationOptions = _msgEx.DeliveryNotificationOptions
                eml.ReplyTo = _msgEx.ReplyTo

                ' Headers are cleared first so the result carries exactly the wrapped message's
                ' keys; assigning Item replaces any value already stored under that key rather
                ' than adding a second one.
                eml.Headers.Clear()

                For Each key As String In _msgEx.Headers.Keys
                    eml.Headers.Item(key) = _msgEx.Headers.Item(key)
                Next

                eml.Body = _msgEx.Body

                ' The Attachment objects are shared, not copied, so both messages hold the same
                ' streams; System.Net.Mail.MailMessage.Dispose disposes its attachments, so
                ' disposing the returned message also closes streams the wrapper still uses.
                For Each atta As Net.Mail.Attachment In _msgEx.Attachments
                    eml.Attachments.Add(atta)
                Next

                Return eml

            End Get
        End Property

        Public Property MessageEx() As Net.Mail.MailMessageEx
            Get
                Return _msgEx
            End Get
            Set(ByVal value As Net.Mail.MailMessageEx)
                _msgEx = value
            End Set
        End Property


        ''' <summary>
        ''' Rejects Nothing so that every later member can dereference _msgEx without a check.
        ''' </summary>
        Public Sub New(ByVal MsgEx As Net.Mail.MailMessageEx)
            If MsgEx Is Nothing Then
                Throw New ArgumentNullException("MsgEx")
            Else
                _msgEx = MsgEx
            End If

        End Sub

        ''' <summary>
        ''' Starts from an empty MailMessageEx; FromXML uses this constructor and then fills in the
        ''' fields.
        ''' </summary>
        Public Sub New()
            _msgEx = New Net.Mail.MailMessageEx
        End Sub

        ' ---------------------------------------------------------------------
#End Region


#Region "MailToXML"
        ' ---------------------------------------------------------------------

        ''' <summary>
        ''' Write mail address
        ''' </summary>
        ''' <param name="writer"></param>
        ''' <param name="elementName"></param>
        ''' <param name="address"></param>
        ''' <remarks></remarks>
        Private Sub MailAddressToXML(ByVal writer As XmlWriter, ByVal elementName As String, ByVal address As Net.Mail.MailAddress)
            With writer
                .WriteStartElement(elementName)
                If address IsNot Nothing Then
                    .WriteElementString("user", address.DisplayName)
                    .WriteElementString("address", LCase(address.Address))
                End If
                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Prepare attachment header
        ''' </summary>
        ''' <param name="writer"></param>
        ''' <param name="elementName"></param>
        ''' <param name="disposition"></param>
        ''' <remarks></remarks>
        Private Sub DispositionToXML(ByVal writer As XmlWriter, ByVal elementName As String, ByVal disposition As System.Net.Mime.ContentDisposition)
            ' Writes type, filename and size children, or an empty element when disposition is
            ' Nothing; Size is a Long that is written through an implicit string conversion.
            With writer
                .WriteStartElement(elementName)
                If disposition IsNot Nothing Then
                    .WriteElementString("type", disposition.DispositionType)
                    .WriteElementString("filename", disposition.FileName)
                    .WriteElementString("size", disposition.Size)
                End If
                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Prepare attachment
        ''' </summary>
        ''' <param name="writer"></param>
        ''' <param name="attachment"></param>
        ''' <remarks></remarks>
        Private Sub AttachmentToXML(ByVal writer As XmlWriter, ByVal attachment As Net.Mail.Attachment)
            With writer
                .WriteStartElement("attachment")
                ' ContentId and Name may be Nothing; WriteElementString then writes an empty
                ' element.
                .WriteElementString("id", attachment.ContentId)
                .WriteElementString("type", attachment.ContentType.ToString)
                .WriteElementString("name", attachment.Name)
                .WriteStartElement("base64")
                ' The content stream must be a MemoryStream, as XMLToAttachment creates; any other
                ' stream type fails the CType cast. ToArray returns the whole buffer regardless of
                ' the stream's position.
                .WriteCData(Convert.ToBase64String(CType(attachment.ContentStream, MemoryStream).ToArray()))
                .WriteEndElement()
                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Writes into a StringBuilder with no XML declaration so the text can be embedded in a
        ''' larger document; Close flushes the writer, and reading str before that could miss
        ''' buffered output.
        ''' </summary>
        Public Function ToXML() As String

            Dim str As New Text.StringBuilder
            Dim objWriterSettings As New Xml.XmlWriterSettings
            objWriterSettings.OmitXmlDeclaration = True
            Dim xml As Xml.XmlWriter = System.Xml.XmlWriter.Create(str, objWriterSettings)

            ToXML(xml)

            xml.Close()

            Return str.ToString()

        End Function

        Public Sub ToXML(ByVal writer As XmlWriter)

            Dim msgID As String
            ' The overload that takes a writer leaves opening and closing the writer to the caller
            ' and writes only the mail element.
            If writer Is Nothing Then
                Throw New ArgumentNullException("writer")
            End If

            msgID = _msgEx.MessageId
            ' Angle brackets are stripped, so "<abc@host>" is written as "abc@host", and FromXML
            ' stores the id without them.
            msgID = Replace(msgID, "<", "")
            msgID = Replace(msgID, ">", "")

            With writer

                .WriteStartElement("mail")

                ' Write header
                .WriteStartElement("header")
                .WriteElementString("id", msgID)
                MailAddressToXML(writer, "from", _msgEx.From)
                .WriteStartElement("to_list")
                For Each addr As Net.Mail.MailAddress In _msgEx.To
                    MailAddressToXML(writer, "to", addr)
                Next
                .WriteEndElement()
                .WriteStartElement("cc_list")
                For Each addr As Net.Mail.MailAddress In _msgEx.CC
                    MailAddressToXML(writer, "cc", addr)
                Next
                .WriteEndElement()
                .WriteStartElement("subject")
                ' An empty encoding element stands for "no encoding", and FromXML skips empty
                ' subject encodings.
                If _msgEx.SubjectEncoding Is Nothing Then
                    .WriteStartElement("encoding")
                    .WriteEndElement()
                Else
                    .WriteElementString("encoding", _msgEx.SubjectEncoding.WebName)
                End If
                .WriteElementString("data", CleanText(_msgEx.Subject))
                .WriteEndElement()
                Dim dat As Date

                ' DeliveryDate is read inside a Try; on any exception Nothing gives the Date
                ' default, which is written as "0001-01-01 00:00:00".
                Try
                    dat = _msgEx.DeliveryDate
                Catch ex As Exception
                    dat = Nothing
                End Try
                .WriteElementString("delivery_dtg", dat.ToString("yyyy-MM-dd HH:mm:ss"))

                ' The enum name, such as "High", is written; FromXML parses it back
                ' case-insensitively.
                .WriteElementString("priority", _msgEx.Priority.ToString)
                .WriteElementString("size", _msgEx.Octets)
                ' Flag combinations are written as comma lists such as "OnSuccess, OnFailure",
                ' which Enum.Parse in FromXML accepts.
                .WriteElementString("delivery_notification", _msgEx.DeliveryNotificationOptions.ToString)
                .WriteElementString("mime_version", _msgEx.MimeVersion)
                MailAddressToXML(writer, "reply_to", _msgEx.ReplyTo)
                .WriteElementString("reply_messageid", _msgEx.ReplyToMessageId)
                .WriteStartElement("routing")
                ' Routing text goes into CDATA so that markup characters in it need no escaping.
                .WriteCData(_msgEx.Routing)
                .WriteEndElement()
                .WriteEndElement()

                ' Write content
                .WriteStartElement("content")
                ' When ContentType is Nothing, an empty type element keeps the element layout the
                ' same.
                If _msgEx.ContentType Is Nothing Then
                    .WriteStartElement("type")
                    .WriteEndElement()
                Else
                    .WriteElementString("type", _msgEx.ContentType.ToString)
                End If

                ' Write content/body (the encoded style must match the content type)
                .WriteStartElement("body")
                ' FromXML sets IsBodyHtml only when this text is exactly "text/html".
                .WriteElementString("type", IIf(_msgEx.IsBodyHtml = True, "text/html", "text/plain"))
                ' With no body encoding, the body is stored as UTF-16 bytes under an empty
                ' encoding element; FromXML maps an empty encoding to Encoding.Unicode, so the
                ' same bytes decode back.
                If _msgEx.BodyEncoding Is Nothing Then
                    .WriteStartElement("encoding")
                    .WriteEndElement()
                    .WriteStartElement("base64")
                    .WriteCData(Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(CleanText(_msgEx.Body))))
                    .WriteEndElement()
                Else
                    ' WebName, for example "utf-8", is a name that Encoding.GetEncoding accepts
                    ' when FromXML reads it back.
                    .WriteElementString("encoding", _msgEx.BodyEncoding.WebName)
                    .WriteStartElement("base64")
                    .WriteCData(Convert.ToBase64String(_msgEx.BodyEncoding.GetBytes(CleanText(_msgEx.Body))))
                    .WriteEndElement()
                End If
                .WriteEndElement()

                ' Write content/attachment_list
                ' The attachments may not contain a name or a extension, as long 
                ' as the content/type does.
                .WriteStartElement("attachment_list")
                ' Each attachment's ContentStream must be a MemoryStream (see AttachmentToXML), or
                ' writing fails partway through the document.
                For Each atta As Net.Mail.Attachment In _msgEx.Attachments
                    AttachmentToXML(writer, atta)
                Next
                .WriteEndElement()

                ' Write end of content
                .WriteEndElement()
                ' Write end of mail
                .WriteEndElement()

            End With

        End Sub

        ' ---------------------------------------------------------------------
#End Region


#Region "MailFromXML"
        ' ---------------------------------------------------------------------

        ''' <summary>
        ''' Read mail address
        ''' </summary>
        ''' <param name="node"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function XMLToMailAddress(ByVal node As XmlNode) As Net.Mail.MailAddress
            ' Nothing maps to Nothing so that optional elements can be passed straight in; a
            ' present element must hold a non-empty address.
            If node Is Nothing Then
                Return Nothing
            Else
                Dim user As XmlNode = node.SelectSingleNode("user")
                Dim addr As XmlNode = node.SelectSingleNode("address")
                If addr Is Nothing Then
                    Throw New FormatException("address is missing")
                End If
                ' The MailAddress constructor also throws FormatException for a malformed address,
                ' and the callers wrap it with the element path.
                If String.IsNullOrEmpty(addr.InnerText) Then
                    Throw New FormatException("value required for address")
                End If
                ' Without a user element the address gets no display name; an empty user element
                ' gives an empty display name.
                If user Is Nothing Then
                    Return New Net.Mail.MailAddress(addr.InnerText)
                Else
                    Return New Net.Mail.MailAddress(addr.InnerText, user.InnerText)
                End If
            End If
        End Function

        ''' <summary>
        ''' Read attachment
        ''' </summary>
        ''' <param name="node"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function XMLToAttachment(ByVal node As XmlNode) As Net.Mail.Attachment
            If node Is Nothing Then
                Return Nothing
            Else
                Dim mediatype As System.Net.Mime.ContentType
                Dim attachment As Net.Mail.Attachment
                Dim rawAttachment() As Byte

                ' The type is required because both the media type and the fallback file name
                ' depend on it.
                If node.SelectSingleNode("type") Is Nothing Then
                    Throw New FormatException("type is missing")
                End If
                ' ContentType throws ArgumentException on empty text and FormatException on
                ' unparseable text; both become FormatException so FromXML can wrap them
                ' uniformly.
                Try
                    mediatype = New System.Net.Mime.ContentType(node.SelectSingleNode("type").InnerText)
                Catch ex As ArgumentException
                    Throw New FormatException("type is empty", ex)
                Catch ex As FormatException
                    Throw New FormatException("type is invalid", ex)
                End Try
                ' A type such as "application/pdf" with no name parameter takes its name from the
                ' name element, or Nothing when that element is absent.
                If String.IsNullOrEmpty(mediatype.Name) Then
                    mediatype.Name = IfNodeIsNull(node.SelectSingleNode("name"), Nothing)
                End If
                If node.SelectSingleNode("base64") Is Nothing Then
                    Throw New FormatException("base64 content is missing")
                End If
                Try
                    rawAttachment = Convert.FromBase64String(node.SelectSingleNode("base64").InnerText)
                Catch ex As FormatException
                    Throw New FormatException("base64 content is invalid", ex)
                End Try

                ' The bytes are wrapped in a MemoryStream, which is the stream type
                ' AttachmentToXML casts back to.
                attachment = New Net.Mail.Attachment(New MemoryStream(rawAttachment), mediatype)
                ' The disposition size is the decoded byte count and the file name repeats the
                ' content type name, so an attachment without a name gets no file name.
                attachment.ContentDisposition.Size = rawAttachment.Length
                attachment.ContentDisposition.FileName = attachment.ContentType.Name

                Return attachment

            End If
        End Function

        ''' <summary>
        ''' Check if node is null
        ''' </summary>
        ''' <param name="node"></param>
        ''' <param name="valueIfNull"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function IfNodeIsNull(ByVal node As XmlNode, Optional ByVal valueIfNull As Object = Nothing) As Object
            ' Returns the node's text, or valueIfNull (Nothing by default) when the node is
            ' absent; callers compare against Nothing to tell a missing element from an empty one.
            If node Is Nothing Then
                Return valueIfNull
            Else
                Return node.InnerText
            End If
        End Function

        ''' <summary>
        ''' Read mail
        ''' </summary>
        ''' <param name="mailNode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function FromXML(ByVal mailNode As XmlNode) As MailMessage

            ' Accepts only an element named "mail"; required parts are checked in document order,
            ' so the first missing or invalid one stops the read.
            If mailNode Is Nothing Then
                Throw New ArgumentNullException("node")
            End If
            If mailNode.NodeType <> XmlNodeType.Element OrElse mailNode.Name <> "mail" Then
                Throw New ArgumentException("Expected XML element called ""mail""", "node")
            End If

            Dim res As New MailMessage

#Region "Header"
            ' A from element is required, unlike reply_to, which may be absent.
            If mailNode.SelectSingleNode("header/from") Is Nothing Then
                Throw New FormatException("header/from is missing")
            End If
            Try
                res._msgEx.From = XMLToMailAddress(mailNode.SelectSingleNode("header/from"))
            Catch ex As FormatException
                Throw New FormatException("Invalid header/from element", ex)
            End Try

            ' Each to element must parse; one bad recipient fails the whole message.
            For Each rcp As XmlNode In mailNode.SelectNodes("header/to_list/to")
                Try
                    res._msgEx.To.Add(XMLToMailAddress(rcp))
                Catch ex As FormatException
                    Throw New FormatException("Invalid header/to_list/to element", ex)
                End Try
            Next
            ' A to_list that is missing or empty is rejected.
            If res._msgEx.To.Count = 0 Then
                Throw New FormatException("At least one recipient is required in header/to_list")
            End If

            For Each rcp As XmlNode In mailNode.SelectNodes("header/cc_list/cc")
                Try
                    res._msgEx.CC.Add(XMLToMailAddress(rcp))
                Catch ex As FormatException
                    Throw New FormatException("Invalid header/cc_list/cc element", ex)
                End Try
            Next

            ' A missing subject/data element leaves Subject as Nothing.
            res._msgEx.Subject = IfNodeIsNull(mailNode.SelectSingleNode("header/subject/data"))
            ' An empty encoding element, as ToXML writes for Nothing, leaves the default subject
            ' encoding in place.
            If Not String.IsNullOrEmpty(CStr(IfNodeIsNull(mailNode.SelectSingleNode("header/subject/encoding")))) Then
                Try
                    res._msgEx.SubjectEncoding = System.Text.Encoding.GetEncoding(mailNode.SelectSingleNode("header/subject/encoding").InnerText)
                Catch ex As ArgumentException
                    Throw New FormatException("header/subject/encoding is invalid", ex)
                End Try
            End If
            ' The id is stored as written, without the angle brackets that ToXML removes.
            res._msgEx.MessageId = IfNodeIsNull(mailNode.SelectSingleNode("header/id"))
            Dim priority As String = IfNodeIsNull(mailNode.SelectSingleNode("header/priority"))
            ' A missing priority element leaves the default priority; an empty or unknown name
            ' fails in Enum.Parse and is reported as FormatException.
            If priority IsNot Nothing Then
                Try
                    res._msgEx.Priority = CType(System.Enum.Parse(GetType(Net.Mail.MailPriority), priority, True), Net.Mail.MailPriority)
                Catch ex As Exception
                    Throw New FormatException("header/priority is invalid", ex)
                End Try
            End If
            Dim notification As String = IfNodeIsNull(mailNode.SelectSingleNode("header/delivery_notification"))
            ' A missing element leaves the default options; names are matched case-insensitively,
            ' and comma lists combine flags.
            If notification IsNot Nothing Then
                Try
                    res._msgEx.DeliveryNotificationOptions = CType(System.Enum.Parse(GetType(Net.Mail.DeliveryNotificationOptions), notification, True), Net.Mail.DeliveryNotificationOptions)
                Catch ex As Exception
                    Throw New FormatException("header/delivery_notification is invalid", ex)
                End Try
            End If
            ' mime_version is stored as a raw header value rather than in a property.
            If mailNode.SelectSingleNode("header/mime_version") IsNot Nothing Then res._msgEx.Headers.Item("mime-version") = mailNode.SelectSingleNode("header/mime_version").InnerText
            Try
                ' reply_to is optional, and an element without an address is read as no address.
                res._msgEx.ReplyTo = XMLToMailAddress(mailNode.SelectSingleNode("header/reply_to[address]"))
            Catch ex As FormatException
                Throw New FormatException("Invalid header/reply_to element", ex)
            End Try
            ' reply_messageid becomes the in-reply-to header.
            If mailNode.SelectSingleNode("header/reply_messageid") IsNot Nothing Then res._msgEx.Headers.Item("in-reply-to") = mailNode.SelectSingleNode("header/reply_messageid").InnerText
#End Region

#Region "Content"
            ' This implementation reads content/type, content/description, content/body
            ' and content/attachment_list

            If mailNode.SelectSingleNode("content/description") IsNot Nothing Then res._msgEx.Headers.Item("content-description") = mailNode.SelectSingleNode("content/description").InnerText
            ' The content type is stored as raw header text without being parsed.
            If mailNode.SelectSingleNode("content/type") IsNot Nothing Then res._msgEx.Headers.Item("content-type") = mailNode.SelectSingleNode("content/type").InnerText

            ' An absent encoding element selects UTF-7 and an empty one selects UTF-16; a name that
            ' is present but unknown is an error.
            If mailNode.SelectSingleNode("content/body/encoding") Is Nothing Then
                res._msgEx.BodyEncoding = System.Text.Encoding.UTF7
            ElseIf mailNode.SelectSingleNode("content/body/encoding").InnerText = "" Then
                res._msgEx.BodyEncoding = System.Text.Encoding.Unicode
            Else
                Try
                    res._msgEx.BodyEncoding = System.Text.Encoding.GetEncoding(mailNode.SelectSingleNode("content/body/encoding").InnerText)
                Catch ex As ArgumentException
                    Throw New FormatException("content/body/encoding is invalid", ex)
                End Try
            End If

            ' A missing type element compares as "" and gives a plain-text body.
            res._msgEx.IsBodyHtml = (CStr(IfNodeIsNull(mailNode.SelectSingleNode("content/body/type"), "")) = "text/html")

            Dim msgBody As String = IfNodeIsNull(mailNode.SelectSingleNode("content/body/base64"))
            ' A missing or empty base64 element leaves Body unset.
            If Not String.IsNullOrEmpty(msgBody) Then
                Dim rawBody() As Byte
                Try
                    rawBody = Convert.FromBase64String(msgBody)
                Catch ex As FormatException
                    Throw New FormatException("content/body/base64 is invalid", ex)
                End Try
                ' The bytes are decoded with the BodyEncoding chosen above, so base64 written by
                ' ToXML under an empty encoding decodes as UTF-16.
                res._msgEx.Body = res._msgEx.BodyEncoding.GetString(rawBody)
            End If

            ' Content/attachment_list
            For Each atta As XmlNode In mailNode.SelectNodes("content/attachment_list/attachment")
                Try
                    ' XMLToAttachment's FormatException is wrapped, so the inner exception tells
                    ' which child (type or base64) failed.
                    res._msgEx.Attachments.Add(XMLToAttachment(atta))
                Catch ex As FormatException
                    Throw New FormatException("Invalid content/attachment_list/attachment element", ex)
                End Try
            Next
#End Region

            Return res
        End Function

        ' ---------------------------------------------------------------------
#End Region


#Region "Dispose"
        ' ---------------------------------------------------------------------

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Only the first call with disposing True disposes the wrapped message; later calls
            ' change nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    _msgEx.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' Disposes the wrapped message and skips finalization for this instance.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ' ---------------------------------------------------------------------
#End Region

    End Class

End Namespace
