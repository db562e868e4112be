/*
 * Holds a list of slot-type strings for filtering; the list starts null and is only ever replaced
 * as a whole through SlotTypes.
 */
using System.Collections.Generic;

namespace calvovio.library
{
    public class AppointmentFilters
    {
        private List<string> _SlotTypes;

        public AppointmentFilters() 
        {
        }

        public List<string> SlotTypes 
        {
            get 
            {
                return _SlotTypes;
            }
            set 
            {
                _SlotTypes = value;
            }
        }
    }
}
