' COM-visible object whose only callable method, closeWindow, runs the close action passed to its
' constructor.
Imports System.Windows.Forms
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class VideoFunctions
    Private closeVideoForm As Action
    Sub New(f As Action)
        closeVideoForm = f
    End Sub
    Public Sub closeWindow()
        closeVideoForm.Invoke()
    End Sub
End Class
