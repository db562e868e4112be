/*
 * Holds a person's title, names, birth date and sex, read from one XML element. LoadValues fills
 * each field from the child value of the same name, and the properties then expose those fields
 * for reading or overwriting.
 */
using System;
using System.Xml;

namespace calvovio.library.class42.response
{
    internal class GetDiary_ResultDemographics
    {
        private string _Title;
        private string _FirstName;
        private string _MiddleNames;
        private string _KnownAs;
        private string _Surname;
        private System.DateTime? _DateOfBirth;
        private string _Sex;

        /// <summary>
        /// GetDiary_ResultDemographics
        /// </summary>
        public GetDiary_ResultDemographics()
        {
        }

        public string Title
        {
            get { return _Title; }
            set { _Title = value; }
        }

        public string FirstName
        {
            get { return _FirstName; }
            set { _FirstName = value; }
        }

        public string MiddleNames
        {
            get { return _MiddleNames; }
            set { _MiddleNames = value; }
        }

        public string KnownAs
        {
            get { return _KnownAs; }
            set { _KnownAs = value; }
        }

        public string Surname
        {
            get { return _Surname; }
            set { _Surname = value; }
        }

        public System.DateTime? DateOfBirth
        {
            get { return _DateOfBirth; }
            set { _DateOfBirth = value; }
        }

        public string Sex
        {
            get { return _Sex; }
            set { _Sex = value; }
        }

        /// <summary>
        /// Writes the backing fields directly rather than through the setters. Each string lookup
        /// passes null as the parser's fallback, so an absent child is meant to leave that property
        /// null.
        /// </summary>
        internal void LoadValues(XmlElement el)
        {
            _Title = Parser.GetValue(el, "Title", null);
            _FirstName = Parser.GetValue(el, "FirstName", null);
            _MiddleNames = Parser.GetValue(el, "MiddleNames", null);
            _Surname = Parser.GetValue(el, "Surname", null);
            _KnownAs = Parser.GetValue(el, "KnownAs", null);
            // DateTime.MinValue is the fallback handed to the parser for a missing DateOfBirth.
            // SpecifyKind on the next line only relabels the Kind and leaves the clock value as it
            // is, so a parsed 1980-05-01 00:00 stays 1980-05-01 00:00, now marked Utc.
            _DateOfBirth = Parser.GetDateValue(el, "DateOfBirth", System.DateTime.MinValue);
            // Treat/Declare date as UTC date otherwise this will be left as Unspecified. Prevents unneccesary conversion to local date time
            _DateOfBirth = System.DateTime.SpecifyKind((System.DateTime)_DateOfBirth, DateTimeKind.Utc);
            _Sex = Parser.GetValue(el, "Sex", null);
        }
    }
}
