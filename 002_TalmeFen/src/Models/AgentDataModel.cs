/*
 * Maps a nested JSON payload of agent, site, organisation and connection settings, each bound by
 * its JsonProperty name, and turns the organisation's clinical-system string into an enum with an
 * unknown fallback.
 */
using TalmeFen.Config;
using Newtonsoft.Json;

namespace TalmeFen.Models;

public class AgentDataModel
{
    [JsonProperty("type")]
    public string Type { get; set; } = null!;

    [JsonProperty("approveConnection")]
    public bool AgentEnabled { get; set; } = false;

    public ClinicalSystemId? ClinicalSystem 
    {
        get
        {
            // A missing OrganisationSettings or a string that does not parse yields unknown, so
            // this getter always returns a value despite its nullable type; parsing is
            // case-sensitive and numeric strings also parse.
            return Enum.TryParse(OrganisationSettings?.ClinicalSystem, out ClinicalSystemId value)
                ? value
                : ClinicalSystemId.unknown;
        } 
    }

    [JsonProperty("touchSite")]
    public TouchSiteModel Site { get; set; } = null!;

    [JsonProperty("organisationSettings")]
    public OrganisationSettingsModel OrganisationSettings { get; set; } = null!;

    [JsonProperty("agentSettings")]
    public ClinicalSystemSettingsModel ClinicalSettings { get; set; } = null!;

    public class TouchSiteModel
    {
        [JsonProperty("install")]
        public TouchInstallModel Install { get; set; } = null!;
        
        public class TouchInstallModel
        {
            [JsonProperty("mobileEnabled")]
            public string MobileEnabled { get; set; } = null!;
        }
    }

    public class OrganisationSettingsModel
    {
        [JsonProperty("clinicalSystem")]
        public string ClinicalSystem { get; set; } = null!;
    }

    /// <summary>
    /// Connection details whose JSON names differ from the C# names: ipAddress binds to IP,
    /// databaseName to DB and username to User.
    /// </summary>
    public class ClinicalSystemSettingsModel
    {
        [JsonProperty("updatedAt")]
        public string UpdatedAt { get; set; } = null!;

        [JsonProperty("ipAddress")]
        public string IP { get; set; } = null!;

        [JsonProperty("databaseName")]
        public string DB { get; set; } = null!;

        [JsonProperty("username")]
        public string User { get; set; } = null!;

        [JsonProperty("password")]
        public string Password { get; set; } = null!;

        [JsonProperty("siteCode")]
        public string SiteCode { get; set; } = null!;

        [JsonProperty("port")]
        public string Port { get; set; } = null!;
    }
}
