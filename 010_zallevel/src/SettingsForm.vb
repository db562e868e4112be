' Edits, checks and saves the per-user connection settings for the chosen clinical system. On load
' the form fills the system choice list and the dictionary-bound combo boxes, then
' PopulateControls copies the stored configuration.user values into the controls. Changing the
' choice shows at most one settings panel. Closing with OK validates only the enabled controls,
' and PersistControls rebuilds and saves the user's connection parameters from the chosen panel
' only when every check passes. The application configuration's DevAids flag switches defaults
' between test and live values and shows fields that are otherwise hidden.
Imports System.ComponentModel

Friend Class SettingsForm

	''' <summary>
	''' Item type for the system choice combo box; it pairs the label shown to the user with the API
	''' identifier that is stored.
	''' </summary>
	Private Class ClinicalSystemChoice
		Public Sub New(DisplayText As String, API_ID As calvovio.library.ClinicalAPI.identifiers)
			_displayText = DisplayText
			_APIID = API_ID
		End Sub
		''' <summary>
		''' The combo box shows items through ToString, so returning the label makes the list show
		''' the label.
		''' </summary>
		Public Overrides Function ToString() As String
			Return _displayText
		End Function
		Public ReadOnly Property APIID As calvovio.library.ClinicalAPI.identifiers
			Get
				Return _APIID
			End Get
		End Property
		Public ReadOnly Property DisplayText As String
			Get
				Return _displayText
			End Get
		End Property
		Private _APIID As calvovio.library.ClinicalAPI.identifiers
		Private _displayText As String
	End Class

	''' <summary>
	''' Index of the choice selected before the current one, updated on every selection change; the
	''' commit handler uses it to go back after rejecting a choice.
	''' </summary>
	Private _prevChoiceIndex As Integer

	Const ENGLAND_ADDRESS_24 As String = "webinterop.spine.emis.thirdparty.nhs.uk"
	Const WALES_ADDRESS_24 As String = "webinterop.cymru.nhs.uk"
	Const JERSEY_ADDRESS_24 As String = "api.jersey.emishosting.com"
	Const TEST_ADDRESS_24 As String = "203.0.113.10"

	''' <summary>
	''' Maps each host (the key, which is what gets stored) to a label of the form "Region (host)"
	''' (the value, which is what gets shown) for the 24 server combo box.
	''' </summary>
	Private Function ServerAddresses24() As Dictionary(Of String, String)
		Return New Dictionary(Of String, String) From {
			{ENGLAND_ADDRESS_24, String.Format("England ({0})", ENGLAND_ADDRESS_24)},
			{WALES_ADDRESS_24, String.Format("Wales ({0})", WALES_ADDRESS_24)},
			{JERSEY_ADDRESS_24, String.Format("Jersey ({0})", JERSEY_ADDRESS_24)}
		}
	End Function

	''' <summary>
	''' Holds the same three entries as ServerAddresses24 plus a test host, and is bound only when
	''' DevAids is on.
	''' </summary>
	Private Function TestServerAddresses24() As Dictionary(Of String, String)
		Return New Dictionary(Of String, String) From {
			{ENGLAND_ADDRESS_24, String.Format("England ({0})", ENGLAND_ADDRESS_24)},
			{WALES_ADDRESS_24, String.Format("Wales ({0})", WALES_ADDRESS_24)},
			{JERSEY_ADDRESS_24, String.Format("Jersey ({0})", JERSEY_ADDRESS_24)},
			{TEST_ADDRESS_24, String.Format("Test ({0})", TEST_ADDRESS_24)}
		}
	End Function

	Const API_KEY_42_LIVE As String = "<TPP_LIVE_API_KEY>"
	Const API_KEY_42_TEST As String = "<TPP_TEST_API_KEY>"

	''' <summary>
	''' Keys are the real API keys, which get stored; values mask all but the last four characters,
	''' so a key ending in ABCD shows as "LIVE (************ABCD)".
	''' </summary>
	Private Function ApiKeys42() As Dictionary(Of String, String)
		Return New Dictionary(Of String, String) From {
			{API_KEY_42_LIVE, String.Format("LIVE ({0})", "************" & Strings.Right(API_KEY_42_LIVE, 4))},
			{API_KEY_42_TEST, String.Format("TEST ({0})", "************" & Strings.Right(API_KEY_42_TEST, 4))}
		}
	End Function

	Const SUPPLIER_ID_24_OLD_TEST As String = "<EMIS_WEB_OLD_TEST_SUPPLIER_ID>"
	Const SUPPLIER_ID_24_TEST As String = "<EMIS_WEB_TEST_SUPPLIER_ID>"
	Const SUPPLIER_ID_24_OLD_LIVE As String = "<EMIS_WEB_OLD_LIVE_SUPPLIER_ID>"
	Const SUPPLIER_ID_24_LIVE As String = "<EMIS_WEB_LIVE_SUPPLIER_ID>"

	''' <summary>
	''' Holds supplier IDs for the 24 panel, masked like ApiKeys42 but with a dashed mask pattern
	''' before the last four characters.
	''' </summary>
	Private Function ApiKeys24() As Dictionary(Of String, String)
		Return New Dictionary(Of String, String) From {
			{SUPPLIER_ID_24_LIVE, String.Format("Evvovel Live ({0})", "****-*****-***" & Strings.Right(SUPPLIER_ID_24_LIVE, 4))},
			{SUPPLIER_ID_24_OLD_LIVE, String.Format("Old Evvovel Consult Live ({0})", "****-*****-***" & Strings.Right(SUPPLIER_ID_24_OLD_LIVE, 4))},
			{SUPPLIER_ID_24_TEST, String.Format("Evvovel Test ({0})", "****-*****-***" & Strings.Right(SUPPLIER_ID_24_TEST, 4))},
			{SUPPLIER_ID_24_OLD_TEST, String.Format("Old Evvovel Consult Test ({0})", "****-*****-***" & Strings.Right(SUPPLIER_ID_24_OLD_TEST, 4))}
		}
	End Function

	Const SUPPLIER_ID_23_LIVE As String = "<EMIS_PCS_LIVE_SUPPLIER_ID>"
	Const SUPPLIER_ID_23_TEST As String = "<EMIS_PCS_TEST_SUPPLIER_ID>"

	''' <summary>
	''' Holds supplier IDs for the 23 panel; here the mask sits inside the format string rather than
	''' being concatenated before it.
	''' </summary>
	Private Function ApiKeys23() As Dictionary(Of String, String)
		Return New Dictionary(Of String, String) From {
				 {SUPPLIER_ID_23_LIVE, String.Format("LIVE (****-*****-***{0})", Strings.Right(SUPPLIER_ID_23_LIVE, 4))},
				 {SUPPLIER_ID_23_TEST, String.Format("TEST (****-*****-***{0})", Strings.Right(SUPPLIER_ID_23_TEST, 4))}
			}
	End Function

	''' <summary>
	''' API value used for the "Not Integrated" choice; it is passed where an identifiers value is
	''' expected, so it must not collide with a real identifier.
	''' </summary>
	Private Const NOT_INTEGRATED As Integer = 0

	''' <summary>
	''' Reads a fresh configuration.user, selects its system, sets default keys, then lets the
	''' per-system method overwrite them with stored values. It relies on the load handler having
	''' already filled the items and bound the combo boxes.
	''' </summary>
	Private Sub PopulateControls()
		Dim appUser As New configuration.user
		For Each choice As ClinicalSystemChoice In SelectClinicalSystem_Field.Items
			If choice.APIID = appUser.API Then
				SelectClinicalSystem_Field.SelectedItem = choice
				Exit For
			End If
		Next

		' When the stored API matches no choice, falls back to the first item added in the load
		' handler.
		If SelectClinicalSystem_Field.SelectedItem Is Nothing Then SelectClinicalSystem_Field.SelectedItem = SelectClinicalSystem_Field.Items.Item(0)

		Dim appconfig = configuration.application.GetInstance

		' PersistControls clears every parameter before writing only the chosen system's keys, so
		' these defaults apply whenever the stored system is a different one or nothing was saved
		' yet.
		If String.IsNullOrEmpty(appUser.ConnectionParameters("api_key")) Then
			If appconfig.DevAids Then
				ClinicalSettings42_api_key_field.SelectedValue = API_KEY_42_TEST
			Else
				ClinicalSettings42_api_key_field.SelectedValue = API_KEY_42_LIVE
			End If
		End If

		' The same "supplier_id" key serves both the 24 and 23 panels, so both combo boxes get a
		' default from one check.
		If String.IsNullOrEmpty(appUser.ConnectionParameters("supplier_id")) Then
			If appconfig.DevAids Then
				ClinicalSettings24_SupplierId_field.SelectedValue = SUPPLIER_ID_24_TEST
			Else
				ClinicalSettings24_SupplierId_field.SelectedValue = SUPPLIER_ID_24_LIVE
			End If
		End If

		If String.IsNullOrEmpty(appUser.ConnectionParameters("supplier_id")) Then
			If appconfig.DevAids Then
				ClinicalSettings23_SupplierId_field.SelectedValue = SUPPLIER_ID_23_TEST
			Else
				ClinicalSettings23_SupplierId_field.SelectedValue = SUPPLIER_ID_23_LIVE
			End If
		End If
		appconfig = Nothing

		' Dispatches on the stored API rather than the combo box choice, so the fallback item from
		' above gets defaults only. EMIS_GV, Mock and the not-integrated value load no connection
		' fields.
		Select Case appUser.API
			Case calvovio.library.ClinicalAPI.identifiers.Vision
				PopulateVision(appUser)
			Case calvovio.library.ClinicalAPI.identifiers.EMIS_LV
				PopulateEmisLv(appUser)
			Case calvovio.library.ClinicalAPI.identifiers.EMIS_PCS
				PopulateEmisPcs(appUser)
			Case calvovio.library.ClinicalAPI.identifiers.EMIS_WEB
				PopulateEmisWeb(appUser)
			Case calvovio.library.ClinicalAPI.identifiers.TPP_SystmOne
				PopulateTpp(appUser)
			Case calvovio.library.ClinicalAPI.identifiers.EMIS_GV
		End Select
	End Sub

	''' <summary>
	''' Expects "db" in the "UCI:VG" form that PersistControls writes; for example "A1:B2" fills the
	''' UCI field with A1 and the VG field with B2.
	''' </summary>
	Private Sub PopulateEmisLv(userPrefs As configuration.user)
		ClinicalSettings21_Server_field.Text = userPrefs.ConnectionParameters.Item("host")
		Dim parts() As String = userPrefs.ConnectionParameters.Item("db").Split(":"c)
		ClinicalSettings21_UCI_field.Text = parts(0)
		ClinicalSettings21_VG_field.Text = parts(1)
	End Sub

	''' <summary>
	''' Host, port and API key come from ConnectionParameters, while the device id lives in the
	''' separate Store collection.
	''' </summary>
	Private Sub PopulateTpp(userPrefs As configuration.user)
		ClinicalSettings42_Host_field.Text = userPrefs.ConnectionParameters.Item("host")
		ClinicalSettings42_Port_field.Text = userPrefs.ConnectionParameters.Item("port")
		ClinicalSettings42_api_key_field.Text = userPrefs.ConnectionParameters.Item("api_key")
		ClinicalSettings42_device_id_field.Text = userPrefs.Store.Item("device_id")

		' The wait is stored in milliseconds; a missing or non-integer value falls back to 15000,
		' which shows as 15 seconds.
		Dim waitTime As Integer = 0
		If Not Integer.TryParse(userPrefs.ConnectionParameters.Item("msecs_to_wait_for_response"), waitTime) Then
			waitTime = 15000
		End If
		' Uses floating division, so 2500 ms shows as 2.5 rather than being truncated.
		ClinicalSettings42_secs_to_wait_field.Value = CType(waitTime / 1000, Decimal)
		' Selecting by value works only when the stored key is one of the bound dictionary keys;
		' otherwise SelectedValue stays Nothing and the raw key is put back as free text.
		ClinicalSettings42_api_key_field.SelectedValue = userPrefs.ConnectionParameters.Item("api_key")
		If ClinicalSettings42_api_key_field.SelectedValue Is Nothing Then ClinicalSettings42_api_key_field.Text = userPrefs.ConnectionParameters.Item("api_key")
	End Sub

	''' <summary>
	''' A host outside the bound list leaves SelectedValue Nothing, so the stored host is typed into
	''' the editable text instead; PersistControls mirrors this by reading Text when nothing is
	''' selected.
	''' </summary>
	Private Sub PopulateEmisWeb(userPrefs As configuration.user)
		ClinicalSettings24_Server_field.SelectedValue = userPrefs.ConnectionParameters.Item("host")
		If ClinicalSettings24_Server_field.SelectedValue Is Nothing Then ClinicalSettings24_Server_field.Text = userPrefs.ConnectionParameters.Item("host")
		ClinicalSettings24_OrgCode_field.Text = userPrefs.ConnectionParameters.Item("db")
		ClinicalSettings24_SupplierId_field.SelectedValue = userPrefs.ConnectionParameters.Item("supplier_id")
		If ClinicalSettings24_SupplierId_field.SelectedValue Is Nothing Then ClinicalSettings24_SupplierId_field.Text = userPrefs.ConnectionParameters.Item("supplier_id")
	End Sub

	''' <summary>
	''' The password is written to both password fields so that the confirmation check passes until
	''' the user edits one of them.
	''' </summary>
	Private Sub PopulateVision(userPrefs As configuration.user)
		ClinicalSettings10_SystemPath_field.Text = userPrefs.ConnectionParameters.Item("db")
		ClinicalSettings10_LoginName_field.Text = userPrefs.ConnectionParameters.Item("uid")
		ClinicalSettings10_Password_field.Text = userPrefs.ConnectionParameters.Item("pwd")
		ClinicalSettings10_ConfirmPassword_field.Text = userPrefs.ConnectionParameters.Item("pwd")
		ClinicalSettings10_Extra_field.Text = userPrefs.ConnectionParameters.Item("extra")
		' Maps the stored platform name to a fixed list position: 1 and 2 for the two named
		' platforms and 0 for anything else, including an empty value. PersistControls uses the
		' same positions, with 0 written back as Aeros.
		Select Case userPrefs.ConnectionParameters.Item("platform")
			Case calvovio.library.INPS_Vision_API.Platforms.LanNew.ToString
				ClinicalSettings10_Platform_field.SelectedIndex = 1
			Case calvovio.library.INPS_Vision_API.Platforms.LanOld.ToString
				ClinicalSettings10_Platform_field.SelectedIndex = 2
			Case Else
				ClinicalSettings10_Platform_field.SelectedIndex = 0
		End Select
	End Sub

	''' <summary>
	''' Works like PopulateEmisWeb for the supplier ID: it selects the value when the key is in the
	''' list and falls back to free text when it is not.
	''' </summary>
	Private Sub PopulateEmisPcs(userPrefs As configuration.user)
		ClinicalSettings23_Server_field.Text = userPrefs.ConnectionParameters.Item("host")
		ClinicalSettings23_OrgCode_field.Text = userPrefs.ConnectionParameters.Item("db")
		ClinicalSettings23_LoginName_field.Text = userPrefs.ConnectionParameters.Item("uid")
		ClinicalSettings23_Password_field.Text = userPrefs.ConnectionParameters.Item("pwd")
		ClinicalSettings23_ConfirmPassword_field.Text = userPrefs.ConnectionParameters.Item("pwd")
		ClinicalSettings23_SupplierId_field.SelectedValue = userPrefs.ConnectionParameters.Item("supplier_id")
		If ClinicalSettings23_SupplierId_field.SelectedValue Is Nothing Then ClinicalSettings23_SupplierId_field.Text = userPrefs.ConnectionParameters.Item("supplier_id")
	End Sub

	''' <summary>
	''' Builds a new configuration.user from the controls and saves it; it is called only after
	''' validation succeeds.
	''' </summary>
	Private Sub PersistControls()
		Dim appUser As New configuration.user
		appUser.API = CType(DirectCast(SelectClinicalSystem_Field.SelectedItem, ClinicalSystemChoice).APIID, calvovio.library.ClinicalAPI.identifiers)

		' Clearing both collections means only the chosen system's keys survive the save, so
		' switching systems discards the other systems' values, including the stored device id.
		appUser.ConnectionParameters.Clear()
		appUser.Store.Clear()

		Select Case appUser.API
			Case calvovio.library.ClinicalAPI.identifiers.Vision
				appUser.ConnectionParameters.Item("db") = ClinicalSettings10_SystemPath_field.Text.Trim
				appUser.ConnectionParameters.Item("uid") = ClinicalSettings10_LoginName_field.Text.Trim
				appUser.ConnectionParameters.Item("pwd") = ClinicalSettings10_Password_field.Text.Trim
				appUser.ConnectionParameters.Item("extra") = ClinicalSettings10_Extra_field.Text.Trim
				Select Case ClinicalSettings10_Platform_field.SelectedIndex
					Case 1 : appUser.ConnectionParameters.Item("platform") = calvovio.library.INPS_Vision_API.Platforms.LanNew.ToString
					Case 2 : appUser.ConnectionParameters.Item("platform") = calvovio.library.INPS_Vision_API.Platforms.LanOld.ToString
					Case Else : appUser.ConnectionParameters.Item("platform") = calvovio.library.INPS_Vision_API.Platforms.Aeros.ToString
				End Select

			Case calvovio.library.ClinicalAPI.identifiers.EMIS_LV
				appUser.ConnectionParameters.Item("host") = ClinicalSettings21_Server_field.Text.Trim
				' Joins the two fields with a colon into the single "db" value that PopulateEmisLv
				' splits again.
				appUser.ConnectionParameters.Item("db") = ClinicalSettings21_UCI_field.Text.Trim & ":" & ClinicalSettings21_VG_field.Text.Trim

			Case calvovio.library.ClinicalAPI.identifiers.EMIS_PCS
				appUser.ConnectionParameters.Item("host") = ClinicalSettings23_Server_field.Text.Trim
				appUser.ConnectionParameters.Item("db") = ClinicalSettings23_OrgCode_field.Text.Trim
				appUser.ConnectionParameters.Item("uid") = ClinicalSettings23_LoginName_field.Text.Trim
				appUser.ConnectionParameters.Item("pwd") = ClinicalSettings23_Password_field.Text.Trim
				' A selected list entry supplies its dictionary key, which is the unmasked ID;
				' text typed by hand is saved as entered, trimmed.
				If ClinicalSettings23_SupplierId_field.SelectedValue Is Nothing Then
					appUser.ConnectionParameters.Item("supplier_id") = ClinicalSettings23_SupplierId_field.Text.Trim
				Else
					appUser.ConnectionParameters.Item("supplier_id") = DirectCast(ClinicalSettings23_SupplierId_field.SelectedValue, String)
				End If

			Case calvovio.library.ClinicalAPI.identifiers.EMIS_WEB
				If ClinicalSettings24_Server_field.SelectedValue Is Nothing Then
					appUser.ConnectionParameters.Item("host") = ClinicalSettings24_Server_field.Text.Trim
				Else
					appUser.ConnectionParameters.Item("host") = DirectCast(ClinicalSettings24_Server_field.SelectedValue, String)
				End If
				appUser.ConnectionParameters.Item("db") = ClinicalSettings24_OrgCode_field.Text.Trim

				If ClinicalSettings24_SupplierId_field.SelectedValue Is Nothing Then
					appUser.ConnectionParameters.Item("supplier_id") = ClinicalSettings24_SupplierId_field.Text.Trim
				Else
					appUser.ConnectionParameters.Item("supplier_id") = DirectCast(ClinicalSettings24_SupplierId_field.SelectedValue, String)
				End If

			Case calvovio.library.ClinicalAPI.identifiers.TPP_SystmOne
				appUser.ConnectionParameters.Item("host") = ClinicalSettings42_Host_field.Text.Trim
				appUser.ConnectionParameters.Item("port") = ClinicalSettings42_Port_field.Text.Trim
				appUser.Store.Item("device_id") = ClinicalSettings42_device_id_field.Text.Trim
				' Turns the seconds shown on screen back into milliseconds, the unit PopulateTpp
				' reads.
				appUser.ConnectionParameters.Item("msecs_to_wait_for_response") = CStr(ClinicalSettings42_secs_to_wait_field.Value * 1000)
				If ClinicalSettings42_api_key_field.SelectedValue Is Nothing Then
					appUser.ConnectionParameters.Item("api_key") = ClinicalSettings42_api_key_field.Text.Trim
				Else
					appUser.ConnectionParameters.Item("api_key") = DirectCast(ClinicalSettings42_api_key_field.SelectedValue, String)
				End If

		End Select
		' Systems with no Case, such as Mock or not integrated, are saved with the API value and
		' empty collections.
		appUser.Persist()
	End Sub

	''' <summary>
	''' The panels are all docked to fill the same area, so only the matching one is made visible.
	''' Tying Enabled to Visible keeps the hidden panels' fields out of
	''' ValidateChildren(ValidationConstraints.Enabled).
	''' </summary>
	Private Sub ShowClinicalSettingsPanel()
		Dim choice = DirectCast(SelectClinicalSystem_Field.SelectedItem, ClinicalSystemChoice)
		ClinicalSettings10_panel.Visible = (choice.APIID = calvovio.library.ClinicalAPI.identifiers.Vision)
		ClinicalSettings10_panel.Enabled = ClinicalSettings10_panel.Visible
		ClinicalSettings21_panel.Visible = (choice.APIID = calvovio.library.ClinicalAPI.identifiers.EMIS_LV)
		ClinicalSettings21_panel.Enabled = ClinicalSettings21_panel.Visible
		ClinicalSettings23_panel.Visible = (choice.APIID = calvovio.library.ClinicalAPI.identifiers.EMIS_PCS)
		ClinicalSettings23_panel.Enabled = ClinicalSettings23_panel.Visible
		ClinicalSettings24_panel.Visible = (choice.APIID = calvovio.library.ClinicalAPI.identifiers.EMIS_WEB)
		ClinicalSettings24_panel.Enabled = ClinicalSettings24_panel.Visible
		ClinicalSettings42_panel.Visible = (choice.APIID = calvovio.library.ClinicalAPI.identifiers.TPP_SystmOne)
		ClinicalSettings42_panel.Enabled = ClinicalSettings42_panel.Visible
	End Sub

	''' <summary>
	''' Searches depth-first for any control in the subtree that has a non-empty ErrorProvider
	''' message; GetError returns an empty string for controls that have no error.
	''' </summary>
	Private Function ContainsValidationError(ctrl As Control) As Boolean
		' Mono's ErrorProvider adds an icon window beside each control it is asked about: a TabPage (whose
		' TabControl takes only pages) is not asked, and the children are walked from a copy.
		If TypeOf ctrl IsNot TabPage AndAlso ErrorProvider1.GetError(ctrl) <> String.Empty Then Return True
		For Each aControl As Control In ctrl.Controls.Cast(Of Control).ToArray()
			If ContainsValidationError(aControl) Then Return True
		Next
		Return False
	End Function

	''' <summary>
	''' Stays on the current tab if it already shows an error; otherwise it switches to the first
	''' tab, in order, that contains one.
	''' </summary>
	Private Sub ShowTabPageContainingError()
		If ContainsValidationError(TabControl1.SelectedTab) Then Return
		For Each aTabPage As TabPage In TabControl1.TabPages
			If ContainsValidationError(aTabPage) Then
				TabControl1.SelectTab(aTabPage)
				Return
			End If
		Next
	End Sub

	''' <summary>
	''' Only an OK close is checked; any other dialog result closes without saving.
	''' </summary>
	Private Sub SettingsForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
		If DialogResult = DialogResult.OK Then
			' A failing Validating handler cancels the close so the user can correct the fields;
			' saving happens only once every enabled field passes.
			e.Cancel = Not Me.ValidateChildren(ValidationConstraints.Enabled)
			If e.Cancel Then ShowTabPageContainingError()
			If Not e.Cancel Then PersistControls()
		End If
	End Sub

	''' <summary>
	''' Uses Owner.Icon, so the form must be shown with an owner set.
	''' </summary>
	Private Sub SettingsForm_Load(sender As Object, e As EventArgs) Handles Me.Load
		Me.Icon = Owner.Icon

		Dim appconfig = configuration.application.GetInstance
		' The order matters: PopulateControls falls back to item 0 when the stored API matches no
		' choice.
		SelectClinicalSystem_Field.Items.Add(New ClinicalSystemChoice("EMIS Web", calvovio.library.ClinicalAPI.identifiers.EMIS_WEB))
		SelectClinicalSystem_Field.Items.Add(New ClinicalSystemChoice("EMIS PCS", calvovio.library.ClinicalAPI.identifiers.EMIS_PCS))
		SelectClinicalSystem_Field.Items.Add(New ClinicalSystemChoice("EMIS LV", calvovio.library.ClinicalAPI.identifiers.EMIS_LV))
		SelectClinicalSystem_Field.Items.Add(New ClinicalSystemChoice("Vision", calvovio.library.ClinicalAPI.identifiers.Vision))
		SelectClinicalSystem_Field.Items.Add(New ClinicalSystemChoice("TPP SystmOne", calvovio.library.ClinicalAPI.identifiers.TPP_SystmOne))
		SelectClinicalSystem_Field.Items.Add(New ClinicalSystemChoice("Not Integrated", NOT_INTEGRATED))
		If appconfig.DevAids Then
			SelectClinicalSystem_Field.Items.Add(New ClinicalSystemChoice("Mock", calvovio.library.ClinicalAPI.identifiers.Mock))
		End If

		ClinicalSettings10_panel.Dock = DockStyle.Fill
		ClinicalSettings21_panel.Dock = DockStyle.Fill
		ClinicalSettings23_panel.Dock = DockStyle.Fill
		ClinicalSettings24_panel.Dock = DockStyle.Fill
		ClinicalSettings42_panel.Dock = DockStyle.Fill

		' Binding a dictionary shows each KeyValuePair's Value and yields its Key as
		' SelectedValue. Clearing SelectedItem afterwards undoes the automatic first-item
		' selection, so only PopulateControls decides what is selected.
		ClinicalSettings42_api_key_field.DataSource = New BindingSource(ApiKeys42, Nothing)
		ClinicalSettings42_api_key_field.DisplayMember = "Value"
		ClinicalSettings42_api_key_field.ValueMember = "Key"
		ClinicalSettings42_api_key_field.SelectedItem = Nothing

		ClinicalSettings24_SupplierId_field.DataSource = New BindingSource(ApiKeys24, Nothing)
		ClinicalSettings24_SupplierId_field.DisplayMember = "Value"
		ClinicalSettings24_SupplierId_field.ValueMember = "Key"
		ClinicalSettings24_SupplierId_field.SelectedItem = Nothing

		' DisplayMember and ValueMember are set before the DataSource, which is chosen per
		' DevAids; either list can then be selected by its host key.
		ClinicalSettings24_Server_field.DisplayMember = "Value"
		ClinicalSettings24_Server_field.ValueMember = "Key"
		' In DevAids mode the server list gains the test host, which is selected by default, and a
		' preset org code is filled in; stored values loaded later by PopulateControls replace
		' these.
		If appconfig.DevAids Then
			ClinicalSettings24_Server_field.DataSource = New BindingSource(TestServerAddresses24, Nothing)
			ClinicalSettings24_OrgCode_field.Text = "29390"
			ClinicalSettings24_Server_field.SelectedValue = TEST_ADDRESS_24
		Else
			ClinicalSettings24_Server_field.DataSource = New BindingSource(ServerAddresses24, Nothing)
			ClinicalSettings24_Server_field.SelectedValue = ENGLAND_ADDRESS_24
		End If
		' The supplier ID controls are hidden unless DevAids is on, so normal users keep the
		' default that PopulateControls chooses.
		ClinicalSettings24_SupplierId_tag.Visible = appconfig.DevAids
		ClinicalSettings24_SupplierId_field.Visible = appconfig.DevAids
		ClinicalSettings24_Wales_field.Visible = appconfig.DevAids

		ClinicalSettings23_SupplierId_field.DataSource = New BindingSource(ApiKeys23, Nothing)
		ClinicalSettings23_SupplierId_field.DisplayMember = "Value"
		ClinicalSettings23_SupplierId_field.ValueMember = "Key"
		ClinicalSettings23_SupplierId_field.SelectedItem = Nothing
		If appconfig.DevAids Then
			ClinicalSettings23_OrgCode_field.Text = "EMIS30251"
			ClinicalSettings23_Server_field.Text = "203.0.113.20"
		End If
		ClinicalSettings23_SupplierId_tag.Visible = appconfig.DevAids
		ClinicalSettings23_SupplierId_field.Visible = appconfig.DevAids

		' Without DevAids the host, port and device id fields can be viewed but not typed into,
		' and the API key is hidden.
		ClinicalSettings42_Host_field.ReadOnly = Not appconfig.DevAids
		ClinicalSettings42_Port_field.ReadOnly = Not appconfig.DevAids
		ClinicalSettings42_device_id_field.ReadOnly = Not appconfig.DevAids
		ClinicalSettings42_api_key_label.Visible = appconfig.DevAids
		ClinicalSettings42_api_key_field.Visible = appconfig.DevAids

		appconfig = Nothing

		' Runs last, because it depends on the choice items and the data-bound combo boxes set up
		' above.
		PopulateControls()
	End Sub

	''' <summary>
	''' Also fires when code sets the selection, such as the fallback in PopulateControls or the
	''' revert in the commit handler, so the visible panel always follows the selection.
	''' </summary>
	Private Sub SelectClinicalSystem_Field_SelectedValueChanged(sender As Object, e As System.EventArgs) Handles SelectClinicalSystem_Field.SelectedValueChanged
		ShowClinicalSettingsPanel()
		_prevChoiceIndex = SelectClinicalSystem_Field.SelectedIndex
	End Sub

	''' <summary>
	''' Fires only for user-made selections and rejects choices that have no connection support.
	''' </summary>
	Private Sub SelectClinicalSystem_Field_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles SelectClinicalSystem_Field.SelectionChangeCommitted
		If SelectClinicalSystem_Field.SelectedIndex < 0 Then Return

		Dim selectedValue As ClinicalSystemChoice = (CType(SelectClinicalSystem_Field.Items.Item(SelectClinicalSystem_Field.SelectedIndex), ClinicalSystemChoice))
		Select Case selectedValue.APIID
			' Every choice the load handler adds is listed here, so the warning branch is reached
			' only if another choice is added to the list.
			Case calvovio.library.ClinicalAPI.identifiers.EMIS_LV, calvovio.library.ClinicalAPI.identifiers.Vision, calvovio.library.ClinicalAPI.identifiers.Vision_Aeros, NOT_INTEGRATED, calvovio.library.ClinicalAPI.identifiers.EMIS_PCS, calvovio.library.ClinicalAPI.identifiers.TPP_SystmOne, calvovio.library.ClinicalAPI.identifiers.EMIS_WEB, calvovio.library.ClinicalAPI.identifiers.Mock
			Case Else
				MessageBox.Show(String.Format("Connection to {0} not implemented yet", selectedValue.DisplayText), "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
				' Setting the index raises SelectedValueChanged again, which shows the previous
				' choice's panel.
				SelectClinicalSystem_Field.SelectedIndex = _prevChoiceIndex
		End Select
	End Sub

	''' <summary>
	''' Prefills the dialog with the current path and copies the chosen folder back only when the
	''' user confirms.
	''' </summary>
	Private Sub ClinicalSettings1_ChooseSystemPath_Button_Click(sender As Object, e As EventArgs) Handles ClinicalSettings10_ChooseSystemPath_Button.Click
		FolderBrowserDialog1.Description = "Vision's System Path"
		FolderBrowserDialog1.ShowNewFolderButton = False
		FolderBrowserDialog1.SelectedPath = ClinicalSettings10_SystemPath_field.Text
		If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
			ClinicalSettings10_SystemPath_field.Text = FolderBrowserDialog1.SelectedPath
		End If
	End Sub

	''' <summary>
	''' Shared by the mandatory text fields; cancelling keeps focus on the empty field and makes
	''' ValidateChildren report failure.
	''' </summary>
	Private Sub field_validate_mandatory_value(sender As Object, e As CancelEventArgs) Handles ClinicalSettings21_Server_field.Validating, ClinicalSettings21_UCI_field.Validating, ClinicalSettings21_VG_field.Validating, ClinicalSettings23_Server_field.Validating, ClinicalSettings23_OrgCode_field.Validating,
		ClinicalSettings24_OrgCode_field.Validating, ClinicalSettings10_LoginName_field.Validating, ClinicalSettings10_Password_field.Validating
		' Every control attached to this handler must be a TextBox, or this cast throws.
		Dim ctrl As TextBox = DirectCast(sender, TextBox)
		If String.IsNullOrEmpty(ctrl.Text) Then
			ErrorProvider1.SetError(ctrl, "Value required")
			e.Cancel = True
		End If
	End Sub

	''' <summary>
	''' Validated fires only after Validating was not cancelled, so this clears any earlier error
	''' once a field passes.
	''' </summary>
	Private Sub field_Validated(sender As Object, e As EventArgs) Handles ClinicalSettings21_Server_field.Validated, ClinicalSettings21_UCI_field.Validated, ClinicalSettings21_VG_field.Validated, ClinicalSettings23_Server_field.Validated, ClinicalSettings23_OrgCode_field.Validated, ClinicalSettings10_SystemPath_field.Validated, ClinicalSettings10_Password_field.Validated, ClinicalSettings23_Password_field.Validated, ClinicalSettings24_OrgCode_field.Validated, ClinicalSettings23_ConfirmPassword_field.Validated, ClinicalSettings10_LoginName_field.Validated, ClinicalSettings10_ConfirmPassword_field.Validated
		ErrorProvider1.SetError(CType(sender, Control), String.Empty)
	End Sub

	''' <summary>
	''' Checks the system path is non-empty and is an existing directory at the time of validation.
	''' </summary>
	Private Sub ClinicalSettings10_SystemPath_field_Validating(sender As Object, e As CancelEventArgs) Handles ClinicalSettings10_SystemPath_field.Validating
		If String.IsNullOrEmpty(ClinicalSettings10_SystemPath_field.Text) Then
			ErrorProvider1.SetError(ClinicalSettings10_SystemPath_field, "Value required")
			e.Cancel = True
		ElseIf Not IO.Directory.Exists(ClinicalSettings10_SystemPath_field.Text) Then
			ErrorProvider1.SetError(ClinicalSettings10_SystemPath_field, "Path not found")
			e.Cancel = True
		End If
	End Sub

	''' <summary>
	''' Compares the two fields exactly, untrimmed, although PersistControls saves only the trimmed
	''' password field.
	''' </summary>
	Private Sub ClinicalSettings10_ConfirmPassword_field_Validating(sender As Object, e As CancelEventArgs) Handles ClinicalSettings10_ConfirmPassword_field.Validating
		If ClinicalSettings10_ConfirmPassword_field.Text <> ClinicalSettings10_Password_field.Text Then
			ErrorProvider1.SetError(ClinicalSettings10_ConfirmPassword_field, "Passwords do not match")
			e.Cancel = True
		End If
	End Sub

	Private Sub ClinicalSettings23_ConfirmPassword_field_Validating(sender As Object, e As CancelEventArgs) Handles ClinicalSettings23_ConfirmPassword_field.Validating
		If ClinicalSettings23_ConfirmPassword_field.Text <> ClinicalSettings23_Password_field.Text Then
			ErrorProvider1.SetError(ClinicalSettings23_ConfirmPassword_field, "Passwords do not match")
			e.Cancel = True
		End If
	End Sub

	''' <summary>
	''' Clearing the field means an empty device id is saved to Store on the next OK close.
	''' </summary>
	Private Sub ClinicalSettings42_device_id_reset_button_Click(sender As Object, e As EventArgs) Handles ClinicalSettings42_device_id_reset_button.Click
		' The default button is the second one, No, so pressing Enter leaves the device id
		' unchanged.
		Dim result As DialogResult = MessageBox.Show("Reset the Device Id?  If you do, you will have to re-approve this app's connection to SystmOne.  Are you sure?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
		If result = DialogResult.No Then Return
		ClinicalSettings42_device_id_field.Text = String.Empty
	End Sub

End Class
