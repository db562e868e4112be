using System.Collections.Generic;
using System.Linq;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Serialization from xml of custom object for clinic element of get appointments response
    /// </summary>
    class AppointmentClinic
    {
        public AppointmentClinic() { }

        private string _UserName;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string UserName
        {
	        get {
		        return _UserName;
	        }
        }
        private string _SiteName;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string SiteName
        {
	        get {
		        return _SiteName;
	        }
        }
        private string _ClinicType;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string ClinicType
        {
	        get {
		        return _ClinicType;
	        }
        }
        private List<AppointmentSlot> _Slots;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public List<AppointmentSlot> Slots
        {
	        get {
		        return _Slots;
	        }
        }
        /// <summary>
        /// Slots is always replaced with a new list, so it is empty rather than null when there are
        /// no Slot children.
        /// </summary>
        public void LoadValues(System.Xml.XmlElement el)
        {
            _UserName = Parser.GetValue(el, "UserName", null);
            _SiteName = Parser.GetValue(el, "SiteName", null);
            _ClinicType = Parser.GetValue(el, "ClinicType", null);
            _Slots = new List<AppointmentSlot>();
            System.Xml.XmlNodeList slots = Parser.GetElements(el, "Slot");
            foreach (System.Xml.XmlNode slot in slots)
            {
                AppointmentSlot appointmentSlot = new AppointmentSlot();
                appointmentSlot.LoadValues((System.Xml.XmlElement)slot);
                Slots.Add(appointmentSlot);
            }
        }
    }
}
