using System;
using System.Linq;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Abstract class for generic serialization from xml to specific objects
    /// </summary>
    abstract class AbstractResponse
    {
        private string _DeviceId;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string DeviceId
        {
	        get {
		        return _DeviceId;
	        }
	        set {
                _DeviceId = value;
	        }
        }
        private string _RequestUID;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string RequestUID
        {
	        get {
		        return _RequestUID;
	        }
	        set {
                _RequestUID = value;
	        }
        }
        private string _Function;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string Function
        {
	        get {
		        return _Function;
	        }
	        set {
                _Function = value;
	        }
        }
        private string _FunctionVersion;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string FunctionVersion
        {
	        get {
		        return _FunctionVersion;
	        }
	        set {
                _FunctionVersion = value;
	        }
        }
        private string _UID;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string UID
        {
	        get {
		        return _UID;
	        }
	        set {
                _UID = value;
	        }
        }
        /// <summary>
        /// Hook for each subclass to read its own fields. It is called from Parse with the Response
        /// element, while the base constructor is still running, so subclass field initialisers
        /// have run but subclass constructor bodies have not.
        /// </summary>
        virtual protected void LoadValues(System.Xml.XmlElement el)
        {
        }
        /// <summary>
        /// Header fields are read before the Response element is checked, so a document with no
        /// Response still fails after they have been set. Only DeviceID gets an explicit null
        /// default; the other header fields use the Parser overload with no default.
        /// </summary>
        protected void Parse(string input)
        {
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            doc.LoadXml(input);
            System.Xml.XmlElement root = doc.DocumentElement;
            // Only documents whose root element is ClientIntegrationResponse are accepted; any
            // other root throws InvalidDataException.
            if (root.Name != "ClientIntegrationResponse")
            {
                throw new System.IO.InvalidDataException("Not a ClientIntegrationResponse");
            }
            DeviceId = Parser.GetValue(root, "DeviceID", null);
            RequestUID = Parser.GetValue(root, "RequestUID");
            Function = Parser.GetValue(root, "Function");
            FunctionVersion = Parser.GetValue(root, "FunctionVersion");
            UID = Parser.GetValue(root, "ResponseUID");
            System.Xml.XmlNode response = root.SelectSingleNode("Response");
            if (response == null)
            {
                throw new System.IO.InvalidDataException("missing Response element");
            }
            this.LoadValues((System.Xml.XmlElement)response);
        }
        public AbstractResponse(string input)
        {
            // An empty string is rejected with the same ArgumentNullException as null.
            if (string.IsNullOrEmpty(input)) { throw new ArgumentNullException("input"); }
            this.Parse(input);
        }
    }
}
