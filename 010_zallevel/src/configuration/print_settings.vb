Imports System.Xml.XPath

Namespace configuration
  ''' <summary>
  ''' Settings relating to printing
  ''' </summary>
  Friend Class print_settings
    Inherits abstract_settings
    Implements IPersistableSettings
    Private Const MIN_COPIES As Integer = 1
    Public Const DEFAULT_COPIES As Integer = 1 'public so that it can be used as the default property value in resource.designer.vb
    Private Const MAX_COPIES As Integer = 999
    Private _copies As Integer

    ''' <summary>
    ''' Number of copies to print
    ''' </summary>
    ''' <returns></returns>
    Public Property Copies As Integer
      Get
        Return _copies
      End Get
      Set(value As Integer)
        ValidateBetween("copies", value, MIN_COPIES, MAX_COPIES)
        _copies = value
      End Set
    End Property

    Public Sub Load(nav As XPathNavigator) Implements IPersistableSettings.Load
      Copies = FetchInt(nav, "copies", DEFAULT_COPIES)
    End Sub

    Public Sub Persist(nav As XPathNavigator) Implements IPersistableSettings.Persist
      Put(nav, "copies", Copies)
    End Sub
  End Class
End Namespace
