/*
 * Declares two settings contracts: read-write application settings, and per-user settings that can
 * be saved back. The per-user values are nullable, so an unset value can be represented.
 */
using System.Windows;
using EvvovelToolbar.Enums;

namespace EvvovelToolbar.Config
{
    public interface IAppSettings
    {
        string UserSettingsFile { get; set; }
        string BaseUrl { get; set; }
        string SandboxUrl { get; set; }
        string ClientUrl { get; set; }
        string ToolbarPage { get; set; }
        string UpdateFeed { get; set; }
        bool DisableAutoUpdates { get; set; }
        bool SetToRunAtStartup { get; set; }
    }

    public interface IUserSettings
    {
        void Save();
        Point? ToolbarLocation { get; set; }

        OpenModes? OpenMode { get; set; }
    }
}
