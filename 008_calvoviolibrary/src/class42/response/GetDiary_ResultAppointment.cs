using System;
using System.Collections.Generic;
using System.Linq;

namespace calvovio.library.class42.response
{
    class GetDiary_ResultAppointment
    {
        public GetDiary_ResultAppointment() { }

        private AppointmentClinic _Clinic;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public AppointmentClinic Clinic
        {
	        get {
		        return _Clinic;
	        }
	        set {
                _Clinic = value;
	        }
        }
        private string _AppointmentUID;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string AppointmentUID
        {
	        get {
		        return _AppointmentUID;
	        }
	        set {
                _AppointmentUID = value;
	        }
        }
        private string _Status;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string Status
        {
	        get {
		        return _Status;
	        }
	        set {
                _Status = value;
	        }
        }
        private string _Flag;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string Flag
        {
	        get {
		        return _Flag;
	        }
	        set {
                _Flag = value;
	        }
        }
        private string[] _Flags;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string[] Flags
        {
	        get {
		        return _Flags;
	        }
	        set {
                _Flags = value;
	        }
        }
        private string _Comments;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string Comments
        {
	        get {
		        return _Comments;
	        }
	        set {
                _Comments = value;
	        }
        }
        public void LoadValues(System.Xml.XmlElement el)
        {
            // A missing Clinic gives null; a present one reads its slots the same way as in the
            // slots response.
            System.Xml.XmlNode clinic = Parser.GetElement(el, "Clinic");
            if (clinic == null) { Clinic = null; }
            else
            {
                Clinic = new AppointmentClinic();
                Clinic.LoadValues((System.Xml.XmlElement)clinic);
            }
            Comments = Parser.GetValue(el, "Comments", null);
            AppointmentUID = Parser.GetValue(el, "AppointmentUID", null);
            Status = Parser.GetValue(el, "Status", null);
            // Flag holds a single Flag value, while Flags below gathers every Flag child. The two
            // are kept side by side.
            Flag = Parser.GetValue(el, "Flag", null);
            System.Xml.XmlNodeList flagz = Parser.GetElements(el, "Flag");
            List<string> _Flagz = new List<string>();
            // This assumes GetElements returns a list here; the other loaders check for null
            // first, this one does not.
            foreach (System.Xml.XmlNode item in flagz)
            {
                // Empty flags are dropped, so Flags may have fewer items than there are Flag
                // elements, and is empty but never null.
                if (!string.IsNullOrEmpty(item.InnerText))
                {
                    _Flagz.Add(item.InnerText);
                }
            }
            this.Flags = _Flagz.ToArray();

        }
    }
}
