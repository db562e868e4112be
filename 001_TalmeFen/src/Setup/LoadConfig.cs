/*
 * Configures tracing, then overlays settings from a file during startup. The trace switch is first
 * built from the AppSettings resolved from the container. If the settings file exists under the
 * common application data folder, its text is loaded into that same instance and the switch is
 * rebuilt from the possibly changed log level. Any failure is logged as a warning, and the earlier
 * values stay in place.
 */
using TalmeFen.Config;
using TalmeFen.Trace;
using System.Diagnostics;

namespace TalmeFen.Setup
{
    public static class LoadConfig
    {
        public static void Init(SimpleInjector.Container container, string executable)
        {
            AppSettings appSettings = container.GetInstance<AppSettings>();

            // The switch is set before the try block so a warning from the catch is filtered by a
            // valid level.
            Program.TalmeFenTrace.Switch = new GenericSourceSwitch("TalmeFenSwitch", appSettings.Logging.LogLevel.TalmeFenSwitch);

            try
            {
                string fullPathToSettingsFile = System.IO.Path.Combine(
                        System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData),
                        "MineFen/TalmeFen",
                        appSettings.PathToSettingsFile
                        );

                if (System.IO.File.Exists(fullPathToSettingsFile))
                {
                    appSettings.LoadFromString(System.IO.File.ReadAllText(fullPathToSettingsFile));
                    // Rebuilding the switch is needed because the switch created earlier took the
                    // level value before the file was loaded.
                    Program.TalmeFenTrace.Switch = new GenericSourceSwitch("TalmeFenSwitch", appSettings.Logging.LogLevel.TalmeFenSwitch);
                }
            }
            catch (System.Exception e)
            {
                Program.TalmeFenTrace.TraceWarning($"Failed to load appsettings.json: {e}");
            }
        }
    }
}
