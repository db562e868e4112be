/*
 * Builds settings from the embedded production JSON, lets later JSON override them, and adjusts
 * values by Environment, where an empty or null value means production.
 */
using System;
using Microsoft.Extensions.Configuration;
using Newtonsoft.Json.Linq;

namespace TalmeFen.Config;

public class AppSettings : AppSettingsModel
{
    /// <summary>
    /// Starts from the built-in settings (Properties/appsettings.prod.json).
    /// </summary>
    public AppSettings()
    {
        using (var stream = new MemoryStream(Properties.Resources.appsettings_prod_json))
        {
            var model = new ConfigurationBuilder().AddJsonStream(stream).Build().Get<AppSettingsModel>();
            CopyValues(this, model);
        }
    }

    /// <summary>
    /// Copies the values the JSON sets over the current ones; the path of the settings file stays.
    /// </summary>
    public void LoadFromString(string json)
    {
        var model = JObject.Parse(json).ToObject<AppSettingsModel>();
        // The settings file path is saved and restored so the JSON being loaded cannot repoint it.
        var path = PathToSettingsFile;
        if (model != null)
        {
            CopyValues(this, model);
            PathToSettingsFile = path;
        }
    }

    /// <summary>
    /// An unset UseTestApis falls back to true outside production.
    /// </summary>
    public new bool UseTestApis => base.UseTestApis ?? !IsProduction();

	public override string Protocol { 
		get 
		{
			return (Environment == "sandbox")
                ? "http://"
				: base.Protocol;
		}
		set => base.Protocol = value;
	}


	public new string PathToAgentFile {
		// E.g. Environment "pp" turns agent.json into pp-agent.json; production keeps the name,
		// and unlisted environments get "edge-".
		get => IsProduction()
                ? base.PathToAgentFile 
                : GetAgentPrefix() + base.PathToAgentFile;
		set => base.PathToAgentFile = value;
	}

	private bool IsProduction() => string.IsNullOrEmpty(this.Environment);

	private string GetAgentPrefix() =>
	Environment switch
	{
		"sandbox" => "sandbox-",
		"demo1" => "demo1-",
		"demo2" => "demo2-",
		"pp" => "pp-",
		_ => "edge-"
    };
}
