/*
 * Turns LED call-in XML into PatientCallInEvent notifications and queries EMIS for appointment
 * slots and changed patients. A call-in is paired with an AppointmentNotification received within
 * 500 ms of it whose message contains the patient name. A matched call-in gets a site id from the
 * appointment sessions and an NHS number from SlotNhsNumberCache before the event is raised; an
 * unmatched one goes into QueuedEvents. RefreshSlotNhsNumberCache fills CachedAppointmentSessions,
 * SlotNhsNumberCache and PatientNhsNumberCache, so NHS numbers can appear on events only after it
 * has run. The query methods check EMIS outcome codes, strip the default namespace and parse the
 * returned XML into domain objects.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace calvovio.library
{
    public abstract partial class EmisBaseApi : cls_EMIS, IClinicalAPI
    {
        private void HandleCallInMessages(System.Xml.XmlDocument XML_API)
        {
            // A document without LedNotifyMessage/LedMessage is ignored without error, so other
            // LED message types pass through harmlessly.
            var ledMessage = XML_API.SelectSingleNode("LedNotifyMessage/LedMessage");
            if (ledMessage == null) return;

            // LineOneMessage carries the patient name and LineTwoMessage the destination; a
            // missing attribute becomes null through the null-conditional.
            string patientName  = ledMessage.Attributes.GetNamedItem("LineOneMessage")?.Value;
            string toDestination = ledMessage.Attributes.GetNamedItem("LineTwoMessage")?.Value;

            // Only presence is checked, so an empty attribute value passes; the exception quotes
            // the whole XML to help diagnosis.
            if (patientName == null || toDestination == null)
                throw new CALVOVIOException(
                    "HandleCallInMessages: Missing required fields (" +
                    $"patientName={(patientName == null ? "Nothing" : "present")}, " +
                    $"toDestination={(toDestination == null ? "Nothing" : "present")}). " +
                    $"XML: {XML_API.OuterXml}");

            var callEventArgs = new PatientCallInEventArgs(patientName, toDestination);

            // Of all notifications that match on time and name, the last in collection order wins.
            // For example, if two notifications for the same name arrive 100 ms and 300 ms from
            // the event, both match and the later-listed one is used.
            var match = AppointmentNotifications
                .Where(notif => CheckEventMatchesNotification(callEventArgs, notif))
                .LastOrDefault();

            if (match != null)
                SendPatientCallInEvent(callEventArgs, match);
            else
            {
                // Pruning before adding keeps the queue limited to events under 500 ms old, the
                // same window that matching uses.
                RemoveOldEvents();
                QueuedEvents.Add(callEventArgs);
            }
        }

        /// <summary>
        /// If the session lookup throws, the error is reported through PatientCallErrorEvent and
        /// the call-in event is still raised without a SiteId.
        /// </summary>
        private void SendPatientCallInEvent(PatientCallInEventArgs callEventArgs, AppointmentNotification notification)
        {
            if (Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(notification?.SessionId))
            {
                try
                {
                    // Tries the cached session list first and, if the id isn't there, forces a
                    // fresh fetch, which also replaces the cache.
                    var session = GetMatchedSession(notification.SessionId, true)
                               ?? GetMatchedSession(notification.SessionId, false);
                    callEventArgs.SiteId = session?.SiteId;
                }
                catch (Exception ex) { PatientCallErrorEvent?.Invoke(this, new System.IO.ErrorEventArgs(ex)); }
            }

            // The key format "sessionId|slotId" must match the one built in
            // RefreshSlotNhsNumberCache, or every lookup misses.
            string cacheKey = $"{notification.SessionId}|{notification.SlotId}";
            string nhsNumber = null;
            // A slot that isn't cached leaves nhsNumber null, so the event goes out without an NHS
            // number rather than failing.
            SlotNhsNumberCache.TryGetValue(cacheKey, out nhsNumber);
            callEventArgs.NhsNumber = nhsNumber;

            PatientCallInEvent?.Invoke(this, callEventArgs);
        }

        /// <summary>
        /// Returns null when the session list is null or no session id is exactly equal to
        /// sessionId.
        /// </summary>
        private domain.AppointmentSession GetMatchedSession(string sessionId, bool useCache = true)
        {
            var sessions = GetSoonAppointmentSessions(useCache);
            return sessions?.FirstOrDefault(session => session.Id == sessionId);
        }

        /// <summary>
        /// The cached list is reused while its timestamp is under five hours old. For example, a
        /// list cached at 09:00 serves calls until 14:00. A fresh fetch asks for today from 00:00
        /// to 06:00.
        /// </summary>
        private IEnumerable<domain.AppointmentSession> GetSoonAppointmentSessions(bool useCache = true)
        {
            if (useCache && CachedAppointmentSessions != null)
            {
                var cachedTimestamp = CachedAppointmentSessions.Item1;
                if (DateTime.Compare(cachedTimestamp.AddHours(5), DateTime.Now) > 0)
                    return CachedAppointmentSessions.Item2;
            }

            var fromDate = DateTime.Now.Date;
            var toDate   = DateTime.Now.Date.AddHours(6);
            var sessions = GetAppointmentSessions(fromDate, toDate);
            // The cache is stamped with the full current time, so its five-hour age counts from
            // this fetch.
            CachedAppointmentSessions = new Tuple<DateTime, IEnumerable<domain.AppointmentSession>>(DateTime.Now, sessions);
            return sessions;
        }

        private void RemoveOldEvents()
        {
            QueuedEvents = QueuedEvents.Where(queued =>
                (DateTime.Now - queued.EventTime).TotalMilliseconds < 500).ToList();
        }

        /// <summary>
        /// The window is symmetric: a notification may arrive up to 500 ms before or after the
        /// event. For example, received 12:00:00.200 against an event at 12:00:00.600 is 400 ms
        /// apart and matches if its message contains the name, compared case-sensitively.
        /// </summary>
        private bool CheckEventMatchesNotification(PatientCallInEventArgs eventArgs, AppointmentNotification notification)
        {
            return Math.Abs((notification.ReceivedDate - eventArgs.EventTime).TotalMilliseconds) < 500
                   && notification.Message.Contains(eventArgs.PatientName);
        }

        /// <summary>
        /// The API is given date-only strings, so whole days come back. Sessions and slots are then
        /// filtered locally against the exact local start and end times.
        /// </summary>
        private IEnumerable<domain.appointment_slot> GetAppointments(DateTime startDate, DateTime endDate, string slotType = null)
        {
            var appointment_slots = new List<domain.appointment_slot>();
            startDate = startDate.ToLocalTime();
            endDate   = endDate.ToLocalTime();

            object error = null, outcome = null;
            object appointmentSessions = null;
            string fromDate = startDate.ToString("dd/MM/yyyy");
            string toDate   = endDate.ToString("dd/MM/yyyy");

            int ret = EmisGetAppointmentSessions(strSessionID, 0, slotType, fromDate, toDate,
                      ref appointmentSessions, ref error, ref outcome);

            // A return value other than 1 means the call itself failed, before any outcome is
            // considered.
            if (ret != 1)
                throw new MISISAPIException("API Error - GetAppointmentSessions (Method)",
                    error?.ToString() ?? "");

            // Outcome -1 is handled here, so the switch's default below only sees codes other than
            // -1, 1, 2 and 3.
            if (Convert.ToInt32(outcome) == -1)
                throw new MISISAPIException("API Error - GetAppointmentSessions (Outcome)",
                    "Technical error" + (string.IsNullOrEmpty(Convert.ToString(error)) ? "" : " " + error));

            // Only outcome 1 continues. Code 3, "nothing to return", is an error here, unlike
            // get_changed_patients where it yields an empty list.
            switch (Convert.ToInt32(outcome))
            {
                case 1: break;
                case 2: throw new MISISAPIException("API Error - GetAppointmentSessions (Outcome)", "Access denied" + (string.IsNullOrEmpty(Convert.ToString(error)) ? "" : " " + error));
                case 3: throw new MISISAPIException("API Error - GetAppointmentSessions (Outcome)", "Nothing to return" + (string.IsNullOrEmpty(Convert.ToString(error)) ? "" : " " + error));
                default: throw new MISISAPIException("API Error - GetAppointmentSessions (Outcome)", "Unknown outcome code: " + outcome + (string.IsNullOrEmpty(Convert.ToString(error)) ? "" : " " + error));
            }

            // The raw XML is logged before the namespace is removed; the removal lets the
            // unprefixed XPath queries below match.
            string sessionsXml = appointmentSessions?.ToString();
            _logger?.Write(sessionsXml, "GetAppointmentSessions_out");
            sessionsXml = removeDefaultNamespaceFromXML(sessionsXml);

            var xmlDocument = new System.Xml.XmlDocument();
            try { xmlDocument.LoadXml(sessionsXml); }
            catch (Exception ex) { throw new MISISAPIException("API Error - GetAppointmentSessions (XML)", "Failed to Load the returned XML: " + ex.Message); }

            if (xmlDocument.SelectSingleNode("AppointmentSessionList") == null)
                throw new MISISAPIException("API Error - GetAppointmentSessions (XML)", "AppointmentSessionList node is missing");

            // Any exception inside the loop, including one from GetSlotsForSession, is rethrown as
            // a parsing failure.
            try
            {
                foreach (System.Xml.XmlNode item in xmlDocument.SelectNodes("AppointmentSessionList/AppointmentSession"))
                {
                    // A session is kept when it ends at or after startDate and starts at or before
                    // endDate, so any overlap counts. For example, with a range of 09:00 to 12:00,
                    // a session from 08:00 to 09:30 is kept and one from 12:30 to 14:00 is
                    // dropped.
                    if (DateTime.Compare(DateTime.SpecifyKind(CombinedDateTime(item.SelectSingleNode("Date"), item.SelectSingleNode("EndTime")), DateTimeKind.Local), startDate) >= 0 &&
                        DateTime.Compare(DateTime.SpecifyKind(CombinedDateTime(item.SelectSingleNode("Date"), item.SelectSingleNode("StartTime")), DateTimeKind.Local), endDate) <= 0)
                    {
                        var id = ModCALVOVIO.ChkXMLNode(item.SelectSingleNode("DBID"));
                        foreach (domain.appointment_slot slot in GetSlotsForSession(id, item))
                        {
                            // A null slotType accepts every type; otherwise the type must be
                            // exactly equal. The slot's start must also fall within the range,
                            // inclusive at both ends.
                            if ((slotType == null || string.CompareOrdinal(slot.TypeId, slotType) == 0) &&
                                DateTime.Compare(slot.StartTime, startDate) >= 0 &&
                                DateTime.Compare(slot.StartTime, endDate) <= 0)
                                appointment_slots.Add(slot);
                        }
                    }
                }
            }
            catch (Exception ex) { throw new MISISAPIException("API Error - GetAppointmentSessions (XML)", "Failure whilst parsing the returned XML: " + ex.Message); }

            return appointment_slots;
        }

        public IEnumerable<domain.appointment_slot> get_completed_appointments(DateTime startDate, DateTime endDate, string slotType = null)
        {
            var allOfDay = GetAppointments(startDate, endDate, slotType);
            // Of the slots in the range, only those with status Left are returned.
            return allOfDay.Where(a => a.Status == domain.appointment_slot.SlotStatus.Left);
        }

        public IEnumerable<domain.patient> get_changed_patients(DateTime since)
        {
            object error = null, outcome = null;
            string strPatients = null;

            // Only the date part of since is sent, so changes from earlier that day may also be
            // returned.
            EmisGetChangedPatients(strSessionID, since.ToString("dd/MM/yyyy"), ref strPatients, ref error, ref outcome);
            if (Convert.ToInt32(outcome) == -1)
                throw new MISISAPIException("API Error - GetChangedPatients (Outcome)", "Technical error" + (string.IsNullOrEmpty(Convert.ToString(error)) ? "" : " " + error));

            switch (Convert.ToInt32(outcome))
            {
                case 1: break;
                case 2: throw new MISISAPIException("API Error - GetChangedPatients (Outcome)", "Access denied" + (string.IsNullOrEmpty(Convert.ToString(error)) ? "" : " " + error));
                // Outcome 3 means no changes and gives an empty list rather than an exception.
                case 3: return new List<domain.patient>();
                default: throw new MISISAPIException("API Error - GetChangedPatients (Outcome)", "Unknown outcome code: " + outcome + (string.IsNullOrEmpty(Convert.ToString(error)) ? "" : " " + error));
            }

            _logger?.Write(strPatients, "GetChangedPatients_out");
            var xml = removeDefaultNamespaceFromXML(strPatients);
            var xmlDocument = new System.Xml.XmlDocument();
            try { xmlDocument.LoadXml(xml); }
            catch (Exception ex) { throw new MISISAPIException("API Error - GetAppointmentSessions (XML)", "Failed to Load the returned XML: " + ex.Message); }

            var nodes = xmlDocument.SelectNodes("PatientMatches/PatientList/Patient");
            var list  = new List<domain.patient>();

            foreach (System.Xml.XmlNode p in nodes)
            {
                var patient = NewPatientObject(p);
                patient.GUID = ModCALVOVIO.ChkXMLNode(p.SelectSingleNode("GUID"));
                // The status code is wrapped in pipes before the search, so it matches only a
                // whole entry in the pipe-delimited PatientCurrent. For example, code X is
                // searched as "|X|" and can't match inside "|XY|".
                patient.Current = PatientCurrent.IndexOf("|" + p.SelectSingleNode("CurrentStatus/Code/Value").InnerText + "|", StringComparison.Ordinal) >= 0;
                patient.RegisteredWithGPId   = ModCALVOVIO.ChkXMLNode(p.SelectSingleNode("RegisteredGpID/RefID"));
                patient.RegisteredWithGPGUID = ModCALVOVIO.ChkXMLNode(p.SelectSingleNode("RegisteredGpID/GUID"));
                patient.UsualGPId            = ModCALVOVIO.ChkXMLNode(p.SelectSingleNode("UsualGpID/RefID"));
                patient.UsualGPGUID          = ModCALVOVIO.ChkXMLNode(p.SelectSingleNode("UsualGpID/GUID"));

                // Indexing requires NewPatientObject to have created at least one address; the
                // home phone is attached to that address.
                var primaryAddress = patient.Addresses[0];

                var homePhone = ModCALVOVIO.ChkXMLNode(p.SelectSingleNode("HomeTelephone"));
                if (!string.IsNullOrEmpty(homePhone))
                {
                    var ret = ModCALVOVIO.GetTelephoneParts(homePhone);
                    // The home contact takes the address's Id, while the mobile below always gets
                    // Id "2" and sits on the patient.
                    var tc  = new domain.telephoneContact(ret) { Id = primaryAddress.Id, Title = "Home" };
                    primaryAddress.Contacts.Add(tc);
                }

                var mobile = ModCALVOVIO.ChkXMLNode(p.SelectSingleNode("Mobile"));
                if (!string.IsNullOrEmpty(mobile))
                {
                    var ret = ModCALVOVIO.GetTelephoneParts(mobile);
                    var tc  = new domain.telephoneContact(ret) { Id = "2", Title = "Mobile" };
                    patient.Contacts.Add(tc);
                }

                var email = ModCALVOVIO.ChkXMLNode(p.SelectSingleNode("Email"));
                if (!string.IsNullOrEmpty(email))
                {
                    var ec = new domain.emailContact { Title = "Primary", Address = email };
                    patient.Contacts.Add(ec);
                }

                list.Add(patient);
            }

            return list;
        }

        // ── LED cache helpers ─────────────────────────────────────────────

        private void RefreshSlotNhsNumberCache()
        {
            // Reloads today's sessions from 00:00 to 06:00, drops cache entries for sessions no
            // longer listed, then fetches slots and missing NHS numbers in parallel. Every failure
            // is reported through PatientCallErrorEvent, never thrown.
            try
            {
                var now        = DateTime.Now;
                var fromDate   = now.Date;
                var toDate     = now.Date.AddHours(6);

                IEnumerable<domain.AppointmentSession> sessions;
                // If the session fetch fails, the method returns with both caches and
                // SlotCacheInitialised left as they were.
                try { sessions = GetAppointmentSessions(fromDate, toDate); }
                catch (Exception ex) { PatientCallErrorEvent?.Invoke(this, new System.IO.ErrorEventArgs(ex)); return; }

                CachedAppointmentSessions = new Tuple<DateTime, IEnumerable<domain.AppointmentSession>>(now.Date, sessions);

                // Keys in "session|slot" form are removed when their session is no longer listed.
                // For example, with keys "S1|10" and "S9|4" and sessions {S1}, "S9|4" is removed.
                // Keys not in that form are kept.
                var currentSessionIds = new HashSet<string>(sessions.Select(s => s.Id));
                // The keys are copied with ToList before any removal, so the dictionary isn't
                // changed while it is being enumerated.
                foreach (var staleKey in SlotNhsNumberCache.Keys
                             .Where(k => { var parts = k.Split('|'); return parts.Length == 2 && !currentSessionIds.Contains(parts[0]); })
                             .ToList())
                {
                    string removed;
                    SlotNhsNumberCache.TryRemove(staleKey, out removed);
                }

                // Each session's slots are fetched on its own task. A failure is reported and
                // returns null, so other sessions continue.
                var sessionTasks = sessions.Select(session => System.Threading.Tasks.Task.Run(() =>
                {
                    try
                    {
                        var xmlDoc = GetSlotsForSession(session.Id);
                        return new Tuple<string, System.Xml.XmlDocument>(session.Id, xmlDoc);
                    }
                    catch (Exception ex) { PatientCallErrorEvent?.Invoke(this, new System.IO.ErrorEventArgs(ex)); return null; }
                })).ToList();

                // All tasks must finish before their Result is read below.
                System.Threading.Tasks.Task.WaitAll(sessionTasks.ToArray());

                var patientLookupNeeded = new List<Tuple<string, string>>();

                foreach (var task in sessionTasks)
                {
                    if (task.IsFaulted || task.Result == null) continue;
                    var slotSessionId = task.Result.Item1;
                    var xmlDoc        = task.Result.Item2;
                    var slotNodes     = xmlDoc.SelectNodes("SlotList/Slot");

                    foreach (System.Xml.XmlNode slot in slotNodes)
                    {
                        var slotId = ModCALVOVIO.ChkXMLNode(slot.SelectSingleNode("DBID"));
                        if (string.IsNullOrEmpty(slotId)) continue;

                        var patientId = ModCALVOVIO.ChkXMLNode(slot.SelectSingleNode("PatientList/Patient/DBID"));
                        var cacheKey  = $"{slotSessionId}|{slotId}";

                        // Slots with no patient DBID, or a DBID of "0", are skipped and get no
                        // cache entry.
                        if (string.IsNullOrEmpty(patientId) || string.CompareOrdinal(patientId, "0") == 0) continue;

                        string cachedNhsNumber;
                        // An NHS number already known for the patient is reused without another
                        // record fetch; the rest are gathered for parallel lookup.
                        if (PatientNhsNumberCache.TryGetValue(patientId, out cachedNhsNumber))
                            SlotNhsNumberCache[cacheKey] = cachedNhsNumber;
                        else
                            patientLookupNeeded.Add(new Tuple<string, string>(cacheKey, patientId));
                    }
                }

                var patientTasks = patientLookupNeeded.Select(item => System.Threading.Tasks.Task.Run(() =>
                {
                    try
                    {
                        var patient   = GetPatientFullRecordFromId(item.Item2);
                        var nhsNumber = ModCALVOVIO.ChkXMLNode(patient.SelectSingleNode("//Patient/NHSNumber"));
                        // An empty NHS number isn't cached, so that slot is looked up again on the
                        // next refresh.
                        if (!string.IsNullOrEmpty(nhsNumber))
                        {
                            PatientNhsNumberCache[item.Item2] = nhsNumber;
                            SlotNhsNumberCache[item.Item1]    = nhsNumber;
                        }
                    }
                    catch (Exception ex) { PatientCallErrorEvent?.Invoke(this, new System.IO.ErrorEventArgs(ex)); }
                })).ToList();

                System.Threading.Tasks.Task.WaitAll(patientTasks.ToArray());
                // Set only after every lookup has finished, even if some of them failed.
                SlotCacheInitialised = true;
            }
            catch (Exception ex) { PatientCallErrorEvent?.Invoke(this, new System.IO.ErrorEventArgs(ex)); }
        }
    }
}
