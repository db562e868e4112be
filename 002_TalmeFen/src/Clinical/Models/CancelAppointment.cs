/*
 * Holds the cancel request, which names an appointment and a patient. Neither key is required, so
 * a missing one stays null.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class CancelAppointmentRequest
    {
        [JsonProperty("appointmentId")] public string AppointmentId { get; set; }

        [JsonProperty("patientId")] public string PatientId { get; set; }
    }

    public class CancelAppointmentResponse : AbstractClinicalResponse
    {
        public string Result { get; set; }
    }
}
