namespace calvovio.library.class42.request
{
    /// <summary>
    /// Represents a clinical code clinical event along with exposing abstract member implementations for serializing to xml
    /// </summary>
    class UpdatePatientRecord_ClinicalEventEntryClinicalCode : UpdatePatientRecord_ClinicalEventEntryAbstract
    {
        public UpdatePatientRecord_ClinicalEventEntryClinicalCode() { }
        public override string EventType
        {
	        get {
		        return "ClinicalCode";
	        }
        }

        private string _Scheme;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string Scheme
        {
	        get {
		        return _Scheme;
	        }
	        set {
                _Scheme = value;
	        }
        }
        private string _Code;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string Code {
	        get {
		        return _Code;
	        }
	        set {
                _Code = value;
	        }
        }
        private string _Term;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string Term
        {
	        get {
		        return _Term;
	        }
	        set {
                _Term = value;
	        }
        }
        private string _Value;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string Value
        {
	        get {
		        return _Value;
	        }
	        set {
                _Value = value;
	        }
        }
        private string _Units;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string Units
        {
	        get {
		        return _Units;
	        }
	        set {
                _Units = value;
	        }
        }
        private string _Comparator;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string Comparator
        {
	        get {
		        return _Comparator;
	        }
	        set {
                _Comparator = value;
	        }
        }

        private string _FreeText;
        /// <summary>
        /// Gets/sets a member used in serializing to xml
        /// </summary>
        public string FreeText
        {
            get
            {
                return _FreeText;
            }
            set
            {
                _FreeText = value;
            }
        }
        /// <summary>
        /// Writes a Code element holding Scheme, Code and, when present, Term as attributes, then
        /// adds Value, Units, Comparator and FreeText as sibling elements after the Code element
        /// closes. Scheme and Code are always written, even when empty.
        /// </summary>
        public override void AddToOutput(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement("Code");
            writer.WriteAttributeString("Scheme", Scheme);
            writer.WriteAttributeString("Code", Code);
            // Term is left out entirely when it is null or empty, rather than written as an empty
            // attribute.
            if (!string.IsNullOrEmpty(Term))
            {
                writer.WriteAttributeString("Term", Term);
            }
            writer.WriteEndElement();
            // These optional parts are written only when non-empty, and in this fixed order:
            // Value, Units, Comparator, FreeText.
            if(!string.IsNullOrEmpty(Value)) { writer.WriteElementString("Value", Value); }
            if (!string.IsNullOrEmpty(Units)) { writer.WriteElementString("Units", Units); }
            if (!string.IsNullOrEmpty(Comparator)) { writer.WriteElementString("Comparator", Comparator); }
            if (!string.IsNullOrEmpty(FreeText)) { writer.WriteElementString("FreeText", FreeText); }
        }
    }
}
