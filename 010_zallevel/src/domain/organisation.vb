' Derives an organisation whose postal address is this project's address type, so callers get
' FullAddress, and builds one from a library organisation through From.
Imports calvovio.library.domain

Namespace domain
Class organisation
    Inherits Global.calvovio.library.domain.organisation

    ''' <summary>
    ''' Stub reachable only inside this class; the usable address is PostalAddress, held in its own
    ''' field apart from the base.
    ''' </summary>
    Private Shadows ReadOnly Property Address() As Global.calvovio.library.domain.address
        Get
            Return Nothing
        End Get
    End Property

    Private _postalAddress As address

    Public Shadows Property PostalAddress() As address
        Get
            Return _postalAddress
        End Get
        Set(ByVal value As address)
            _postalAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Copies ID, GUID and NationalCode, and converts the address when present. PostalAddress stays
    ''' Nothing when the source has none. The fully qualified name selects this project's address
    ''' rather than the library's.
    ''' </summary>
    Public Shared Shadows Function From(ByVal source As Global.calvovio.library.domain.organisation) As organisation
        If source Is Nothing Then Throw New ArgumentNullException("source")

        Dim result As New organisation
        result.ID = source.ID
        result.GUID = source.GUID
        If source.Address IsNot Nothing Then
            result._postalAddress = Global.zallevel.domain.address.From(source.Address)
        End If
        result.NationalCode = source.NationalCode

        Return result
    End Function

End Class
End Namespace
