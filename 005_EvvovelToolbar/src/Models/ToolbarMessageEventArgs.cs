/*
 * Immutable payload for a toolbar message: the text, the text and background colours as strings,
 * and a time value. All values are stored as given, without parsing or validation.
 */
using System;

namespace EvvovelToolbar.Models
{
    public class ToolbarMessageEventArgs : EventArgs
    {
        public string Message { get; }
        public string TextColour { get; }
        public string BackgroundColour { get; }
        public int Time { get; }
        
        public ToolbarMessageEventArgs(string message, string textColour, string backgroundColour, int time)
        {
            Message = message;
            TextColour = textColour;
            BackgroundColour = backgroundColour;
            Time = time;
        }
    }
}
