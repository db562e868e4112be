/*
 * Runs the TalmeFen agent end to end. EvvovelServerFixture starts the stub server script with node
 * on a free loopback port and wraps JSON requests to it. AgentJobsTests builds the agent's
 * container as Program does and points every base URL at that server. It then drives pairing,
 * login, tasks, settings changes and clinical events. The tests post work and read state through
 * the server's /test routes, and poll with Until until the agent's answer or change appears. After
 * each test, Dispose destroys the pipe service of the first container that test started and
 * deletes its temporary folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using calvovio.library;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SimpleInjector;
using TalmeFen.Clinical;
using TalmeFen.Config;
using TalmeFen.Core.Models;
using TalmeFen.Models.EventArgs;
using TalmeFen.Pages;
using TalmeFen.Services;
using TalmeFen.Setup;
using Xunit;

// The agents' windows and the tray's tests share WinForms: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TalmeFen.Tests
{
    /// <summary>
    /// The service's server stand-in (stubs/EvvovelServer), on a free port, for the class's tests.
    /// </summary>
    public class EvvovelServerFixture : IDisposable
    {
        /// <summary>
        /// The running server process; Start replaces it and Dispose kills it.
        /// </summary>
        private Process server;
        public int Port { get; }
        public HttpClient Http { get; } = new HttpClient();

        public EvvovelServerFixture()
        {
            // Binding to port 0 lets the system pick a free port, which is released at once so the
            // server can bind it.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Start();
            Http.BaseAddress = new Uri($"http://127.0.0.1:{Port}");
        }

        /// <summary>
        /// Starts the server on the fixture's port (again, after Dispose), with no data.
        /// </summary>
        public void Start()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up from the test output folder until one contains the server script. If no
            // folder above has it, GetDirectoryName ends at null and Path.Combine throws.
            while (!File.Exists(Path.Combine(dir, "stubs/EvvovelServer/server.js")))
            {
                dir = Path.GetDirectoryName(dir);
            }
            // The port is the script's only argument, and output is redirected so its first line
            // can be read.
            server = Process.Start(new ProcessStartInfo("node", $"stubs/EvvovelServer/server.js {Port}")
            {
                WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true
            });
            // Start returns only after the server prints its first line of output; the line itself
            // is not checked.
            server.StandardOutput.ReadLine();
        }

        /// <summary>
        /// The body, if any, is sent as JSON, and every response body is parsed as JSON whatever
        /// its status code; a reply that is not JSON makes JToken.Parse throw.
        /// </summary>
        public async Task<JToken> Send(HttpMethod method, string path, object body = null)
        {
            var request = new HttpRequestMessage(method, path);
            if (body != null)
            {
                request.Content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
            }
            HttpResponseMessage response = await Http.SendAsync(request);
            return JToken.Parse(await response.Content.ReadAsStringAsync());
        }

        /// <summary>
        /// Credentials an agent of the practice was given earlier (the registration mutation).
        /// </summary>
        public async Task<JToken> Register(string name, string odsCode)
        {
            // The guid, password and wcmsId this returns are what StartAgent copies onto the
            // agent.
            JToken result = await Send(HttpMethod.Post, "/graphql", new
            {
                query = "mutation createAgentDetails($name: String!, $odsCode: String!) { createAgentDetails(name: $name, odsCode: $odsCode) { guid password wcmsId } }",
                variables = new { name, odsCode }
            });
            return result["data"]["createAgentDetails"];
        }

        public void Dispose()
        {
            // WaitForExit makes sure the process has ended before Start can be called again on the
            // same port.
            server.Kill();
            server.WaitForExit();
            server.Dispose();
        }
    }

    /// <summary>
    /// The agent's jobs, each through the agent as Program joins it (its container, started the way
    /// Main starts it), against the server stand-in and the Mock clinical system. Each test has its
    /// own practice, so agents of earlier tests take none of its tasks.
    /// </summary>
    public class AgentJobsTests : IClassFixture<EvvovelServerFixture>, IDisposable
    {
        private readonly EvvovelServerFixture server;
        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own practice code: T
        /// followed by six hex digits.
        /// </summary>
        private readonly string odsCode = "T" + Guid.NewGuid().ToString("N").Substring(0, 6);
        private readonly string folder = Path.Combine(Path.GetTempPath(), "talmefen-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Holds the first container this test starts; later StartAgent calls return theirs without
        /// replacing it.
        /// </summary>
        private Container container;

        public AgentJobsTests(EvvovelServerFixture fixture)
        {
            server = fixture;
            Directory.CreateDirectory(folder);
            // The tray's window would make itself the test's synchronization context, where awaits
            // wait for a message loop that tests do not run.
            WindowsFormsSynchronizationContext.AutoInstall = false;
        }

        public void Dispose()
        {
            // If no agent was started, container is null and only the folder is removed.
            container?.GetInstance<IPipeService>().Destroy().GetAwaiter().GetResult();
            Directory.Delete(folder, true);
        }

        /// <summary>
        /// These resolve from the first container, so in a test with two agents they describe the
        /// first.
        /// </summary>
        private IAgent Agent => container.GetInstance<IAgent>();
        private AgentService Service => container.GetInstance<AgentService>();
        private TrayIconModel Tray => container.GetInstance<TrayIconModel>();

        /// <summary>
        /// The practice on the server, with the Mock clinical system (id 90).
        /// </summary>
        private Task<JToken> SetPractice(object agentSettings = null) =>
            server.Send(HttpMethod.Put, "/test/sites/" + odsCode, new { clinicalSystem = 90, agentSettings });

        /// <summary>
        /// What Program.Main does, with the server's address, a 1 s task poll and an agent file of
        /// the test's own.
        /// </summary>
        private Container StartAgent(JToken credentials = null, string password = null)
        {
            // Settings are changed on the resolved AppSettings before any of the start-up steps
            // below read them.
            Container agentContainer = Program.CreateContainer();
            AppSettings settings = agentContainer.GetInstance<AppSettings>();
            // The API, legacy and echo addresses all point at the local server.
            settings.ApiBaseUrl = settings.LegacyBaseUrl = settings.EchoBaseUrl = "127.0.0.1:" + server.Port;
            settings.Polling.ClinicalTasksInterval = 1;
            // Each agent gets its own file name, so a second agent in the same test does not
            // overwrite the first one's.
            settings.PathToAgentFile = Path.Combine(folder, "agent" + Guid.NewGuid().ToString("N") + ".json");
            // With credentials the agent starts already registered; without them it has none and
            // asks for a pairing code.
            if (credentials != null)
            {
                IAgent agent = agentContainer.GetInstance<IAgent>();
                agent.AgentGuid = (string)credentials["guid"];
                // The password override lets a test log in with a real guid but wrong credentials.
                agent.AgentPassword = password ?? (string)credentials["password"];
                agent.WcmsId = (int)credentials["wcmsId"];
            }

            // The start-up steps run in Main's order: load the agent, connect the socket, verify
            // the container, create the tray view and start the service.
            LoadAgent.Init(agentContainer).GetAwaiter().GetResult();
            SocketConnect.ConnectSocketIO(agentContainer);
            agentContainer.Verify();
            agentContainer.GetInstance<TrayIconView>();
            // The service starts on the thread pool, so StartAgent returns without waiting on it.
            Task.Run(agentContainer.GetInstance<AgentService>().Start);
            container ??= agentContainer;
            return agentContainer;
        }

        private async Task<JToken> StartConnectedAgent()
        {
            await SetPractice();
            JToken credentials = await server.Register("surgery-pc", odsCode);
            StartAgent(credentials);
            await Until(() => Tray.IsConnected);
            return credentials;
        }

        /// <summary>
        /// Wraps the condition in a completed task and passes on the caller's line for the timeout
        /// message.
        /// </summary>
        private static Task Until(Func<bool> done, [CallerLineNumber] int line = 0) => Until(() => Task.FromResult(done()), line);

        internal static async Task Until(Func<Task<bool>> done, [CallerLineNumber] int line = 0)
        {
            // Checks the condition, then waits 100 ms before the next check, and fails after 30
            // seconds.
            for (var watch = Stopwatch.StartNew(); !await done(); await Task.Delay(100))
            {
                Assert.True(watch.Elapsed.TotalSeconds < 30, "timed out waiting at line " + line);
            }
        }

        private async Task<JToken> Answered(string id)
        {
            JToken task = null;
            // Once answered, a task's response is a string, and that string is itself JSON, hence
            // the second parse.
            await Until(async () => (task = await server.Send(HttpMethod.Get, "/test/tasks/" + id))["response"].Type == JTokenType.String);
            return JObject.Parse((string)task["response"]);
        }

        private async Task<JToken> State()
        {
            return await server.Send(HttpMethod.Get, "/test/state");
        }

        private async Task<JToken> AgentOnServer(string guid)
        {
            // Single throws if the guid is missing or listed twice.
            return (await State())["agents"].Single(a => (string)a["guid"] == guid);
        }

        /// <summary>
        /// The user's side: a task for the practice; waits for the agent's answer.
        /// </summary>
        private async Task<JObject> RunTask(string method, object request = null)
        {
            // The server gives the task its id, and the answer is then awaited by polling that id.
            string id = (string)(await server.Send(HttpMethod.Post, "/test/tasks", new { odsCode, method, request }))["id"];
            return (JObject)await Answered(id);
        }

        [Fact]
        public async Task PairingSavesTheCredentialsAndLogsIn()
        {
            // The agent starts while the server is down: it asks for a pairing code once the server is up.
            server.Dispose();
            // The agent starts with no server to reach; after two seconds the server is started
            // again and the practice is set.
            StartAgent();
            await Task.Delay(2000);
            server.Start();
            await SetPractice();
            await Until(() => Agent.PairingCode != null);
            // While unpaired, the tray shows the Warning icon.
            Assert.Equal(EvvovelIcon.Warning, Tray.Icon);

            // Joins the code the agent shows to the practice and returns the new credentials.
            JToken paired = await server.Send(HttpMethod.Post, "/test/pairing", new { code = Agent.PairingCode, odsCode });

            await Until(() => Tray.IsConnected);
            Assert.Equal(EvvovelIcon.Regular, Tray.Icon);
            // The credentials must be saved to the agent file, not just held in memory.
            JObject file = JObject.Parse(File.ReadAllText(container.GetInstance<AppSettings>().PathToAgentFile));
            Assert.Equal((string)paired["guid"], (string)file["AgentGuid"]);
            Assert.Equal((int)paired["wcmsId"], (int)file["WcmsId"]);
            Assert.Equal(ClinicalSystemId.mock, Agent.AgentSettings.ClinicalSystem);
            Assert.Equal(ClinicalSystemId.mock, Service.ClinicalSystem.ApiId);
            // A task that succeeds shows the login reached the Mock clinical system.
            Assert.True((bool)(await RunTask("StaffList"))["Success"]);
        }

        [Fact]
        public async Task ChangeOdsCodeRegistersTheAgentForThePractice()
        {
            await SetPractice();
            StartAgent();
            await Until(() => Agent.PairingCode != null);

            // The tray's entry asks for the code in a dialog: typed in and confirmed here.
            var typeIn = new Timer { Interval = 200 };
            // This Windows Forms timer ticks on the UI thread while the modal dialog runs its
            // message loop. Every 200 ms it looks for the open OdsCodeView, fills in the code and
            // closes the dialog with OK.
            typeIn.Tick += (s, e) =>
            {
                OdsCodeView view = Application.OpenForms.OfType<OdsCodeView>().SingleOrDefault();
                if (view != null)
                {
                    typeIn.Stop();
                    view.OdsCode = odsCode;
                    view.DialogResult = DialogResult.OK;
                }
            };
            typeIn.Start();
            // ChangeOdsCode shows the dialog modally and goes on once the timer has closed it.
            container.GetInstance<TrayIconView>().Ctrl.ChangeOdsCode();

            await Until(() => Tray.IsConnected);
            JObject file = JObject.Parse(File.ReadAllText(container.GetInstance<AppSettings>().PathToAgentFile));
            Assert.Equal(odsCode, (string)file["OdsCode"]);
            JToken onServer = await AgentOnServer((string)file["AgentGuid"]);
            // The agent registers under the machine's name.
            Assert.Equal(Environment.MachineName, (string)onServer["name"]);
        }

        [Fact]
        public async Task AFailedLoginLeavesTheAgentNotConnected()
        {
            await SetPractice();
            bool failed = false;
            StartAgent(await server.Register("surgery-pc", odsCode), "wrong password");
            container.GetInstance<IStatusService>().EvvovelFail += (s, e) => failed = true;

            await Until(() => failed);
            // After a failed login there is no token and no clinical system.
            Assert.Null(Agent.Token);
            Assert.Null(Service.ClinicalSystem);
            Assert.Equal(EvvovelIcon.Warning, Tray.Icon);
        }

        [Fact]
        public async Task TasksRunOnTheClinicalSystemAndAreAnswered()
        {
            JToken credentials = await StartConnectedAgent();

            JObject staff = await RunTask("StaffList");
            Assert.True((bool)staff["Success"]);
            Assert.Contains(staff["StaffList"], s => (string)s["ID"] == "GP945309");

            JObject patient = await RunTask("GetPatientDetails", new { id = "M658360" });
            Assert.True((bool)patient["Success"]);
            Assert.Equal("M658360", (string)patient["Result"]["ID"]);

            // The clinical system refuses: its error is the answer.
            JObject arrived = await RunTask("ArrivePatient", new { inputPatientId = "M658360", inputAppointmentId = "not booked" });
            Assert.False((bool)arrived["Success"]);
            Assert.Equal("Appointment not booked", (string)arrived["ErrorMessage"]);

            JToken state = await State();
            // The server logs each clinical call of this agent in order, with its outcome and the
            // clinical system id 90.
            var transactions = state["im1Transactions"].Where(t => (string)t["agent"] == (string)credentials["guid"]).ToList();
            Assert.Equal(new[] { "staff_list", "patient_demographics", "arrive_patient" }, transactions.Select(t => (string)t["method"]));
            Assert.Equal(new[] { true, true, false }, transactions.Select(t => (bool)t["success"]));
            Assert.Equal("Appointment not booked", (string)transactions[2]["errorText"]);
            Assert.All(transactions, t => Assert.Equal(90, (int)t["api_id"]));
        }

        [Fact]
        public async Task PausedAgentTakesTasksAtThePollAfterResumingAndReportsLastSeen()
        {
            JToken credentials = await StartConnectedAgent();
            TrayIconCtrl ctrl = container.GetInstance<TrayIconView>().Ctrl;
            // While paused the agent takes no tasks: 2.5 seconds, more than two one-second polls,
            // pass and the task is still unfetched.
            await ctrl.Pause(300);

            string id = (string)(await server.Send(HttpMethod.Post, "/test/tasks", new { odsCode, method = "GetLocations" }))["id"];
            await Task.Delay(2500);
            Assert.Equal(JTokenType.Null, (await server.Send(HttpMethod.Get, "/test/tasks/" + id))["fetched"].Type);

            // Resuming lets the next poll take the task.
            await ctrl.Resume();
            Assert.True((bool)(await Answered(id))["Success"]);
            JToken onServer = await AgentOnServer((string)credentials["guid"]);
            Assert.True((bool)onServer["connected"]);
            // The server records the agent as connected, with a last-seen time.
            Assert.NotNull((string)onServer["lastSeen"]);
        }

        [Fact]
        public async Task ATaskClaimedByAnotherAgentIsLeftToIt()
        {
            // The same agent file on two machines: both hear the task, one claim gets 409.
            JToken credentials = await StartConnectedAgent();
            Container first = container;
            // A second container with the same credentials plays the same agent file on another
            // machine.
            Container second = StartAgent(credentials);
            await Until(() => second.GetInstance<TrayIconModel>().IsConnected);
            var log = new StringBuilder();
            // Both agents' logs are collected to find the one whose claim lost.
            first.GetInstance<IClinicalLoggingService>().NewLogEntry += (s, e) => log.AppendLine(e);
            second.GetInstance<IClinicalLoggingService>().NewLogEntry += (s, e) => log.AppendLine(e);

            JObject staff = await RunTask("StaffList");

            Assert.True((bool)staff["Success"]);
            await Until(() => log.ToString().Contains(" was taken by another agent"));
            // Only one transaction is recorded for the shared guid, so the task ran once.
            Assert.Single((await State())["im1Transactions"], t => (string)t["agent"] == (string)credentials["guid"]);
            // Dispose cleans up only the first container, so the second one's pipe service is
            // destroyed here.
            await second.GetInstance<IPipeService>().Destroy();
        }

        [Fact]
        public async Task ErrorsOfTheAgentGoToTheClientLogs()
        {
            JToken credentials = await StartConnectedAgent();
            // Connect is a member of the clinical system but not one of its operations.
            string id = (string)(await server.Send(HttpMethod.Post, "/test/tasks", new { odsCode, method = "Connect" }))["id"];

            JToken log = null;
            // The failure is reported as a client log of type AGENT_ERROR naming the task id and
            // the unknown method, and the task is still answered with Success false.
            await Until(async () => (log = (await State())["clientLogs"].FirstOrDefault(l => (string)l["agent"] == (string)credentials["guid"])) != null);
            Assert.Equal("AGENT_ERROR", (string)log["type"]);
            Assert.Contains($"Failed running task {id}", (string)log["error"]);
            Assert.Contains("Unknown task method Connect", (string)log["error"]);
            JToken answer = await Answered(id);
            Assert.False((bool)answer["Success"]);
            Assert.Equal("Unknown task method Connect", (string)answer["ErrorMessage"]);
        }

        [Fact]
        public async Task SettingsChangesAndRemovalComeByTheAgentsChannel()
        {
            JToken credentials = await StartConnectedAgent();
            IClinicalSystem before = Service.ClinicalSystem;
            string agentFile = container.GetInstance<AppSettings>().PathToAgentFile;
            int saved = 0;
            // Counts the saves of the agent file caused by settings updates.
            container.GetInstance<IAgentUpdateService>().AgentJsonUpdated += (s, e) => saved++;

            // The practice's new settings reach the agent through its channel. The agent swaps in
            // a clinical system that connects with the new IP and saves the agent file once.
            JToken practice = await SetPractice(new { ipAddress = "10.0.0.5", databaseName = "practice" });
            await Until(() => Service.ClinicalSystem != before && Service.ClinicalSystem.IsConnected);
            Assert.Equal("10.0.0.5", Agent.AgentSettings.ClinicalSettings.IP);
            Assert.Equal(1, saved);
            // The reported connection status carries the practice's updatedAt, which ties the
            // report to this settings change.
            await Until(async () => (await AgentOnServer((string)credentials["guid"]))["connectionStatus"] is JObject status
                && (string)status["status"] == "connected" && status["updatedAt"].ToString() == practice["updatedAt"].ToString());

            // The user removes the agent: it forgets its credentials and asks for a pairing code.
            string code = Agent.PairingCode;
            // Deleting the agent on the server makes it clear its guid from the file and request a
            // fresh pairing code, which the server records.
            await server.Send(HttpMethod.Delete, "/test/agents/" + credentials["guid"]);
            await Until(() => Agent.PairingCode != code);
            Assert.Null((string)JObject.Parse(File.ReadAllText(agentFile))["AgentGuid"]);
            Assert.Contains((await State())["pairings"], p => (string)p["code"] == Agent.PairingCode);
            Assert.False(Tray.IsConnected);
        }

        [Fact]
        public async Task CallInStepDownAndActivationAreHandedOn()
        {
            JToken credentials = await StartConnectedAgent();
            IClinicalSystem clinical = Service.ClinicalSystem;

            // A patient called in on the clinical system (the Mock system has no source of its own).
            object api = typeof(ClinicalSystem).GetField("clinicalApi", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(clinical);
            var callIn = (IClinicalAPI.PatientCallInEventHandler)typeof(Mock_API).GetField("PatientCallIn", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(api);
            callIn(api, new PatientCallInEventArgs("Mr John SMITH", "Room 3") { NhsNumber = "9434765919", SiteId = "S1" });
            JToken called = null;
            await Until(async () => (called = (await State())["callIns"].FirstOrDefault(c => (string)c["agent"] == (string)credentials["guid"])) != null);
            // The server stores the four fields of the call-in against the agent.
            Assert.Equal(new[] { "Mr John SMITH", "Room 3", "9434765919", "S1" }, new[] { "patient", "destination", "nhsNumber", "siteId" }.Select(k => (string)called[k]));

            // The clinical system cannot be reached: the agent steps down and asks for a retry.
            Assert.True(await clinical.StepDownAgent(new StepDownAgentEventArgs(apiOnly: true)));
            Assert.Single((await AgentOnServer((string)credentials["guid"]))["stepDowns"]);

            // The clinical system needs activating: the message goes to the user-session helper's pipe.
            using (var pipe = new NamedPipeClientStream(".", "af5ac38a-56ca-4e1a-877a-93cd4ca562a0", PipeDirection.InOut))
            {
                // Connects to the agent's named pipe as the helper would, waiting up to 10
                // seconds.
                pipe.Connect(10000);
                var activation = new ActivateEmisMessage { ClinicalId = calvovio.library.ClinicalAPI.identifiers.EMIS_WEB, Host = "emis-host", Db = "A81001", SupplierId = "supplier" };
                // ActivationRequired is raised through its private field, as with the call-in.
                var raise = (EventHandler<ActivationRequiredEventArgs>)typeof(ClinicalSystem).GetField("ActivationRequired", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(clinical);
                raise(clinical, new ActivationRequiredEventArgs(activation));

                byte[] length = new byte[4];
                // Each message is a 4-byte length, read with BitConverter in the machine's byte
                // order, followed by that many bytes of UTF-8 JSON.
                Assert.Equal(4, pipe.Read(length, 0, 4));
                byte[] text = new byte[BitConverter.ToInt32(length, 0)];
                // A pipe read may return fewer bytes than asked for, so reading loops until the
                // whole message has arrived.
                for (int read = 0; read < text.Length;)
                {
                    read += pipe.Read(text, read, text.Length - read);
                }
                // The JSON carries type names, so it is read with TypeNameHandling.All to get back
                // the activation message type.
                var message = (ActivateEmisMessage)JsonConvert.DeserializeObject(Encoding.UTF8.GetString(text), new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.All });
                Assert.Equal(("emis-host", "A81001", "supplier"), (message.Host, message.Db, message.SupplierId));
            }
        }

        [Fact]
        public void SandboxSettingsReachTheServerOverHttp()
        {
            // The settings file LoadConfig reads, over the built-in settings.
            var settings = new AppSettings();
            settings.LoadFromString("{\"Environment\":\"sandbox\",\"Protocol\":\"https://\"}");
            Assert.All(new[] { settings.ApiUrl, settings.LegacyUrl, settings.EchoUrl }, url => Assert.StartsWith("http://sandbox-", url));
        }
    }
}
