/*
 * Holds patient_attachment_info items and writes them as XML. ToXML() points an XmlWriter at a
 * StringBuilder, omits the declaration and passes the writer to ToXML(XmlWriter). That method puts
 * the attachment element of every item inside one patient_attachment_info_list element.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Xml;

namespace calvovio.library.domain
{
    public class patient_attachment_info_list : List<patient_attachment_info>
    {
        #region Constructors

        public patient_attachment_info_list()
            : base()
        { 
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

            // Closing the writer before sb is read flushes its buffered output into the string.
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

                xmlWriter.WriteStartElement("patient_attachment_info_list");

                // An empty list still yields an empty patient_attachment_info_list element.
                foreach (patient_attachment_info pai in this)
                {
                    pai.ToXML(writer);
                }

                xmlWriter.WriteEndElement();

                xmlWriter = null;
            }
        }

        #endregion
    }
}
