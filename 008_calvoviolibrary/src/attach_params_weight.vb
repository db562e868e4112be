' Builds a weight attachment parameter set from a late-bound source object, adding Weight on top
' of the fields the base Populate copies.
Namespace calvovio.library
Public Class attach_params_weight
    Inherits attach_params_abstract

    Public Property Weight As Double

    Protected Overrides Sub Populate(source As Object)
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        MyBase.Populate(source)
        ' A DBNull weight is stored as -1, so -1 marks a missing weight.
        Me.Weight = If(IsDBNull(source.Weight), -1, source.Weight)
    End Sub
    Public Shared Function FromJavascriptObject(source As Object) As attach_params_weight
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        Dim result As New attach_params_weight
        result.Populate(source)
        Return result
    End Function
End Class
End Namespace
