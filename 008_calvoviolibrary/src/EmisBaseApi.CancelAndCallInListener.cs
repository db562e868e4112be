/*
 * Wraps EMIS session calls for cancelling appointments, reading a patient's SMS consent, listing
 * sites and listing appointment holders, and runs a UDP listener for call-in and appointment
 * messages. Each API method passes strSessionID and object refs to an Emis* method, turns any
 * outcome other than 1 into a MISISAPIException, logs the raw XML when _logger is set, and reads
 * the XML with XPath. listen_for_call_in sets the shared listen flag and starts two background
 * tasks. One polls two UDP sockets and routes each message to its handler. The other refreshes the
 * slot cache once SupplierId is known. stop_listening_for_call_in clears the flag, and every loop
 * that tests listen stops at its next check.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using calvovio.library.domain;

namespace calvovio.library
{
    public abstract partial class EmisBaseApi : cls_EMIS, IClinicalAPI
    {
        /// <summary>
        /// Null or empty ids are rejected before the call. A non-numeric id makes
        /// Conversions.ToInteger throw before EMIS is reached. On success the caller's id string is
        /// returned unchanged.
        /// </summary>
        public string cancel_appointment(string patientId, string appointmentId)
        {
            if (string.IsNullOrEmpty(appointmentId))
            {
                throw new ArgumentNullException(nameof(appointmentId));
            }

            object errorMessage = null;
            object outcome = null;

            EmisCancelAppointment(strSessionID, Conversions.ToInteger(appointmentId), patientId, ref errorMessage, ref outcome);

            // Outcome 1 is success, -1 is a technical error and 2 is access denied; any other
            // value is reported as unknown. The EMIS error text is appended after a space only
            // when it is non-empty.
            switch (Conversions.ToInteger(outcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - CancelAppointment (Outcome)", "Technical error" + (Strings.Len(errorMessage) != 0 ? " " + errorMessage : ""));
                case 1:
                    break;
                case 2:
                    throw new MISISAPIException("API Error - CancelAppointment (Outcome)", "Access denied" + (Strings.Len(errorMessage) != 0 ? " " + errorMessage : ""));
                default:
                    throw new MISISAPIException("API Error - CancelAppointment (Outcome)", "Unknown outcome code: " + outcome + (Strings.Len(errorMessage) != 0 ? " " + errorMessage : ""));
            }

            return appointmentId;
        }

        /// <summary>
        /// Returns a new patient_consent whose SmsConsent is set only when the newest matching
        /// consent code is found. Otherwise the object is returned as patient_consent's constructor
        /// left it.
        /// </summary>
        public patient_consent get_patient_consent(string patientId)
        {
            patient_consent patientConsent = new patient_consent();

            int id;

            // Inputs such as "abc", "0" or "-5" are rejected here without calling EMIS.
            if (!int.TryParse(patientId, out id) || id <= 0)
            {
                // not a number, not worth asking EMIS as it's not their native ID
                throw new ArgumentException("Must be numeric and > 0", "id");
            }

            object medicalRecordXMLObj = null;
            object errorObj = null;
            // Starts at 0, so if the call never assigns an outcome, the switch below falls to the
            // unknown-outcome branch.
            object outcomeObj = 0;

            int ret = this.EmisGetCodedRecord(strSessionID, id, ref medicalRecordXMLObj, ref errorObj, ref outcomeObj);

            int outcome = Conversions.ToInteger(outcomeObj);
            string error_str = Conversions.ToString(errorObj);
            string medicalRecordXML = Conversions.ToString(medicalRecordXMLObj);

            // Any non-empty error text is treated as a failure even when ret is 1.
            if (ret != 1 || !string.IsNullOrEmpty(error_str))
            {
                throw new MISISAPIException("API Error - GetCodedRecord (Method)", string.IsNullOrEmpty(error_str) ? "" : error_str);
            }

            switch (outcome)
            {
                case -1:
                    throw new MISISAPIException("API Error - GetCodedRecord (Outcome)", "Technical error" + (Strings.Len(error_str) != 0 ? ": " + error_str : ""));
                case 2:
                    throw new MISISAPIException("API Error - GetCodedRecord (Outcome)", "Access denied" + (Strings.Len(error_str) != 0 ? ": " + error_str : ""));
                case 3:
                    throw new MISISAPIException("API Error - GetCodedRecord (Outcome)", "Patient not found" + (Strings.Len(error_str) != 0 ? ": " + error_str : ""));
                case 1:
                    {
                        // The XML is logged as received, before the namespace is stripped.
                        if (this._logger != null)
                        {
                            this._logger.Write(medicalRecordXML, "GetCodedRecord_out");
                        }

                        // Unprefixed XPath names such as //Code match no elements that sit in a
                        // default namespace, so the queries below depend on this step.
                        medicalRecordXML = removeDefaultNamespaceFromXML(medicalRecordXML);

                        XmlDocument xmlDoc = new XmlDocument();
                        try
                        {
                            xmlDoc.LoadXml(medicalRecordXML);
                        }
                        catch (Exception ex)
                        {
                            throw new MISISAPIException("API Error - GetCodedRecord (XML)", ex);
                        }

                        List<coded_data> codedEntries = new coded_data_list();
                        // Two sources are used: codes whose own Scheme is SNOMED, and codes whose
                        // MapScheme is SNOMED, read through MapCode. A node with both can be added
                        // twice, which does not change the first element after sorting.
                        XmlNodeList coding = xmlDoc.SelectNodes("//Code[Scheme='SNOMED']");
                        XmlNodeList mapNodes = xmlDoc.SelectNodes("//Code[MapScheme='SNOMED']");
                        foreach (XmlNode node in coding)
                        {
                            FilterAndAddCodes(ref codedEntries, "Value", "Scheme", node);
                        }

                        foreach (XmlNode node in mapNodes)
                        {
                            FilterAndAddCodes(ref codedEntries, "MapCode", "MapScheme", node);
                        }

                        // Sorts newest first by comparing b to a. Entries without a date count as
                        // DateTime.MinValue and go last. For example, 01/02/2020 sorts ahead of
                        // 15/06/2019.
                        codedEntries.Sort((coded_data a, coded_data b) =>
                        {
                            return Comparer<DateTime>.Default.Compare((DateTime)DefaultDate(b.AssignedDate), (DateTime)DefaultDate(a.AssignedDate));
                        });

                        // An empty list gives null, which matches no case, so consent stays unset.
                        coded_data mostRelevantCode = codedEntries.FirstOrDefault();
                        switch (mostRelevantCode?.CodeValue)
                        {
                            case "699237001":
                                patientConsent.SmsConsent = true;
                                break;
                            case "513631000000106":
                                patientConsent.SmsConsent = false;
                                break;
                        }

                        return patientConsent;
                    }
                default:
                    throw new MISISAPIException("API Error - GetCodedRecord (Outcome)", "Unknown outcome code: " + outcome + (Strings.Len(error_str) != 0 ? ": " + error_str : ""));
            }
        }

        /// <summary>
        /// Builds one entry from a Code element, using the child names passed in for the code value
        /// and scheme. The date and time come from the Code element's parent. The entry is added
        /// only when its value is one of the two consent codes tested in get_patient_consent.
        /// </summary>
        private void FilterAndAddCodes(ref List<coded_data> entries, string codeKey, string schemeKey, XmlNode xmlNode)
        {
            coded_data entry = new coded_data();

            XmlNode node = xmlNode.SelectSingleNode(codeKey);
            if (node != null)
            {
                entry.CodeValue = node.InnerText;
            }

            node = xmlNode.SelectSingleNode(schemeKey);
            if (node != null)
            {
                entry.CodeScheme = node.InnerText;
            }

            // AssignedDate and AssignedTime are siblings of the Code element, not its children, so
            // they are read through ParentNode.
            node = xmlNode.ParentNode.SelectSingleNode("AssignedDate");
            string assignedDateStr = node != null ? node.InnerText : null;

            node = xmlNode.ParentNode.SelectSingleNode("AssignedTime");
            string assignedTimeStr = node != null ? node.InnerText : null;

            if (assignedDateStr != null)
            {
                DateTime assignedDate;
                bool parsed;
                if (assignedTimeStr != null)
                {
                    // The date and time are joined with a space and parsed exactly. For example,
                    // "03/04/2021" and "14:05:00" give 3 April 2021 14:05:00. Single-digit forms
                    // such as "3/4/2021" fail, and the entry is left undated.
                    parsed = DateTime.TryParseExact(assignedDateStr + " " + assignedTimeStr, "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, out assignedDate);
                }
                else
                {
                    parsed = DateTime.TryParseExact(assignedDateStr, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out assignedDate);
                }

                if (parsed)
                {
                    // SpecifyKind only marks the value as UTC. The clock time itself is not
                    // shifted.
                    entry.AssignedDate = DateTime.SpecifyKind(assignedDate, DateTimeKind.Utc);
                }
            }

            if (entry.CodeValue == "699237001" || entry.CodeValue == "513631000000106")
            {
                entries.Add(entry);
            }
        }

        /// <summary>
        /// Returns a boxed DateTime, which the sort comparer casts back. A missing date becomes
        /// DateTime.MinValue so that undated entries can still be compared.
        /// </summary>
        private object DefaultDate(DateTime? d)
        {
            if (!d.HasValue)
            {
                return DateTime.MinValue;
            }
            else
            {
                return d;
            }
        }

        /// <summary>
        /// Asks for the appointment configuration for today only. The primary organisation is
        /// fetched on a worker thread at the same time. Returns each Site from the configuration,
        /// with the organisation inserted first when none of the sites has its ID.
        /// </summary>
        public virtual IEnumerable<site> get_locations()
        {
            List<site> locations = new List<site>();

            object errorMessage = null;
            object outcome = null;
            object configXmlAgg = null;

            // From and to are both today, formatted by Conversions.ToString.
            string fromDate = Conversions.ToString(DateAndTime.Today);
            string toDate = Conversions.ToString(DateAndTime.Today);

            // run this and parse its XML result at the same time as we need to get the users organisation too
            Task<organisation> getOrganisation = Task.Run<organisation>(() => primary_organisation());

            int ret = this.EmisGetAppointmentConfiguration(strSessionID, fromDate, toDate, ref configXmlAgg, ref errorMessage, ref outcome);

            if (ret != 1)
            {
                throw new MISISAPIException("API Error - GetAppointmentConfiguration (Method)", Strings.Len(errorMessage) != 0 ? Conversions.ToString(errorMessage) : "");
            }

            switch (Conversions.ToInteger(outcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (Outcome)", "Technical error" + (Strings.Len(errorMessage) != 0 ? " " + errorMessage : ""));
                case 1:
                    break;
                case 2:
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (Outcome)", "Access denied" + (Strings.Len(errorMessage) != 0 ? " " + errorMessage : ""));
                default:
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (Outcome)", "Unknown outcome code: " + outcome + (Strings.Len(errorMessage) != 0 ? " " + errorMessage : ""));
            }

            if (_logger != null)
            {
                _logger.Write(Conversions.ToString(configXmlAgg), "GetAppointmentConfiguration_out");
            }

            XmlDocument xmlDoc = new XmlDocument();
            try
            {
                xmlDoc.LoadXml(Conversions.ToString(configXmlAgg));
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetAppointmentConfiguration (XML)", "Failed to Load the returned XML: " + ex.Message);
            }

            // The path is relative to the document node, so AppointmentConfiguration must be the
            // root element.
            XmlNode rootConfigNode = xmlDoc.SelectSingleNode("AppointmentConfiguration");

            if (rootConfigNode == null)
            {
                throw new MISISAPIException("API Error - GetAppointmentConfiguration (XML)", "AppointmentConfiguration node is missing");
            }

            // Waiting happens outside the parsing try block. A failure in primary_organisation
            // therefore surfaces as the AggregateException from Wait and is not rewrapped as a
            // MISISAPIException.
            getOrganisation.Wait();

            organisation socdOrg = getOrganisation.Result;

            bool organisationAppearsInConfigResult = false;

            try
            {
                XmlNodeList siteNodeList = rootConfigNode.SelectNodes("SiteList/Site");
                foreach (XmlNode siteNode in siteNodeList)
                {
                    // LocalId and Id are both taken from the site's DBID.
                    site site = new site
                    {
                        LocalId = ModCALVOVIO.ChkXMLNode(siteNode.SelectSingleNode("DBID")),
                        Id = ModCALVOVIO.ChkXMLNode(siteNode.SelectSingleNode("DBID")),
                        Name = ModCALVOVIO.ChkXMLNode(siteNode.SelectSingleNode("Name"))
                    };

                    // Compares each site's id with the organisation's ID. A match means the
                    // organisation is already in the list and is not added again.
                    if (site.Id == socdOrg.ID)
                    {
                        // flag that the returned list includes the SOCD
                        organisationAppearsInConfigResult = true;
                    }

                    locations.Add(site);
                }
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetAppointmentConfiguration  (XML)", "Failure whilst parsing the returned XML: " + ex.Message);
            }

            // EMIS R3 API doesn't include the SOCD organisation in the sites list, so insert it manually
            if (!organisationAppearsInConfigResult)
            {
                // Inserted at index 0, so the organisation is always the first location in that
                // case.
                locations.Insert(0, new site
                {
                    LocalId = socdOrg.ID,
                    Id = socdOrg.ID,
                    Name = socdOrg.OrganisationName
                });
            }

            return locations;
        }

        /// <summary>
        /// Reads the configuration for a window from 30 days before today to 30 days after, and
        /// builds one owner per HolderList/Holder. The outcome handling and XML checks are the same
        /// as in get_locations, but no organisation lookup runs.
        /// </summary>
        public IEnumerable<appointment_owner> get_appointment_owners()
        {
            List<appointment_owner> appointmentOwners = new List<appointment_owner>();
            object errorMessage = null;
            object outcome = null;
            object configXmlAgg = null;

            string fromDate = Conversions.ToString(DateAndTime.Today.AddDays(-30));
            string toDate = Conversions.ToString(DateAndTime.Today.AddDays(30));

            int ret = this.EmisGetAppointmentConfiguration(strSessionID, fromDate, toDate, ref configXmlAgg, ref errorMessage, ref outcome);

            if (ret != 1)
            {
                throw new MISISAPIException("API Error - GetAppointmentConfiguration (Method)", Strings.Len(errorMessage) != 0 ? Conversions.ToString(errorMessage) : "");
            }

            switch (Conversions.ToInteger(outcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (Outcome)", "Technical error" + (Strings.Len(errorMessage) != 0 ? " " + errorMessage : ""));
                case 1:
                    break;
                case 2:
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (Outcome)", "Access denied" + (Strings.Len(errorMessage) != 0 ? " " + errorMessage : ""));
                default:
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (Outcome)", "Unknown outcome code: " + outcome + (Strings.Len(errorMessage) != 0 ? " " + errorMessage : ""));
            }

            if (_logger != null)
            {
                _logger.Write(Conversions.ToString(configXmlAgg), "GetAppointmentConfiguration_out");
            }

            XmlDocument xmlDoc = new XmlDocument();
            try
            {
                xmlDoc.LoadXml(Conversions.ToString(configXmlAgg));
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetAppointmentConfiguration (XML)", "Failed to Load the returned XML: " + ex.Message);
            }

            XmlNode rootConfigNode = xmlDoc.SelectSingleNode("AppointmentConfiguration");

            if (rootConfigNode == null)
            {
                throw new MISISAPIException("API Error - GetAppointmentConfiguration (XML)", "AppointmentConfiguration node is missing");
            }

            try
            {
                XmlNodeList holderNodes = rootConfigNode.SelectNodes("HolderList/Holder");
                foreach (XmlNode holderNode in holderNodes)
                {
                    // Title, forename and surname are joined with single spaces in that order,
                    // with the spaces added even when a part is empty.
                    appointment_owner appointmentOwner = new appointment_owner
                    {
                        Id = ModCALVOVIO.ChkXMLNode(holderNode.SelectSingleNode("DBID")),
                        Name = ModCALVOVIO.ChkXMLNode(holderNode.SelectSingleNode("Title")) + " " + ModCALVOVIO.ChkXMLNode(holderNode.SelectSingleNode("Forename")) + " " + ModCALVOVIO.ChkXMLNode(holderNode.SelectSingleNode("Surname"))
                    };

                    appointmentOwners.Add(appointmentOwner);
                }
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetAppointmentConfiguration  (XML)", "Failure whilst parsing the returned XML: " + ex.Message);
            }

            return appointmentOwners;
        }

        /// <summary>
        /// Only clears the flag. The polling loop notices within about 100 ms, a bind retry after
        /// its current one-minute wait, and the slot refresh task within a minute. The finally
        /// block in the listener task closes the sockets.
        /// </summary>
        public void stop_listening_for_call_in()
        {
            listen = false;
        }

        /// <summary>
        /// Retries the bind once a minute until it succeeds or listen is cleared, raising
        /// PatientCallErrorEvent on each failure. If listen is cleared, it returns with the socket
        /// still unbound.
        /// </summary>
        private void bindUdpClient(UdpClient listener, IPEndPoint endPoint)
        {
            while (listen)
            {
                try
                {
                    listener.Client.Bind(endPoint);
                    break;
                }
                catch (Exception ex)
                {
                    PatientCallErrorEvent?.Invoke(this, new ErrorEventArgs(ex));
                    Thread.Sleep(1000 * 60);
                }
            }
        }

        /// <summary>
        /// Sets listen before starting the tasks so that their loops run. Both tasks read the same
        /// flag and are not awaited by the caller.
        /// </summary>
        public void listen_for_call_in()
        {
            listen = true;

            Task task1 = new Task(() =>
            {
                while (listen)
                {
                    const int EMIS_CALLIN_PORT = 8089;

                    IPEndPoint endPoint = new IPEndPoint(IPAddress.Any, EMIS_CALLIN_PORT);
                    UdpClient listener = new UdpClient();
                    // ReuseAddress has to be set before Bind to let this socket share the port
                    // with other sockets that also set it.
                    listener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                    // If listen is cleared during this retry, the second bind loop does not run
                    // and the polling loop is skipped. The finally block then closes both sockets.
                    bindUdpClient(listener, endPoint);

                    const int EMIS_APPTS_PORT = 8088;

                    IPEndPoint endPoint2 = new IPEndPoint(IPAddress.Any, EMIS_APPTS_PORT);
                    UdpClient listener2 = new UdpClient();
                    listener2.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                    bindUdpClient(listener2, endPoint2);

                    // ListenForMessages reports its own errors, so this catch sees only what
                    // escapes it. Afterwards both sockets are closed and, while listen is still
                    // set, recreated after a one-second pause.
                    try
                    {
                        while (listen)
                        {
                            // Each call reads at most one datagram, so a burst is drained at one
                            // message per socket on each pass of about 100 ms.
                            ListenForMessages(listener, endPoint, HandleCallInMessages);
                            ListenForMessages(listener2, endPoint2, HandleAppointmentNotifications);

                            Thread.Sleep(100);
                        }
                    }
                    catch (Exception ex)
                    {
                        PatientCallErrorEvent?.Invoke(this, new ErrorEventArgs(ex));
                    }
                    finally
                    {
                        listener.Close();
                        listener2.Close();
                    }

                    if (listen)
                    {
                        // Something went wrong, wait then try again
                        Thread.Sleep(1000);
                    }
                }
            });

            task1.Start();

            Task task2 = new Task(() =>
            {
                // This wait does not test listen. If the listener is stopped before SupplierId is
                // set, the task keeps sleeping until it is set.
                while (SupplierId == Guid.Empty)
                {
                    // rely on the init sequence to get the SupplierId, checking again every 10 seconds
                    Thread.Sleep(1000 * 10);
                }
                // check if listening - may have stop_listening raised already
                while (listen)
                {
                    try
                    {
                        // A failed refresh is reported, and the loop still sleeps and tries again.
                        RefreshSlotNhsNumberCache();
                    }
                    catch (Exception ex)
                    {
                        PatientCallErrorEvent?.Invoke(this, new ErrorEventArgs(ex));
                    }

                    // sleep for two hours, checking, every 60 seconds, if we need to stop
                    // until the slot cache is initialised, refresh again after 5 minutes
                    int ticks = 0;
                    // ticks counts milliseconds slept, in one-minute steps up to 120 minutes
                    // (7,200,000). While the slot cache is not initialised, the loop breaks once
                    // ticks reaches 300,000, so the refresh repeats after about five minutes.
                    while (listen && ticks < 1000 * 60 * 120)
                    {
                        Thread.Sleep(1000 * 60);
                        ticks += 1000 * 60;

                        if (!SlotCacheInitialised && ticks >= 1000 * 60 * 5)
                        {
                            break;
                        }
                    }
                }
            });

            task2.Start();
        }

        /// <summary>
        /// Checks Available so that the poll never blocks, then reads one datagram and decodes it
        /// as ASCII. The outer EMISMsg envelope carries the real message as the text of its Msg
        /// element. Every exception, including the XML load failure and any thrown by
        /// handleMessage, is reported through PatientCallErrorEvent and not rethrown.
        /// </summary>
        private void ListenForMessages(UdpClient listener,
            IPEndPoint endpoint,
            Action<XmlDocument> handleMessage)
        {
            try
            {
                if (listener.Available > 0)
                {
                    // if there is data to read
                    byte[] receivedData = listener.Receive(ref endpoint);
                    // convert the byte[] to a string
                    string strmsg = System.Text.Encoding.ASCII.GetString(receivedData, 0, receivedData.Length);

                    XmlDocument xmlDoc = new XmlDocument();
                    try
                    {
                        xmlDoc.LoadXml(strmsg);
                    }
                    catch (Exception ex)
                    {
                        throw new MISISAPIException("API Error - Call in Message (XML)", "Failed to Load the returned XML: " + ex.Message);
                    }

                    // Only plain messages are handled; compressed or secured messages are ignored
                    XmlNode msgNode = xmlDoc.SelectSingleNode("EMISMsg");
                    // Only an attribute value of exactly "1" marks the message as compressed or
                    // secured. A missing attribute or envelope counts as neither.
                    bool isMsgCompressed = msgNode?.Attributes.GetNamedItem("Compressed")?.Value == "1";
                    bool isMsgSecured = msgNode?.Attributes.GetNamedItem("Secured")?.Value == "1";
                    XmlNode msgXmlDoc = msgNode?.SelectSingleNode("Msg");

                    if (msgXmlDoc != null && !isMsgSecured && !isMsgCompressed)
                    {
                        // Reloading the same XmlDocument replaces the envelope with the inner
                        // message before it is passed to the handler.
                        xmlDoc.LoadXml(msgXmlDoc.InnerText);
                        handleMessage(xmlDoc);
                    }
                }
            }
            catch (Exception ex)
            {
                PatientCallErrorEvent?.Invoke(this, new ErrorEventArgs(ex));
            }
        }

        /// <summary>
        /// Processes only slot messages whose NewId text is "3", and silently ignores other NewId
        /// values. A missing Slot node, or a missing field on a "3" message, throws, and
        /// ListenForMessages reports it. Matching queued call-in events are sent with the
        /// notification, and the notification is kept for later matching.
        /// </summary>
        private void HandleAppointmentNotifications(XmlDocument XML_API)
        {
            XmlNode apptsMsgNode = XML_API.SelectSingleNode("AptsMsg");

            XmlNode sltNode = apptsMsgNode?.SelectSingleNode("Slot");
            if (sltNode == null)
            {
                throw new CALVOVIOException("HandleAppointmentNotifications: AptsMsg/Slot node is missing. XML: " + XML_API.OuterXml);
            }

            string newId = sltNode.SelectSingleNode("NewId")?.InnerText;
            string alertMessage = sltNode.SelectSingleNode("SendInAlertMessage")?.InnerText;
            // Lowercased so that the organisation comparison below does not depend on how EMIS
            // cases the GUID.
            string organisationId = apptsMsgNode.Attributes.GetNamedItem("OrganisationGUID")?.Value?.ToLower();
            string sessionId = apptsMsgNode.Attributes.GetNamedItem("SessionId")?.Value;
            string alertSlotId = sltNode.Attributes.GetNamedItem("Id")?.Value;

            if (newId == "3")
            {
                if (alertMessage == null || organisationId == null || sessionId == null || alertSlotId == null)
                {
                    throw new CALVOVIOException("HandleAppointmentNotifications: Missing required fields (newId=" + newId + ", alertMessage=" + (alertMessage != null ? "present" : "Nothing") + ", organisationId=" + (organisationId != null ? "present" : "Nothing") + ", sessionId=" + (sessionId != null ? "present" : "Nothing") + ", slotId=" + (alertSlotId != null ? "present" : "Nothing") + "). XML: " + XML_API.OuterXml);
                }

                AppointmentNotification notification = new AppointmentNotification
                {
                    Message = alertMessage,
                    ReceivedDate = DateTime.Now,
                    OrganisationId = organisationId,
                    SessionId = sessionId,
                    SlotId = alertSlotId
                };

                // A null OrganisationGuid accepts notifications from any organisation.
                if (OrganisationGuid == null || organisationId == OrganisationGuid)
                {
                    // Expired events are removed first so that they cannot be delivered by this
                    // notification.
                    RemoveOldEvents();

                    List<PatientCallInEventArgs> eventsForDelivery = new List<PatientCallInEventArgs>();
                    List<PatientCallInEventArgs> eventsWaitingForDelivery = new List<PatientCallInEventArgs>();

                    // Splits the queue in two: events that match this notification are delivered,
                    // and the rest stay queued. QueuedEvents is replaced by a new list, not edited
                    // while it is being enumerated.
                    foreach (PatientCallInEventArgs ev in QueuedEvents)
                    {
                        if (CheckEventMatchesNotification(ev, notification))
                        {
                            eventsForDelivery.Add(ev);
                        }
                        else
                        {
                            eventsWaitingForDelivery.Add(ev);
                        }
                    }

                    QueuedEvents = eventsWaitingForDelivery;

                    foreach (PatientCallInEventArgs ev in eventsForDelivery)
                    {
                        SendPatientCallInEvent(ev, notification);
                    }

                    // Keeps at most 20 notifications by dropping from index 0. For example, adding
                    // a 21st removes the one added first.
                    AppointmentNotifications.Add(notification);
                    while (AppointmentNotifications.Count > 20)
                    {
                        // In the rare case we get a flood of messages, and don't need them to check if we may receive a call in
                        // Just dump the oldest
                        AppointmentNotifications.RemoveAt(0);
                    }
                }
            }
        }
    }
}
