/*
 * Holds the booking request body and its response. All four request keys use Required.Always, so
 * Newtonsoft fails deserialization when any of them is missing or null. The response adds a string
 * Result to AbstractClinicalResponse.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class BookAppointmentRequest
    {
        [JsonProperty("patientId", Required = Required.Always)]
        public string PatientId { get; set; }

        [JsonProperty("staffId", Required = Required.Always)]
        public string StaffId { get; set; }

        [JsonProperty("appointmentId", Required = Required.Always)]
        public string AppointmentId { get; set; }

        [JsonProperty("startDate", Required = Required.Always)]
        public DateTime StartDate { get; set; }
    }

    public class BookAppointmentResponse: AbstractClinicalResponse
    {
        public string Result { get; set; }
    }
}
