Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Xml.XPath
Imports wiggly.lib
Namespace configuration
    ''' <summary>
    ''' Base class for settings objects that are read from and written to XML through an
    ''' XPathNavigator. A derived class must implement IPersistableSettings, because Load casts Me
    ''' to it and hands over the located root element. Derived members then call the Fetch and Put
    ''' helpers below with element names relative to that navigator.
    ''' </summary>
    Friend MustInherit Class abstract_settings

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Parses an XML string and loads this object from it. The document must hold a top-level
        ''' element named exactly like the runtime class, for example &lt;attach_settings&gt; for an
        ''' attach_settings instance, so renaming a derived class makes older XML fail with the
        ''' "element missing" exception. Both Nothing and an empty string raise
        ''' ArgumentNullException.
        ''' </summary>
        Public Sub Load(s As String)
            If String.IsNullOrEmpty(s) Then
                Throw New ArgumentNullException("s")
            End If
            Using reader = New StringReader(s)
                Dim xpDoc = New XPathDocument(DirectCast(reader, TextReader))
                Dim xpNav = xpDoc.CreateNavigator()
                ' Selecting the bare type name from the document root matches only a top-level
                ' element of that name; a nested element with the same name is not found.
                xpNav = xpNav.SelectSingleNode(Me.GetType().Name)
                If xpNav Is Nothing Then
                    Throw New Exception(String.Format("<{0}> element missing", Me.GetType().Name))
                End If
                ' Throws InvalidCastException if the derived class does not implement
                ' IPersistableSettings.
                DirectCast(Me, IPersistableSettings).Load(xpNav)
            End Using
        End Sub

        ''' <summary>
        ''' Required-value form: an absent element raises SettingMissingException, and text that
        ''' Boolean.TryParse rejects raises SettingFormatException. "True", "false" and " TRUE "
        ''' parse, while "1" and "yes" do not.
        ''' </summary>
        Protected Function FetchBoolean(nav As XPathNavigator, xpath As String) As Boolean
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                Throw New SettingMissingException(DirectCast(Me, abstract_settings_file), xpath)
            End If
            Dim result As Boolean
            If Not Boolean.TryParse(node.Value, result) Then
                Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
            End If
            Return result
        End Function

        ''' <summary>
        ''' The defaulted forms fall back to the default only when the element is absent. An element
        ''' that exists but holds text that will not parse, an empty element included, still raises
        ''' SettingFormatException.
        ''' </summary>
        Protected Function FetchBoolean(nav As XPathNavigator, xpath As String, [default] As Boolean) As Boolean
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As Boolean
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                result = [default]
            Else
                Dim parsed As Boolean
                If Not Boolean.TryParse(node.Value, parsed) Then
                    Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
                End If
                result = parsed
            End If
            Return result
        End Function

        ''' <summary>
        ''' Byte.TryParse accepts only 0 to 255, so "256" or "-1" raises SettingFormatException
        ''' instead of wrapping around.
        ''' </summary>
        Protected Function FetchByte(nav As XPathNavigator, xpath As String) As Byte
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                Throw New SettingMissingException(DirectCast(Me, abstract_settings_file), xpath)
            End If
            Dim result As Byte
            If Not Byte.TryParse(node.Value, result) Then
                Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
            End If
            Return result
        End Function

        ''' <summary>
        ''' The range rule is the same as in the required form: "300" in an existing element is a
        ''' format error, not a reason to use the default.
        ''' </summary>
        Protected Function FetchByte(nav As XPathNavigator, xpath As String, [default] As Byte) As Byte
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As Byte
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                result = [default]
            Else
                Dim parsed As Byte
                If Not Byte.TryParse(node.Value, parsed) Then
                    Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
                End If
                result = parsed
            End If
            Return result
        End Function

        ''' <summary>
        ''' Reads the text through the defaulted FetchString with Nothing as the default, so Nothing
        ''' here means the element is absent and the caller's default applies. An empty element
        ''' still goes to HexString. Only a FormatException from HexString is rewrapped as
        ''' SettingFormatException, which carries the raw text.
        ''' </summary>
        Protected Function FetchBytes(nav As XPathNavigator, xpath As String, [default] As Byte()) As Byte()
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As Byte()
            Dim text As String = FetchString(nav, xpath, Nothing)
            If text Is Nothing Then
                result = [default]
            Else
                Try
                    result = New HexString(text).Value
                Catch ex As FormatException
                    Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, text)
                End Try
            End If
            Return result
        End Function

        ''' <summary>
        ''' An absent element raises SettingMissingException from FetchString before any conversion
        ''' is attempted.
        ''' </summary>
        Protected Function FetchBytes(nav As XPathNavigator, xpath As String) As Byte()
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As Byte()
            Dim text As String = FetchString(nav, xpath)
            Try
                result = New HexString(text).Value
            Catch ex As FormatException
                Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, text)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Accepts only the round-trip "o" pattern that the DateTime Put overload writes. Text in
        ''' any other layout, such as a locale-formatted date, raises SettingFormatException.
        ''' </summary>
        Protected Function FetchDateTime(nav As XPathNavigator, xpath As String) As DateTime
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                Throw New SettingMissingException(DirectCast(Me, abstract_settings_file), xpath)
            End If
            Try
                Return DateTime.ParseExact(node.Value, "o", CultureInfo.InvariantCulture)
            Catch ex As FormatException
                Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
            End Try
        End Function

        ''' <summary>
        ''' An existing element is held to the same "o" pattern; only an absent one yields the
        ''' default.
        ''' </summary>
        Protected Function FetchDateTime(nav As XPathNavigator, xpath As String, [default] As DateTime) As DateTime
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As DateTime
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                result = [default]
            Else
                Dim parsed As DateTime
                Try
                    parsed = DateTime.ParseExact(node.Value, "o", CultureInfo.InvariantCulture)
                Catch ex As FormatException
                    Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
                End Try
                result = parsed
            End If
            Return result
        End Function

        ''' <summary>
        ''' Enum.Parse here is case-sensitive. It accepts a member name, a comma-separated list of
        ''' names, or a numeric string, and a number with no defined member still parses. Any
        ''' exception from the parse, including one caused by an enumType that is not an enum,
        ''' becomes SettingFormatException.
        ''' </summary>
        Protected Function FetchEnum(nav As XPathNavigator, xpath As String, enumType As Type) As [Enum]
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As [Enum]
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                Throw New SettingMissingException(DirectCast(Me, abstract_settings_file), xpath)
            End If
            Try
                result = DirectCast([Enum].Parse(enumType, node.Value), [Enum])
            Catch ex As Exception
                Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Returns the boxed [Enum], so the caller casts it back to the specific enum type; the
        ''' default should be of enumType as well.
        ''' </summary>
        Protected Function FetchEnum(nav As XPathNavigator, xpath As String, enumType As Type, [default] As [Enum]) As [Enum]
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As [Enum]
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                result = [default]
            Else
                Try
                    result = DirectCast([Enum].Parse(enumType, node.Value), [Enum])
                Catch ex As Exception
                    Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
                End Try
            End If
            Return result
        End Function

        ''' <summary>
        ''' Integer.TryParse uses the current culture with the integer style. Surrounding whitespace
        ''' and a leading sign are allowed, but "1,000", "1.5" or a value beyond the Int32 range
        ''' raises SettingFormatException.
        ''' </summary>
        Protected Function FetchInt(nav As XPathNavigator, xpath As String) As Integer
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                Throw New SettingMissingException(DirectCast(Me, abstract_settings_file), xpath)
            End If
            Dim result As Integer
            If Not Integer.TryParse(node.Value, result) Then
                Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
            End If
            Return result
        End Function

        Protected Function FetchInt(nav As XPathNavigator, xpath As String, [default] As Integer) As Integer
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As Integer
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                result = [default]
            Else
                Dim parsed As Integer
                If Not Integer.TryParse(node.Value, parsed) Then
                    Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
                End If
                result = parsed
            End If
            Return result
        End Function

        ''' <summary>
        ''' For an element, node.Value is the concatenated text of all its descendants, and an empty
        ''' element gives "" rather than a missing-setting error.
        ''' </summary>
        Protected Function FetchString(nav As XPathNavigator, xpath As String) As String
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                Throw New SettingMissingException(DirectCast(Me, abstract_settings_file), xpath)
            End If
            Return node.Value
        End Function

        ''' <summary>
        ''' The default is returned only when the element is absent, while an empty element gives
        ''' "". Passing Nothing as the default lets a caller such as FetchBytes detect absence.
        ''' </summary>
        Protected Function FetchString(nav As XPathNavigator, xpath As String, [default] As String) As String
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As String
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                result = [default]
            Else
                result = node.Value
            End If
            Return result
        End Function

        ''' <summary>
        ''' Reads entries stored as items named xpath inside an element named xpath &amp; "_list".
        ''' The default is used only when that list element is absent; an existing but empty list
        ''' yields an empty dictionary. StringDictionary keys are case-insensitive, so entries "A=1"
        ''' and "a=2" collide and Add throws ArgumentException.
        ''' </summary>
        Protected Function FetchStringDictionary(nav As XPathNavigator, xpath As String, [default] As StringDictionary) As StringDictionary
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As StringDictionary
            Dim listName As String = xpath & "_list"
            If nav.SelectSingleNode(listName) Is Nothing Then
                result = [default]
            Else
                Dim items As Object() = FetchList(nav, xpath, listName, GetType(String))
                Dim dict As New StringDictionary()
                For Each item As Object In items
                    Dim entry As String = CStr(item)
                    ' Splits at the first "=" only when it is past position 0. For example,
                    ' "a=b=c" gives key "a" with value "b=c", "flag" gives key "flag" with value
                    ' Nothing, and "=x" keeps "=x" as its whole key.
                    Dim pos As Integer = entry.IndexOf("=")
                    Dim key As String, entryValue As String
                    If pos > 0 Then
                        key = entry.Substring(0, pos)
                        entryValue = entry.Substring(pos + 1)
                    Else
                        key = entry
                        entryValue = Nothing
                    End If
                    dict.Add(key, entryValue)
                Next
                result = dict
            End If
            Return result
        End Function

        ''' <summary>
        ''' TimeSpan.TryParse takes forms such as "1:30:00" or "2.00:00:00", which covers the text
        ''' the TimeSpan Put overload writes. A bare number like "90" parses as 90 days.
        ''' </summary>
        Protected Function FetchTimespan(nav As XPathNavigator, xpath As String) As TimeSpan
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                Throw New SettingMissingException(DirectCast(Me, abstract_settings_file), xpath)
            End If
            Dim result As TimeSpan
            If Not TimeSpan.TryParse(node.Value, result) Then
                Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
            End If
            Return result
        End Function

        Protected Function FetchTimespan(nav As XPathNavigator, xpath As String, [default] As TimeSpan) As TimeSpan
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As TimeSpan
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                result = [default]
            Else
                Dim parsed As TimeSpan
                If Not TimeSpan.TryParse(node.Value, parsed) Then
                    Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
                End If
                result = parsed
            End If
            Return result
        End Function

        ''' <summary>
        ''' UShort.TryParse limits the value to 0..65535, so "-1" or "70000" raises
        ''' SettingFormatException.
        ''' </summary>
        Protected Function FetchUInt16(nav As XPathNavigator, xpath As String) As UShort
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                Throw New SettingMissingException(DirectCast(Me, abstract_settings_file), xpath)
            End If
            Dim result As UShort
            If Not UShort.TryParse(node.Value, result) Then
                Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
            End If
            Return result
        End Function

        ''' <summary>
        ''' The default arrives as an Integer and is narrowed with CUShort. A default below 0 or
        ''' above 65535 therefore throws OverflowException when the element is absent.
        ''' </summary>
        Protected Function FetchUInt16(nav As XPathNavigator, xpath As String, [default] As Integer) As UShort
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As UShort
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing Then
                result = CUShort([default])
            Else
                Dim parsed As UShort
                If Not UShort.TryParse(node.Value, parsed) Then
                    Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), xpath, node.Value)
                End If
                result = parsed
            End If
            Return result
        End Function

        ''' <summary>
        ''' Unlike the other typed readers, this one treats an empty element as missing. The text
        ''' goes through the TypeConverter registered for WindowPlacement, and exceptions from that
        ''' converter are not wrapped.
        ''' </summary>
        Protected Function FetchWindowState(nav As XPathNavigator, xpath As String) As WindowPlacement
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing OrElse String.IsNullOrEmpty(node.Value) Then
                Throw New SettingMissingException(DirectCast(Me, abstract_settings_file), xpath)
            End If
            Return DirectCast(TypeDescriptor.GetConverter(GetType(WindowPlacement)).ConvertFromString(node.Value), WindowPlacement)
        End Function

        ''' <summary>
        ''' Both an absent element and an empty one fall back to the default.
        ''' </summary>
        Protected Function FetchWindowState(nav As XPathNavigator, xpath As String, [default] As WindowPlacement) As WindowPlacement
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            Dim result As WindowPlacement
            Dim node As XPathNavigator = nav.SelectSingleNode(xpath)
            If node Is Nothing OrElse String.IsNullOrEmpty(node.Value) Then
                result = [default]
            Else
                result = DirectCast(TypeDescriptor.GetConverter(GetType(WindowPlacement)).ConvertFromString(node.Value), WindowPlacement)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Stores the bytes as HexString text, which FetchBytes reads back; the element handling is
        ''' left to the string overload.
        ''' </summary>
        Protected Sub Put(nav As XPathNavigator, elementName As String, value As Byte())
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If String.IsNullOrEmpty(elementName) Then
                Throw New ArgumentNullException("elementName")
            End If
            Dim hex As New HexString(value)
            Put(nav, elementName, hex.ToString())
        End Sub

        ''' <summary>
        ''' The "o" round-trip text keeps full tick precision and is the only layout FetchDateTime
        ''' accepts.
        ''' </summary>
        Protected Sub Put(nav As XPathNavigator, elementName As String, value As DateTime)
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If String.IsNullOrEmpty(elementName) Then
                Throw New ArgumentNullException("elementName")
            End If
            Put(nav, elementName, value.ToString("o"))
        End Sub

        ''' <summary>
        ''' Enum.ToString writes the member name, comma-joined names for a combination of flags, or
        ''' the number when no name matches; FetchEnum parses all three forms.
        ''' </summary>
        Protected Sub Put(nav As XPathNavigator, elementName As String, value As [Enum])
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If String.IsNullOrEmpty(elementName) Then
                Throw New ArgumentNullException("elementName")
            End If
            Put(nav, elementName, value.ToString())
        End Sub

        ''' <summary>
        ''' TimeSpan.ToString gives the constant [-][d.]hh:mm:ss[.fffffff] form, so 1 day 2 hours
        ''' becomes "1.02:00:00", which FetchTimespan accepts.
        ''' </summary>
        Protected Sub Put(nav As XPathNavigator, elementName As String, value As TimeSpan)
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If String.IsNullOrEmpty(elementName) Then
                Throw New ArgumentNullException("elementName")
            End If
            Put(nav, elementName, value.ToString())
        End Sub

        ''' <summary>
        ''' Writes each pair as "key=value", or as just "key" when the value is Nothing, using items
        ''' named ElementName inside ElementName &amp; "_list" to match FetchStringDictionary. A key
        ''' containing "=" is rejected because reading splits at the first "=" and could not restore
        ''' it; values may contain "=". Keys come out of StringDictionary in lowercase.
        ''' </summary>
        Protected Sub Put(nav As XPathNavigator, ElementName As String, value As StringDictionary)
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If String.IsNullOrEmpty(ElementName) Then
                Throw New ArgumentNullException("ElementName")
            End If
            ' A Nothing dictionary clears the list but keeps the list element, so a later
            ' FetchStringDictionary returns an empty dictionary rather than its default.
            If value Is Nothing Then
                PutList(nav, ElementName, ElementName & "_list", Nothing)
                Return
            End If
            ' Sized from Count, so an empty dictionary gives a zero-length array and an empty list
            ' element is written.
            Dim items As String() = New String(value.Count - 1) {}
            Dim index As Integer = 0
            For Each entry As DictionaryEntry In value
                Dim key As String = CStr(entry.Key)
                If key.Contains("=") Then
                    Throw New SettingFormatException(DirectCast(Me, abstract_settings_file), ElementName & "_list", CStr(entry.Key))
                End If
                If entry.Value Is Nothing Then
                    items(index) = CStr(entry.Key)
                Else
                    items(index) = CStr(entry.Key & "=" & entry.Value)
                End If
                index += 1
            Next
            PutList(nav, ElementName, ElementName & "_list", items)
        End Sub

        ''' <summary>
        ''' All the other Put overloads write through this one. A Nothing value deletes an existing
        ''' element, an absent element is appended as a new child holding the text, and an existing
        ''' element has its value replaced. Only the first matching element is touched.
        ''' </summary>
        Protected Sub Put(nav As XPathNavigator, elementName As String, value As String)
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If String.IsNullOrEmpty(elementName) Then
                Throw New ArgumentNullException("elementName")
            End If
            Dim node As XPathNavigator = nav.SelectSingleNode(elementName)
            If value Is Nothing Then
                If node IsNot Nothing Then
                    node.DeleteSelf()
                End If
                Return
            End If
            If node Is Nothing Then
                ' AppendChildElement leaves nav on the parent, so the same navigator keeps working
                ' for the next sibling Put.
                nav.AppendChildElement(Nothing, elementName, Nothing, value)
                Return
            End If
            node.SetValue(value)
        End Sub

        ''' <summary>
        ''' Storing Nothing removes the element, which FetchWindowState then treats as missing.
        ''' Otherwise the string form from the WindowPlacement TypeConverter is stored, the same
        ''' converter the readers use.
        ''' </summary>
        Protected Sub Put(nav As XPathNavigator, elementName As String, value As WindowPlacement)
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If String.IsNullOrEmpty(elementName) Then
                Throw New ArgumentNullException("elementName")
            End If
            If value IsNot Nothing Then
                Dim converter As TypeConverter = TypeDescriptor.GetConverter(GetType(WindowPlacement))
                Put(nav, elementName, converter.ConvertToString(value))
                Return
            End If
            Put(nav, elementName, DirectCast(Nothing, String))
        End Sub

        ''' <summary>
        ''' Collects every listItemElementName child of listElementName in document order and never
        ''' returns Nothing: no match gives a zero-length array. String items yield their text. Any
        ''' other type is created with Activator.CreateInstance, so it needs a public parameterless
        ''' constructor and must implement IPersistableSettings, and each instance loads itself from
        ''' its own item node.
        ''' </summary>
        Protected Function FetchList(nav As XPathNavigator, listItemElementName As String, listElementName As String, listEntryType As Type) As Object()
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If String.IsNullOrEmpty(listItemElementName) Then
                Throw New ArgumentNullException("listItemElementName")
            End If
            If String.IsNullOrEmpty(listElementName) Then
                Throw New ArgumentNullException("listElementName")
            End If
            If listEntryType Is Nothing Then
                Throw New ArgumentNullException("listEntryType")
            End If
            Dim result As Object()
            ' If several elements named listElementName exist, this path gathers the items of all
            ' of them into one array.
            Dim nodes As XPathNodeIterator = nav.Select(String.Format("{0}/{1}", listElementName, listItemElementName))
            Dim items As Object()
            Dim index As Integer
            If nodes.Count = 0 Then
                result = New Object() {}
            Else
                items = New Object(nodes.Count - 1) {}
                index = 0
                For Each node As XPathNavigator In nodes
                    If listEntryType Is GetType(String) Then
                        items(index) = node.Value
                    Else
                        Dim entry As IPersistableSettings = DirectCast(Activator.CreateInstance(listEntryType), IPersistableSettings)
                        entry.Load(node)
                        items(index) = entry
                    End If
                    index += 1
                Next
                result = items
            End If
            Return result
        End Function

        ''' <summary>
        ''' Rewrites a list in place. The list element is created when absent, every existing item
        ''' of that name is removed, and the values are appended in array order. Other children of
        ''' the list element are kept, and Nothing leaves the list element empty.
        ''' </summary>
        Protected Sub PutList(nav As XPathNavigator, listItemElementName As String, listElementName As String, values As Object())
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If String.IsNullOrEmpty(listItemElementName) Then
                Throw New ArgumentNullException("listItemElementName")
            End If
            If String.IsNullOrEmpty(listElementName) Then
                Throw New ArgumentNullException("listElementName")
            End If
            Dim listNode As XPathNavigator = nav.SelectSingleNode(listElementName)
            If listNode Is Nothing Then
                nav.AppendChildElement(Nothing, listElementName, Nothing, Nothing)
                ' AppendChildElement does not move the navigator, so the new list element has to
                ' be selected again before items can go under it.
                listNode = nav.SelectSingleNode(listElementName)
            End If
            Dim itemNode As XPathNavigator = listNode.SelectSingleNode(listItemElementName)
            ' Each pass selects again from listNode, because after DeleteSelf the deleting
            ' navigator sits on the parent and cannot step to a next sibling.
            While itemNode IsNot Nothing
                itemNode.DeleteSelf()
                itemNode = listNode.SelectSingleNode(listItemElementName)
            End While
            If values Is Nothing Then
                Return
            End If
            ' Every append goes to the end of the list element, so "name[last()]" always picks the
            ' item just added.
            Dim lastItem As String = String.Format("{0}[last()]", listItemElementName)
            For Each item As Object In values
                listNode.AppendChildElement(Nothing, listItemElementName, Nothing, Nothing)
                Dim newNode As XPathNavigator = listNode.SelectSingleNode(lastItem)
                ' Items implementing IPersistableSettings write their own content into the new
                ' item element; everything else is stored as its CStr text.
                If TypeOf item Is IPersistableSettings Then
                    DirectCast(item, IPersistableSettings).Persist(newNode)
                Else
                    newNode.SetValue(CStr(item))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Derives both names from the entry type: for a type named coding, items are
        ''' &lt;coding&gt; elements inside &lt;coding_list&gt;.
        ''' </summary>
        Protected Sub PutList(nav As XPathNavigator, listEntryType As Type, values As Object())
            If nav Is Nothing Then
                Throw New ArgumentNullException("nav")
            End If
            If listEntryType Is Nothing Then
                Throw New ArgumentNullException("listEntryType")
            End If
            Dim itemName As String = listEntryType.Name
            Dim listName As String = itemName & "_list"
            PutList(nav, itemName, listName, values)
        End Sub

        ''' <summary>
        ''' Both bounds are inclusive. With 0..100, the values 0 and 100 pass, while 101 throws
        ''' SettingOutOfRangeException with the range text "0..100".
        ''' </summary>
        Protected Sub ValidateBetween(xpath As String, value As Integer, min As Integer, max As Integer)
            If value < min OrElse value > max Then
                Throw New SettingOutOfRangeException(DirectCast(Me, abstract_settings_file), xpath, CStr(value), String.Format("{0}..{1}", min, max))
            End If
        End Sub

        ''' <summary>
        ''' Uses the VB string operators, so the ordering follows the Option Compare setting, and
        ''' comparison runs character by character rather than numerically. For example, "10" lies
        ''' between "1" and "2".
        ''' </summary>
        Protected Sub ValidateBetween(xpath As String, value As String, min As String, max As String)
            If value < min OrElse value > max Then
                Throw New SettingOutOfRangeException(DirectCast(Me, abstract_settings_file), xpath, value, String.Format("{0}..{1}", min, max))
            End If
        End Sub

        ''' <summary>
        ''' Bounds are inclusive, and the range text shows min and max in TimeSpan.ToString form,
        ''' for example "00:00:01..01:00:00".
        ''' </summary>
        Protected Sub ValidateBetween(xpath As String, value As TimeSpan, min As TimeSpan, max As TimeSpan)
            If value < min OrElse value > max Then
                Throw New SettingOutOfRangeException(DirectCast(Me, abstract_settings_file), xpath, value.ToString(), String.Format("{0}..{1}", min, max))
            End If
        End Sub

    End Class

End Namespace
