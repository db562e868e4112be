/*
 * Manages the lifetime of the two client windows, the toolbar and the full browser form, from the
 * tray. Init either opens the client at once or waits for the clinical system to become active,
 * polling about once a second. ShowClient then opens one or both windows according to the saved
 * open mode. Events from the toolbar functions and arguments received through the single-instance
 * utility reopen windows, reset the toolbar position or exit the app. Each window is kept as one
 * instance, reused while it is open, and a window that closes while the other is absent or closed
 * triggers a logout.
 */
using System;
using System.Reactive;
using ReactiveUI;
using System.Linq;
using zallevel;
using System.Threading;
using Microsoft.Web.WebView2.Core;
using EvvovelToolbar.BrowserFunctions;
using EvvovelToolbar.Utility;
using Splat;
using EvvovelToolbar.Config;
using System.Reactive.Disposables;
using EvvovelToolbar.Enums;
using System.Windows;
using EvvovelToolbar.Models;
using MahApps.Metro.IconPacks;
using System.Reactive.Linq;
using EvvovelToolbar.Services;
using System.Threading.Tasks;

namespace EvvovelToolbar.Pages
{
    public class TrayIconViewModel : ReactiveObject
    {
        /// <summary>
        /// Null until first opened, and replaced by a new instance once the held one reports
        /// IsClosed.
        /// </summary>
        private IToolbar toolbar;
        private IBrowserForm browserForm;
        private readonly ITimer clinicalActiveTimer;
        private readonly IToolbarFactory toolbarFactory;
        private readonly SynchronizationContext syncContext;
        private readonly IClinicalUIInteractionManager clinicalManager;
        private readonly IToolbarBrowserFunctions toolbarFunctions;
        private readonly IBrowserFormFactory browserFormFactory;
        private readonly ISingleInstanceUtility singleInstance;
        private readonly IUserSettings userSettings;
        private readonly IStaThread staThread;
        private readonly IUrlService urlService;

        public event EventHandler ExitEvent;

        public TrayIconViewModel(
            IToolbarBrowserFunctions _toolbarFunctions,
            SynchronizationContext _syncContext,
            IToolbarFactory _toolbarFactory,
            IBrowserFormFactory _browserFormFactory,
            IHostScript _browserFunctions,
            ITimer _clinicalActiveTimer,
            ISingleInstanceUtility _singleInstance,
            IUserSettings _userSettings,
            IUrlService _urlService,
            IStaThread _staThread)
        {

            this.toolbarFactory = _toolbarFactory;
            this.syncContext = _syncContext;
            this.clinicalManager = _browserFunctions.Current.ClinicalSystem;
            this.clinicalActiveTimer = _clinicalActiveTimer;
            this.toolbarFunctions = _toolbarFunctions;
            this.browserFormFactory = _browserFormFactory;
            this.singleInstance = _singleInstance;
            this.userSettings = _userSettings;
            this.urlService = _urlService;
            this.staThread = _staThread;

            this.Exit = ReactiveCommand.Create(() => { ExitApp(); });
            this.Open = ReactiveCommand.Create(() => { ShowClient(); });
        }

        public ReactiveCommand<Unit, Unit> Exit { get; }
        public ReactiveCommand<Unit, Unit> Open { get; }

        public void Init(bool listen = false)
        {
            if (listen)
            {
                // A 1000 ms interval with AutoReset false fires once. OnClinicalTimerElapsed
                // restarts the timer while clinical is inactive, so polling runs about once a
                // second without overlapping ticks.
                clinicalActiveTimer.Interval = 1000.0;
                clinicalActiveTimer.AutoReset = false;
                clinicalActiveTimer.Enabled = true;
                clinicalActiveTimer.Elapsed += OnClinicalTimerElapsed;
            }
            else
            {
                ShowClient(isFirst: true);
            }

            // Page requests carry an environment, which the URL service turns into the address the
            // window loads.
            toolbarFunctions.OpenDesktopEvent += (s, ea) =>
            {
                syncContext.Post(state =>
                {
                    string url = urlService.GetUrl(ea.Environment);
                    OpenBrowser(url); 
                }, null);
            };

            toolbarFunctions.OpenToolbarEvent += (s, ea) =>
            {
                syncContext.Post(state => { 
                    string url = urlService.GetUrl(ea.Environment);
                    OpenToolbar(url); 
                }, null);
            };

            // Arguments are handled on the synchronization context. When both -quit and
            // -resetPosition are present, only -quit runs, and any other argument does nothing.
            singleInstance.ArgumentsReceived.ObserveOn(syncContext).Subscribe((args) =>
            {
                if (args.Length == 0)
                {
                    // Evvovel has been opened via shortcut
                    ShowClient();
                }
                else if (args.Contains("-quit"))
                {
                    ExitApp(); 
                }
                else if (args.Contains("-resetPosition"))
                {
                    // Null-conditional, because no toolbar exists yet if only the browser form has
                    // been opened.
                    toolbar?.ResetPosition(); 
                }
            });
        }

        private void OnClinicalTimerElapsed(object s, EventArgs ea)
        {
            // While clinical is inactive, the timer is restarted for another single tick. Once
            // clinical is active, the client opens and ShowClient stops the timer.
            if (clinicalManager.ClinicalActive)
            {
                syncContext.Post(state =>
                {
                    ShowClient();
                }, null);
            }
            else
            {
                clinicalActiveTimer.Start();
            }
        }

        /// <summary>
        /// Any open mode other than ToolbarOnly or DesktopOnly opens both windows. isFirst reaches
        /// the browser form factory only when a new form is created. Stopping the timer ends the
        /// polling started by Init(listen: true).
        /// </summary>
        private void ShowClient(bool isFirst = false)
        {
            if (userSettings.OpenMode == OpenModes.ToolbarOnly)
            {
                OpenToolbar();
            }
            else if (userSettings.OpenMode == OpenModes.DesktopOnly)
            {
                OpenBrowser(isFirst: isFirst);
            }
            else
            {
                OpenToolbar();
                OpenBrowser(isFirst: isFirst);
            }

            clinicalActiveTimer.Stop();
        }

        private void OpenToolbar(string url = null)
        {
            // A missing or closed toolbar is rebuilt and shown with the given url (null by
            // default); an open toolbar is only activated.
            if (toolbar?.IsClosed ?? true)
            {
                toolbar = toolbarFactory.GetInstance();

                toolbar.Closing += (s, e) =>
                {
                    toolbarFunctions.SetToolbarState(state: false);

                    // Logs out only if the browser form is also absent or closed, so closing one
                    // of two open windows keeps the session.
                    if(browserForm?.IsClosed ?? true)
                    {
                        toolbar.Logout();
                    }
                };

                toolbar.Show(url);
                toolbarFunctions.SetToolbarState(state: true);
            }
            else
            {
                toolbar.Activate();
            }
        }


        /// <summary>
        /// Script objects are registered only after InitialiseWebView2 succeeds. Only then is the
        /// form shown and the desktop state reported as true.
        /// </summary>
        private async Task OpenBrowser(string url = null, bool isFirst = false)
        {
            //browserForm is closed
            if (browserForm?.IsClosed ?? true)
            {
                browserForm = browserFormFactory.GetInstance(url: url, isFirst: isFirst);
                try
                {
                    await browserForm.InitialiseWebView2();
                }
                catch (Exception ex)
                {
                    // The form was never shown, so it is released and a later request creates a
                    // new one.
                    browserForm = null;
                    LogHost.Default.Error(ex, "WebView2 initialisation failed.");
                    return;
                }
                browserForm.SetInJavaScriptRepo("toolbarFunctions", toolbarFunctions);
                browserForm.SetInJavaScriptRepo("browserType", new BrowserType("full"));
                browserForm.Closing += (s, e) =>
                {
                    toolbarFunctions.SetDesktopState(state: false);

                    // Mirrors the toolbar's rule: logs out only if the toolbar is absent or
                    // closed.
                    if (toolbar?.IsClosed ?? true)
                    {
                        browserForm.Logout();
                    }
                };

                browserForm.Show();
                toolbarFunctions.SetDesktopState(state: true);
            }
            else
            {
                browserForm.Activate();

                // A form that is open but minimised comes back maximised, not at its previous
                // size.
                if (browserForm.WindowState == System.Windows.Forms.FormWindowState.Minimized)
                {
                    browserForm.WindowState = System.Windows.Forms.FormWindowState.Maximized;
                }
            }
        }


        /// <summary>
        /// Closes both windows, disposes the timer and clears the STA thread, then raises ExitEvent
        /// last so that subscribers see it only after this cleanup.
        /// </summary>
        private void ExitApp()
        {
            toolbar?.Close();
            browserForm?.Close();

            clinicalActiveTimer.Dispose();
            staThread.Clear();

            ExitEvent?.Invoke(this, new EventArgs());
        }
    }
}
