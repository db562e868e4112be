/*
 * Observable text and icon for a minimised-window display. The setters notify bound views only
 * when a value actually changes.
 */
using ReactiveUI;

namespace EvvovelToolbar.Models
{
    public class MinimisedWindowModel : ReactiveObject
    {
        private string text;
        private string icon;
        
        public string Text { get => text; set => this.RaiseAndSetIfChanged(ref text, value); }
        public string Icon { get => icon; set => this.RaiseAndSetIfChanged(ref icon, value); }
    }
}
