/*
 * Observable state for an on-screen message: background and font colours, text and an optional
 * icon. Each setter goes through RaiseAndSetIfChanged, so a change notification fires only when
 * the new value differs from the old one. Bound views therefore refresh only on real changes.
 */
using MahApps.Metro.IconPacks;
using ReactiveUI;
using System.Windows.Media;

namespace EvvovelToolbar.Models
{
    public class MessageBoxModel : ReactiveObject
    {
        private Color background;
        private Color font;
        private string text;
        private PackIconFontAwesomeKind iconKind;
        private bool showIcon;

        public Color Background { get => background; set => this.RaiseAndSetIfChanged(ref background, value); }
        public Color Font { get => font; set => this.RaiseAndSetIfChanged(ref font, value); }
        public string Text { get => text; set => this.RaiseAndSetIfChanged(ref text, value); }
        public PackIconFontAwesomeKind IconKind { get => iconKind; set => this.RaiseAndSetIfChanged(ref iconKind, value); }
        public bool ShowIcon { get => showIcon; set => this.RaiseAndSetIfChanged(ref showIcon, value); }
    }
}
