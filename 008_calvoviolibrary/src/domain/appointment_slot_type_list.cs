/*
 * Holds appointment_slot_type items and turns them into XML. The string ToXML points an XmlWriter
 * at a StringBuilder and passes that writer to the streaming ToXML. That method wraps the output
 * of each item in one appointment_slot_type_list element.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;

namespace calvovio.library.domain
{
    public class appointment_slot_type_list : List<appointment_slot_type>
    {
        #region Constructors

        public appointment_slot_type_list() : base() { }

        #endregion

        #region serialization

        public string ToXML()
        {
            StringBuilder sb;
            XmlWriterSettings writerSettings;

            sb = new StringBuilder();
            writerSettings = new XmlWriterSettings();
            writerSettings.OmitXmlDeclaration = true;

            // No XML declaration is written, so the returned string is a fragment that can be
            // placed in a larger document. Closing the writer before sb is read flushes its
            // buffered output into the string.
            using (XmlWriter writer = XmlWriter.Create(sb, writerSettings))
            {
                this.ToXML(writer);
                writer.Close();
            }

            return sb.ToString();
        }

        public void ToXML(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            else
            {
                XmlWriter xmlWriter;

                xmlWriter = writer;

                xmlWriter.WriteStartElement("appointment_slot_type_list");

                foreach (appointment_slot_type st in this)
                {
                    st.ToXML(writer);
                }

                xmlWriter.WriteEndElement();

                xmlWriter = null;
            }
        }

        #endregion
    }
}
