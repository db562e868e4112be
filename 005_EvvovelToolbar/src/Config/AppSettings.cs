/*
 * Builds the application settings in two layers: first an embedded JSON resource chosen by the
 * debug flag, then an optional file beside the executable whose keys override the resource values.
 */
using System.IO;
using EvvovelToolbar.Utility;
using Newtonsoft.Json;

namespace EvvovelToolbar.Config
{
    public class AppSettings : AbstractConfig, IAppSettings
    {
        private const string fileName = "evvovelSettings.json";

        public AppSettings(IFileUtility _fileUtility, IDebugUtility debugUtility) : base(_fileUtility)
        {
            // A debug run reads the dev resource and any other run reads the prod resource. This
            // forms the base layer.
            var resource = debugUtility.IsDebug ? Properties.Resources.AppSettingsDev : Properties.Resources.AppSettingsProd;
            LoadFromResource(resource);

            // Looks for evvovelSettings.json in the executable's folder. If that file sets, for
            // example, baseUrl, its value replaces the embedded one, and all other keys keep their
            // resource values.
            var file = Path.Combine(Path.GetDirectoryName(fileUtility.GetExecutableFileName()), fileName);
            LoadFromFile(file);
        }

        [JsonProperty("userSettingsFile")]
        public string UserSettingsFile { get; set; }

        [JsonProperty("baseUrl")]
        public string BaseUrl { get; set; }

        [JsonProperty("sandboxUrl")]
        public string SandboxUrl { get; set; }

        [JsonProperty("clientUrl")]
        public string ClientUrl { get; set; }

        [JsonProperty("updateFeed")]
        public string UpdateFeed { get; set; }

        [JsonProperty("disableAutoUpdates")]
        public bool DisableAutoUpdates { get; set; }

        [JsonProperty("toolbarPage")]
        public string ToolbarPage { get; set; }

        [JsonProperty("setToRunAtStartup")]
        public bool SetToRunAtStartup { get; set; }
    }
}
