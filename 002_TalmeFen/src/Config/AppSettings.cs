using System;

namespace TalmeFen.Config;

public class AppSettings : AppSettingsModel
{
    public new bool UseTestApis => base.UseTestApis ?? !IsProduction();

	public new string Protocol { 
		get 
		{
			return (Environment == "sandbox")
                ? "http://"
				: base.Protocol;
		}
		set => base.Protocol = value;
	}


	public new string PathToAgentFile {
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
