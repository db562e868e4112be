// Stand-in for the TPP SystmOne desktop client's integration server: the TCP service that
// calvovio.library.TPP_SystmOne_GPSOC_Desktop_API sends "ClientIntegrationRequest" XML to and reads one
// "ClientIntegrationResponse" line from (UTF-8, ending "\r\n"; failures as <Response><ErrorMessage>).
// It listens on 127.0.0.1:<port> (first argument) and answers PatientSearch, GetPatientRecord, GetCurrentActivity,
// IsPatientRetrieved, GetOrganisationMetaData, GetDiary, GetAppointmentSlots, UpdatePatientRecord and GetDocument
// from its own small practice (two sites, three staff, three patients, today's appointment slots). Bookings,
// status changes, filed events and documents and the open record are kept in memory while it runs; the device ids it
// issues are kept in %TEMP%/SystmOneServer.devices too, so that they stay known when it starts again, as SystmOne keeps
// a device it has registered. While listening it writes its port to %TEMP%/SystmOneServer.port, the sign that
// "SystmOne is running".
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;

namespace SystmOneServer
{
    /// <summary>
    /// Builds its state once from the embedded practice XML: each Clinic element is expanded into
    /// today's slots, and each Booked element becomes an appointment tied to the matching slot. A
    /// background thread accepts connections and serves each client on a thread of its own. Serve
    /// cuts the byte stream into requests at the closing tag. Answer takes a lock on the slot list
    /// while it reads and changes the shared lists, the open record and the device set, and
    /// dispatches on the Function name. A Fault or any other exception thrown by a handler is
    /// turned into an ErrorMessage response.
    /// </summary>
    public class Server : IDisposable
    {
        public static readonly string PortFile = Path.Combine(Path.GetTempPath(), "SystmOneServer.port");
        public static readonly string DevicesFile = Path.Combine(Path.GetTempPath(), "SystmOneServer.devices");

        public static void Main(string[] args)
        {
            using (new Server(int.Parse(args[0])))
            {
                Console.WriteLine("SystmOne stand-in listening on 127.0.0.1:" + args[0]);
                Thread.Sleep(Timeout.Infinite);
            }
        }

        private const string EndTag = "</ClientIntegrationRequest>";
        private const string DateTimeFormat = "yyyy-MM-ddTHH:mm:ss";

        private const string Practice = @"<Data>
 <LoggedOnUser>drsmith</LoggedOnUser>
 <Patient><Identity><NHSNumber>9990000018</NHSNumber></Identity><Demographics><Title>Mrs</Title><FirstName>Jane</FirstName><MiddleNames>Anne</MiddleNames><Surname>Doe</Surname><KnownAs>Janie</KnownAs><DateOfBirth>1980-04-12</DateOfBirth><Sex>F</Sex>
  <Address><HouseNumber>12</HouseNumber><Road>High Street</Road><Town>Testford</Town><County>Testshire</County><Postcode>TE1 1AA</Postcode></Address>
  <HomeTelephone>01234 567890</HomeTelephone><MobileTelephone>07700 900001</MobileTelephone><WorkTelephone>01234 500000 ext12</WorkTelephone><EmailAddress>jane.doe@example.com</EmailAddress><SMSConsent>Yes</SMSConsent><UsualGPUserName>drsmith</UsualGPUserName></Demographics></Patient>
 <Patient><Identity><NHSNumber>9990000026</NHSNumber></Identity><Demographics><Title>Mr</Title><FirstName>John</FirstName><Surname>Smith</Surname><DateOfBirth>1975-09-30</DateOfBirth><Sex>M</Sex>
  <Address><HouseName>Rose House</HouseName><HouseNumber>5</HouseNumber><Road>Mill Lane</Road><Town>Testford</Town><Postcode>TE1 2BB</Postcode></Address>
  <MobileTelephone>07700 900002</MobileTelephone><SMSConsent>No</SMSConsent><UsualGPUserName>drsmith</UsualGPUserName></Demographics></Patient>
 <Patient><Identity><NHSNumber>9990000034</NHSNumber></Identity><Demographics><Title>Miss</Title><FirstName>Amy</FirstName><Surname>Patel</Surname><DateOfBirth>2001-01-05</DateOfBirth><Sex>F</Sex>
  <Address><HouseNumber>7</HouseNumber><Road>Park Road</Road><Town>Otherton</Town><Postcode>TE2 3CC</Postcode></Address>
  <HomeTelephone>01234 111222</HomeTelephone><UsualGPUserName>nursejones</UsualGPUserName></Demographics></Patient>
 <Site><Name>Main Surgery</Name><ID>S1</ID><Telephone>01234 500000</Telephone><Email>main@example.com</Email>
  <Address><HouseName>Health Centre</HouseName><Road>Station Road</Road><Town>Testford</Town><Postcode>TE1 9ZZ</Postcode></Address><PrimarySite/><CurrentSite/></Site>
 <Site><Name>Branch Surgery</Name><ID>S2</ID><Telephone>01234 600000</Telephone>
  <Address><HouseNumber>1</HouseNumber><Road>Green Lane</Road><Town>Otherton</Town><Postcode>TE2 8YY</Postcode></Address></Site>
 <User><Title>Dr</Title><FirstName>Alice</FirstName><MiddleNames>Mary</MiddleNames><Surname>Smith</Surname><UserName>drsmith</UserName><Gender>F</Gender><Role>GP</Role><RoleCode>R0260</RoleCode><NationalID>G1234567</NationalID><NationalIDType>GMC</NationalIDType><AccessRights><Access>Sees Patients</Access></AccessRights></User>
 <User><Title>Ms</Title><FirstName>Bethan</FirstName><Surname>Jones</Surname><UserName>nursejones</UserName><Gender>F</Gender><Role>Practice Nurse</Role><RoleCode>R0570</RoleCode><NationalID>01A2345B</NationalID><NationalIDType>NMC</NationalIDType><AccessRights><Access>Sees Patients</Access></AccessRights></User>
 <User><Title>Mr</Title><FirstName>Carl</FirstName><Surname>Brown</Surname><UserName>reception1</UserName><Gender>M</Gender><Role>Receptionist</Role><RoleCode>R8001</RoleCode><AccessRights/></User>
 <SlotType>Routine</SlotType><SlotType>Telephone</SlotType><SlotType>Nurse Appointment</SlotType>
 <Clinic Start='09:00' Slots='8' Minutes='15' SlotType='Routine'><UserName>drsmith</UserName><SiteName>Main Surgery</SiteName><ClinicType>GP Clinic</ClinicType></Clinic>
 <Clinic Start='14:00' Slots='4' Minutes='10' SlotType='Telephone'><UserName>drsmith</UserName><SiteName>Main Surgery</SiteName><ClinicType>Telephone Clinic</ClinicType></Clinic>
 <Clinic Start='10:00' Slots='6' Minutes='20' SlotType='Nurse Appointment'><UserName>nursejones</UserName><SiteName>Branch Surgery</SiteName><ClinicType>Nurse Clinic</ClinicType></Clinic>
 <Booked NHSNumber='9990000018' UserName='drsmith' Time='09:00'/>
 <Booked NHSNumber='9990000026' UserName='nursejones' Time='10:20'/>
 <Booked NHSNumber='9990000034' UserName='nursejones' Time='10:00' Status='Finished'/>
</Data>";

        private static readonly string[] Statuses = { "booked", "arrived", "waiting", "in progress", "finished", "did not attend",
            "patient walked out", "cancelled by patient", "cancelled by unit", "cancelled due to death", "cancelled by other service" };

        private class Slot { public XmlElement Clinic; public string Type; public DateTime Start; public int Minutes; }
        private class Appointment { public string Uid, Patient, Status; public Slot Slot; }
        private class Filed { public string Patient; public DateTime Entered; public XmlElement Event; }
        private class Document { public string Patient, Name; public byte[] Data; }
        private class Fault : Exception { public Fault(string message) : base(message) { } }

        private readonly XmlElement _data;
        private readonly List<Slot> _slots = new List<Slot>();
        private readonly List<Appointment> _appointments = new List<Appointment>();
        private readonly List<Filed> _events = new List<Filed>();
        private readonly Dictionary<string, Document> _documents = new Dictionary<string, Document>();
        private readonly HashSet<string> _devices = new HashSet<string>();
        private XmlElement _openPatient;
        private int _lastUid;
        private readonly TcpListener _listener;
        private readonly int _port;

        public Server(int port)
        {
            var doc = new XmlDocument();
            doc.LoadXml(Practice);
            _data = doc.DocumentElement;
            foreach (XmlElement c in _data.SelectNodes("Clinic"))
                for (int i = 0; i < int.Parse(c.GetAttribute("Slots")); i++)
                {
                    int minutes = int.Parse(c.GetAttribute("Minutes"));
                    var start = DateTime.Today + TimeSpan.Parse(c.GetAttribute("Start")) + TimeSpan.FromMinutes(i * minutes);
                    _slots.Add(new Slot { Clinic = c, Type = c.GetAttribute("SlotType"), Start = start, Minutes = minutes });
                }
            foreach (XmlElement b in _data.SelectNodes("Booked"))
                _appointments.Add(new Appointment { Uid = NewUid("A"), Patient = b.GetAttribute("NHSNumber"), Status = b.HasAttribute("Status") ? b.GetAttribute("Status") : "Booked",
                    Slot = _slots.First(s => Text(s.Clinic, "UserName") == b.GetAttribute("UserName") && s.Start.TimeOfDay == TimeSpan.Parse(b.GetAttribute("Time"))) });

            if (File.Exists(DevicesFile))
                _devices.UnionWith(File.ReadAllLines(DevicesFile));
            _port = port;
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            File.WriteAllText(PortFile, port.ToString());
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        var client = _listener.AcceptTcpClient();
                        new Thread(() => Serve(client)) { IsBackground = true }.Start();
                    }
                }
                catch (SocketException) { }    // listener stopped
                catch (ObjectDisposedException) { }
            }) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Stop();
            if (File.Exists(PortFile) && File.ReadAllText(PortFile) == _port.ToString())
                File.Delete(PortFile);
        }

        /// <summary>Reads requests (one XML document each, no separator) and writes one reply line per request.</summary>
        private void Serve(TcpClient client)
        {
            using (client)
            {
                var stream = client.GetStream();
                var decoder = Encoding.UTF8.GetDecoder();
                var text = new StringBuilder();
                var bytes = new byte[4096];
                var chars = new char[4096];
                int n;
                try
                {
                    while ((n = stream.Read(bytes, 0, bytes.Length)) > 0)
                    {
                        text.Append(chars, 0, decoder.GetChars(bytes, 0, n, chars, 0));
                        int end;
                        while ((end = text.ToString().IndexOf(EndTag, StringComparison.Ordinal)) >= 0)
                        {
                            string request = text.ToString(0, end + EndTag.Length).TrimStart('\uFEFF', ' ', '\r', '\n', '\t');
                            text.Remove(0, end + EndTag.Length);
                            byte[] reply = new UTF8Encoding(false).GetBytes(Answer(request) + "\r\n");
                            stream.Write(reply, 0, reply.Length);
                        }
                    }
                }
                catch (Exception) { }    // client went away or sent what is not XML: drop the connection
            }
        }

        private string Answer(string requestXml)
        {
            var rq = new XmlDocument();
            rq.LoadXml(requestXml);
            XmlElement r = rq.DocumentElement;
            XmlElement p = r["FunctionParameters"];

            var doc = new XmlDocument();
            var root = (XmlElement)doc.AppendChild(doc.CreateElement("ClientIntegrationResponse"));
            lock (_slots)
            {
                string device = Text(r, "DeviceID");
                if (string.IsNullOrEmpty(device))
                {
                    while (!_devices.Add(device = NewUid("DEVICE-"))) { }    // one issued before a restart stays another's
                    File.AppendAllText(DevicesFile, device + Environment.NewLine);
                }
                Add(root, "DeviceID", device);
                Add(root, "RequestUID", Text(r, "RequestUID"));
                Add(root, "Function", Text(r, "Function"));
                Add(root, "FunctionVersion", Text(r, "FunctionVersion"));
                Add(root, "ResponseUID", Guid.NewGuid().ToString());
                XmlElement resp = Add(root, "Response");
                try
                {
                    if (string.IsNullOrEmpty(Text(r, "APIKey")))
                        throw new Fault("No APIKey supplied");
                    if (!_devices.Contains(device))
                        throw new Fault("Unknown DeviceID " + device);
                    switch (Text(r, "Function"))
                    {
                        case "PatientSearch": PatientSearch(p, resp); break;
                        case "GetPatientRecord": GetPatientRecord(p, resp); break;
                        case "GetCurrentActivity":
                            if (_openPatient != null) Copy(resp, _openPatient["Identity"]);
                            break;
                        case "IsPatientRetrieved": Add(resp, "IsPatientRetrieved", _openPatient != null ? "true" : "false"); break;
                        case "GetOrganisationMetaData": GetOrganisationMetaData(p, resp); break;
                        case "GetDiary": GetDiary(p, resp); break;
                        case "GetAppointmentSlots": GetAppointmentSlots(p, resp); break;
                        case "UpdatePatientRecord": UpdatePatientRecord(p, resp); break;
                        case "GetDocument": GetDocument(p, resp); break;
                        default: throw new Fault("Unsupported function " + Text(r, "Function"));
                    }
                }
                catch (Exception ex)
                {
                    resp.RemoveAll();
                    Add(resp, "ErrorMessage", ex.Message);
                    Add(resp, "PermanentError", "false");
                }
            }
            // Line breaks inside values become character references, so the only CR LF sent is the terminator.
            return doc.OuterXml.Replace("\r", "&#xD;").Replace("\n", "&#xA;");
        }

        private void PatientSearch(XmlElement p, XmlElement resp)
        {
            foreach (XmlElement pt in _data.SelectNodes("Patient"))
            {
                XmlElement d = pt["Demographics"];
                if (!Matches(d, "FirstName", p, "FirstName", true) || !Matches(d, "Surname", p, "Surname", true) ||
                    !Matches(d, "DateOfBirth", p, "DateOfBirth", false) || !Matches(d, "Sex", p, "Gender", false) ||
                    !Matches(d, "Address/Postcode", p, "PostCode", true))
                    continue;
                XmlElement res = Add(resp, "Result");
                Copy(res, pt["Identity"]);
                foreach (string name in new[] { "FirstName", "MiddleNames", "Surname", "DateOfBirth", "Sex" })
                    Copy(res, d[name]);
                Add(res, "Telephone", Text(d, "HomeTelephone") ?? Text(d, "MobileTelephone"));
                Copy(res, d["Address"]);
            }
        }

        private void GetPatientRecord(XmlElement p, XmlElement resp)
        {
            XmlElement pt = FindPatient(p);
            XmlElement filter = p["Filter"];
            Copy(resp, pt["Identity"]);
            if (filter == null || filter["Demographics"] != null)
                Copy(resp, pt["Demographics"]);

            // Filter switch -> clinical entry element it asks for.
            var wanted = new Dictionary<string, string> { { "Attachments", "Attachment" }, { "Letters", "Letter" }, { "ClinicalCodes", "ClinicalCode" }, { "Narrative", "Narrative" } }
                .Where(w => filter == null || filter[w.Key] != null).Select(w => w.Value).ToList();
            if (wanted.Count > 0)
            {
                XmlElement clinical = Add(resp, "Clinical");
                DateTime minEntry = filter?["MinEntryDate"] == null ? DateTime.MinValue : ParseDate(Text(filter, "MinEntryDate"));
                foreach (Filed f in _events.Where(e => e.Patient == Id(pt) && e.Entered.Date >= minEntry.Date))
                {
                    var ev = (XmlElement)resp.OwnerDocument.ImportNode(f.Event, true);
                    foreach (XmlElement entry in ev.ChildNodes.Cast<XmlElement>().Where(e => !wanted.Contains(e.Name)).ToList())
                        ev.RemoveChild(entry);
                    if (ev.HasChildNodes)
                        clinical.AppendChild(ev);
                }
            }
            if (p["LeaveRecordOpen"] != null)
                _openPatient = pt;
            Add(resp, "RecordState", _openPatient == pt ? "Open" : "Closed");
        }

        private void GetOrganisationMetaData(XmlElement p, XmlElement resp)
        {
            foreach (XmlElement site in _data.SelectNodes("Site"))
                Copy(resp, site);
            foreach (XmlElement user in _data.SelectNodes("User"))
                if (p["LoggedOnUserOnly"] == null || Text(user, "UserName") == Text(_data, "LoggedOnUser"))
                    Copy(resp, user);
            foreach (XmlElement slotType in _data.SelectNodes("SlotType"))
                Copy(resp, slotType);
        }

        private void GetDiary(XmlElement p, XmlElement resp)
        {
            if (p["Appointments"] == null)
                return;
            var inDiary = _appointments.Where(a => InRange(a.Slot, p, false)).OrderBy(a => a.Slot.Start);
            foreach (var byPatient in inDiary.GroupBy(a => a.Patient))
            {
                XmlElement pt = _data.SelectNodes("Patient").Cast<XmlElement>().First(x => Id(x) == byPatient.Key);
                XmlElement result = Add(resp, "Result");
                Copy(result, pt["Identity"]);
                Copy(result, pt["Demographics"]);
                foreach (Appointment a in byPatient)
                {
                    XmlElement appt = Add(result, "Appointment");
                    AddClinic(appt, a.Slot.Clinic, new[] { a.Slot });
                    Add(appt, "AppointmentUID", a.Uid);
                    Add(appt, "Status", a.Status);
                }
            }
        }

        private void GetAppointmentSlots(XmlElement p, XmlElement resp)
        {
            var free = _slots.Where(s => InRange(s, p, true) && IsFree(s));
            foreach (var byClinic in free.GroupBy(s => s.Clinic))
                AddClinic(resp, byClinic.Key, byClinic);
        }

        private void UpdatePatientRecord(XmlElement p, XmlElement resp)
        {
            XmlElement pt = FindPatient(p);
            Copy(resp, pt["Identity"]);
            foreach (XmlElement ev in p.SelectNodes("Clinical/Event"))
            {
                XmlElement filed = _data.OwnerDocument.CreateElement("Event");
                filed.SetAttribute("EventUID", NewUid("E"));
                filed.SetAttribute("DateTime", ev.HasAttribute("DateTime") ? ev.GetAttribute("DateTime") : DateTime.Now.ToString(DateTimeFormat, CultureInfo.InvariantCulture));
                if (ev.HasAttribute("UserName"))
                    filed.SetAttribute("UserName", ev.GetAttribute("UserName"));
                foreach (XmlElement entry in ev.ChildNodes)
                {
                    if (entry.Name == "Attachment" && entry["DocumentPath"] != null)
                    {
                        // The client leaves the file on disk for the length of the request; SystmOne files a copy.
                        string path = Text(entry, "DocumentPath");
                        var document = new Document { Patient = Id(pt), Name = Path.GetFileName(path), Data = File.ReadAllBytes(path) };
                        string documentUid = NewUid("DOC");
                        _documents.Add(documentUid, document);
                        XmlElement att = Add(filed, "Attachment");
                        Add(att, "FileName", document.Name);
                        Add(att, "FileSize", document.Data.Length.ToString());
                        Add(att, "DocumentUID", documentUid);
                        Add(att, "Comments", Text(entry, "Comments"));
                    }
                    else if (entry.Name == "Attachment")
                    {
                        XmlElement att = Add(filed, "Attachment");
                        Add(att, "URL", Text(entry, "Url"));
                        Add(att, "Comments", Text(entry, "Comments"));
                    }
                    else
                        Copy(filed, entry);
                }
                _events.Add(new Filed { Patient = Id(pt), Entered = DateTime.Now, Event = filed });
                Add(resp, "EventUID", filed.GetAttribute("EventUID"));
            }

            XmlElement appt = (XmlElement)p.SelectSingleNode("NonClinical/Appointment");
            if (appt?["Clinic"] != null)
            {
                XmlElement c = appt["Clinic"];
                DateTime start = ParseDate(Text(c, "Slot/DateTimeStart"));
                Slot slot = _slots.FirstOrDefault(s => IsFree(s) && s.Start == start && s.Type == Text(c, "Slot/SlotType") &&
                    new[] { "UserName", "SiteName", "ClinicType" }.All(f => Text(s.Clinic, f) == Text(c, f)));
                if (slot == null)
                    throw new Fault("No free slot for " + Text(c, "UserName") + " at " + Text(c, "Slot/DateTimeStart"));
                var booked = new Appointment { Uid = NewUid("A"), Patient = Id(pt), Status = "Booked", Slot = slot };
                _appointments.Add(booked);
                Add(resp, "AppointmentUID", booked.Uid);
            }
            if (appt?["Status"] != null)
            {
                Appointment a = _appointments.FirstOrDefault(x => x.Uid == Text(appt, "AppointmentUID") && x.Patient == Id(pt));
                if (a == null)
                    throw new Fault("No appointment " + Text(appt, "AppointmentUID") + " for this patient");
                if (!Statuses.Contains(Text(appt, "Status").ToLowerInvariant()))
                    throw new Fault("Unknown appointment status " + Text(appt, "Status"));
                a.Status = Text(appt, "Status");
                Add(resp, "AppointmentUID", a.Uid);
            }
            Add(resp, "RecordState", _openPatient == pt ? "Open" : "Closed");
        }

        private void GetDocument(XmlElement p, XmlElement resp)
        {
            XmlElement pt = FindPatient(p);
            Document document;
            if (!_documents.TryGetValue(Text(p, "DocumentUID") ?? "", out document) || document.Patient != Id(pt))
                throw new Fault("No document " + Text(p, "DocumentUID") + " for this patient");
            string file = Path.Combine(Text(p, "WriteTo"), document.Name);
            File.WriteAllBytes(file, document.Data);
            Add(resp, "DocumentFile", file);
            if (p["LeaveRecordOpen"] != null)
                _openPatient = pt;
            Add(resp, "RecordState", _openPatient == pt ? "Open" : "Closed");
        }

        // ---- helpers -------------------------------------------------------------------------------

        private XmlElement FindPatient(XmlElement p)
        {
            string nhs = Text(p, "Identity/NHSNumber");
            XmlElement pt = _data.SelectNodes("Patient").Cast<XmlElement>().FirstOrDefault(x => Id(x) == nhs);
            if (pt == null)
                throw new Fault(nhs == null ? "No Patient found for PseudoNumber " + Text(p, "Identity/PseudoNumber") : "No Patient found for NHSNumber " + nhs);
            return pt;
        }

        private bool IsFree(Slot s) => !_appointments.Any(a => a.Slot == s && !a.Status.StartsWith("cancelled", StringComparison.OrdinalIgnoreCase));

        /// <summary>Date range and the UserName/SiteName (and for free slots ClinicType/SlotType) lists of a request.</summary>
        private static bool InRange(Slot s, XmlElement p, bool slotFilters)
        {
            if (p["MinDateTime"] != null && s.Start < ParseDate(Text(p, "MinDateTime")))
                return false;
            if (p["MaxDateTime"] != null && s.Start > ParseDate(Text(p, "MaxDateTime")))
                return false;
            var lists = new List<KeyValuePair<string, string>> { new KeyValuePair<string, string>("UserName", Text(s.Clinic, "UserName")), new KeyValuePair<string, string>("SiteName", Text(s.Clinic, "SiteName")) };
            if (slotFilters)
                lists.AddRange(new[] { new KeyValuePair<string, string>("ClinicType", Text(s.Clinic, "ClinicType")), new KeyValuePair<string, string>("SlotType", s.Type) });
            return lists.All(l => p[l.Key] == null || p.SelectNodes(l.Key).Cast<XmlElement>().Any(e => e.InnerText == l.Value));
        }

        private static void AddClinic(XmlElement parent, XmlElement clinic, IEnumerable<Slot> slots)
        {
            XmlElement c = Add(parent, "Clinic");
            foreach (string name in new[] { "UserName", "SiteName", "ClinicType" })
                Copy(c, clinic[name]);
            foreach (Slot s in slots)
            {
                XmlElement slot = Add(c, "Slot");
                Add(slot, "SlotType", s.Type);
                Add(slot, "DateTimeStart", s.Start.ToString(DateTimeFormat, CultureInfo.InvariantCulture));
                Add(slot, "Duration", s.Minutes.ToString());
            }
        }

        private static bool Matches(XmlElement d, string path, XmlElement p, string parameter, bool prefix)
        {
            string wanted = Text(p, parameter);
            if (string.IsNullOrEmpty(wanted))
                return true;
            string value = Text(d, path) ?? "";
            return prefix ? value.StartsWith(wanted, StringComparison.OrdinalIgnoreCase) : string.Equals(value, wanted, StringComparison.OrdinalIgnoreCase);
        }

        private static DateTime ParseDate(string s) =>
            DateTime.ParseExact(s, new[] { DateTimeFormat, "yyyy-MM-dd" }, CultureInfo.InvariantCulture, DateTimeStyles.None);

        private string NewUid(string prefix) => prefix + (++_lastUid).ToString("D6");

        private static string Id(XmlElement patient) => Text(patient, "Identity/NHSNumber");

        private static string Text(XmlElement el, string path) => el?.SelectSingleNode(path)?.InnerText;

        private static XmlElement Add(XmlElement parent, string name, string text = null)
        {
            XmlElement el = parent.OwnerDocument.CreateElement(name);
            if (text != null)
                el.InnerText = text;
            return (XmlElement)parent.AppendChild(el);
        }

        private static void Copy(XmlElement parent, XmlElement el)
        {
            if (el != null)
                parent.AppendChild(parent.OwnerDocument.ImportNode(el, true));
        }
    }
}
