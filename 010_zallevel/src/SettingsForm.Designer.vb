<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SettingsForm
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
		Me.TabControl1 = New System.Windows.Forms.TabControl()
		Me.ClinicalTabPage = New System.Windows.Forms.TabPage()
		Me.ClinicalSettings10_panel = New System.Windows.Forms.Panel()
		Me.ClinicalSettings10_Platform_field = New System.Windows.Forms.ComboBox()
		Me.Label30 = New System.Windows.Forms.Label()
		Me.ClinicalSettings10_Extra_field = New System.Windows.Forms.TextBox()
		Me.Label17 = New System.Windows.Forms.Label()
		Me.ClinicalSettings10_ConfirmPassword_field = New System.Windows.Forms.TextBox()
		Me.Label16 = New System.Windows.Forms.Label()
		Me.ClinicalSettings10_ChooseSystemPath_Button = New System.Windows.Forms.Button()
		Me.ClinicalSettings10_Password_field = New System.Windows.Forms.TextBox()
		Me.Label15 = New System.Windows.Forms.Label()
		Me.ClinicalSettings10_LoginName_field = New System.Windows.Forms.TextBox()
		Me.Label14 = New System.Windows.Forms.Label()
		Me.ClinicalSettings10_SystemPath_field = New System.Windows.Forms.TextBox()
		Me.Label9 = New System.Windows.Forms.Label()
		Me.ClinicalSettings23_panel = New System.Windows.Forms.Panel()
		Me.Label35 = New System.Windows.Forms.Label()
		Me.Label34 = New System.Windows.Forms.Label()
		Me.Label33 = New System.Windows.Forms.Label()
		Me.ClinicalSettings23_SupplierId_tag = New System.Windows.Forms.Label()
		Me.ClinicalSettings23_ConfirmPassword_field = New System.Windows.Forms.TextBox()
		Me.ClinicalSettings23_Password_field = New System.Windows.Forms.TextBox()
		Me.ClinicalSettings23_LoginName_field = New System.Windows.Forms.TextBox()
		Me.ClinicalSettings23_SupplierId_field = New System.Windows.Forms.ComboBox()
		Me.ClinicalSettings23_OrgCode_field = New System.Windows.Forms.TextBox()
		Me.ClinicalSettings23_Server_field = New System.Windows.Forms.TextBox()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.Label6 = New System.Windows.Forms.Label()
		Me.ClinicalSettings24_panel = New System.Windows.Forms.Panel()
		Me.ClinicalSettings24_Wales_field = New System.Windows.Forms.CheckBox()
		Me.ClinicalSettings24_Server_field = New System.Windows.Forms.ComboBox()
		Me.ClinicalSettings24_SupplierId_field = New System.Windows.Forms.ComboBox()
		Me.ClinicalSettings24_SupplierId_tag = New System.Windows.Forms.Label()
		Me.ClinicalSettings24_OrgCode_field = New System.Windows.Forms.TextBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.Label7 = New System.Windows.Forms.Label()
		Me.ClinicalSettings21_panel = New System.Windows.Forms.Panel()
		Me.ClinicalSettings21_VG_field = New System.Windows.Forms.TextBox()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.ClinicalSettings21_UCI_field = New System.Windows.Forms.TextBox()
		Me.ClinicalSettings21_Server_field = New System.Windows.Forms.TextBox()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.ClinicalSettings42_panel = New System.Windows.Forms.Panel()
		Me.Label31 = New System.Windows.Forms.Label()
		Me.ClinicalSettings42_secs_to_wait_field = New System.Windows.Forms.NumericUpDown()
		Me.Label28 = New System.Windows.Forms.Label()
		Me.ClinicalSettings42_api_key_field = New System.Windows.Forms.ComboBox()
		Me.ClinicalSettings42_device_id_reset_button = New System.Windows.Forms.Button()
		Me.ClinicalSettings42_device_id_field = New System.Windows.Forms.TextBox()
		Me.Label29 = New System.Windows.Forms.Label()
		Me.ClinicalSettings42_api_key_label = New System.Windows.Forms.Label()
		Me.ClinicalSettings42_Port_field = New System.Windows.Forms.TextBox()
		Me.ClinicalSettings42_Host_field = New System.Windows.Forms.TextBox()
		Me.Label13 = New System.Windows.Forms.Label()
		Me.Label27 = New System.Windows.Forms.Label()
		Me.Panel2 = New System.Windows.Forms.Panel()
		Me.ClinicalSystemLabel = New System.Windows.Forms.Label()
		Me.SelectClinicalSystem_Field = New System.Windows.Forms.ComboBox()
		Me.Panel1 = New System.Windows.Forms.Panel()
		Me.CancelButton = New System.Windows.Forms.Button()
		Me.OKButton = New System.Windows.Forms.Button()
		Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
		Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
		Me.TabControl1.SuspendLayout()
		Me.ClinicalTabPage.SuspendLayout()
		Me.ClinicalSettings10_panel.SuspendLayout()
		Me.ClinicalSettings23_panel.SuspendLayout()
		Me.ClinicalSettings24_panel.SuspendLayout()
		Me.ClinicalSettings21_panel.SuspendLayout()
		Me.ClinicalSettings42_panel.SuspendLayout()
		CType(Me.ClinicalSettings42_secs_to_wait_field, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.Panel2.SuspendLayout()
		Me.Panel1.SuspendLayout()
		CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'TabControl1
		'
		Me.TabControl1.Controls.Add(Me.ClinicalTabPage)
		Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
		Me.TabControl1.Location = New System.Drawing.Point(0, 0)
		Me.TabControl1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.TabControl1.Name = "TabControl1"
		Me.TabControl1.SelectedIndex = 0
		Me.TabControl1.Size = New System.Drawing.Size(526, 601)
		Me.TabControl1.TabIndex = 0
		'
		'ClinicalTabPage
		'
		Me.ClinicalTabPage.Controls.Add(Me.ClinicalSettings10_panel)
		Me.ClinicalTabPage.Controls.Add(Me.ClinicalSettings23_panel)
		Me.ClinicalTabPage.Controls.Add(Me.ClinicalSettings24_panel)
		Me.ClinicalTabPage.Controls.Add(Me.ClinicalSettings21_panel)
		Me.ClinicalTabPage.Controls.Add(Me.ClinicalSettings42_panel)
		Me.ClinicalTabPage.Controls.Add(Me.Panel2)
		Me.ClinicalTabPage.Location = New System.Drawing.Point(4, 29)
		Me.ClinicalTabPage.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalTabPage.Name = "ClinicalTabPage"
		Me.ClinicalTabPage.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalTabPage.Size = New System.Drawing.Size(518, 568)
		Me.ClinicalTabPage.TabIndex = 0
		Me.ClinicalTabPage.Text = "Connect to"
		Me.ClinicalTabPage.UseVisualStyleBackColor = True
		'
		'ClinicalSettings10_panel
		'
		Me.ClinicalSettings10_panel.Controls.Add(Me.ClinicalSettings10_Platform_field)
		Me.ClinicalSettings10_panel.Controls.Add(Me.Label30)
		Me.ClinicalSettings10_panel.Controls.Add(Me.ClinicalSettings10_Extra_field)
		Me.ClinicalSettings10_panel.Controls.Add(Me.Label17)
		Me.ClinicalSettings10_panel.Controls.Add(Me.ClinicalSettings10_ConfirmPassword_field)
		Me.ClinicalSettings10_panel.Controls.Add(Me.Label16)
		Me.ClinicalSettings10_panel.Controls.Add(Me.ClinicalSettings10_ChooseSystemPath_Button)
		Me.ClinicalSettings10_panel.Controls.Add(Me.ClinicalSettings10_Password_field)
		Me.ClinicalSettings10_panel.Controls.Add(Me.Label15)
		Me.ClinicalSettings10_panel.Controls.Add(Me.ClinicalSettings10_LoginName_field)
		Me.ClinicalSettings10_panel.Controls.Add(Me.Label14)
		Me.ClinicalSettings10_panel.Controls.Add(Me.ClinicalSettings10_SystemPath_field)
		Me.ClinicalSettings10_panel.Controls.Add(Me.Label9)
		Me.ClinicalSettings10_panel.Location = New System.Drawing.Point(4, 312)
		Me.ClinicalSettings10_panel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings10_panel.Name = "ClinicalSettings10_panel"
		Me.ClinicalSettings10_panel.Size = New System.Drawing.Size(501, 260)
		Me.ClinicalSettings10_panel.TabIndex = 7
		Me.ClinicalSettings10_panel.Visible = False
		'
		'ClinicalSettings10_Platform_field
		'
		Me.ClinicalSettings10_Platform_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings10_Platform_field.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.ClinicalSettings10_Platform_field.FormattingEnabled = True
		Me.ClinicalSettings10_Platform_field.Items.AddRange(New Object() {"Aeros aka Hosted Vision", "Vision LAN, DLM 485+", "Vision LAN, DLM < 485"})
		Me.ClinicalSettings10_Platform_field.Location = New System.Drawing.Point(158, 220)
		Me.ClinicalSettings10_Platform_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings10_Platform_field.Name = "ClinicalSettings10_Platform_field"
		Me.ClinicalSettings10_Platform_field.Size = New System.Drawing.Size(246, 28)
		Me.ClinicalSettings10_Platform_field.TabIndex = 18
		'
		'Label30
		'
		Me.Label30.AutoSize = True
		Me.Label30.Location = New System.Drawing.Point(8, 225)
		Me.Label30.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label30.Name = "Label30"
		Me.Label30.Size = New System.Drawing.Size(72, 20)
		Me.Label30.TabIndex = 17
		Me.Label30.Text = "Platform:"
		'
		'ClinicalSettings10_Extra_field
		'
		Me.ClinicalSettings10_Extra_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings10_Extra_field.Location = New System.Drawing.Point(158, 175)
		Me.ClinicalSettings10_Extra_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings10_Extra_field.Name = "ClinicalSettings10_Extra_field"
		Me.ClinicalSettings10_Extra_field.Size = New System.Drawing.Size(319, 26)
		Me.ClinicalSettings10_Extra_field.TabIndex = 16
		'
		'Label17
		'
		Me.Label17.AutoSize = True
		Me.Label17.Location = New System.Drawing.Point(8, 181)
		Me.Label17.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label17.Name = "Label17"
		Me.Label17.Size = New System.Drawing.Size(129, 20)
		Me.Label17.TabIndex = 15
		Me.Label17.Text = "Extended Prop's:"
		'
		'ClinicalSettings10_ConfirmPassword_field
		'
		Me.ClinicalSettings10_ConfirmPassword_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings10_ConfirmPassword_field.Location = New System.Drawing.Point(158, 134)
		Me.ClinicalSettings10_ConfirmPassword_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings10_ConfirmPassword_field.Name = "ClinicalSettings10_ConfirmPassword_field"
		Me.ClinicalSettings10_ConfirmPassword_field.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.ClinicalSettings10_ConfirmPassword_field.Size = New System.Drawing.Size(246, 26)
		Me.ClinicalSettings10_ConfirmPassword_field.TabIndex = 14
		'
		'Label16
		'
		Me.Label16.AutoSize = True
		Me.Label16.Location = New System.Drawing.Point(8, 139)
		Me.Label16.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label16.Name = "Label16"
		Me.Label16.Size = New System.Drawing.Size(141, 20)
		Me.Label16.TabIndex = 13
		Me.Label16.Text = "Confirm Password:"
		'
		'ClinicalSettings10_ChooseSystemPath_Button
		'
		Me.ClinicalSettings10_ChooseSystemPath_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings10_ChooseSystemPath_Button.Image = My.Resources.Resources.folder_horizontal_open
		Me.ClinicalSettings10_ChooseSystemPath_Button.Location = New System.Drawing.Point(433, 1)
		Me.ClinicalSettings10_ChooseSystemPath_Button.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings10_ChooseSystemPath_Button.Name = "ClinicalSettings10_ChooseSystemPath_Button"
		Me.ClinicalSettings10_ChooseSystemPath_Button.Size = New System.Drawing.Size(45, 35)
		Me.ClinicalSettings10_ChooseSystemPath_Button.TabIndex = 5
		Me.ClinicalSettings10_ChooseSystemPath_Button.UseVisualStyleBackColor = True
		'
		'ClinicalSettings10_Password_field
		'
		Me.ClinicalSettings10_Password_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings10_Password_field.Location = New System.Drawing.Point(158, 89)
		Me.ClinicalSettings10_Password_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings10_Password_field.Name = "ClinicalSettings10_Password_field"
		Me.ClinicalSettings10_Password_field.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.ClinicalSettings10_Password_field.Size = New System.Drawing.Size(246, 26)
		Me.ClinicalSettings10_Password_field.TabIndex = 8
		'
		'Label15
		'
		Me.Label15.AutoSize = True
		Me.Label15.Location = New System.Drawing.Point(8, 95)
		Me.Label15.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label15.Name = "Label15"
		Me.Label15.Size = New System.Drawing.Size(82, 20)
		Me.Label15.TabIndex = 7
		Me.Label15.Text = "Password:"
		'
		'ClinicalSettings10_LoginName_field
		'
		Me.ClinicalSettings10_LoginName_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings10_LoginName_field.Location = New System.Drawing.Point(158, 46)
		Me.ClinicalSettings10_LoginName_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings10_LoginName_field.Name = "ClinicalSettings10_LoginName_field"
		Me.ClinicalSettings10_LoginName_field.Size = New System.Drawing.Size(246, 26)
		Me.ClinicalSettings10_LoginName_field.TabIndex = 6
		'
		'Label14
		'
		Me.Label14.AutoSize = True
		Me.Label14.Location = New System.Drawing.Point(8, 52)
		Me.Label14.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label14.Name = "Label14"
		Me.Label14.Size = New System.Drawing.Size(98, 20)
		Me.Label14.TabIndex = 5
		Me.Label14.Text = "Login Name:"
		'
		'ClinicalSettings10_SystemPath_field
		'
		Me.ClinicalSettings10_SystemPath_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings10_SystemPath_field.Location = New System.Drawing.Point(158, 2)
		Me.ClinicalSettings10_SystemPath_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings10_SystemPath_field.Name = "ClinicalSettings10_SystemPath_field"
		Me.ClinicalSettings10_SystemPath_field.Size = New System.Drawing.Size(246, 26)
		Me.ClinicalSettings10_SystemPath_field.TabIndex = 4
		'
		'Label9
		'
		Me.Label9.AutoSize = True
		Me.Label9.Location = New System.Drawing.Point(8, 9)
		Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label9.Name = "Label9"
		Me.Label9.Size = New System.Drawing.Size(103, 20)
		Me.Label9.TabIndex = 0
		Me.Label9.Text = "System Path:"
		'
		'ClinicalSettings23_panel
		'
		Me.ClinicalSettings23_panel.Controls.Add(Me.Label35)
		Me.ClinicalSettings23_panel.Controls.Add(Me.Label34)
		Me.ClinicalSettings23_panel.Controls.Add(Me.Label33)
		Me.ClinicalSettings23_panel.Controls.Add(Me.ClinicalSettings23_SupplierId_tag)
		Me.ClinicalSettings23_panel.Controls.Add(Me.ClinicalSettings23_ConfirmPassword_field)
		Me.ClinicalSettings23_panel.Controls.Add(Me.ClinicalSettings23_Password_field)
		Me.ClinicalSettings23_panel.Controls.Add(Me.ClinicalSettings23_LoginName_field)
		Me.ClinicalSettings23_panel.Controls.Add(Me.ClinicalSettings23_SupplierId_field)
		Me.ClinicalSettings23_panel.Controls.Add(Me.ClinicalSettings23_OrgCode_field)
		Me.ClinicalSettings23_panel.Controls.Add(Me.ClinicalSettings23_Server_field)
		Me.ClinicalSettings23_panel.Controls.Add(Me.Label5)
		Me.ClinicalSettings23_panel.Controls.Add(Me.Label6)
		Me.ClinicalSettings23_panel.Location = New System.Drawing.Point(4, 209)
		Me.ClinicalSettings23_panel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings23_panel.Name = "ClinicalSettings23_panel"
		Me.ClinicalSettings23_panel.Size = New System.Drawing.Size(501, 244)
		Me.ClinicalSettings23_panel.TabIndex = 5
		Me.ClinicalSettings23_panel.Visible = False
		'
		'Label35
		'
		Me.Label35.AutoSize = True
		Me.Label35.Location = New System.Drawing.Point(8, 160)
		Me.Label35.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label35.Name = "Label35"
		Me.Label35.Size = New System.Drawing.Size(138, 20)
		Me.Label35.TabIndex = 23
		Me.Label35.Text = "Password confirm:"
		'
		'Label34
		'
		Me.Label34.AutoSize = True
		Me.Label34.Location = New System.Drawing.Point(9, 121)
		Me.Label34.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label34.Name = "Label34"
		Me.Label34.Size = New System.Drawing.Size(82, 20)
		Me.Label34.TabIndex = 22
		Me.Label34.Text = "Password:"
		'
		'Label33
		'
		Me.Label33.AutoSize = True
		Me.Label33.Location = New System.Drawing.Point(8, 84)
		Me.Label33.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label33.Name = "Label33"
		Me.Label33.Size = New System.Drawing.Size(87, 20)
		Me.Label33.TabIndex = 21
		Me.Label33.Text = "Username:"
		'
		'ClinicalSettings23_SupplierId_tag
		'
		Me.ClinicalSettings23_SupplierId_tag.AutoSize = True
		Me.ClinicalSettings23_SupplierId_tag.Location = New System.Drawing.Point(9, 199)
		Me.ClinicalSettings23_SupplierId_tag.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.ClinicalSettings23_SupplierId_tag.Name = "ClinicalSettings23_SupplierId_tag"
		Me.ClinicalSettings23_SupplierId_tag.Size = New System.Drawing.Size(87, 20)
		Me.ClinicalSettings23_SupplierId_tag.TabIndex = 20
		Me.ClinicalSettings23_SupplierId_tag.Text = "Supplier id:"
		'
		'ClinicalSettings23_ConfirmPassword_field
		'
		Me.ClinicalSettings23_ConfirmPassword_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings23_ConfirmPassword_field.Location = New System.Drawing.Point(158, 156)
		Me.ClinicalSettings23_ConfirmPassword_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings23_ConfirmPassword_field.Name = "ClinicalSettings23_ConfirmPassword_field"
		Me.ClinicalSettings23_ConfirmPassword_field.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.ClinicalSettings23_ConfirmPassword_field.Size = New System.Drawing.Size(314, 26)
		Me.ClinicalSettings23_ConfirmPassword_field.TabIndex = 19
		'
		'ClinicalSettings23_Password_field
		'
		Me.ClinicalSettings23_Password_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings23_Password_field.Location = New System.Drawing.Point(158, 118)
		Me.ClinicalSettings23_Password_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings23_Password_field.Name = "ClinicalSettings23_Password_field"
		Me.ClinicalSettings23_Password_field.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.ClinicalSettings23_Password_field.Size = New System.Drawing.Size(314, 26)
		Me.ClinicalSettings23_Password_field.TabIndex = 19
		'
		'ClinicalSettings23_LoginName_field
		'
		Me.ClinicalSettings23_LoginName_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings23_LoginName_field.Location = New System.Drawing.Point(158, 80)
		Me.ClinicalSettings23_LoginName_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings23_LoginName_field.Name = "ClinicalSettings23_LoginName_field"
		Me.ClinicalSettings23_LoginName_field.Size = New System.Drawing.Size(314, 26)
		Me.ClinicalSettings23_LoginName_field.TabIndex = 19
		'
		'ClinicalSettings23_SupplierId_field
		'
		Me.ClinicalSettings23_SupplierId_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings23_SupplierId_field.Location = New System.Drawing.Point(158, 195)
		Me.ClinicalSettings23_SupplierId_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings23_SupplierId_field.Name = "ClinicalSettings23_SupplierId_field"
		Me.ClinicalSettings23_SupplierId_field.Size = New System.Drawing.Size(314, 28)
		Me.ClinicalSettings23_SupplierId_field.TabIndex = 10
		Me.ClinicalSettings23_SupplierId_field.Visible = False
		'
		'ClinicalSettings23_OrgCode_field
		'
		Me.ClinicalSettings23_OrgCode_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings23_OrgCode_field.Location = New System.Drawing.Point(158, 42)
		Me.ClinicalSettings23_OrgCode_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings23_OrgCode_field.Name = "ClinicalSettings23_OrgCode_field"
		Me.ClinicalSettings23_OrgCode_field.Size = New System.Drawing.Size(314, 26)
		Me.ClinicalSettings23_OrgCode_field.TabIndex = 3
		'
		'ClinicalSettings23_Server_field
		'
		Me.ClinicalSettings23_Server_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings23_Server_field.Location = New System.Drawing.Point(158, 5)
		Me.ClinicalSettings23_Server_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings23_Server_field.Name = "ClinicalSettings23_Server_field"
		Me.ClinicalSettings23_Server_field.Size = New System.Drawing.Size(314, 26)
		Me.ClinicalSettings23_Server_field.TabIndex = 2
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Location = New System.Drawing.Point(9, 46)
		Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(83, 20)
		Me.Label5.TabIndex = 1
		Me.Label5.Text = "Database:"
		'
		'Label6
		'
		Me.Label6.AutoSize = True
		Me.Label6.Location = New System.Drawing.Point(8, 9)
		Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(122, 20)
		Me.Label6.TabIndex = 0
		Me.Label6.Text = "Server Address:"
		'
		'ClinicalSettings24_panel
		'
		Me.ClinicalSettings24_panel.Controls.Add(Me.ClinicalSettings24_Wales_field)
		Me.ClinicalSettings24_panel.Controls.Add(Me.ClinicalSettings24_Server_field)
		Me.ClinicalSettings24_panel.Controls.Add(Me.ClinicalSettings24_SupplierId_field)
		Me.ClinicalSettings24_panel.Controls.Add(Me.ClinicalSettings24_SupplierId_tag)
		Me.ClinicalSettings24_panel.Controls.Add(Me.ClinicalSettings24_OrgCode_field)
		Me.ClinicalSettings24_panel.Controls.Add(Me.Label4)
		Me.ClinicalSettings24_panel.Controls.Add(Me.Label7)
		Me.ClinicalSettings24_panel.Location = New System.Drawing.Point(4, 325)
		Me.ClinicalSettings24_panel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings24_panel.Name = "ClinicalSettings24_panel"
		Me.ClinicalSettings24_panel.Size = New System.Drawing.Size(501, 184)
		Me.ClinicalSettings24_panel.TabIndex = 6
		Me.ClinicalSettings24_panel.Visible = False
		'
		'ClinicalSettings24_Wales_field
		'
		Me.ClinicalSettings24_Wales_field.AutoSize = True
		Me.ClinicalSettings24_Wales_field.Location = New System.Drawing.Point(140, 141)
		Me.ClinicalSettings24_Wales_field.Name = "ClinicalSettings24_Wales_field"
		Me.ClinicalSettings24_Wales_field.Size = New System.Drawing.Size(79, 24)
		Me.ClinicalSettings24_Wales_field.TabIndex = 11
		Me.ClinicalSettings24_Wales_field.Text = "Wales"
		Me.ClinicalSettings24_Wales_field.UseVisualStyleBackColor = True
		Me.ClinicalSettings24_Wales_field.Visible = False
		'
		'ClinicalSettings24_Server_field
		'
		Me.ClinicalSettings24_Server_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings24_Server_field.Location = New System.Drawing.Point(140, 9)
		Me.ClinicalSettings24_Server_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings24_Server_field.Name = "ClinicalSettings24_Server_field"
		Me.ClinicalSettings24_Server_field.Size = New System.Drawing.Size(332, 28)
		Me.ClinicalSettings24_Server_field.TabIndex = 10
		'
		'ClinicalSettings24_SupplierId_field
		'
		Me.ClinicalSettings24_SupplierId_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings24_SupplierId_field.Location = New System.Drawing.Point(140, 102)
		Me.ClinicalSettings24_SupplierId_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings24_SupplierId_field.Name = "ClinicalSettings24_SupplierId_field"
		Me.ClinicalSettings24_SupplierId_field.Size = New System.Drawing.Size(332, 28)
		Me.ClinicalSettings24_SupplierId_field.TabIndex = 9
		Me.ClinicalSettings24_SupplierId_field.Visible = False
		'
		'ClinicalSettings24_SupplierId_tag
		'
		Me.ClinicalSettings24_SupplierId_tag.AutoSize = True
		Me.ClinicalSettings24_SupplierId_tag.Location = New System.Drawing.Point(8, 108)
		Me.ClinicalSettings24_SupplierId_tag.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.ClinicalSettings24_SupplierId_tag.Name = "ClinicalSettings24_SupplierId_tag"
		Me.ClinicalSettings24_SupplierId_tag.Size = New System.Drawing.Size(89, 20)
		Me.ClinicalSettings24_SupplierId_tag.TabIndex = 4
		Me.ClinicalSettings24_SupplierId_tag.Text = "Supplier Id:"
		'
		'ClinicalSettings24_OrgCode_field
		'
		Me.ClinicalSettings24_OrgCode_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings24_OrgCode_field.Location = New System.Drawing.Point(140, 58)
		Me.ClinicalSettings24_OrgCode_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings24_OrgCode_field.Name = "ClinicalSettings24_OrgCode_field"
		Me.ClinicalSettings24_OrgCode_field.Size = New System.Drawing.Size(332, 26)
		Me.ClinicalSettings24_OrgCode_field.TabIndex = 3
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(8, 61)
		Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(127, 20)
		Me.Label4.TabIndex = 1
		Me.Label4.Text = "EMIS Site Code:"
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.Location = New System.Drawing.Point(8, 9)
		Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(122, 20)
		Me.Label7.TabIndex = 0
		Me.Label7.Text = "Server Address:"
		'
		'ClinicalSettings21_panel
		'
		Me.ClinicalSettings21_panel.Controls.Add(Me.ClinicalSettings21_VG_field)
		Me.ClinicalSettings21_panel.Controls.Add(Me.Label3)
		Me.ClinicalSettings21_panel.Controls.Add(Me.ClinicalSettings21_UCI_field)
		Me.ClinicalSettings21_panel.Controls.Add(Me.ClinicalSettings21_Server_field)
		Me.ClinicalSettings21_panel.Controls.Add(Me.Label2)
		Me.ClinicalSettings21_panel.Controls.Add(Me.Label1)
		Me.ClinicalSettings21_panel.Location = New System.Drawing.Point(4, 78)
		Me.ClinicalSettings21_panel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings21_panel.Name = "ClinicalSettings21_panel"
		Me.ClinicalSettings21_panel.Size = New System.Drawing.Size(505, 106)
		Me.ClinicalSettings21_panel.TabIndex = 4
		Me.ClinicalSettings21_panel.Visible = False
		'
		'ClinicalSettings21_VG_field
		'
		Me.ClinicalSettings21_VG_field.Location = New System.Drawing.Point(357, 58)
		Me.ClinicalSettings21_VG_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings21_VG_field.MaxLength = 3
		Me.ClinicalSettings21_VG_field.Name = "ClinicalSettings21_VG_field"
		Me.ClinicalSettings21_VG_field.Size = New System.Drawing.Size(62, 26)
		Me.ClinicalSettings21_VG_field.TabIndex = 5
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Location = New System.Drawing.Point(246, 61)
		Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(116, 20)
		Me.Label3.TabIndex = 4
		Me.Label3.Text = "Volume Group:"
		'
		'ClinicalSettings21_UCI_field
		'
		Me.ClinicalSettings21_UCI_field.Location = New System.Drawing.Point(140, 58)
		Me.ClinicalSettings21_UCI_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings21_UCI_field.MaxLength = 3
		Me.ClinicalSettings21_UCI_field.Name = "ClinicalSettings21_UCI_field"
		Me.ClinicalSettings21_UCI_field.Size = New System.Drawing.Size(62, 26)
		Me.ClinicalSettings21_UCI_field.TabIndex = 3
		'
		'ClinicalSettings21_Server_field
		'
		Me.ClinicalSettings21_Server_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings21_Server_field.Location = New System.Drawing.Point(140, 5)
		Me.ClinicalSettings21_Server_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings21_Server_field.Name = "ClinicalSettings21_Server_field"
		Me.ClinicalSettings21_Server_field.Size = New System.Drawing.Size(342, 26)
		Me.ClinicalSettings21_Server_field.TabIndex = 2
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(8, 61)
		Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(41, 20)
		Me.Label2.TabIndex = 1
		Me.Label2.Text = "UCI:"
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(8, 9)
		Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(122, 20)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Server Address:"
		'
		'ClinicalSettings42_panel
		'
		Me.ClinicalSettings42_panel.Controls.Add(Me.Label31)
		Me.ClinicalSettings42_panel.Controls.Add(Me.ClinicalSettings42_secs_to_wait_field)
		Me.ClinicalSettings42_panel.Controls.Add(Me.Label28)
		Me.ClinicalSettings42_panel.Controls.Add(Me.ClinicalSettings42_api_key_field)
		Me.ClinicalSettings42_panel.Controls.Add(Me.ClinicalSettings42_device_id_reset_button)
		Me.ClinicalSettings42_panel.Controls.Add(Me.ClinicalSettings42_device_id_field)
		Me.ClinicalSettings42_panel.Controls.Add(Me.Label29)
		Me.ClinicalSettings42_panel.Controls.Add(Me.ClinicalSettings42_api_key_label)
		Me.ClinicalSettings42_panel.Controls.Add(Me.ClinicalSettings42_Port_field)
		Me.ClinicalSettings42_panel.Controls.Add(Me.ClinicalSettings42_Host_field)
		Me.ClinicalSettings42_panel.Controls.Add(Me.Label13)
		Me.ClinicalSettings42_panel.Controls.Add(Me.Label27)
		Me.ClinicalSettings42_panel.Location = New System.Drawing.Point(57, 194)
		Me.ClinicalSettings42_panel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings42_panel.Name = "ClinicalSettings42_panel"
		Me.ClinicalSettings42_panel.Size = New System.Drawing.Size(396, 320)
		Me.ClinicalSettings42_panel.TabIndex = 8
		Me.ClinicalSettings42_panel.Visible = False
		'
		'Label31
		'
		Me.Label31.AutoSize = True
		Me.Label31.Location = New System.Drawing.Point(210, 128)
		Me.Label31.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label31.Name = "Label31"
		Me.Label31.Size = New System.Drawing.Size(184, 20)
		Me.Label31.TabIndex = 10
		Me.Label31.Text = "seconds - min:5 max:120"
		'
		'ClinicalSettings42_secs_to_wait_field
		'
		Me.ClinicalSettings42_secs_to_wait_field.Location = New System.Drawing.Point(140, 125)
		Me.ClinicalSettings42_secs_to_wait_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings42_secs_to_wait_field.Maximum = New Decimal(New Integer() {120, 0, 0, 0})
		Me.ClinicalSettings42_secs_to_wait_field.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
		Me.ClinicalSettings42_secs_to_wait_field.Name = "ClinicalSettings42_secs_to_wait_field"
		Me.ClinicalSettings42_secs_to_wait_field.Size = New System.Drawing.Size(66, 26)
		Me.ClinicalSettings42_secs_to_wait_field.TabIndex = 7
		Me.ClinicalSettings42_secs_to_wait_field.Value = New Decimal(New Integer() {30, 0, 0, 0})
		'
		'Label28
		'
		Me.Label28.AutoSize = True
		Me.Label28.Location = New System.Drawing.Point(8, 128)
		Me.Label28.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label28.Name = "Label28"
		Me.Label28.Size = New System.Drawing.Size(70, 20)
		Me.Label28.TabIndex = 8
		Me.Label28.Text = "Timeout:"
		'
		'ClinicalSettings42_api_key_field
		'
		Me.ClinicalSettings42_api_key_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings42_api_key_field.FormattingEnabled = True
		Me.ClinicalSettings42_api_key_field.Location = New System.Drawing.Point(140, 166)
		Me.ClinicalSettings42_api_key_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings42_api_key_field.Name = "ClinicalSettings42_api_key_field"
		Me.ClinicalSettings42_api_key_field.Size = New System.Drawing.Size(228, 28)
		Me.ClinicalSettings42_api_key_field.TabIndex = 8
		Me.ClinicalSettings42_api_key_field.Visible = False
		'
		'ClinicalSettings42_device_id_reset_button
		'
		Me.ClinicalSettings42_device_id_reset_button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings42_device_id_reset_button.Image = My.Resources.Resources.arrow_circle
		Me.ClinicalSettings42_device_id_reset_button.Location = New System.Drawing.Point(332, 81)
		Me.ClinicalSettings42_device_id_reset_button.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings42_device_id_reset_button.Name = "ClinicalSettings42_device_id_reset_button"
		Me.ClinicalSettings42_device_id_reset_button.Size = New System.Drawing.Size(37, 35)
		Me.ClinicalSettings42_device_id_reset_button.TabIndex = 6
		Me.ClinicalSettings42_device_id_reset_button.UseVisualStyleBackColor = True
		'
		'ClinicalSettings42_device_id_field
		'
		Me.ClinicalSettings42_device_id_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings42_device_id_field.Location = New System.Drawing.Point(140, 82)
		Me.ClinicalSettings42_device_id_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings42_device_id_field.Name = "ClinicalSettings42_device_id_field"
		Me.ClinicalSettings42_device_id_field.ReadOnly = True
		Me.ClinicalSettings42_device_id_field.Size = New System.Drawing.Size(181, 26)
		Me.ClinicalSettings42_device_id_field.TabIndex = 5
		'
		'Label29
		'
		Me.Label29.AutoSize = True
		Me.Label29.Location = New System.Drawing.Point(8, 88)
		Me.Label29.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label29.Name = "Label29"
		Me.Label29.Size = New System.Drawing.Size(79, 20)
		Me.Label29.TabIndex = 6
		Me.Label29.Text = "Device Id:"
		'
		'ClinicalSettings42_api_key_label
		'
		Me.ClinicalSettings42_api_key_label.AutoSize = True
		Me.ClinicalSettings42_api_key_label.Location = New System.Drawing.Point(8, 171)
		Me.ClinicalSettings42_api_key_label.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.ClinicalSettings42_api_key_label.Name = "ClinicalSettings42_api_key_label"
		Me.ClinicalSettings42_api_key_label.Size = New System.Drawing.Size(69, 20)
		Me.ClinicalSettings42_api_key_label.TabIndex = 4
		Me.ClinicalSettings42_api_key_label.Text = "API Key:"
		Me.ClinicalSettings42_api_key_label.Visible = False
		'
		'ClinicalSettings42_Port_field
		'
		Me.ClinicalSettings42_Port_field.Location = New System.Drawing.Point(140, 45)
		Me.ClinicalSettings42_Port_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings42_Port_field.MaxLength = 5
		Me.ClinicalSettings42_Port_field.Name = "ClinicalSettings42_Port_field"
		Me.ClinicalSettings42_Port_field.ReadOnly = True
		Me.ClinicalSettings42_Port_field.Size = New System.Drawing.Size(120, 26)
		Me.ClinicalSettings42_Port_field.TabIndex = 3
		Me.ClinicalSettings42_Port_field.Text = "40700"
		'
		'ClinicalSettings42_Host_field
		'
		Me.ClinicalSettings42_Host_field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ClinicalSettings42_Host_field.Location = New System.Drawing.Point(140, 5)
		Me.ClinicalSettings42_Host_field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ClinicalSettings42_Host_field.Name = "ClinicalSettings42_Host_field"
		Me.ClinicalSettings42_Host_field.ReadOnly = True
		Me.ClinicalSettings42_Host_field.Size = New System.Drawing.Size(228, 26)
		Me.ClinicalSettings42_Host_field.TabIndex = 2
		Me.ClinicalSettings42_Host_field.Text = "127.0.0.1"
		'
		'Label13
		'
		Me.Label13.AutoSize = True
		Me.Label13.Location = New System.Drawing.Point(8, 49)
		Me.Label13.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label13.Name = "Label13"
		Me.Label13.Size = New System.Drawing.Size(42, 20)
		Me.Label13.TabIndex = 1
		Me.Label13.Text = "Port:"
		'
		'Label27
		'
		Me.Label27.AutoSize = True
		Me.Label27.Location = New System.Drawing.Point(8, 9)
		Me.Label27.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.Label27.Name = "Label27"
		Me.Label27.Size = New System.Drawing.Size(47, 20)
		Me.Label27.TabIndex = 0
		Me.Label27.Text = "Host:"
		'
		'Panel2
		'
		Me.Panel2.Controls.Add(Me.ClinicalSystemLabel)
		Me.Panel2.Controls.Add(Me.SelectClinicalSystem_Field)
		Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
		Me.Panel2.Location = New System.Drawing.Point(4, 5)
		Me.Panel2.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.Panel2.Name = "Panel2"
		Me.Panel2.Size = New System.Drawing.Size(510, 62)
		Me.Panel2.TabIndex = 2
		'
		'ClinicalSystemLabel
		'
		Me.ClinicalSystemLabel.AutoSize = True
		Me.ClinicalSystemLabel.Location = New System.Drawing.Point(9, 15)
		Me.ClinicalSystemLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.ClinicalSystemLabel.Name = "ClinicalSystemLabel"
		Me.ClinicalSystemLabel.Size = New System.Drawing.Size(66, 20)
		Me.ClinicalSystemLabel.TabIndex = 3
		Me.ClinicalSystemLabel.Text = "System:"
		'
		'SelectClinicalSystem_Field
		'
		Me.SelectClinicalSystem_Field.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SelectClinicalSystem_Field.CausesValidation = False
		Me.SelectClinicalSystem_Field.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.SelectClinicalSystem_Field.FormattingEnabled = True
		Me.SelectClinicalSystem_Field.Location = New System.Drawing.Point(84, 11)
		Me.SelectClinicalSystem_Field.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.SelectClinicalSystem_Field.Name = "SelectClinicalSystem_Field"
		Me.SelectClinicalSystem_Field.Size = New System.Drawing.Size(418, 28)
		Me.SelectClinicalSystem_Field.TabIndex = 2
		'
		'Panel1
		'
		Me.Panel1.CausesValidation = False
		Me.Panel1.Controls.Add(Me.CancelButton)
		Me.Panel1.Controls.Add(Me.OKButton)
		Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.Panel1.Location = New System.Drawing.Point(0, 601)
		Me.Panel1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(526, 51)
		Me.Panel1.TabIndex = 2
		'
		'CancelButton
		'
		Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.CancelButton.CausesValidation = False
		Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.CancelButton.Location = New System.Drawing.Point(405, 9)
		Me.CancelButton.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.CancelButton.Name = "CancelButton"
		Me.CancelButton.Size = New System.Drawing.Size(114, 35)
		Me.CancelButton.TabIndex = 1
		Me.CancelButton.Text = "Cancel"
		Me.CancelButton.UseVisualStyleBackColor = True
		'
		'OKButton
		'
		Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.OKButton.Location = New System.Drawing.Point(284, 9)
		Me.OKButton.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.OKButton.Name = "OKButton"
		Me.OKButton.Size = New System.Drawing.Size(114, 35)
		Me.OKButton.TabIndex = 0
		Me.OKButton.Text = "OK"
		Me.OKButton.UseVisualStyleBackColor = True
		'
		'ErrorProvider1
		'
		Me.ErrorProvider1.ContainerControl = Me
		'
		'SettingsForm
		'
		Me.AcceptButton = Me.OKButton
		Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
		Me.ClientSize = New System.Drawing.Size(526, 652)
		Me.Controls.Add(Me.TabControl1)
		Me.Controls.Add(Me.Panel1)
		Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "SettingsForm"
		Me.Text = "Settings"
		Me.TabControl1.ResumeLayout(False)
		Me.ClinicalTabPage.ResumeLayout(False)
		Me.ClinicalSettings10_panel.ResumeLayout(False)
		Me.ClinicalSettings10_panel.PerformLayout()
		Me.ClinicalSettings23_panel.ResumeLayout(False)
		Me.ClinicalSettings23_panel.PerformLayout()
		Me.ClinicalSettings24_panel.ResumeLayout(False)
		Me.ClinicalSettings24_panel.PerformLayout()
		Me.ClinicalSettings21_panel.ResumeLayout(False)
		Me.ClinicalSettings21_panel.PerformLayout()
		Me.ClinicalSettings42_panel.ResumeLayout(False)
		Me.ClinicalSettings42_panel.PerformLayout()
		CType(Me.ClinicalSettings42_secs_to_wait_field, System.ComponentModel.ISupportInitialize).EndInit()
		Me.Panel2.ResumeLayout(False)
		Me.Panel2.PerformLayout()
		Me.Panel1.ResumeLayout(False)
		CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub

	Friend WithEvents TabControl1 As TabControl
	Friend WithEvents ClinicalTabPage As TabPage
	Friend WithEvents Panel1 As Panel
	Friend WithEvents CancelButton As Button
	Friend WithEvents OKButton As Button
	Friend WithEvents ClinicalSettings21_panel As Panel
	Friend WithEvents ClinicalSettings21_Server_field As TextBox
	Friend WithEvents Label2 As Label
	Friend WithEvents Label1 As Label
	Friend WithEvents Panel2 As Panel
	Friend WithEvents ClinicalSystemLabel As Label
	Friend WithEvents SelectClinicalSystem_Field As ComboBox
	Friend WithEvents ClinicalSettings24_panel As Panel
	Friend WithEvents ClinicalSettings24_OrgCode_field As TextBox
	Friend WithEvents Label4 As Label
	Friend WithEvents Label7 As Label
	Friend WithEvents ClinicalSettings23_panel As Panel
	Friend WithEvents ClinicalSettings23_OrgCode_field As TextBox
	Friend WithEvents ClinicalSettings23_Server_field As TextBox
	Friend WithEvents Label5 As Label
	Friend WithEvents Label6 As Label
	Friend WithEvents ClinicalSettings21_VG_field As TextBox
	Friend WithEvents Label3 As Label
	Friend WithEvents ClinicalSettings21_UCI_field As TextBox
	Friend WithEvents ClinicalSettings10_panel As Panel
	Friend WithEvents ClinicalSettings10_SystemPath_field As TextBox
	Friend WithEvents Label9 As Label
	Friend WithEvents ErrorProvider1 As ErrorProvider
	Friend WithEvents ClinicalSettings24_SupplierId_tag As Label
	Friend WithEvents ClinicalSettings10_ChooseSystemPath_Button As Button
	Friend WithEvents ClinicalSettings10_Password_field As TextBox
	Friend WithEvents Label15 As Label
	Friend WithEvents ClinicalSettings10_LoginName_field As TextBox
	Friend WithEvents Label14 As Label
	Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
	Friend WithEvents ClinicalSettings10_Extra_field As TextBox
	Friend WithEvents Label17 As Label
	Friend WithEvents ClinicalSettings10_ConfirmPassword_field As TextBox
	Friend WithEvents Label16 As Label
	Friend WithEvents ClinicalSettings42_panel As Panel
	Friend WithEvents ClinicalSettings42_Port_field As TextBox
	Friend WithEvents ClinicalSettings42_Host_field As TextBox
	Friend WithEvents Label13 As Label
	Friend WithEvents Label27 As Label
	Friend WithEvents ClinicalSettings42_api_key_label As Label
	Friend WithEvents ClinicalSettings42_device_id_field As TextBox
	Friend WithEvents Label29 As Label
	Friend WithEvents ClinicalSettings42_device_id_reset_button As Button
	Friend WithEvents Label30 As Label
	Friend WithEvents ClinicalSettings10_Platform_field As ComboBox
	Friend WithEvents ClinicalSettings42_api_key_field As ComboBox
	Friend WithEvents Label31 As Label
	Friend WithEvents ClinicalSettings42_secs_to_wait_field As NumericUpDown
	Friend WithEvents Label28 As Label
	Friend WithEvents ClinicalSettings24_SupplierId_field As ComboBox
	Friend WithEvents ClinicalSettings23_SupplierId_field As ComboBox
	Friend WithEvents ClinicalSettings23_ConfirmPassword_field As TextBox
	Friend WithEvents ClinicalSettings23_Password_field As TextBox
	Friend WithEvents ClinicalSettings23_LoginName_field As TextBox
	Friend WithEvents Label35 As Label
	Friend WithEvents Label34 As Label
	Friend WithEvents Label33 As Label
	Friend WithEvents ClinicalSettings23_SupplierId_tag As Label
	Friend WithEvents ClinicalSettings24_Server_field As ComboBox
	Friend WithEvents ClinicalSettings24_Wales_field As CheckBox
End Class
