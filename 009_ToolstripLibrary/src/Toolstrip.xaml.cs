/*
 * Exposes a toolbar grid whose buttons, address text box and tools menu are re-raised as plain
 * events for a host to handle. Init runs on Loaded and subscribes once to each button Click and to
 * the text box KeyDown, and each of these forwards to its matching public event. Opening the tools
 * menu recomputes which developer entries are visible, based on the Shift keys and DevMode.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ToolstripLibrary
{
    /// <summary>
    /// Interaction logic for Toolstrip.xaml
    /// </summary>
    public partial class Toolstrip : Grid
    {
        /// <summary>
        /// These three start Collapsed and are reassigned only in OnToolsMenuClick, so they stay
        /// Collapsed until the tools menu has been opened once.
        /// </summary>
        public Visibility ShowDevButtons { private set; get; } = Visibility.Collapsed;
        public Visibility ShowRestartInDevModeButton { private set; get; } = Visibility.Collapsed;
        public Visibility ShowDevTools { private set; get; } = Visibility.Collapsed;

        /// <summary>
        /// Every event is raised with EventArgs.Empty, and its sender is the sender captured by
        /// Init's lambdas, not the control that was clicked.
        /// </summary>
        public event EventHandler OnEnterPressed;
        public event EventHandler OnSettingsClicked;
        public event EventHandler OnSystemStatusClicked;
        public event EventHandler OnSupportClicked;
        public event EventHandler OnAboutClicked;
        public event EventHandler OnUserDataClicked;
        public event EventHandler OnTempDataClicked;
        public event EventHandler OnInstalledPathClicked;
        public event EventHandler OnLogFileClicked;
        public event EventHandler OnEmitConfigClicked;
        public event EventHandler OnRestartInDevModeClicked;
        public event EventHandler OnHomePageClicked;
        public event EventHandler OnDebugClicked;
        public event EventHandler OnTailLogClicked;

        private bool handlersAttached;

        /// <summary>
        /// Wired to Loaded in the markup. Loaded can fire more than once if the control is re-added
        /// to a tree, so the handlers are added only on the first call.
        /// </summary>
        public void Init(object sender, EventArgs e)
        {
            if (handlersAttached) return;
            handlersAttached = true;
            SettingsButton.Click += (s, args) => OnSettingsClicked?.Invoke(sender, EventArgs.Empty);
            StatusButton.Click += (s, args) => OnSystemStatusClicked?.Invoke(sender, EventArgs.Empty);
            SupportButton.Click += (s, args) => OnSupportClicked?.Invoke(sender, EventArgs.Empty);
            AboutButton.Click += (s, args) => OnAboutClicked?.Invoke(sender, EventArgs.Empty);

            UserDataButton.Click += (s, args) => OnUserDataClicked?.Invoke(sender, EventArgs.Empty);
            TempDataButton.Click += (s, args) => OnTempDataClicked?.Invoke(sender, EventArgs.Empty);
            InstalledPathButton.Click += (s, args) => OnInstalledPathClicked?.Invoke(sender, EventArgs.Empty);
            LogFileButton.Click += (s, args) => OnLogFileClicked?.Invoke(sender, EventArgs.Empty);
            EmitButton.Click += (s, args) => OnEmitConfigClicked?.Invoke(sender, EventArgs.Empty);
            StartDevButton.Click += (s, args) => OnRestartInDevModeClicked?.Invoke(sender, EventArgs.Empty);
            HomePageButton.Click += (s, args) => OnHomePageClicked?.Invoke(sender, EventArgs.Empty);
            DebugButton.Click += (s, args) => OnDebugClicked?.Invoke(sender, EventArgs.Empty);
            TailLogButton.Click += (s, args) => OnTailLogClicked?.Invoke(sender, EventArgs.Empty);

            // Only the Return key raises OnEnterPressed, and other keys are ignored here.
            textBox.KeyDown += (s, args) => { if (args.Key == Key.Return) { OnEnterPressed?.Invoke(sender, EventArgs.Empty); } };
            ToolsMenuButton.PreviewMouseLeftButtonDown += OnToolsMenuClick;
        }

        void OnToolsMenuClick(object s, MouseButtonEventArgs args)
        {
            // Visibilities are recomputed only while the submenu is closed, so a click on an
            // already open menu leaves them as they were.
            if (!ToolsMenuButton.IsSubmenuOpen)
            {
                // Example: with Shift held and DevMode false, the dev buttons and the
                // restart-in-dev-mode button are Visible and dev tools are Collapsed. With DevMode
                // true and no Shift, the dev buttons and dev tools are Visible and the restart
                // button is Collapsed.
                bool showDevping = Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown (Key.RightShift);
                ShowDevButtons = ( showDevping || DevMode ) ? Visibility.Visible : Visibility.Collapsed;
                ShowRestartInDevModeButton = ( showDevping && !DevMode ) ? Visibility.Visible : Visibility.Collapsed;
                ShowDevTools = DevMode ? Visibility.Visible : Visibility.Collapsed;
                DevSeperator.Visibility = ShowDevButtons;
                ExplorerButton.Visibility = ShowDevButtons;
                EmitButton.Visibility = ShowDevButtons;
                StartDevButton.Visibility = ShowRestartInDevModeButton;
                DevToolsButton.Visibility = ShowDevTools;
            }
        }
        /// <summary>
        /// Reads and writes the text box directly, so setting it raises no KeyDown and therefore no
        /// OnEnterPressed.
        /// </summary>
        public string AddressBarText
        {
            get { return textBox.Text; }
            set { textBox.Text = value; }
        }
        /// <summary>
        /// DevMode is read only when the tools menu is opened, so a change takes effect at the next
        /// opening.
        /// </summary>
        public bool DevMode { get; set; } = false;
    }
}
