// Stand-in for ReactiveUI.Events.WPF (not served by any registry): a window's Closing event as an
// observable, through the Events() extension.
using System.ComponentModel;
using System.Reactive.Linq;

namespace System.Windows
{
    public static class EventsMixin
    {
        public static RxWindowEvents Events(this Window item) => new RxWindowEvents(item);
    }

    public class RxWindowEvents
    {
        private readonly Window data;

        public RxWindowEvents(Window data) => this.data = data;

        public IObservable<CancelEventArgs> Closing => Observable.FromEvent<CancelEventHandler, CancelEventArgs>(
            h => (s, e) => h(e), h => data.Closing += h, h => data.Closing -= h);
    }
}
