<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VideoCallForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.PinCheckBox = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.VideoPanel = New System.Windows.Forms.Panel()
        Me.webView = New Microsoft.Web.WebView2.WinForms.WebView2()
        Me.VideoPanel.SuspendLayout()
        CType(Me.webView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PinCheckBox
        '
        Me.PinCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PinCheckBox.Appearance = System.Windows.Forms.Appearance.Button
        Me.PinCheckBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(84, Byte), Integer))
        Me.PinCheckBox.BackgroundImage = My.Resources.Resources.pin_white
        Me.PinCheckBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PinCheckBox.CheckAlign = System.Drawing.ContentAlignment.BottomRight
        Me.PinCheckBox.Location = New System.Drawing.Point(356, 17)
        Me.PinCheckBox.Name = "PinCheckBox"
        Me.PinCheckBox.Size = New System.Drawing.Size(60, 69)
        Me.PinCheckBox.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.PinCheckBox, "Keep on top")
        Me.PinCheckBox.UseVisualStyleBackColor = False
        '
        'VideoPanel
        '
        Me.VideoPanel.Controls.Add(Me.PinCheckBox)
        Me.VideoPanel.Controls.Add(Me.webView)
        Me.VideoPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VideoPanel.Location = New System.Drawing.Point(0, 0)
        Me.VideoPanel.Name = "VideoPanel"
        Me.VideoPanel.Size = New System.Drawing.Size(432, 451)
        Me.VideoPanel.TabIndex = 2
        '
        'webView
        '
        Me.webView.AllowExternalDrop = True
        Me.webView.CreationProperties = Nothing
        Me.webView.DefaultBackgroundColor = System.Drawing.Color.White
        Me.webView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webView.Location = New System.Drawing.Point(0, 0)
        Me.webView.Name = "webView"
        Me.webView.Size = New System.Drawing.Size(432, 451)
        Me.webView.TabIndex = 2
        Me.webView.ZoomFactor = 1.0R
        '
        'VideoCallForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(432, 451)
        Me.Controls.Add(Me.VideoPanel)
        Me.Icon = My.Resources.Resources.evvovel_desktop_client
        Me.MinimumSize = New System.Drawing.Size(445, 481)
        Me.Name = "VideoCallForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Video Call"
        Me.VideoPanel.ResumeLayout(False)
        CType(Me.webView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PinCheckBox As CheckBox
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents VideoPanel As Panel
    Friend WithEvents webView As Microsoft.Web.WebView2.WinForms.WebView2
End Class
