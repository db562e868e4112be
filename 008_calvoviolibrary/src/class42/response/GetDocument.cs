using System.Xml;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Information about a document retrieved from the GetDocument method
    /// </summary>
    internal class GetDocument : AbstractResponse
    {
        private string _DocumentFile;
        private string _RecordState;

        /// <summary>
        /// Base64 encoded document
        /// </summary>
        public string DocumentFile
        {
            get { return _DocumentFile; }
        }

        /// <summary>
        /// The record state of the document. This can be 'Active', 'Inactive' or 'Deleted'
        /// </summary>
        public string RecordState
        {
            get { return _RecordState; }
        }

        /// <summary>
        /// Uses the GetValue overload without a default, unlike the other parsers, so the outcome
        /// when an element is missing depends on that overload.
        /// </summary>
        protected override void LoadValues(System.Xml.XmlElement el)
        {
            _DocumentFile = Parser.GetValue(el, "DocumentFile");
            _RecordState = Parser.GetValue(el, "RecordState");
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="input">XML response data</param>
        public GetDocument(string input) : base(input)
        {
        }
    }
}
