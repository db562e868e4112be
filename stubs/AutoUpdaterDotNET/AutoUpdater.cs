// Stand-in for AutoUpdater.NET (not served by any registry): checks the update feed (an XML file
// <item><version>…</version><url>…</url></item>) against the installed version, in the background.
// Downloading and running an installer is Windows-only and not part of this stand-in: a newer
// version is reported through Trace.
using System;
using System.Diagnostics;
using System.Net;
using System.Reflection;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace AutoUpdaterDotNET
{
    public enum Mode
    {
        Normal,
        ForcedDownload,
    }

    public static class AutoUpdater
    {
        public static bool Mandatory { get; set; }

        public static Mode UpdateMode { get; set; }

        public static bool RunUpdateAsAdmin { get; set; } = true;

        public static Version InstalledVersion { get; set; }

        public static void Start(string appCast) => Task.Run(() => Check(appCast));

        private static void Check(string appCast)
        {
            try
            {
                XElement item;
                using (var client = new WebClient())
                {
                    item = XDocument.Parse(client.DownloadString(appCast)).Root;
                }
                var available = new Version(item.Element("version").Value.Trim());
                var installed = InstalledVersion ?? Assembly.GetEntryAssembly().GetName().Version;
                if (available > installed)
                    Trace.TraceWarning("Update {0} (installed {1}) is available at {2}; installing it is not part of this build.", available, installed, item.Element("url")?.Value);
                else
                    Trace.TraceInformation("No update: the feed offers {0}, installed {1}.", available, installed);
            }
            catch (Exception ex)
            {
                Trace.TraceError("Update check against {0} failed: {1}", appCast, ex.Message);
            }
        }
    }
}
