/*
 * Arrival result holding the id returned by arrive_patient.
 */
namespace TalmeFen.Clinical.Models;

public class ArrivePatientResponse : AbstractClinicalResponse
{
    public string? AppointmentId { get; set; }
    public Dictionary<string, string>? Notes { get; set; }
}
