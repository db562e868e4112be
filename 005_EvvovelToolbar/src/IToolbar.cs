/*
 * Contract for a toolbar window that is shown from a base address, with a cancellable Closing
 * event and a closed flag.
 */
using System.ComponentModel;
using EvvovelToolbar.Models;

namespace EvvovelToolbar
{
    public interface IToolbar
    {
        bool SwitchingMode { get; set; }
        event CancelEventHandler Closing;
        bool IsClosed { get;  }

        void Show(string baseUrl);

        void Close();

        void Activate();

        void ResetPosition();

        void Logout();
    }
}
