using System.Linq;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Serialization from xml to object
    /// </summary>
    class AbstractAddress
    {
        public AbstractAddress() { }

        private string _HouseName;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string HouseName
        {
	        get {
		        return _HouseName;
	        }
        }
        private string _HouseNumber;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string HouseNumber
        {
	        get {
		        return _HouseNumber;
	        }
        }
        private string _Road;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string Road
        {
	        get {
		        return _Road;
	        }
        }
        private string _Locality;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string Locality
        {
	        get {
		        return _Locality;
	        }
        }
        private string _Town;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string Town {
	        get {
		        return _Town;
	        }
        }
        private string _County;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string County {
	        get {
		        return _County;
	        }
        }
        private string _Postcode;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string Postcode {
	        get {
		        return _Postcode;
	        }
        }

        /// <summary>
        /// Reads each address part from a child of el. Parts that are absent come back as the
        /// default passed in, null here, so every property may be null.
        /// </summary>
        public void LoadValues(System.Xml.XmlElement el)
        {
            _HouseName = Parser.GetValue(el, "HouseName", null);
            _HouseNumber = Parser.GetValue(el, "HouseNumber", null);
            _Road = Parser.GetValue(el, "Road", null);
            _Locality = Parser.GetValue(el, "Locality", null);
            _Town = Parser.GetValue(el, "Town", null);
            _County = Parser.GetValue(el, "County", null);
            _Postcode = Parser.GetValue(el, "Postcode", null);

        }
    }
}
