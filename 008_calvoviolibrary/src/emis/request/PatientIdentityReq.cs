namespace calvovio.library.class42.request
{
    using System;
    using System.Xml;
    
    /// <summary>
    /// 
    /// Class to represent a patient id supplied in an EMIS Web request to be matched,
    /// either as an NHS number or as a PseudoNumber.
    /// 
    /// </summary>
    class PatientIdentityReq
    {
        #region Class Constants

        /// <summary>
        /// This prefix marks a Pseudo Number in the single-string form that Matching accepts.
        /// </summary>
        private const String PseudoNumberPrefix = "PN-";
        #endregion
        #region Class Properties

        public String NHSNumber
        {
            get { return _NHSNumber; }
        }

        public String PseudoNumber
        {
            get { return _PseudoNumber; }
        }
        #endregion
        #region Class Members

        private String _NHSNumber;
        private String _PseudoNumber;
        #endregion

        /// <summary>
        /// Constructor for the class.
        /// </summary>
        public PatientIdentityReq()
        {
            //do nothing
        }

        /// <summary>
        /// Add the identity to the output as a series of XML element and attribute instructions.
        /// </summary>
        /// <param name="writer"></param>
        public void AddToOutput(XmlWriter writer) 
        {
            if (NHSNumber != null)
            {
                writer.WriteElementString("NHSNumber", NHSNumber);
            }
            // Only one of the two fields is ever set by Matching, so exactly one identity element
            // is written.
            if (PseudoNumber != null) 
            {
                writer.WriteElementString("PseudoNumber", PseudoNumber);
            }
        }

        /// <summary>
        /// Create a PatientIdentityReq which will match a patient using a single string 
        /// as an identifier.
        /// 
        /// A string starting with 'PN-' is taken as a Pseudo Number (the prefix is removed),
        /// anything else is taken as an NHS number.
        /// </summary>
        public static PatientIdentityReq Matching(String value)
        {
            // This throws for an empty string as well as for null.
            if (String.IsNullOrEmpty(value))
            {
                throw new ArgumentNullException("value");
            }

            PatientIdentityReq result;
            // The prefix test is case-sensitive, so "pn-" is treated as an NHS number.
            if (value.StartsWith(PatientIdentityReq.PseudoNumberPrefix))
            {
                result = new PatientIdentityReq()
                {
                    _PseudoNumber = value.Substring(PatientIdentityReq.PseudoNumberPrefix.Length)
                };
            } else
            {
                result = new PatientIdentityReq()
                {
                    _NHSNumber = value
                };
            }

            return result;
        }   
    }
}
