Namespace domain
''' <summary>
''' A notification a page asks for (SpawnNotification), shown as a tray balloon by NotificationManager.
''' onClick and onClose name the page's functions to call back with the id; a collapseTag seen
''' recently from the same site makes a repeat be ignored.
''' </summary>
Public Class notification
    Public Property id As String
    Public Property title As String
    Public Property text As String
    Public Property icon As ToolTipIcon
    Public Property hideAfter As Integer
    Public Property onClick As String
    Public Property onClose As String
    Public Property collapseTag As String
End Class
End Namespace
