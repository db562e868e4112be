/*
 * Holds the identifiers for one patient (NHS number, pseudo number and strategic reporting
 * identifier), either loaded from XML or set directly, and derives a single Value key from them.
 */
using System;
using System.Xml;

namespace calvovio.library.class42.response
{
    internal class PatientIdentity
    {
        const string PseudoNumberPrefix = "PN-";
        private string _NHSNumber;
        private string _PseudoNumber;
        private string _StrategicReportingIdentifier;

        public PatientIdentity()
        {
        }

        public string NHSNumber
        {
            get { return _NHSNumber; }
            set { _NHSNumber = value; }
        }

        public string PseudoNumber
        {
            get { return _PseudoNumber; }
            set { _PseudoNumber = value; }
        }

        public string StrategicReportingIdentifier
        {
            get { return _StrategicReportingIdentifier; }
            set { _StrategicReportingIdentifier = value; }
        }

        public string Value
        {
            get
            {
                string value;
                
                // A non-empty NHSNumber wins. Otherwise PseudoNumber gets the PN- prefix, so a
                // PseudoNumber of 12345 gives PN-12345. Empty strings count as absent, and with
                // neither number set Value throws. StrategicReportingIdentifier never takes part.
                if (!string.IsNullOrEmpty(NHSNumber))
                    value = NHSNumber;
                else if (!string.IsNullOrEmpty(PseudoNumber))
                    value = PseudoNumberPrefix + PseudoNumber;
                else
                    throw new Exception("Neither a NHS number nor a pseudo number");
                return value;
            }
        }

        internal void LoadValues(XmlElement el)
        {
            // LoadValues goes through the setters, so it overwrites any values assigned before the
            // call.
            NHSNumber = Parser.GetValue(el, "NHSNumber", (string)null);
            PseudoNumber = Parser.GetValue(el, "PseudoNumber", (string)null);
            StrategicReportingIdentifier = Parser.GetValue(el, "StrategicReportingIdentifier", (string)null);
        }
    }
}
