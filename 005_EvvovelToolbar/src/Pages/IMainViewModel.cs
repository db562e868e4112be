/*
 * Contract for the toolbar's main view model. It exposes reactive commands for the view to bind,
 * the toolbar browser and address, the toolbar position and width, message-box and
 * minimised-window display state, menu items, a clinical connection flag and the open mode. Apart
 * from the commands, every property is read-write.
 */
using EvvovelToolbar.BrowserFunctions;
using EvvovelToolbar.Enums;
using EvvovelToolbar.Models;
using EvvovelToolbar.Utility;
using ReactiveUI;
using System;
using System.Reactive;

namespace EvvovelToolbar.Pages
{
    public interface IMainViewModel : IReactiveObject, Splat.IEnableLogger
    {
        ReactiveCommand<Unit, Unit> ToolbarOpenDevTools { get; }
        ReactiveCommand<Unit, Unit> ToolbarReload { get; }
        ReactiveCommand<Unit, Unit> WindowOpenDevTools { get; }
        ReactiveCommand<Unit, Unit> WindowReload { get; }
        ReactiveCommand<Unit, Unit> ToggleWindow { get; }
        ReactiveCommand<Unit, Unit> OnClose { get; }
        /// <summary>
        /// This is the only command that takes input: open-window parameters such as those carried
        /// by menu items.
        /// </summary>
        ReactiveCommand<OpenWindowEventArgs, Unit> OpenWindow { get; }
        ReactiveCommand<Unit, Unit> ToolbarOpenSupportWindow { get; }
        ReactiveCommand<Unit, Unit> SwitchToDesktopMode { get; }
        ReactiveCommand<Unit, Unit> LogoutSso { get; }
        ICoreWebView2Utility ToolbarBrowser{ get; set; }
        Uri ToolbarAddress { get; set; }

        double ToolbarYLocation { get; set; }
        double ToolbarXLocation { get; set; }
        double ToolbarWidth { get; set; }

        /// <summary>
        /// Each display model has its own visibility flag, so content and visibility can be changed
        /// separately.
        /// </summary>
        bool ShowMessageBox { get; set; }
        MessageBoxModel MessageBox { get; set; }

        bool ShowMinimisedWindow { get; set; }
        MinimisedWindowModel MinimisedWindow { get; set; }

        bool SwitchingMode { get; set; }

        event EventHandler ToggleWindowEvent;
        event EventHandler WindowOpenDevToolsEvent;
        event EventHandler WindowReloadEvent;

        BurgerMenuItemModel[] BurgerMenuItems { get; set; }
        bool ClinicalConnected { get; set; }
        /// <summary>
        /// Nullable like the stored user setting of the same type, so an unset mode can be
        /// represented.
        /// </summary>
        OpenModes? OpenMode { get; set; }
        bool IsWebViewReady { get; set; }

        void ResetPosition();

        void Init(string baseUrl);
    }
}
