''' <summary>
''' Holds a single untyped result value behind a read-write Object property.
''' </summary>
Public Class WebViewResponse
    Private _result As Object
    Public Property result As Object
        Get
            Return _result
        End Get
        Set(value As Object)
            _result = value
        End Set
    End Property
End Class
