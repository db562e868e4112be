/*
 * Request to add codes and free text to a patient record. Attach prefers PatientId over NhsNumber,
 * uses the current staff member when both staff fields are empty, and treats null Codes or
 * FreeText as empty.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class AttachRequest
    {
        [JsonProperty("patientId")]
        public string? PatientId { get; set; }

        [JsonProperty("nhsNumber")]
        public string? NhsNumber { get; set; }

        [JsonProperty("staffId")]
        public string? StaffId { get; set; }

        [JsonProperty("staffGuid")]
        public string? StaffGuid { get; set; }

        [JsonProperty("dateAttached")]
        public DateTime DateAttached { get; set; }

        [JsonProperty("heading")]
        public string? Heading { get; set; }

        [JsonProperty("codes")]
        public ClinicalCode[] Codes { get; set; }

        [JsonProperty("freeText")]
        public string[] FreeText { get; set; }
    }
}
