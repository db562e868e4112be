Imports System.Runtime.InteropServices

''' <summary>
''' Host script object.
''' </summary>
<Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
<System.Runtime.InteropServices.ComVisible(True)>
<Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)>
Public Class HostScriptv3
	Inherits HostScriptv2

End Class
