' Wraps coded data entries from the shared library so they can be built from script-side objects
' and carry one attached value. Populate reads a script object as a string-keyed dictionary.
' FromJavascriptObject creates an instance and runs Populate, passing a DataValue key on to
' codedDataValue.FromJavascriptObject. codedDataWithValue holds at most one codedDataValue, made
' through AddValue or set directly, and Clone passes it on to the target's CodedDataValues.
Imports calvovio.library

Namespace domain
Public Class codedDataWithValue
    Inherits calvovio.library.domain.coded_data
    ''' <summary>
    ''' Exposes AssignedDate to script callers: on set, a script date object is converted to a .NET
    ''' date, and Nothing clears it.
    ''' </summary>
    Public Property jsAssignedDate
        Get
            Return AssignedDate
        End Get
        Set(value)
            If value Is Nothing Then
                AssignedDate = Nothing
            Else
                AssignedDate = wiggly.lib.DateHelper.JavascriptDateObjectToDotNetDateTime(value)
            End If
        End Set
    End Property
    Private _dataValue As zallevel.domain.codedDataValue
    Public Function AddValue() As codedDataValue
        ' Only one value may be created this way, so a second call throws, although the DataValue
        ' setter can still replace or clear it.
        If _dataValue IsNot Nothing Then
            Throw New Exception("already have a value")
        Else
            _dataValue = New codedDataValue
            Return _dataValue
        End If
    End Function
    Public Property DataValue() As codedDataValue
        Get
            Return _dataValue
        End Get
        Set(value As codedDataValue)
            _dataValue = value
        End Set
    End Property
    Public Overloads Sub Clone(target As codedData)
        If target Is Nothing Then Throw New ArgumentNullException("target")
        MyBase.Clone(target)
        ' The same codedDataValue object is added to the target's list, so later changes to it
        ' show through both.
        If DataValue IsNot Nothing Then target.CodedDataValues.Add(DataValue)
    End Sub
    Protected Overloads Sub Populate(source As Object)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' The source must convert to a string-keyed dictionary. Each field is read only when its
        ' key is present and is otherwise set to Nothing, so an absent key clears a field rather
        ' than keeping its earlier value.
        Dim lookup As IDictionary(Of String, Object) = source
        AssignedDate = If(lookup.ContainsKey("AssignedDate"), source.AssignedDate, Nothing)
        CodeValue = If(lookup.ContainsKey("code"), lookup("code"), Nothing)
        CodeScheme = If(lookup.ContainsKey("codeScheme"), source.CodeScheme, Nothing)
        CodeTerm = If(lookup.ContainsKey("codeTerm"), source.CodeTerm, Nothing)
        CodeDescriptionId = If(lookup.ContainsKey("CodeDescriptionId"), source.CodeDescriptionId, Nothing)
        Extension = If(lookup.ContainsKey("extension"), source.Extension, Nothing)
        _dataValue = If(lookup.ContainsKey("DataValue"), codedDataValue.FromJavascriptObject(source.DataValue), Nothing)
    End Sub
    Public Shared Function FromJavascriptObject(source As Object) As codedDataWithValue
        If source Is Nothing Then Throw New ArgumentNullException("source")
        Dim res As New codedDataWithValue
        res.Populate(source)
        Return res
    End Function
End Class
    Public Class codedDataValue
    Inherits calvovio.library.domain.coded_data_value

    Private _FreeText As String
    Public Property FreeText As String
        Get
            Return _FreeText
        End Get
        Set(value As String)
            _FreeText = value
        End Set
    End Property
    Public Sub New()
    End Sub
    Public Sub New(source As calvovio.library.domain.coded_data_value)
        MyBase.New
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' Copying is handed to the library's Clone, which fills this new instance from the source.
        source.Clone(Me)
    End Sub

    Public Shared Function From(source As calvovio.library.domain.coded_data_value)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        Return New codedDataValue(source)
    End Function
    Protected Overloads Sub Populate(source As Object)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        Dim lookup As IDictionary(Of String, Object) = source
        ' Follows the same rule as codedDataWithValue.Populate: a missing key leaves Description,
        ' Value or UOM as Nothing.
        Description = If(lookup.ContainsKey("Description"), source.Description, Nothing)
        Value = If(lookup.ContainsKey("value"), source.Value, Nothing)
        UOM = If(lookup.ContainsKey("UOM"), source.UOM, Nothing)
    End Sub
    Public Overloads Shared Function FromJavascriptObject(source As Object) As codedDataValue
        If source Is Nothing Then Throw New ArgumentNullException("source")
        Dim res As New codedDataValue
        res.Populate(source)
        Return res
    End Function
End Class
<Runtime.InteropServices.ComVisible(True)>
Public Class codedDataValueList
    Inherits calvovio.library.domain.coded_data_value

    Public Sub New()
    End Sub
End Class

End Namespace
