using System.Net.Http.Headers;
using System.Reflection;
using GraphQL;
using Newtonsoft.Json;
using SimpleInjector;
using TalmeFen.Api;
using TalmeFen.Clinical;
using TalmeFen.Clinical.Models;
using TalmeFen.Config;
using TalmeFen.Exceptions;
using TalmeFen.Pages;
using TalmeFen.Utility;

namespace TalmeFen.Services
{
    /// <summary>
    /// The agent's work, joined from its parts: pairing (or registering for a practice), login and
    /// the agent's settings, the clinical system they name, the agent's and the site's channels,
    /// and clinical tasks taken (by channel event, and at each poll of the tray's controller while
    /// it is connected and not paused), claimed, run by their method on the clinical system and
    /// answered. Failures go to the log and, once logged in, to the server's client logs.
    /// </summary>
    public class AgentService
    {
        private readonly IAgent agent;
        private readonly IAgentUpdateService agentUpdateService;
        private readonly IStatusService statusService;
        private readonly IClinicalLoggingService loggingService;
        private readonly INotificationService notificationService;
        private readonly IClinicalSystemFactory clinicalSystemFactory;
        private readonly IPipeService pipeService;
        private readonly IGraphQLClientUtility graphQLClient;
        private readonly TrayIconModel trayModel;
        private readonly Container container;

        // Built once logged in: they take the agent's token and ids when built.
        private IAgentsApi agentsApi;
        private ITouchClinicalTasksApi tasksApi;
        private IClientLogsApi clientLogsApi;
        private IAgentChannel agentChannel;
        private ITouchClinicalTasksChannel tasksChannel;
        private IAgentPairingChannel pairingChannel;

        // 1 while a start runs and once one has succeeded; a failed start runs again when the
        // socket connects to the server.
        private int started;

        public IClinicalSystem ClinicalSystem { get; private set; }

        public AgentService(
            IAgent _agent,
            IAgentUpdateService _agentUpdateService,
            IStatusService _statusService,
            IClinicalLoggingService _loggingService,
            INotificationService _notificationService,
            IClinicalSystemFactory _clinicalSystemFactory,
            IPipeService _pipeService,
            IGraphQLClientUtility _graphQLClient,
            TrayIconModel _trayModel,
            TrayIconCtrl trayCtrl,
            ISocketIOUtility socketIO,
            Container _container)
        {
            agent = _agent;
            agentUpdateService = _agentUpdateService;
            statusService = _statusService;
            loggingService = _loggingService;
            notificationService = _notificationService;
            clinicalSystemFactory = _clinicalSystemFactory;
            pipeService = _pipeService;
            graphQLClient = _graphQLClient;
            trayModel = _trayModel;
            container = _container;

            trayCtrl.Poll += async (s, e) => await Try("polling", async () =>
            {
                await agentsApi.UpdateLastSeen(statusService.EvvovelConnected);
                await PollTasks();
            });
            socketIO.OnConnected += (s, e) => _ = Begin();
        }

        /// <summary>
        /// An agent with credentials logs in; one without asks for a pairing code.
        /// </summary>
        public Task Start()
        {
            _ = pipeService.Start();
            return Begin();
        }

        private Task Begin() => Interlocked.Exchange(ref started, 1) == 1 ? Task.CompletedTask : Try("starting", async () =>
        {
            try
            {
                await (string.IsNullOrEmpty(agent.AgentGuid) ? Pair() : Login());
            }
            catch
            {
                started = 0;
                throw;
            }
        });

        /// <summary>
        /// The tray's Change ODS code: registers this machine as an agent of that practice and logs
        /// in with the new credentials.
        /// </summary>
        public Task Register(string odsCode) => Try("registering", async () =>
        {
            var details = Checked(await container.GetInstance<IAgentsApi>().SaveAgentDetails(odsCode)).CreateAgentDetails;
            await Stop();
            agent.OdsCode = odsCode;
            await SaveCredentials(details);
        });

        /// <summary>
        /// Shows a pairing code; once the user enters it on the service, the pairing channel brings
        /// the agent's credentials.
        /// </summary>
        private async Task Pair()
        {
            var code = Checked(await container.GetInstance<IAgentsApi>().GetAgentCode()).GetAgentCode;
            agent.PairingCode = code.Code;
            agent.PairingGuid = code.Guid;

            pairingChannel = container.GetInstance<IAgentPairingChannel>();
            pairingChannel.OnPairing(details => _ = Try("pairing", async () =>
            {
                await pairingChannel.Unsubscribe();
                await SaveCredentials(details);
            }));
            await pairingChannel.Subscribe();

            loggingService.AddLogEntry("Pairing code: " + code.Code);
            notificationService.NotifyInfo("Pairing code: " + code.Code);
        }

        private Task SaveCredentials(Api.GraphQLModels.Agent details)
        {
            agent.AgentGuid = details.Guid;
            agent.AgentPassword = details.Password;
            agent.WcmsId = details.WcmsId;
            agentUpdateService.SaveAgentFile(agent);
            return Login();
        }

        private async Task Login()
        {
            agent.Token = await container.GetInstance<ILoginApi>().Login(agent.AgentGuid, agent.AgentPassword);
            graphQLClient.HttpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", agent.Token);
            agentsApi = container.GetInstance<IAgentsApi>();
            tasksApi = container.GetInstance<ITouchClinicalTasksApi>();
            clientLogsApi = container.GetInstance<IClientLogsApi>();
            agent.AgentSettings = Checked(await agentsApi.GetAgentSettings()).SelfAgentDetails;

            agentChannel = container.GetInstance<IAgentChannel>();
            agentChannel.OnAgentChange(settings => _ = Try("updating the agent's settings", () =>
            {
                agent.AgentSettings = settings;
                agentUpdateService.SaveAgentFile(agent);
                return ConnectClinicalSystem();
            }));
            agentChannel.OnAgentDeleted(() => _ = Try("removing the agent", async () =>
            {
                await Stop();
                agent.AgentGuid = null;
                agent.AgentPassword = null;
                agent.WcmsId = null;
                agent.Token = null;
                agentUpdateService.SaveAgentFile(agent);
                await Pair();
            }));
            await agentChannel.Subscribe();

            tasksChannel = container.GetInstance<ITouchClinicalTasksChannel>();
            tasksChannel.OnTaskEvent(task =>
            {
                if (trayModel.IsPollingEnabled)
                {
                    _ = Try("running task " + task.id, () => RunTask(task));
                }
            });
            tasksChannel.ShouldPoll += (s, e) => _ = Try("polling", PollTasks);
            await tasksChannel.Subscribe();

            await ConnectClinicalSystem();
        }

        /// <summary>
        /// Builds the clinical system the agent's settings name and connects it; a previous one is
        /// disposed.
        /// </summary>
        private Task ConnectClinicalSystem()
        {
            ClinicalSystem?.Dispose();
            statusService.SetClinicalSystem(agent.AgentSettings.ClinicalSystem ?? ClinicalSystemId.unknown);
            IClinicalSystem clinicalSystem = ClinicalSystem = clinicalSystemFactory.Create();

            clinicalSystem.ActivationRequired += (s, e) => pipeService.QueueMessage(e.Data);
            clinicalSystem.PatientCallIn += (s, e) => _ = Try("calling a patient in", () => tasksApi.CallIn(e.PatientName, e.ToDestination, e.SiteId, e.NhsNumber));
            clinicalSystem.StepDownAgent = async e =>
            {
                await agentsApi.StepDown();
                return true;
            };
            clinicalSystem.Connected += (s, e) => agentChannel.SendConnectionStatus("connected");
            clinicalSystem.Disconnected += (s, e) => agentChannel.SendConnectionStatus("disconnected");
            return clinicalSystem.Connect();
        }

        /// <summary>
        /// Leaves the agent's channels and lets the clinical system go; polling stops with it.
        /// </summary>
        private async Task Stop()
        {
            ClinicalSystem?.Dispose();
            ClinicalSystem = null;
            statusService.ConfigMissingStatus();
            if (agentChannel != null)
            {
                await agentChannel.Unsubscribe();
                await tasksChannel.Unsubscribe();
            }
        }

        private async Task PollTasks()
        {
            if (!trayModel.IsPollingEnabled)
            {
                return;
            }
            foreach (TouchClinicalTaskModel task in await tasksApi.Get())
            {
                await Try("running task " + task.id, () => RunTask(task));
            }
        }

        /// <summary>
        /// Claims the task (another agent may have it: then it is left), runs its method with its
        /// request on the clinical system, and sends back the clinical system's response, or the
        /// failure as a refusal.
        /// </summary>
        private async Task RunTask(TouchClinicalTaskModel task)
        {
            if (!await tasksApi.PutFetched(task.id))
            {
                loggingService.AddLogEntry("Task " + task.id + " was taken by another agent");
                return;
            }

            Task Answer(object response) => tasksApi.Put(new TouchClinicalTaskResponseModel { response = JsonConvert.SerializeObject(response) }, task.id);
            try
            {
                // Only the clinical operations, which give a clinical response, are tasks.
                MethodInfo method = typeof(IClinicalSystem).GetMethods()
                    .SingleOrDefault(m => m.Name == task.method && typeof(AbstractClinicalResponse).IsAssignableFrom(m.ReturnType.GenericTypeArguments.FirstOrDefault()))
                    ?? throw new AgentException("Unknown task method " + task.method);
                object[] args = method.GetParameters().Select(p => JsonConvert.DeserializeObject(task.request ?? "{}", p.ParameterType)).ToArray();
                Task call = (Task)method.Invoke(ClinicalSystem, args);
                await call;
                await Answer(call.GetType().GetProperty("Result").GetValue(call));
            }
            catch (Exception ex)
            {
                await Answer(new { Success = false, ErrorMessage = ex.Message });
                throw;
            }
        }

        private static T Checked<T>(GraphQLResponse<T> response)
        {
            return response.Errors?.Length > 0 ? throw new GraphQLException(response.Errors) : response.Data;
        }

        private async Task Try(string what, Func<Task> job)
        {
            try
            {
                await job();
            }
            catch (Exception ex)
            {
                Facade.Log.LogError(ex, "Failed {what}", what);
                loggingService.AddLogEntry("Failed " + what + ": " + ex.Message, true);
                if (clientLogsApi != null)
                {
                    await clientLogsApi.Post("Failed " + what + ": " + ex);
                }
            }
        }
    }
}
