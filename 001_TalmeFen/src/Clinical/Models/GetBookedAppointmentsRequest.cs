/*
 * Minutes before and after for a booked-appointments look-up; both must be present and non-null in
 * the JSON.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class GetBookedAppointmentsRequest
    {
        [JsonProperty("minsBefore", Required = Required.Always)]
        public int minsBefore { get; set; }

        [JsonProperty("minsAfter", Required = Required.Always)]
        public int minsAfter { get; set; }
    }
}
