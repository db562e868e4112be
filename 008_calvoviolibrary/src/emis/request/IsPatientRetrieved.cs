namespace calvovio.library.class42.request
{
    using System;
    using System.Xml;
    
    /// <summary>
    /// 
    /// Class to provide a [IsPatientRetrieved] request to EMIS Web.
    /// 
    /// </summary>
    class IsPatientRetrieved: RequestFunction
    {
        #region RequestFunction Implementation
        public override String Name
        {
            get
            {
                return "IsPatientRetrieved";
            }
        }

        public override String Version
        {
            get
            {
                return "1.0";
            }
        }

        /// <summary>
        /// The element for this function always holds no parameters.
        /// </summary>
        public override void AddToOutput(XmlWriter writer)
        {
            //nothing to add for this function, no additional parameters required.
        }
        #endregion
    }
}
