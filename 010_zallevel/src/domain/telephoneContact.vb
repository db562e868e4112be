' Extends the library telephone contact with a display string built from its parts and a From
' factory that copies a library contact into this subclass.
Imports calvovio.library.domain

Namespace domain
Public Class telephoneContact
    Inherits calvovio.library.domain.telephoneContact

    ''' <summary>
    ''' Joins Code, Locale, Number and Extn with single spaces, skipping empty parts, and puts
    ''' 'extn' before the extension. For example, Code 'C', an empty Locale, Number 'N' and Extn 'E'
    ''' give 'C N extn E'. With every part empty, the result is an empty string, not Nothing.
    ''' </summary>
    Public ReadOnly Property FullNumber() As String
        Get
            Dim s As New Text.StringBuilder

            If Not String.IsNullOrEmpty(Code) Then
                s.Append(Code)
            End If
            If Not String.IsNullOrEmpty(Locale) Then
                If s.Length > 0 Then
                    s.Append(" ")
                End If
                s.Append(Locale)
            End If
            If Not String.IsNullOrEmpty(Number) Then
                If s.Length > 0 Then
                    s.Append(" ")
                End If
                s.Append(Number)
            End If
            If Not String.IsNullOrEmpty(Extn) Then
                If s.Length > 0 Then
                    s.Append(" ")
                End If
                s.Append("extn ")
                s.Append(Extn)
            End If

            Return s.ToString
        End Get
    End Property

    Public Shared Shadows Function From(ByVal source As Global.calvovio.library.domain.telephoneContact) As telephoneContact
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' Copies Id, Type, Title and the four number parts.
        Return New telephoneContact With {.Id = source.Id, .Type = source.Type, .Title = source.Title, .Code = source.Code, .Locale = source.Locale, .Number = source.Number, .Extn = source.Extn}
    End Function

End Class
End Namespace
