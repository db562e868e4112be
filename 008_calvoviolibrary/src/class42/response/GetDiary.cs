/*
 * Reads each Result element of a diary response into a GetDiary_Result, which in turn loads
 * identity, demographics, appointments and visits. Loading runs inside the base constructor's
 * parse step.
 */
using System.Collections.Generic;
using System.Linq;

namespace calvovio.library.class42.response
{
    class GetDiary : AbstractResponse
    {
        private List<GetDiary_Result> _Results;
        /// <summary>
        /// Gets/sets a member used in serializing to/from xml
        /// </summary>
        public List<GetDiary_Result> Results
        {
	        get {
		        return _Results;
	        }
	        set {
                _Results = value;
	        }
        }
        protected override void LoadValues(System.Xml.XmlElement el)
        {
            _Results = new List<GetDiary_Result>();

            System.Xml.XmlNodeList nl = Parser.GetElements(el, "Result");
            // A null node list leaves Results null instead of empty, so callers must handle both
            // cases.
            if (nl == null) { _Results = null; return; }
            foreach (System.Xml.XmlNode item in nl)
            {
                GetDiary_Result r = new GetDiary_Result();
                r.LoadValues((System.Xml.XmlElement)item);
                this.Results.Add(r);
            }
        }
        public GetDiary(string input): base(input)
        {

        }
    }
}
