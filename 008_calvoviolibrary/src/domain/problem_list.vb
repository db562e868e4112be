' A list of problem objects that serialises as one <problem_list> element wrapping each problem's
' own <problem> element, written either to a caller's XmlWriter or into a string.
Imports System.Text
Imports System.Xml
Namespace calvovio.library.domain
Public Class problem_list
    Inherits System.Collections.Generic.List(Of problem)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' DirectCast throws InvalidCastException unless the collection also implements IEnumerable(Of
    ''' problem).
    ''' </summary>
    Public Sub New(collection As System.Collections.ICollection)
        MyBase.New(DirectCast(collection, System.Collections.Generic.IEnumerable(Of problem)))
    End Sub
    Public Sub New(capacity As Integer)
        MyBase.New(capacity)
    End Sub
    ''' <summary>
    ''' Returns a fragment without an XML declaration; an empty list yields "&lt;problem_list
    ''' /&gt;".
    ''' </summary>
    Public Function ToXML() As String
        Dim result As StringBuilder = New StringBuilder(), xmlSettings As XmlWriterSettings = New XmlWriterSettings()
        xmlSettings.OmitXmlDeclaration = True
        Using xw As XmlWriter = XmlWriter.Create(result, xmlSettings)
            Me.ToXML(xw)
            xw.Close()
        End Using

        Return result.ToString()
    End Function

    Public Sub ToXML(writer As XmlWriter)
        If writer Is Nothing Then
            Throw New ArgumentNullException("writer")
        End If

        With writer
            .WriteStartElement("problem_list")
            For Each itm In Me
                itm.ToXML(writer)
            Next
            .WriteEndElement() 'problem_list
        End With
    End Sub

End Class
End Namespace
