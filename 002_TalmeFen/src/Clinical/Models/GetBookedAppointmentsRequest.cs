/*
 * Holds a window given in minutes before and after a point. Both keys are required.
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
