/*
 * Holds staff items and writes them as XML. ToXML() sends a declaration-free XmlWriter over a
 * StringBuilder to ToXML(XmlWriter), which encloses the output of each item in a single staff_list
 * element.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;

namespace calvovio.library.domain
{
    public class staff_list : List<staff> 
    {
        #region Constructors

        public staff_list() : base() { }

        #endregion
        
        #region Serialization

        public string ToXML()
        {
            StringBuilder sb;
            XmlWriterSettings writerSettings;

            sb = new StringBuilder();
            writerSettings = new XmlWriterSettings();
            writerSettings.OmitXmlDeclaration = true;

            // The writer is closed before sb is read so that its buffered output is flushed.
            using (XmlWriter writer = XmlWriter.Create(sb, writerSettings))
            {
                this.ToXML(writer);
                writer.Close();
            }

            return sb.ToString();
        }

        public void ToXML(XmlWriter writer)
        {
            // A null writer throws ArgumentNullException, and an empty list still produces an
            // empty staff_list element.
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            else
            {
                XmlWriter xmlWriter;

                xmlWriter = writer;

                xmlWriter.WriteStartElement("staff_list");

                foreach (staff s in this)
                {
                    s.ToXML(writer);
                }

                xmlWriter.WriteEndElement();

                xmlWriter = null;
            }
        }

        #endregion
    }
}
