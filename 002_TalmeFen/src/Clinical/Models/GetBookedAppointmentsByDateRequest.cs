/*
 * Holds a query for booked appointments within a required date window, with optional filters.
 * IncludeDetails stays true when the key is absent.
 */
using calvovio.library.domain;
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class GetBookedAppointmentsByDateRequest
    {
        [JsonProperty("startDate", Required = Required.Always)]
        public DateTime StartDate { get; set; }

        [JsonProperty("endDate", Required = Required.Always)]
        public DateTime EndDate { get; set; }

        [JsonProperty("filters")]
        public AppointmentFilters Filters { get; set; }

        [JsonProperty("includeDetails")]
        public bool IncludeDetails { get; set; } = true;
    }
}
