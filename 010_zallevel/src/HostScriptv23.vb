' Raises the reported version to 23 by overriding Version. Every other member comes unchanged from
' HostScriptv22 and its base classes.
Imports System.Threading.Tasks
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports calvovio.library
Imports zallevel.domain

''' <summary>
''' This version includes
''' - Version
''' </summary>
<System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(true)>
Public Class HostScriptv23
    Inherits HostScriptv22

    Public Overrides Async Function Version() As Task(Of String)
        Return Await MakeCall(Function() 23)
    End Function
End Class
