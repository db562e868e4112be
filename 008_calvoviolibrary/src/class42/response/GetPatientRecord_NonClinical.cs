/*
 * Collects the non-clinical appointments of a patient record, keyed by UID; LoadValues builds a
 * GetPatientRecord_NonClinical_Appointment for every Appointment child and lets it parse itself.
 */
using System.Collections.Generic;
using System.Xml;

namespace calvovio.library.class42.response
{
    internal class GetPatientRecord_NonClinical
    {
        Dictionary<string, GetPatientRecord_NonClinical_Appointment> _Appointments;

        public GetPatientRecord_NonClinical()
        {
            _Appointments = new Dictionary<string, GetPatientRecord_NonClinical_Appointment>();
        }

        public Dictionary<string, GetPatientRecord_NonClinical_Appointment> Appointments
        {
            get { return _Appointments; }
        }

        internal void LoadValues(XmlElement el)
        {
            // A new dictionary replaces the old one, so a reference taken earlier from
            // Appointments keeps the previous contents.
            _Appointments = new Dictionary<string, GetPatientRecord_NonClinical_Appointment>();

            foreach (XmlNode elAppointment in Parser.GetElements(el, "Appointment"))
            {
                GetPatientRecord_NonClinical_Appointment appointment = new GetPatientRecord_NonClinical_Appointment();
                appointment.LoadValues((XmlElement)elAppointment);
                // Dictionary.Add throws on a repeated or null UID, so two appointments sharing an
                // AppointmentUID abort loading.
                _Appointments.Add(appointment.UID, appointment);
            }
        }
    }
}
