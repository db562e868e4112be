/*
 * Defines the settings shape bound from JSON and derives endpoint values from it: each base URL
 * gets the protocol and, outside production, an environment prefix, while the channel prefix maps
 * environments to their own names.
 */
using TalmeFen.Config;
using System;

namespace TalmeFen.Config;

public class AppSettingsModel : AbstractConfig
{
    public LoggingModel Logging { get; set; } = null!;
    public PollingModel Polling { get; set; } = null!;
    /// <summary>
    /// E.g. "demo1" gives "demo1.", "pp" gives "preprod.", and empty or unlisted environments give
    /// no prefix.
    /// </summary>
    public string ChannelPrefix => Environment switch
	{
		"sandbox" or "demo1" or "demo2" => Environment + ".",
		"pp" => "preprod.",
		_ => "",
	};

    /// <summary>
    /// With Environment "pp" the result is Protocol + "pp-" + ApiBaseUrl; a null or empty
    /// environment drops the prefix, and the legacy and echo URLs follow the same rule.
    /// </summary>
    public string ApiUrl => Environment switch
    {
        "" or null => Protocol + ApiBaseUrl,
        _ => Protocol + Environment + "-" + ApiBaseUrl,
    };

    public string LegacyUrl => Environment switch
    {
        "" or null => Protocol + LegacyBaseUrl,
        _ => Protocol + Environment + "-" + LegacyBaseUrl,
    };

	public string EchoUrl => Environment switch
    {
        "" or null => Protocol + EchoBaseUrl,
        _ => Protocol + Environment + "-" + EchoBaseUrl,
    };

    /// <summary>
	/// Generic agent settings file that works as a base for the if there is no user file provided.
	/// </summary>

	public string DefaultAgentFile { get; protected set; } = null!;
    public string Environment { get; set; } = null!;
    public string PathToSettingsFile { get; set; } = null!;
	/// <summary>
	/// Nullable so an unset value can fall back by environment in AppSettings.
	/// </summary>
	public bool? UseTestApis { get; set; } = null!;

	public string PathToAgentFile { get; set; } = null!;
    /// <summary>
    /// Virtual, so on an AppSettings instance the derived URLs use its sandbox override.
    /// </summary>
    public virtual string Protocol { get; set; } = null!;
    public string LegacyBaseUrl { get; set; } = null!;
    public string EchoBaseUrl { get; set; } = null!;
    public string ApiBaseUrl { get; set; } = null!;
    public string ApiPath { get; set; } = null!;
    public string GraphQLPath { get; set; } = null!;
    public string UpdateFeed { get; set; } = null!;

    public class LoggingModel
    {
        public LogLevelModel LogLevel { get; set; } = null!;

        public class LogLevelModel
        {
            public string TalmeFenSwitch { get; set; } = null!;
        }
    }

    public class PollingModel
    {
        public int? ClinicalTasksInterval { get; set; } = null!;
    }
}
