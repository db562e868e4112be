namespace calvovio.library.class42.request
{
    /// <summary>
    /// Represents a free text clinical event along with exposing abstract member implementations for serializing to xml
    /// </summary>
    class UpdatePatientRecord_ClinicalEventEntryFreeText : UpdatePatientRecord_ClinicalEventEntryAbstract
    {
        public UpdatePatientRecord_ClinicalEventEntryFreeText() { }
        public override string EventType
        {
	        get {
		        return "Narrative";
	        }
        }

        private string _Line;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string Line
        {
            get
            {
                return _Line;
            }
            set
            {
                _Line = value;
            }
        }
        /// <summary>
        /// A narrative entry is always a single Line element. A null Line gives an empty element,
        /// not a missing one.
        /// </summary>
        public override void AddToOutput(System.Xml.XmlWriter writer)
        {
            writer.WriteElementString("Line", Line);
        }
    }
}
