/*
 * Test doubles for the toolbar's interfaces. File access uses a real temporary folder, removed on
 * Dispose. Screens, settings, timers and the host script return fixed values or ignore calls. The
 * toolbar and browser-form fakes record each call by name, in order. The factories keep every
 * instance they make, so a test can reach the windows that the code under test opened.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Reactive.Subjects;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using EvvovelToolbar;
using EvvovelToolbar.Config;
using EvvovelToolbar.Enums;
using EvvovelToolbar.Utility;
using zallevel;

namespace EvvovelToolbar.Tests
{
    /// <summary>Real files, with the program folder and the roaming folder in one temporary folder.</summary>
    class TempFileUtility : FileUtility, IFileUtility, IDisposable
    {
        /// <summary>
        /// Created when the fake is constructed. The "N" format gives 32 hex digits with no
        /// hyphens, so each instance has its own folder.
        /// </summary>
        public readonly string Folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
        /// <summary>
        /// Names a path inside the folder; no file is created there.
        /// </summary>
        string IFileUtility.GetExecutableFileName() => Path.Combine(Folder, "EvvovelToolbar.exe");
        string IFileUtility.GetFolderPath(Environment.SpecialFolder folder) => Folder;
        /// <summary>
        /// Deletes recursively, taking any settings files written during the test with it.
        /// </summary>
        public void Dispose() => Directory.Delete(Folder, true);
    }

    class FakeAppSettings : IAppSettings
    {
        public string UserSettingsFile { get; set; } = "userSettings.json";
        public string BaseUrl { get; set; }
        public string SandboxUrl { get; set; }
        public string ClientUrl { get; set; }
        public string ToolbarPage { get; set; }
        public string UpdateFeed { get; set; }
        public bool DisableAutoUpdates { get; set; }
        public bool SetToRunAtStartup { get; set; }
    }

    /// <summary>
    /// The primary-constructor parameters are captured and returned as given, so tests choose the
    /// screen size.
    /// </summary>
    class FakeScreenUtility(Rectangle primary, double primaryWidthParameter) : IScreenUtility
    {
        public Rectangle GetPrimaryScreenForm() => primary;
        /// <summary>
        /// Only the primary screen is reported, so code that spans screens sees a single-screen
        /// setup.
        /// </summary>
        public IEnumerable<Rectangle> GetAllScreensForm() => new[] { primary };
        public double GetPrimaryScreenWidthParameter() => primaryWidthParameter;
    }

    /// <summary>Runs posted work at once, on the caller's thread.</summary>
    class InlineSynchronizationContext : SynchronizationContext
    {
        /// <summary>
        /// The default context queues Post to the thread pool; running it inline means posted work
        /// has finished when the call returns.
        /// </summary>
        public override void Post(SendOrPostCallback d, object state) => d(state);
        public override void Send(SendOrPostCallback d, object state) => d(state);
    }

    class FakeTimer : ITimer
    {
        public bool AutoReset { get; set; }
        public bool Enabled { get; set; }
        public double Interval { get; set; }
        /// <summary>
        /// Handlers are discarded, so Elapsed never fires; Start and Stop only flip Enabled for
        /// tests to inspect.
        /// </summary>
        public event EventHandler Elapsed { add { } remove { } }
        public void Start() => Enabled = true;
        public void Stop() => Enabled = false;
        public void Dispose() { }
    }

    class FakeSingleInstance : ISingleInstanceUtility
    {
        /// <summary>
        /// Tests call OnNext on this to act as a later instance passing its arguments.
        /// </summary>
        public readonly Subject<string[]> Arguments = new Subject<string[]>();
        public IObservable<string[]> ArgumentsReceived => Arguments;
        public bool IsFirstInstance => true;
        public void ListenForArgumentsFromSuccessiveInstances() { }
        /// <summary>
        /// Returns false with IsFirstInstance true, so code always takes the first-instance path.
        /// </summary>
        public bool PassArgumentsToFirstInstance(IEnumerable<string> arguments) => false;
    }

    class FakeUserSettings : IUserSettings
    {
        public System.Windows.Point? ToolbarLocation { get; set; }
        public OpenModes? OpenMode { get; set; }
        public void Save() { }
    }

    class FakeHostScript : IHostScript, IHostScriptRoot
    {
        /// <summary>
        /// Current returns the same object, so the script and its root are one.
        /// </summary>
        public IHostScriptRoot Current => this;
        public IClinicalUIInteractionManager ClinicalSystem { get; set; }
        public event IHostScript.ClinicalSystemChangedEventHandler ClinicalSystemChanged { add { } remove { } }
        /// <summary>
        /// Stores the manager, so a test can read it back through ClinicalSystem.
        /// </summary>
        public void InitialiseClinicalUIInteractionManager(IClinicalUIInteractionManager obj) => ClinicalSystem = obj;
        public void UnpinAll() { }
        public void InitialiseNotificationManager(NotifyIcon notifier, Microsoft.Web.WebView2.WinForms.WebView2 webBrowserCtrl) { }
        public void KillNotificationManager() { }
    }

    class FakeToolbar : IToolbar
    {
        /// <summary>
        /// Call names in order, for example Show, then Activate, then Close.
        /// </summary>
        public readonly List<string> Calls = new List<string>();
        public bool SwitchingMode { get; set; }
        public bool IsClosed { get; private set; }
        public event CancelEventHandler Closing;
        public void Show(string baseUrl) => Calls.Add("Show");
        /// <summary>
        /// Closing is raised before IsClosed is set, and Cancel is not read, so the fake closes
        /// even if a handler cancels.
        /// </summary>
        public void Close() { Calls.Add("Close"); Closing?.Invoke(this, new CancelEventArgs()); IsClosed = true; }
        public void Activate() => Calls.Add("Activate");
        public void ResetPosition() => Calls.Add("ResetPosition");
        public void Logout() => Calls.Add("Logout");
    }

    class FakeBrowserForm : IBrowserForm
    {
        public readonly List<string> Calls = new List<string>();
        public event IBrowserForm.ClosingEventHandler Closing;
        public FormWindowState WindowState { get; set; }
        public bool SwitchingMode { get; set; }
        public bool IsClosed { get; private set; }
        public Task InitialiseWebView2() => Task.CompletedTask;
        /// <summary>
        /// The name is part of the entry, so tests can tell apart the objects that were registered.
        /// </summary>
        public void SetInJavaScriptRepo(string name, object functionsObject) => Calls.Add("SetInJavaScriptRepo " + name);
        public void Show() => Calls.Add("Show");
        public void Close() { Calls.Add("Close"); Closing?.Invoke(this, new CancelEventArgs()); IsClosed = true; }
        public void Activate() => Calls.Add("Activate");
        public void Logout() => Calls.Add("Logout");
    }

    class FakeToolbarFactory : IToolbarFactory
    {
        public readonly List<FakeToolbar> Made = new List<FakeToolbar>();
        /// <summary>
        /// Every toolbar made is kept, so a test can check how many were opened and what each
        /// received.
        /// </summary>
        public IToolbar GetInstance() { var t = new FakeToolbar(); Made.Add(t); return t; }
    }

    class FakeBrowserFormFactory : IBrowserFormFactory
    {
        public readonly List<FakeBrowserForm> Made = new List<FakeBrowserForm>();
        /// <summary>
        /// url and isFirst are ignored; each call adds a new form to Made.
        /// </summary>
        public IBrowserForm GetInstance(string url, bool isFirst = false) { var f = new FakeBrowserForm(); Made.Add(f); return f; }
    }
}
