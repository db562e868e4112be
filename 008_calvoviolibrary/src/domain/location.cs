/*
 * Describes a location by id, guid, name and type and writes it as a location element. The string
 * ToXML builds a declaration-free fragment by passing a StringBuilder-backed XmlWriter to the
 * virtual ToXML(XmlWriter). An override in a subclass therefore changes both forms of output.
 */
using System;
using System.Text;
using System.Xml;

namespace calvovio.library.domain
{
    public class location
    {
        #region variables

        private string _ID;
        private string _guid;
        private string _name;
        private string _typeId;
        private string _typeName;

        #endregion

        #region Constructors

        public location()
        {
        }

        #endregion

        #region Properties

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

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        public string TypeId
        {
            get { return _typeId; }
            set { _typeId = value; }
        }

        public string TypeName
        {
            get { return _typeName; }
            set { _typeName = value; }
        }

        #endregion

        #region Serialization

        public string ToXML()
        {
            StringBuilder sb;
            XmlWriterSettings writerSettings;

            sb = new StringBuilder();
            writerSettings = new XmlWriterSettings();
            writerSettings.OmitXmlDeclaration = true;

            // Closing the writer inside the using block flushes it before sb is read.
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
                // ID is written as an attribute before any child element, as XmlWriter requires.
                // The guid is written as it is, while the name and both type fields go through
                // ModCALVOVIO.CleanText.
                writer.WriteStartElement("location");
                writer.WriteAttributeString("ID", _ID);
                writer.WriteElementString("location_guid", _guid);
                writer.WriteElementString("name", ModCALVOVIO.CleanText(_name));
                writer.WriteElementString("type_id", ModCALVOVIO.CleanText(_typeId));
                writer.WriteElementString("type_name", ModCALVOVIO.CleanText(_typeName));
                writer.WriteEndElement();
            }
        }

        #endregion
    }
}
