/*
 * Reads typed values out of XML elements by XPath and formats dates for outgoing requests. Every
 * getter runs SelectSingleNode on the given element and then parses the matched node's InnerText.
 * Each getter comes in two forms: one returns a supplied default when the path matches nothing,
 * and the other throws. Parse failures raise InvalidDataException naming the path. Reading and
 * writing share the format constants, so a value written by FormatDateTimeAsTPPString reads back
 * through GetDateValue.
 */
using System;
using System.Xml;
using System.Globalization;
using System.IO;

namespace calvovio.library.class42
{
    public class Parser
    {
        // This is the format used by TPP, i.e. ISO 8601 without milliseconds.
        private const string DateAndTimeFormatString = "yyyy-MM-ddTHH:mm:ss";
        private const string DateFormatString = "yyyy-MM-dd";

        /// <summary>
        /// TryParseExact accepts a string that matches any one entry, so a date-only string also
        /// parses, giving midnight of that day.
        /// </summary>
        private static string[] DateFormatStrings = new string[] { DateAndTimeFormatString, DateFormatString };

        /// <summary>
        /// A missing node returns defaultValue, but an empty element yields "" rather than null and
        /// so throws, unlike GetIntegerValue. bool.TryParse accepts only true or false, ignoring
        /// case, so "True" gives true and "1" or "yes" throws.
        /// </summary>
        public static bool GetBooleanValue(XmlElement el, string path, bool defaultValue)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty (path))
                throw new ArgumentNullException("path");
            string stringValue = GetValue(el, path, null);
            if (stringValue == null) return defaultValue;
            bool temp;
            if (!bool.TryParse (stringValue, out temp))
                throw new InvalidDataException("Invalid value for " + path);
            return temp;
        }

        public static bool GetBooleanValue(XmlElement el, string path)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty (path))
                throw new ArgumentNullException("path");
            var val = GetValue (el, path);
            bool temp;
            if (!bool.TryParse (val, out temp))
                throw new InvalidDataException("Invalid value for " + path);
            return temp;
        }

        /// <summary>
        /// Writes the date part only, so any time of day is dropped and the result matches that of
        /// the same day's midnight.
        /// </summary>
        public static String FormatDateAsTPPString (DateTime dt)
        {
            return dt.ToString (DateFormatString, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Both formatters write in the invariant culture, so the current culture's calendar and
        /// time separator never reach the request.
        /// </summary>
        public static String FormatDateTimeAsTPPString(DateTime dt)
        {
            return dt.ToString(DateAndTimeFormatString, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// TryParseExact sets the ref parameter on both outcomes, to DateTime.MinValue on failure.
        /// Neither format carries an offset, so AssumeLocal gives a result whose Kind is Local.
        /// </summary>
        private static bool TryParseTPPStringToDate (string s, ref DateTime output)
        {
            if (!DateTime.TryParseExact(s, DateFormatStrings, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out output))
                return false;

            return true;
        }

        /// <summary>
        /// A missing node returns defaultValue as given; a present but empty or malformed element
        /// throws, because "" matches neither format.
        /// </summary>
        public static DateTime GetDateValue(XmlElement el, string path, DateTime defaultValue)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty (path))
                throw new ArgumentNullException("path");
            string dateString = GetValue(el, path, null);
            DateTime dt = default(DateTime);
            if (dateString == null) return defaultValue;
            if (!TryParseTPPStringToDate(dateString, ref dt))
                throw new InvalidDataException("Invalid value for " + path);
            return dt;
        }

        public static DateTime GetDateValue(XmlElement el, string path)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty (path))
                throw new ArgumentNullException("path");
            DateTime tmp = default(DateTime);
            // GetValue throws first when the node is missing, so only real element text reaches
            // the parse.
            if (!TryParseTPPStringToDate(GetValue(el, path), ref tmp))
                throw new InvalidDataException("Invalid value for " + path);
            return tmp;
        }

        /// <summary>
        /// Blank or whitespace-only text counts as absent and returns defaultValue.
        /// </summary>
        public static int GetIntegerValue(XmlElement el, string path, int defaultValue)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty (path))
                throw new ArgumentNullException("path");
            var stringValue = GetValue(el, path, null);
            if (String.IsNullOrWhiteSpace(stringValue)) return defaultValue;
            int temp;
            // Both parses use the current culture, since no provider is passed. A non-integer
            // number is rounded up: "2.5" gives 3 and "-2.5" gives -2.
            if (!int.TryParse (stringValue, out temp))
            {
                double dTemp;
                if (!double.TryParse(stringValue, out dTemp))
                    throw new InvalidDataException(String.Format("Invalid value for {0}: '{1}'", path, stringValue));
                // With checked, a value outside the int range, or NaN, throws OverflowException
                // instead of wrapping.
                return checked((int)Math.Ceiling(dTemp));
            }
            return temp;
        }

        /// <summary>
        /// The XPath is evaluated relative to el and only the first match is used. InnerText joins
        /// the text of all descendants, so a path to a parent element returns its children's text
        /// run together.
        /// </summary>
        public static string GetValue(XmlElement el, string path, string defaultValue)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty (path))
                throw new ArgumentNullException("path");
            var node = el.SelectSingleNode(path);
            if (node == null) return defaultValue;
            return node.InnerText;
        }

        public static string GetValue(XmlElement el, string path)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty (path))
                throw new ArgumentNullException("path");
            GetValue (el, path, null);
            // A missing node throws a plain Exception, not InvalidDataException, with the path and
            // el's name in the message.
            var node = el.SelectSingleNode(path);
            if (node == null)
                throw new Exception(path + " not found in " + el.Name + " element");
            return node.InnerText;
        }

        /// <summary>
        /// The path must select an element, because a match of another node kind, such as an
        /// attribute, fails the cast with InvalidCastException.
        /// </summary>
        public static XmlElement GetElement (XmlElement el, string path, XmlElement defaultValue)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty (path))
                throw new ArgumentNullException("path");
            var node = el.SelectSingleNode(path);
            if (node == null) return defaultValue;
            return (XmlElement) node;
        }

        public static XmlElement GetElement (XmlElement el, string path)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty (path))
                throw new ArgumentNullException("path");
            var node = el.SelectSingleNode(path);
            if (node == null)
                throw new Exception(path + " not found in " + el.Name + " element");
            return (XmlElement)node;
        }

        /// <summary>
        /// Returns every match in document order, not just the first, with no default and no
        /// not-found check.
        /// </summary>
        public static XmlNodeList GetElements (XmlElement el, string path)
        {
            if (el == null)
                throw new ArgumentNullException("el");
            if (String.IsNullOrEmpty(path))
                throw new ArgumentNullException("path");
            return el.SelectNodes(path);
        }
    }
}
