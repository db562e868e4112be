/*
 * Minimal contract for a content window: its view model, left, top and height, and calls to show,
 * close and activate it.
 */
using EvvovelToolbar.BrowserFunctions;
using ReactiveUI;

namespace EvvovelToolbar.Pages
{
    public interface IContentWindow
    {
        IContentViewModel ViewModel { get; set; }

        double Left { get; set; }
        double Top { get; set; }
        double Height { get; set; }

        void Show();

        void Close();

        bool Activate();
    }
}
