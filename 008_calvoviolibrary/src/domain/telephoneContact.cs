/*
 * A telephone contact that implements IContact, so it can sit in a patient's contact list and be
 * written there by its own ToXML as a telephone element. It can be created empty and filled
 * through its properties or, inside this library, copied from a ModCALVOVIO.defTelephone.
 */
using System;
using System.Xml;

namespace calvovio.library.domain
{
    public class telephoneContact : IContact
    {
        #region Properties

        private string _id;
        public string Id
        {
            get { return _id; }
            set { _id = value; }
        }
        
        private string _type;
        public string Type
        {
            get { return _type; }
            set { _type = value; }
        }
        
        private string _title;
        public string Title
        {
            get { return _title; }
            set { _title = value; }
        }

        private string _code;
        public string Code
        {
            get { return _code; }
            set { _code = value; }
        }

        private string _locale;
        public string Locale
        {
            get { return _locale; }
            set { _locale = value; }
        }

        private string _number;
        public string Number
        {
            get { return _number; }
            set { _number = value; }
        }

        private string _extn;
        public string Extn
        {
            get { return _extn; }
            set { _extn = value; }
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
                // The id attribute is written before any child element, as XmlWriter requires. The
                // title is written as it is, while code, locale, number and extension pass through
                // ModCALVOVIO.CleanText.
                writer.WriteStartElement("telephone");
                writer.WriteAttributeString("id", _id);
                writer.WriteElementString("title", _title);
                writer.WriteElementString("code", ModCALVOVIO.CleanText(_code));
                writer.WriteElementString("locale", ModCALVOVIO.CleanText(_locale));
                writer.WriteElementString("number", ModCALVOVIO.CleanText(_number));
                writer.WriteElementString("extn", ModCALVOVIO.CleanText(_extn));
                writer.WriteEndElement();
            }
        }

        public telephoneContact()
        {
        }

        /// <summary>
        /// Copies Type, Code, Locale, Number and Extn from p. Id and Title stay null, so ToXML then
        /// writes an empty id attribute and an empty title element.
        /// </summary>
        internal telephoneContact(ModCALVOVIO.defTelephone p)
        {
            Type = p.Type;
            Code = p.Code;
            Locale = p.Locale;
            Number = p.Number;
            Extn = p.Extn;
        }
    }
}
