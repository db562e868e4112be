/*
 * Holds one visit (its time, duration, comments and user name), with public setters and a
 * LoadValues that fills all four from child elements.
 */
using System;
using System.Xml;

namespace calvovio.library.class42.response
{
    internal class Visit
    {
        private DateTime? _DateTime;
        private string _Duration;
        private string _Comments;
        private string _UserName;

        public Visit()
        {
        }

        public DateTime? DateTime
        {
            get { return _DateTime; }
            set { _DateTime = value; }
        }

        public string Duration
        {
            get{ return _Duration; }
            set{ _Duration = value; }
        }

        public string Comments
        {
            get { return _Comments; }
            set { _Comments = value; }
        }

        public string UserName
        {
            get { return _UserName; }
            set { _UserName = value; }
        }

        internal void LoadValues(XmlElement el)
        {
            // System.DateTime is spelled out because inside this class DateTime names the
            // DateTime? property, which has no MinValue.
            _DateTime = Parser.GetDateValue(el, "DateTime", System.DateTime.MinValue);
            // Duration is kept as text, not as a number or TimeSpan.
            _Duration = Parser.GetValue(el, "Duration", (string)null);
            _Comments = Parser.GetValue(el, "Comments", (string)null);
            _UserName = Parser.GetValue(el, "UserName", (string)null);
        }
    }
}
