/*
 * A list of coded_data_value items with shortcut Add overloads that build each item from a
 * description, a value and an optional unit of measure. It also provides XML output and a query
 * for the units in use. ToXML() writes through an XmlWriter into a string and passes that writer
 * to ToXML(XmlWriter), which puts each item inside its own data element within a data_list
 * element.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Xml;

namespace calvovio.library.domain
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class coded_data_value_list : List<coded_data_value>
    {
        #region Constructors

        public coded_data_value_list() : base() { }

        #endregion

        #region Additive Methods

        public void Add(string description, string value, string uom)
        {
            coded_data_value c = new coded_data_value();

            c.Description = description;
            c.Value = value;
            c.UOM = uom;

            base.Add(c);
        }

        /// <summary>
        /// Works like the three-argument form but leaves UOM null, which DistinctUOMs then reports
        /// as a null entry.
        /// </summary>
        public void Add(string description, string value)
        {
            coded_data_value c = new coded_data_value();

            c.Description = description;
            c.Value = value;
            c.UOM = null;

            base.Add(c);
        }

        /// <summary>
        /// The enum member's name, taken from ToString, becomes the stored Description. Renaming a
        /// member therefore changes the text that is stored and serialised.
        /// </summary>
        public void Add(coded_data_value.WellKnownDescription description, string value, string uom)
        {
            coded_data_value c = new coded_data_value();

            c.Description = description.ToString();
            c.Value = value;
            c.UOM = uom;

            base.Add(c);
        }

        public void Add(coded_data_value.WellKnownDescription description, string value)
        {
            coded_data_value c = new coded_data_value();

            c.Description = description.ToString();
            c.Value = value;
            c.UOM = null;

            base.Add(c);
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

                xmlWriter.WriteStartElement("data_list");

                foreach (coded_data_value d in this)
                {
                    // The data element is opened here rather than inside coded_data_value.ToXML,
                    // so the output of each item becomes the content of exactly one data element.
                    xmlWriter.WriteStartElement("data");
                    d.ToXML(writer);
                    xmlWriter.WriteEndElement();
                }

                xmlWriter.WriteEndElement();

                xmlWriter = null;
            }
        }

        #endregion

        /// <summary>
        /// Returns null, not an empty array, when the list is empty. Otherwise it returns each UOM
        /// once, in first-seen order, compared with ordinal case-sensitive string equality and
        /// counting null as a value. For UOMs kg, kg, null, cm the result is [kg, null, cm].
        /// </summary>
        public string[] DistinctUOMs
        {
            get
            {
                string[] returnValue;

                if (this.Count == 0)
                {
                    returnValue = null;
                }
                else
                {
                    List<string> l = new List<string>();

                    foreach (coded_data_value v in this)
                    {
                        if (!l.Contains(v.UOM))
                        {
                            l.Add(v.UOM);
                        }
                    }

                    returnValue = l.ToArray();
                }

                return returnValue;
            }
        }
    }
}
