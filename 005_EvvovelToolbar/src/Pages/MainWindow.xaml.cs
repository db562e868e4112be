/*
 * Ties the toolbar window's WPF controls to a view model through ReactiveUI bindings, which are
 * created each time the window activates and disposed with the activation's disposable. The
 * launch-mode check items, window position, web view width, message and minimised-window panels,
 * burger menu and buttons all read from or write to the view model. After activation a WebView2
 * environment is created under the local app data folder; its browser core is handed to the view
 * model, and only then is the toolbar address bound to the web view. The window also exposes
 * itself through IMainWindow so other code can move, show, close and watch it.
 */
using EvvovelToolbar.Models;
using EvvovelToolbar.Utility;
using ReactiveUI;
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reactive;
using System.Reactive.Disposables;
using System.Reactive.Linq;
using System.Reactive.Threading.Tasks;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Web.WebView2.Core;
using Splat;

namespace EvvovelToolbar.Pages
{
    /// <summary>
    ///     Main Window.
    /// </summary>
    public partial class MainWindow : ReactiveWindow<IMainViewModel>, IMainWindow
    {
        public MainWindow(IMainViewModel viewModel)
        {
            // ViewModel is assigned before the activation block is registered, so every binding
            // inside it has a view model to attach to.
            ViewModel = viewModel;
            InitializeComponent();

            // Everything registered on disposableRegistration is disposed when the window
            // deactivates, so the bindings are rebuilt on each activation.
            this.WhenActivated(disposableRegistration =>
            {
                // OpenMode changed, so update the launch option checkmarks
                this.WhenAnyValue(v => v.ViewModel!.OpenMode)
                    .Subscribe(HandleOpenModeChange)
                    .DisposeWith(disposableRegistration);

                // Wire up checkbox radio style checkmark click behaviour
                this.WhenAnyValue(x => x.FullAndToolbar.IsChecked)
                    .Subscribe(fullAndToolbar =>
                    {
                        // Only a true value writes OpenMode; false is ignored. For example,
                        // clicking Full sets OpenMode to DesktopOnly, and HandleOpenModeChange
                        // then unchecks Toolbar and FullAndToolbar. Their false values reach these
                        // handlers and do nothing, so the check items act like radio buttons
                        // without feedback loops.
                        if (fullAndToolbar) ViewModel.OpenMode = Enums.OpenModes.DesktopAndToolbar;
                    })
                    .DisposeWith(disposableRegistration);
                this.WhenAnyValue(v => v.Full.IsChecked)
                    .Subscribe(fullOnly =>
                    {
                        if (fullOnly) ViewModel.OpenMode = Enums.OpenModes.DesktopOnly;
                    })
                    .DisposeWith(disposableRegistration);
                this.WhenAnyValue(v => v.Toolbar.IsChecked)
                    .Subscribe(toolbarOnly =>
                    {
                        if (toolbarOnly) ViewModel.OpenMode = Enums.OpenModes.ToolbarOnly;
                    })
                    .DisposeWith(disposableRegistration);

                // These are two-way bindings. Dragging the window updates ToolbarXLocation and
                // ToolbarYLocation, and setting those in the view model moves the window.
                this.Bind(ViewModel, vm => vm.ToolbarYLocation, v => v.Top)
                    .DisposeWith(disposableRegistration);
                this.Bind(ViewModel, vm => vm.ToolbarXLocation, v => v.Left)
                    .DisposeWith(disposableRegistration);

                // The view model flags drive whether the message and minimised panels are enabled,
                // and changes made in the view go back to the view model.
                this.Bind(ViewModel, 
                        vm => vm.ShowMessageBox,
                        v => v.MessageBox.IsEnabled)
                    .DisposeWith(disposableRegistration);
                this.Bind(ViewModel, 
                        vm => vm.ShowMinimisedWindow,
                        v => v.MinimisedWindow.IsEnabled)
                    .DisposeWith(disposableRegistration);
                // The toolbar width set by the view model resizes the web view, which raises
                // SizeChanged and therefore ToolbarSizeChanged.
                this.Bind(ViewModel, vm => vm.ToolbarWidth, v => v.webView.Width)
                    .DisposeWith(disposableRegistration);

                // Each colour change builds a new SolidColorBrush and replaces the window resource
                // under this key, so controls that look the brush up by that key get the new
                // colour.
                this.OneWayBind(ViewModel, 
                        vm => vm.MessageBox.Background, 
                        v => v.Resources["MessageBackgroundColour"], 
                        v => new System.Windows.Media.SolidColorBrush(v))
                    .DisposeWith(disposableRegistration);
                this.OneWayBind(ViewModel, 
                        vm => vm.MessageBox.Font, 
                        v => v.Resources["MessageFontColour"], 
                        v => new System.Windows.Media.SolidColorBrush(v))
                    .DisposeWith(disposableRegistration);

                this.OneWayBind(ViewModel, 
                        vm => vm.MessageBox.ShowIcon, 
                        v => v.MessageIcon.Visibility)
                    .DisposeWith(disposableRegistration);            
                this.OneWayBind(ViewModel, 
                        vm => vm.MessageBox.IconKind, 
                        v => v.MessageIcon.Kind)
                    .DisposeWith(disposableRegistration);
                this.OneWayBind(ViewModel, 
                        vm => vm.MessageBox.Text, 
                        v => v.MessageText.Text)
                    .DisposeWith(disposableRegistration);
                this.OneWayBind(ViewModel, 
                        vm => vm.MinimisedWindow.Icon, 
                        v => v.MinimisedWindowIcon.Data)
                    .DisposeWith(disposableRegistration);
                this.OneWayBind(ViewModel, 
                        vm => vm.MinimisedWindow.Text, 
                        v => v.MinimisedWindowText.Text)
                    .DisposeWith(disposableRegistration);
                // The whole menu is rebuilt from the model array whenever BurgerMenuItems changes;
                // the existing MenuItem objects are not reused.
                this.OneWayBind(ViewModel, 
                        vm => vm.BurgerMenuItems,
                        v => v.MenuCollectionContainer.Collection, 
                        i => ModelListToItemList(i))
                    .DisposeWith(disposableRegistration);

                this.BindCommand(ViewModel, 
                        vm => vm.ToolbarOpenSupportWindow,
                        v => v.SupportButton)
                    .DisposeWith(disposableRegistration);
                this.BindCommand(ViewModel, 
                        vm => vm.ToolbarOpenDevTools,
                        v => v.ToolbarDevToolsMenuItem)
                    .DisposeWith(disposableRegistration);
                this.BindCommand(ViewModel,
                        vm => vm.ToolbarReload,
                        v => v.ToolbarReloadMenuItem)
                    .DisposeWith(disposableRegistration);
                this.BindCommand(ViewModel,
                        vm => vm.WindowOpenDevTools,
                        v => v.WindowDevToolsMenuItem)
                    .DisposeWith(disposableRegistration);
                this.BindCommand(ViewModel,
                        vm => vm.WindowReload,
                        v => v.WindowReloadMenuItem)
                    .DisposeWith(disposableRegistration);
                this.BindCommand(ViewModel, 
                        vm => vm.ToggleWindow, 
                        v => v.ToggleWindowMenuItem)
                    .DisposeWith(disposableRegistration);
                this.BindCommand(ViewModel, 
                        vm => vm.SwitchToDesktopMode, 
                        v => v.DesktopModeButton)
                    .DisposeWith(disposableRegistration);
                this.BindCommand(ViewModel, 
                        vm => vm.LogoutSso, 
                        v => v.LogoutSso)
                    .DisposeWith(disposableRegistration);

                // Closing is mapped to Unit so it can feed OnClose; ReactiveUI's InvokeCommand
                // runs the command only while it can execute. The close itself is not cancelled
                // here.
                this.Events().Closing
                    .Select(args => Unit.Default)
                    .InvokeCommand(ViewModel, vm => vm.OnClose)
                    .DisposeWith(disposableRegistration);

                // Point it at the app data folder because the program may be installed in a local folder with no access
                // The above doesn't need admin rights, while the built in one needs admin rights.
                InitializeWebView2Async(disposableRegistration).ToObservable()
                    .Subscribe(_ => { }, ex => LogHost.Default.Error(ex, "WebView2 initialisation failed."))
                    .DisposeWith(disposableRegistration);

            });
            // Size changes are re-raised as ToolbarSizeChanged with the original sender and empty
            // EventArgs, so IMainWindow consumers can react to them.
            SizeChanged += (s, e) =>
            {
                ToolbarSizeChanged?.Invoke(s, new EventArgs());
            };
            // IsClosed becomes true only after Closed, so it is still false while Closing
            // handlers, including OnClose, run.
            Closed += (s, e) =>
            {
                IsClosed = true;
            };
        }

        public event EventHandler? ToolbarSizeChanged;
        /// <summary>
        /// Never reset, so once the window has closed it stays flagged.
        /// </summary>
        public bool IsClosed { get; private set; } = false;

        /// <summary>
        /// These explicit interface members forward to the Window's own members, so code holding
        /// only IMainWindow can position, show and observe this window.
        /// </summary>
        double IMainWindow.Left { get => Left; set => Left = value; }
        double IMainWindow.Top { get => Top; set => Top = value; }
        double IMainWindow.ActualHeight => ActualHeight;
        double IMainWindow.ActualWidth => ActualWidth;
        event EventHandler IMainWindow.LocationChanged
        {
            add => LocationChanged += value;
            remove => LocationChanged -= value;
        }
        event EventHandler IMainWindow.Closed
        {
            add => Closed += value;
            remove => Closed -= value;
        }
        event CancelEventHandler IMainWindow.Closing
        {
            add => Closing += value;
            remove => Closing -= value;
        }
        void IMainWindow.Show() => Show();
        void IMainWindow.Close() => Close();
        bool IMainWindow.Activate() => Activate();

        /// <summary>
        /// The steps must run in this order. EnsureCoreWebView2Async must finish before
        /// CoreWebView2 exists, and Source is bound last because setting a WebView2 Source first
        /// would start it with the default environment instead of this one. If any await throws,
        /// the later steps are skipped and the subscriber in the activation block logs the error.
        /// </summary>
        private async Task InitializeWebView2Async(CompositeDisposable disposableRegistration)
        {
            // Produces LocalApplicationData\Evvovel Desktop Client\WebView2UserData, a per-user
            // folder that is writable without admin rights.
            var evvovelDataLocation = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evvovel Desktop Client", "WebView2UserData");

            // A null browser folder tells WebView2 to use the installed runtime; only the user
            // data folder is overridden.
            var env = await CoreWebView2Environment.CreateAsync(null, evvovelDataLocation);
            await webView.EnsureCoreWebView2Async(env);

            ViewModel!.ToolbarBrowser = new CoreWebView2Utility(webView.CoreWebView2);
            // IsWebViewReady is set after ToolbarBrowser, so anything reacting to readiness
            // already finds the browser wrapper in place.
            ViewModel!.IsWebViewReady = true;

            // This binding joins the activation's disposables, so it is disposed together with the
            // bindings created at activation.
            this.Bind(ViewModel, vm => vm.ToolbarAddress, v => v.webView.Source)
                    .DisposeWith(disposableRegistration);
        }

        /// <summary>
        /// Exactly one item ends up checked. ToolbarOnly and DesktopOnly check their own items, and
        /// any other value, including null, falls through to FullAndToolbar. For example, null
        /// gives Toolbar false, Full false and FullAndToolbar true.
        /// </summary>
        private void HandleOpenModeChange(Enums.OpenModes? openMode)
        {
            Toolbar.IsChecked = openMode == Enums.OpenModes.ToolbarOnly;
            Full.IsChecked = openMode == Enums.OpenModes.DesktopOnly;
            FullAndToolbar.IsChecked = openMode != Enums.OpenModes.ToolbarOnly
                && openMode != Enums.OpenModes.DesktopOnly;
        }

        /// <summary>
        /// Builds the menu recursively. Every item, including parent items with sub-items, runs
        /// OpenWindow with its own Params as the parameter and takes IsEnabled from its model.
        /// </summary>
        private MenuItem[] ModelListToItemList(BurgerMenuItemModel[] models)
        {
            return models.Select(model =>
            {
                var menu = new MenuItem()
                {
                    Header = model.Name,
                    Command = ViewModel!.OpenWindow,
                    CommandParameter = model.Params,
                    IsEnabled = model.IsEnabled,
                };
                // A null ItemsSource makes the item a leaf with no submenu.
                if (model.ItemsSource != null)
                {
                    menu.ItemsSource = ModelListToItemList(model.ItemsSource);
                }

                return menu;
            }).ToArray();
        }

        public void GripHandle_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove moves the window while the mouse button is held, and the Left and Top
            // bindings carry the new position back to the view model.
            DragMove();
        }
        private void CloseWindow(object sender, RoutedEventArgs e)
        {
            Close();
        }
        private void MaximiseWindow(object sender, RoutedEventArgs e)
        {
            // The minimised panel is hidden before the toggle runs. Execute returns a cold
            // observable, so Subscribe is what actually runs ToggleWindow.
            ViewModel!.ShowMinimisedWindow = false;
            ViewModel!.ToggleWindow.Execute().Subscribe();
        }
        private void MenuItemCheckOnClick(object sender, RoutedEventArgs e)
        {
            (sender as MenuItem)!.IsChecked = true;
        }
    }
}
