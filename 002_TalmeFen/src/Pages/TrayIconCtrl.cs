using Microsoft.Extensions.Options;
using SimpleInjector;
using System.Windows.Forms;
using TalmeFen.Config;
using TalmeFen.Services;
using TalmeFen.Utility;

namespace TalmeFen.Pages
{
    /// <summary>
    /// Drives the tray: follows the connection state, owns task polling (a timer that runs while
    /// the agent is connected and not paused) and opens the tray's windows.
    /// </summary>
    public class TrayIconCtrl : ICtrl<TrayIconModel>
    {
        private readonly IStatusService statusService;
        private readonly IAgent agent;
        private readonly Container container;
        private readonly ITimer pollTimer;
        private readonly ITimer resumeTimer;
        private TrayIconModel model;
        private IView aboutView;
        private IView logView;

        /// <summary>
        /// Raised every polling interval (the settings' Polling.ClinicalTasksInterval, in seconds)
        /// while polling runs: the task loop polls here.
        /// </summary>
        public event EventHandler Poll;

        public TrayIconCtrl(
            IStatusService _statusService,
            IAgent _agent,
            ITimerFactory timerFactory,
            IOptions<AppSettings> options,
            Container _container)
        {
            statusService = _statusService;
            agent = _agent;
            container = _container;

            pollTimer = timerFactory.CreateNew();
            pollTimer.Interval = options.Value.Polling.ClinicalTasksInterval.Value * 1000;
            pollTimer.AutoReset = true;
            pollTimer.Elapsed += (s, e) => Poll?.Invoke(this, EventArgs.Empty);

            // One-shot: ends a pause.
            resumeTimer = timerFactory.CreateNew();
            resumeTimer.AutoReset = false;
            resumeTimer.Elapsed += async (s, e) => await Resume();
        }

        public void Register(TrayIconModel _model)
        {
            model = _model;
            statusService.EvvovelSuccess += OnConnectionChange;
            statusService.EvvovelFail += OnConnectionChange;
            statusService.ClinicalSuccess += OnConnectionChange;
            statusService.ClinicalFail += OnConnectionChange;
            OnConnectionChange(this, EventArgs.Empty);
        }

        private void OnConnectionChange(object sender, EventArgs e)
        {
            model.IsConnected = statusService.EvvovelConnected && statusService.ClinicalConnected;
            model.Icon = model.IsConnected ? EvvovelIcon.Regular : EvvovelIcon.Warning;
            UpdatePolling();
        }

        private void UpdatePolling()
        {
            pollTimer.Enabled = model.IsConnected && !model.IsPaused;
            model.IsPollingEnabled = pollTimer.Enabled;
        }

        /// <summary>
        /// Stops polling for the given number of seconds.
        /// </summary>
        public Task Pause(int seconds)
        {
            model.IsPaused = true;
            UpdatePolling();
            resumeTimer.Stop();
            resumeTimer.Interval = seconds * 1000;
            resumeTimer.Start();
            return Task.CompletedTask;
        }

        public Task Resume()
        {
            resumeTimer.Stop();
            model.IsPaused = false;
            UpdatePolling();
            return Task.CompletedTask;
        }

        /// <summary>
        /// Asks for the agent's ODS code and registers the agent for that practice (in the
        /// background; the agent file keeps the code and the new credentials).
        /// </summary>
        public void ChangeOdsCode()
        {
            using (OdsCodeView view = container.GetInstance<OdsCodeView>())
            {
                view.OdsCode = agent.OdsCode;
                if (view.ShowDialog() == DialogResult.OK)
                {
                    string odsCode = view.OdsCode;
                    Task.Run(() => container.GetInstance<AgentService>().Register(odsCode));
                }
            }
        }

        /// <summary>
        /// One About window at a time: a second call brings the open one forward.
        /// </summary>
        public void ShowAbout()
        {
            if (aboutView == null)
            {
                aboutView = container.GetInstance<AboutView>();
                aboutView.Closed += (s, e) => aboutView = null;
                aboutView.Show();
            }
            else
            {
                aboutView.Focus();
            }
        }

        public void ShowLog()
        {
            if (logView == null)
            {
                logView = container.GetInstance<ClinicalLogView>();
                logView.Closed += (s, e) => logView = null;
                logView.Show();
            }
            else
            {
                logView.Focus();
            }
        }
    }
}
