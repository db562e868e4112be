/*
 * Patient id and date range for a patient-appointments look-up.
 */
namespace TalmeFen.Clinical.Models
{
    public class PatientAppointmentsRequest
    {
        public string PatientId { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
    }
}
