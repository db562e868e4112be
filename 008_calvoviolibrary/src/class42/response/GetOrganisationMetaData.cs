/*
 * Decodes a GetOrganisationMetaData reply into three lists: sites, users and slot type names.
 * LoadValues gathers each kind of element in turn and passes every Site and User element to a new
 * object that reads its own fields. Each Site object also builds its own address object and reads
 * two flags that depend only on whether an element is present.
 */
using System.Collections.Generic;
using System.Xml;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Decode reply from the web service for a GetOrganisationMetaData request
    /// </summary>
    internal class GetOrganisationMetaData : AbstractResponse
    {
        private List<GetOrganisationMetaData_Site> _Sites;
        private List<GetOrganisationMetaData_User> _Users;
        private List<string> _SlotTypes;

        /// <summary>
        /// The setter lets callers swap in another list, but a later LoadValues call replaces it
        /// again.
        /// </summary>
        public List<GetOrganisationMetaData_Site> Sites
        {
            get
            {
                return (_Sites);
            }

            set
            {
                _Sites = value;
            }
        }

        public List<GetOrganisationMetaData_User> Users
        {
            get
            {
                return (_Users);
            }
            set
            {
                _Users = value;
            }
        }

        public List<string> SlotTypes
        {
            get
            {
                return (_SlotTypes);
            }
            set
            {
                _SlotTypes = value;
            }
        }

        /// <summary>
        /// Load values from response
        /// </summary>
        /// <param name="el"></param>
        protected override void LoadValues(System.Xml.XmlElement el)
        {
            // The lists are rebuilt on every call, so loading again replaces the earlier results
            // instead of adding to them.
            _Sites = new List<GetOrganisationMetaData_Site>();
            _Users = new List<GetOrganisationMetaData_User>();
            _SlotTypes = new List<string>();

            var siteNodes = Parser.GetElements(el, "Site");
            foreach (XmlNode Site in siteNodes)
            {
                var g = new GetOrganisationMetaData_Site();
                g.LoadValues((XmlElement)Site);
                // Adds through the Sites property, which returns the list created just above.
                Sites.Add(g);
            }

            var userNodes = Parser.GetElements(el, "User");
            foreach (XmlNode User in userNodes)
            {
                var u = new GetOrganisationMetaData_User();
                u.LoadValues((XmlElement)User);
                Users.Add(u);
            }

            var slotTypeNodes = Parser.GetElements(el, "SlotType");
            foreach (XmlNode SlotType in slotTypeNodes)
            {
                // InnerText joins the text of any nested children, so a slot type is stored as
                // plain text and keeps any surrounding whitespace.
                _SlotTypes.Add(SlotType.InnerText);
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="input">XML response data</param>
        public GetOrganisationMetaData(string input) : base(input)
        {
        }
    }

    /// <summary>
    /// Details of the Site from a GetOrganisationMetaData request
    /// </summary>
    internal class GetOrganisationMetaData_Site
    {
        private string _Name;
        private string _Id;
        private string _Telephone;
        private string _Fax;
        private string _Email;
        /// <summary>
        /// Stays null when the site element has no Address child.
        /// </summary>
        private AbstractAddress _Address;
        private bool _PrimarySite;
        private bool _CurrentSite;

        /// <summary>
        /// The name of the site
        /// </summary>
        public string Name
        {
            get { return _Name; }
        }

        /// <summary>
        /// The site identifier
        /// </summary>
        public string Id
        {
            get { return _Id; }
        }

        public string Telephone
        {
            get { return _Telephone; }
        }

        public string Fax
        {
            get { return _Fax; }
        }

        public string Email
        {
            get { return _Email; }
        }

        public AbstractAddress Address
        {
            get { return _Address; }
        }

        /// <summary>
        /// Whether this is the primary Site
        /// </summary>
        public bool PrimarySite
        {
            get { return _PrimarySite; }
        }

        /// <summary>
        /// Is this the current site
        /// </summary>
        public bool CurrentSite
        {
            get { return _CurrentSite; }
        }

        public void LoadValues(System.Xml.XmlElement el)
        {
            _Name = Parser.GetValue(el, "Name", null);
            // The XML name is "ID" in capitals, although the property is named Id.
            _Id = Parser.GetValue(el, "ID", null);
            _Telephone = Parser.GetValue(el, "Telephone", null);
            _Fax = Parser.GetValue(el, "Fax", null);
            _Email = Parser.GetValue(el, "Email", null);

            // Only builds an address object when the element exists, so callers must check Address
            // for null.
            var a = Parser.GetElement(el, "Address", null);

            if (a is null)
            {
                _Address = null;
            }
            else
            {
                _Address = new AbstractAddress();
                _Address.LoadValues((XmlElement)a);
            }

            // These flags depend only on whether the element exists, and its content is ignored.
            // For example, <PrimarySite>false</PrimarySite> still gives true, and a missing
            // element gives false.
            _PrimarySite = Parser.GetElement(el, "PrimarySite", null) != null;
            _CurrentSite = Parser.GetElement(el, "CurrentSite", null) != null;
        }
    }
}
