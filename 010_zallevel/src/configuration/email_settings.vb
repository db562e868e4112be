' Loads and saves an email's sender, subject, reply address and three recipient lists (bcc, cc,
' to) on an XML node. Single values go through FetchString and Put. Each list goes through
' FetchList and PutList with two element names.
Imports System.Diagnostics.CodeAnalysis
Imports System.Xml.XPath

Namespace configuration
  ''' <summary>
  ''' Configure an email
  ''' </summary>
  Friend Class email_settings
    Inherits abstract_settings
    Implements IPersistableSettings

    ''' <summary>
    ''' Sender
    ''' </summary>
    Public Property Sender As String

    ''' <summary>
    ''' Email subject
    ''' </summary>
    Public Property Subject As String

    ''' <summary>
    ''' Reply address (if any)
    ''' </summary>
    Public Property ReplyTo As String

    ''' <summary>
    ''' Blind carbon copy list
    ''' </summary>
    Public Property bcc As String()

    ''' <summary>
    ''' Carbon copy list
    ''' </summary>
    Public Property cc As String()

    ''' <summary>
    ''' Send to list
    ''' </summary>
    Public Property [To] As String()

    <SuppressMessage("Microsoft.Design", "CA1011:ConsiderPassingBaseTypesAsParameters")>
    Public Sub Load(nav As XPathNavigator) Implements IPersistableSettings.Load
      ' Unlike subject and reply_to, sender is fetched without a default argument.
      Sender = FetchString(nav, "sender")
      Subject = FetchString(nav, "subject", String.Empty)
      ReplyTo = FetchString(nav, "reply_to", Nothing)

      ' FetchList returns an Object array, which is copied into a new String array of the same
      ' length; for an empty list the bound is -1, which gives a zero-length array.
      Dim recipients As Object() = FetchList(nav, "bcc", "bcc_list", GetType(String))
      bcc = New String(recipients.Length - 1) {}
      recipients.CopyTo(bcc, 0)

      recipients = FetchList(nav, "cc", "cc_list", GetType(String))
      cc = New String(recipients.Length - 1) {}
      recipients.CopyTo(cc, 0)

      recipients = FetchList(nav, "to", "to_list", GetType(String))
      [To] = New String(recipients.Length - 1) {}
      recipients.CopyTo([To], 0)
    End Sub

    <SuppressMessage("Microsoft.Design", "CA1011:ConsiderPassingBaseTypesAsParameters")>
    Public Sub Persist(nav As XPathNavigator) Implements IPersistableSettings.Persist
      Put(nav, "sender", Sender)
      Put(nav, "subject", Subject)
      Put(nav, "reply_to", ReplyTo)
      ' The arrays are written as they stand, with the same two element names used by Load.
      PutList(nav, "bcc", "bcc_list", bcc)
      PutList(nav, "cc", "cc_list", cc)
      PutList(nav, "to", "to_list", [To])
    End Sub
  End Class
End Namespace
