' Holds consultation records as a generic list and turns them into XML. The writer overload writes
' a <consultation_list> element and asks each consultation to write itself inside it, in list
' order. The parameterless overload creates that writer over a StringBuilder, leaves out the XML
' declaration, and returns the resulting text.
Imports System.Xml

Namespace calvovio.library.domain
Public Class consultation_list
    Inherits Generic.List(Of consultation)
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal collection As System.Collections.ICollection)
        MyBase.New(collection)
    End Sub
    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub
    Public Function ToXML() As String
        Dim sb As New Text.StringBuilder
        Dim xmlSettings As New Xml.XmlWriterSettings
        xmlSettings.OmitXmlDeclaration = True
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(sb, xmlSettings)
            Me.ToXML(writer)
            ' Close flushes any pending output into the StringBuilder before sb.ToString reads it.
            writer.Close()
        End Using
        Return sb.ToString
    End Function
    Public Sub ToXML(ByVal writer As XmlWriter)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        With writer
            .WriteStartElement("consultation_list")
            For Each item As consultation In Me
                item.ToXML(writer)
            Next item
            .WriteEndElement()
        End With
    End Sub

End Class
End Namespace
