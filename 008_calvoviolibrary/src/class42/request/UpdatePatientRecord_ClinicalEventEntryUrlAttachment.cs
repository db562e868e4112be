namespace calvovio.library.class42.request
{
    /// <summary>
    /// Represents a clinical event that is a URL attachment along with exposing abstract member implementations for serializing to xml
    /// </summary>
    class UpdatePatientRecord_ClinicalEventEntryUrlAttachment : UpdatePatientRecord_ClinicalEventEntryAbstract
    {
        public UpdatePatientRecord_ClinicalEventEntryUrlAttachment() { }
        public override string EventType
        {
	        get {
		        return "Attachment";
	        }
        }

        private string _Url;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string Url
        {
	        get {
		        return _Url;
	        }
	        set {
                _Url = value;
	        }
        }
        private string _Comments;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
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
        /// <summary>
        /// Url and Comments are both always written, in that order. A null value gives an empty
        /// element rather than dropping it.
        /// </summary>
        public override void AddToOutput(System.Xml.XmlWriter writer)
        {
            writer.WriteElementString("Url", Url);
            writer.WriteElementString("Comments", Comments);
        }
    }
}
