/*
 * Parses a patient search response into a list of PatientSearch_Result, one per Result child, and
 * each result parses its own element.
 */
using System.Collections.Generic;
using System.Xml;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Summary description for PatientSearch.
    /// </summary>
    internal class PatientSearch : AbstractResponse
    {
        private List<PatientSearch_Result> _Result;

        public List<PatientSearch_Result> Result
        {
            get { return _Result; }
        }

        protected override void LoadValues(XmlElement el)
        {
            // The list is created only here, so Result is null until LoadValues has run, and each
            // call starts a new list.
            _Result = new List<PatientSearch_Result>();
            foreach (XmlNode elResult in Parser.GetElements(el, "Result"))
            {
                PatientSearch_Result r = new PatientSearch_Result();
                r.LoadValues((XmlElement)elResult);
                Result.Add(r);
            }
        }

        public PatientSearch(string input) :
            base(input)
        {
        }
    }
}
