/*
 * Encodes a slot booked to a patient as text and reads it back. ToString writes the slot id, a
 * hyphen, then '|'-joined parts. When BookedToUnregisteredPatient holds, the parts are the tag U
 * and the date as yyyyMMdd; otherwise they are the tag P, the date and the patient id. Parse takes
 * the slot id and the part after the hyphen as separate arguments, so the two methods must change
 * together.
 */
using System;
using System.Globalization;

namespace calvovio.library
{
    public class PatientAppointmentSlotId: AppointmentSlotIdBase
    {
        private string _PatientId;

        public string PatientId
        {
            get
            {
                return this._PatientId;
            }
            set
            {
                this._PatientId = value;
            }
        }


        /// <summary>
        /// Decided by the base class's IsIdOfUnregisteredPatient on the current PatientId; it picks
        /// which form ToString writes.
        /// </summary>
        public bool BookedToUnregisteredPatient
        {
            get
            {
                return AppointmentSlotIdBase.IsIdOfUnregisteredPatient(this.PatientId);
            }
        }

        public PatientAppointmentSlotId(string slotId, DateTime onDate, string patientId): base(slotId, onDate)
        {
            this._PatientId = patientId;
        }

        public override string ToString()
        {
            string str;
            if (this.BookedToUnregisteredPatient)
            {
                str = string.Format("{0}{1}{2}", this.SlotId, '-', string.Join("|", new string[] { "U", this.OnDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture) }));
            }
            else
            {
                str = string.Format("{0}{1}{2}", this.SlotId, '-', string.Join("|", new string[] { "P", this.OnDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture), this._PatientId }));
            }
            return str;
        }

        /// <summary>
        /// Null text throws ArgumentNullException, and every other malformed input throws a plain
        /// Exception naming the failing part.
        /// </summary>
        public static PatientAppointmentSlotId Parse(string slotId, string fromString)
        {
            PatientAppointmentSlotId patientSlotId;
            if (fromString == null)
            {
                throw new ArgumentNullException("fromString");
            }
            string[] strArrays = fromString.Split(new char[] { '|' });
            // Two parts fit the U form and three fit the P form. A U string with a third part is
            // accepted and that part is ignored.
            if ((int)strArrays.Length != 2 && (int)strArrays.Length != 3)
            {
                throw new Exception(string.Format("Should contain 2 or 3 parts separated by \"{0}\"", '|'));
            }
            // The date must be exactly yyyyMMdd under invariant culture. It is checked before the
            // tag, so a bad date fails even when the tag is also bad.
            if (!DateTime.TryParseExact(strArrays[1], "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime dateTime))
            {
                throw new Exception("2nd part is invalid");
            }
            string str = strArrays[0];
            // The tag compare is case-sensitive, so a lower-case p or u fails as 1st part invalid.
            // A U string yields a null patient id.
            if (string.Compare(str, "P", false) != 0)
            {
                if (string.Compare(str, "U", false) != 0)
                {
                    throw new Exception("1st part is invalid");
                }
                patientSlotId = new PatientAppointmentSlotId(slotId, dateTime, null);
            }
            else
            {
                // A P string needs a non-empty third part: P|<date> or P|<date>| with an empty id
                // throws.
                if (strArrays.Length < 3 || string.IsNullOrEmpty(strArrays[2]))
                {
                    throw new Exception("3rd part is invalid");
                }
                patientSlotId = new PatientAppointmentSlotId(slotId, dateTime, strArrays[2]);
            }
            return patientSlotId;
        }
    }
}
