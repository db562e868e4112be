/*
 * Builds one diary result from its XML element: an optional patient identity, optional
 * demographics, and lists of appointments and visits. Each child object is created only when its
 * lookup returns something, and then it fills itself through its own LoadValues. This class does
 * no parsing of its own beyond deciding which children exist.
 */
using System.Collections.Generic;
using System.Linq;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Deserialize xml to specific object for get diary response
    /// </summary>
    class GetDiary_Result
    {
        public GetDiary_Result() { }

        private PatientIdentity _Identity;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public PatientIdentity Identity
        {
	        get {
		        return _Identity;
	        }
	        set {
                _Identity = value;
	        }
        }
        private GetDiary_ResultDemographics _Demographics;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public GetDiary_ResultDemographics Demographics
        {
	        get {
		        return _Demographics;
	        }
	        set {
                _Demographics = value;
	        }
        }
        private List<GetDiary_ResultAppointment> _Appointments;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public List<GetDiary_ResultAppointment> Appointments
        {
	        get {
		        return _Appointments;
	        }
	        set {
                _Appointments = value;
	        }
        }

        private List<Visit> _Visits;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public List<Visit> Visits
        {
	        get {
		        return _Visits;
	        }
	        set {
                _Visits = value;
	        }
        }
        public void LoadValues(System.Xml.XmlElement el)
        {
            // When this lookup returns null, Identity stays null and the remaining sections are
            // still read.
            System.Xml.XmlNode identity = Parser.GetElement(el, "Identity");
            if (identity == null) { Identity = null; }
            else
            {
                Identity = new PatientIdentity();
                Identity.LoadValues((System.Xml.XmlElement)identity);
            }

            System.Xml.XmlNode demographics = Parser.GetElement(el, "Demographics");
            if (demographics == null) { Demographics = null; }
            else
            {
                Demographics = new GetDiary_ResultDemographics();
                Demographics.LoadValues((System.Xml.XmlElement)demographics);
            }

            // A null node list gives a null Appointments list, not an empty one, and the method
            // still goes on to read visits.
            System.Xml.XmlNodeList appointments = Parser.GetElements(el, "Appointment");
            if (appointments == null) { Appointments = null; }
            else
            {
                // Entries are appended in the order the node list yields them, one
                // GetDiary_ResultAppointment per matched node.
                Appointments = new List<GetDiary_ResultAppointment>();
                foreach (System.Xml.XmlNode item in appointments)
			    {
                    GetDiary_ResultAppointment a = new GetDiary_ResultAppointment();
                    a.LoadValues((System.Xml.XmlElement)item);
                    this.Appointments.Add(a);
                }
            }
            System.Xml.XmlNodeList visits = Parser.GetElements(el, "Visit");
            // Unlike the earlier blocks, this one returns early. That is harmless only because
            // visits are the last section read, so any new section must be loaded above this
            // point.
            if (visits == null) { Visits = null; return; }
            Visits = new List<Visit>();
            foreach (System.Xml.XmlNode item in visits)
            {
                Visit v = new Visit();
                v.LoadValues((System.Xml.XmlElement)item);
                this.Visits.Add(v);
            }
        }
    }
}
