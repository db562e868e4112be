/*
 * Carries a requested toolbar width, stored as given, to subscribers of the width event.
 */
using System;
namespace EvvovelToolbar.Models
{
    public class ToolbarWidthEventArgs : EventArgs
    {
        public int Width { get; }

        public ToolbarWidthEventArgs(int width)
        {
            Width = width;
        }
    }
}
