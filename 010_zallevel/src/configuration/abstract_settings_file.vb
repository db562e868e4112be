Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports wiggly.lib
Namespace configuration
    ''' <summary>
    ''' Adds file storage to abstract_settings: a derived class supplies FullPath, and Exists,
    ''' Contents, Load, Persist and Delete all act on that one path.
    ''' </summary>
    Friend MustInherit Class abstract_settings_file
        Inherits abstract_settings

        Public MustOverride Function FullPath() As String

        Protected Sub New()
        End Sub

        Public Overloads Overridable Function Exists() As Boolean
            Return File.Exists(FullPath())
        End Function

        ''' <summary>
        ''' Gives raw text access to the file. The getter returns Nothing when the file is absent
        ''' and otherwise reads it as UTF-8. The setter replaces the whole file, creating it when
        ''' needed, without checking that the text is XML.
        ''' </summary>
        Public Overridable Property Contents() As String
            Get
                If Not Exists() Then
                    Return Nothing
                End If
                Using stm = New StreamReader(FullPath(), Encoding.UTF8)
                    Return stm.ReadToEnd()
                End Using
            End Get
            Set(value As String)
                If value Is Nothing Then
                    Throw New ArgumentNullException("value")
                End If
                Using stm = New StreamWriter(FullPath(), False, Encoding.UTF8)
                    stm.Write(value)
                End Using
            End Set
        End Property

        Public Overloads Sub Load()
            Load(FullPath())
        End Sub


        ''' <summary>
        ''' Applies the same root rule as Load(s): the top-level element must be named after the
        ''' runtime class. StreamReader detects a byte-order mark and otherwise reads UTF-8.
        ''' </summary>
        Public Overloads Sub Load(fileName As String)
            If String.IsNullOrEmpty(fileName) Then
                Throw New ArgumentNullException("fileName")
            End If
            If Not File.Exists(fileName) Then
                Throw New FileNotFoundException("File not found", fileName)
            End If
            Using reader = New StreamReader(fileName)
                Dim xpDoc = New XPathDocument(DirectCast(reader, TextReader))
                Dim xpNav = xpDoc.CreateNavigator()
                xpNav = xpNav.SelectSingleNode(Me.GetType().Name)
                If xpNav Is Nothing Then
                    Throw New Exception(String.Format("<{0}> element missing", Me.GetType().Name))
                End If
                DirectCast(Me, IPersistableSettings).Load(xpNav)
            End Using
        End Sub


        ''' <summary>
        ''' Loads the existing file first, so elements this object never writes survive, because
        ''' each Put changes only the element it names. A new file starts with a root element named
        ''' after the class. File.WriteAllText then rewrites the whole document as UTF-8 without a
        ''' byte-order mark.
        ''' </summary>
        Public Overridable Sub Persist()
            Dim xmlDoc = New XmlDocument()
            If Exists() Then
                xmlDoc.Load(FullPath())
            Else
                xmlDoc.AppendChild(xmlDoc.CreateElement(Me.GetType().Name))
            End If
            DirectCast(Me, IPersistableSettings).Persist(xmlDoc.DocumentElement.CreateNavigator())
            File.WriteAllText(FullPath(), xmlDoc.OuterXml)
        End Sub


        ''' <summary>
        ''' File.Delete does not throw when the file is already gone.
        ''' </summary>
        Protected Overridable Sub Delete()
            File.Delete(FullPath())
        End Sub

    End Class

End Namespace
