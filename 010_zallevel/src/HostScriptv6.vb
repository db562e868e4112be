''' <summary>
''' Reports script API level 6 through MakeCall. Version is Overridable, so derived classes can
''' report a different number.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Class HostScriptv6
    Inherits HostScriptv5
    Public Overridable Async Function Version() As Task(Of String)
        Return Await MakeCall(Function() 6)
    End Function
End Class
