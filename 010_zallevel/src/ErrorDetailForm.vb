''' <summary>
''' Shows the full detail of an exception, for instance why an update could not be installed.
''' </summary>
Public Class ErrorDetailForm
    Inherits Form

    Public Property theException As Exception

    ''' <summary>
    ''' WordWrap is off and both scroll bars are on, so each stack-trace line stays whole.
    ''' </summary>
    Private ReadOnly detail As New TextBox With {
        .Dock = DockStyle.Fill,
        .Multiline = True,
        .ReadOnly = True,
        .ScrollBars = ScrollBars.Both,
        .WordWrap = False
    }

    Public Sub New()
        Dim closeButton As New Button With {.Text = "Close", .Dock = DockStyle.Bottom}
        AddHandler closeButton.Click, Sub() Close()

        Text = "Error detail"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(600, 400)
        CancelButton = closeButton
        Controls.Add(detail)
        Controls.Add(closeButton)
    End Sub

    ''' <summary>
    ''' The exception is read at Load, not in New, because callers set theException after
    ''' construction. If it is still Nothing, the title stays "Error detail" and the box stays
    ''' empty.
    ''' </summary>
    Private Sub ErrorDetailForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If theException IsNot Nothing Then
            Text = theException.Message
            detail.Text = theException.ToString()
        End If
    End Sub
End Class
