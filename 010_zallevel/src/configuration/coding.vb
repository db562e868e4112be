Imports System.Xml.XPath

Namespace configuration
  ''' <summary>
  ''' Model a coding for us to use
  ''' </summary>
  Friend Class coding
    Inherits abstract_settings
    Implements IPersistableSettings

    ''' <summary>
    ''' code (unique string ID)
    ''' </summary>
    Public Property Code As String

    ''' <summary>
    ''' Scheme (string to help groups codes together)
    ''' </summary>
    Public Property Scheme As String

    ''' <summary>
    ''' What is this?
    ''' </summary>
    Public Property Term As String

    Public Sub Load(nav As XPathNavigator) Implements IPersistableSettings.Load
      Me.Code = FetchString(nav, "code")
      Me.Scheme = FetchString(nav, "scheme")
      Me.Term = FetchString(nav, "term")
    End Sub

    Public Sub Persist(nav As XPathNavigator) Implements IPersistableSettings.Persist
      Put(nav, "code", Me.Code)
      Put(nav, "scheme", Me.Scheme)
      Put(nav, "term", Me.Term)
    End Sub

  End Class
End Namespace
