/*
 * Names the patient and appointment to arrive; Newtonsoft rejects JSON that lacks either key.
 */
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models;

public class ArrivePatientRequest
{
    [JsonProperty("inputPatientId", Required = Required.Always)]
    public string inputPatientId { get; set; }

    [JsonProperty("inputAppointmentId", Required = Required.Always)]
    public string inputAppointmentId { get; set; }
}
