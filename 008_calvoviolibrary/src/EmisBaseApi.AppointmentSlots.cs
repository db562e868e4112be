/*
 * Reads appointment data from the clinical layer and turns it into appointment_slot_list results.
 * Each Emis* call fills object-typed ref outputs and an outcome code. Outcome 1 means success: the
 * raw XML is logged when a logger is set, its default namespace is stripped, and it is walked with
 * XPath. Booked and arrived lists can be enriched with organisation details, and booked lists can
 * be filtered by slot type. Available slots come from one direct query, or from parallel session
 * queries over date windows that are merged and then either counted or expanded into slots.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml;
using io = System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using calvovio.library.domain;
using System.Threading.Tasks;

namespace calvovio.library {
    // abstract base class for the flavour of the API
    public abstract partial class EmisBaseApi : cls_EMIS, IClinicalAPI
    {

        /// <summary>
        /// Returns the booked appointments within the given minutes before and after now, optionally filtered by slot type.
        /// </summary>
        /// <param name="minsBefore"></param>
        /// <param name="minsAfter"></param>
        /// <param name="includeDetails"></param>
        /// <param name="filters"></param>
        /// <returns></returns>
        /// 4.3.0
        public calvovio.library.domain.appointment_slot_list get_booked_appointments(int minsBefore, int minsAfter, bool includeDetails = false, AppointmentFilters filters = null)
        {
            // Filled only on outcome 1; every other outcome throws before anything is added.
            var appointments = new calvovio.library.domain.appointment_slot_list();

            // Typed object because the Emis call takes ref object parameters; the values are
            // turned back into int and string with the VisualBasic Conversions helpers.
            object strError = null, intOutcome = null, strOutput = null;

            // get the booked appt from the CALVOVIO layer
            if (EmisGetBookedPatients(strSessionID, minsAfter, minsBefore, ref strOutput, ref strError, ref intOutcome) != 1)
                throw new MISISAPIException("API Error - GetBookedPatients (Method)", Interaction.IIf(Strings.Len(strError) != 0, strError, "").ToString());

            // Outcome 1 parses the response; -1, 2, 3 and any other value throw, with strError
            // appended when it is not empty. Outcome 3 also throws here, so an empty booking list
            // surfaces as an exception rather than as an empty result.
            switch (Conversions.ToInteger(intOutcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - GetBookedPatients (Outcome)", ("Technical error" + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                case 2:
                    throw new MISISAPIException("API Error - GetBookedPatients (Outcome)", ("Access denied" + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                case 3:
                    throw new MISISAPIException("API Error - GetBookedPatients (Outcome)", ("No patients" + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                // default sits before case 1, but C# matches cases by value, so outcome 1 still
                // reaches the parsing branch.
                default:
                    throw new MISISAPIException("API Error - GetBookedPatients (Outcome)", ("Unknown outcome code: " + intOutcome + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                case 1:
                    // Logged before the namespace is stripped, so the log holds the response
                    // exactly as the layer returned it.
                    if (this._logger != null)
                        this._logger.Write(Conversions.ToString(strOutput), "GetBookedPatients_out");

                    // XPath without a namespace manager matches only elements with no namespace,
                    // so the paths below would find nothing if the default namespace were left in.
                    strOutput = this.removeDefaultNamespaceFromXML(Conversions.ToString(strOutput));

                    XmlDocument xml = new XmlDocument();

                    try
                    {
                        xml.LoadXml(Conversions.ToString(strOutput));
                    }
                    catch (Exception ex)
                    {
                        // Malformed XML is rethrown with the parser message, before any
                        // appointment is built.
                        throw new MISISAPIException("API Error - GetBookedPatients (XML)", "Failed to Load the returned XML: " + ex.Message);
                    }



                    try
                    {
                        // The path starts at the document, so the root element must be
                        // BookedPatients. Each Booked element becomes one appointment, and any
                        // exception while building one abandons the whole list.
                        foreach (XmlNode node in xml.SelectNodes("BookedPatients/BookedList/Booked"))
                        {
                            object xmlNode = RuntimeHelpers.GetObjectValue(node);
                            var appointment = this.initialiseAppointmentFromBookedXML((XmlNode)xmlNode);
                            appointments.Add(appointment);
                        }
                    }
                    catch (Exception ex2)
                    {
                        throw new MISISAPIException("API Error - GetBookedPatients (XML)", "Failure whilst parsing the returned XML: " + ex2.Message);
                    }

                    break;
            }

            // Enrichment runs before the slot-type filter, so appointments that the filter later
            // drops are enriched too.
            if (includeDetails)
                this.GetExtraAppointmentDetails(ref appointments);

            // Filtering happens only when both filters and SlotTypes are non-null. An empty
            // SlotTypes contains nothing, so every appointment is dropped.
            if(filters != null && filters.SlotTypes is object)
            {
                //construct new collection from scratch - is not unusual to only have a small subset of appointments
                var filteredAppointments = new calvovio.library.domain.appointment_slot_list();
                // Keyed by session Id, so each session's slot list is fetched at most once. A null
                // result is cached too, so a session that gave no XML is not queried again.
                var slotListCache = new Dictionary<string, XmlDocument>();

                foreach (var appt in appointments)
                {
                    XmlDocument slotListXml;
                    if (!slotListCache.ContainsKey(appt.SessionId))
                    {
                        //to filter these need to lookup slots in the session
                        slotListXml = this.GetSlotsForSession(appt.SessionId);
                        slotListCache.Add(appt.SessionId, slotListXml);
                    }
                    else
                    {
                        slotListXml = slotListCache[appt.SessionId];
                    }

                    // An appointment whose session returned no slot XML, or whose slot is not
                    // found, is left out of the result.
                    if(slotListXml is object)
                    {
                        // The appointment Id is compared with each slot's SlotID text, and the
                        // first match wins. The null-conditional keeps a slot without a SlotID
                        // from throwing.
                        var slot = slotListXml.SelectNodes("SlotList/Slot").Cast<XmlNode>().Where(slotNode => slotNode.SelectSingleNode("SlotID")?.InnerText == appt.Id).FirstOrDefault();
                        if (slot is object)
                        {
                            // The type read from the session's slot, not from the booking, decides
                            // whether the appointment is kept.
                            var slotTypeId = ModCALVOVIO.ChkXMLNode(slot.SelectSingleNode("Type/TypeID"));
                            if (filters.SlotTypes.Contains(slotTypeId))
                            {
                                // Kept appointments get their type id and description overwritten
                                // from the slot.
                                appt.TypeId = slotTypeId;
                                appt.Type = ModCALVOVIO.ChkXMLNode(slot.SelectSingleNode("Type/Description"));

                                filteredAppointments.Add(appt);
                            }
                        }
                    }

                    // Reassigning the variable does not change the enumeration, because foreach
                    // captured the original list when it began. Every appointment is still
                    // visited, and from the first pass on the variable refers to the filtered
                    // list. With no appointments the loop never runs and the empty original is
                    // returned.
                    appointments = filteredAppointments;
                }
            }

            return appointments;
        }

        /// <summary>
        /// The organisation is fetched once, and the location and staff lists are built from it
        /// once. They are then shared by every per-appointment call instead of being requested per
        /// appointment.
        /// </summary>
        private void GetExtraAppointmentDetails(ref calvovio.library.domain.appointment_slot_list appointments)
        {
            XmlDocument organisation = this.GetOrganisation();
            var locations = this.LocationList(organisation);
            var staffList = this.StaffList(organisation);

            foreach (var appointment1 in appointments)
            {
                // A foreach variable cannot be passed by ref, hence the local copy. If the
                // overload reassigns its parameter, only this local changes; the list entry does
                // not.
                var appointment = appointment1;
                GetExtraAppointmentDetails(ref appointment, locations, staffList);
            }
        }

        public calvovio.library.domain.appointment_slot_list staff_appointments(DateTime startDate, DateTime endDate, string staffId, bool includeDetails = false)
        {
            // Uses the arrived call over a window around now, then keeps only appointments whose
            // consulting staff matches staffId.
            var appointments = new calvovio.library.domain.appointment_slot_list();

            // The window is sent as minutes from now to endDate, then minutes from startDate to
            // now, then 0. For example, startDate 30 minutes ago and endDate 2 hours ahead gives
            // 120 and 30. A startDate in the future makes the second value negative.
            object strError = null, intOutcome = null, strOutput = null;

            // get the booked appt from the CALVOVIO layer
            if (EmisGetArrived(this.strSessionID, (int)(DateAndTime.DateDiff(DateInterval.Minute, DateTime.Now, endDate)),(int)(DateAndTime.DateDiff(DateInterval.Minute, startDate, DateTime.Now)), 0, ref strOutput, ref strError, ref intOutcome) != 1)
                throw new MISISAPIException("API Error - GetArrived (Method)", Interaction.IIf(Strings.Len(strError) != 0, strError, "").ToString());

            // Same outcome handling as the booked list: only 1 proceeds, and outcome 3 also
            // throws.
            switch (Conversions.ToInteger(intOutcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - GetArrived (Outcome)", ("Technical error" + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                case 2:
                    throw new MISISAPIException("API Error - GetArrived (Outcome)", ("Access denied" + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                case 3:
                    throw new MISISAPIException("API Error - GetArrived (Outcome)", ("No patients" + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                default:
                    throw new MISISAPIException("API Error - GetArrived (Outcome)", ("Unknown outcome code: " + intOutcome + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                case 1:
                    if (this._logger != null)
                        this._logger.Write(Conversions.ToString(strOutput), "GetArrived_out");

                    strOutput = this.removeDefaultNamespaceFromXML(Conversions.ToString(strOutput));

                    XmlDocument xml = new XmlDocument();

                    try
                    {
                        xml.LoadXml(Conversions.ToString(strOutput));
                    }
                    catch (Exception ex)
                    {
                        throw new MISISAPIException("API Error - GetArrived (XML)", "Failed to Load the returned XML: " + ex.Message);
                    }

                    try
                    {
                        // The arrived response is read with the same BookedPatients path and the
                        // same initialiser as the booked list.
                        foreach (XmlNode node in xml.SelectNodes("BookedPatients/BookedList/Booked"))
                        {
                            object xmlNode = RuntimeHelpers.GetObjectValue(node);
                            var appointment = this.initialiseAppointmentFromBookedXML((XmlNode)xmlNode);
                            // CompareString with false is a binary, case-sensitive comparison, so
                            // only exact staff Id matches are kept.
                            if (Operators.CompareString(appointment.ConsultingStaffId, staffId, false) == 0)
                                appointments.Add(appointment);

                        }
                    }
                    catch (Exception ex2)
                    {
                        throw new MISISAPIException("API Error - GetBookedPatients (XML)", "Failure whilst parsing the returned XML: " + ex2.Message);
                    }

                    break;
            }

            // Runs after the staff filter, so only the kept appointments are enriched.
            if (includeDetails)
                this.GetExtraAppointmentDetails(ref appointments);

            return appointments;
        }

        public virtual calvovio.library.domain.appointment_slot_list get_appointment_slots(DateTime startDate, DateTime endDate, string slotType = null, bool includePast = false)
        {
            var appointments = new domain.appointment_slot_list();

            // ToLocalTime treats a value of Unspecified kind as UTC and shifts it, and leaves a
            // Local value unchanged, so the comparisons with DateTime.Now below use one clock.
            startDate = startDate.ToLocalTime();
            endDate = endDate.ToLocalTime();

            // Without includePast, a start in the past is moved up to now.
            if(includePast == false && DateTime.Compare(startDate, DateTime.Now) < 0)
                startDate = DateTime.Now;

            // A range that ended before now returns an empty list even when includePast is true.
            if (DateTime.Compare(endDate, DateTime.Now) < 0)
                return appointments;

            var rawAppointments = this.GetAppointments(startDate, endDate, slotType);

            // Only slots with Available status are returned; every other status is dropped.
            foreach(var apt in rawAppointments)
            {
                //ensure there are some available slots in this session (ignore fully booked ones)
                if(apt.Status == domain.appointment_slot.SlotStatus.Available)
                    appointments.Add(apt);
            }

            return appointments;
        }

        /// <summary>
        /// Gets all appointment sessions for 3.3.x endpoints (in the appointments.get_session_slots, appointments.count_session_slots and appointments.session_slot_filter_types API endpoints)
        /// </summary>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="slotType"></param>
        /// <returns></returns>
        /// 4.5.0
        private List<AppointmentSession> GetAppointmentSessions(DateTime startDate, DateTime endDate, string slotType = null)
        {
            var sessions = new List<AppointmentSession>();

            // Converted to local time before formatting, so the date strings reflect local days.
            startDate = startDate.ToLocalTime();
            endDate = endDate.ToLocalTime();

            // get the session list
            int intOutcome = 0;

            var site = 0;
            // Only the date part is sent, so the time of day is lost. A range starting at 14:00
            // covers that whole first day.
            var startDateString = startDate.ToString("dd/MM/yyyy");
            var endDateString = endDate.ToString("dd/MM/yyyy");

            string strOutput = null, strError = null;

            // The ref parameters are object-typed, so object locals carry the values in and out,
            // and they are converted back right after the call.
            object outputObject = strOutput, errorObject = strError, outcomeObject = intOutcome;
            EmisGetAppointmentSessions(this.strSessionID, site, slotType, startDateString, endDateString, ref outputObject, ref errorObject, ref outcomeObject);
            intOutcome = Conversions.ToInteger(outcomeObject);
            strError = Conversions.ToString(errorObject);
            strOutput = Conversions.ToString(outputObject);

            // Outcome 3 returns an empty list here, unlike the booked and arrived calls, so a
            // window with no sessions just contributes nothing.
            switch (intOutcome)
            {
                case -1:
                    throw new MISISAPIException("API Error - GetAppointmentSessions (Outcome)", ("Technical error" + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                case 2:
                    throw new MISISAPIException("API Error - GetAppointmentSessions (Outcome)", ("Access denied" + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                case 3:
                    return sessions; // no sessions

                default:
                    throw new MISISAPIException("API Error - GetAppointmentSessions (Outcome)", ("Unknown outcome code: " + Conversions.ToString(intOutcome) + Interaction.IIf(Strings.Len(strError) != 0, " " + strError, "")).ToString());

                case 1: // success 
                    {
                        if (this._logger != null)
                            this._logger.Write(strOutput, "GetAppointmentSessions_out");

                        // remove any name space definition.
                        var xml = new XmlDocument();
                        try
                        {
                            xml.LoadXml(this.removeDefaultNamespaceFromXML(strOutput));
                        }
                        catch (Exception ex)
                        {
                            throw new MISISAPIException("API Error - GetAppointmentSessions (XML)", "Failed to Load the returned XML: " + ex.Message);
                        }

                        // A missing root node throws, while a root with no sessions returns an
                        // empty list.
                        if (xml.SelectSingleNode("AppointmentSessionList") is null)
                        {
                            throw new MISISAPIException("API Error - GetAppointmentSessions (XML)", "AppointmentSessionList node is missing");
                        }

                        // process each session
                        try
                        {
                            // Each session keeps its Id from DBID, its SiteId from Site/DBID and
                            // its raw node, along with its slot types and holders.
                            foreach (XmlNode sessionNode in xml.SelectNodes("AppointmentSessionList/AppointmentSession"))
                            {
                                // each session
                                var session = new AppointmentSession
                                {
                                    Id = ModCALVOVIO.ChkXMLNode(sessionNode.SelectSingleNode("DBID")),
                                    SiteId = ModCALVOVIO.ChkXMLNode(sessionNode.SelectSingleNode("Site/DBID")),
                                    XmlNode = sessionNode
                                };

                                // each slot type
                                foreach (object itemType in sessionNode.SelectNodes("SlotTypeList/SlotType"))
                                {
                                    // The loop variable is typed object, so SelectSingleNode is
                                    // invoked through late binding at run time.
                                    var _typeId = ModCALVOVIO.ChkXMLNode((XmlNode)NewLateBinding.LateGet(itemType, null, "SelectSingleNode", new object[] { "TypeID" }, null, null, null));
                                    // int.Parse throws on empty or non-numeric Available text. The
                                    // catch below turns that into a parse failure for the whole
                                    // response.
                                    var _available = int.Parse(ModCALVOVIO.ChkXMLNode((XmlNode)NewLateBinding.LateGet(itemType, null, "SelectSingleNode", new object[] { "Available" }, null, null, null)));

                                    session.SlotTypes.Add(new AppointmentSessionSlotType
                                    {
                                        TypeId = _typeId,
                                        Available = _available,
                                        Description = ModCALVOVIO.ChkXMLNode((XmlNode)NewLateBinding.LateGet(itemType, null, "SelectSingleNode", new object[] { "Description" }, null, null, null))
                                    });
                                }

                                // each holder
                                foreach (var holderItem in sessionNode.SelectNodes("HolderList/Holder"))
                                {
                                    session.Holders.Add(new AppointmentSessionHolder
                                    {
                                        Id = ModCALVOVIO.ChkXMLNode((XmlNode)NewLateBinding.LateGet((object)holderItem, (Type)null, "SelectSingleNode", new object[] { "DBID" }, (string[])null, (Type[])null, (bool[])null)),
                                        Name = ModCALVOVIO.ChkXMLNode((XmlNode)NewLateBinding.LateGet((object)holderItem, (Type)null, "SelectSingleNode", new object[] { "Name" }, (string[])null, (Type[])null, (bool[])null))
                                    });
                                }

                                sessions.Add(session);
                            }
                        }
                        catch (Exception ex2)
                        {
                            // Any failure discards all sessions parsed so far; no partial list is
                            // returned.
                            throw new MISISAPIException("API Error - GetAppointmentSessions (XML)", "Failure whilst parsing the returned XML: " + ex2.Message);
                        }


                        return sessions;
                    }
            }
        }

        /// <summary>
        /// Private method which supports paginated_get_appointment_slots and count_appointment_slots
        /// Code has been refactored out of the original paginated_get_appointment_slots method and into here
        /// Actual HL7 behind the scenes has changed considerably - now calls EmisGetAppointmentSessions to reduce the number of network calls made
        /// </summary>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="slotTypes"></param>
        /// <param name="locations"></param>
        /// <param name="clinicians"></param>
        /// <param name="minGroups"></param>
        /// <param name="countsOnly"></param>
        /// <returns></returns>
        private Tuple<calvovio.library.domain.appointment_slot_list, int> SharedGetAppointmentSlots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null, int minGroups = 10, bool countsOnly = false)
        {
            // Shared by the paging and counting endpoints. Item1 holds the slots, which are empty
            // in counts mode. Item2 holds the number of queries that returned sessions, and in
            // counts mode the number of available slots. The locations and clinicians parameters
            // are not read here.
            var appointments = new domain.appointment_slot_list();

            startDate = startDate.ToLocalTime();
            endDate = endDate.ToLocalTime();

            // Unlike get_appointment_slots, there is no option to include the past here; the start
            // is always clamped to now.
            if (DateTime.Compare(startDate, DateTime.Now) < 0)
                startDate = DateTime.Now;

            // A range wholly in the past gives an empty list and 0 in both modes.
            if (DateTime.Compare(endDate, DateTime.Now) < 0)
                return new Tuple<domain.appointment_slot_list, int>(appointments, 0);

            // iterate over the day ranges in 89 day steps
            var timeslots = new List<Tuple<string, string, string>>();
            // Each window starts where the previous one ended, so boundary days appear in two
            // windows. For example, a 100-day range gives windows from day 0 to day 89 and from
            // day 89 to day 100. The loop stops once d reaches endDate.
            for (var d = startDate; DateTime.Compare(d, endDate) < 0;)
            {
                var rangeEndDate = d.AddDays(89);

                if (DateTime.Compare(rangeEndDate, endDate) > 0)
                    rangeEndDate = endDate;

                // The time of day is dropped, so the first window starts at midnight of today even
                // though startDate is now. Slot start times are checked against startDate again
                // further down.
                var rangeStartDateString = d.ToString("dd/MM/yyyy");
                var rangeEndDateString = rangeEndDate.ToString("dd/MM/yyyy");

                // One query per window without a type, or one per type per window. Two windows and
                // three types make six queries.
                if (slotTypes is null || slotTypes.Length == 0)// insert a record that we don't filter on appointment type
                {
                    timeslots.Add(new Tuple<string, string, string>(null, rangeStartDateString, rangeEndDateString));
                }
                else//insert N timeslots for N appointment type ids to test
                {
                    foreach (var apptTypeId in slotTypes)
                    {
                        timeslots.Add(new Tuple<string, string, string>(apptTypeId, rangeStartDateString, rangeEndDateString));
                    }
                }

                // move day onto the next day range
                d = rangeEndDate;
            }

            var exceptions = new List<string>();
            var tasks = new List<Task>();

            // Pairs each session's Date with the session. The same session can arrive from a
            // shared boundary day or from several type queries, and these copies are merged by Id
            // later.
            var _tempAppointmentSessionCache = new List<Tuple<DateTime, AppointmentSession>>();
            var _lock = new object();
            // Counts queries that returned at least one session, not the sessions themselves. This
            // is the number returned in paging mode.
            var _numberOfResultingAppointmentQueries = 0;

            foreach (var timeslot in timeslots)
            {
                // Each query runs on the thread pool. Since C# 5 a foreach variable is fresh on
                // each iteration, so every task reads its own window. The strings are parsed back
                // with the invariant culture as local midnight.
                var task = Task.Run(() =>
                {
                    var _slotType = timeslot.Item1;
                    var _startDateString = timeslot.Item2;
                    var _endDateString = timeslot.Item3;

                    var sessions = GetAppointmentSessions(DateTime.ParseExact(_startDateString, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal), DateTime.ParseExact(_endDateString, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal), _slotType);

                    if (sessions.Count() > 0)
                    {
                        // List is not thread-safe, and the counter increment is a
                        // read-modify-write, so both are updated only under the lock.
                        lock (_lock)
                        {
                            foreach (var session in sessions)
                                _tempAppointmentSessionCache.Add(new Tuple<DateTime, AppointmentSession>(session.Date, session));
                            _numberOfResultingAppointmentQueries++;
                        }
                    }
                });
                tasks.Add(task);
            }
            
            // Blocks until every query has finished. If any query threw, WaitAll itself raises an
            // AggregateException that wraps the failures.
            Task.WaitAll(tasks.ToArray());

            Exception exception = null;
            foreach(var task in tasks)
            {
                if(task.IsFaulted)
                {
                    if(task.Exception is object)
                    {
                        exception = task.Exception.InnerExceptions.FirstOrDefault();
                        if(exception is object)
                        {
                            break;
                        }
                    }
                }
            }
            if(exception is object)
            {
                throw exception;
            }

            // now process results
            if(countsOnly)
            {
                // In counts mode no slots are fetched. The number returned is the sum of the
                // available slots of the wanted types that each session found reports, a session
                // found by several queries counted once.
                return new Tuple<domain.appointment_slot_list, int>(appointments, _tempAppointmentSessionCache.GroupBy(x => x.Item2.Id).Sum(g => g.First().Item2.SlotTypes.Where(t => slotTypes is null || slotTypes.Length == 0 || slotTypes.Contains(t.TypeId)).Sum(t => t.Available)));
            }
            else
            {
                // Sessions are sorted by date so that the group counting below walks days in
                // order. A session returned by overlapping windows or several slot types is kept
                // only once.
                _tempAppointmentSessionCache = _tempAppointmentSessionCache.GroupBy(x => x.Item2.Id).Select(g => g.First()).OrderBy(x => x.Item1).ToList();

                // syncedDate starts at MinValue so that the first session always opens group one.
                var syncedGroups = 0;
                var syncedDate = DateTime.MinValue;
                List <Task<calvovio.library.domain.appointment_slot_list>> sessionSlotTasks = new List<Task<domain.appointment_slot_list>>();
                foreach(var item in _tempAppointmentSessionCache)
                {
                    var itemSession = item.Item2;
                    var itemDate = item.Item1;

                    // A new group starts whenever the session date changes from the previous one.
                    // Stopping once syncedGroups exceeds minGroups means minGroups distinct
                    // dates are fetched. With the default of 10, sessions from the first
                    // 10 dates are fetched. A minGroups of 0 or less fetches nothing.
                    if (DateTime.Compare(itemDate, syncedDate) != 0)
                        syncedGroups++;

                    if (syncedGroups > minGroups)
                        break;

                    // Because the whole DateTime is compared, two sessions share a group only when
                    // their Date values are identical, time of day included.
                    syncedDate = itemDate;

                    // itemSession is a per-iteration local, so each task fetches its own session.
                    // The tasks run in parallel but are stored in date order, so results are
                    // appended in date order.
                    var sessionSlotTask = Task.Run(() => {

                        return this.get_session_slots(itemSession, slotTypes);
                    });

                    sessionSlotTasks.Add(sessionSlotTask);
                }

                Task.WaitAll((Task[])sessionSlotTasks.ToArray());

                foreach(var sessionSlotTask in sessionSlotTasks)
                {
                    if(sessionSlotTask.IsFaulted)
                    {
                        if(sessionSlotTask.Exception is object)
                        {
                            throw sessionSlotTask.Exception.InnerExceptions[0];
                        }
                    }

                    // All tasks have finished by now, so reading Result does not block.
                    var retrievedSlots = sessionSlotTask.Result;

                    foreach (var retrievedSlot in retrievedSlots)
                    {
                        // Each slot is checked again for type, for a start time inside the
                        // inclusive range from startDate to endDate, and for Available status.
                        // With startDate clamped to 10:30 today, a 09:00 slot from a session
                        // fetched from midnight is dropped.
                        var includeSlot = (slotTypes is null || slotTypes.Length == 0 || slotTypes.Contains(retrievedSlot.TypeId));
                        if (includeSlot)
                            if (DateTime.Compare(retrievedSlot.StartTime, startDate) >= 0 &&
                               DateTime.Compare(retrievedSlot.StartTime, endDate) <= 0 &&
                               retrievedSlot.Status == domain.appointment_slot.SlotStatus.Available)
                            {
                                appointments.Add(retrievedSlot);
                            }
                    }
                }

                //NOTE: the paginated code assumes that the slots coming out of model are not sorted so does some sorting itself... however this replacement code follows the approach of TPP and merely returns the results per day as they are sorted by date
                return new Tuple<domain.appointment_slot_list, int>(appointments, _numberOfResultingAppointmentQueries);
            }
        }

        /// <summary>
        /// Supports ItemID:3.3.0:appointments.get_session_slots endpoint
        /// Returns the available appointment slots within the date range
        /// </summary>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="slotTypes"></param>
        /// <param name="locations"></param>
        /// <param name="clinicians"></param>
        /// <param name="minGroups"></param>
        /// <returns></returns>
        public virtual calvovio.library.domain.appointment_slot_list paginated_get_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null, int minGroups = 10)
        {
            // Only the slot list is returned; the query count in Item2 is discarded.
            return SharedGetAppointmentSlots(startDate, endDate, slotTypes: slotTypes, locations: locations, clinicians: clinicians, minGroups: minGroups).Item1;
        }

        /// <summary>
        /// Supports ItemID:3.3.0:appointments.count_session_slots
        /// </summary>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="slotTypes"></param>
        /// <param name="locations"></param>
        /// <param name="clinicians"></param>
        /// <returns></returns>
        public virtual int count_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null)
        {
            // Counts mode returns the summed availability in Item2. The minGroups value of 10 is
            // passed, but the counts branch never reads it.
            return SharedGetAppointmentSlots(startDate, endDate, slotTypes: slotTypes, locations: locations, clinicians: clinicians, minGroups: 10, countsOnly: true).Item2;
        }
    }
}
