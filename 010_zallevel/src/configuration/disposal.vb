' Reads and writes one disposal's settings on an XML node through an XPathNavigator: the
' allowed-action flags, the title, and an optional child element each for print, email, smtp and
' attach settings. Load builds a settings object only when its child element exists and otherwise
' sets the property to Nothing, so an absent element becomes a null property. Persist does the
' reverse: it removes any existing child element and appends a fresh one only for non-null
' settings, which that object then fills. Both methods use the same element names, so the node can
' be loaded and persisted again in turn.
Imports System.Xml.XPath

Namespace configuration
  ''' <summary>
  ''' Modelling a disposal
  ''' </summary>
  Friend Class disposal
    Inherits abstract_settings
    Implements IPersistableSettings

    ''' <summary>
    ''' A flagged enumeration to determine what one is allowed to do with this disposal
    ''' </summary>
    <Flags>
    Public Enum Actions
      ''' <summary>
      ''' Each value is a distinct bit, so combined actions are sums: Review Or Print gives 5, and
      ''' Save Or Attach Or Email gives 26.
      ''' </summary>
      Review = 1
      Save = 2
      Print = 4
      Attach = 8
      Email = 16
    End Enum

    Public Property AllowedActions As Actions

    Public Property Title As String

    Public Property Print As print_settings

    Public Property Email As email_settings

    Public Property SMTP As smtp_settings

    Public Property Attach As attach_settings

    Public Sub Load(nav As XPathNavigator) Implements IPersistableSettings.Load
      AllowedActions = FetchEnum(nav, "allowed_actions", GetType(Actions))
      Title = FetchString(nav, "title", String.Empty)

      ' A missing print element leaves Print as Nothing, so code that uses it must check for null
      ' first; email, smtp and attach follow the same pattern.
      Dim sub_nav As XPathNavigator = nav.SelectSingleNode("print")
      If sub_nav Is Nothing Then
        _print = Nothing
      Else
        _print = New print_settings
        _print.Load(sub_nav)
      End If

      sub_nav = nav.SelectSingleNode("email")
      If sub_nav Is Nothing Then
        _email = Nothing
      Else
        _email = New email_settings
        _email.Load(sub_nav)
      End If

      sub_nav = nav.SelectSingleNode("smtp")
      If sub_nav Is Nothing Then
        _smtp = Nothing
      Else
        _smtp = New smtp_settings
        _smtp.Load(sub_nav)
      End If

      sub_nav = nav.SelectSingleNode("attach")
      If sub_nav Is Nothing Then
        _attach = Nothing
      Else
        _attach = New attach_settings
        _attach.Load(sub_nav)
      End If
    End Sub

    Public Sub Persist(nav As XPathNavigator) Implements IPersistableSettings.Persist
      Put(nav, "allowed_actions", AllowedActions)
      Put(nav, "title", Title)

      Dim sub_nav As XPathNavigator = nav.SelectSingleNode("print")
      ' Deleting first keeps the element unique; without it, each Persist would add another print
      ' element and the SelectSingleNode below would return the older one.
      If sub_nav IsNot Nothing Then sub_nav.DeleteSelf()
      If _print IsNot Nothing Then
        ' AppendChildElement does not move nav, so the new empty element is selected again before
        ' the settings write into it.
        nav.AppendChildElement(Nothing, "print", Nothing, Nothing)
        sub_nav = nav.SelectSingleNode("print")
        _print.Persist(sub_nav)
      End If

      sub_nav = nav.SelectSingleNode("email")
      If sub_nav IsNot Nothing Then sub_nav.DeleteSelf()
      If _email IsNot Nothing Then
        nav.AppendChildElement(Nothing, "email", Nothing, Nothing)
        sub_nav = nav.SelectSingleNode("email")
        _email.Persist(sub_nav)
      End If

      sub_nav = nav.SelectSingleNode("smtp")
      If sub_nav IsNot Nothing Then sub_nav.DeleteSelf()
      If _smtp IsNot Nothing Then
        nav.AppendChildElement(Nothing, "smtp", Nothing, Nothing)
        sub_nav = nav.SelectSingleNode("smtp")
        _smtp.Persist(sub_nav)
      End If

      sub_nav = nav.SelectSingleNode("attach")
      If sub_nav IsNot Nothing Then sub_nav.DeleteSelf()
      If _attach IsNot Nothing Then
        nav.AppendChildElement(Nothing, "attach", Nothing, Nothing)
        sub_nav = nav.SelectSingleNode("attach")
        _attach.Persist(sub_nav)
      End If
    End Sub

  End Class
End Namespace
