/*
 * Result of an arrival: the appointment id, success flag, error text and notes;
 * ClinicalSystem.ArrivePatient leaves Notes unset.
 */
namespace TalmeFen.Clinical.Models
{
    public class ArrivePatientResponse
    {
        public string AppointmentId { get; set; }
        public bool Success { get; set; }
        public string ErrorMessage { get; set; }
        public Dictionary<string, string> Notes { get; set; }
    }


}
