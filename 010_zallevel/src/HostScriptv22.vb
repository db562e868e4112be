' Reports version 22 to pages by overriding Version, and inherits every other page function from
' HostScriptv21.
Imports System.Runtime.InteropServices

''' <summary>
''' This version includes
''' - Version
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Public Class HostScriptv22
    Inherits HostScriptv21

    Public Overrides Async Function Version() As Task(Of String)
        Return Await MakeCall(Function() 22)
    End Function
End Class
