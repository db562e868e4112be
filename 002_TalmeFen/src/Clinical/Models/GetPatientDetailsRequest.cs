/*
 * Holds a patient lookup by id or NHS number, both nullable. IncludeConsent is false when the key
 * is left out.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class GetPatientDetailsRequest
    {
        [JsonProperty("id")] public string? Id { get; set; }

        [JsonProperty("nhsNumber")] public string? NhsNumber { get; set; }

        [JsonProperty("includeConsent")] public bool IncludeConsent { get; set; }
    }
}
