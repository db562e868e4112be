/*
 * Holds a search for free appointments within a date window. Both dates are required, while the
 * slot type, location and clinician filters are nullable arrays that may be left out.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class GetAvailableAppointmentsRequest
    {
        [JsonProperty("startDate", Required = Required.Always)]
        public DateTime StartDate { get; set; }

        [JsonProperty("endDate", Required = Required.Always)]
        public DateTime EndDate { get; set; }

        [JsonProperty("slotTypes")]
        public string[]? SlotTypes { get; set; }

        [JsonProperty("locations")]
        public string[]? Locations { get; set; }

        [JsonProperty("clinicians")]
        public string[]? Clinicians { get; set; }
    }
}
