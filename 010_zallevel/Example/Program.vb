Imports System.Configuration
Imports calvovio.library.ClinicalAPI
Imports EvvovelToolbar.Services

''' <summary>
''' Does for zallevel what the desktop client's start does (App.OnStartup, Bootstrap,
''' StartupService), then calls the page functions (zallevelFunctions) as a page would and
''' prints the JSON each returns.
''' </summary>
Module Program

    Sub Main()
        ' The user's choice of clinical system, saved as the settings dialog saves it on OK
        ' (SettingsForm.PersistControls): the Mock system, which has no connection parameters.
        Dim prefs As New zallevel.configuration.user()
        prefs.API = identifiers.Mock
        prefs.ConnectionParameters.Clear()
        prefs.Store.Clear()
        prefs.Persist()
        Console.WriteLine("settings: " & prefs.FullPath())

        ' The desktop client's start (App.OnStartup, Bootstrap, StartupService).
        zallevel.configuration.application.SetAppSettings(ConfigurationManager.AppSettings)
        Dim clinicalThread As New StaThread(New CancellationTokenSource())
        Dim clinicalManager As New zallevel.ClinicalUIInteractionManager(clinicalThread)
        Dim browserFunctions = zallevel.HostScript.GetInstance()
        Call New StartupService().InitialiseClinicalManager(clinicalManager, browserFunctions)

        ' The page's calls on zallevelFunctions (patient ids in the default dialect, NHS number).
        Dim page As Object = browserFunctions.Current
        Show("IsClinicalConnected", page.IsClinicalConnected(True))
        Show("Version", page.Version())
        Show("browserInfo", page.browserInfo())
        Show("GetClinicalConnectionStatus", page.GetClinicalConnectionStatus())
        Show("currentOrganisation", page.currentOrganisation())
        Show("currentStaff", page.currentStaff())
        Show("SearchForPatient", page.SearchForPatient("{""Surname"":""Hend""}"))
        Show("FetchPatientByID", page.FetchPatientByID("6411210012"))
        Show("GetBookedAppointments", page.GetBookedAppointments("1440", "1440"))
        Show("CountAvailableAppointments", page.CountAvailableAppointments(Date.Today.ToString("s"), Date.Today.AddDays(1).ToString("s")))
        Show("AppointmentSlotTypes", page.AppointmentSlotTypes())
    End Sub

    Private Sub Show(name As String, call_ As Task(Of String))
        Dim json As String
        Try
            json = call_.Result
        Catch ex As AggregateException
            json = "error: " & ex.InnerException.Message
        End Try
        If json.Length > 400 Then json = json.Substring(0, 400) & "..."
        Console.WriteLine(name & ": " & json)
    End Sub

End Module
