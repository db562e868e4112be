/*
 * A distinct list type for appointment slots, adding nothing to List.
 */
using System.Collections.Generic;

namespace calvovio.library.domain
{
    public class appointment_slot_list : List<appointment_slot>
    {
        public appointment_slot_list()
        {
        }
    }
}
