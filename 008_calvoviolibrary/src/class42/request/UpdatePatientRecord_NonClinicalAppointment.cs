namespace calvovio.library.class42.request
{
    /// <summary>
    /// Custom serialization object for an appointment non clinical component of the Update Patient Record function
    /// </summary>
    class UpdatePatientRecord_NonClinicalAppointment
    {
        public UpdatePatientRecord_NonClinicalAppointment() { }

        private string _UserName;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string UserName
        {
	        get {
		        return _UserName;
	        }
	        set {
                _UserName = value;
	        }
        }
        private string _SiteName;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string SiteName
        {
	        get {
		        return _SiteName;
	        }
	        set {
                _SiteName = value;
	        }
        }
        private string _ClinicType;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string ClinicType
        {
	        get {
		        return _ClinicType;
	        }
	        set {
                _ClinicType = value;
	        }
        }
        private string _SlotType;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string SlotType
        {
	        get {
		        return _SlotType;
	        }
	        set {
                _SlotType = value;
	        }
        }
        private string _DateTimeStart;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string DateTimeStart
        {
	        get {
		        return _DateTimeStart;
	        }
	        set {
                _DateTimeStart = value;
	        }
        }
        private string _Duration;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string Duration
        {
	        get {
		        return _Duration;
	        }
	        set {
                _Duration = value;
	        }
        }
        private string _AppointmentUID;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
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
        /// Gets/sets a member used in serializing to xml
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
        /// <summary>
        /// Writes one Appointment element. Its content depends on which fields are set, so the same
        /// class serves both for booking a slot and for changing the status of an existing
        /// appointment.
        /// </summary>
        public void AddToOutput(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement("Appointment");
            // ClinicType alone decides whether the Clinic block is written. Once it is written,
            // UserName, SiteName and the Slot fields are emitted even if they are null, as empty
            // elements.
            if (ClinicType != null)
            {
                writer.WriteStartElement("Clinic");
                writer.WriteElementString("UserName", UserName);
                writer.WriteElementString("SiteName", SiteName);
                writer.WriteElementString("ClinicType", ClinicType);

                writer.WriteStartElement("Slot");
                writer.WriteElementString("SlotType", SlotType);
                writer.WriteElementString("DateTimeStart", DateTimeStart);
                writer.WriteElementString("Duration", Duration);
                writer.WriteEndElement();

                writer.WriteEndElement();
            }
            // Status alone decides whether AppointmentUID and Status are written. With both
            // ClinicType and Status null, the Appointment element is left empty.
            if (Status != null)
            {
                writer.WriteElementString("AppointmentUID", AppointmentUID);
                writer.WriteElementString("Status", Status);
            }
            writer.WriteEndElement();
        }
    }
}
