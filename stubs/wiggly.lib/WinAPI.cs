// Stand-in for the wiggly.lib utility library (not to be had here): WinAPI, only the window calls this
// project makes. There are no real windows here: the windows are a list kept in this process, which
// the stand-ins of the clinical desktop programs fill with OpenWindow/CloseWindow (their own calls).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace wiggly.lib
{
    public static class WinAPI
    {
        public enum GetWindow_Cmd : uint
        {
            GW_HWNDFIRST = 0,
            GW_HWNDLAST = 1,
            GW_HWNDNEXT = 2,
            GW_HWNDPREV = 3,
            GW_OWNER = 4,
            GW_CHILD = 5,
            GW_ENABLEDPOPUP = 6
        }

        private class Window
        {
            public IntPtr Handle;
            public string Title;
            public bool Iconic;
        }

        private static readonly IntPtr Desktop = new IntPtr(0x10);
        private static readonly List<Window> Windows = new List<Window>(); // top-level windows, front first
        private static int _lastHandle = 0x10;

        /// <summary>Opens a top-level window with this title in front of the others (stand-in only).</summary>
        public static IntPtr OpenWindow(string title, bool iconic = false)
        {
            lock (Windows)
            {
                var w = new Window { Handle = new IntPtr(_lastHandle += 0x10), Title = title ?? string.Empty, Iconic = iconic };
                Windows.Insert(0, w);
                return w.Handle;
            }
        }

        /// <summary>Closes a window opened by OpenWindow (stand-in only).</summary>
        public static void CloseWindow(IntPtr hWnd)
        {
            lock (Windows) Windows.RemoveAll(w => w.Handle == hWnd);
        }

        public static IntPtr GetDesktopWindow()
        {
            return Desktop;
        }

        public static IntPtr GetWindow(IntPtr hWnd, GetWindow_Cmd uCmd)
        {
            lock (Windows)
            {
                int at = Windows.FindIndex(w => w.Handle == hWnd);
                switch (uCmd)
                {
                    case GetWindow_Cmd.GW_CHILD:
                        return hWnd == Desktop && Windows.Count > 0 ? Windows[0].Handle : IntPtr.Zero;
                    case GetWindow_Cmd.GW_HWNDFIRST:
                        return at >= 0 ? Windows[0].Handle : IntPtr.Zero;
                    case GetWindow_Cmd.GW_HWNDLAST:
                        return at >= 0 ? Windows[Windows.Count - 1].Handle : IntPtr.Zero;
                    case GetWindow_Cmd.GW_HWNDNEXT:
                        return at >= 0 && at + 1 < Windows.Count ? Windows[at + 1].Handle : IntPtr.Zero;
                    case GetWindow_Cmd.GW_HWNDPREV:
                        return at > 0 ? Windows[at - 1].Handle : IntPtr.Zero;
                    default:
                        return IntPtr.Zero;
                }
            }
        }

        /// <summary>Copies at most nMaxCount - 1 characters of the title; returns how many.</summary>
        public static int GetWindowText(IntPtr hWnd, StringBuilder lpString, int nMaxCount)
        {
            string title;
            lock (Windows) title = Windows.FirstOrDefault(w => w.Handle == hWnd)?.Title ?? string.Empty;
            if (title.Length > nMaxCount - 1) title = title.Substring(0, Math.Max(0, nMaxCount - 1));
            lpString.Clear().Append(title);
            return title.Length;
        }

        /// <summary>The first top-level window whose title is exactly the name given, or 0.</summary>
        public static int FindWindow(ref string lpClassName, ref string lpWindowName)
        {
            string name = lpWindowName;
            lock (Windows) return (Windows.FirstOrDefault(w => name == null || w.Title == name)?.Handle ?? IntPtr.Zero).ToInt32();
        }

        public static bool IsIconic(IntPtr hWnd)
        {
            lock (Windows) return Windows.Any(w => w.Handle == hWnd && w.Iconic);
        }

        /// <summary>Restores the window if minimised and brings it to the front.</summary>
        public static void SwitchToThisWindow(int hWnd, bool fAltTab)
        {
            lock (Windows)
            {
                Window w = Windows.FirstOrDefault(x => x.Handle.ToInt32() == hWnd);
                if (w == null) return;
                w.Iconic = false;
                Windows.Remove(w);
                Windows.Insert(0, w);
            }
        }

        /// <summary>Whether an open window's title contains the text (case-sensitive).</summary>
        public static bool AnyWindowTitled(string text)
        {
            lock (Windows) return Windows.Any(w => w.Title.Contains(text));
        }
    }
}
