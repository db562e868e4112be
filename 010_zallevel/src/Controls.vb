Imports System.Runtime.CompilerServices

''' <summary>
''' Runs code on the thread that owns a control.
''' </summary>
Public Module Controls

    ''' <summary>
    ''' Runs the action on the control's thread and waits for it.
    ''' </summary>
    <Extension>
    Public Sub InvokeOnUiThread(control As Control, action As Action)
        If control.InvokeRequired Then
            control.Invoke(action)
        Else
            action()
        End If
    End Sub

    ''' <summary>
    ''' Queues the action on the control's thread without waiting when called from another thread.
    ''' </summary>
    <Extension>
    Public Sub BeginInvokeOnUiThread(control As Control, action As Action)
        If control.InvokeRequired Then
            control.BeginInvoke(action)
        Else
            action()
        End If
    End Sub

End Module
