/*
 * Booked-appointment slots from the clinical API, with a success flag and an error message.
 */
using calvovio.library.domain;

namespace TalmeFen.Clinical.Models
{
    public class GetBookedAppointmentsResponse
    {
        public appointment_slot_list Result { get; set; }
        public bool Success { get; set; }
        public string ErrorMessage { get; set; }
    }
}
