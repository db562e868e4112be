/*
 * Holds the agent's identity, pairing and credential values; only the unmarked properties and the
 * converted password go through the saved JSON, while pairing data, token and fetched settings
 * stay in memory.
 */
using TalmeFen.Utility;
using Newtonsoft.Json;

namespace TalmeFen.Config;

public class AgentModel : AbstractConfig
{
    public string? OdsCode { get; set; }
    public string? Name { get; set; }
    public int? WcmsId { get; set; }
    public string? AgentGuid { get; set; }
    public string DeviceId { get; set; } = null!;

    [JsonIgnore]
    public string PairingCode { get; set; } = null!;
    [JsonIgnore]
    public string PairingGuid { get; set; } = null!;
    [JsonConverter(typeof(SecretJsonConverter))]
    public string AgentPassword { get; set; } = null!;
    [JsonIgnore]
    public string Token { get; set; } = null!;

    [JsonIgnore]
    public Models.AgentDataModel AgentSettings { get; set; } = null!;
}
