/*
 * Supplies the search parameters for a patient lookup. Request.Persist writes Name and Version,
 * opens FunctionParameters, and then calls AddToOutput, which adds one element per supplied search
 * field. Null or empty fields are left out entirely, so any mix of fields can be sent.
 */
namespace calvovio.library.class42.request
{
    using System;
    using System.Xml;
    
    /// <summary>
    /// 
    /// Class to provide a [PatientSearch] request to EMIS Web, searching on any of the
    /// supplied patient details.
    /// 
    /// </summary>
    class PatientSearch : RequestFunction
    {
        #region Class Properties

        /// <summary>
        /// Null leaves date of birth out of the search.
        /// </summary>
        public DateTime? DateOfBirth
        {
            get { return _DateOfBirth; }
            set { _DateOfBirth = value; }
        }

        public String PostCode
        {
            get { return _PostCode; }
            set { _PostCode = value; }
        }

        public String FirstName
        {
            get { return _FirstName; }
            set { _FirstName = value; }
        }

        public String Surname
        {
            get { return _Surname; }
            set { _Surname = value; }
        }

        public String Telephone
        {
            get { return _Telephone; }
            set { _Telephone = value; }
        }

        public String Gender
        {
            get { return _Gender; }
            set { _Gender = value; }
        }
        #endregion
        #region Class Members

        private DateTime? _DateOfBirth;
        private String _PostCode;
        private String _FirstName;
        private String _Surname;
        private String _Telephone;
        private String _Gender;
        #endregion
        #region RequestFunction Implementation

        /// <summary>
        /// Request.Persist writes this into the Function element.
        /// </summary>
        public override String Name
        {
            get
            {
                return "PatientSearch";
            }
        }

        public override String Version
        {
            get
            { 
                return "1.0";
            }
        }

        public override void AddToOutput(XmlWriter writer)
        {
            if (DateOfBirth.HasValue)
            {
                // The date text comes from Parser.FormatDateAsTPPString, unlike the filter's fixed
                // yyyy-MM-dd format.
                writer.WriteElementString("DateOfBirth", Parser.FormatDateAsTPPString(DateOfBirth.Value));
            }
            // An empty string is treated like null here. Setting PostCode to "" therefore writes
            // no PostCode element rather than an empty one.
            if (!String.IsNullOrEmpty(PostCode))
            {
                writer.WriteElementString("PostCode", PostCode);
            }
            if (!String.IsNullOrEmpty(FirstName))
            {
                writer.WriteElementString("FirstName", FirstName);
            }
            if (!String.IsNullOrEmpty(Surname))
            {
                writer.WriteElementString("Surname", Surname);
            }
            if (!String.IsNullOrEmpty(Telephone))
            {
                writer.WriteElementString("Telephone", Telephone);
            }
            if (!String.IsNullOrEmpty(Gender))
            {
                writer.WriteElementString("Gender", Gender);
            }
        }
        #endregion
    }
}
