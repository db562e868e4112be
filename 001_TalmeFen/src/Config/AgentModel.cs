/*
 * Agent identity and credentials stored as JSON: AgentPassword is encrypted and decrypted by
 * SecretJsonConverter, and Token and AgentSettings are never written or read.
 */
using TalmeFen.Models;
using Newtonsoft.Json;

namespace TalmeFen.Config
{
    public class AgentModel : AbstractConfig
    {
        public string OdsCode { get; set; }
        public int? WcmsId { get; set; }
        public string AgentGuid { get; set; }
        public string DeviceId { get; set; }
        [JsonConverter(typeof(SecretJsonConverter))]
        public string AgentPassword { get; set; }
        [JsonIgnore]
        public string Token { get; set; }
        [JsonIgnore]
        public AgentDataModel AgentSettings { get; set; }
    }
}
