' Extends the library patient with read-only, display-oriented values derived from the inherited
' data: a home address, telephone and email choices, an age string, a full name and an NHS number
' split into groups. The shared From factory copies a library patient into this type, and it is
' the only place the private ethnicity, languages and religion fields are filled. Every telephone
' and email lookup walks one combined list that holds each address's contacts first, then the
' patient's own contacts, so list order decides which match wins.
Namespace domain
Public Class patient : Inherits calvovio.library.domain.patient
    Private _ethnicity As calvovio.library.domain.coded_data_and_id_pair
    ''' <summary>
    ''' Starts as an empty dictionary; From replaces it with the source patient's Languages.
    ''' </summary>
    Private _languages As New Dictionary(Of String, calvovio.library.domain.coded_data)
    Private _religion As calvovio.library.domain.coded_data_and_id_pair
    Public ReadOnly Property Ethnicity As calvovio.library.domain.coded_data_and_id_pair
        Get
            Return Me._ethnicity
        End Get
    End Property
    Public ReadOnly Property Languages As Dictionary(Of String, calvovio.library.domain.coded_data)
        Get
            Return Me._languages
        End Get
    End Property
    Public ReadOnly Property Religion As calvovio.library.domain.coded_data_and_id_pair
        Get
            Return Me._religion
        End Get
    End Property
    ''' <summary>
    ''' This member and Contacts below return Nothing, so the lookups further down read the
    ''' inherited collections through MyBase.
    ''' </summary>
    Protected ReadOnly Property Addresses As List(Of calvovio.library.domain.address)
        Get
            Return Nothing
        End Get
    End Property
    Protected ReadOnly Property Contacts As List(Of calvovio.library.domain.IContact)
        Get
            Return Nothing
        End Get
    End Property
    ReadOnly Property HomeAddress As domain.address
        Get
            ' Returns the first address whose title, compared in lower case, is "home" or "main",
            ' converted to the domain address type; it returns Nothing if no title matches.
            For Each ad In MyBase.Addresses
                Select Case ad.Title.ToLower
                    Case "home", "main"
                        Return domain.address.From(ad)
                End Select
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh list on each call, with address contacts in address order followed by the
    ''' patient-level contacts.
    ''' </summary>
    Private Function AllPatientContacts() As List(Of calvovio.library.domain.IContact)
        Dim ret As New List(Of calvovio.library.domain.IContact)
        For Each addr In MyBase.Addresses
            ret.AddRange(addr.Contacts)
        Next
        ret.AddRange(MyBase.Contacts)
        Return ret
    End Function
    ReadOnly Property PrimaryTelephone As domain.telephoneContact
        Get
            ' Remembers the first telephone seen as a fallback, but a telephone titled "home"
            ' (case-insensitive) replaces it and ends the search. For example, a work number
            ' followed by a home number gives the home number, and with no home number the work
            ' number is returned.
            Dim ret As calvovio.library.domain.telephoneContact = Nothing
            For Each cont In AllPatientContacts()
                If TypeOf cont Is calvovio.library.domain.telephoneContact Then
                    If ret Is Nothing Then ret = cont
                    If String.Compare(DirectCast(cont, calvovio.library.domain.telephoneContact).Title, "home", True) = 0 Then
                        ret = cont
                        Exit For
                    End If
                End If
            Next
            If ret Is Nothing Then Return Nothing Else Return domain.telephoneContact.From(ret)
        End Get
    End Property
    ReadOnly Property AlternateTelephone As calvovio.library.domain.telephoneContact
        Get
            ' With no primary telephone there is no alternate, so this returns Nothing before
            ' scanning.
            Dim pri As domain.telephoneContact = PrimaryTelephone
            If pri Is Nothing Then Return Nothing
            For Each cont In AllPatientContacts()
                If TypeOf cont Is calvovio.library.domain.telephoneContact Then
                    Dim alt As domain.telephoneContact = domain.telephoneContact.From(DirectCast(cont, calvovio.library.domain.telephoneContact))
                    ' Picks the first telephone whose full number differs from the primary's,
                    ' compared case-insensitively. A second entry with the same number as the
                    ' primary is therefore skipped.
                    If String.Compare(alt.FullNumber, pri.FullNumber, True) <> 0 Then
                        Return alt
                    End If
                End If
            Next
            Return Nothing
        End Get
    End Property
    ReadOnly Property MobileTelephone As domain.telephoneContact
        Get
            ' Mobile and work lookups each return the first telephone whose title matches
            ' case-insensitively, with no fallback to other telephones.
            For Each cont In AllPatientContacts()
                If TypeOf cont Is calvovio.library.domain.telephoneContact Then
                    If String.Compare(DirectCast(cont, calvovio.library.domain.telephoneContact).Title, "mobile", True) = 0 Then
                        Return domain.telephoneContact.From(DirectCast(cont, calvovio.library.domain.telephoneContact))
                    End If
                End If
            Next
            Return Nothing
        End Get
    End Property
    ReadOnly Property WorkTelephone As domain.telephoneContact
        Get
            For Each cont In AllPatientContacts()
                If TypeOf cont Is calvovio.library.domain.telephoneContact Then
                    If String.Compare(DirectCast(cont, calvovio.library.domain.telephoneContact).Title, "work", True) = 0 Then
                        Return domain.telephoneContact.From(DirectCast(cont, calvovio.library.domain.telephoneContact))
                    End If
                End If
            Next
            Return Nothing
        End Get
    End Property
    ReadOnly Property PrimaryEmail As calvovio.library.domain.emailContact
        Get
            ' The primary email is simply the first email contact in the combined list, returned
            ' as the same object with no conversion.
            For Each cont In AllPatientContacts()
                If TypeOf cont Is calvovio.library.domain.emailContact Then
                    Return DirectCast(cont, calvovio.library.domain.emailContact)
                End If
            Next
            Return Nothing
        End Get
    End Property
    ReadOnly Property AlternateEmail As calvovio.library.domain.emailContact
        Get
            Dim pri As calvovio.library.domain.emailContact = PrimaryEmail
            If pri Is Nothing Then Return Nothing
            For Each cont In AllPatientContacts()
                ' Compares object identity with the primary, not the address text, so a second
                ' email object holding the same address still counts as the alternate.
                If TypeOf cont Is calvovio.library.domain.emailContact AndAlso Not Object.ReferenceEquals(cont, pri) Then
                    Return cont
                End If
            Next
            Return Nothing
        End Get
    End Property
    ReadOnly Property Age As String
        Get
            ' Age is measured up to the date of death when one is set, otherwise up to today; a
            ' date of birth after that end date throws.
            Dim dt As Date = If(MyBase.DOD, Date.Today)
            If MyBase.DOB > dt Then Throw New InvalidOperationException("Future DOB not allowed")
            Dim a, b, c As Integer
            ' The first out value is formatted as years and the second as months; the third is not
            ' used.
            wiggly.lib.DateHelper.Age(MyBase.DOB, dt, a, b, c)
            ' Under one year only months are shown (0 and 7 give "7m"). From one to three years,
            ' years and months are shown (2 and 5 give "2y5m"). From four years up, only whole
            ' years are shown (10 gives "10y").
            If a = 0 Then Return b & "m"

            If a < 4 Then Return String.Format("{0}y{1}m", a, b) Else Return a & "y"
        End Get
    End Property
    ReadOnly Property Fullname As String
        Get
            ' Joins title, forename, middle names and an upper-cased surname with single spaces.
            ' Empty parts are skipped without leaving doubled or leading spaces.
            Dim sb As New Text.StringBuilder
            If Not String.IsNullOrEmpty(MyBase.Title) Then sb.Append(MyBase.Title)
            If Not String.IsNullOrEmpty(MyBase.Forename) Then
                If sb.Length > 0 Then sb.Append(" ")
                sb.Append(MyBase.Forename)
            End If
            If Not String.IsNullOrEmpty(MyBase.Middlenames) Then
                If sb.Length > 0 Then sb.Append(" ")
                sb.Append(MyBase.Middlenames)
            End If
            If Not String.IsNullOrEmpty(MyBase.Surname) Then
                If sb.Length > 0 Then sb.Append(" ")
                sb.Append(MyBase.Surname.ToUpper)
            End If
            Return sb.ToString
        End Get
    End Property
    ReadOnly Property FormattedNHS As String
        Get
            ' Anything that is not exactly ten characters, including Nothing, is returned
            ' unchanged. Ten characters are grouped 3-3-4, so "1234567890" becomes "123-456-7890".
            If MyBase.NHS Is Nothing OrElse MyBase.NHS.Length <> 10 Then Return MyBase.NHS
            Return String.Format("{0}-{1}-{2}", MyBase.NHS.Substring(0, 3), MyBase.NHS.Substring(3, 3), MyBase.NHS.Substring(6, 4))
        End Get
    End Property
    ''' <summary>
    ''' Throws ArgumentNullException on Nothing. The initializer can set the private fields directly
    ''' because the code runs inside this class.
    ''' </summary>
    Public Shared Function From(source As calvovio.library.domain.patient) As patient
        If source Is Nothing Then Throw New ArgumentNullException("source")
        Dim ret As New patient With {.ID = source.ID, .Title = source.Title, .Initials = source.Initials,
            .Forename = source.Forename, .Middlenames = source.Middlenames, .Surname = source.Surname, .Alias = source.Alias,
            .Sex = source.Sex, .DOB = source.DOB, .DOD = source.DOD, .NHS = source.NHS, ._ethnicity = source.Ethnicity, ._languages = source.Languages,
            ._religion = source.Religion, .Current = source.Current, .GUID = source.GUID, .RegisteredWithGPId = source.RegisteredWithGPId, .RegisteredWithGPGUID = source.RegisteredWithGPGUID, .UsualGPId = source.UsualGPId, .UsualGPGUID = source.UsualGPGUID}
        ' Addresses and contacts are passed through the base SetAddresses and SetContacts methods
        ' rather than the initializer.
        ret.SetAddresses(source.Addresses)
        ret.SetContacts(source.Contacts)
        Return ret
    End Function
End Class
End Namespace
