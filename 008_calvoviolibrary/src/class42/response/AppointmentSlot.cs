using System;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Serialization from xml of slot element of get appointments response
    /// </summary>
    class AppointmentSlot
    {
        public AppointmentSlot() { }

        private string _SlotType;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string SlotType
        {
	        get {
		        return _SlotType;
	        }
        }
        private string _DateTimeStart;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string DateTimeStart
        {
	        get {
		        return _DateTimeStart;
	        }
        }
        private string _Duration;
        /// <summary>
        /// Gets a member used in serializing from xml
        /// </summary>
        public string Duration
        {
	        get {
		        return _Duration;
	        }
        }
        public void LoadValues(System.Xml.XmlElement el)
        {
            _SlotType = Parser.GetValue(el, "SlotType", null);
            // DateTimeStart is parsed with the VB conversion, which follows the current culture,
            // and is then turned back into a string in that culture. SpecifyKind only labels the
            // value as local time and does not shift it. A missing value leaves DateTimeStart null.
            var dateTimeStart = Parser.GetValue(el, "DateTimeStart", null);
            _DateTimeStart = dateTimeStart == null ? null : Conversions.ToString(DateTime.SpecifyKind(Conversions.ToDate(dateTimeStart), DateTimeKind.Local));
            _Duration = Parser.GetValue(el, "Duration", null);
        }
    }
}
