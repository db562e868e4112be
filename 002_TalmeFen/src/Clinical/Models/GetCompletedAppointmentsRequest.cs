/*
 * Holds a query for completed appointments within a required date window. It can be narrowed to a
 * single slot type, which stays null if left out.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class GetCompletedAppointmentsRequest
    {
        [JsonProperty("startDate", Required = Required.Always)]
        public DateTime StartDate { get; set; }

        [JsonProperty("endDate", Required = Required.Always)]
        public DateTime EndDate { get; set; }

        [JsonProperty("slotType")]
        public string SlotType { get; set; }
    }
}
