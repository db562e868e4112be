namespace calvovio.library.class42.request
{
    using System.Collections.Generic;
    using System.Xml;

    /// <summary>
    /// 
    /// Class to represent the creation of new clinical events and entries for a specific patient,
    /// for an UpdatePatientRecord EMIS WEB request.
    /// 
    /// </summary>
    class UpdatePatientRecord_Clinical
    {
        #region Class Properties

        public List<UpdatePatientRecord_ClinicalEvent> Events
        {
            get { return _Events; }
        }
        #endregion
        #region Class Members

        private List<UpdatePatientRecord_ClinicalEvent> _Events;
        #endregion
        
        /// <summary>
        /// Constructor for the class.
        /// </summary>
        public UpdatePatientRecord_Clinical()
        {
            _Events = new List<UpdatePatientRecord_ClinicalEvent>();
        }

        /// <summary>
        /// Add the clinical component to the output as a series of XML element and attribute instructions.
        /// </summary>
        /// <param name="writer"></param>
        public void AddToOutput(XmlWriter writer) 
        {
            // The Clinical wrapper is written even when there are no events.
            writer.WriteStartElement("Clinical");
            foreach (UpdatePatientRecord_ClinicalEvent currentEventRecord in this.Events)
            {
                // The caller writes each Event element, and the event fills in its attributes and
                // entries.
                writer.WriteStartElement("Event");
                currentEventRecord.AddToOutput(writer);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }
    }
}
