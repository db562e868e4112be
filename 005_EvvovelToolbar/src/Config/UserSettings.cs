/*
 * Keeps per-user settings in a JSON file under the user's application data folder, with the file
 * name taken from the app settings. The constructor loads the file if it exists, and Save writes
 * the whole object back over it.
 */
using System;
using System.IO;
using System.Windows;
using EvvovelToolbar.Enums;
using EvvovelToolbar.Utility;
using Newtonsoft.Json;

namespace EvvovelToolbar.Config
{
    public class UserSettings : AbstractConfig, IUserSettings
    {
        private readonly string fullFilePath;

        public UserSettings(IFileUtility fileUtility, IAppSettings appSettings) : base(fileUtility)
        {
            var fileName = appSettings.UserSettingsFile;

            var appDataFolder = fileUtility.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            fullFilePath = Path.Combine(appDataFolder, fileName);

            // With no file yet, both properties stay null until they are set and saved.
            LoadFromFile(fullFilePath);
        }

        public void Save()
        {
            var serialised = JsonConvert.SerializeObject(this);
            fileUtility.WriteAllText(fullFilePath, serialised);
        }

        [JsonProperty("toolbarLocation")]
        public Point? ToolbarLocation { get; set; }

        [JsonConverter(typeof(SafeStringEnumConverter))]
        [JsonProperty("openMode")]
        public OpenModes? OpenMode { get; set; }
    }
}
