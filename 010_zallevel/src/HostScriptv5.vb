''' <summary>
''' Adds no members of its own: pages get HostScriptv4's functions through a COM-visible class that
''' demands full trust.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Class HostScriptv5
    Inherits HostScriptv4

End Class
