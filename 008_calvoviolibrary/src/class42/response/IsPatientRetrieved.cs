/*
 * Parses a response carrying a single boolean, exposed as cp and read from the IsPatientRetrieved
 * element by the LoadValues override; the constructor hands the raw input to AbstractResponse.
 */
using System.Xml;

namespace calvovio.library.class42.response
{
    internal class IsPatientRetrieved : AbstractResponse
    {
        private bool _IsPatientRetrieved;

        public bool cp
        {
            get { return _IsPatientRetrieved; }
            set { _IsPatientRetrieved = value; }
        }


        protected override void LoadValues(XmlElement el)
        {
            cp = Parser.GetBooleanValue(el, "IsPatientRetrieved");
        }

        public IsPatientRetrieved(string input) :
            base(input)
        {
        }
    }
}
