namespace calvovio.library.class42.request
{
    using System;
    using System.Xml;
    
    /// <summary>
    /// 
    /// Class to represent an entry in a clinical event, for an UpdatePatientRecord EMIS WEB request.
    /// 
    /// </summary>
    abstract class UpdatePatientRecord_ClinicalEventEntryAbstract
    {
        /// <summary>
        /// This is the element name the parent event uses to wrap this entry's output.
        /// </summary>
        public abstract String EventType
        {
            get;
        }

        /// <summary>
        /// This is called inside an element the caller has already opened, so implementations write
        /// only child content.
        /// </summary>
        public abstract void AddToOutput(XmlWriter writer);
    }
}
