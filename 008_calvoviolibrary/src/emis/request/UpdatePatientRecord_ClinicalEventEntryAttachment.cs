/*
 * Describes a file attachment entry inside a clinical event. The event writes an element named by
 * EventType and calls AddToOutput to fill it with the document path and comments.
 */
namespace calvovio.library.class42.request
{
    using System;
    using System.Xml;
    
    /// <summary>
    /// 
    /// Class to represent a file attachment as one of the clinical entries for 
    /// an UpdatePatientRecord EMIS WEB request.
    /// 
    /// </summary>
    class UpdatePatientRecord_ClinicalEventEntryAttachment : UpdatePatientRecord_ClinicalEventEntryAbstract
    {
        #region Class Properties

        public String DocumentPath
        {
            get { return _DocumentPath; }
            set { _DocumentPath = value; }
        }

        public String Comments
        {
            get { return _Comments; }
            set { _Comments = value; }
        }
        #endregion
        #region Class Members

        private String _DocumentPath;
        private String _Comments;
        #endregion

        /// <summary>
        /// The parent event uses this as the element name, so entries of this type appear as
        /// Attachment elements.
        /// </summary>
        public override String EventType
        {
            get
            {
                return "Attachment";
            }
        }

        public override void AddToOutput(XmlWriter writer)
        {
            // Both elements are written every time, whether or not DocumentPath or Comments has
            // been set.
            writer.WriteElementString("DocumentPath", DocumentPath);
            writer.WriteElementString("Comments", Comments);
        }
    }
}
