// Stand-in for the wiggly.lib utility library (not to be had here): Explorer, only what this project calls.
using System;
using System.Diagnostics;

namespace wiggly.lib
{
    public static class Explorer
    {
        /// <summary>
        /// Opens the folder in the desktop's file manager (explorer on Windows, xdg-open elsewhere).
        /// </summary>
        public static void RevealFolder(string folder)
        {
            if (string.IsNullOrEmpty(folder)) throw new ArgumentNullException("folder");
            bool windows = Environment.OSVersion.Platform == PlatformID.Win32NT;
            Process.Start(new ProcessStartInfo(windows ? "explorer.exe" : "xdg-open", "\"" + folder + "\"") { UseShellExecute = false });
        }
    }
}
