/*
 * Encodes a slot identified by its session and site as text and parses it back. ToString writes
 * the slot id, a hyphen, then S, the date as yyyyMMdd, the session id and the site id, joined by
 * '|'. Parse receives the slot id and the text after the hyphen separately and needs exactly those
 * four parts. The constructor rejects an empty or null session id or site id for every instance.
 */
using System;
using System.Globalization;

namespace calvovio.library
{
    public class SessionAppointmentSlotId: AppointmentSlotIdBase
    {
        private string _SessionId;

        private string _SiteId;

        public string SessionId
        {
            get
            {
                return this._SessionId;
            }
            set
            {
                this._SessionId = value;
            }
        }

        public string SiteId
        {
            get
            {
                return this._SiteId;
            }
            set
            {
                this._SiteId = value;
            }
        }

        /// <summary>
        /// The base constructor runs with slotId and onDate before these checks. Null and empty are
        /// both rejected with ArgumentNullException, so a site id of "" fails the same way as null.
        /// </summary>
        public SessionAppointmentSlotId(string slotId, DateTime onDate, string sessionId, string siteId): base(slotId, onDate)
        {
            if (string.IsNullOrEmpty(sessionId))
            {
                throw new ArgumentNullException("sessionId");
            }
            if (string.IsNullOrEmpty(siteId))
            {
                throw new ArgumentNullException("siteId");
            }
            this.SessionId = sessionId;
            this.SiteId = siteId;
        }

        public override string ToString()
        {
            return string.Format("{0}{1}{2}", this.SlotId, '-', string.Join("|", new string[] { "S", this.OnDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture), this._SessionId, this._SiteId }));
        }

        public static SessionAppointmentSlotId Parse(string slotId, string fromString)
        {
            if (fromString == null)
            {
                throw new ArgumentNullException("fromString");
            }
            string[] strArrays = fromString.Split(new char[] { '|' });
            // A string missing the site, such as S|<date>|12, has three parts and fails here.
            if ((int)strArrays.Length != 4)
            {
                throw new Exception(string.Format("Should contain 4 parts separated by \"{0}\"", '|'));
            }
            if (string.Compare(strArrays[0], "S", false) != 0)
            {
                throw new Exception("1st part is invalid");
            }
            // Parsed exactly as yyyyMMdd under invariant culture; the S tag compare above is
            // case-sensitive.
            if (!DateTime.TryParseExact(strArrays[1], "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime dateTime))
            {
                throw new Exception("2nd part is invalid");
            }
            // Empty session or site text is reported here as a plain Exception naming the part, so
            // the constructor's ArgumentNullException is never reached from Parse.
            if (string.IsNullOrEmpty(strArrays[2]))
            {
                throw new Exception("3rd part is invalid");
            }
            if (string.IsNullOrEmpty(strArrays[3]))
            {
                throw new Exception("4th part is invalid");
            }
            return new SessionAppointmentSlotId(slotId, dateTime, strArrays[2], strArrays[3]);
        }
    }
}
