using System.Linq;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Partial implementation of AbstractResponse to provide a class to cater for the error version of a response
    /// </summary>
    class Error : AbstractResponse
    {
        private string _ErrorMessage;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public string ErrorMessage
        {
	        get {
		        return _ErrorMessage;
	        }
	        set {
                _ErrorMessage = value;
	        }
        }
        private bool _PermanentError;
        /// <summary>
        /// Gets/sets a member that indicates if the attempted operation can be repeatedly attempted with success
        /// </summary>
        public bool PermanentError
        {
	        get {
		        return _PermanentError;
	        }
	        set {
                _PermanentError = value;
	        }
        }

        /// <summary>
        /// ErrorMessage and PermanentError are read with the Parser overloads that take no default,
        /// so how a missing element is handled rests on those overloads.
        /// </summary>
        protected override void LoadValues(System.Xml.XmlElement el)
        {
            ErrorMessage = Parser.GetValue(el, "ErrorMessage");
            PermanentError = Parser.GetBooleanValue(el, "PermanentError");
        }
        public Error(string input):base(input)
        {
        }
    }
}
