using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace calvovio.library.domain
{
    /// <summary>
    /// One appointment session as listed by the clinical system: its slot types with the number
    /// still available, its holders, and the session XML it was read from.
    /// </summary>
    public class AppointmentSession
    {
        public string Id { get; set; }
        public string SiteId { get; set; }
        public XmlNode XmlNode { get; set; }
        public List<AppointmentSessionSlotType> SlotTypes { get; } = new List<AppointmentSessionSlotType>();
        public List<AppointmentSessionHolder> Holders { get; } = new List<AppointmentSessionHolder>();

        /// <summary>
        /// The session's day, read from its Date node (dd/MM/yyyy).
        /// </summary>
        public DateTime Date
        {
            get
            {
                return DateTime.ParseExact(XmlNode.SelectSingleNode("Date").InnerText, new[] { "dd/MM/yyyy", "d.M.yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None);
            }
        }
    }

    public class AppointmentSessionSlotType
    {
        public string TypeId { get; set; }
        public string Description { get; set; }
        public int Available { get; set; }
    }

    public class AppointmentSessionHolder
    {
        public string Id { get; set; }
        public string Name { get; set; }
    }
}
