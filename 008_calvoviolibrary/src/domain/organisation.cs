/*
 * Holds an organisation's identifiers, address and national code and writes them as an
 * organisation element. Output goes either straight into a caller's XmlWriter or, through the
 * string ToXML, into a fragment with no XML declaration.
 */
using System;
using System.Text;
using System.Xml;

namespace calvovio.library.domain
{
    public class organisation
    {
        private string _ID;
        private string _guid;
        private address _address;
        private string _nationalCode;
        private string _OrganisationName;

        public organisation()
        {
        }

        public string ID
        {
            get { return _ID; }
            set { _ID = value; }
        }

        public string GUID
        {
            get { return _guid; }
            set { _guid = value; }
        }

        public address Address
        {
            get { return _address; }
            set { _address = value; }
        }

        public string NationalCode
        {
            get { return _nationalCode; }
            set { _nationalCode = value; }
        }

        public string OrganisationName
        {
            get { return _OrganisationName; }
            set { _OrganisationName = value; }
        }

        public string ToXML()
        {
            StringBuilder sb;
            XmlWriterSettings writerSettings;

            sb = new StringBuilder();
            writerSettings = new XmlWriterSettings();
            writerSettings.OmitXmlDeclaration = true;

            // Closing the writer before sb is read makes sure all buffered output has reached the
            // string.
            using (XmlWriter writer = XmlWriter.Create(sb, writerSettings))
            {
                this.ToXML(writer);
                writer.Close();
            }

            return sb.ToString();
        }

        public virtual void ToXML(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            else
            {
                writer.WriteStartElement("organisation");
                writer.WriteAttributeString("ID", _ID);
                writer.WriteElementString("guid", _guid);

                // The address is optional: when it is null nothing is written for it, whereas null
                // string fields still become empty elements. When present, address.ToXML writes
                // its own markup between guid and national_code.
                if (_address != null)
                {
                    _address.ToXML(writer);
                }

                writer.WriteElementString("national_code", _nationalCode);
                writer.WriteEndElement();
            }
        }
    }
}
