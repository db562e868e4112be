/*
 * Clinical response whose Result holds appointment slot types.
 */
using calvovio.library.domain;

namespace TalmeFen.Clinical.Models
{
    public class GetAppointmentSlotTypesResponse : AbstractClinicalResponse
    {
        public IEnumerable<appointment_slot_type> Result { get; set; }
    }
}
