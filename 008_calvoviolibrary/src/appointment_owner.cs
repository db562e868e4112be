/*
 * Holds an owner's name and id as untyped objects; each setter passes the value through
 * RuntimeHelpers.GetObjectValue, which stores a boxed copy of a boxed value type and the same
 * reference otherwise.
 */
using System.Runtime.CompilerServices;

namespace calvovio.library
{
    public class appointment_owner
    {
        private object _Name;
        private object _Id;

        public appointment_owner() 
        {
        }

        public object Name 
        {
            get 
            {
                return _Name;
            }
            set 
            {
                _Name = RuntimeHelpers.GetObjectValue(value);
            }
        }

        public object Id 
        {
            get 
            {
                return _Id;
            }
            set 
            {
                _Id = RuntimeHelpers.GetObjectValue(value);
            }
        }
    }
}
