/*
 * Models appointment slots at two levels of detail and writes them as XML fragments.
 * AppointmentSlotInBrief writes identity, patient, start time and duration. AppointmentSlotInFull
 * overrides the writer-based ToXML, calls the base first and then appends type, session, status,
 * location, notes, times and preferred slot, so the brief elements always lead.
 * AppointmentSlotList holds either kind and wraps each one in an appointment element, so virtual
 * dispatch picks the level of detail. The string-returning ToXML methods build a writer with the
 * XML declaration omitted, while the writer overloads only emit content. The SlotStatus helpers
 * convert between status names and enum values.
 */
using System;
using System.Text;
using System.Xml;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;
using System.Globalization;

namespace calvovio.library 
{
    /// <summary>
    /// A minimal slot view; Duration is nullable so that an unknown length can still be written, as
    /// zero minutes.
    /// </summary>
    public class AppointmentSlotInBrief
    {
        private string _id;
        private string _patientId;
        private string _patientName;
        private DateTime _startTime;
        private TimeSpan? _duration;

        public AppointmentSlotInBrief() 
        {
        }

        public string Id 
        {
            get 
            {
                return _id;
            }
            set 
            {
                _id = value;
            }
        }

        public string PatientId 
        {
            get 
            {
                return _patientId;
            }
            set 
            {
                _patientId = value;
            }
        }

        public string PatientName 
        {
            get 
            {
                return _patientName;
            }
            set 
            {
                _patientName = value;
            }
        }

        public DateTime StartTime 
        {
            get 
            {
                return _startTime;
            }
            set 
            {
                _startTime = value;
            }
        }

        public TimeSpan? Duration 
        {
            get 
            {
                return _duration;
            }
            set 
            {
                _duration = value;
            }
        }

        /// <summary>
        /// Returns a standalone fragment such as &lt;appointment&gt;...&lt;/appointment&gt; with no
        /// XML declaration; the writer is closed before the builder is read so that all buffered
        /// output is in it.
        /// </summary>
        public string ToXML() 
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            System.Xml.XmlWriterSettings settings = new XmlWriterSettings();
            settings.OmitXmlDeclaration = true;
            System.Xml.XmlWriter writer = System.Xml.XmlWriter.Create(sb, settings);

            writer.WriteStartElement("appointment");
            this.ToXML(writer);
            writer.WriteEndElement();
            writer.Close();

            return sb.ToString();
        }

        /// <summary>
        /// Writes child elements only, so the caller must already have opened an enclosing element;
        /// the string overload and AppointmentSlotList each wrap it in appointment. Overrides call
        /// this first so that slot_id, patient and time elements stay at the head.
        /// </summary>
        public virtual void ToXML(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }

            System.Xml.XmlWriter oWriter = writer;

            // slot_id is written whether or not Id is set, while the two patient elements below
            // are left out entirely when their values are null.
            oWriter.WriteElementString("slot_id", this._id);
            
            if (_patientId != null)
            {
                oWriter.WriteElementString("patient_id", calvovio.library.ModCALVOVIO.CleanText(_patientId));
            }
            
            if (_patientName != null)
            {
                oWriter.WriteElementString("patient_name", calvovio.library.ModCALVOVIO.CleanText(_patientName));
            }
            
            // Invariant culture and a 24-hour pattern keep the text independent of the machine's
            // locale, e.g. a quarter past two in the afternoon gives a time part of 14:15:00; the
            // DateTimeKind is not recorded.
            oWriter.WriteElementString("start_dtg", this._startTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            // Duration goes out as total minutes in XmlConvert's culture-neutral form: 15 minutes
            // gives "15", 90 seconds gives "1.5", and a null duration gives "0".
            oWriter.WriteElementString("duration", XmlConvert.ToString(_duration.HasValue ? _duration.Value.TotalMinutes : 0.0));
            oWriter = null;
        }
    }

    /// <summary>
    /// Extends the brief slot with scheduling detail; SessionHolders and Notes are get-only
    /// collections created in the constructor, so callers fill them in place.
    /// </summary>
    public class AppointmentSlotInFull : AppointmentSlotInBrief 
    {
        /// <summary>
        /// Status defaults to NotKnown because it is the first member and so has value zero.
        /// Parsing below goes by member name, so renaming a member changes which stored strings
        /// parse.
        /// </summary>
        public enum SlotStatus 
        {
            NotKnown,
            Available,
            Unavailable,
            Booked,
            Waiting,
            BeingSeen,
            Left,
            WalkedOut,
            Cancelled,
            DNA
        }

        private string _typeId;
        private string _typeDescription;
        private string _siteId;
        private string _sessionId;
        private string _sessionDescription;
        private List<string> _sessionHolders;
        private SlotStatus _status;
        private string _waitingAreaId;
        private string _consultingRoomId;
        private Dictionary<string, string> _notes;
        private DateTime? _arrivalTime;
        private DateTime? _departureTime;
        private string _consultingStaffId;
        private string _preferredId;

        public AppointmentSlotInFull() 
        {
            _sessionHolders = new List<string>();
            _notes = new Dictionary<string, string>();
        }

        /// <summary>
        /// Parses one status name case-insensitively, e.g. "booked" gives Booked. Null or empty
        /// input throws ArgumentNullException, and an unrecognised name makes Enum.Parse throw
        /// ArgumentException.
        /// </summary>
        public static SlotStatus StringToSlotStatus(string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                throw new ArgumentNullException(s);
            }
            return (SlotStatus)Conversions.ToInteger(Enum.Parse(typeof (SlotStatus), s, true));
        }

        /// <summary>
        /// Splits s on sepChar, parses each part as StringToSlotStatus does and returns the values
        /// sorted, so "booked,available" with ',' yields [Available, Booked]. s must be non-null;
        /// an empty string splits into one empty part, which Enum.Parse rejects, and duplicates are
        /// kept.
        /// </summary>
        public static SlotStatus[] StringToSlotStatusArray(string s, char sepChar) 
        {
            List<SlotStatus> slotStatusList = new List<SlotStatus>();
            foreach (var slotDescription in s.Split(new char[]{sepChar}))
            {
                slotStatusList.Add((SlotStatus)Conversions.ToInteger(Enum.Parse(typeof (SlotStatus), slotDescription, true)));
            }
            // Sorting uses the enum's underlying values, i.e. declaration order, not the order of
            // the input.
            slotStatusList.Sort();
            return slotStatusList.ToArray();
        }

        /// <summary>
        /// Reverses StringToSlotStatusArray: [Available, Booked] with ',' gives "Available,Booked".
        /// A null array returns null and an empty array returns an empty string; items stay in the
        /// order given and are not sorted.
        /// </summary>
        public static string SlotStatusArrayToString(SlotStatus[] s, char sepChar)
        {
            if (s == null) return null;

            var stringResult = new StringBuilder();
            foreach (var status in s)
            {
                // The separator goes before every item except the first, so no leading or trailing
                // separator appears.
                if (stringResult.Length > 0) {
                    stringResult.Append(sepChar);
                }
                stringResult.Append(status.ToString());
            }
            return stringResult.ToString();
        }

        public string TypeId 
        {
            get 
            {
                return _typeId;
            }
            set 
            {
                _typeId = value;
            }
        }

        public string TypeDescription 
        {
            get 
            {
                return _typeDescription;
            }
            set 
            {
                _typeDescription = value;
            }
        }

        public string SiteId 
        {
            get 
            {
                return _siteId;
            }
            set 
            {
                _siteId = value;
            }
        }

        public string SessionId 
        {
            get 
            {
                return _sessionId;
            }
            set
            {
                _sessionId = value;
            }
        }

        public string SessionDescription 
        {
            get 
            {
                return _sessionDescription;
            }
            set 
            {
                _sessionDescription = value;
            }
        }

        /// <summary>
        /// No setter: the list created in the constructor is the one written out as staff_list.
        /// </summary>
        public List<string> SessionHolders 
        {
            get 
            {
                return _sessionHolders;
            }
        }

        public SlotStatus Status 
        {
            get 
            {
                return _status;
            }
            set 
            {
                _status = value;
            }
        }

        public string WaitingAreaId 
        {
            get 
            {
                return _waitingAreaId;
            }
            set 
            {
                _waitingAreaId = value;
            }
        }

        public string ConsultingRoomId 
        {
            get 
            {
                return _consultingRoomId;
            }
            set 
            {
                _consultingRoomId = value;
            }
        }

        /// <summary>
        /// Each key becomes the context attribute of a note element; as Dictionary keys they are
        /// unique, and enumeration order is not a guaranteed order.
        /// </summary>
        public Dictionary<string, string> Notes 
        {
            get 
            {
                return _notes;
            }
        } 

        public DateTime? ArrivalTime 
        {
            get 
            {
                return _arrivalTime;
            }
            set 
            {
                _arrivalTime = value;
            }
        }

        public DateTime? DepartureTime 
        {
            get 
            {
                return _departureTime;
            }
            set 
            {
                _departureTime = value;
            }
        }

        public string ConsultingStaffId 
        {
            get 
            {
                return _consultingStaffId;
            }
            set 
            {
                _consultingStaffId = value;
            }
        }

        /// <summary>
        /// Written to XML only when it is non-empty and differs from the slot's own Id.
        /// </summary>
        public string PreferredSlotId
        {
            get 
            {
                return _preferredId;
            }
            set 
            {
                _preferredId = value;
            }
        }

        /// <summary>
        /// Appends full detail after the brief elements written by the base call; the caller still
        /// owns the enclosing appointment element.
        /// </summary>
        public override void ToXML(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }

            base.ToXML(writer);

            XmlWriter w = writer;

            // The type and session groups are nested elements with their own id and description
            // children, written even when those values are null.
            w.WriteStartElement("type");
            w.WriteElementString("id", this._typeId);
            w.WriteElementString("description", ModCALVOVIO.CleanText(this._typeDescription));
            w.WriteEndElement();
            
            w.WriteElementString("site_id", this._siteId);
            
            w.WriteStartElement("session");
            w.WriteElementString("id", this._sessionId);
            w.WriteElementString("description", ModCALVOVIO.CleanText(this._sessionDescription));
            // staff_list is always present, and is empty when there are no session holders.
            w.WriteStartElement("staff_list");
            foreach (var staffId in _sessionHolders)
            {
                w.WriteElementString("staff_id", staffId);
            }
            w.WriteEndElement();
            w.WriteEndElement();

            // Status is written as its enum member name, which is the form StringToSlotStatus
            // reads back.
            w.WriteElementString("status", this._status.ToString());
            
            if (_waitingAreaId != null)
            {
                w.WriteElementString("waiting_area_id", _waitingAreaId);
            }
            if (_consultingRoomId != null)
            {
                w.WriteElementString("consulting_room_id", _consultingRoomId);
            }

            w.WriteStartElement("note_list");
            foreach (KeyValuePair<string, string> oNote in _notes)
            {
                w.WriteStartElement("note");
                w.WriteAttributeString("context", oNote.Key);
                // A note with a null value still produces an empty note element that carries its
                // context attribute.
                if (oNote.Value != null)
                {
                    w.WriteValue(ModCALVOVIO.CleanText(oNote.Value));
                }
                w.WriteEndElement();
            }
            w.WriteEndElement();

            // Unlike the optional ids above, arrival_dtg and departure_dtg are always emitted,
            // with a null value when unset, in the same invariant format as start_dtg.
            w.WriteElementString("arrival_dtg", _arrivalTime.HasValue ? _arrivalTime.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : null);
            w.WriteElementString("departure_dtg", _departureTime.HasValue ? _departureTime.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : null);

            if (_consultingStaffId != null) {
                w.WriteElementString("consulting_staff_id", _consultingStaffId);
            }
            // An ordinal comparison treats a preferred id equal to Id as redundant: Id "S1" with
            // PreferredSlotId "S1" writes nothing, while "s1" would be written.
            if (!string.IsNullOrEmpty(_preferredId) && string.CompareOrdinal(_preferredId, Id) != 0)
            {
                w.WriteElementString("preferred_slot_id", _preferredId);
            }

            w = null;
        }
    }

    /// <summary>
    /// A list of slots that may mix brief and full entries; each entry is written at its own level
    /// of detail through the virtual ToXML.
    /// </summary>
    public class AppointmentSlotList : List<AppointmentSlotInBrief>
    {
        public AppointmentSlotList() {}

        /// <summary>
        /// Produces &lt;appointment_list&gt; with one appointment child per entry and no XML
        /// declaration; an empty list gives an empty appointment_list element.
        /// </summary>
        public string ToXML()
        {
            var result = new StringBuilder();
            var settings = new XmlWriterSettings();
            settings.OmitXmlDeclaration = true;
            var writer = XmlWriter.Create(result, settings);
            ToXML(writer);
            writer.Close();
            return result.ToString();
        }

        public void ToXML(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }

            var oWriter = writer;

            oWriter.WriteStartElement("appointment_list");
            // Each entry writes its children into the appointment element opened here, because the
            // slot's writer overload does not open one itself.
            foreach(var slotBrief in this)
            {
                oWriter.WriteStartElement("appointment");
                slotBrief.ToXML(writer);
                oWriter.WriteEndElement();
            }
            oWriter.WriteEndElement();
            oWriter = null;
        }
    }
}
