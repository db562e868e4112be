/*
 * Reads one user's name fields, user name, gender, role, national ID and access rights from an XML
 * element. The rights object stores each Access value in lower case and answers lookups through an
 * indexer, so checks ignore case.
 */
using System.Xml;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Information about a user as returned from a call to the 
    /// GetOrganiationMetaData method in the web service
    /// </summary>
    internal class GetOrganisationMetaData_User
    {
        private string _Title;
        private string _FirstName;
        private string _MiddleNames;
        private string _Surname;
        private string _UserName;
        private string _Gender;
        private string _Role;
        private string _RoleCode;
        private string _NationalID;
        private string _NationalIDType;
        private GetOrganisationMetaData_UserAccessRights _AccessRights;

        
        public string Title
        {
            get { return _Title; }
        }
        public string FirstName
        {
            get { return _FirstName; }
        }
        public string MiddleNames
        {
            get { return _MiddleNames; }
        }
        public string Surname
        {
            get { return _Surname; }
        }
        public string UserName
        {
            get { return _UserName; }
        }
        public string Gender
        {
            get { return _Gender; }
        }
        public string Role
        {
            get { return _Role; }
        }
        public string RoleCode
        {
            get { return _RoleCode; }
        }
        public string NationalID
        {
            get { return _NationalID; }
        }
        public string NationalIDType
        {
            get { return _NationalIDType; }
        }
        public GetOrganisationMetaData_UserAccessRights AccessRights
        {
            get { return _AccessRights; }
        }

        /// <summary>
        /// Each text field passes null as the parser's fallback, so an absent child is meant to
        /// leave that property null.
        /// </summary>
        public void LoadValues(System.Xml.XmlElement el)
        {
            _Title = Parser.GetValue(el, "Title", null);
            _FirstName = Parser.GetValue(el, "FirstName", null);
            _MiddleNames = Parser.GetValue(el, "MiddleNames", null);
            _Surname = Parser.GetValue(el, "Surname", null);
            _UserName = Parser.GetValue(el, "UserName", null);
            _Gender = Parser.GetValue(el, "Gender", null);
            _Role = Parser.GetValue(el, "Role", null);
            _RoleCode = Parser.GetValue(el, "RoleCode", null);
            _NationalID = Parser.GetValue(el, "NationalID", null);
            _NationalIDType = Parser.GetValue(el, "NationalIDType", null);

            // The rights object is created even when the AccessRights element is missing. In that
            // case its list stays empty, every lookup returns false, and callers never get a null
            // AccessRights.
            _AccessRights = new GetOrganisationMetaData_UserAccessRights();
            var ux = Parser.GetElement(el, "AccessRights");

            if (ux != null)
            {
                AccessRights.LoadValues((XmlElement)ux);
            }
        }
    }

    /// <summary>
    /// Details of the users rights (usually this is used to determine
    /// whether the user has a specific right, rather than hte actual values - ie use
    /// 'if UserAccessRights["canwritenotes"] then')
    /// </summary>
    internal class GetOrganisationMetaData_UserAccessRights
    {
        /// <summary>
        /// Holds every right in lower case. The constructor creates the list, so lookups work
        /// before LoadValues runs.
        /// </summary>
        private System.Collections.Generic.List<string> _Access;

        /// <summary>
        /// Creating the list here means LoadValues adds to it, and a second call would add the same
        /// rights again.
        /// </summary>
        public GetOrganisationMetaData_UserAccessRights() : base()
        {
            _Access = new System.Collections.Generic.List<string>();
        }


        /// <summary>
        /// Whether the particular right has been assigned to the user
        /// </summary>
        /// <remarks>Rights are not case sensitive</remarks>
        [System.Runtime.CompilerServices.IndexerName("Has")]
        public bool this[string s]
        {
            get
            {
                // The query is lowercased in the same way the stored values were, so
                // "CanWriteNotes" matches a stored "canwritenotes". The search is a linear scan,
                // and a null name throws at ToLower.
                return _Access.IndexOf(s.ToLower()) != -1;
            }
        }

        public void LoadValues(System.Xml.XmlElement el)
        {
            var y = Parser.GetElements(el, "Access");
            foreach (XmlNode n in y)
            {
                // Uses InnerText, so any whitespace around the right's name is kept and can stop
                // an exact match. Duplicates are kept as well.
                _Access.Add(n.InnerText.ToLower());
            }
        }
    }
}
