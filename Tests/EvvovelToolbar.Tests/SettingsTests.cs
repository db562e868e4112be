/*
 * Round-trips UserSettings through a temporary folder. It saves the toolbar location and the open
 * mode, reloads them in a new instance, then edits the stored mode name to show that an
 * unrecognised mode loads as null while the location still loads.
 */
using System.IO;
using EvvovelToolbar.Config;
using EvvovelToolbar.Enums;
using Xunit;

namespace EvvovelToolbar.Tests
{
    public class SettingsTests
    {
        [Fact]
        public void UserSettings_keep_location_and_mode_across_runs_and_an_unknown_mode_reads_as_unset()
        {
            using var files = new TempFileUtility();
            var appSettings = new FakeAppSettings();
            var saved = new UserSettings(files, appSettings) { ToolbarLocation = new System.Windows.Point(12, 34), OpenMode = OpenModes.ToolbarOnly };
            saved.Save();

            var path = Path.Combine(files.Folder, appSettings.UserSettingsFile);
            // The mode is stored by its enum name, not its number, which is what lets the Replace
            // below put an unknown name in its place.
            Assert.Contains("\"ToolbarOnly\"", File.ReadAllText(path));
            var loaded = new UserSettings(files, appSettings);
            Assert.Equal(new System.Windows.Point(12, 34), loaded.ToolbarLocation);
            Assert.Equal(OpenModes.ToolbarOnly, loaded.OpenMode);

            File.WriteAllText(path, File.ReadAllText(path).Replace("ToolbarOnly", "NoSuchMode"));
            loaded = new UserSettings(files, appSettings);
            Assert.Null(loaded.OpenMode);
            Assert.Equal(new System.Windows.Point(12, 34), loaded.ToolbarLocation);
        }
    }
}
