/*
 * Deserialization target for the login reply; access_token must be present.
 */
using Newtonsoft.Json;

namespace TalmeFen.Api.RestModels
{
    public class SessionModel
    {
        [JsonProperty("access_token", Required = Required.Always)]
        public string AccessToken { get; set; }
    }
}
