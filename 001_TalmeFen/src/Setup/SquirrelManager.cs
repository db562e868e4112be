/*
 * Runs Squirrel's update and lifecycle hooks during startup. For an installed Squirrel app, it
 * updates from the configured feed and restarts if a release was applied. It then handles Squirrel
 * events. On first install it shows the install options form modally, then creates shortcuts in
 * the Start Menu, on the Desktop and in Startup. On uninstall it removes those shortcuts.
 * Exceptions in either block are caught and ignored, so startup continues.
 */
using Squirrel;
using TalmeFen.Config;
using TalmeFen.Utility;
using System;
using System.Threading.Tasks;

namespace TalmeFen.Setup
{
    public static class SquirrelManager
    {
        public static async Task Init(SimpleInjector.Container container)
        {
            try
            {
                AppSettings settings = container.GetInstance<AppSettings>();

                using (var manager = new UpdateManager(settings.UpdateFeed))
                {
                    ReleaseEntry e = null;
                    // Outside a Squirrel install, for example when run from a build folder, the
                    // update step is skipped.
                    if (manager.IsInstalledApp)
                        e = await manager.UpdateApp();
                    // UpdateApp returns null when no newer release was applied, so the app
                    // restarts only after a real update.
                    if (e != null)
                        UpdateManager.RestartApp();
                }
            }
            catch
            {
            }

            try
            {
                // Handling events after the update step means a restart triggered above happens
                // before any install hooks run here.
                SquirrelAwareApp.HandleEvents(
                    onInitialInstall: (v, tools) =>
                    {
                        OnAppInstall(tools, container);
                    },
                    onAppUninstall: OnAppUninstall);
            }
            catch
            {
            }
        }

        private static void OnAppInstall(IAppTools tools, SimpleInjector.Container container)
        {
            try 
            {
                IFormOpener app = container.GetInstance<IFormOpener>();
                // A failure to open the form is ignored so the shortcut step below still runs.
                app.ShowModalForm<TalmeFen.Pages.InstallOptionsView>();
            } 
            catch(Exception)
            {}
            // This sits outside the try block, so shortcuts are created even if the form could not
            // be shown.
            tools.CreateShortcutForThisExe(ShortcutLocation.StartMenu | ShortcutLocation.Desktop | ShortcutLocation.Startup);
         
    }

        private static void OnAppUninstall(SemanticVersion version, IAppTools tools)
        {
            // The same three locations are removed on uninstall that install created.
            tools.RemoveShortcutForThisExe(ShortcutLocation.StartMenu | ShortcutLocation.Desktop | ShortcutLocation.Startup);
        }
    }
}
