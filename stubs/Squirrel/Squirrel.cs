// Stand-in for the Squirrel installer/updater library (not served by any registry). A program is an
// installed Squirrel app when Update.exe sits in the folder above its own; this stand-in finds
// none here, applies no update and raises no install or uninstall event (those come only when
// Update.exe starts the program).
using System;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;

namespace Squirrel
{
    [Flags]
    public enum ShortcutLocation
    {
        StartMenu = 1 << 0,
        Desktop = 1 << 1,
        Startup = 1 << 2,
    }

    public class SemanticVersion
    {
    }

    /// <summary>
    /// A release that an update applied.
    /// </summary>
    public class ReleaseEntry
    {
    }

    public interface IAppTools
    {
        void CreateShortcutForThisExe(ShortcutLocation locations);

        void RemoveShortcutForThisExe(ShortcutLocation locations);
    }

    public class UpdateManager : IDisposable
    {
        private readonly string updateFeed;

        public UpdateManager(string urlOrPath)
        {
            updateFeed = urlOrPath;
        }

        public bool IsInstalledApp
        {
            get
            {
                string exeFolder = Path.GetDirectoryName(Assembly.GetEntryAssembly()?.Location ?? "");
                string appFolder = Path.GetDirectoryName(exeFolder ?? "");
                return !string.IsNullOrEmpty(appFolder) && File.Exists(Path.Combine(appFolder, "Update.exe"));
            }
        }

        /// <summary>
        /// Returns the release applied, or null when none was.
        /// </summary>
        public Task<ReleaseEntry> UpdateApp()
        {
            if (!IsInstalledApp)
            {
                throw new InvalidOperationException("Not an installed app; no update from " + updateFeed);
            }
            // Update.exe cannot run here, so no release is applied.
            return Task.FromResult<ReleaseEntry>(null);
        }

        public static void RestartApp()
        {
            throw new InvalidOperationException("Not an installed app; there is no release to restart into");
        }

        public void Dispose()
        {
        }
    }

    public static class SquirrelAwareApp
    {
        /// <summary>
        /// Update.exe never starts this program here, so no event is raised.
        /// </summary>
        public static void HandleEvents(
            Action<SemanticVersion, IAppTools> onInitialInstall = null,
            Action<SemanticVersion, IAppTools> onAppUninstall = null)
        {
        }
    }
}
