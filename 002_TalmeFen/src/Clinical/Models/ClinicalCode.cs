/*
 * Holds a coded clinical entry mapped to camelCase JSON keys. All eight fields are optional
 * strings, so any measured value and its units are carried as text.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class ClinicalCode
    {
        [JsonProperty("scheme")] public string Scheme { get; set; }

        [JsonProperty("readCode")] public string ReadCode { get; set; }

        [JsonProperty("snomedCode")] public string SnomedCode { get; set; }

        [JsonProperty("descriptionId")] public string DescriptionId { get; set; }

        [JsonProperty("term")] public string Term { get; set; }

        [JsonProperty("notes")] public string Notes { get; set; }

        [JsonProperty("value")] public string Value { get; set; }

        [JsonProperty("units")] public string Units { get; set; }
    }
}
