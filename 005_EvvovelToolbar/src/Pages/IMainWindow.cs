/*
 * Contract for the main toolbar window: its position, measured size and closed flag, events for
 * moving, resizing, closing and closed, and calls to show, close and activate it.
 */
using EvvovelToolbar.BrowserFunctions;
using EvvovelToolbar.Models;
using System;
using System.ComponentModel;

namespace EvvovelToolbar.Pages
{
    public interface IMainWindow
    {
        IMainViewModel ViewModel { get; set; }

        double Left { get; set; }
        double Top { get; set; }

        double ActualHeight { get; }
        double ActualWidth { get; }
        bool IsClosed { get; }

        event EventHandler LocationChanged;
        event EventHandler ToolbarSizeChanged;
        event EventHandler Closed;
        event CancelEventHandler Closing;

        void Show();

        void Close();

        bool Activate();
    }
}
