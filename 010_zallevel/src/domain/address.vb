' Extends the library address with a single-line display form and a From factory that copies a
' library address into this subclass. Callers holding addresses loaded by the library can then use
' FullAddress.
Imports calvovio.library.domain

Namespace domain
Public Class address
    Inherits calvovio.library.domain.address

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Inside this class, references to Contacts reach this stub, which yields Nothing. Code
    ''' outside the class still reaches the base member, because a private shadowing member is not
    ''' accessible there.
    ''' </summary>
    Private Shadows ReadOnly Property Contacts As List(Of IContact)
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Joins only Address1 to Address5; PostCode and Country are not part of the result.
    ''' </summary>
    Public ReadOnly Property FullAddress As String
        Get
            ' Spaces and commas are cut from both ends of each line so that a trailing comma does
            ' not double the separator. For example, 'A ,' and ' B' become 'A, B'.
            Dim trimChars() As Char = {" "c, ","c}
            Dim aList As New List(Of String)
            If Not String.IsNullOrEmpty(Me.Address1) Then aList.Add(Me.Address1.Trim(trimChars))
            If Not String.IsNullOrEmpty(Me.Address2) Then aList.Add(Me.Address2.Trim(trimChars))
            If Not String.IsNullOrEmpty(Me.Address3) Then aList.Add(Me.Address3.Trim(trimChars))
            If Not String.IsNullOrEmpty(Me.Address4) Then aList.Add(Me.Address4.Trim(trimChars))
            If Not String.IsNullOrEmpty(Me.Address5) Then aList.Add(Me.Address5.Trim(trimChars))


            ' Returns Nothing, not an empty string, when all five lines are null or empty.
            If aList.Count = 0 Then
                Return Nothing
            Else
                Dim aStrings = aList.ToArray()
                Return String.Join(", ", aStrings)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies the identity, title, five lines, PostCode, Country and Position; Contacts is not
    ''' copied.
    ''' </summary>
    Public Shared Shadows Function From(ByVal source As calvovio.library.domain.address) As address
        If source Is Nothing Then Throw New ArgumentNullException("source")
        Return New address With {.Id = source.Id, .Title = source.Title, .Address1 = source.Address1, .Address2 = source.Address2, .Address3 = source.Address3, .Address4 = source.Address4, .Address5 = source.Address5, .PostCode = source.PostCode, .Country = source.Country, .Position = source.Position}
    End Function
End Class
End Namespace
