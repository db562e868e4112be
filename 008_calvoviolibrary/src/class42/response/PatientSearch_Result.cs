/*
 * Holds one patient search hit: an optional PatientIdentity, name parts, birth date, sex,
 * telephone and an optional address. LoadValues fills each field from child elements and hands
 * Identity and Address to their own LoadValues. The getters expose the results read-only.
 */
using System;
using System.Xml;

namespace calvovio.library.class42.response
{
    internal class PatientSearch_Result
    {
        private PatientIdentity _Identity;
        private string _FirstName;
        private string _MiddleNames;
        private string _Surname;

        DateTime? _DateOfBirth;
        private string _Sex;
        private string _Telephone;
        private AbstractAddress _Address;

        public PatientSearch_Result()
        {
        }

        public PatientIdentity Identity
        {
            get { return _Identity; }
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

        public DateTime? DateOfBirth
        {
            get { return _DateOfBirth; }
        }

        public string Sex
        {
            get { return _Sex; }
        }

        public string Telephone
        {
            get { return _Telephone; }
        }

        public AbstractAddress Address
        {
            get { return _Address; }
        }

        internal void LoadValues(XmlElement el)
        {
            XmlNode elIdentity = Parser.GetElement(el, "Identity");
            // Without an Identity child, Identity is null, so reading Identity.Value needs a null
            // check first.
            if (elIdentity == null)
            {
                _Identity = null;
            }
            else
            {
                _Identity = new PatientIdentity();
                // The cast assumes the Identity node is an element.
                Identity.LoadValues((XmlElement)elIdentity);
            }

            _FirstName = Parser.GetValue(el, "FirstName", (string)null);
            _MiddleNames = Parser.GetValue(el, "MiddleNames", (string)null);
            _Surname = Parser.GetValue(el, "Surname", (string)null);
            _DateOfBirth = Parser.GetDateValue(el, "DateOfBirth", DateTime.MinValue);
            // As in GetPatientRecord_Demographics, SpecifyKind marks the birth date as UTC without
            // changing its clock value.
            _DateOfBirth = DateTime.SpecifyKind(_DateOfBirth.Value, DateTimeKind.Utc);
            _Sex = Parser.GetValue(el, "Sex", (string)null);
            _Telephone = Parser.GetValue(el, "Telephone", (string)null);

            // This lookup uses the three-argument GetElement with a null element, unlike the
            // Identity lookup above.
            XmlNode elAddress = Parser.GetElement(el, "Address", (XmlElement)null);
            if (elAddress == null)
            {
                _Address = null;
                // Address is the last field read, so returning here leaves every other field
                // already set.
                return;
            }

            _Address = new AbstractAddress();
            _Address.LoadValues((XmlElement)elAddress);
        }
    }
}
