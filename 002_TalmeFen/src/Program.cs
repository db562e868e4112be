using Microsoft.Extensions.Options;
using SimpleInjector;
using SimpleInjector.Diagnostics;
using SingleInstance;
using System.IO.Abstractions;
using System.Windows.Forms;
using TalmeFen.Api;
using TalmeFen.Config;
using TalmeFen.Core.Utility;
using TalmeFen.Pages;
using TalmeFen.Services;
using TalmeFen.Setup;
using TalmeFen.Trace;
using TalmeFen.Utility;

namespace TalmeFen
{
    public static partial class Program
    {
        /// <summary>
        /// The agent's trace source; its switch is set from the settings' log level
        /// (Setup/LoadConfig).
        /// </summary>
        public static readonly TalmeFenTraceSource TalmeFenTrace = new TalmeFenTraceSource("TalmeFen");

        [STAThread]
        public static void Main(string[] args)
        {
            // A second instance hands its arguments to the first and exits here.
            SingleInstanceService singleInstance = SingleInstanceSetup.Init(args);

            Container container = CreateContainer();
            LoadConfig.Init(container, Application.ExecutablePath);
            SquirrelManager.Init(container).GetAwaiter().GetResult();
            ManageManifest.Init(container.GetInstance<IEnvironmentUtility>(), container.GetInstance<IFileUtility>());
            LoadAgent.Init(container).GetAwaiter().GetResult();
            SocketConnect.ConnectSocketIO(container);

            // SimpleInjector would verify on the first resolve, before the settings file is loaded
            // (singletons read their server addresses when built); it verifies here instead.
            container.Verify();
            TrayIconView tray = container.GetInstance<TrayIconView>();
            // The agent's work (pairing, login, clinical system, tasks) runs off the tray's thread.
            Task.Run(container.GetInstance<AgentService>().Start);
            Application.Run(tray);
            GC.KeepAlive(singleInstance);
        }

        /// <summary>
        /// The agent's registrations: settings, services and utilities as singletons, the APIs and
        /// channels (which take the agent's token and ids when built) transient, the tray as
        /// singletons and its windows transient.
        /// </summary>
        public static Container CreateContainer()
        {
            var container = new Container();
            container.Options.EnableAutoVerification = false;

            var appSettings = new AppSettings();
            container.RegisterInstance(appSettings);
            container.RegisterInstance<IOptions<AppSettings>>(Options.Create(appSettings));
            container.Register<IAgent, Agent>(Lifestyle.Singleton);

            container.Register<IStatusService, StatusService>(Lifestyle.Singleton);
            container.Register<IClinicalLoggingService, ClinicalLoggingService>(Lifestyle.Singleton);
            container.Register<INotificationService, NotificationService>(Lifestyle.Singleton);
            container.Register<IAgentUpdateService, AgentUpdateService>(Lifestyle.Singleton);
            container.Register<IRegisterService, RegisterService>(Lifestyle.Singleton);
            container.Register<IPipeService, PipeService>(Lifestyle.Singleton);
            container.Register<AgentService>(Lifestyle.Singleton);

            container.Register<IFileSystem, FileSystem>(Lifestyle.Singleton);
            container.Register<IFileUtility, FileUtility>(Lifestyle.Singleton);
            container.Register<IEnvironmentUtility, EnvironmentUtility>(Lifestyle.Singleton);
            container.Register<ITimerFactory, TimerFactory>(Lifestyle.Singleton);
            container.Register<IHttpClientUtility, HttpClientUtility>(Lifestyle.Singleton);
            container.Register<IGraphQLClientUtility, GraphQLClientUtility>(Lifestyle.Singleton);
            container.Register<ISocketIOUtility, SocketIOUtility>(Lifestyle.Singleton);
            container.Register<IPipeServerFactory, PipeServerFactory>(Lifestyle.Singleton);
            container.Register<IFormOpener>(() => new FormOpener(container), Lifestyle.Singleton);
            container.Register<IClinicalSystemFactory>(() => new ClinicalSystemFactory(container), Lifestyle.Singleton);

            container.Register<IBaseSocketIO, BaseSocketIO>(Lifestyle.Singleton);
            container.Register<IBaseGraphQL, BaseGraphQL>();
            container.Register<IEvvovelBaseApi, EvvovelBaseApi>();
            container.Register<ILoginApi, LoginApi>();
            container.Register<IAgentsApi, AgentsApi>();
            container.Register<IClientLogsApi, ClientLogsApi>();
            container.Register<ITouchClinicalTasksApi, TouchClinicalTasksApi>();
            container.Register<IIm1TransactionsApi, Im1TransactionsApi>();
            container.Register<IAgentChannel, AgentChannel>();
            container.Register<IAgentPairingChannel, AgentPairingChannel>();
            container.Register<ITouchClinicalTasksChannel, TouchClinicalTasksChannel>();

            container.Register<TrayIconModel>(Lifestyle.Singleton);
            container.Register<TrayIconCtrl>(Lifestyle.Singleton);
            container.Register<TrayIconView>(Lifestyle.Singleton);
            container.Register<AboutModel>();
            container.Register<AboutCtrl>();
            container.Register<AboutView>();
            container.Register<ClinicalLogModel>();
            container.Register<ClinicalLogCtrl>();
            container.Register<ClinicalLogView>();
            container.Register<InstallOptionsModel>();
            container.Register<InstallOptionsCtrl>();
            container.Register<InstallOptionsView>();
            container.Register<OdsCodeView>();

            // Each window is disposed by its opener or, once shown and closed, by WinForms.
            foreach (Type view in new[] { typeof(AboutView), typeof(ClinicalLogView), typeof(InstallOptionsView), typeof(OdsCodeView) })
            {
                container.GetRegistration(view).Registration.SuppressDiagnosticWarning(DiagnosticType.DisposableTransientComponent, "Dispose is being called by WinForms or the opener");
            }

            return container;
        }
    }
}
