/*
 * Contract for warning and info notifications, plus registering a WinForms NotifyIcon.
 */
using System.Windows.Forms;

namespace TalmeFen.Services
{
    public interface INotificationService
    {
        void NotifyWarning(string message);
        void NotifyInfo(string message);
        void RegisterIcon(NotifyIcon _icon);
    }
}
