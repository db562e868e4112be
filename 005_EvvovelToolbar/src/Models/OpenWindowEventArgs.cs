/*
 * Immutable request to open a window: its size, path, horizontal position and whether a new window
 * is wanted. The defaults match the browser call, with position 0 and new window true.
 */
using System;

namespace EvvovelToolbar.Models
{
    public class OpenWindowEventArgs : EventArgs
    {
        public int Height { get;  }
        public int Width { get;  }
        public string Path { get;  }
        public int XPosition { get;  }
        public bool IsNewWindow { get;  }

        public OpenWindowEventArgs(int height, int width, string path, int xPosition = 0, bool isNewWindow = true)
        {
            Height = height;
            Width = width;
            Path = path;
            XPosition = xPosition;
            IsNewWindow = isNewWindow;
        }
    }
}
