/*
 * Exercises the tray application as Program.CreateContainer wires it, with each test building a
 * fresh container and resolving the tray window, its model and the status service from it. Status
 * reports and agent settings made through the container are then checked in the model and in the
 * windows the tray controller opens. Window tests locate the opened form through
 * Application.OpenForms, read its controls by name, and close it in a finally block so the next
 * test's Single lookup finds only its own form. Two tests run the tray as it runs for real: under
 * Application.Run on a separate STA thread, and as two mono processes, where the second is started
 * with -quit.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SimpleInjector;
using TalmeFen.Config;
using TalmeFen.Pages;
using Xunit;

namespace TalmeFen.Tests
{
    /// <summary>
    /// The tray as Program joins it: the container Program builds, the tray window it runs.
    /// One class, so the tests (which share Application.OpenForms) run one at a time.
    /// </summary>
    public class TrayTests
    {
        /// <summary>
        /// Initialised per instance, and xUnit creates a new instance for each test, so no test
        /// sees another's container or state.
        /// </summary>
        private readonly Container container = Program.CreateContainer();
        private readonly TrayIconView tray;
        private readonly TrayIconModel model;
        private readonly IStatusService status;

        public TrayTests()
        {
            // As in AgentJobsTests: awaits must not wait for the tray window's message loop.
            WindowsFormsSynchronizationContext.AutoInstall = false;
            // AutoInstall has to be off before this resolve, because creating a Form otherwise
            // installs a WindowsFormsSynchronizationContext on the test thread.
            tray = container.GetInstance<TrayIconView>();
            model = container.GetInstance<TrayIconModel>();
            status = container.GetInstance<IStatusService>();
        }

        /// <summary>
        /// Searches all nested controls; Single throws on zero or several matches, so a renamed or
        /// duplicated control fails the test instead of returning the wrong one.
        /// </summary>
        private static Control Find(Form form, string name) => form.Controls.Find(name, true).Single();

        [Fact]
        public async Task PauseStopsPollingAndResumeRestartsIt()
        {
            // A fresh container starts disconnected, with the Warning icon and polling off. Only
            // after both the Evvovel and the clinical success reports does the model show
            // connected, the Regular icon and polling on.
            Assert.False(model.IsConnected);
            Assert.Equal(EvvovelIcon.Warning, model.Icon);
            Assert.False(model.IsPollingEnabled);

            status.EvvovelSuccessStatus();
            status.ClinicalSuccessStatus();
            Assert.True(model.IsConnected);
            Assert.Equal(EvvovelIcon.Regular, model.Icon);
            Assert.True(model.IsPollingEnabled);

            // Pausing turns polling off even though both connections still report success. Resume
            // turns it back on without any new status report.
            await tray.Ctrl.Pause(5 * 60);
            Assert.True(model.IsPaused);
            Assert.False(model.IsPollingEnabled);

            await tray.Ctrl.Resume();
            Assert.False(model.IsPaused);
            Assert.True(model.IsPollingEnabled);
        }

        [Fact]
        public void AboutShowsVersionsStatusAndOdsCode()
        {
            // Set on the agent before the About window opens, so the odsCodeLabel check shows the
            // window reads it from the container's agent.
            container.GetInstance<IAgent>().OdsCode = "A81001";
            tray.Ctrl.ShowAbout();
            // Single expects exactly one AboutView, which holds only because every window test
            // closes its form in finally.
            AboutView about = Application.OpenForms.OfType<AboutView>().Single();
            try
            {
                // The expected text comes from the program assembly's
                // AssemblyFileVersionAttribute, and the next line's from the running CLR's
                // Environment.Version.
                Assert.Equal(typeof(Program).Assembly.GetCustomAttribute<AssemblyFileVersionAttribute>().Version, Find(about, "versionLabel").Text);
                Assert.Equal(Environment.Version.ToString(), Find(about, "netLabel").Text);
                Assert.Equal("Unknown", Find(about, "evvovelStatusLabel").Text);
                Assert.Equal("Not connected", Find(about, "clinicalStatusLabel").Text);
                Assert.Equal("A81001", Find(about, "odsCodeLabel").Text);

                // These reports are made while the window is already open, so the label checks
                // show it updates live rather than only when shown.
                status.EvvovelSuccessStatus();
                status.ClinicalFailStatus("Not connected: no clinical system");
                Assert.Equal("Connected", Find(about, "evvovelStatusLabel").Text);
                Assert.Equal("Not connected: no clinical system", Find(about, "clinicalStatusLabel").Text);
            }
            finally
            {
                about.Close();
            }
        }

        [Fact]
        public void LogListsEntriesNewestFirstUpToOneHundred()
        {
            IClinicalLoggingService logging = container.GetInstance<IClinicalLoggingService>();
            tray.Ctrl.ShowLog();
            ClinicalLogView log = Application.OpenForms.OfType<ClinicalLogView>().Single();
            try
            {
                logging.AddLogEntry("Connected to Northwind servers.");
                logging.AddLogEntry("Failed to join channel", true);
                ListBox list = (ListBox)Find(log, "logList");
                Assert.Equal(2, list.Items.Count);
                // Checked with EndsWith because each entry carries a leading prefix the test
                // ignores. The entry added with true gets " Error: " before its text and is listed
                // first, as the newest.
                Assert.EndsWith(" Error: Failed to join channel", (string)list.Items[0]);
                Assert.EndsWith(" Connected to Northwind servers.", (string)list.Items[1]);

                // After 2 + 100 = 102 entries the list holds 100, with "entry 99" on top, so the
                // two oldest entries are the ones dropped.
                for (int i = 0; i < 100; i++)
                {
                    logging.AddLogEntry("entry " + i);
                }
                Assert.Equal(100, list.Items.Count);
                Assert.EndsWith(" entry 99", (string)list.Items[0]);
            }
            finally
            {
                log.Close();
            }
        }

        [Fact]
        public void QuitFromAnotherThreadHidesTheIconAndEndsTheTray()
        {
            // As Program runs it: the tray in Application.Run on its own thread, and -quit's handler
            // calling Application.Exit on the single-instance listener's thread.
            TrayIconView running = null;
            // Set from the form's Load event, so Application.Exit is only called once the tray has
            // loaded inside its message loop.
            var loaded = new ManualResetEventSlim();
            var ui = new Thread(() =>
            {
                running = Program.CreateContainer().GetInstance<TrayIconView>();
                running.Load += (s, e) => loaded.Set();
                Application.Run(running);
            });
            // Must be set before Start; the WinForms UI thread runs in a single-threaded
            // apartment.
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            Assert.True(loaded.Wait(30000));

            // Called from the test thread, not the UI thread, as the -quit handler does, and
            // Application.Run on the UI thread must still return.
            Application.Exit();

            Assert.True(ui.Join(30000));
            // notifyIcon is non-public, so it is read by reflection once the UI thread has ended.
            NotifyIcon icon = (NotifyIcon)typeof(TrayIconView).GetField("notifyIcon", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(running);
            Assert.False(icon.Visible);
        }

        [Fact]
        public async Task SecondInstancePassesQuitToTheFirst()
        {
            // The first instance logs in to the server stand-in: the settings file points it there,
            // and its agent file holds an agent's credentials.
            using var server = new EvvovelServerFixture();
            string url = "127.0.0.1:" + server.Port;
            // A machine-wide path that any installed copy shares, so its earlier content is kept
            // in saved and put back, or the file deleted, in finally.
            string settings = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "MineFen/TalmeFen/appsettings.json");
            string saved = File.Exists(settings) ? File.ReadAllText(settings) : null;
            // A GUID name in the temp folder keeps concurrent runs from sharing one agent file.
            string agentFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".json");
            Directory.CreateDirectory(Path.GetDirectoryName(settings));
            // The test's own folder holds the program beside its libraries (xunit runs a shadow copy).
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TalmeFen.exe");
            Process first = null;
            try
            {
                // All three base URLs point at the local server's port, and the agent file path
                // sends the program to the credentials written below.
                File.WriteAllText(settings, JsonConvert.SerializeObject(new { ApiBaseUrl = url, LegacyBaseUrl = url, EchoBaseUrl = url, PathToAgentFile = agentFile }));
                await server.Send(HttpMethod.Put, "/test/sites/A81001", new { clinicalSystem = 90 });
                // Register returns guid, password and wcmsId, which become the AgentModel the
                // first instance reads at startup.
                JToken credentials = await server.Register("surgery-pc", "A81001");
                File.WriteAllText(agentFile, JsonConvert.SerializeObject(new AgentModel { AgentGuid = (string)credentials["guid"], AgentPassword = (string)credentials["password"], WcmsId = (int)credentials["wcmsId"] }));

                // The exe path is quoted so a base folder containing spaces still reaches mono as
                // one argument.
                first = Process.Start(new ProcessStartInfo("mono", $"\"{exe}\"") { UseShellExecute = false });
                // Logged in, with its clinical system connected.
                await AgentJobsTests.Until(async () => (string)(await server.Send(HttpMethod.Get, "/test/state")).SelectToken("agents[0].connectionStatus.status") == "connected");

                // The -quit instance must exit with code 0 within 30 s, and then the first must
                // exit too, showing the request reached it.
                using (Process second = Process.Start(new ProcessStartInfo("mono", $"\"{exe}\" -quit") { UseShellExecute = false }))
                {
                    Assert.True(second.WaitForExit(30000));
                    Assert.Equal(0, second.ExitCode);
                }
                Assert.True(first.WaitForExit(30000));
            }
            finally
            {
                // Kill only if the first process is still running, so a failed assertion doesn't
                // leave a tray process behind.
                if (first != null && !first.HasExited)
                {
                    first.Kill();
                }
                File.Delete(agentFile);
                if (saved == null)
                {
                    File.Delete(settings);
                }
                else
                {
                    File.WriteAllText(settings, saved);
                }
            }
        }
    }
}
