/*
 * Holds a query for one patient's appointments. No key is marked required, so missing dates
 * deserialize to DateTime.MinValue and a missing flag to false.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class PatientAppointmentsRequest
    {
        [JsonProperty("startDate")]
        public DateTime StartDate { get; set; }

        [JsonProperty("endDate")]
        public DateTime EndDate { get; set; }

        [JsonProperty("patientId")]
        public string PatientId { get; set; }

        [JsonProperty("includeDetailsForArrived")]
        public bool IncludeDetailsForArrived { get; set; }
    }
}
