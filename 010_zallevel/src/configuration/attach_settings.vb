Namespace configuration
    ''' <summary>
    ''' Holds the texts and the two code lists of the attachment screen and maps them to XML through
    ''' the base-class helpers, without a file of its own.
    ''' </summary>
    Friend Class attach_settings
        Inherits abstract_settings
        Implements IPersistableSettings

        Sub New()

        End Sub

        Private _title As String
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                _title = value
            End Set
        End Property


        Private _heading As String
        Public Property Heading As String
            Get
                Return _heading
            End Get
            Set(value As String)
                _heading = value
            End Set
        End Property


        Private _detail As String
        Public Property Detail As String
            Get
                Return _detail
            End Get
            Set(value As String)
                _detail = value
            End Set
        End Property


        Private _code_list As coding()
        Public Property code_list As coding()
            Get
                Return _code_list
            End Get
            Set(value As coding())
                _code_list = value
            End Set
        End Property


        Private _optional_code_list As coding()
        Public Property optional_code_list As coding()
            Get
                Return _optional_code_list
            End Get
            Set(value As coding())
                _optional_code_list = value
            End Set
        End Property


        ''' <summary>
        ''' Absent text elements become empty strings, so the three text properties are never
        ''' Nothing after Load. Both lists use item elements named coding, one inside coding_list
        ''' and one inside optional_coding_list, and an absent list gives a zero-length array.
        ''' </summary>
        Public Sub Load(nav As XPath.XPathNavigator) Implements IPersistableSettings.Load
            Title = FetchString(nav, "title", String.Empty)
            Heading = FetchString(nav, "heading", String.Empty)
            Detail = FetchString(nav, "detail", String.Empty)
            Dim codes = FetchList(nav, "coding", "coding_list", GetType(coding))
            ' FetchList returns Object(), and Array.Copy casts each element into the typed array;
            ' this holds because FetchList built them from GetType(coding). For zero codes, New
            ' coding(-1) is an empty array.
            _code_list = New coding(codes.Length - 1) {}
            Array.Copy(codes, _code_list, codes.Length)
            codes = FetchList(nav, "coding", "optional_coding_list", GetType(coding))
            _optional_code_list = New coding(codes.Length - 1) {}
            Array.Copy(codes, _optional_code_list, codes.Length)
        End Sub

        ''' <summary>
        ''' Writes under the same element names that Load reads. A Nothing text property removes its
        ''' element, which Load turns back into an empty string, and a Nothing list leaves an empty
        ''' list element that loads as an empty array.
        ''' </summary>
        Public Sub Persist(nav As XPath.XPathNavigator) Implements IPersistableSettings.Persist
            Put(nav, "title", Title)
            Put(nav, "heading", Heading)
            Put(nav, "detail", Detail)
            PutList(nav, "coding", "coding_list", code_list)
            PutList(nav, "coding", "optional_coding_list", optional_code_list)
        End Sub
    End Class
End Namespace
