using System.Linq;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Deserialize xml of a current activity response
    /// </summary>
    class GetCurrentActivity : AbstractResponse
    {
        private PatientIdentity _Identity;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public PatientIdentity Identity
        {
	        get {
		        return _Identity;
	        }
	        set {
                _Identity = value;
	        }
        }
        protected override void LoadValues(System.Xml.XmlElement el)
        {
            // With no Identity element, Identity is null and nothing else is read.
            System.Xml.XmlNode identity = Parser.GetElement(el, "Identity", null);
            if (identity == null) { Identity = null; return; }
            this.Identity = new PatientIdentity();
            this.Identity.LoadValues((System.Xml.XmlElement)identity);
        }
        public GetCurrentActivity(string input):base(input){}
    }
}
