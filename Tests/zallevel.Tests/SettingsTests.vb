' Tests the connection states and the user's settings file and dialog against the shared fixture.
' One class starts a second manager with no clinical system saved and checks that it stays in
' Connecting and expects no connection. Another drives the SettingsForm on its own STA thread,
' pressing its buttons as a user would, and reads user.xml back through a new configuration.user.
' Every test that saves another system saves the Mock choice again in Finally, because later tests
' and the fixture read that file.
Imports calvovio.library.ClinicalAPI
Imports EvvovelToolbar.Services
Imports zallevel.Tests.ClinicalFixture

<Collection("zallevel")>
Public Class ConnectionStatesSeenByThePoll
    Private ReadOnly f As ClinicalFixture
    Public Sub New(fixture As ClinicalFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub Mock_chosen_logs_in()
        ' The change from Connecting to LoggedIn must be among the state changes the fixture
        ' recorded from the start.
        Assert.Equal(ClinicalUIInteractionManager.States.LoggedIn, f.Manager.State)
        Assert.Contains(f.States, Function(e) e.OldState = ClinicalUIInteractionManager.States.Connecting AndAlso e.NewState = ClinicalUIInteractionManager.States.LoggedIn)
        Assert.True(f.Manager.ClinicalActive)
        Assert.True(f.Manager.IsClinicalConnectionExpected())
        Assert.Equal(identifiers.Mock, f.Manager.APIID)
        ' The manager's staff must be the one the Mock reports as current.
        Assert.Equal(f.Mock.staff_getcurrent().ID, f.Manager.Staff.ID)
    End Sub

    <Fact>
    Public Sub No_system_chosen_never_connects_and_the_page_expects_none()
        ' Identifier 0 is saved before the new manager starts, so StartupService reads it when
        ' initialising m.
        SaveApi(0) ' the dialog's "Not Integrated"
        Dim m As New ClinicalUIInteractionManager(New StaThread(New CancellationTokenSource()))
        Try
            Call New StartupService().InitialiseClinicalManager(m, HostScript.GetInstance())
            ' The test waits 2.5 seconds and then checks that the state is still Connecting with
            ' no system chosen.
            Thread.Sleep(2500)
            Assert.Equal(ClinicalUIInteractionManager.States.Connecting, m.State)
            Assert.False(m.ClinicalActive)
            Assert.False(m.IsClinicalConnectionExpected())
            Assert.False(m.IsConnectedToClinical().Result)
            ' HostScript.GetInstance is one shared page object, so initialising m attached the
            ' page to m, and the page now reports NotExpected.
            Assert.Equal("NotExpected", CStr(Result(f.Page.GetClinicalConnectionStatus())))
        Finally
            ' RaiseEvents is turned off for m, then the page is handed back to the fixture's
            ' manager and the Mock saved again; otherwise later page tests would see m.
            m.RaiseEvents = False
            HostScript.GetInstance().InitialiseClinicalUIInteractionManager(f.Manager)
            SaveApi(identifiers.Mock)
        End Try
    End Sub
End Class

<Collection("zallevel")>
Public Class UserSettingsAndDialog
    Public Sub New(fixture As ClinicalFixture) ' dev aids on, the user's settings in the tests' folder
    End Sub

    ''' <summary>
    ''' Opens the settings dialog as BrowserForm does, lets act work it as a user would once it
    ''' shows, and returns how it closed.
    ''' </summary>
    Private Shared Function RunDialog(act As Action(Of SettingsForm)) As DialogResult
        Dim result As DialogResult
        Dim err As Exception = Nothing
        ' The dialog runs on its own STA thread because a WinForms dialog needs a single-threaded
        ' apartment and its own message loop.
        Dim t As New Thread(Sub()
                                Using owner As New Form(), dlg As New SettingsForm()
                                    dlg.Owner = owner
                                    ' act runs only once the dialog is Shown, so its controls
                                    ' exist. An exception is kept and the dialog is cancelled,
                                    ' which ends ShowDialog instead of hanging the thread.
                                    AddHandler dlg.Shown, Sub()
                                                              Try
                                                                  act(dlg)
                                                              Catch ex As Exception
                                                                  err = ex
                                                                  dlg.CancelButton.PerformClick()
                                                              End Try
                                                          End Sub
                                    result = dlg.ShowDialog()
                                End Using
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' The 30-second limit turns a dialog that never closes into a failure instead of a hung
        ' run.
        Assert.True(t.Join(30000), "the dialog did not close")
        ' The exception caught on the dialog thread is rethrown here as the inner exception, so
        ' the test fails with it.
        If err IsNot Nothing Then Throw New Exception("in the dialog", err)
        Return result
    End Function

    Private Shared Sub Choose(dlg As SettingsForm, system As String)
        ' Matches the combo item by its display text; Single fails if that text is absent or
        ' appears twice.
        dlg.SelectClinicalSystem_Field.SelectedItem = dlg.SelectClinicalSystem_Field.Items.Cast(Of Object)().Single(Function(c) c.ToString() = system)
    End Sub

    <Fact>
    Public Sub The_dialog_saves_the_chosen_system_and_its_fields()
        Try
            Assert.Equal(DialogResult.OK, RunDialog(Sub(dlg)
                                                        Choose(dlg, "EMIS PCS")
                                                        dlg.ClinicalSettings23_Server_field.Text = "127.0.0.1"
                                                        dlg.ClinicalSettings23_OrgCode_field.Text = "EMIS30251"
                                                        dlg.ClinicalSettings23_LoginName_field.Text = "reception"
                                                        dlg.ClinicalSettings23_Password_field.Text = "pw1"
                                                        dlg.ClinicalSettings23_ConfirmPassword_field.Text = "pw1"
                                                        dlg.OKButton.PerformClick()
                                                    End Sub))
            ' A new instance rereads user.xml, so these checks show that OK saved the fields.
            Dim u As New configuration.user()
            Assert.Equal(identifiers.EMIS_PCS, u.API)
            Assert.Equal("127.0.0.1", u.ConnectionParameters("host"))
            Assert.Equal("EMIS30251", u.ConnectionParameters("db"))
            Assert.Equal("reception", u.ConnectionParameters("uid"))
            Assert.Equal("pw1", u.ConnectionParameters("pwd"))
            ' supplier_id is saved even though no field was filled for it, so the dialog supplies
            ' it for this system.
            Assert.Equal("<EMIS_PCS_TEST_SUPPLIER_ID>", u.ConnectionParameters("supplier_id"))

            ' With dev aids on the Mock system is offered too; it has no fields.
            Assert.Equal(DialogResult.OK, RunDialog(Sub(dlg)
                                                        Choose(dlg, "Mock")
                                                        dlg.OKButton.PerformClick()
                                                    End Sub))
            u = New configuration.user()
            Assert.Equal(identifiers.Mock, u.API)
            ' After the Mock choice, none of the previous system's five parameters remain.
            Assert.Equal(0, u.ConnectionParameters.Count)
        Finally
            SaveApi(identifiers.Mock)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the dialog, presses OK, and half a second later reads the error shown at the field
    ''' if the dialog is still open, then cancels.
    ''' </summary>
    Private Shared Function ErrorAfterOk(fill As Action(Of SettingsForm), field As Func(Of SettingsForm, Control)) As String
        Dim shown As String = Nothing
        Assert.Equal(DialogResult.Cancel, RunDialog(Sub(dlg)
                                                        fill(dlg)
                                                        dlg.OKButton.PerformClick()
                                                        ' The timer runs on the dialog's thread and gives
                                                        ' OK's validation half a second. If the dialog is
                                                        ' still open, the entry was refused; its field error
                                                        ' is read, then Cancel closes it.
                                                        Dim later As New System.Windows.Forms.Timer With {.Interval = 500}
                                                        AddHandler later.Tick, Sub()
                                                                                   later.Stop()
                                                                                   ' If OK had closed the dialog, shown stays Nothing
                                                                                   ' and the caller's expected message does not match.
                                                                                   If dlg.Visible Then shown = dlg.ErrorProvider1.GetError(field(dlg))
                                                                                   dlg.CancelButton.PerformClick()
                                                                               End Sub
                                                        later.Start()
                                                    End Sub))
        Return shown
    End Function

    <Fact>
    Public Sub The_dialog_refuses_an_incomplete_entry()
        ' Contents is compared before and after, so a refused OK must leave the file unchanged.
        Dim before = New configuration.user().Contents
        Assert.Equal("Value required", ErrorAfterOk(Sub(dlg)
                                                        Choose(dlg, "EMIS PCS")
                                                        ' Emptying the org code makes OK fail with "Value
                                                        ' required" on that field.
                                                        dlg.ClinicalSettings23_OrgCode_field.Text = ""
                                                    End Sub, Function(dlg) dlg.ClinicalSettings23_OrgCode_field))
        Assert.Equal("Passwords do not match", ErrorAfterOk(Sub(dlg)
                                                                Choose(dlg, "EMIS PCS")
                                                                dlg.ClinicalSettings23_Password_field.Text = "pw1"
                                                                ' A confirmation that differs gives "Passwords do
                                                                ' not match" on the confirm field.
                                                                dlg.ClinicalSettings23_ConfirmPassword_field.Text = "pw2"
                                                            End Sub, Function(dlg) dlg.ClinicalSettings23_ConfirmPassword_field))
        Assert.Equal(before, New configuration.user().Contents)
    End Sub

    <Fact>
    Public Sub User_settings_load_what_was_saved()
        Try
            ' Sets every kind of stored value: an enum, two dictionaries, a boolean, a window
            ' placement and time spans. ValidityPeriodForFullTestReport is left unset.
            Dim u As New configuration.user() With {
                .API = identifiers.TPP_SystmOne,
                .videoFormPinned = True,
                .videoFormState = New WindowPlacement With {.Location = New Point(10, 20), .Size = New Size(640, 480), .State = FormWindowState.Maximized},
                .ValidityPeriodForTests = TimeSpan.FromDays(30),
                .ValidityPeriodForObservations = TimeSpan.FromHours(36)}
            u.ConnectionParameters("host") = "127.0.0.1"
            u.ConnectionParameters("port") = "40700"
            u.Store("device_id") = "D-1"
            u.Persist()

            Dim back As New configuration.user()
            Assert.Equal(identifiers.TPP_SystmOne, back.API)
            Assert.Equal("127.0.0.1", back.ConnectionParameters("host"))
            Assert.Equal("40700", back.ConnectionParameters("port"))
            Assert.Equal("D-1", back.Store("device_id"))
            Assert.True(back.videoFormPinned)
            Assert.Equal(New Point(10, 20), back.videoFormState.Location)
            Assert.Equal(New Size(640, 480), back.videoFormState.Size)
            Assert.Equal(FormWindowState.Maximized, back.videoFormState.State)
            Assert.Equal(TimeSpan.FromDays(30), back.ValidityPeriodForTests)
            Assert.Equal(TimeSpan.FromHours(36), back.ValidityPeriodForObservations)
            ' The unset period loads back as TimeSpan.Zero, the "no limit" default.
            Assert.Equal(TimeSpan.Zero, back.ValidityPeriodForFullTestReport)
            ' A new instance starts at CurrentMetaVersion and Persist writes it, so it reads back
            ' unchanged.
            Assert.Equal(configuration.user.CurrentMetaVersion, back.MetaVersion)
        Finally
            SaveApi(identifiers.Mock)
        End Try
    End Sub
End Class
