namespace calvovio.library.class42.request
{
    using System;
    using System.Collections.Generic;
    using System.Xml;
    
    /// <summary>
    /// 
    /// Class to represent the creation of new clinical events for a specific patient,
    /// for an UpdatePatientRecord EMIS WEB request.
    /// 
    /// </summary>
    class UpdatePatientRecord_ClinicalEvent
    {
        #region Class Properties

        public String EventType
        {
            get { return _EventType; }
        }

        public DateTime? OnThe
        {
            get { return _OnThe; }
            set { _OnThe = value; }
        }

        public String UserName
        {
            get { return _UserName; }
            set { _UserName = value; }
        }

        public List<UpdatePatientRecord_ClinicalEventEntryAbstract> Entries
        {
            get { return _Entries; }
        }
        #endregion
        #region Class Members

        private String _EventType;
        private DateTime? _OnThe;
        private String _UserName;
        private List<UpdatePatientRecord_ClinicalEventEntryAbstract> _Entries;
        #endregion
        
        /// <summary>
        /// Constructor for the class.
        /// </summary>
        public UpdatePatientRecord_ClinicalEvent()
        {
            _Entries = new List<UpdatePatientRecord_ClinicalEventEntryAbstract>();
        }

        /// <summary>
        /// Add the clinical event to the output as a series of XML element and attribute instructions.
        /// </summary>
        /// <param name="writer"></param>
        public void AddToOutput(XmlWriter writer) 
        {
            // Attributes must be written before any child element, so the entries come after them.
            if (!String.IsNullOrEmpty(this.UserName))
            {
                writer.WriteAttributeString("UserName", this.UserName);
            }
            if (this.OnThe.HasValue)
            {
                // OnThe includes the time, formatted by Parser; when it is unset, no DateTime
                // attribute is written.
                writer.WriteAttributeString("DateTime", Parser.FormatDateTimeAsTPPString(this.OnThe.Value));
            }
            foreach (UpdatePatientRecord_ClinicalEventEntryAbstract entry in this.Entries)
            {
                // The element name comes from each entry's EventType, for example "Attachment".
                writer.WriteStartElement(entry.EventType);
                entry.AddToOutput(writer);
                writer.WriteEndElement();
            }
        }
    }
}
