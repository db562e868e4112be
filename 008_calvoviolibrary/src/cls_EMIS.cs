/*
 * Converts XML nodes from a clinical system's responses into the program's domain objects (staff,
 * appointment slots, patient demographics and blood-pressure readings), and parses two compact
 * string identifiers. cls_EMIS is an abstract base whose protected helpers feed each other.
 * CombinedDateTime and EMISAppointmentStatusStringToSlotStatus are shared by the three appointment
 * builders, and GetNhsNumber and APIXMLElementToDate fill the patient part of a booked
 * appointment. AppointmentSlotIdBase splits an id string and hands the halves to a derived type
 * chosen by a prefix letter, while DrugId joins and splits an integer and a scheme around '~'. The
 * helpers query with unprefixed XPath, which in System.Xml only matches elements in no namespace.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using calvovio;
using calvovio.library.domain;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;

namespace calvovio.library
{
    public abstract class cls_EMIS
    {
        /// <summary>
        /// Pipe-delimited list of codes, with a pipe before and after each one, so a lookup can
        /// search for a code wrapped in pipes without matching part of a longer code.
        /// </summary>
        protected const string PatientCurrent = "|1|2|3|4|5|6|7|8|9|10|";
        protected const string EMIS_SupplierID = "F65ACDD6-273C-4CDB-862A-CFCBD8BF8249";
        /// <summary>
        /// Session identifier kept per instance for derived classes; nothing in this class reads or
        /// sets it.
        /// </summary>
        protected string strSessionID;

        /// <summary>
        /// Treats null, empty and the exact text "0" as an unregistered patient; any other text,
        /// including " 0" or "00", counts as a registered id.
        /// </summary>
        protected static bool IsIdOfUnregisteredPatient(string id)
        {
            return string.IsNullOrEmpty(id) || Operators.CompareString(id, "0", false) == 0;
        }

        /// <summary>
        /// Returns the FieldValue of the first CustomRegistrationEntry child whose FieldName
        /// matches strFieldName exactly (binary, case-sensitive compare), or "" when the node is
        /// null, no field name matches, or the first entry gives empty text.
        /// </summary>
        protected string GetCustomEMISReg(XmlNode oNode, string strFieldName)
        {
            var result = "";

            // The gate tests only the first CustomRegistrationEntry, so when its text is empty the
            // loop is skipped even if later entries exist.
            if (oNode != null && Operators.CompareString(ModCALVOVIO.ChkXMLNode(oNode.SelectSingleNode("CustomRegistrationEntry")), "", false) != 0)
            {
                foreach (XmlNode node in oNode.SelectNodes("CustomRegistrationEntry"))
                {
                    if (Operators.CompareString(ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("FieldName")), strFieldName, false) == 0)
                    {
                        result = ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("FieldValue"));
                        break;
                    }
                }
            }
            else
            {
                result = string.Empty;
            }

            return result;
        }

        /// <summary>
        /// Builds a new random GUID wrapped in braces with its hex digits in upper case, 38
        /// characters in all, in the form {XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}.
        /// </summary>
        protected string EMIS_GUID()
        {
            string result = "{" + Strings.UCase(Guid.NewGuid().ToString()) + "}";
            return result;
        }

        /// <summary>
        /// Maps a scheme code to a display name: only the exact text "READ2" is recognised, and any
        /// other value comes back prefixed, e.g. "SNOMED" gives "Unknown - SNOMED".
        /// </summary>
        protected string CodingScheme(string strScheme)
        {
            string result;
            string b = strScheme;

            if (Operators.CompareString(b, "READ2", false) == 0)
            {
                result = "Read V2";
            }
            else
            {
                result = "Unknown - " + strScheme;
            }

            return result;
        }

        /// <summary>
        /// Strips default namespace declarations so the unprefixed XPath used by the builders can
        /// match elements that would otherwise sit in that namespace.
        /// </summary>
        protected string removeDefaultNamespaceFromXML(string xml)
        {
            string result;

            if (string.IsNullOrEmpty(xml))
            {
                result = xml;
            }
            else
            {
                // Matches the literal xmlns= followed by a quoted value, e.g. <Root xmlns="urn:a">
                // becomes <Root >. Prefixed declarations such as xmlns:x="..." do not match
                // because the pattern needs '=' straight after xmlns.
                result = Regex.Replace(xml, "xmlns=[^\\\"]*\\\"[^\\\"]*\\\"", string.Empty, RegexOptions.IgnoreCase | RegexOptions.Multiline);
            }

            return result;
        }

        /// <summary>
        /// Parses the date node and then, when the time node has text, adds that time of day to it.
        /// The result has DateTimeKind.Unspecified, which callers rely on when they set or convert
        /// the kind.
        /// </summary>
        protected DateTime CombinedDateTime(XmlNode dateNode, XmlNode timeNode)
        {
            string[] dateFormats = new string[]
            {
                "dd/MM/yyyy",
                "d.M.yyyy"
            };
            string[] timeFormats = new string[]
            {
                "HH:mm:ss",
                "HH:mm",
                "hh:mm:sstt",
                "hh:mmtt"
            };

            // A missing date is an error, while a missing or empty time node leaves the result at
            // midnight.
            if (dateNode == null)
            {
                throw new ArgumentNullException("dateNode");
            }

            DateTime dateValue;
            // The date must match one of the two formats exactly, in the invariant culture:
            // slash-separated with two-digit day and month, or dot-separated with one or two
            // digits.
            if (!DateTime.TryParseExact(dateNode.InnerText, dateFormats
                , System.Globalization.CultureInfo.InvariantCulture
                , System.Globalization.DateTimeStyles.None
                , out dateValue))
            {
                throw new FormatException(string.Format("Date element ({0}) was not in an expected format ({1})", dateNode.InnerText, string.Join(", ", dateFormats)));
            }

            // The null-conditional operator makes a null time node behave like an empty one, so no
            // time is added.
            if (!string.IsNullOrEmpty(timeNode?.InnerText))
            {
                DateTime timeResult;

                // A time-only format parses onto the current date, so only the hour, minute,
                // second and millisecond parts are taken. For example "02:15PM" matches hh:mmtt
                // and adds 14 h 15 min.
                if (!DateTime.TryParseExact(timeNode.InnerText, timeFormats
                , System.Globalization.CultureInfo.InvariantCulture
                , System.Globalization.DateTimeStyles.None
                , out timeResult))
                {
                    throw new FormatException(string.Format("StartTime element ({0}) was not in an expected format ({1})", timeNode.InnerText, string.Join(", ", timeFormats)));
                }

                dateValue = dateValue.Add(new TimeSpan(0, timeResult.Hour, timeResult.Minute, timeResult.Second, timeResult.Millisecond));
            }

            return dateValue;
        }

        /// <summary>
        /// Returns null for a missing or blank element or for text in none of the three formats. A
        /// successful parse is labelled UTC without any clock conversion, so the digits stay as
        /// they were written.
        /// </summary>
        protected static DateTime? APIXMLElementToDate(XmlNode dateElement)
        {
            if (dateElement == null || string.IsNullOrWhiteSpace(dateElement.InnerText))
                return null;

            var dateFormats = new[] { "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm", "dd/MM/yyyy" };
            DateTime dt;

            if (DateTime.TryParseExact(dateElement.InnerText, dateFormats, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dt))
            {
                return DateTime.SpecifyKind(dt, DateTimeKind.Utc);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Lower-cases the status text and maps known phrases to slot states; any other text gives
        /// NotKnown. Pairs such as "sent in"/"send in" and "blocked"/"embargoed" map to the same
        /// state. A null argument fails at ToLower.
        /// </summary>
        protected AppointmentSlotInFull.SlotStatus EMISAppointmentStatusStringToSlotStatus(string s)
        {
            AppointmentSlotInFull.SlotStatus result;
            string b = s.ToLower();

            if (Operators.CompareString(b, "available", false) == 0 || Operators.CompareString(b, "slot available", false) == 0)
            {
                result = AppointmentSlotInFull.SlotStatus.Available;
            }
            else if (Operators.CompareString(b, "blocked", false) == 0 || Operators.CompareString(b, "embargoed", false) == 0)
            {
                result = AppointmentSlotInFull.SlotStatus.Unavailable;
            }
            else if (Operators.CompareString(b, "booked", false) == 0)
            {
                result = AppointmentSlotInFull.SlotStatus.Booked;
            }
            else if (Operators.CompareString(b, "arrived", false) == 0)
            {
                result = AppointmentSlotInFull.SlotStatus.Waiting;
            }
            else if (Operators.CompareString(b, "sent in", false) == 0 || Operators.CompareString(b, "send in", false) == 0)
            {
                result = AppointmentSlotInFull.SlotStatus.BeingSeen;
            }
            else if (Operators.CompareString(b, "left", false) == 0)
            {
                result = AppointmentSlotInFull.SlotStatus.Left;
            }
            else if (Operators.CompareString(b, "walked out", false) == 0)
            {
                result = AppointmentSlotInFull.SlotStatus.WalkedOut;
            }
            else
            {
                result = AppointmentSlotInFull.SlotStatus.NotKnown;
            }

            return result;
        }

        /// <summary>
        /// Builds a staff record from a person node. DBID fills both ID and AppointmentStaffId, and
        /// Sex is derived from the title rather than read from a field.
        /// </summary>
        protected staff initialiseStaffFromPersonXML(XmlNode fromNode)
        {
            var result = new staff();

            result.ID = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("DBID"));
            result.AppointmentStaffId = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("DBID"));
            result.GUID = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("GUID"));
            result.Title = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("Title"));
            // Initials are computed from the full FirstNames text, before it is split into a
            // forename and middle names below.
            result.Initials = ModCALVOVIO.GetInitials(ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("FirstNames")), "");

            var forename = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("FirstNames"));
            var middlenames = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("FirstNames"));
            // Splits FirstNames at the first space using the 1-based InStr. For "Alpha Beta Gamma"
            // InStr gives 6, Left takes 5 characters ("Alpha"), and Right takes 16 - 6 = 10
            // characters ("Beta Gamma"). With no space the whole text is the forename and the
            // middle names are empty.
            if (Strings.InStr(1, forename, " ") != 0)
            {
                forename = Strings.Left(forename, checked(Strings.InStr(1, forename, " ") - 1));
            }
            if (Strings.InStr(1, middlenames, " ") != 0)
            {
                middlenames = Strings.Right(middlenames, checked(Strings.Len(middlenames) - Strings.InStr(1, middlenames, " ")));
            }
            else
            {
                middlenames = "";
            }

            result.Forename = forename;
            result.Middlenames = middlenames;
            result.Surname = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("LastName"));
            result.Sex = ModCALVOVIO.GetSexByTitle(ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("Title")));
            result.Mnemonic = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("Mnemonic"));
            // Consult is true only for an exact upper-case "Y".
            result.Consult = (Operators.CompareString(ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("Consulter")), "Y", false) == 0);

            // An absent or empty ActiveEMISUser counts as active. Only a non-empty value other
            // than "Y" marks the staff member inactive.
            var activeUser = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("ActiveEMISUser"));
            if (Operators.CompareString(activeUser, "", false) != 0)
            {
                if (Operators.CompareString(activeUser, "Y", false) == 0)
                {
                    result.Active = true;
                }
                else
                {
                    result.Active = false;
                }
            }
            else
            {
                result.Active = true;
            }

            result.Category = ModCALVOVIO.ChkXMLNode(fromNode.SelectSingleNode("Category/Description"));

            return result;
        }

        /// <summary>
        /// Builds a slot from a patient-oriented slot node. The start time keeps the parsed
        /// wall-clock digits and is labelled Local, with no time-zone conversion.
        /// </summary>
        protected appointment_slot initialiseAppointmentFromPatientSlotXml(XmlNode fromSlotNode)
        {
            var result = new appointment_slot();

            result.Id = ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("SlotID"));

            var date = this.CombinedDateTime(fromSlotNode.SelectSingleNode("Date"), fromSlotNode.SelectSingleNode("StartTime"));
            result.StartTime = DateTime.SpecifyKind(date, DateTimeKind.Local);

            // Conversions.ToInteger throws if Duration is not numeric, including when it is empty.
            result.Duration = Conversions.ToInteger(ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Duration")));
            result.Type = ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Type/Description"));
            result.Site = ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("SiteID"));
            result.Session = ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("SessionName"));

            var holderID = "";
            // Every holder DBID is added to SessionHolders, and holderID keeps the last one, which
            // becomes ConsultingStaffId. With no holders it stays "".
            foreach (XmlNode holderNode in fromSlotNode.SelectNodes("HolderList/Holder"))
            {
                result.SessionHolders.Add(ModCALVOVIO.ChkXMLNode(holderNode.SelectSingleNode("DBID")));
                holderID = ModCALVOVIO.ChkXMLNode(holderNode.SelectSingleNode("DBID"));
            }

            // The explicit cast converts between the two enum types by underlying integer value,
            // so each member of AppointmentSlotInFull.SlotStatus has to share its number with the
            // matching appointment_slot.SlotStatus member.
            result.Status = (appointment_slot.SlotStatus)this.EMISAppointmentStatusStringToSlotStatus(ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Status")));

            var notes_ = new Dictionary<string, string>();
            // CompareString treats null as an empty string, so Reason and Notes are added only
            // when their text is non-empty.
            if (Operators.CompareString(ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Reason")), null, false) != 0)
            {
                notes_.Add("Reason", ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Reason")));
            }
            if (Operators.CompareString(ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Notes")), null, false) != 0)
            {
                notes_.Add("Notes", ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Notes")));
            }
            result.Notes = notes_;

            result.ConsultingStaffId = holderID;

            return result;
        }

        /// <summary>
        /// Picks the first non-empty identifier in the order NhsNumber, CHINumber,
        /// SocialSecurityNumber. When all are empty it returns whatever the SocialSecurityNumber
        /// lookup gave. It is virtual so a derived class can change the order or the sources.
        /// </summary>
        protected virtual string GetNhsNumber(XmlNode patientNode)
        {
            string result;
            string bNode = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("NhsNumber"));
            string chiNode = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("CHINumber"));
            string ssnNode = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("SocialSecurityNumber"));

            if (string.IsNullOrEmpty(bNode))
            {
                if (string.IsNullOrEmpty(chiNode))
                {
                    result = ssnNode;
                }
                else
                {
                    result = chiNode;
                }
            }
            else
            {
                result = bNode;
            }

            return result;
        }

        /// <summary>
        /// Builds a slot from a booked-appointment node that carries both an Appointment and a
        /// Patient child. The status is always Booked, whatever the XML says.
        /// </summary>
        protected appointment_slot initialiseAppointmentFromBookedXML(XmlNode fromBookedNode)
        {
            var result = new appointment_slot();

            result.Id = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Appointment/ID/DBID"));

            // Patient demographics
            string forename = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Patient/FirstNames"));
            // Same first-space split as in initialiseStaffFromPersonXML: the first word becomes
            // the forename and the rest become the middle names.
            string middlenames = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Patient/FirstNames"));
            if (Strings.InStr(1, forename, " ") != 0)
            {
                forename = Strings.Left(forename, checked(Strings.InStr(1, forename, " ") - 1));
            }
            if (Strings.InStr(1, middlenames, " ") != 0)
            {
                middlenames = Strings.Right(middlenames, checked(Strings.Len(middlenames) - Strings.InStr(1, middlenames, " ")));
            }
            else
            {
                middlenames = "";
            }
            string sex = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Patient/Sex"));
            // Only the exact text "Indeterminate" is shortened to "I"; other sex values pass
            // through unchanged.
            if (Operators.CompareString(sex, "Indeterminate", false) == 0)
            {
                sex = "I";
            }
            result.Patient = new patient_demographics
            {
                ID = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Patient/DBID")),
                Title = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Patient/Title")),
                Forename = forename,
                Middlenames = middlenames,
                Surname = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Patient/FamilyName")),
                KnownAs = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Patient/CallingName")),
                Sex = sex,
                DOB = APIXMLElementToDate(fromBookedNode.SelectSingleNode("Patient/DateOfBirth")),
                NhsNumber = this.GetNhsNumber(fromBookedNode.SelectSingleNode("Patient"))
            };

            // The appointment time is read from the Time element, and the result is labelled Local
            // without conversion, as in the patient-slot builder.
            DateTime date = this.CombinedDateTime(fromBookedNode.SelectSingleNode("Appointment/Date"), fromBookedNode.SelectSingleNode("Appointment/Time"));
            result.StartTime = DateTime.SpecifyKind(date, DateTimeKind.Local);

            // AppointmentSite fills both SiteId and Site, so the two hold the same text here.
            result.SiteId = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Appointment/AppointmentSite"));
            result.Site = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Appointment/AppointmentSite"));

            result.SessionId = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Appointment/SessionId"));
            result.Session = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Appointment/AppointmentName"));

            // SessionHolders come from RefID values, while ConsultingStaffId is read separately
            // from SessionHolder/DBID, so the two need not hold the same id.
            foreach (XmlNode holderNode in fromBookedNode.SelectNodes("Appointment/SessionUsersList/SessionUser"))
            {
                result.SessionHolders.Add(ModCALVOVIO.ChkXMLNode(holderNode.SelectSingleNode("RefID")));
            }

            result.Status = appointment_slot.SlotStatus.Booked;

            result.ConsultingStaffId = ModCALVOVIO.ChkXMLNode(fromBookedNode.SelectSingleNode("Appointment/SessionHolder/DBID"));

            return result;
        }

        /// <summary>
        /// Builds a slot from a slot node plus its enclosing session node. Date, site, session name
        /// and holders come from the session, and id, time, length, type, status, patient and notes
        /// come from the slot.
        /// </summary>
        protected appointment_slot initialiseAppointmentFromSlotXML(XmlNode fromSlotNode, XmlNode fromSessionNode)
        {
            var result = new appointment_slot();

            result.Id = ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("DBID"));

            // SlotLength is read first as whole minutes. If that fails it is read as a TimeSpan
            // and rounded to minutes, e.g. "00:10:30" gives 10.5, which Math.Round takes to 10 (to
            // even). If both parses fail, value keeps the 0 written by the failed int.TryParse.
            var durationNode = ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("SlotLength"));
            int value;
            if (!int.TryParse(durationNode, out value))
            {
                TimeSpan duration1;
                if (TimeSpan.TryParse(durationNode, out duration1))
                {
                    value = checked((int)Math.Round(duration1.TotalMinutes));
                }
            }

            // The combined time is treated as UK wall-clock time. TimeZoneConverter resolves the
            // Windows zone id "GMT Standard Time" on any platform. ConvertTime accepts the
            // Unspecified kind from CombinedDateTime, and the UTC result is then shown in the
            // server's local zone; a 10:00 summer slot, for example, becomes 09:00 UTC.
            var date = this.CombinedDateTime(fromSessionNode.SelectSingleNode("Date"), fromSlotNode.SelectSingleNode("StartTime"));
            var gmtTimeZone = TimeZoneConverter.TZConvert.GetTimeZoneInfo("GMT Standard Time");
            date = TimeZoneInfo.ConvertTime(date, gmtTimeZone, TimeZoneInfo.Utc);
            result.StartTime = date.ToLocalTime();
            result.Duration = value;

            result.Type = ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Type/Description"));
            result.TypeId = ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Type/TypeID"));

            result.Site = ModCALVOVIO.ChkXMLNode(fromSessionNode.SelectSingleNode("Site/Name"));
            result.SiteId = ModCALVOVIO.ChkXMLNode(fromSessionNode.SelectSingleNode("Site/DBID"));

            result.Session = ModCALVOVIO.ChkXMLNode(fromSessionNode.SelectSingleNode("Name"));
            result.SessionId = ModCALVOVIO.ChkXMLNode(fromSessionNode.SelectSingleNode("DBID"));

            var holderID = "";
            // As in the patient-slot builder, the last holder's DBID becomes ConsultingStaffId, or
            // "" when the session has no holders.
            foreach (XmlNode holderNode in fromSessionNode.SelectNodes("HolderList/Holder"))
            {
                result.SessionHolders.Add(ModCALVOVIO.ChkXMLNode(holderNode.SelectSingleNode("DBID")));
                holderID = ModCALVOVIO.ChkXMLNode(holderNode.SelectSingleNode("DBID"));
            }

            result.Status = (appointment_slot.SlotStatus)this.EMISAppointmentStatusStringToSlotStatus(ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Status")));

            // Only the first patient under PatientList is used, and no patient is set when the
            // list is absent. The surname comes from Surname here, not the FamilyName element used
            // for booked appointments.
            XmlNode patientNode = fromSlotNode.SelectSingleNode("PatientList/Patient");
            if (patientNode != null)
            {
                // Patient demographics
                string forename = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("FirstNames"));
                string middlenames = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("FirstNames"));
                if (Strings.InStr(1, forename, " ") != 0)
                {
                    forename = Strings.Left(forename, checked(Strings.InStr(1, forename, " ") - 1));
                }
                if (Strings.InStr(1, middlenames, " ") != 0)
                {
                    middlenames = Strings.Right(middlenames, checked(Strings.Len(middlenames) - Strings.InStr(1, middlenames, " ")));
                }
                else
                {
                    middlenames = "";
                }
                result.Patient = new patient_demographics
                {
                    ID = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("DBID")),
                    Title = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Title")),
                    Forename = forename,
                    Middlenames = middlenames,
                    Surname = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Surname"))
                };
            }

            // Notes go straight into the Notes dictionary already on the new slot, and only when
            // the text is non-empty.
            if (Operators.CompareString(ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Notes")), null, false) != 0)
            {
                result.Notes.Add("Notes", ModCALVOVIO.ChkXMLNode(fromSlotNode.SelectSingleNode("Notes")));
            }

            result.ConsultingStaffId = holderID;

            return result;
        }

        /// <summary>
        /// Pairs a diastolic event with its systolic partner and returns one READ2 "246.."
        /// measurement holding the systolic value first and the diastolic value second. It returns
        /// null when the group id, the partner code, or any value or unit node is missing.
        /// </summary>
        protected coded_data CombinedBPReading(XmlNode diastolicNode, DateTime assignedDate)
        {
            if (diastolicNode == null) throw new ArgumentNullException("diastolicNode");

            // diastolicNode is expected to be a child of its Event, so the event's GroupID is
            // looked up through ParentNode.
            var eventGroupNode = diastolicNode.ParentNode.SelectSingleNode("GroupID");
            if (eventGroupNode == null) return null;

            // Get matching systolic value (EGPR_Event_GroupID will match the diastolic's GroupID)
            string systolicXpath = string.Format("../../Event/Code[Value='{0}' and Scheme='READ2' and ../GroupID='{1}']", "2469.", eventGroupNode.InnerText);
            // The first path looks only at sibling Event elements under the same parent as the
            // diastolic's Event.
            var systolicCodeNode = diastolicNode.SelectSingleNode(systolicXpath);
            if (systolicCodeNode == null)
            {
                // In EMIS version 2.7 GroupID has moved up one level within the xml document so need to look at parent's parent
                systolicXpath = string.Format("../../..//Event/Code[Value='{0}' and Scheme='READ2' and ../GroupID='{1}']", "2469.", eventGroupNode.InnerText);
                // The fallback searches every descendant Event below the great-grandparent, which
                // is wider than the first path and may also reach events outside the original
                // group container.
                systolicCodeNode = diastolicNode.SelectSingleNode(systolicXpath);
            }
            if (systolicCodeNode == null)
            {
                return null;
            }

            // The measurement is created before the value and unit checks, so any missing node
            // below discards it and returns null.
            var measurement = new coded_data();
            measurement.CodeScheme = "READ2";
            measurement.CodeValue = "246..";
            measurement.CodeTerm = "O/E - blood pressure reading";
            measurement.AssignedDate = assignedDate;

            var systolicValueNode = systolicCodeNode.SelectSingleNode("../NumericValue/Value");
            if (systolicValueNode == null)
            {
                return null;
            }

            var systolicUnitNode = systolicCodeNode.SelectSingleNode("../NumericValue/Units");
            if (systolicUnitNode == null)
            {
                return null;
            }

            var diastolicValueNode = diastolicNode.SelectSingleNode("../NumericValue/Value");
            if (diastolicValueNode == null)
            {
                return null;
            }

            var diastolicUnitNode = diastolicNode.SelectSingleNode("../NumericValue/Units");
            if (diastolicUnitNode == null)
            {
                return null;
            }

            // The value and unit texts are passed as raw strings; no numeric parsing or unit check
            // happens here.
            measurement.CodedDataValues.Add(coded_data_value.WellKnownDescription.systolic, systolicValueNode.InnerText, systolicUnitNode.InnerText);
            measurement.CodedDataValues.Add(coded_data_value.WellKnownDescription.diastolic, diastolicValueNode.InnerText, diastolicUnitNode.InnerText);

            return measurement;
        }

        /// <summary>
        /// Numbers for contact types, with explicit values 1 to 9 so that casts to and from int
        /// stay stable.
        /// </summary>
        protected enum ContactIdentifiers : int
        {
            AtMainAddress = 1,
            MobileNo = 2,
            Email = 3,
            Work = 4,
            Mobile = 5,
            Other = 6,
            Email1 = 7,
            Email2 = 8,
            Pager = 9,
        }
    }

    /// <summary>
    /// Base for slot identifiers written as two parts joined by MajorSepChar. Derived types supply
    /// ToString and their own two-part Parse, and this class only chooses the type.
    /// </summary>
    public abstract class AppointmentSlotIdBase
    {
        protected const char MajorSepChar = '-';
        protected const char MinorSepChar = '|';
        private string _SlotId;
        private DateTime _OnDate;

        public abstract override string ToString();

        public string SlotId
        {
            get
            {
                return _SlotId;
            }
            set
            {
                _SlotId = value;
            }
        }

        public DateTime OnDate
        {
            get
            {
                return _OnDate;
            }
            set
            {
                _OnDate = value;
            }
        }

        /// <summary>
        /// An empty or null slot id is rejected, so every instance has a non-empty SlotId; any
        /// DateTime is accepted for OnDate.
        /// </summary>
        public AppointmentSlotIdBase(string slotId, DateTime onDate)
        {
            if (string.IsNullOrEmpty(slotId))
            {
                throw new ArgumentNullException("slotId");
            }
            this.SlotId = slotId;
            this.OnDate = onDate;
        }

        /// <summary>
        /// Splits on '-' and requires exactly two pieces with a non-empty first piece. The first
        /// letter of the second piece selects the type: "S" goes to SessionAppointmentSlotId, and
        /// "U" or "P" go to PatientAppointmentSlotId. For example "abc-Sxyz" calls
        /// SessionAppointmentSlotId.Parse("abc", "Sxyz"), while "a-b-c" throws because it has three
        /// pieces.
        /// </summary>
        public static AppointmentSlotIdBase Parse(string fromString)
        {
            if (fromString == null)
            {
                throw new ArgumentNullException("fromString");
            }

            AppointmentSlotIdBase result;

            string[] parts = fromString.Split(MajorSepChar);
            if (parts.Length != 2)
            {
                throw new Exception(string.Format("Should contain 2 or 4 parts separated by \"{0}\"", MajorSepChar));
            }
            if (string.IsNullOrEmpty(parts[0]))
            {
                throw new Exception("1st part is invalid");
            }
            // An empty second piece (e.g. "abc-") makes Substring throw
            // ArgumentOutOfRangeException before the letter check.
            string sessionNameOrPatientId = parts[1].Substring(0, 1);
            if (Operators.CompareString(sessionNameOrPatientId, "S", false) == 0)
            {
                result = SessionAppointmentSlotId.Parse(parts[0], parts[1]);
            }
            else if (Operators.CompareString(sessionNameOrPatientId, "U", false) == 0 || Operators.CompareString(sessionNameOrPatientId, "P", false) == 0)
            {
                result = PatientAppointmentSlotId.Parse(parts[0], parts[1]);
            }
            else
            {
                throw new Exception("2nd part is invalid");
            }

            return result;
        }

        /// <summary>
        /// Wraps Parse and returns false on any exception, leaving result as it was passed in. The
        /// ProjectData calls record and then reset the Visual Basic Err state for the caught
        /// exception.
        /// </summary>
        public static bool TryParse(string fromString, ref AppointmentSlotIdBase result)
        {
            bool functionReturnValue = false;
            try
            {
                result = Parse(fromString);
                functionReturnValue = true;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var err = ex;
                functionReturnValue = false;
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Repeats the unregistered-patient rule of cls_EMIS so that the slot id classes, which do
        /// not derive from it, can use it too: null, empty or exactly "0".
        /// </summary>
        protected static bool IsIdOfUnregisteredPatient(string id)
        {
            return string.IsNullOrEmpty(id) || Operators.CompareString(id, "0", false) == 0;
        }
    }




    /// <summary>
    /// Drug identifier made of an integer id and a scheme name, written as "id~scheme" (e.g.
    /// "12~X"), which ToString and Parse turn into each other.
    /// </summary>
    public class DrugId
    {
        private const char sepChar = '~';
        private int _Id;
        private string _scheme;

        public override string ToString()
        {
            // The id is formatted by Conversions.ToString, so 12 with scheme "X" gives "12~X".
            return string.Join(sepChar.ToString(), Conversions.ToString(this._Id), this._scheme);
        }

        public int Id
        {
            get
            {
                return this._Id;
            }

            set
            {
                this._Id = value;
            }
        }

        public string Scheme
        {
            get
            {
                return this._scheme;
            }

            set
            {
                this._scheme = value;
            }
        }

        public DrugId(int Id, string scheme)
        {
            this._Id = Id;
            this._scheme = scheme;
        }

        /// <summary>
        /// Needs at least two '~' pieces and ignores any more, so "12~A~B" gives Id 12 and Scheme
        /// "A". The first piece must parse as an int (current culture), and the second must be
        /// non-empty.
        /// </summary>
        public static DrugId Parse(string fromString)
        {
            if (string.IsNullOrEmpty(fromString))
            {
                throw new ArgumentNullException("fromString");
            }
            string[] parts = fromString.Split(sepChar);
            if (parts.Length < 2)
            {
                throw new Exception(string.Format("Should contain 2 parts separated by \"{0}\"", sepChar));
            }
            int drugId;
            if (!int.TryParse(parts[0], out drugId))
            {
                throw new Exception("1st part is invalid");
            }
            if (string.IsNullOrEmpty(parts[1]))
            {
                throw new Exception("2nd part is invalid");
            }
            var scheme = parts[1];
            return new DrugId(drugId, scheme);
        }

        /// <summary>
        /// Returns false instead of throwing for null, empty or malformed text, and leaves result
        /// unchanged in that case. On success it assigns the parsed DrugId.
        /// </summary>
        public static bool TryParse(string fromString, ref DrugId result)
        {
            bool functionReturnValue = false;
            try
            {
                result = Parse(fromString);
                functionReturnValue = true;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var err = ex;
                functionReturnValue = false;
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }
    }
}
