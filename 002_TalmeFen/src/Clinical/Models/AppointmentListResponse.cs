/*
 * Appointment slot list; Result stays null when MakeCall reports a failure.
 */
namespace TalmeFen.Clinical.Models;

public class AppointmentListResponse : AbstractClinicalResponse
{
    public IEnumerable<calvovio.library.domain.appointment_slot>? Result { get; set; }
}
