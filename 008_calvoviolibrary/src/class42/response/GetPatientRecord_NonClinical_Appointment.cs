/*
 * Holds one appointment read from XML: its UID, comments and status plus the clinic, site, clinic
 * type and slot details nested under a Clinic element. LoadValues is the only writer, and the
 * getters just return what it stored.
 */
using System;
using System.Xml;

namespace calvovio.library.class42.response
{
    internal class GetPatientRecord_NonClinical_Appointment
    {
        private string _UID;
        private string _comments;
        private string _status;
        private string _clinic_username;
        private string _clinic_sitename;
        private string _clinic_clinictype;
        private string _clinic_slot_slottype;

        DateTime _clinic_slot_start;
        private int? _clinic_slot_duration;

        public GetPatientRecord_NonClinical_Appointment()
        {
        }

        public string UID
        {
            get { return _UID; }
        }

        public string comments
        {
            get { return _comments; }
        }

        public string status
        {
            get { return _status; }
        }

        public string clinic_username
        {
            get { return _clinic_username; }
        }

        public string clinic_sitename
        {
            get { return _clinic_sitename; }
        }

        public string clinic_clinictype
        {
            get { return _clinic_clinictype; }
        }

        public string clinic_slot_slottype
        {
            get { return _clinic_slot_slottype; }
        }

        public DateTime clinic_slot_start
        {
            get { return _clinic_slot_start; }
        }

        public int? clinic_slot_duration
        {
            get { return _clinic_slot_duration; }
        }

        internal void LoadValues(XmlElement el)
        {
            // The UID is read with the two-argument GetValue, unlike every other string here, and
            // GetPatientRecord_NonClinical uses it as the dictionary key.
            _UID = Parser.GetValue(el, "AppointmentUID");
            _comments = Parser.GetValue(el, "Comments", (string)null);
            _status = Parser.GetValue(el, "Status", (string)null);
            // Slash-separated paths reach into the nested Clinic and Clinic/Slot elements rather
            // than into direct children.
            _clinic_username = Parser.GetValue(el, "Clinic/UserName", (string)null);
            _clinic_sitename = Parser.GetValue(el, "Clinic/SiteName", (string)null);
            _clinic_clinictype = Parser.GetValue(el, "Clinic/ClinicType", (string)null);
            _clinic_slot_slottype = Parser.GetValue(el, "Clinic/Slot/SlotType", (string)null);
            // The slot start is a non-nullable DateTime read without a fallback argument, so it
            // has no null state.
            _clinic_slot_start = Parser.GetDateValue(el, "Clinic/Slot/DateTimeStart");
            // Duration is an int? but is read with 0 as the final argument.
            _clinic_slot_duration = Parser.GetIntegerValue(el, "Clinic/Slot/Duration", 0);
        }
    }
}
