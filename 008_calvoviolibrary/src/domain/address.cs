/*
 * Holds a postal address and its contacts, and writes them out as one address element. The element
 * carries the id as an attribute, then the text parts, then a contact_list holding whatever each
 * contact writes for itself. Callers fill the address by adding to the Contacts list.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace calvovio.library.domain
{
    /// <summary>
    /// Postal address with its own contacts (e.g. the home telephone). Position holds
    /// "latitude, longitude" as one string.
    /// </summary>
    public class address
    {
        /// <summary>
        /// Created in the constructor and never replaced, since Contacts has no setter; callers add
        /// contacts through that same list.
        /// </summary>
        private List<IContact> _contacts;

        public address()
        {
            _contacts = new List<IContact>();
        }

        public string Id { get; set; }
        public string Title { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string Address3 { get; set; }
        public string Address4 { get; set; }
        public string Address5 { get; set; }
        public string PostCode { get; set; }
        public string Country { get; set; }
        public string Position { get; set; }

        public List<IContact> Contacts
        {
            get { return _contacts; }
        }

        /// <summary>
        /// Writes one address element; text parts go through CleanText like the patient's.
        /// </summary>
        public virtual void ToXML(XmlWriter writer)
        {
            // The check comes before any element is started, so a null writer leaves nothing half
            // written.
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            else
            {
                writer.WriteStartElement("address");
                writer.WriteAttributeString("id", Id);
                // Title and Position are written exactly as set; only the address lines, postcode
                // and country pass through CleanText.
                writer.WriteElementString("title", Title);
                writer.WriteElementString("address1", ModCALVOVIO.CleanText(Address1));
                writer.WriteElementString("address2", ModCALVOVIO.CleanText(Address2));
                writer.WriteElementString("address3", ModCALVOVIO.CleanText(Address3));
                writer.WriteElementString("address4", ModCALVOVIO.CleanText(Address4));
                writer.WriteElementString("address5", ModCALVOVIO.CleanText(Address5));
                writer.WriteElementString("postcode", ModCALVOVIO.CleanText(PostCode));
                writer.WriteElementString("country", ModCALVOVIO.CleanText(Country));
                writer.WriteElementString("position", Position);
                // contact_list is written even when there are no contacts, so the element is
                // always present, empty if need be.
                writer.WriteStartElement("contact_list");
                foreach (IContact c in _contacts)
                {
                    c.ToXML(writer);
                }
                writer.WriteEndElement(); //contact_list
                // Closes address; it must follow the contact_list end above, or the contacts would
                // sit outside it.
                writer.WriteEndElement();
            }
        }
    }
}
