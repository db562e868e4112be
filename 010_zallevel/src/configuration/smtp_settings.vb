' Holds an SMTP server's host, port, SSL flag and a range-checked timeout, and loads them from or
' saves them to an XML node.
Imports System.Xml.XPath

Namespace configuration
  ''' <summary>
  ''' Information about SMTP server settings
  ''' </summary>
  Friend Class smtp_settings
    Inherits abstract_settings
    Implements IPersistableSettings
    Public Property Host As String
    Public Property Port As UInt16
    Public Property SSL As Boolean

    Private Const MIN_TIMEOUT As Integer = 0
    ''' <summary>
    ''' The default is 15 * 1000 = 15000. The range runs from 0 to Int32.MaxValue, so the setter can
    ''' only reject negative values.
    ''' </summary>
    Private Const DEFAULT_TIMEOUT As Integer = 15 * 1000 '15 seconds
    Private Const MAX_TIMEOUT As Integer = Int32.MaxValue
    Private _timeout As Integer

    Public Property Timeout As Integer
      Get
        Return _timeout
      End Get
      Set(value As Integer)
        ValidateBetween("timeout", value, MIN_TIMEOUT, MAX_TIMEOUT)
        _timeout = value
      End Set
    End Property

    Public Sub Load(nav As XPathNavigator) Implements IPersistableSettings.Load
      Host = FetchString(nav, "host", Nothing)
      SSL = FetchBoolean(nav, "ssl", False)
      ' SSL has to be loaded first because the port default depends on it: with ssl true and no
      ' port, the default is 587, otherwise 25.
      Port = FetchUInt16(nav, "port", If(SSL, 587, 25))
      Timeout = FetchInt(nav, "timeout", DEFAULT_TIMEOUT)
    End Sub

    Public Sub Persist(nav As XPathNavigator) Implements IPersistableSettings.Persist
      Put(nav, "host", Host)
      Put(nav, "port", Port)
      Put(nav, "ssl", SSL)
      Put(nav, "timeout", Timeout)
    End Sub

  End Class
End Namespace
