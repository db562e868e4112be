' Cuts a string into consecutive fixed-width pieces of at most MaxLength characters, with no
' regard to word or line boundaries; the input and width can be set in the constructor or changed
' through the properties before Lines is called.
Namespace calvovio.library
    Public Class TextSplit
        Private _input As String
        Private _maxLength As Integer

        Public Property Input() As String
            Get
                Return _input
            End Get
            Set(ByVal value As String)
                _input = value
            End Set
        End Property

        Public Property MaxLength() As Integer
            Get
                Return _maxLength
            End Get
            Set(ByVal value As Integer)
                _maxLength = value
            End Set
        End Property

        ''' <summary>
        ''' Takes MaxLength characters at a time from the front, with the last piece holding the
        ''' rest: "abcdefg" with width 3 gives "abc", "def", "g". An empty or Nothing input gives an
        ''' empty list. MaxLength is expected to be positive.
        ''' </summary>
        Public Function Lines() As List(Of String)
            Dim output As New List(Of String)
            Dim remainder As New Text.StringBuilder(_input)
            While (remainder.Length > 0)
                If (remainder.Length > _maxLength) Then
                    output.Add(remainder.ToString(0, _maxLength))
                    remainder.Remove(0, _maxLength)
                Else
                    output.Add(remainder.ToString)
                    remainder.Length = 0
                End If
            End While
            Return output
        End Function

        Public Sub New(ByVal input As String, ByVal MaxLength As Integer)
            _input = input
            _maxLength = MaxLength
        End Sub
    End Class
End Namespace
