/*
 * Holds the demographic part of a patient record read from an XML response: name parts, birth
 * date, sex, language, contact numbers, address, usual GP user name, care start date and
 * registration type. LoadValues fills every field from child elements of the element it is given,
 * and the getters only return what it stored, so every property stays null until that call. There
 * are no setters, so LoadValues is the only writer; calling it again overwrites each field,
 * including setting Address back to null when the new element has no address.
 */
using System;
using System.Xml;

namespace calvovio.library.class42.response
{
    internal class GetPatientRecord_Demographics
    {
        private string _Title, _FirstName, _MiddleNames, _Surname, _KnownAs;
        DateTime? _DateOfBirth;
        private string _Sex;
        private string _MaritalStatus;
        private string _Ethnicity;
        private string _MainLanguage, _EnglishSpeaker;
        private AbstractAddress _Address;
        private string _HomeTelephone, _WorkTelephone, _MobileTelephone, _AlternateTelephone;
        private string _EmailAddress, _SMSConsent;
        private string _UsualGPUserName;
        DateTime? _CareStartDate;
        private string _RegistrationType;

        public GetPatientRecord_Demographics()
        {
        }

        public string Title
        {
            get { return _Title; }
        }

        public string FirstName
        {
            get { return _FirstName; }
        }

        public string MiddleNames
        {
            get { return _MiddleNames; }
        }

        public string Surname
        {
            get { return _Surname; }
        }

        public string KnownAs
        {
            get { return _KnownAs; }
        }

        public DateTime? DateOfBirth
        {
            get { return _DateOfBirth; }
        }

        public string Sex
        {
            get { return _Sex; }
        }

        public string MaritalStatus
        {
            get { return _MaritalStatus; }
        }

        public string Ethnicity
        {
            get { return _Ethnicity; }
        }

        public string MainLanguage
        {
            get { return _MainLanguage; }
        }

        public string EnglishSpeaker
        {
            get { return _EnglishSpeaker; }
        }

        public AbstractAddress Address
        {
            get { return _Address; }
        }

        public string HomeTelephone
        {
            get { return _HomeTelephone; }
        }

        public string WorkTelephone
        {
            get { return _WorkTelephone; }
        }

        public string MobileTelephone
        {
            get { return _MobileTelephone; }
        }

        public string AlternateTelephone
        {
            get { return _AlternateTelephone; }
        }

        public string EmailAddress
        {
            get { return _EmailAddress; }
        }

        public string SMSConsent
        {
            get { return _SMSConsent; }
        }

        public string UsualGPUserName
        {
            get { return _UsualGPUserName; }
        }

        public DateTime? CareStartDate
        {
            get { return _CareStartDate; }
        }

        public string RegistrationType
        {
            get { return _RegistrationType; }
        }

        internal void LoadValues(XmlElement el)
        {
            // Each string field is read from the child element whose name matches the property,
            // passing a null string as the final argument to Parser.GetValue.
            _Title = Parser.GetValue(el, "Title", (string)null);
            _FirstName = Parser.GetValue(el, "FirstName", (string)null);
            _MiddleNames = Parser.GetValue(el, "MiddleNames", (string)null);
            _Surname = Parser.GetValue(el, "Surname", (string)null);

            _KnownAs = Parser.GetValue(el, "KnownAs", (string)null);
            _DateOfBirth = Parser.GetDateValue(el, "DateOfBirth", DateTime.MinValue);
            // SpecifyKind only relabels the Kind as Utc and does not shift the clock. A parsed
            // 1980-05-01 00:00 stays 00:00 but is now treated as UTC by later conversions, so
            // ToLocalTime on a UTC+1 machine shows 01:00.
            _DateOfBirth = DateTime.SpecifyKind(_DateOfBirth.Value, DateTimeKind.Utc);

            _Sex = Parser.GetValue(el, "Sex", (string)null);
            _MaritalStatus = Parser.GetValue(el, "MaritalStatus", (string)null);
            _Ethnicity = Parser.GetValue(el, "Ethnicity", (string)null);
            _MainLanguage = Parser.GetValue(el, "MainLanguage", (string)null);
            _EnglishSpeaker = Parser.GetValue(el, "EnglishSpeaker", (string)null);

            // Address is optional, so callers must check Address for null before reading its
            // parts. When an Address child exists, a fresh AbstractAddress parses it, and the cast
            // assumes the node is an element.
            XmlNode elAddress = Parser.GetElement(el, "Address");
            if (elAddress == null)
            {
                _Address = null;
            }
            else
            {
                _Address = new AbstractAddress();
                _Address.LoadValues((XmlElement)elAddress);
            }

            _HomeTelephone = Parser.GetValue(el, "HomeTelephone", (string)null);
            _WorkTelephone = Parser.GetValue(el, "WorkTelephone", (string)null);
            _MobileTelephone = Parser.GetValue(el, "MobileTelephone", (string)null);
            _AlternateTelephone = Parser.GetValue(el, "AlternateTelephone", (string)null);

            _EmailAddress = Parser.GetValue(el, "EmailAddress", (string)null);
            _SMSConsent = Parser.GetValue(el, "SMSConsent", (string)null);

            _UsualGPUserName = Parser.GetValue(el, "UsualGPUserName", (string)null);
            // Unlike DateOfBirth, the care start date is not relabelled as Utc, so its Kind is
            // whatever GetDateValue produced.
            _CareStartDate = Parser.GetDateValue(el, "CareStartDate", DateTime.MinValue);
            _RegistrationType = Parser.GetValue(el, "RegistrationType", (string)null);
        }
    }
}
