/*
 * Settings shape shared by AppSettings and its JSON overlays; members are nullable so CopyValues
 * can tell unset values from set ones, and Environment drives both ChannelPrefix and Url.
 */
using TalmeFen.Models;
using Microsoft.Extensions.Configuration;
using Newtonsoft.Json.Linq;
using SingleInstance;

namespace TalmeFen.Config
{
    public class AppSettingsModel : AbstractConfig
    {
        public LoggingModel Logging { get; set; }
        public PollingModel Polling { get; set; }

        public string ChannelPrefix
        {
            // Only sandbox, demo1, demo2 and pp map to a prefix, with pp becoming "preprod."; any
            // other value, null included, gives an empty prefix.
            get => Environment switch
            {
                "sandbox" => $"{Environment}.",
                "demo1" => $"{Environment}.",
                "demo2" => $"{Environment}.",
                "pp" => "preprod.",
                _ => "",
            };
        }

        public string Url
        {
            get => (Environment) switch
            {
                "" => $"{Protocol}{BaseUrl}",
                null => $"{Protocol}{BaseUrl}",
                "sandbox" => $"{Protocol}{BaseUrl}",
                _ => $"{Protocol}{Environment}.{BaseUrl}",
            };
        }
        public string Environment { get; set; }
        public bool? UseTestApis { get; set; }
        public string PathToSettingsFile { get; set; }
        public string PathToAgentFile { get; set; }
        public string Protocol { get; set; }
        public string BaseUrl { get; set; }
        public string ApiPath { get; set; }
        public string GraphQLPath { get; set; }
        public string UpdateFeed { get; set; }

        public class LoggingModel
        {
            public LogLevelModel LogLevel { get; set; }

            public class LogLevelModel
            {
                public string TalmeFenSwitch { get; set; }
            }
        }

        public class PollingModel
        {
            public int? ClinicalTasksInterval { get; set; }
        }
    }
}
