/*
 * Builds application settings from the embedded production JSON at construction, then lets a JSON
 * string overlay its non-null values while keeping the existing settings file path.
 */
using Microsoft.Extensions.Configuration;
using Newtonsoft.Json.Linq;
using System.IO;

namespace TalmeFen.Config
{
    public class AppSettings : AppSettingsModel
    {
        public AppSettings()
        {
            using (var stream = new MemoryStream(Properties.Resources.appsettings_prod_json))
            {
                var model = new ConfigurationBuilder().AddJsonStream(stream).Build().Get<AppSettingsModel>();
                CopyValues(this, model);
            }
        }

        public void LoadFromString(string json)
        {
            var model = JObject.Parse(json).ToObject<AppSettingsModel>();
            var path = PathToSettingsFile;
            if (model != null)
            {
                CopyValues(this, model);
                // The overlay may carry its own path, so the earlier one is put back after
                // copying.
                PathToSettingsFile = path;
            }
        }

        public new bool UseTestApis
        {
            // With no explicit value, test APIs are used only when Environment is null or empty,
            // so Environment "pp" gives false.
            get => base.UseTestApis ?? string.IsNullOrEmpty(Environment);
        }
    }
}
