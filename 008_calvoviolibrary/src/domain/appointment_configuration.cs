/*
 * Groups the three lists that make up an appointment setup (slot types, sites and clinic types)
 * and exposes each through a read-only property.
 */
namespace calvovio.library.domain
{
    public class appointment_configuration
    {
        #region variables

        private appointment_slot_type_list _slotTypes;
        private site_list _sites;
        private clinic_type_list _clinicTypes;

        #endregion

        #region Constructors

        /// <summary>
        /// All three lists are created here and have no setters, so callers fill them in place and
        /// never find them null.
        /// </summary>
        public appointment_configuration()
        {
            _slotTypes = new appointment_slot_type_list();
            _sites = new site_list();
            _clinicTypes = new clinic_type_list();
        }

        #endregion

        #region Properties

        public appointment_slot_type_list SlotTypes
        {
            get { return _slotTypes; }
        }

        public site_list Sites
        {
            get { return _sites; }
        }

        public clinic_type_list ClinicTypes
        {
            get { return _clinicTypes; }
        }

        #endregion
    }
}
