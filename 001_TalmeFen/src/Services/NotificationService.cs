using System.Windows.Forms;

namespace TalmeFen.Services
{
    /// <summary>
    /// Shows tray balloons through the icon registered by the form.
    /// </summary>
    public class NotificationService : INotificationService
    {
        NotifyIcon notifyIcon;

        /// <summary>
        /// Call with the `NotifyIcon` created by the form.
        /// </summary>
        public void RegisterIcon(NotifyIcon _icon)
        {
            this.notifyIcon = _icon;
        }

        /// <summary>
        /// Pop up a tray warning.
        /// </summary>
        public void NotifyWarning(string message)
        {
            // Does nothing until RegisterIcon has been called.
            notifyIcon?.ShowBalloonTip(1000, "TalmeFen: Warning", message, ToolTipIcon.Warning);
        }

        public void NotifyInfo(string message)
        {
            notifyIcon?.ShowBalloonTip(1000, "TalmeFen", message, ToolTipIcon.Info);
        }
    }
}
