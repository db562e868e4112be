/*
 * Reads the Clinic elements of an appointment-slots response into AppointmentClinic objects, and
 * each of those loads its own slots. The base constructor calls LoadValues while parsing, before
 * this class's empty constructor body runs.
 */
using System.Collections.Generic;
using System.Linq;

namespace calvovio.library.class42.response
{
    class GetAppointmentSlots : AbstractResponse
    {
        private List<AppointmentClinic> _Clinics;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public List<AppointmentClinic> Clinics
        {
	        get {
		        return _Clinics;
	        }
	        set {
                _Clinics = value;
	        }
        }
        protected override void LoadValues(System.Xml.XmlElement el)
        {
            _Clinics = new List<AppointmentClinic>();
            System.Xml.XmlNodeList nl = Parser.GetElements(el, "Clinic");
            // When Parser.GetElements returns null, Clinics ends up null rather than as the empty
            // list just made, so callers must check for both.
            if (nl == null) { _Clinics = null; return; }
            foreach (System.Xml.XmlNode item in nl)
            {
                AppointmentClinic ac = new AppointmentClinic();
                ac.LoadValues((System.Xml.XmlElement)item);
                this.Clinics.Add(ac);
            }
        }
        public GetAppointmentSlots(string input):base(input){}
    }
}
