/*
 * Keeps a hidden form whose tray icon and context menu mirror a TrayIconModel, and passes menu
 * clicks to TrayIconCtrl. The constructor registers the model with the controller and gives the
 * icon to the notification service. It then subscribes to the model's PropertyChanged and applies
 * the current icon, pause and connection state once. After that, each reported change updates only
 * the menu items or icon tied to that property.
 */
using TalmeFen.Extensions;
using TalmeFen.Services;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace TalmeFen.Pages
{
    public partial class TrayIconView : Form, IView
    {
        private readonly TrayIconModel model;
        public TrayIconCtrl Ctrl { get; private set; }
        /// <summary>
        /// The model's Icon value is cast to int and used as an index here, so its order must
        /// match: 0 is the normal icon and 1 the warning icon. Any other value throws.
        /// </summary>
        private readonly Icon[] icons = new Icon[] { Resources.evvovel_icon, Resources.evvovel_warning_icon };

        public TrayIconView(TrayIconModel _model, TrayIconCtrl _ctrl, INotificationService notificationService)
        {
            InitializeComponent();
            // Hidden, minimized and kept off the taskbar, so only the tray icon shows.
            Visible = false;
            WindowState = FormWindowState.Minimized;
            ShowInTaskbar = false;

            model = _model;
            Ctrl = _ctrl;
            Ctrl.Register(model);

            notificationService.RegisterIcon(notifyIcon);

            model.PropertyChanged += OnPropertyChanged;
            // Applied once here because PropertyChanged reports only later changes.
            OnIconChange();
            OnPauseChange();
            OnPollingEnabled();

            changeOdsToolStripMenuItem.Click += (s, e) => { Ctrl.ChangeOdsCode(); };
            resumeMenuItem.Click += async (object sender, EventArgs e) => { await Ctrl.Resume(); };
            // Pause takes seconds, so 5 minutes is 5 * 60 = 300.
            pause5MenuItem.Click += async (object sender, EventArgs e) => { await Ctrl.Pause(5 * 60); };
            pause20MenuItem.Click += async (object sender, EventArgs e) => { await Ctrl.Pause(20 * 60); };
            pause60MenuItem.Click += async (object sender, EventArgs e) => { await Ctrl.Pause(60 * 60); };
            aboutMenuItem.Click += (object sender, EventArgs e) => { Ctrl.ShowAbout(); };
            // The icon is hidden before Close so it does not stay in the tray after the form ends.
            quitMenuItem.Click += (object sender, EventArgs e) => { notifyIcon.Visible = false; Close(); };
            // Asked to close from another thread (Application.Exit on -quit), the tray quits as its
            // Quit item does, on its own thread, where the icon can be hidden.
            FormClosing += (object sender, FormClosingEventArgs e) => { if (InvokeRequired) { e.Cancel = true; BeginInvoke((Action)quitMenuItem.PerformClick); } };
            logMenuItem.Click += (object sender, EventArgs e) => { Ctrl.ShowLog(); };
        }

        private void OnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            this.BeginInvokeIfRequired(() =>
            {
                // Property names not listed below are ignored.
                switch (e.PropertyName)
                {
                    case (nameof(TrayIconModel.Icon)):
                        OnIconChange();
                        break;
                    case (nameof(TrayIconModel.IsPaused)):
                        OnPauseChange();
                        break;
                    case (nameof(TrayIconModel.IsPollingEnabled)):
                        OnPollingEnabled();
                        break;
                }
            });
        }

        private void OnIconChange()
        {
            notifyIcon.Icon = icons[(int)model.Icon];
        }

        private void OnPauseChange()
        {
            // Exactly one of Resume and Pause is visible at a time.
            resumeMenuItem.Visible = model.IsPaused;
            pauseMenuItem.Visible = !model.IsPaused;
        }

        private void OnPollingEnabled()
        {
            // Both items are enabled from IsConnected, which is read again whenever
            // IsPollingEnabled changes.
            resumeMenuItem.Enabled = model.IsConnected;
            pauseMenuItem.Enabled = model.IsConnected;

            if (model.IsConnected)
            {
                resumeMenuItem.ToolTipText = "Start TalmeFen checking for incoming tasks";
                pauseMenuItem.ToolTipText = "Stop TalmeFen from checking for incoming tasks";
            }
            else
            {
                resumeMenuItem.ToolTipText = "TalmeFen has not started checking for tasks";
                pauseMenuItem.ToolTipText = "TalmeFen has not started checking for tasks";
            }
        }

    }
}
