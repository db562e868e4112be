/*
 * Resolves patient identifiers, reads a patient's appointments, and reads organisation, location
 * and staff data through remote calls made with the session in strSessionID. Each remote call
 * follows the same steps: check that the method returned 1, check the separate outcome code, log
 * the raw response if _logger is set, strip the default namespace, and load the response into an
 * XmlDocument. Any failure becomes a MISISAPIException. The document from GetOrganisation is
 * reused by primary_organisation and staff_list, and patient_appointments reads it only when it
 * needs location and staff names. get_booked_appointments_by_date turns absolute dates into minute
 * offsets from now and passes them to get_booked_appointments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Microsoft.VisualBasic;
using calvovio.library.domain;

namespace calvovio.library
{
    public abstract partial class EmisBaseApi : cls_EMIS, IClinicalAPI
    {
        /// <summary>
        /// Returns the DBID text of the first Patient under PatientMatches/PatientList, so if
        /// several patients match, the one listed first wins.
        /// </summary>
        public string patient_nationalId_to_localId(string nationalId)
        {
            if (string.IsNullOrEmpty(nationalId))
            {
                throw new ArgumentNullException(nameof(nationalId));
            }

            object error_description = null;
            object received_XML = null;
            object outcome = null;

            // The return value only says whether the method itself ran. The business result comes
            // back separately in outcome, so both must be checked before the XML is used.
            if (EmisGetMatchedPatient(strSessionID, nationalId, ref received_XML, ref error_description, ref outcome) != 1)
            {
                throw new MISISAPIException("API Error - GetMatchedPatient (Method)",
                    Interaction.IIf(Strings.Len(error_description) != 0, error_description, "").ToString());
            }

            // Conversion.Val turns the outcome object into a number, and non-numeric text gives 0.
            // Only 1 continues; 0 and any other unlisted code fall to the default branch.
            switch (Conversion.Val(outcome))
            {
                case 1:
                    break;
                case 2:
                    throw new MISISAPIException("API Error - GetMatchedPatient (Outcome)",
                        ("Access denied" + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, "")).ToString());
                case 3:
                    // Not found is raised as a CALVOVIOException, not a MISISAPIException, so callers
                    // can tell a missing patient apart from an API failure.
                    throw new CALVOVIOException("Not found");
                default:
                    throw new MISISAPIException("API Error - GetMatchedPatient (Outcome)",
                        ("Unknown outcome code: " + outcome + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, ""))
                        .ToString());
            }

            // The response is logged before the namespace is removed, so the log holds the XML
            // exactly as it was received.
            if (_logger != null) _logger.Write(received_XML.ToString(), "GetMatchedPatient_out");
            // The XPath paths below have no namespace prefix, and such paths only match elements
            // with no namespace, so the default namespace must be removed first.
            received_XML = removeDefaultNamespaceFromXML(received_XML.ToString());

            XmlDocument XmlDoc = new XmlDocument();
            try
            {
                XmlDoc.LoadXml(received_XML.ToString());
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetMatchedPatient (XML)",
                    "Failed to Load the returned XML: " + ex.Message);
            }

            return ModCALVOVIO.ChkXMLNode(XmlDoc.SelectSingleNode("PatientMatches/PatientList/Patient").SelectSingleNode("DBID"));
        }

        /// <summary>
        /// Splits the requested range into windows of at most 90 days and makes one call per
        /// window. Results are collected into a single list, trimmed to the exact start and end
        /// times.
        /// </summary>
        public virtual appointment_slot_list patient_appointments(string id, DateTime startDate, DateTime endDate, bool includeDetailsForArrived = false)
        {
            appointment_slot_list appointment_list = new appointment_slot_list();
            // ToLocalTime treats a value whose Kind is Unspecified as UTC and shifts it, so
            // callers should pass UTC or Local values.
            startDate = startDate.ToLocalTime();
            endDate = endDate.ToLocalTime();

            // A reversed range returns the empty list without making any remote call.
            if (DateTime.Compare(startDate, endDate) > 0)
            {
                return appointment_list;
            }

            // Example: a 120-day range starting on day 0 is fetched as days 0 to 90, then days 91
            // to 120.
            TimeSpan dayRange = new TimeSpan(90, 0, 0, 0);
            var dateIterator = startDate.Date;

            object error_description = null;
            object received_XML = null;
            object outcome = null;

            DateTime dayRangeEnd;

            do
            {
                // The window end is clamped to endDate's date. This is what makes the loop
                // condition at the bottom become equal and stop.
                dayRangeEnd = dateIterator.Add(dayRange);
                if (DateTime.Compare(dayRangeEnd, endDate) > 0)
                {
                    dayRangeEnd = endDate.Date;
                }

                // Window bounds are sent as day/month/year strings. In a custom format, '/' is
                // replaced by the current culture's date separator.
                string dayRangeStart = dateIterator.ToString("dd/MM/yyyy");
                string dayRangeEndString = dayRangeEnd.ToString("dd/MM/yyyy");

                if (EmisGetPatientAppointments(strSessionID, id, dayRangeStart, dayRangeEndString, ref received_XML,
                        ref error_description, ref outcome) != 1)
                {
                    throw new MISISAPIException("API Error - GetPatientAppointments (Method)",
                        Interaction.IIf(Strings.Len(error_description) != 0, error_description, "").ToString());
                }

                switch (Conversion.Val(outcome))
                {
                    case -1:
                        throw new MISISAPIException("API Error - GetPatientAppointments (Outcome)",
                            ("Technical error" + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, ""))
                            .ToString());
                    case 1:
                        break;
                    case 2:
                        throw new MISISAPIException("API Error - GetPatientAppointments (Outcome)",
                            ("Access denied" + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, ""))
                            .ToString());
                    // Outcome 3 is treated as a window with no appointments. In a do-while loop,
                    // continue jumps to the loop condition, so the range still advances and the
                    // loop still ends on the last window.
                    case 3:
                        dateIterator = dayRangeEnd.AddDays(1);
                        continue;
                    default:
                        throw new MISISAPIException("API Error - GetPatientAppointments (Outcome)",
                            ("Unknown outcome code: " + outcome + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, "")).ToString());
                }

                if (_logger != null) _logger.Write(received_XML.ToString(), "GetPatientAppointments_out");
                received_XML = removeDefaultNamespaceFromXML(received_XML.ToString());

                XmlDocument XmlDoc = new XmlDocument();
                try
                {
                    XmlDoc.LoadXml(received_XML.ToString());
                }
                catch (Exception ex)
                {
                    throw new MISISAPIException("API Error - GetPatientAppointments (XML)",
                        "Failed to Load the returned XML: " + ex.Message);
                }

                // Declared inside the loop, so the organisation data is fetched at most once per
                // window, and only when a Waiting appointment needs details.
                XmlDocument XmlDocOrganisation = null;
                domain.location[] orgLocations = null;
                staff_list orgStaff = null;

                try
                {
                    foreach (XmlNode node in XmlDoc.SelectNodes("PatientAppointmentList/Appointment"))
                    {
                        // Each Appointment node becomes an appointment_slot. Any exception from
                        // this or the steps below is caught by the catch that follows.
                        appointment_slot appointment = initialiseAppointmentFromPatientSlotXml(node);

                        // Add available back to booked
                        if (appointment.Status == appointment_slot.SlotStatus.Available)
                        {
                            appointment.Status = appointment_slot.SlotStatus.Booked;
                        }

                        // Add clinic details if available
                        if (appointment.Status == appointment_slot.SlotStatus.Waiting && includeDetailsForArrived)
                        {
                            if (XmlDocOrganisation == null)
                            {
                                // Locations and staff both come from the same organisation
                                // document, so one remote call serves every Waiting appointment in
                                // this window.
                                XmlDocOrganisation = GetOrganisation();
                                orgLocations = LocationList(XmlDocOrganisation);
                                orgStaff = StaffList(XmlDocOrganisation);
                            }

                            // Passed by ref so Site can be replaced by a location name and
                            // ConsultingStaff can be filled in on the same slot.
                            GetExtraAppointmentDetails(ref appointment, orgLocations, orgStaff);

                        }

                        // Windows cover whole days, so the API can return appointments before
                        // startDate's time or after endDate's time. This inclusive check drops
                        // them.
                        if (DateTime.Compare(appointment.StartTime, startDate) >= 0 &&
                            DateTime.Compare(appointment.StartTime, endDate) <= 0)
                        {
                            appointment_list.Add(appointment);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception inside the loop is rewrapped with the parsing message,
                    // including a MISISAPIException thrown by GetOrganisation.
                    throw new MISISAPIException("API Error - GetPatientAppointments (XML)",
                        "Failure whilst parsing the returned XML: " + ex.Message);
                }

                // The next window starts the day after this one ends, so no day is requested
                // twice.
                dateIterator = dayRangeEnd.AddDays(1);
            } while (DateTime.Compare(dayRangeEnd, endDate.Date) != 0);

            return appointment_list;
        }

        /// <summary>
        /// appointment.Site arrives holding a location ID and leaves holding that location's name.
        /// It is set to null if no location has that ID. ConsultingStaff is null when no staff ID
        /// matches.
        /// </summary>
        private void GetExtraAppointmentDetails(ref appointment_slot appointment, domain.location[] locations, staff_list staff)
        {
            var siteId = appointment.Site;
            // The locations array holds organisations first and then location types. If both share
            // an ID, FirstOrDefault picks the organisation's name.
            var location = locations.FirstOrDefault(x => x.ID == siteId);
            if (location != null)
            {
                appointment.Site = location.Name;
            }
            else
            {
                appointment.Site = null;
            }

            var consultingStaffId = appointment.ConsultingStaffId;
            // FirstOrDefault returns null when no staff ID matches, and that null is stored
            // directly.
            var staffMember =
                staff.FirstOrDefault(x => x.ID == consultingStaffId);
            appointment.ConsultingStaff = staffMember;
        }

        /// <summary>
        /// Builds the organisation from the first Organisation node in a fresh GetOrganisation
        /// response. Its name is read from LocationName, and its address from the Address child
        /// nodes.
        /// </summary>
        public domain.organisation primary_organisation()
        {
            domain.organisation organisations;

            XmlNode organisationNode = GetOrganisation().SelectSingleNode("OrganisationInformation/OrganisationList/Organisation");
            // Checked up front so that a missing node gives a clear error rather than a failure
            // inside the field reads below.
            if (organisationNode == null)
            {
                throw new MISISAPIException("API Error - GetOrganisation (XML)",
                    "OrganisationList/Organisation node is missing");
            }

            try
            {
                organisations = new domain.organisation
                {
                    ID = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("DBID")),
                    GUID = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("GUID")),
                    NationalCode = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("NationalCode")),
                    OrganisationName = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("LocationName")),
                    Address = new address
                    {
                        Id = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("Address/RefID")),
                        Address1 = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("Address/HouseNameFlat")),
                        Address2 = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("Address/Street")),
                        Address3 = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("Address/Village")),
                        PostCode = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("Address/PostCode"))
                    }
                };
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetOrganisation (XML)",
                    "Failure whilst parsing the returned XML: " + ex.Message);
            }

            return organisations;
        }

        /// <summary>
        /// Fetches the signed-in user's Person record and maps it to staff. Outcome codes -1, 2, 3
        /// and 4 each produce their own message, and only 1 continues.
        /// </summary>
        public staff staff_getcurrent()
        {
            staff person;

            object error_description = null;
            object outcome = null;
            object received_xml = null;

            if (EmisGetCurrentUser(strSessionID, ref received_xml, ref error_description, ref outcome) != 1)
            {
                throw new MISISAPIException("API Error - GetCurrentUser (Method)",
                    Interaction.IIf(Strings.Len(error_description) != 0, error_description, "").ToString());
            }

            switch (Conversion.Val(outcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - GetCurrentUser (Outcome)",
                        ("Technical error" + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, ""))
                        .ToString());
                case 1:
                    break;
                case 2:
                    throw new MISISAPIException("API Error - GetCurrentUser (Outcome)",
                        ("Access denied" + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, ""))
                        .ToString());
                case 3:
                    throw new MISISAPIException("API Error - GetCurrentUser (Outcome)",
                        ("Other technical error" + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, ""))
                        .ToString());
                case 4:
                    throw new MISISAPIException("API Error - GetCurrentUser (Outcome)",
                        ("Not logged in" + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, ""))
                        .ToString());
                default:
                    throw new MISISAPIException("API Error - GetCurrentUser (Outcome)",
                        ("Unknown outcome code: " + outcome + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, "")).ToString());
            }

            if (_logger != null) _logger.Write(received_xml.ToString(), "GetCurrentUser_out");
            received_xml = removeDefaultNamespaceFromXML(received_xml.ToString());

            XmlDocument XML_API = new XmlDocument();
            try
            {
                XML_API.LoadXml(received_xml.ToString());
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetCurrentUser (XML)",
                    "Failed to Load the returned XML: " + ex.Message);
            }


            // An explicit check, so a response without a Person node reports that node as missing
            // rather than failing inside the mapper.
            XmlNode personNode = XML_API.SelectSingleNode("UserDetails/Person");
            if (personNode == null)
            {
                throw new MISISAPIException("API Error - GetCurrentUser (XML)", "UserDetails/Person node is missing");
            }

            try
            {
                // Mapping errors from initialiseStaffFromPersonXML are rewrapped as XML parsing
                // failures.
                var user = initialiseStaffFromPersonXML(personNode);
                person = user;
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetCurrentUser (XML)",
                    "Failure whilst parsing the returned XML: " + ex.Message);
            }

            return person;
        }

        /// <summary>
        /// Makes a new remote organisation call on every use; nothing is cached between calls.
        /// </summary>
        public staff_list staff_list()
        {
            XmlDocument XML_API = GetOrganisation();
            return StaffList(XML_API);
        }

        /// <summary>
        /// Maps each UserList/User node with the same person mapper that staff_getcurrent uses. No
        /// User nodes gives an empty list, and one bad node aborts the whole list.
        /// </summary>
        private staff_list StaffList(XmlDocument XML_API)
        {
            staff_list staffList = new staff_list();

            try
            {
                foreach (XmlNode personNode in XML_API.SelectNodes("OrganisationInformation/UserList/User"))
                {
                    var person = initialiseStaffFromPersonXML(personNode);
                    staffList.Add(person);
                }
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetOrganisation (XML)",
                    "Failure whilst parsing the returned XML: " + ex.Message);
            }

            return staffList;
        }

        /// <summary>
        /// Makes the organisation call and returns the parsed document without the default
        /// namespace. Unlike the other calls, it has no not-found outcome, so anything other than 1
        /// or 2 is reported as unknown.
        /// </summary>
        private XmlDocument GetOrganisation()
        {
            object error_description = null;
            object outcome = null;
            object received_xml = null;

            if (EmisGetOrganisation(strSessionID, ref received_xml, ref error_description, ref outcome) != 1)
            {
                throw new MISISAPIException("API Error - GetOrganisation (Method)",
                    Interaction.IIf(Strings.Len(error_description) != 0, error_description, "").ToString());
            }

            switch (Conversion.Val(outcome))
            {
                case 1:
                    break;
                case 2:
                    throw new MISISAPIException("API Error - GetOrganisation (Outcome)",
                        ("Access denied" + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, ""))
                        .ToString());
                default:
                    throw new MISISAPIException("API Error - GetOrganisation (Outcome)",
                        ("Unknown outcome code: " + outcome + Interaction.IIf(Strings.Len(error_description) != 0, " " + error_description, ""))
                        .ToString());
            }

            if (_logger != null) _logger.Write(received_xml.ToString(), "GetOrganisation_out");
            received_xml = removeDefaultNamespaceFromXML(received_xml.ToString());

            XmlDocument XML_API = new XmlDocument();
            try
            {
                XML_API.LoadXml(received_xml.ToString());
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetOrganisation (XML)",
                    "Failed to Load the returned XML: " + ex.Message);
            }

            return XML_API;
        }

        /// <summary>
        /// Merges two sources into one lookup array: Organisation entries named by LocationName,
        /// then LocationType entries named by Description, both keyed by DBID.
        /// </summary>
        private domain.location[] LocationList(XmlDocument XML_API)
        {
            var locationList = new List<domain.location>();
            try
            {
                foreach (XmlNode organisationNode in XML_API.SelectNodes("OrganisationInformation/OrganisationList/Organisation"))
                {
                    domain.location location = new domain.location
                    {
                        ID = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("DBID")),
                        GUID = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("GUID")),
                        Name = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("LocationName")),
                    };

                    locationList.Add(location);
                }
                
                // Location types are added after organisations, which sets their lower priority in
                // GetExtraAppointmentDetails.
                foreach (XmlNode organisationNode in XML_API.SelectNodes("OrganisationInformation/LocationTypeList/LocationType"))
                {
                    domain.location location = new domain.location
                    {
                        ID = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("DBID")),
                        GUID = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("GUID")),
                        Name = ModCALVOVIO.ChkXMLNode(organisationNode.SelectSingleNode("Description")),
                    };

                    locationList.Add(location);
                }
            }
            catch (Exception ex)
            {
                throw new MISISAPIException("API Error - GetOrganisation (XML)",
                    "Failure whilst parsing the returned XML: " + ex.Message);
            }

            return locationList.ToArray();
        }

        /// <summary>
        /// Converts dates into minute offsets from now: end is the number of minutes from now until
        /// endDate, and start is the number of minutes from startDate back to now.
        /// </summary>
        public appointment_slot_list get_booked_appointments_by_date(DateTime startDate, DateTime endDate, bool includeDetails = false, AppointmentFilters filters = null)
        {
            // If endDate is already past, end is negative.
            long end = DateAndTime.DateDiff(DateInterval.Minute, DateTime.Now, endDate);
            long start = DateAndTime.DateDiff(DateInterval.Minute, startDate, DateTime.Now);

            // The look-back is capped at one hour. For example, a startDate about 180 minutes ago
            // becomes 60, while a future startDate gives a negative value that is not capped.
            if (start > 60L)
            {
                start = 60L;
            }

            // The int casts sit inside checked, so a minute count beyond the int range throws
            // OverflowException instead of wrapping around.
            return checked(get_booked_appointments((int)start, (int)end, includeDetails, filters));
        }
    }
}
