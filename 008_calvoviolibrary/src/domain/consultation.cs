/*
 * Defines two plain data holders that write themselves as XML elements. One is a consultation
 * record of patient, clinician, time and location identifiers and names; the other is an email
 * contact. Each ToXML requires a non-null writer and emits one element into it. consultation also
 * has Clone, which copies its values onto an object supplied by the caller.
 */
using System;
using System.Xml;
using System.Globalization;

namespace calvovio.library.domain
{
    public class consultation
    {
        private string _id;
        private string _patientId;
        /// <summary>
        /// A plain DateTime rather than a nullable one, so an unset value is DateTime.MinValue and
        /// ToXML still writes it as a full timestamp.
        /// </summary>
        private DateTime _on;
        private string _byClinicianId;
        private string _atLocationId;
        private string _atLocationName;
        private string _atLocationTypeId;
        private string _atLocationTypeName;
        private string _type;

        public consultation()
        {           
        }

        public string Id
        {
            get { return _id; }
            set { _id = value; }
        }

        public string PatientId
        {
            get { return _patientId; }
            set { _patientId = value; }
        }

        public DateTime On
        {
            get { return _on; }
            set { _on = value; }
        }

        public string ByClinicianId
        {
            get { return _byClinicianId; }
            set { _byClinicianId = value; }
        }

        public string AtLocationId
        {
            get { return _atLocationId; }
            set { _atLocationId = value; }
        }

        public string AtLocationName
        {
            get { return _atLocationName; }
            set { _atLocationName = value; }
        }

        public string AtLocationTypeId
        {
            get { return _atLocationTypeId; }
            set { _atLocationTypeId = value; }
        }

        public string AtLocationTypeName
        {
            get { return _atLocationTypeName; }
            set { _atLocationTypeName = value; }
        }

        public string Type
        {
            get { return _type; }
            set { _type = value; }
        }

        public void ToXML(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            else
            {
                // Elements are written in a fixed order that differs from the field order (type
                // comes right after id). Null string fields produce empty elements rather than
                // being left out.
                writer.WriteStartElement("consultation");
                writer.WriteElementString("id", _id);
                writer.WriteElementString("type", _type);
                writer.WriteElementString("patient_id", _patientId);
                // Invariant culture with a 24-hour clock keeps the text the same on every machine;
                // for example, quarter past two in the afternoon gives a time part of 14:15:00.
                writer.WriteElementString("on", _on.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                writer.WriteElementString("by_clinician_id", _byClinicianId);
                writer.WriteElementString("at_location_id", _atLocationId);
                writer.WriteElementString("at_location_name", _atLocationName);
                writer.WriteElementString("at_location_type_id", _atLocationTypeId);
                writer.WriteElementString("at_location_type_name", _atLocationTypeName);
                writer.WriteEndElement();
            }
        }

        /// <summary>
        /// Fills the given object instead of creating a new one, overwriting all nine properties.
        /// Passing this instance itself leaves it unchanged.
        /// </summary>
        public void Clone(consultation target)
        {
            if (target == null)
            {
                throw new ArgumentNullException("target");
            }
            else
            {
                target.Id = this.Id;
                target.AtLocationId = this.AtLocationId;
                target.AtLocationName = this.AtLocationName;
                target.AtLocationTypeId = this.AtLocationTypeId;
                target.AtLocationTypeName = this.AtLocationTypeName;
                target.ByClinicianId = this.ByClinicianId;
                target.On = this.On;
                target.PatientId = this.PatientId;
                target.Type = this.Type;
            }
        }
    }

    /// <summary>
    /// Implements IContact so it can sit in a patient's contact list and be written by the
    /// patient's ToXML loop alongside other contact kinds.
    /// </summary>
    public class emailContact : IContact
    {

        public emailContact()
        { }

        #region Properties

        private string _id;
        public string Id
        {
            get { return _id; }
            set { _id = value; }
        }

        private string _title;
        public string Title
        {
            get { return _title; }
            set { _title = value; }
        }

        private string _address;
        public string Address
        {
            get { return _address; }
            set { _address = value; }
        }

        #endregion

        public virtual void ToXML(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            else
            {
                // The id goes in an attribute. XmlWriter accepts attributes only before any child
                // content, so this call must stay directly after WriteStartElement. Only the
                // address is passed through ModCALVOVIO.CleanText.
                writer.WriteStartElement("email");
                writer.WriteAttributeString("id", _id);
                writer.WriteElementString("title", _title);
                writer.WriteElementString("address", ModCALVOVIO.CleanText(_address));
                writer.WriteEndElement();
            }
        }
    }
}
