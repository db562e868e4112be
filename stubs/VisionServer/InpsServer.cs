// Stand-in for the Vision practice server (the VcCom session named "INPS Server"), which is not to be
// had here. It answers the requests sent to it through the VcCom messaging stand-in (VCCOMLib), in this
// process, from its own small appointment book for one day. A request is
// "Function|key~value|key~value…"; the answer goes back to the sender's name as
// "xml~<answer>|request_id~N" or "error~<text>|request_id~N".
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using VCCOMLib.tlb;

namespace VisionServer
{
    public class InpsServer : IDisposable
    {
        public const string ServerName = "INPS Server";
        public const string Version = "2";
        private const string RequestDateFormat = "dd/MM/yyyy HH:mm:ss";

        private class Patient
        {
            public string Id, Title, Forename, Surname, Sex;
            public DateTime Dob;
        }

        private class Slot
        {
            public string Id, SessionId, Owner, Notes, Comment, State;
            public DateTime Start;
            public int Duration;
            public Patient Patient;
        }

        private readonly List<Slot> _slots = new List<Slot>();
        private VcComSession _session;

        public InpsServer() : this(DateTime.Now)
        {
        }

        /// <summary>
        /// The day's book around the given time: one session of eight 15-minute slots from the
        /// hour before, all booked; the first patient has arrived already.
        /// </summary>
        public InpsServer(DateTime around)
        {
            var patients = new[]
            {
                new Patient { Id = "1001", Title = "Mrs", Forename = "Ada", Surname = "Fernley", Sex = "F", Dob = new DateTime(1954, 3, 2) },
                new Patient { Id = "1002", Title = "Mr", Forename = "Owen", Surname = "Talbrook", Sex = "M", Dob = new DateTime(1987, 11, 19) },
                new Patient { Id = "1003", Title = "Ms", Forename = "Rhian", Surname = "Cole", Sex = "F", Dob = new DateTime(2001, 7, 30) },
                new Patient { Id = "1004", Title = "Mr", Forename = "Idris", Surname = "Penhale", Sex = "M", Dob = new DateTime(1962, 1, 8) },
            };
            DateTime first = around.Date.AddHours(around.Hour - 1);
            for (int i = 0; i < 8; i++)
            {
                _slots.Add(new Slot
                {
                    Id = (5001 + i).ToString(CultureInfo.InvariantCulture),
                    SessionId = "301",
                    Owner = i < 4 ? "G101" : "G102",
                    Start = first.AddMinutes(15 * i),
                    Duration = 15,
                    Notes = i % 3 == 0 ? "Review" : "",
                    Comment = "",
                    State = i == 0 ? "Arrived" : "",
                    Patient = patients[i % patients.Length]
                });
            }

            _session = new VcComSession { name = ServerName };
            _session.Receive += Answer;
        }

        public void Dispose()
        {
            if (_session == null) return;
            _session.Receive -= Answer;
            _session.name = null;
            _session = null;
        }

        private void Answer(string name, string id, string message)
        {
            string[] parts = message.Split('|');
            var fields = new Dictionary<string, string>();
            foreach (string part in parts.Skip(1))
            {
                int at = part.IndexOf('~');
                if (at > 0) fields[part.Substring(0, at)] = part.Substring(at + 1);
            }
            string requestId;
            if (!fields.TryGetValue("request_id", out requestId)) return; // nothing to answer to

            string answer;
            try
            {
                answer = "xml~" + Run(parts[0], fields).ToString(SaveOptions.DisableFormatting);
            }
            catch (Exception ex)
            {
                answer = "error~" + ex.Message;
            }
            _session?.SendToName(name, answer + "|request_id~" + requestId);
        }

        private XElement Run(string function, Dictionary<string, string> fields)
        {
            switch (function)
            {
                case "AreYouRunningAndUTD":
                    if (Field(fields, "version") != Version) throw new Exception("Client version " + Field(fields, "version") + " is out of date, version " + Version + " needed");
                    return new XElement("running", new XAttribute("version", Version));
                case "GetTodaysSlots":
                    return new XElement("slots", Within(fields).Select(ToXml));
                case "ArriveAppointment":
                    string appointmentId = Field(fields, "appointment_id");
                    Slot slot = Within(fields).FirstOrDefault(s => s.Id == appointmentId);
                    if (slot == null) throw new Exception("Appointment " + appointmentId + " not found");
                    slot.State = "Arrived";
                    return ToXml(slot);
                default:
                    throw new Exception("Unknown function " + function);
            }
        }

        private IEnumerable<Slot> Within(Dictionary<string, string> fields)
        {
            DateTime from = DateTime.ParseExact(Field(fields, "start_date"), RequestDateFormat, CultureInfo.InvariantCulture);
            DateTime to = DateTime.ParseExact(Field(fields, "end_date"), RequestDateFormat, CultureInfo.InvariantCulture);
            return _slots.Where(s => s.Start >= from && s.Start <= to).ToList();
        }

        private static string Field(Dictionary<string, string> fields, string key)
        {
            string value;
            if (!fields.TryGetValue(key, out value)) throw new Exception("Value for " + key + " not supplied");
            return value;
        }

        private static XElement ToXml(Slot s)
        {
            return new XElement("slot",
                new XElement("id", s.Id),
                new XElement("datetime", s.Start.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)),
                new XElement("duration", s.Duration),
                new XElement("session_id", s.SessionId),
                new XElement("owner", s.Owner),
                new XElement("state", s.State),
                new XElement("notes", s.Notes),
                new XElement("comment", s.Comment),
                new XElement("patient",
                    new XElement("id", s.Patient.Id),
                    new XElement("title", s.Patient.Title),
                    new XElement("forename", s.Patient.Forename),
                    new XElement("surname", s.Patient.Surname),
                    new XElement("sex", s.Patient.Sex),
                    new XElement("dob", s.Patient.Dob.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))));
        }
    }
}
