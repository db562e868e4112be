''' <summary>
''' The About box of the browser's menu: product, version, copyright and description of the
''' running program.
''' </summary>
Public Class AboutForm
    Inherits Form

    Public Sub New()
        Dim info = My.Application.Info
        Dim details As New Label With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(12),
            .Text = String.Join(Environment.NewLine, info.ProductName, "Version " & info.Version.ToString(), info.Copyright, info.Description)
        }
        Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}
        AddHandler ok.Click, Sub() Close()

        Text = "About " & info.ProductName
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 160)
        ' The single OK button serves as both the accept and the cancel button, so Enter and
        ' Escape both close the box.
        AcceptButton = ok
        CancelButton = ok
        Controls.Add(details)
        Controls.Add(ok)
    End Sub
End Class
