/*
 * Represents a staff member and writes it as a staff XML element. Fullname builds a display name
 * from title, forename and an upper-cased surname. ToXML(writer) writes every field except
 * AppointmentStaffId into one self-contained element, and the string overload wraps that in a
 * writer with no XML declaration. Clone copies this instance's values onto an existing target
 * rather than returning a new object.
 */
using System;

using System.Xml;
using System.Text;

namespace calvovio.library.domain
{
    public class staff
    {
        private string _ID;
        private string _AppointmentStaffId;
        private string _guid;
        private string _title;
        private string _initials;
        private string _forename;
        private string _middlenames;
        private string _surname;
        private string _sex;
        private string _mnemonic;
        private bool _consult;
        private bool _active;
        private string _category;

        public staff()
        {
        }

        /// <summary>
        /// Joins Title, Forename and Surname with single spaces, skipping any that are null or
        /// empty; initials and middle names are not used. For example, Title "Dr", Forename null
        /// and Surname "Smith" give "Dr SMITH", and all three empty give "".
        /// </summary>
        public string Fullname
        
        {
            get
            {
                System.Text.StringBuilder _sb = new StringBuilder();
                if (!string.IsNullOrEmpty(Title))
                {
                    _sb.Append(Title);
                }
                if (!string.IsNullOrEmpty(Forename))
                {
                    // Checking the builder length rather than the previous field adds a space only
                    // when something has already been written, so no leading space appears.
                    if (_sb.Length > 0)
                    {
                        _sb.Append(" ");
                    }
                    _sb.Append(Forename);
                }
                if (!string.IsNullOrEmpty(Surname))
                {
                    if (_sb.Length > 0)
                    {
                        _sb.Append(" ");
                    }
                    // ToUpper uses the current culture, so the upper-cased surname can differ
                    // between locales for some letters.
                    _sb.Append(Surname.ToUpper());
                }
                return _sb.ToString();
            }
        }

        public string ID
        {
            get
            {
                return _ID;
            }
            set
            {
                _ID = value;
            }
        }

        /// <summary>
        /// Neither ToXML nor Clone touches this value, so it stays only on the instance where it
        /// was set.
        /// </summary>
        public string AppointmentStaffId 
        {
            get 
            {
                return _AppointmentStaffId;
            }
            set 
            {
                _AppointmentStaffId = value;
            }
        }

        public string GUID
        {
            get
            {
                return _guid;
            }
            set
            {
                _guid = value;
            }
        }

        public string Title
        {
            get
            {
                return _title;
            }
            set
            {
                _title = value;
            }
        }

        public string Initials
        {
            get
            {
                return _initials;
            }
            set
            {
                _initials = value;
            }
        }

        public string Forename
        {
            get
            {
                return _forename;
            }
            set
            {
                _forename = value;
            }
        }

        public string Middlenames
        {
            get
            {
                return _middlenames;
            }
            set
            {
                _middlenames = value;
            }
        }

        public string Surname
        {
            get
            {
                return _surname;
            }
            set
            {
                _surname = value;
            }
        }

        public string Sex
        {
            get
            {
                return _sex;
            }
            set
            {
                _sex = value;
            }
        }

        public string Mnemonic
        {
            get
            {
                return _mnemonic;
            }
            set
            {
                _mnemonic = value;
            }
        }

        public bool Consult
        {
            get
            {
                return _consult;
            }
            set
            {
                _consult = value;
            }
        }

        public bool Active
        {
            get
            {
                return _active;
            }
            set
            {
                _active = value;
            }
        }

        public string Category
        {
            get
            {
                return _category;
            }
            set
            {
                _category = value;
            }
        }

        /// <summary>
        /// Returns the staff element as a string fragment without an XML declaration.
        /// </summary>
        public string ToXML()
        {
            StringBuilder _sb = new StringBuilder();
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.OmitXmlDeclaration = true;

            //Create the XmlWriter object and write some content.
            using (XmlWriter writer = XmlWriter.Create(_sb, settings))
            {
                this.ToXML(writer);
                // Close flushes buffered output into _sb before it is read below; the using block
                // then disposes the already closed writer.
                writer.Close();
            }

            return _sb.ToString();
        }

        /// <summary>
        /// Unlike the appointment slot writers, this opens and closes its own staff element, so it
        /// can be written at any element position. ID becomes an attribute and the other values
        /// child elements. CleanText is applied to the name fields, mnemonic and category, but not
        /// to the guid, sex or ID.
        /// </summary>
        public virtual void ToXML(System.Xml.XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }

            writer.WriteStartElement("staff");
            writer.WriteAttributeString("ID", _ID);
            writer.WriteElementString("staff_guid", _guid);
            writer.WriteElementString("title", calvovio.library.ModCALVOVIO.CleanText(_title));
            writer.WriteElementString("initials", calvovio.library.ModCALVOVIO.CleanText(_initials));
            writer.WriteElementString("forename", calvovio.library.ModCALVOVIO.CleanText(_forename));
            writer.WriteElementString("middlenames", calvovio.library.ModCALVOVIO.CleanText(_middlenames));
            writer.WriteElementString("surname", calvovio.library.ModCALVOVIO.CleanText(_surname));
            writer.WriteElementString("sex", _sex);
            writer.WriteElementString("mnemonic", calvovio.library.ModCALVOVIO.CleanText(_mnemonic));
            // Booleans are written as "yes" or "no" rather than in XmlConvert's true/false form.
            if (_consult)
            {
                writer.WriteElementString("consult", "yes");
            }
            else
            {
                writer.WriteElementString("consult", "no");
            }
            if (_active)
            {
                writer.WriteElementString("active", "yes");
            }
            else
            {
                writer.WriteElementString("active", "no");
            }
            writer.WriteElementString("category", calvovio.library.ModCALVOVIO.CleanText(_category));
            writer.WriteEndElement();
        }

        /// <summary>
        /// Overwrites target's properties with this instance's values and returns nothing.
        /// AppointmentStaffId keeps whatever value the target already had, and a null target throws
        /// ArgumentNullException. All copied members are strings or bools, so later changes to
        /// either object's properties do not affect the other.
        /// </summary>
        public void Clone(staff target)
        {
            if (target == null)
            {
                throw new ArgumentNullException("target");
            }
            
            target.ID = this.ID;
            target.GUID = this.GUID;
            target.Title = this.Title;
            target.Initials = this.Initials;
            target.Forename = this.Forename;
            target.Middlenames = this.Middlenames;
            target.Surname = this.Surname;
            target.Sex = this.Sex;
            target.Mnemonic = this.Mnemonic;
            target.Consult = this.Consult;
            target.Active = this.Active;
            target.Category = this.Category;
        }
    }
}
