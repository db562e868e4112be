<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BrowserForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BrowserForm))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.UpdateIsReadyPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.UpdateNowButton = New System.Windows.Forms.Button()
        Me.UpdateLaterButton = New System.Windows.Forms.Button()
        Me.NoUpdatesPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CloseNoUpdatesPanel = New System.Windows.Forms.PictureBox()
        Me.CannotInstallUpdatePanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.CannotInstallUpdateLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.CloseCannotInstallUpdatePanel = New System.Windows.Forms.PictureBox()
        Me.InstallationCompletePanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.SeparateToolstripFromTheRestPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.BrowserPanel = New System.Windows.Forms.Panel()
        Me.webView = New Microsoft.Web.WebView2.WinForms.WebView2()
        Me.ElementHost1 = New System.Windows.Forms.Integration.ElementHost()
        Me.StatusStrip1.SuspendLayout()
        Me.UpdateIsReadyPanel.SuspendLayout()
        Me.NoUpdatesPanel.SuspendLayout()
        CType(Me.CloseNoUpdatesPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CannotInstallUpdatePanel.SuspendLayout()
        CType(Me.CloseCannotInstallUpdatePanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.InstallationCompletePanel.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BrowserPanel.SuspendLayout()
        CType(Me.webView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripProgressBar1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 477)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(3, 0, 21, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(1164, 32)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(865, 25)
        Me.ToolStripStatusLabel1.Spring = True
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(225, 24)
        '
        'UpdateIsReadyPanel
        '
        Me.UpdateIsReadyPanel.AutoSize = True
        Me.UpdateIsReadyPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.UpdateIsReadyPanel.Controls.Add(Me.Label1)
        Me.UpdateIsReadyPanel.Controls.Add(Me.UpdateNowButton)
        Me.UpdateIsReadyPanel.Controls.Add(Me.UpdateLaterButton)
        Me.UpdateIsReadyPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.UpdateIsReadyPanel.Location = New System.Drawing.Point(0, 49)
        Me.UpdateIsReadyPanel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.UpdateIsReadyPanel.Name = "UpdateIsReadyPanel"
        Me.UpdateIsReadyPanel.Size = New System.Drawing.Size(1164, 47)
        Me.UpdateIsReadyPanel.TabIndex = 5
        Me.UpdateIsReadyPanel.Visible = False
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 2)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(584, 40)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Software update is ready to be installed.  Restart the Evvovel Desktop Client now " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "to complete the installation?"
        '
        'UpdateNowButton
        '
        Me.UpdateNowButton.Location = New System.Drawing.Point(596, 5)
        Me.UpdateNowButton.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.UpdateNowButton.Name = "UpdateNowButton"
        Me.UpdateNowButton.Size = New System.Drawing.Size(112, 35)
        Me.UpdateNowButton.TabIndex = 2
        Me.UpdateNowButton.Text = "Now"
        Me.UpdateNowButton.UseVisualStyleBackColor = True
        '
        'UpdateLaterButton
        '
        Me.UpdateLaterButton.Location = New System.Drawing.Point(716, 5)
        Me.UpdateLaterButton.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.UpdateLaterButton.Name = "UpdateLaterButton"
        Me.UpdateLaterButton.Size = New System.Drawing.Size(112, 35)
        Me.UpdateLaterButton.TabIndex = 3
        Me.UpdateLaterButton.Text = "Later"
        Me.UpdateLaterButton.UseVisualStyleBackColor = True
        '
        'NoUpdatesPanel
        '
        Me.NoUpdatesPanel.AutoSize = True
        Me.NoUpdatesPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.NoUpdatesPanel.Controls.Add(Me.Label2)
        Me.NoUpdatesPanel.Controls.Add(Me.CloseNoUpdatesPanel)
        Me.NoUpdatesPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.NoUpdatesPanel.Location = New System.Drawing.Point(0, 96)
        Me.NoUpdatesPanel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.NoUpdatesPanel.Name = "NoUpdatesPanel"
        Me.NoUpdatesPanel.Size = New System.Drawing.Size(1164, 37)
        Me.NoUpdatesPanel.TabIndex = 6
        Me.NoUpdatesPanel.Visible = False
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(4, 7)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(361, 20)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "You have the most recent version of this software!"
        '
        'CloseNoUpdatesPanel
        '
        Me.CloseNoUpdatesPanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseNoUpdatesPanel.Image = My.Resources.Resources.white_cross_on_black
        Me.CloseNoUpdatesPanel.Location = New System.Drawing.Point(373, 5)
        Me.CloseNoUpdatesPanel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CloseNoUpdatesPanel.Name = "CloseNoUpdatesPanel"
        Me.CloseNoUpdatesPanel.Size = New System.Drawing.Size(24, 25)
        Me.CloseNoUpdatesPanel.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.CloseNoUpdatesPanel.TabIndex = 3
        Me.CloseNoUpdatesPanel.TabStop = False
        '
        'CannotInstallUpdatePanel
        '
        Me.CannotInstallUpdatePanel.AutoSize = True
        Me.CannotInstallUpdatePanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.CannotInstallUpdatePanel.Controls.Add(Me.CannotInstallUpdateLinkLabel)
        Me.CannotInstallUpdatePanel.Controls.Add(Me.CloseCannotInstallUpdatePanel)
        Me.CannotInstallUpdatePanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.CannotInstallUpdatePanel.Location = New System.Drawing.Point(0, 133)
        Me.CannotInstallUpdatePanel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CannotInstallUpdatePanel.Name = "CannotInstallUpdatePanel"
        Me.CannotInstallUpdatePanel.Size = New System.Drawing.Size(1164, 37)
        Me.CannotInstallUpdatePanel.TabIndex = 7
        Me.CannotInstallUpdatePanel.Visible = False
        '
        'CannotInstallUpdateLinkLabel
        '
        Me.CannotInstallUpdateLinkLabel.AutoEllipsis = True
        Me.CannotInstallUpdateLinkLabel.AutoSize = True
        Me.CannotInstallUpdateLinkLabel.Dock = System.Windows.Forms.DockStyle.Left
        Me.CannotInstallUpdateLinkLabel.LinkArea = New System.Windows.Forms.LinkArea(59, 16)
        Me.CannotInstallUpdateLinkLabel.Location = New System.Drawing.Point(4, 0)
        Me.CannotInstallUpdateLinkLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.CannotInstallUpdateLinkLabel.Name = "CannotInstallUpdateLinkLabel"
        Me.CannotInstallUpdateLinkLabel.Size = New System.Drawing.Size(532, 35)
        Me.CannotInstallUpdateLinkLabel.TabIndex = 6
        Me.CannotInstallUpdateLinkLabel.TabStop = True
        Me.CannotInstallUpdateLinkLabel.Text = "A software update is available but it can't be installed.  More information."
        Me.CannotInstallUpdateLinkLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.CannotInstallUpdateLinkLabel.UseCompatibleTextRendering = True
        '
        'CloseCannotInstallUpdatePanel
        '
        Me.CloseCannotInstallUpdatePanel.Image = CType(resources.GetObject("CloseCannotInstallUpdatePanel.Image"), System.Drawing.Image)
        Me.CloseCannotInstallUpdatePanel.Location = New System.Drawing.Point(544, 5)
        Me.CloseCannotInstallUpdatePanel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CloseCannotInstallUpdatePanel.Name = "CloseCannotInstallUpdatePanel"
        Me.CloseCannotInstallUpdatePanel.Size = New System.Drawing.Size(24, 25)
        Me.CloseCannotInstallUpdatePanel.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.CloseCannotInstallUpdatePanel.TabIndex = 4
        Me.CloseCannotInstallUpdatePanel.TabStop = False
        '
        'InstallationCompletePanel
        '
        Me.InstallationCompletePanel.AutoSize = True
        Me.InstallationCompletePanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.InstallationCompletePanel.Controls.Add(Me.Label4)
        Me.InstallationCompletePanel.Controls.Add(Me.PictureBox1)
        Me.InstallationCompletePanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.InstallationCompletePanel.Location = New System.Drawing.Point(0, 170)
        Me.InstallationCompletePanel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.InstallationCompletePanel.Name = "InstallationCompletePanel"
        Me.InstallationCompletePanel.Size = New System.Drawing.Size(1164, 37)
        Me.InstallationCompletePanel.TabIndex = 8
        Me.InstallationCompletePanel.Visible = False
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(4, 7)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(301, 20)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Installation of software update completed"
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(313, 5)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(24, 25)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox1.TabIndex = 4
        Me.PictureBox1.TabStop = False
        '
        'SeparateToolstripFromTheRestPanel
        '
        Me.SeparateToolstripFromTheRestPanel.BackColor = System.Drawing.Color.Red
        Me.SeparateToolstripFromTheRestPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.SeparateToolstripFromTheRestPanel.Location = New System.Drawing.Point(0, 207)
        Me.SeparateToolstripFromTheRestPanel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.SeparateToolstripFromTheRestPanel.Name = "SeparateToolstripFromTheRestPanel"
        Me.SeparateToolstripFromTheRestPanel.Size = New System.Drawing.Size(1164, 8)
        Me.SeparateToolstripFromTheRestPanel.TabIndex = 9
        '
        'BrowserPanel
        '
        Me.BrowserPanel.AutoSize = True
        Me.BrowserPanel.Controls.Add(Me.webView)
        Me.BrowserPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BrowserPanel.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BrowserPanel.Location = New System.Drawing.Point(0, 215)
        Me.BrowserPanel.Name = "BrowserPanel"
        Me.BrowserPanel.Size = New System.Drawing.Size(1164, 262)
        Me.BrowserPanel.TabIndex = 1
        '
        'webView
        '
        Me.webView.AllowExternalDrop = True
        Me.webView.CreationProperties = Nothing
        Me.webView.DefaultBackgroundColor = System.Drawing.Color.White
        Me.webView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webView.Location = New System.Drawing.Point(0, 0)
        Me.webView.Name = "webView"
        Me.webView.Size = New System.Drawing.Size(1164, 262)
        Me.webView.TabIndex = 1
        Me.webView.ZoomFactor = 1.0R
        '
        'ElementHost1
        '
        Me.ElementHost1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(42, Byte), Integer), CType(CType(76, Byte), Integer))
        Me.ElementHost1.Cursor = System.Windows.Forms.Cursors.Default
        Me.ElementHost1.Dock = System.Windows.Forms.DockStyle.Top
        Me.ElementHost1.Location = New System.Drawing.Point(0, 0)
        Me.ElementHost1.Margin = New System.Windows.Forms.Padding(0)
        Me.ElementHost1.Name = "ElementHost1"
        Me.ElementHost1.Size = New System.Drawing.Size(1164, 49)
        Me.ElementHost1.TabIndex = 2
        Me.ElementHost1.Text = "ElementHost1"
        Me.ElementHost1.Child = Nothing
        '
        'BrowserForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1164, 509)
        Me.Controls.Add(Me.BrowserPanel)
        Me.Controls.Add(Me.SeparateToolstripFromTheRestPanel)
        Me.Controls.Add(Me.InstallationCompletePanel)
        Me.Controls.Add(Me.CannotInstallUpdatePanel)
        Me.Controls.Add(Me.NoUpdatesPanel)
        Me.Controls.Add(Me.UpdateIsReadyPanel)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ElementHost1)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "BrowserForm"
        Me.Text = "Evvovel Desktop Client"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.UpdateIsReadyPanel.ResumeLayout(False)
        Me.UpdateIsReadyPanel.PerformLayout()
        Me.NoUpdatesPanel.ResumeLayout(False)
        Me.NoUpdatesPanel.PerformLayout()
        CType(Me.CloseNoUpdatesPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CannotInstallUpdatePanel.ResumeLayout(False)
        Me.CannotInstallUpdatePanel.PerformLayout()
        CType(Me.CloseCannotInstallUpdatePanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.InstallationCompletePanel.ResumeLayout(False)
        Me.InstallationCompletePanel.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BrowserPanel.ResumeLayout(False)
        CType(Me.webView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents ToolStripProgressBar1 As ToolStripProgressBar
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents UpdateIsReadyPanel As FlowLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents UpdateNowButton As Button
    Friend WithEvents UpdateLaterButton As Button
    Friend WithEvents NoUpdatesPanel As FlowLayoutPanel
    Friend WithEvents Label2 As Label
    Friend WithEvents CloseNoUpdatesPanel As PictureBox
    Friend WithEvents CannotInstallUpdatePanel As FlowLayoutPanel
    Friend WithEvents CloseCannotInstallUpdatePanel As PictureBox
    Friend WithEvents InstallationCompletePanel As FlowLayoutPanel
    Friend WithEvents Label4 As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents SeparateToolstripFromTheRestPanel As FlowLayoutPanel
    Friend WithEvents CannotInstallUpdateLinkLabel As LinkLabel
    Friend WithEvents BrowserPanel As Panel
    Friend WithEvents ElementHost1 As System.Windows.Forms.Integration.ElementHost
    Friend WithEvents webView As Microsoft.Web.WebView2.WinForms.WebView2
End Class
