/*
 * Holds four tray properties. Each raises PropertyChanged with its own name only when its value
 * actually changes, so listeners are notified once per real transition.
 */
using TalmeFen.Base;

namespace TalmeFen.Pages
{
    /// <summary>
    /// The tray's state: its icon, whether the agent is connected (to the service's server and
    /// the clinical system), whether the user paused it, and whether task polling runs.
    /// </summary>
    public class TrayIconModel : BaseModel
    {
        private EvvovelIcon icon;
        private bool isConnected;
        private bool isPaused;
        private bool isPollingEnabled;

        public EvvovelIcon Icon
        {
            get { return icon; }
            set
            {
                // Equal assignments are dropped, so setting the same icon again on each connection
                // event raises nothing.
                if (value != icon)
                {
                    icon = value;
                    OnPropertyChanged("Icon");
                }
            }
        }

        public bool IsConnected
        {
            get { return isConnected; }
            set
            {
                if (value != isConnected)
                {
                    isConnected = value;
                    OnPropertyChanged("IsConnected");
                }
            }
        }

        /// <summary>
        /// Set by Pause and cleared by Resume or its one-shot timer.
        /// </summary>
        public bool IsPaused
        {
            get { return isPaused; }
            set
            {
                if (value != isPaused)
                {
                    isPaused = value;
                    OnPropertyChanged("IsPaused");
                }
            }
        }

        /// <summary>
        /// Polling state as the controller reports it after enabling or disabling its timer; it is
        /// true only while the agent is connected and not paused.
        /// </summary>
        public bool IsPollingEnabled
        {
            get { return isPollingEnabled; }
            set
            {
                if (value != isPollingEnabled)
                {
                    isPollingEnabled = value;
                    OnPropertyChanged("IsPollingEnabled");
                }
            }
        }
    }
}
