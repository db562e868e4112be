namespace calvovio.library.class42.request
{
    using System;
    using System.Xml;
    using System.IO;

    /// <summary>
    /// 
    /// Class to represent a client integration request to EMIS Web, taking 
    /// in an API key, the device details, a request identifier and the specific
    /// function, and writing the corresponding XML document.
    /// 
    /// </summary>
    class Request
    {
        #region Class Properties
        
        /// <summary>
        /// The APIKey sent with the request.
        /// </summary>
        public String APIKey
        {
            get { return _APIKey; }
            set { _APIKey = value; }
        }
        
        /// <summary>
        /// The identifier of the device making the request.
        /// </summary>
        public String DeviceId
        {
            get { return _DeviceId; }
            set { _DeviceId = value; }
        }
        
        /// <summary>
        /// The version of the device making the request.
        /// </summary>
        public String DeviceVersion
        {
            get { return _DeviceVersion; }
            set { _DeviceVersion = value; }
        }
        
        /// <summary>
        /// The identifier of this request.
        /// </summary>
        public String UID
        {
            get { return _UID; }
            set { _UID = value; }
        }
        
        /// <summary>
        /// The RequestFunction instance that provides the specific function name to EMIS Web.
        /// </summary>
        public RequestFunction Function
        {
            get { return _Function; }
            set { _Function = value; }
        }
        #endregion
        #region Class Members

        private String _APIKey;
        private String _DeviceId;
        private String _DeviceVersion;
        private String _UID;
        private RequestFunction _Function;
        private XmlWriterSettings writerSettings;
        #endregion
        
        /// <summary>
        /// Constructor for the class
        /// </summary>
        public Request()
        {
            // CloseOutput is false so that closing the writer leaves the caller's stream open for
            // further use.
            writerSettings = new XmlWriterSettings
            {
                CloseOutput = false,
                OmitXmlDeclaration = true
            };
        }

        /// <summary>
        /// Serialise the request to an output stream.
        /// </summary>
        /// <param name="toStream">The stream to serialise the request to</param>
        public void Persist(Stream toStream)
        {
            // Function must be set before Persist is called; it is read here without a null check.
            XmlWriter writer = XmlWriter.Create(toStream, writerSettings);
            writer.WriteStartElement("ClientIntegrationRequest");
            writer.WriteElementString("APIKey", _APIKey);
            writer.WriteElementString("DeviceID", _DeviceId);
            writer.WriteElementString("DeviceVersion", _DeviceVersion);
            writer.WriteElementString("RequestUID", _UID);
            // The name and version come from the function itself, so each RequestFunction subclass
            // decides what is sent.
            writer.WriteElementString("Function", Function.Name);
            writer.WriteElementString("FunctionVersion", Function.Version);
            // The function writes its parameters inside this element, which is always present even
            // when it is empty.
            writer.WriteStartElement("FunctionParameters");
            Function.AddToOutput(writer);
            writer.WriteEndElement();
            writer.WriteEndElement();
            // Closing flushes the buffered XML to the stream, and the stream itself stays open.
            writer.Close();
        }
    }
}
