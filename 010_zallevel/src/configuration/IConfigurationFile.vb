' Contracts for settings that load from and persist to an XPath navigator, and for a configuration
' file's existence, contents and lifecycle.
Imports System.Xml.XPath
Namespace configuration
Public Interface IPersistableSettings
  Sub Load(nav As XPathNavigator)
  Sub Persist(nav As XPathNavigator)
End Interface

Public Interface IConfigurationFile
  Function Exists() As Boolean
  Property Contents As String
  Sub Delete()
  Sub Load()
  Sub Persist()
End Interface
End Namespace
