/*
 * Defines the patient record and the types built around it: attachment content, attachment
 * metadata, search criteria and search results. patient holds demographics, registration details,
 * languages, addresses and contacts and writes them as a run of sibling XML elements.
 * patient_search_results wraps each matching patient in a match element, and GetDemographics
 * copies a subset of a patient into a patient_demographics object. patient_attachment_data
 * recomputes its hash whenever Data is set, and patient_attachment_info provides XML output, a
 * copying Clone and a formatted text summary.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.IO;
using Microsoft.VisualBasic.CompilerServices;

using calvovio.library.domain;
using System.Globalization;

namespace calvovio.library.domain
{
    public class patient
    {
        private string _ID;
        private string _title;
        private string _initials;
        private string _forename;
        private string _middlenames;
        private string _surname;
        private string _alias;
        private string _sex;
        
        /// <summary>
        /// Nullable so that an unknown date of birth or death can be told apart from a real one;
        /// ToXML writes an empty element for null.
        /// </summary>
        private DateTime? _dob;
        private DateTime? _dod;

        private string _nhs;

        private coded_data_and_id_pair _ethnicity;
        private coded_data_and_id_pair _religion;
        /// <summary>
        /// Keyed by a language id, which becomes the id attribute of each language element. Being a
        /// dictionary, it holds at most one entry per id.
        /// </summary>
        private Dictionary<string, coded_data> _languages;
 
        private bool _current;
        private string _guid;
        private string _registeredWithGPId;
        private string _registeredWithGPGUID;
        private string _usualGPId;
        private string _usualGPGUID;

        private List<address> _addresses;
        private List<IContact> _contacts;

        private patient_consent _Consent;

        /// <summary>
        /// The language, address and contact collections are created here so that they start empty
        /// rather than null.
        /// </summary>
        public patient()
        {
            _languages = new Dictionary<string, coded_data>();
            _addresses = new List<address>();
            _contacts = new List<IContact>();
        }

        public string ID
        {
            get { return _ID; }
            set { _ID = value; }
        }

        public string Title
        {
            get { return _title; }
            set { _title = value; }
        }

        public string Initials
        {
            get { return _initials; }
            set { _initials = value; }
        }

        public string Forename
        {
            get { return _forename; }
            set { _forename = value; }
        }

        public string Middlenames
        {
            get { return _middlenames; }
            set { _middlenames = value; }
        }

        public string Surname
        {
            get { return _surname; }
            set { _surname = value; }
        }

        public string Alias
        {
            get { return _alias; }
            set { _alias = value; }
        }

        public string Sex
        {
            get { return _sex; }
            set { _sex = value; }
        }

        public DateTime? DOB
        {
            get { return _dob; }
            set { _dob = value; }
        }

        public DateTime? DOD
        {
            get { return _dod; }
            set { _dod = value; }
        }

        public string NHS
        {
            get { return _nhs; }
            set { _nhs = value; }
        }

        public coded_data_and_id_pair Ethnicity
        {
            get { return _ethnicity; }
            set { _ethnicity = value; }
        }

        public coded_data_and_id_pair Religion
        {
            get { return _religion; }
            set { _religion = value; }
        }

        /// <summary>
        /// Has no setter, so callers add and remove entries on the returned dictionary itself
        /// instead of assigning a new one.
        /// </summary>
        public Dictionary<string, coded_data> Languages
        {
            get { return _languages; }
        }

        public bool Current
        {
            get { return _current; }
            set { _current = value; }
        }

        public string GUID
        {
            get { return _guid; }
            set { _guid = value; }
        }

        public string RegisteredWithGPId
        {
            get { return _registeredWithGPId; }
            set { _registeredWithGPId = value; }
        }

        public string RegisteredWithGPGUID
        {
            get { return _registeredWithGPGUID; }
            set { _registeredWithGPGUID = value; }
        }

        public string UsualGPId
        {
            get { return _usualGPId; }
            set { _usualGPId = value; }
        }

        public string UsualGPGUID
        {
            get { return _usualGPGUID; }
            set { _usualGPGUID = value; }
        }

        public List<address> Addresses
        {
            get { return _addresses; }
        }

        /// <summary>
        /// The public Addresses property has no setter, so only derived classes can swap in a
        /// different list object, and they do it through this method.
        /// </summary>
        protected void SetAddresses(List<address> value)
        {
            _addresses = value;
        }

        public List<IContact> Contacts
        {
            get { return _contacts; }
        }

        protected void SetContacts(List<IContact> value)
        {
            _contacts = value;
        }


        public patient_consent Consent 
        {
            get { return _Consent; }
            set { _Consent = value; }
        }

        /// <summary>
        /// Writes four sibling elements (personal, registration, address_list and contact_list)
        /// with no wrapper of its own. The writer must therefore already be inside an open element,
        /// as patient_search_results arranges with match.
        /// </summary>
        public virtual void ToXML(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            else
            {
                writer.WriteStartElement("personal");
                writer.WriteElementString("title", ModCALVOVIO.CleanText(_title));
                writer.WriteElementString("initials", ModCALVOVIO.CleanText(_initials));
                writer.WriteElementString("forename", ModCALVOVIO.CleanText(_forename));
                writer.WriteElementString("middlenames", ModCALVOVIO.CleanText(_middlenames));
                writer.WriteElementString("surname", ModCALVOVIO.CleanText(_surname));
                writer.WriteElementString("alias", ModCALVOVIO.CleanText(_alias));
                writer.WriteElementString("sex", _sex);

                if (_dob.HasValue == true)
                {
                    // The invariant yyyy-MM-dd format keeps the date free of culture and time of
                    // day. A missing date still yields an empty dob element, so the element is
                    // always present.
                    writer.WriteElementString("dob", _dob.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)); 
                }
                else
                {
                    writer.WriteElementString("dob", String.Empty);
                }

                if (_dod.HasValue == true)
                {
                    writer.WriteElementString("dod", _dod.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)); 
                }
                else
                {
                    writer.WriteElementString("dod", String.Empty);
                }
                
                writer.WriteElementString("nhs", _nhs);
                            
                // The ethnicity and religion elements are always written. Their id attribute must
                // come before Data.ToXML adds child content, because XmlWriter rejects attributes
                // after content. When the pair is null the element stays empty.
                writer.WriteStartElement("ethnicity");
                if (_ethnicity != null)
                {
                    writer.WriteAttributeString("id", ((coded_data_and_id_pair)(_ethnicity)).Id);
                    ((coded_data_and_id_pair)(_ethnicity)).Data.ToXML(writer);
                }
                writer.WriteEndElement();

                writer.WriteStartElement("religion");
                if (_religion != null)
                {
                    writer.WriteAttributeString("id", ((coded_data_and_id_pair)(_religion)).Id);
                    ((coded_data_and_id_pair)(_religion)).Data.ToXML(writer);
                }
                writer.WriteEndElement();

                writer.WriteStartElement("language_list");
                // Each entry becomes a language element whose id is the dictionary key, with the
                // coded value's own XML inside. The dictionary's enumeration order decides the
                // element order.
                foreach (KeyValuePair<string, coded_data> kvp in _languages)
                {
                    writer.WriteStartElement("language");
                    writer.WriteAttributeString("id", kvp.Key);
                    kvp.Value.ToXML(writer);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement(); //language_list

                writer.WriteEndElement(); //personal
        
                // Registration is written as a sibling after the closed personal element. The
                // Current flag is written as yes or no rather than true or false.
                writer.WriteStartElement("registration");
                
                if (_current == true)
                {
                    writer.WriteElementString("current" , "yes");
                }
                else
                {
                    writer.WriteElementString("current" , "no"); 
                }

                writer.WriteElementString("id", _ID);
                writer.WriteElementString("patient_guid", _guid);
                writer.WriteElementString("reg_gp_id", _registeredWithGPId);
                writer.WriteElementString("reg_gp_guid", _registeredWithGPGUID);
                writer.WriteElementString("usual_gp_id", _usualGPId);
                writer.WriteElementString("usual_gp_guid", _usualGPGUID);
                writer.WriteEndElement(); //registration
    
                // Each address and each contact writes its own element. Contacts go through the
                // IContact interface, so email and telephone entries can be mixed in one
                // contact_list.
                writer.WriteStartElement("address_list");
                foreach (address a in _addresses)
                {
                    a.ToXML(writer);
                }            
                writer.WriteEndElement(); //address_list

                writer.WriteStartElement("contact_list");
                foreach (IContact c in _contacts)
                {
                    c.ToXML(writer);
                }
                writer.WriteEndElement(); //contact_list
            }
        }

        /// <summary>
        /// Copies only ID, title, names, sex and date of birth into a new patient_demographics.
        /// Initials, Alias, NHS and the collections are not carried over.
        /// </summary>
        public patient_demographics GetDemographics()
        {
            patient_demographics d;

            d = new patient_demographics();

            d.ID = this.ID;
            d.Title = this.Title;
            d.Forename = this.Forename;
            d.Middlenames = this.Middlenames;
            d.Surname = this.Surname;
            d.Sex = this.Sex;
            d.DOB = this.DOB;

            return d;
        }
    }
    
    /// <summary>
    /// File content for a patient attachment: the bytes, where they came from, and a hash that is
    /// kept in step with the bytes.
    /// </summary>
    public class patient_attachment_data
    {
        #region variables

        private string _name;
        private string _title;
        private string _path;   //where the document exists e.g. "H:\test_documents"
        /// <summary>
        /// Has no public setter; it changes only when Data is assigned, which calls RecalcHash.
        /// </summary>
        private string _hash;
        private byte[] _data;
        private string _Comments;

        #endregion

        #region Properties

        public string Name
        {
            get { return _name; }
            set 
            {
                _name = value; 
            }
        }

        public string Title
        {
            // Falls back to Name while no title has been set, so a file loaded by path is titled
            // with its file name, for example scan.pdf. An empty-string title does not fall back.
            get { return (_title == null ? _name : _title); }
            set { _title = value; }
        }

        public string Path
        {
            get { return _path; }
            set { _path = value; }
        }

        public string Hash
        {
            get { return _hash; }
        }

        public byte[] Data
        {
            get { return _data; }
            set 
            { 
                // Only a new assignment recomputes the hash, so bytes changed in place inside the
                // same array are not reflected in Hash. Data cannot be set to null, because
                // RecalcHash wraps it in a MemoryStream, which rejects a null buffer.
                _data = value;

                RecalcHash();
            }
        }

        public string Comments
        {
            get { return _Comments; }
            set { _Comments = value; }
        }
        
        #endregion

        #region private methods

        /// <summary>
        /// Wraps the current bytes in a MemoryStream and stores the value that
        /// ModCALVOVIO.Stream_MD5 returns for it; the using block disposes the stream afterwards.
        /// </summary>
        private void RecalcHash()
        {
            MemoryStream md5Stream;

            using (md5Stream = new MemoryStream(_data))
            {
                _hash = ModCALVOVIO.Stream_MD5(md5Stream);
            }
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
                // Embeds the whole file as base64 next to its name, path and hash. Data must be
                // set before this is called, because Convert.ToBase64String rejects null.
                writer.WriteStartElement("file");
                writer.WriteElementString("name", _name);
                writer.WriteElementString("path", _path);
                writer.WriteElementString("md5", _hash);
                writer.WriteElementString("base64", Convert.ToBase64String(_data));
                writer.WriteEndElement();
            }
        }

        /// <summary>
        /// Reads the whole file into memory, which also computes the hash, then splits the path
        /// into Name and Path. For example, a file scan.pdf in a folder reports gives Name scan.pdf
        /// and a Path ending in reports. A null or empty filename throws ArgumentNullException, and
        /// read errors from File.ReadAllBytes pass to the caller.
        /// </summary>
        public patient_attachment_data(string filename)
        {
            if (String.IsNullOrEmpty(filename))
            {
                throw new ArgumentNullException("filename");
            }
            else
            {
                this.Data = System.IO.File.ReadAllBytes(filename);
                this.Name = System.IO.Path.GetFileName(filename);
                this.Path = System.IO.Path.GetDirectoryName(filename);
            }
        }

        /// <summary>
        /// Leaves every field null, including Data, which ToXML needs.
        /// </summary>
        public patient_attachment_data()
        {
        }
    }
    
    /// <summary>
    /// Metadata for a patient attachment (id, date attached, descriptive text, staff identifiers,
    /// URLs and codes) with XML output and a copying Clone.
    /// </summary>
    public class patient_attachment_info
    {
        #region variables

        private string _id;
        private DateTime _dateAttached;
        private string _title;
        private string _heading;
        private string _detail;

        private attachment_url_list _urls;
        private coded_data_list _coding;

        private string _staffId;
        private string _staffGUID;

        #endregion

        #region Constructors

        /// <summary>
        /// Urls and Coding are created here and have no public setters. Only Clone replaces them,
        /// and it always uses new list objects.
        /// </summary>
        public patient_attachment_info()
        {
            _urls = new attachment_url_list();
            _coding = new coded_data_list();
        }

        #endregion
        
        #region Properties

        public string Id
        {
            get { return _id; }
            set { _id = value; }
        }

        public DateTime DateAttached
        {
            get { return _dateAttached; }
            set { _dateAttached = value; }
        }

        public string Title
        {
            get { return _title; }
            set { _title = value; }
        }

        public string Heading
        {
            get { return _heading; }
            set { _heading = value; }
        }

        public string Detail
        {
            get { return _detail; }
            set { _detail = value; }
        }

        public attachment_url_list Urls
        {
            get { return _urls; }
        }

        public coded_data_list Coding
        {
            get { return _coding; }
        }

        public string StaffId
        {
            get { return _staffId; }
            set { _staffId = value; }
        }

        public string StaffGUID
        {
            get { return _staffGUID; }
            set { _staffGUID = value; }
        }

        #endregion

        #region Derived Properties

        /// <summary>
        /// Joins Heading in upper case (following the current culture), **Title** and Detail,
        /// skipping empty parts. The spacer queue adds a line break after the heading and a space
        /// after the title only when a later part follows. Heading lab, Title Report and Detail
        /// normal give LAB, a line break, then **Report** normal; with no heading the result is
        /// just **Report** normal.
        /// </summary>
        public string HeadingTitleAndDetailLooselyFormatted
        { 
            get 
            {
                StringBuilder sb;
                Queue<string> spacers;

                sb = new StringBuilder();
                spacers = new Queue<string>();
                
                if (!String.IsNullOrEmpty(this.Heading))
                {
                    sb.Append(this.Heading.ToUpper());
                    spacers.Enqueue("\r\n");
                }

                if (!String.IsNullOrEmpty(this.Title))
                {
                    if (spacers.Count > 0)
                    {
                        sb.Append(spacers.Dequeue());
                    }

                    sb.Append("**");
                    sb.Append(this.Title);
                    sb.Append("**");

                    spacers.Enqueue(" ");
                }

                if (!String.IsNullOrEmpty(this.Detail))
                {
                    if (spacers.Count > 0)
                    {
                        sb.Append(spacers.Dequeue());
                    }

                    sb.Append(this.Detail);
                }

                return sb.ToString();
            }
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
                writer.WriteStartElement("attachment");
                writer.WriteElementString("document_id", _id);
                // The DateTime is converted with the Visual Basic runtime's Conversions.ToString
                // instead of an explicit format string, unlike the invariant formats used for
                // dates elsewhere in this file.
                writer.WriteElementString("dtg", Conversions.ToString(_dateAttached));
                writer.WriteElementString("title", ModCALVOVIO.CleanText(_title));
                writer.WriteElementString("heading", ModCALVOVIO.CleanText(_heading));
                writer.WriteElementString("detail", ModCALVOVIO.CleanText(_detail));
                writer.WriteElementString("staff_id", ModCALVOVIO.CleanText(_staffId));
                writer.WriteElementString("staff_guid", ModCALVOVIO.CleanText(_staffGUID));
                // Codes are written only when there are some, so an attachment without codes
                // writes nothing for them; Urls are not part of the XML.
                if (_coding.Count > 0)
                {
                    _coding.ToXML(writer);
                }
                writer.WriteEndElement();
            }
        }

        /// <summary>
        /// Overwrites the target's values and gives it new Coding and Urls list objects built from
        /// this instance's lists. Adding or removing items on one object's lists therefore does not
        /// affect the other's.
        /// </summary>
        public void Clone(patient_attachment_info target)
        {
            if (target == null)
            {
                throw new ArgumentNullException("target");
            }
            else
            {
                target.Id = this.Id;
                target.DateAttached = this.DateAttached;
                target.Title = this.Title;
                target.Heading = this.Heading;
                target.Detail = this.Detail;
                target._coding = new coded_data_list(this.Coding);
                target._urls = new attachment_url_list(this.Urls);
                target.StaffId = this.StaffId;
                target.StaffGUID = this.StaffGUID;
            }
        }
    }

    /// <summary>
    /// Result of a patient search (an outcome code, the matches found and a match limit), written
    /// as one patient_search_results element.
    /// </summary>
    public class patient_search_results
    {
        /// <summary>
        /// The explicit values are written into the XML as numbers, so changing them changes the
        /// output codes.
        /// </summary>
        public enum Outcomes 
        {
            Success = 0,
            TooManyMatches = 1,
            InsufficientCriteria = 2
        }

        private Outcomes _outcome;
        private List<patient> _matches;
        private int _maxMatches;

        #region Constructors

        public patient_search_results()
        {
            _matches = new List<patient>();
        }

        #endregion

        #region Properties

        public Outcomes outcome
        {
            get { return _outcome; }
            set { _outcome = value; }
        }

        public List<patient> matches
        {
            get { return _matches; }
        }

        public int maxMatches 
        { 
            get { return _maxMatches; }
            set { _maxMatches = value; } 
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

                xmlWriter.WriteStartElement("patient_search_results");

                // The outcome is written as its integer value (TooManyMatches becomes 1) and
                // maxMatches as its number, both converted with the Visual Basic runtime's
                // Conversions.ToString.
                xmlWriter.WriteElementString("outcome", Conversions.ToString((int)this.outcome));
                xmlWriter.WriteElementString("maxMatches", Conversions.ToString(this.maxMatches));
                xmlWriter.WriteStartElement("matches");
                foreach (patient p in this.matches)
                {
                    // Each patient gets its own match element because patient.ToXML writes several
                    // sibling elements without a wrapper.
                    xmlWriter.WriteStartElement("match");
                    p.ToXML(writer);
                    xmlWriter.WriteEndElement();
                }
                xmlWriter.WriteEndElement();

                xmlWriter.WriteEndElement();

                xmlWriter = null;
            }
        }

        #endregion
    }

    /// <summary>
    /// Search fields a caller may fill in. SomethingSet reports whether any field was given, and
    /// fullname joins forename and surname.
    /// </summary>
    public class patient_search_criteria
    {
        #region variables

        private string _forename;
        private string _surname;
        /// <summary>
        /// A plain DateTime, so an unset value is DateTime.MinValue, which SomethingSet treats as
        /// not given.
        /// </summary>
        private DateTime _dateOfBirth;
        private string _postCode;
        private string _nhs;
        private string _sex;

        #endregion

        #region Constructors

        public patient_search_criteria()
        {
        }

        #endregion

        #region Properties
        
        public string Forename
        {
            get { return _forename; }
            set { _forename = value; }
        }

        public string Surname
        {
            get { return _surname; }
            set { _surname = value; }
        }

        public DateTime DateOfBirth 
        {
            get { return _dateOfBirth; }
            set { _dateOfBirth = value; }
        }

        public string PostCode
        {
            get { return _postCode; }
            set { _postCode = value; }
        }

        public string NHS 
        {
            get { return _nhs; }
            set  { _nhs = value; }
        }

        public string Sex
        {
            get { return _sex; }
            set { _sex = value; }
        }
        
        #endregion

        /// <summary>
        /// Returns true when any string criterion is non-empty or the date of birth differs from
        /// DateTime.MinValue. Whitespace-only strings count as set here, although fullname trims
        /// them away.
        /// </summary>
        public bool SomethingSet()
        {
            return (!String.IsNullOrEmpty(_forename) 
                    || !String.IsNullOrEmpty(_surname) 
                    || DateTime.Compare(_dateOfBirth, DateTime.MinValue) != 0
                    || !String.IsNullOrEmpty(_postCode) 
                    || !String.IsNullOrEmpty(_nhs) 
                    || !String.IsNullOrEmpty(_sex));
        }

        /// <summary>
        /// Trims each name and adds a single space only when both are present. A forename of Ann
        /// with surrounding spaces and a surname of Smith give Ann Smith; a surname alone gives
        /// Smith; neither gives an empty string.
        /// </summary>
        public string fullname
        {
            get
            {
                StringBuilder sb;

                sb = new StringBuilder();
                if (this.Forename != null && this.Forename.Trim().Length > 0)
                {
                    sb.Append(this.Forename.Trim());
                }

                if (this.Surname != null && this.Surname.Trim().Length > 0)
                {
                    if (sb.Length > 0)
                    {
                        sb.Append(" ");
                    }

                    sb.Append(this.Surname.Trim());
                }

                return sb.ToString();
            }
        }
    }
}
