/*
 * Carries the patient and appointment ids for an arrival; Newtonsoft rejects JSON that leaves out
 * either property or sets it to null.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
    public class ArrivePatientRequest
    {
        [JsonProperty("inputPatientId", Required = Required.Always)]
        public string inputPatientId { get; set; }  // the Patient Id

        [JsonProperty("inputAppointmentId", Required = Required.Always)]
        public string inputAppointmentId { get; set; }  // an Appointment Id
    }
}
