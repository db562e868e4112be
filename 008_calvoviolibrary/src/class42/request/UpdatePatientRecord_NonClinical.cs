namespace calvovio.library.class42.request
{
    /// <summary>
    /// Class providing custom serialization and members
    /// </summary>
    class UpdatePatientRecord_NonClinical
    {
        public UpdatePatientRecord_NonClinical() { }

        private UpdatePatientRecord_NonClinicalAppointment _Appointment;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public UpdatePatientRecord_NonClinicalAppointment Appointment
        {
	        get {
		        return _Appointment;
	        }
	        set {
                _Appointment = value;
	        }
        }
        /// <summary>
        /// The NonClinical element is always written. With no Appointment set it is written empty.
        /// </summary>
        public void AddToOutput(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement("NonClinical");
            if (Appointment != null) { Appointment.AddToOutput(writer); }
            writer.WriteEndElement();
        }
    }
}
