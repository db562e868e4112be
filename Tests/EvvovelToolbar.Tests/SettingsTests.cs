using System.IO;
using System.Linq;
using System.Resources.Extensions;
using EvvovelToolbar.Config;
using EvvovelToolbar.Enums;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EvvovelToolbar.Tests
{
    public class SettingsTests
    {
        // AppSettings itself cannot be built under Mono: ResourceManager reads the exe's assembly attributes,
        // and WPF's build adds one from PresentationCore, which Mono lacks. The shipped resource is read directly.
        [Theory]
        [InlineData("AppSettingsProd")]
        [InlineData("AppSettingsDev")]
        public void The_shipped_settings_have_every_key_AppSettings_reads_and_point_at_the_loopback_address(string name)
        {
            var stream = typeof(AppSettings).Assembly.GetManifestResourceStream("EvvovelToolbar.Properties.Resources.resources");
            using var reader = new DeserializingResourceReader(stream);
            var bytes = (byte[])reader.Cast<System.Collections.DictionaryEntry>().Single(e => (string)e.Key == name).Value;
            var json = JObject.Parse(new StreamReader(new MemoryStream(bytes)).ReadToEnd());

            var keys = typeof(AppSettings).GetProperties().Select(p => p.GetCustomAttributes(typeof(Newtonsoft.Json.JsonPropertyAttribute), false)
                .Cast<Newtonsoft.Json.JsonPropertyAttribute>().Single().PropertyName);
            Assert.All(keys, key => Assert.True(json.ContainsKey(key), key));
            Assert.StartsWith("http://127.0.0.1:", (string)json["clientUrl"]);
            Assert.StartsWith("http://127.0.0.1:", (string)json["updateFeed"]);
        }

        [Fact]
        public void UserSettings_keep_location_and_mode_across_runs_and_an_unknown_mode_reads_as_unset()
        {
            using var files = new TempFileUtility();
            var appSettings = new FakeAppSettings();
            var saved = new UserSettings(files, appSettings) { ToolbarLocation = new System.Windows.Point(12, 34), OpenMode = OpenModes.ToolbarOnly };
            saved.Save();

            var path = Path.Combine(files.Folder, appSettings.UserSettingsFile);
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
