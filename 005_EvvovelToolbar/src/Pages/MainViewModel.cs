/*
 * Backs the toolbar window. It holds the toolbar's position, width, page address, burger menu,
 * message banner and minimised badge as change-notifying properties, and turns events from the
 * toolbar page functions and the clinical system into updates of those properties. Handlers raised
 * on other threads hand their work to the captured synchronization context before they touch bound
 * state. The clinical manager's state feeds ClinicalConnected, which re-enables or disables
 * clinic-dependent menu items and decides whether the no-connection banner shows. When a browser
 * control is assigned, script host objects are attached to it and its settings are adjusted.
 * OnClose writes the position and open mode back to user settings.
 */
using System.Linq;
using EvvovelToolbar.Utility;
using System.Windows;
using System.Windows.Media;
using MahApps.Metro.IconPacks;
using ReactiveUI;
using Splat.SimpleInjector;
using zallevel;
using System;
using System.Reactive;
using System.Dynamic;
using Newtonsoft.Json;
using System.Threading;
using Microsoft.Web.WebView2.Core;
using EvvovelToolbar.BrowserFunctions;
using Splat;
using EvvovelToolbar.Config;
using System.Net.NetworkInformation;
using System.Reactive.Disposables;
using EvvovelToolbar.Enums;
using EvvovelToolbar.Models;
using System.Xml.Linq;
using EvvovelToolbar.Services;
using System.Diagnostics;
using System.Windows.Media.Animation;
using System.Reflection;
using System.Timers;
using System.Reactive.Linq;

namespace EvvovelToolbar.Pages
{
    public class MainViewModel : ReactiveObject, IMainViewModel, IEnableLogger
    {
        private readonly IUserSettings userSettings;
        private readonly IToolbarBrowserFunctions toolbarBrowserFunctions;
        /// <summary>
        /// Some handlers reach this context with Send, which blocks the raising thread until the UI
        /// work finishes. Others use Post, which queues the work and returns at once.
        /// </summary>
        private readonly SynchronizationContext syncContext;
        private readonly IHostScript browserFunctions;
        /// <summary>
        /// Not readonly, because it is replaced when the host script reports a different clinical
        /// system. It may be null; SetUpClinicalManager and SetInitialMessageBoxState both check
        /// for that.
        /// </summary>
        IClinicalUIInteractionManager clinicalManager;
        private readonly IScreenLocationService screenLocationService;
        private readonly IProcessUtility processUtility;
        /// <summary>
        /// Default page address, built once from ClientUrl and ToolbarPage. Init falls back to it
        /// when it is given no base URL.
        /// </summary>
        private readonly string url;
        private readonly IAppSettings appSettings;
        private readonly IBrowserEventService browserEventService;
        private readonly ITaskUtility taskUtility;
        private readonly IMinimisedWindowService minimisedWindowService;

        /// <summary>
        /// These three events are raised by the ToggleWindow, WindowOpenDevTools and WindowReload
        /// commands, so that a subscriber outside the view model carries out the window action.
        /// </summary>
        public event EventHandler ToggleWindowEvent;
        public event EventHandler WindowOpenDevToolsEvent;
        public event EventHandler WindowReloadEvent;
        public ReactiveCommand<Unit, Unit> ToolbarOpenDevTools { get; }
        public ReactiveCommand<Unit, Unit> ToolbarReload { get; }
        public ReactiveCommand<Unit, Unit> WindowOpenDevTools { get; }
        public ReactiveCommand<Unit, Unit> WindowReload { get; }
        public ReactiveCommand<Unit, Unit> ToggleWindow { get; }
        public ReactiveCommand<OpenWindowEventArgs, Unit> OpenWindow { get; }
        public ReactiveCommand<Unit, Unit> OnClose { get; }
        public ReactiveCommand<Unit, Unit> ToolbarOpenSupportWindow { get; }
        public ReactiveCommand<Unit, Unit> SwitchToDesktopMode { get; }
        public ReactiveCommand<Unit, Unit> LogoutSso { get; }

        /// <summary>
        /// Assigned from outside. Each new value reaches the WhenAnyValue subscription in
        /// RegisterBrowserFunctions, which attaches the script host objects to it.
        /// </summary>
        private ICoreWebView2Utility toolbarBrowser;
        public ICoreWebView2Utility ToolbarBrowser
        {
            get => toolbarBrowser;
            set => this.RaiseAndSetIfChanged(ref toolbarBrowser, value);
        }

        /// <summary>
        /// Stays at about:blank until Init supplies the real page address.
        /// </summary>
        private Uri toolbarAddress = new UriBuilder("about:blank").Uri;
        public Uri ToolbarAddress
        {
            get => toolbarAddress;
            set => this.RaiseAndSetIfChanged(ref toolbarAddress, value);
        }

        private double toolbarWidth;
        public double ToolbarWidth
        { 
            get => toolbarWidth; 
            set => this.RaiseAndSetIfChanged(ref toolbarWidth, value); 
        }

        private double toolbarYLocation;
        public double ToolbarYLocation
        {
            get => toolbarYLocation;
            set => this.RaiseAndSetIfChanged(ref toolbarYLocation, value);
        }

        private double toolbarXLocation;
        public double ToolbarXLocation
        {
            get => toolbarXLocation;
            set => this.RaiseAndSetIfChanged(ref toolbarXLocation, value);
        }

        public bool SwitchingMode { get; set; }

        /// <summary>
        /// Starts as an empty array so that the ClinicalConnected setter can rebuild it before any
        /// SetMenuItemsEvent has arrived.
        /// </summary>
        private BurgerMenuItemModel[] burgerMenuItems = Array.Empty<BurgerMenuItemModel>();
        public BurgerMenuItemModel[] BurgerMenuItems
        {
            get => burgerMenuItems;
            set => this.RaiseAndSetIfChanged(ref burgerMenuItems, value);
        }
     
        private bool showMessageBox = false;
        public bool ShowMessageBox
        {
            get => showMessageBox;
            set => this.RaiseAndSetIfChanged(ref showMessageBox, value);
        }

        private MessageBoxModel messageBox = null;
        public MessageBoxModel MessageBox
        {
            get => messageBox;
            set => this.RaiseAndSetIfChanged(ref messageBox, value);
        }

        private bool showMinimisedWindow = false;
        public bool ShowMinimisedWindow
        {
            get => showMinimisedWindow;
            set => this.RaiseAndSetIfChanged(ref showMinimisedWindow, value);
        }

        private MinimisedWindowModel minimisedWindow = null;
        public MinimisedWindowModel MinimisedWindow
        {
            get => minimisedWindow;
            set => this.RaiseAndSetIfChanged(ref minimisedWindow, value);
        }

        private bool clinicalConnected = false;
        public bool ClinicalConnected
        {
            get => clinicalConnected;
            // The menu is rebuilt on every set, even when the value is unchanged, so that each
            // item's IsEnabled follows the flag. Send blocks until that rebuild has run on the
            // synchronization context.
            set {
                this.RaiseAndSetIfChanged(ref clinicalConnected, value);

                syncContext.Send(st =>
                {
                    BurgerMenuItems = UpdateModelList(BurgerMenuItems);
                }, null);
            }
        }

        private bool isWebViewReady = false;
        public bool IsWebViewReady
        {
            get => isWebViewReady;
            set => this.RaiseAndSetIfChanged(ref isWebViewReady, value);
        }

        /// <summary>
        /// Loaded from user settings in the constructor and written back by OnClose.
        /// </summary>
        private OpenModes? openMode;
        public OpenModes? OpenMode
        {
            get => openMode;
            set => this.RaiseAndSetIfChanged(ref openMode, value);
        }

        /// <summary>
        /// Set when the page opens a new window and cleared when a window closes. The minimise
        /// handler reads it to pick the badge label.
        /// </summary>
        private string minimisedPath = "";
        public string MinimisedPath
        {
            get => minimisedPath;
            set => this.RaiseAndSetIfChanged(ref minimisedPath, value);
        }

        /// <summary>
        /// Single-shot timer that clears a page-supplied message after its display time. One
        /// instance is reused for every message.
        /// </summary>
        private readonly System.Timers.Timer messageTimer = new System.Timers.Timer();

        public MainViewModel(
            IScreenLocationService _screenLocationService,
            IUserSettings _userSettings,
            IAppSettings _appSettings,
            IToolbarBrowserFunctions _toolbarBrowserFunctions,
            IHostScript _browserFunctions,
            IProcessUtility _processUtility,
            SynchronizationContext _syncContext,
            IBrowserEventService _browserEventService,
            ITaskUtility _taskUtility,
            IMinimisedWindowService _minimisedWindowService
        )
        {
            browserEventService = _browserEventService;
            url = _appSettings.ClientUrl + "/" + _appSettings.ToolbarPage;
            userSettings = _userSettings;
            clinicalManager = _browserFunctions.Current.ClinicalSystem;
            toolbarBrowserFunctions = _toolbarBrowserFunctions;
            browserFunctions = _browserFunctions;
            syncContext = _syncContext;
            screenLocationService = _screenLocationService;
            processUtility = _processUtility;
            appSettings = _appSettings;
            taskUtility = _taskUtility;
            minimisedWindowService = _minimisedWindowService;
            OpenMode = userSettings.OpenMode;

            // When the host script switches clinical systems, the new manager is taken from the
            // sender and wired in the same way as the first one.
            _browserFunctions.ClinicalSystemChanged += (s, e) =>
            {
                clinicalManager = ((IHostScript)s).Current.ClinicalSystem;
                SetUpClinicalManager();
            };
            // Wires the initial manager and starts the first connection check.
            SetUpClinicalManager();

            System.Windows.Point? savedLocation = userSettings.ToolbarLocation;
            // A saved position is reused only if the screen service confirms that the point is on
            // a screen. Otherwise, or when nothing was saved, the toolbar moves to the service's
            // start point.
            if (savedLocation.HasValue && screenLocationService.IsPointOnScreen(savedLocation.Value.X, savedLocation.Value.Y))
            {
                ToolbarXLocation = savedLocation.Value.X;
                ToolbarYLocation = savedLocation.Value.Y;
            }
            else
            {
                ResetPosition();
            }

            // Persists the current position and open mode; the next construction reads both back.
            OnClose = ReactiveCommand.Create(() => { 
                userSettings.ToolbarLocation = new System.Windows.Point(ToolbarXLocation, ToolbarYLocation); 
                userSettings.OpenMode = OpenMode;
                userSettings.Save();
            });

            // These two commands dereference ToolbarBrowser directly, so they need the browser to
            // have been assigned.
            ToolbarOpenDevTools = ReactiveCommand.Create(() => ToolbarBrowser.OpenDevToolsWindow());
            ToolbarReload = ReactiveCommand.Create(() => ToolbarBrowser.Reload());

            WindowOpenDevTools = ReactiveCommand.Create(() => {
                WindowOpenDevToolsEvent?.Invoke(this, new EventArgs());
            });

            WindowReload = ReactiveCommand.Create(() => {
                WindowReloadEvent?.Invoke(this, new EventArgs()); 
            });

            ToggleWindow = ReactiveCommand.Create(() => {
                ToggleWindowEvent?.Invoke(this, new EventArgs()); 
            });

            ToolbarOpenSupportWindow = ReactiveCommand.Create(() => {
                processUtility.Start("https://support.toolbar-vendor.example/support/home"); 
            });

            LogoutSso = ReactiveCommand.Create(() => { browserEventService.SendJavascriptEvent(ToolbarBrowser, "logoutSso"); });

            OpenWindow = ReactiveCommand.Create<OpenWindowEventArgs>(item => toolbarBrowserFunctions.OpenWindow(item.Height, item.Width, item.Path));

            SwitchToDesktopMode = ReactiveCommand.Create(() => toolbarBrowserFunctions.OpenDesktopV2());

            // WhenAnyValue emits the current value at once and then each later change. Script
            // objects therefore reach whichever browser is set, including one set before this
            // call.
            RegisterBrowserFunctions();
            
            toolbarBrowserFunctions.MinimiseWindowEvent += (s, e) =>
            {
                // Send blocks the page call that raised the event until the badge model has been
                // set on the synchronization context.
                syncContext.Send(state =>
                {
                    string text = "Evvovel toolbar";
                    string icon = null;

                    // MinimisedPath names the view that was open. Each path maps to the label and
                    // icon the badge shows; any other value falls back to "Evvovel toolbar" with no
                    // icon.
                    if (MinimisedPath == "outbound")
                    {
                        text = "Messages";
                        icon = "M80-80v-720q0-33 23.5-56.5T160-880h640q33 0 56.5 23.5T880-800v480q0 33-23.5 56.5T800-240H240L80-80Z";
                    }
                    else if (MinimisedPath == "messages")
                    {
                        text = "Create request";
                        icon = "M440-120v-320H120v-80h320v-320h80v320h320v80H520v320h-80Z";
                    }
                    else if (MinimisedPath == "call-patient")
                    {
                        text = "Call patient";
                        icon = "M120-120v-80h80v-640h400v40h160v600h80v80H680v-600h-80v600H120Zm160-640v560-560Zm160 320q17 0 28.5-11.5T480-480q0-17-11.5-28.5T440-520q-17 0-28.5 11.5T400-480q0 17 11.5 28.5T440-440ZM280-200h240v-560H280v560Z";
                    }
                    else if (MinimisedPath == "video-call")
                    {
                        text = "Video call";
                        icon = "M160-160q-33 0-56.5-23.5T80-240v-480q0-33 23.5-56.5T160-800h480q33 0 56.5 23.5T720-720v180l160-160v440L720-420v180q0 33-23.5 56.5T640-160H160Z";
                    }

                    // The badge stays visible until the page next opens a window; OpenWindowEvent
                    // sets ShowMinimisedWindow back to false.
                    ShowMinimisedWindow = true;
                    MinimisedWindow = new MinimisedWindowModel()
                    {
                        Text = text,
                        Icon = icon
                    };
                }, null);
            };

            toolbarBrowserFunctions.SetToolbarWidthEvent += (s, e) =>
            {
                // Post queues the width change without blocking the page call that reported it.
                syncContext.Post(state => {
                    ToolbarWidth = e.Width;
                }, null);
            };

            toolbarBrowserFunctions.OpenWindowEvent += (s, e) =>
            {
                // Only a new window updates MinimisedPath; reopening an existing window keeps the
                // path already stored. The path gets a leading slash first, so "messages" is
                // passed as "/messages".
                if (e.IsNewWindow)
                {
                    MinimisedPath = minimisedWindowService.DetermineMinimisedPath("/" + e.Path);
                }

                syncContext.Send(state =>
                {
                    ShowMinimisedWindow = false;
                }, null);
            };

            toolbarBrowserFunctions.CloseWindowEvent += (s, e) =>
            {
                
                // Clearing the path makes a later minimise fall back to the default badge label.
                MinimisedPath = "";
            };

            toolbarBrowserFunctions.SetMenuItemsEvent += SetMenuItems;

            toolbarBrowserFunctions.ToolbarMessageEvent += (s, e) =>
            {
                // Post runs the banner and timer setup on the synchronization context. A message
                // that arrives while another is showing replaces it.
                syncContext.Post(b =>
                {
                    SetMessage(e.Message, e.TextColour, e.BackgroundColour);

                    // Stopping first discards the countdown of any message still on screen, so the
                    // new message gets its full e.Time in milliseconds. Timer.Interval rejects
                    // zero or negative values, so e.Time must be above zero.
                    messageTimer.Stop();
                    messageTimer.Interval = e.Time;
                    // With AutoReset false, the timer fires once for each message.
                    messageTimer.AutoReset = false;
                    // Any earlier subscription is removed first, so Hide runs once when the timer
                    // fires.
                    messageTimer.Elapsed -= Hide;
                    messageTimer.Elapsed += Hide;
                    messageTimer.Start();
                }, null);
            };
        }

        /// <summary>
        /// Turns on event raising and forwards login, logout and state changes to the
        /// synchronization context with Send. Whether or not a manager exists, it ends with a
        /// connection check so that the banner matches the current state.
        /// </summary>
        private void SetUpClinicalManager()
        {
            if(clinicalManager != null)
            {
                clinicalManager.RaiseEvents = true;

                clinicalManager.UserLoggedIn += (s, e) =>
                {
                    syncContext.Send(st =>
                    {
                        OnUserLoggedIn();
                    }, null);
                };
                clinicalManager.UserLoggedOut += (s, e) =>
                {
                    syncContext.Send(st =>
                    {
                        SetNoConnectionMessage();
                    }, null);
                };
                clinicalManager.StateChanged += (s, e) =>
                {
                    syncContext.Send(st =>
                    {
                        OnClinicalStateChange(e.NewState);
                    }, null);
                };
            }

            SetInitialMessageBoxState();
        }

        /// <summary>
        /// Maps the clinical state to a status name for the page script. Only LoggedIn
        /// counts as connected, and any state not listed is reported as unknown.
        /// </summary>
        private void OnClinicalStateChange(ClinicalUIInteractionManager.States clinicalState)
        {
            string connectionState;
            bool clinicalConnected = false;

            switch (clinicalState)
            {
                case ClinicalUIInteractionManager.States.LoggedOut:
                    connectionState = "disconnected";
                    break;

                case ClinicalUIInteractionManager.States.LoggedIn:
                    connectionState = "storing";
                    clinicalConnected = true;
                    break;

                case ClinicalUIInteractionManager.States.Connecting:
                    connectionState = "waiting";
                    break;

                default:
                    connectionState = "unknown";
                    break;
            }

            // Setting ClinicalConnected also rebuilds the menu's enabled flags before the page is
            // told the status name. For Connecting, for example, the page receives detail
            // "waiting" and clinic-dependent items become disabled.
            this.ClinicalConnected = clinicalConnected;
            browserEventService.SendJavascriptEvent(this.ToolbarBrowser, "clinicalStateChanged", new { detail = connectionState });
        }

        private void OnUserLoggedIn()
        {
            // Hides whatever banner is showing, including a page message. It does not set
            // ClinicalConnected; that value comes from StateChanged.
            ShowMessageBox = false;
            browserEventService.SendJavascriptEvent(this.ToolbarBrowser, "clinicalConnected");
        }

        /// <summary>
        /// Runs on a timer thread when a message expires. Rather than only hiding the banner, it
        /// re-checks the connection, so the no-connection warning returns if clinical is still
        /// unreachable.
        /// </summary>
        private void Hide(object s, EventArgs e)
        {
            SetInitialMessageBoxState();
        }

        private void SetMessage(string message, string textColour, string backgroundColour)
        {
            // ColorConverter accepts colour names or hex strings such as "#FFDDDD". A string it
            // cannot parse throws before MessageBox is assigned.
            MessageBox = new MessageBoxModel()
            {
                Background = (Color)ColorConverter.ConvertFromString(backgroundColour),
                Font = (Color)ColorConverter.ConvertFromString(textColour),
                IconKind = PackIconFontAwesomeKind.UnlinkSolid,
                ShowIcon = false,
                Text = message
            };

            ShowMessageBox = true;
        }

        private void SetNoConnectionMessage()
        {
            MessageBox = new MessageBoxModel()
            {
                Background = (Color)ColorConverter.ConvertFromString("#FFDDDD"),
                Font = (Color)ColorConverter.ConvertFromString("#DC3F3F"),
                IconKind = PackIconFontAwesomeKind.UnlinkSolid,
                ShowIcon = true,
                Text = "No connection to clinical"
            };

            ShowMessageBox = true;
        }

        /// <summary>
        /// Works out the connection away from the UI thread and then posts the result. A manager
        /// that does not expect a clinical connection counts as connected without being asked;
        /// otherwise IsConnectedToClinical decides. With no manager the result stays false, so the
        /// no-connection banner shows.
        /// </summary>
        private void SetInitialMessageBoxState()
        {
            taskUtility.Run(async () =>
            {
                bool isConnected = false;

                if (clinicalManager != null)
                {
                    isConnected = !clinicalManager.IsClinicalConnectionExpected();

                    if(isConnected == false)
                    {
                        bool outcome = await clinicalManager.IsConnectedToClinical();
                        isConnected = outcome;
                    }
                }

                syncContext.Post(state =>
                {
                    ClinicalConnected = isConnected;

                    if (!isConnected)
                    {
                        SetNoConnectionMessage();
                    }
                    else
                    {
                        ShowMessageBox = false;
                    }
                }, null);
            });
        }

        /// <summary>
        /// Moves the toolbar to the screen service's start point. Nothing is saved here; only
        /// OnClose writes the position.
        /// </summary>
        public void ResetPosition()
        {
            Point startPoint = screenLocationService.GetStartPoint();
            ToolbarXLocation = startPoint.X;
            ToolbarYLocation = startPoint.Y;
        }

        public void Init(string baseUrl)
        {
            if (baseUrl == null)
            {
                ToolbarAddress = new UriBuilder(url).Uri;
            }
            else
            {
                ToolbarAddress = new UriBuilder(baseUrl + "/" + appSettings.ToolbarPage).Uri;
            }
        }

        private void RegisterBrowserFunctions()
        {
            this.WhenAnyValue(v => v.ToolbarBrowser).Subscribe((b) =>
            {
                // Exposes the toolbar functions, the host script's current object and a browser
                // type tagged "toolbar" to the page script under these names.
                b?.AddHostObjectToScript("toolbarFunctions", toolbarBrowserFunctions);
                b?.AddHostObjectToScript("zallevelFunctions", browserFunctions.Current);
                b?.AddHostObjectToScript("browserType", new BrowserType("toolbar"));

                if (b != null)
                {
                    // Marking both requests handled stops the default context menu and new-window
                    // handling from running.
                    b.ContextMenuRequested += (s, e) => { e.Handled = true; };
                    b.NewWindowRequested += (s, e) => { e.Handled = true; };

                    string version = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductVersion;
                    ICoreWebView2SettingsUtility settings = b.Settings;
                    // Appends " Zallevel/" and the product version to the user agent so the server
                    // can identify this client and its version.
                    settings.UserAgent = settings.UserAgent + " Zallevel/" + version;
                }
            });
        }

        /// <summary>
        /// Sets each item's IsEnabled in place and recurses into ItemsSource. An item is enabled
        /// unless it depends on clinical while clinical is not connected. For example, with
        /// ClinicalConnected false, a ClinicalDependant item becomes disabled while its
        /// non-dependent children stay enabled. The items themselves are the same objects, but the
        /// returned array is new, so assigning it to BurgerMenuItems raises a change.
        /// </summary>
        private BurgerMenuItemModel[] UpdateModelList(BurgerMenuItemModel[] modelList)
        {
            return modelList.AsEnumerable().Select(item =>
            {
                item.IsEnabled = !item.ClinicalDependant || ClinicalConnected;

                if (item.ItemsSource != null)
                {
                    item.ItemsSource = UpdateModelList(item.ItemsSource);
                }

                return item;
            }).ToArray();
        }

        /// <summary>
        /// Filters page-supplied menu items against the current connection state on the
        /// synchronization context before they are shown.
        /// </summary>
        void SetMenuItems(object sender, MenuItemsEventArgs args)
        {
            syncContext.Post(state =>
            {
                BurgerMenuItems = UpdateModelList(args.MenuItems);

            }, null);
        }
    }
}
