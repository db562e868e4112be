/*
 * Files clinical entries into an EMIS patient record by building a MedicalRecord XML document and
 * handing it to an abstract filing call that concrete subclasses implement. patient_attach_bp
 * turns a blood pressure reading into two coded entries. patient_attach normalises a request's
 * title, detail, coded values and attachment labels and passes everything to base_attach.
 * base_attach writes the XML, saves attachment bytes as temporary files in a folder whose path
 * goes to the filing call, and returns the GUID of the first element it wrote. Subclasses supply
 * setup and the raw API calls, and can override the code scheme mapping, event type output,
 * description text and the blood pressure codes.
 */
using calvovio.library.domain;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.XPath;
using System.IO;

namespace calvovio.library
{
    public abstract partial class EmisBaseApi : cls_EMIS, IClinicalAPI
    {
        /// <summary>
        /// Optional logger; base_attach writes the generated XML to it only when it is not null.
        /// </summary>
        protected XMLLogFile _logger;
        // options
        protected IClinicalAPI.Options _options;
        // event thread signals
        private int _listen;

        // implementation
        public abstract void Setup(XMLLogFile logger, StringDictionary parameters, IClinicalAPI.Options options);
        public abstract bool is_active();

        #region api functions
        /// <summary>
        /// Raw API surface implemented by subclasses. Each call returns an int status and reports
        /// through ref error and outcome objects. base_attach treats a status other than 1 as a
        /// failed call, then reads outcome as 1 for success, 2 for access denied and anything else
        /// as unknown.
        /// </summary>
        protected abstract int EmisInitialiseWithId(int applicationType, string address, string uci,
            string volumeGroup, string databaseName, string SupplierId, ref object CDB, ref object productName, ref object version,
            ref object loginID, ref object error, ref object outcome, ref object sessionID);
        protected abstract int EmisLogon(string loginId, string userName, string password,
            ref object sessionId, ref object error, ref object outcome);
        protected abstract int EmisFileRecord(string sessionId, string accessPassword, string patientId,
            string fileXml, string attachmentPath, ref object error, ref object outcome);
        protected abstract int EmisGetBase64AttachmentData(string sessionId, int patientId, string documentId,
            ref object xmlAttachment, ref object error, ref object outcome);
        protected abstract int EmisGetAttachments(string sessionId, int patientId,
            ref object medicalRecordXml, ref object error, ref object outcome);
        protected abstract int EmisGetCodedRecord(string sessionId, int patientId,
            ref object medicalRecordXml, ref object error, ref object outcome);
        protected abstract int EmisGetPatientDemographics(string sessionId, int patientId,
            ref object outputXml, ref object error, ref object outcome);
        protected abstract int EmisGetCurrentPatientID(string sessionId,
            ref int patientId, ref object error, ref object outcome);
        protected abstract int EmisSwapPatient(string sessionId, int patientId,
            ref object error, ref object outcome);
        protected abstract int EmisGetPatientSequence(string sessionId,
            int startId, int batchSize, ref object outputXml, ref object error, ref object outcome);
        protected abstract int EmisGetMatchedPatient(string sessionId, string matchedTerms,
            ref object matchedLists, ref object error, ref object outcome);
        protected abstract int EmisGetOrganisation(string sessionId,
            ref object organisationXml, ref object error, ref object outcome);
        protected abstract int EmisGetCurrentUser(string sessionId,
            ref object outputXml, ref object error, ref object outcome);
        protected abstract int EmisGetAppointmentSessions(string sessionId, int appSite, string slotType,
            string fromDate, string endDate,
            ref object appointmentSessions, ref object error, ref object outcome);
        protected abstract int EmisBookAppointment(string sessionId,
            int slotId, string patientId, string reason, string bookedBy,
            string bookingNote, ref object slot, ref object error, ref object outcome);
        protected abstract int EmisGetAppointmentConfiguration(string sessionId,
            string fromDate, string endDate, ref object appointmentConfiguration,
            ref object error, ref object outcome);
        protected abstract int EmisGetSlotsForSession(string sessionId, int appointmentSessionId,
            ref object slotsForSession, ref object error, ref object outcome);
        protected abstract int EmisGetPatientAppointments(string sessionId, string patientId, string fromDate,
            string endDate, ref object patientAppointments, ref object error, ref object outcome);
        protected abstract int EmisGetBookedPatients(string sessionId, int minutesWithin, int minutesBefore,
            ref object outputXml, ref object error, ref object outcome);
        protected abstract int EmisGetArrived(string sessionId, int minutesWithin, int minutesBefore, int appsite,
            ref object outputXml, ref object error, ref object outcome);
        protected abstract int EmisSetAppointmentStatus(string sessionId, int slotId, int statusId,
            ref object error, ref object outcome);
        protected abstract int EmisCancelAppointment(string sessionId, int slotId,
            string patientId, ref object error, ref object outcome);
        protected abstract int EmisGetChangedPatients(string sessionId,
            string time, ref string patients, ref object error, ref object outcome);
        #endregion
        #region Implementation

        protected string OrganisationGuid { get; set; }
        // caching of appointments.
        protected Tuple<DateTime, IEnumerable<domain.AppointmentSession>> CachedAppointmentSessions { get; set; }
        protected Guid SupplierId { get; set; }
        #endregion

        protected EmisBaseApi()
        {
            _listen = 0;
        }
        private bool listen
        {
            get
            {
                // CompareExchange with the same comparand and value never changes _listen but
                // returns its current value atomically, giving a thread-safe read.
                return Interlocked.CompareExchange(ref _listen, 0, 0) != 0;
            }
            set
            {
                // Stores 1 for true and 0 for false, so the getter's nonzero test round-trips the
                // boolean.
                Interlocked.Exchange(ref _listen, value ? 1 : 0);
            }
        }

        /// <summary>
        /// Explicit add and remove accessors forward subscriptions to the private delegate field
        /// below, which is what the class itself invokes.
        /// </summary>
        public event IClinicalAPI.PatientCallInEventHandler PatientCallIn { add { PatientCallInEvent += value; } remove { PatientCallInEvent -= value; } }
        private IClinicalAPI.PatientCallInEventHandler PatientCallInEvent;
        public event IClinicalAPI.PatientCallErrorEventHandler PatientCallError { add { PatientCallErrorEvent += value; } remove { PatientCallErrorEvent -= value; } }
        private IClinicalAPI.PatientCallErrorEventHandler PatientCallErrorEvent;
        /// <summary>
        /// Returns a new array on each access, so callers cannot alter the list of parameter names
        /// seen by other callers.
        /// </summary>
        public string[] KeyParameterNames => new string[] { "host", "db", "uid", "supplier_id" };

        #region notifications
        private List<AppointmentNotification> AppointmentNotifications = new List<AppointmentNotification>();
        private List<PatientCallInEventArgs> QueuedEvents = new List<PatientCallInEventArgs>();
        // cache to know when a cancel is a result from a notification
        readonly ConcurrentDictionary<string, string> SlotNhsNumberCache = new ConcurrentDictionary<string, string>();
        readonly ConcurrentDictionary<string, string> PatientNhsNumberCache = new ConcurrentDictionary<string, string>();
        private bool SlotCacheInitialised = false;
        #endregion // notifications

        /// <summary>
        /// Maps a coded entry's scheme label to the scheme string written into the XML. An empty or
        /// null scheme is inferred from code length: "2469." has five characters and maps to READ2,
        /// while "254075012" has nine and maps to SNOMED. Any other label throws, which aborts
        /// base_attach before anything is filed.
        /// </summary>
        protected virtual string GetCodeScheme(domain.coded_data entry)
        {
            switch (entry.CodeScheme)
            {
                case "Read V2":
                    {
                        return "READ2";
                    }
                case "SNOMED CT":
                    {
                        return "SNOMED";
                    }
                case "":
                case null:
                    {
                        return entry.CodeValue.Length <= 5 ? "READ2" : "SNOMED";
                    }
                default:
                    {
                        throw new CALVOVIOException($"unknown code scheme {entry.CodeScheme}");
                    }
            }
        }
        /// <summary>
        /// Hook called inside each URL, coded and free-text Event element (but not inside
        /// attachments). The default writes nothing, and the return value is ignored by the callers
        /// shown.
        /// </summary>
        protected virtual object AddEventType(ref XmlWriter writer)
        {
            return null;
        }
        /// <summary>
        /// Writes the fields shared by every consultation element plus a Header carrying the
        /// section value and term. Callers use 2/History, 3/Examination and 23/Additional. A Scheme
        /// element goes into the Header only when scheme is non-null, so attachments, which pass
        /// null, get none.
        /// </summary>
        private void ConsultationElementCommon(ref XmlWriter writer, int value, string term, int? scheme = 0)
        {
            writer.WriteElementString("RefID", Conversions.ToString(1));
            writer.WriteElementString("DisplayOrder", Conversions.ToString(1));
            writer.WriteElementString("ProblemSection", Conversions.ToString(1));
            writer.WriteStartElement("Header");
            writer.WriteElementString("Value", Conversions.ToString(value));
            writer.WriteElementString("Term", term);

            if (scheme.HasValue)
            {
                writer.WriteElementString("Scheme", Conversions.ToString(0));
            }

            writer.WriteEndElement();
        }
        /// <summary>
        /// Writes the identity and authorship block shared by every event and attachment: the item
        /// GUID, a date-only AssignedDate, and the staff RefID and GUID under both AuthorID and
        /// OriginalAuthor/User.
        /// </summary>
        private void AttachItemCommon(ref XmlWriter writer, string guid, patient_attachment_info info)
        {
            // common: ref is unique to this GUID, guid is the GUID, author
            writer.WriteElementString("RefID", Conversions.ToString(1));
            writer.WriteElementString("GUID", guid);
            writer.WriteElementString("AssignedDate", info.DateAttached.ToString("dd/MM/yyyy"));
            writer.WriteStartElement("AuthorID");
            writer.WriteElementString("RefID", info.StaffId);
            writer.WriteElementString("GUID", info.StaffGUID);
            writer.WriteEndElement();
            writer.WriteStartElement("OriginalAuthor");
            writer.WriteStartElement("User");
            writer.WriteElementString("RefID", info.StaffId);
            writer.WriteElementString("GUID", info.StaffGUID);
            writer.WriteEndElement();
            writer.WriteEndElement();
        }
        /// <summary>
        /// Normalises a filing request before base_attach. It mutates the caller's info and
        /// attachment objects (Detail, Title, FreeText, Value, Units, attachment Title and
        /// Comments), so reusing them after the call sees the changed values. A null or empty
        /// attachments array is accepted, and patient_attach_bp relies on this.
        /// </summary>
        public string patient_attach(string id, patient_attachment_info info, patient_attachment_data[] attachments, bool dryRun)
        {
            if (string.IsNullOrEmpty(id))
            {
                throw new ArgumentNullException("id");
            }
            
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }
            if (!string.IsNullOrEmpty(info.Detail))
            {
                // The leading CRLF is kept wherever Detail ends up, whether in the first
                // attachment's comments or as a free-text entry.
                info.Detail = "\r\n" + info.Detail;
            }
            if (string.IsNullOrEmpty(info.Title))
            {
                info.Title = "External message";
            }

            List<string> freeText = new List<string>();
            var codes = new List<coded_data>();
            var urls = new List<domain.attachment_url>();
            // Copies the caller's URLs so base_attach iterates a list that is independent of later
            // changes to info.Urls.
            urls.AddRange(info.Urls);

            var newAttachments = new List<domain.patient_attachment_data>();
            bool addedDetailToComments = false;

            // When there is at least one attachment, the detail travels in the first attachment's
            // comments and is not repeated as a separate free-text element further down.
            if (attachments is object && attachments.Length > 0)
            {
                bool firstEntry = true;
                foreach (patient_attachment_data pad in attachments)
                {
                    if (firstEntry)
                    {
                        // Only the first attachment takes the request title and detail. Later
                        // attachments keep whatever Title and Comments they already carry.
                        pad.Title = info.Title;
                        pad.Comments = info.Detail;
                    }

                    firstEntry = false;
                    newAttachments.Add(pad);
                }
                addedDetailToComments = true;
            }

            // Every coded entry is passed on, including those with no values or a null value list.
            // Entries with exactly one value are reshaped first, and more than one value throws.
            foreach (coded_data entry in info.Coding)
            {
                if (entry.CodedDataValues is object)
                {
                    switch (entry.CodedDataValues.Count)
                    {
                        case 0:
                            {
                                break;
                            }
                        case 1:
                            {
                                if (string.IsNullOrEmpty(entry.CodedDataValues[0].Value))
                                {
                                    throw new CALVOVIOException("Blank values not allowed");
                                }
                                // we dont want to pass anything that isn't numeric in
                                // as EMIS doesn't support various values we could be passing
                                // for example: systolic/diastolic bp, blood pressure recorded but not by GP
                                if (!Information.IsNumeric(entry.CodedDataValues[0].Value))
                                {
                                    entry.FreeText = entry.CodedDataValues[0].Value;
                                }
                                else if (string.IsNullOrEmpty(entry.CodedDataValues[0].UOM))
                                {
                                    entry.FreeText = entry.CodedDataValues[0].Value;
                                }
                                else
                                {
                                    entry.Value = entry.CodedDataValues[0].Value;
                                    entry.Units = entry.CodedDataValues[0].UOM;
                                }

                                break;
                            }
                        default:
                            {
                                throw new CALVOVIOException("Too many coded values, this API only accepts 1 per coded entry");
                            }
                    }
                }

                codes.Add(entry);
            }

            // Detail becomes its own free-text element only when no attachment carried it.
            if (!addedDetailToComments && !string.IsNullOrEmpty(info.Detail))
            {
                freeText.Add(info.Detail);
            }

            return base_attach(id, info, freeText, codes, urls, newAttachments);
        }
        /// <summary>
        /// Builds and files one consultation. Elements are written in a fixed order: URLs, then
        /// file attachments, then coded entries, then free text. The returned GUID is the first one
        /// written in that order, or null if nothing produced an element. Temporary files are
        /// removed in the finally block whether filing succeeds or fails.
        /// </summary>
        public string base_attach(string id, patient_attachment_info info, IEnumerable<string> freeText,
            IEnumerable<coded_data> codes, IEnumerable<attachment_url> urls, IEnumerable<patient_attachment_data> attachments)
        {
            if (string.IsNullOrEmpty(id))
            {
                throw new ArgumentNullException("id");
            }
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }


            string returnval = null;
            List<string> tempFiles = new List<string>();

            string tempFolder = null;
            string strFile = null;
            string strFileXML = null;
            object strError = null;
            object outcome = null;

            try
            {
                // Converts DateAttached to the UK time zone using the TimeZoneConverter library's
                // Windows zone ID, so the same ID resolves on non-Windows hosts. The converted
                // value is written back into info and is used for every AssignedDate below.
                info.DateAttached = TimeZoneInfo.ConvertTime(info.DateAttached, TimeZoneConverter.TZConvert.GetTimeZoneInfo("GMT Standard Time"));

                var sb = new StringBuilder();
                // Omitting the declaration gives an XML fragment that starts directly with the
                // MedicalRecord element.
                var x = new XmlWriterSettings() { OmitXmlDeclaration = true };

                // begin XML
                var w = XmlWriter.Create(sb, x);
                {
                    // Every child element written through this writer inherits this default
                    // namespace.
                    w.WriteStartElement("MedicalRecord", "http://www.e-mis.com/emisopen/MedicalRecord");
                    w.WriteAttributeString("PatientID", id);

                    // consultation
                    w.WriteStartElement("ConsultationList");
                    w.WriteStartElement("Consultation");
                    w.WriteElementString("GUID", EMIS_GUID());
                    // The consultation carries date and time, whereas each item written by
                    // AttachItemCommon carries only the date.
                    w.WriteElementString("AssignedDate", info.DateAttached.ToString("dd/MM/yyyy HH:mm:ss"));
                    w.WriteElementString("DatePart", Conversions.ToString(4));
                    w.WriteStartElement("UserID");
                    w.WriteElementString("RefID", info.StaffId);
                    w.WriteElementString("GUID", info.StaffGUID);
                    w.WriteEndElement();
                    w.WriteStartElement("LocationTypeID");
                    w.WriteElementString("RefID", Conversions.ToString(1));
                    w.WriteEndElement();
                    w.WriteStartElement("OriginalAuthor");
                    w.WriteStartElement("User");
                    w.WriteElementString("RefID", info.StaffId);
                    w.WriteElementString("GUID", info.StaffGUID);
                    w.WriteEndElement();
                    w.WriteEndElement();

                    w.WriteStartElement("ElementList");
                    {
                        // All attachment files are written into this single folder, and its path
                        // (with a trailing backslash) is what the filing call receives alongside
                        // the XML.
                        tempFolder = TempFolderPath();

                        foreach (attachment_url urlAttach in urls)
                        {
                            string guid = EMIS_GUID();

                            // The URL and its optional comments are joined with " - " into one
                            // line of descriptive text.
                            string fullText = urlAttach.Url;
                            if (!String.IsNullOrEmpty(urlAttach.Comments))
                            {
                                fullText += " - " + urlAttach.Comments;
                            }

                            // write freetext element
                            w.WriteStartElement("ConsultationElement");
                            {
                                ConsultationElementCommon(ref w, 2, "History", 0);
                                w.WriteStartElement("Event");
                                {
                                    AttachItemCommon(ref w, guid, info);
                                    w.WriteElementString("DescriptiveText", fullText);
                                    AddEventType(ref w);
                                }
                                w.WriteEndElement();
                            }
                            w.WriteEndElement();

                            if (String.IsNullOrEmpty(returnval))
                            {
                                returnval = guid;
                            }
                        }

                        // handle any attachment
                        foreach (patient_attachment_data attach in attachments)
                        {
                            {
                                string guid = EMIS_GUID();

                                w.WriteStartElement("ConsultationElement");
                                {
                                    // The attachment's consultation element gets its own fresh
                                    // GUID, distinct from the guid used inside the Attachment and
                                    // returned to the caller.
                                    w.WriteElementString("GUID", EMIS_GUID());
                                    ConsultationElementCommon(ref w, 23, "Additional", null);
                                    // attachments have extra conditions
                                    // subject, address, guid
                                    strFile = Path.Combine(tempFolder, attach.Name);
                                    // Rejects names that would place the file anywhere other than
                                    // directly in the temp folder. Examples include "..\x.pdf",
                                    // "sub\x.pdf", or an absolute path, which Path.Combine returns
                                    // unchanged.
                                    if (!IsDirectlyInFolder(strFile, tempFolder))
                                    {
                                        throw new CALVOVIOException($"invalid attachment name {attach.Name}");
                                    }
                                    // Recorded before writing so that the finally block cleans up
                                    // even when the write itself fails.
                                    tempFiles.Add(strFile);
                                    // write temp file
                                    My.MyProject.Computer.FileSystem.WriteAllBytes(strFile, attach.Data, false);

                                    w.WriteStartElement("Attachment");
                                    {
                                        AttachItemCommon(ref w, guid, info);
                                        // The first attachment's display term is the request
                                        // title, which defaults to "External message" in
                                        // patient_attach.
                                        w.WriteElementString("DisplayTerm", attach.Title);
                                        // DescriptiveText carries the attachment comments, which
                                        // hold the detail on the first attachment. The display
                                        // text comes from the title set on the first attachment
                                        // only.
                                        w.WriteElementString("DescriptiveText", attach.Comments ?? "");
                                        // need the file name only in the XML
                                        w.WriteElementString("Title", Path.GetFileName(strFile));
                                        // kinda dumb, but code assumes you operate in a accessible directory and don't wish to write full path to file
                                        w.WriteElementString("Address", Path.GetFileName(strFile));
                                    }
                                    w.WriteEndElement();
                                }
                                w.WriteEndElement();

                                if (String.IsNullOrEmpty(returnval))
                                {
                                    returnval = guid;
                                }
                            }
                        }

                        // handle any coding
                        foreach (coded_data entry in codes)
                        {
                            // Runs first so that an unknown scheme throws before any of this
                            // entry's XML is written.
                            string codeScheme = GetCodeScheme(entry);

                            string guid = EMIS_GUID();

                            // Codes in this list are filed under the Examination header with the
                            // value and units appended to the display term. The systolic and
                            // diastolic codes from GetSystolicCode and GetDiastolicCode are in the
                            // list. All other codes go under History.
                            var arrExamination = new[] { "253677014", "254075012", "254076013", "2469.", "246A.", "229..", "22A.." };
                            bool examination = Array.IndexOf(arrExamination, entry.CodeValue) != -1 ? true : false;

                            w.WriteStartElement("ConsultationElement");
                            {
                                if (examination)
                                {
                                    ConsultationElementCommon(ref w, 3, "Examination", 0);
                                }
                                else
                                {
                                    ConsultationElementCommon(ref w, 2, "History", 0);
                                }
                                w.WriteStartElement("Event");
                                {
                                    AttachItemCommon(ref w, guid, info);

                                    if (examination)
                                    {
                                        // For a systolic reading of 120 mmHg this gives "O/E -
                                        // Systolic BP reading, 120 mmHg". With no value the text
                                        // ends in ", " followed by a space.
                                        w.WriteElementString("DisplayTerm", entry.CodeTerm + ", " + entry.Value + " " + entry.Units);
                                    }
                                    else
                                    {
                                        w.WriteElementString("DisplayTerm", entry.CodeTerm);
                                    }

                                    // common: free text

                                    if (!String.IsNullOrEmpty(entry.FreeText))
                                    {
                                        w.WriteElementString("DescriptiveText", entry.FreeText);
                                    }

                                    w.WriteStartElement("Code");
                                    w.WriteElementString("Value", entry.CodeValue);
                                    w.WriteElementString("Scheme", codeScheme);
                                    w.WriteElementString("Term", entry.CodeTerm);
                                    w.WriteEndElement();

                                    w.WriteStartElement("TermID");
                                    // Removes every dot from the code for TermID. "2469." becomes
                                    // "2469" and "229.." becomes "229", while the Code element
                                    // keeps the original form.
                                    w.WriteElementString("Value", Strings.Replace(entry.CodeValue, ".", "", 1, - 1, Microsoft.VisualBasic.CompareMethod.Binary));
                                    w.WriteElementString("Scheme", codeScheme);
                                    w.WriteElementString("Term", entry.CodeTerm);
                                    w.WriteEndElement();

                                    // NumericValue is written only when patient_attach set Value,
                                    // which means a numeric value with units. Units are written
                                    // only if present.
                                    if (!String.IsNullOrEmpty(entry.Value))
                                    {
                                        w.WriteStartElement("NumericValue");
                                        w.WriteElementString("Value", entry.Value);
                                        if (!String.IsNullOrEmpty(entry.Units))
                                        {
                                            w.WriteElementString("Units", entry.Units);
                                        }
                                        w.WriteEndElement();
                                    }
                                    AddEventType(ref w);
                                }
                                w.WriteEndElement();
                            }
                            w.WriteEndElement();

                            if (string.IsNullOrEmpty(returnval))
                            {
                                returnval = guid;
                            }
                        }

                        // handle simple strings
                        foreach (string entry in freeText)
                        {
                            string guid = EMIS_GUID();

                            w.WriteStartElement("ConsultationElement");
                            {
                                ConsultationElementCommon(ref w, 2, "History", 0);
                                w.WriteStartElement("Event");
                                {
                                    AttachItemCommon(ref w, guid, info);
                                    w.WriteElementString("DescriptiveText", entry);
                                    AddEventType(ref w);
                                }
                                w.WriteEndElement();
                            }
                            w.WriteEndElement();

                            if (String.IsNullOrEmpty(returnval))
                            {
                                returnval = guid;
                            }
                        }
                    }
                    w.WriteEndElement();
                }
                // The two end-element calls close Consultation and ConsultationList, after
                // ElementList was closed above.
                w.WriteEndElement();
                w.WriteEndElement();

                // people
                w.WriteStartElement("PeopleList");
                {
                    w.WriteStartElement("Person");
                    w.WriteElementString("RefID", info.StaffId);
                    w.WriteElementString("GUID", info.StaffGUID);
                    w.WriteEndElement();
                }
                w.WriteEndElement();

                // locations
                w.WriteStartElement("LocationTypeList");
                {
                    w.WriteStartElement("LocationType");
                    w.WriteElementString("RefID", Conversions.ToString(1));
                    w.WriteElementString("GUID", EMIS_GUID());
                    // The location description comes from the heading via an overridable hook. A
                    // null or empty result omits the Description element.
                    string tempr = GetDescriptionText(info.Heading);
                    if (tempr is object && !string.IsNullOrEmpty(tempr))
                    {
                        w.WriteElementString("Description", tempr);
                    }
                    w.WriteEndElement();
                }
                w.WriteEndElement();

                // end XML
                w.WriteEndElement();
                // Closing flushes the writer, so sb holds the complete document only after this
                // call.
                w.Close();

                strFileXML = sb.ToString();

                if (_logger != null)
                    _logger.Write(strFileXML, "FileRecord_in");

                // Files the XML under the current session with a fixed access password. Failure is
                // reported in two layers: a status other than 1 means the call failed, and outcome
                // 2 means access was denied. Any other outcome is reported with its code, and the
                // error text is appended to each message when non-empty.
                if (EmisFileRecord(strSessionID, "PASS", id, strFileXML, tempFolder + "\\", ref strError, ref outcome) != 1)
                {
                    throw new MISISAPIException("API Error - FileRecord (Method)"
                        , Conversions.ToString(Interaction.IIf(Strings.Len(strError) != 0, strError, "")));
                }
                else if (Conversions.ToBoolean(Operators.ConditionalCompareObjectNotEqual(outcome, 1, false)))
                {
                    if (Conversions.ToBoolean(Operators.ConditionalCompareObjectEqual(outcome, 2, false)))
                    {
                        throw new MISISAPIException("API Error - FileRecord (Outcome)"
                            , Conversions.ToString(Operators.ConcatenateObject("Access denied", Interaction.IIf(Strings.Len(strError) != 0, Operators.ConcatenateObject(" ", strError), ""))));
                    }
                    else
                    {
                        throw new MISISAPIException("API Error - FileRecord (Outcome)"
                            , Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("Unknown outcome code: ", outcome), Interaction.IIf(Strings.Len(strError) != 0, Operators.ConcatenateObject(" ", strError), ""))));
                    }
                }
            }
            finally
            {
                // Cleanup is driven by the first temp file's path, since all files share one
                // folder. An error here is wrapped in CALVOVIOException and, because it is thrown
                // from finally, surfaces even when the filing itself succeeded.
                if (tempFiles.Count > 0)
                {
                    try
                    {
                        TidyUpTempFolder(tempFiles[0]);
                    }
                    catch (Exception ex)
                    {
                        throw new CALVOVIOException("Couldn't delete temp file and/or folder", ex);
                    }
                }
            }
            return returnval;
        }

        /// <summary>
        /// Default passes the heading through unchanged. Subclasses can translate it before it
        /// becomes the location description.
        /// </summary>
        protected virtual string GetDescriptionText(string heading)
        {
            return heading;
        }

        /// <summary>
        /// True only when the file's parent directory, after full-path resolution, equals the
        /// folder. Trailing separators are trimmed and case is ignored. For folder C:\tmp\a, the
        /// name x.pdf resolves to parent C:\tmp\a and returns true, while ..\x.pdf resolves to
        /// parent C:\tmp and returns false.
        /// </summary>
        private static bool IsDirectlyInFolder(string filePath, string folder)
        {
            char[] separators = { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar };
            string fileDir = Path.GetDirectoryName(Path.GetFullPath(filePath));
            string baseDir = Path.GetFullPath(folder);
            return fileDir != null
                && string.Equals(fileDir.TrimEnd(separators), baseDir.TrimEnd(separators), StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Files a blood pressure reading as two coded entries, systolic then diastolic, each with
        /// one value in mmHg. Both values are numeric with units, so patient_attach turns them into
        /// Value and Units. Because both codes are in the examination list, each is filed under
        /// Examination with a display term such as "O/E - Systolic BP reading, 120 mmHg". No file
        /// attachments are passed, so any Detail becomes a free-text element and Title falls back
        /// to "External message".
        /// </summary>
        public string patient_attach_bp(attach_params_bp @params)
        {
            // validate
            if (string.IsNullOrEmpty(@params.PatientId))
            {
                throw new ArgumentNullException("PatientId");
            }
            if (string.IsNullOrEmpty(@params.StaffId))
            {
                throw new ArgumentNullException("StaffId");
            }
            if (string.IsNullOrEmpty(@params.StaffGuid))
            {
                throw new ArgumentNullException("StaffGuid");
            }
            if (!@params.DateAttached.HasValue)
            {
                throw new ArgumentNullException("DateAttached");
            }

            patient_attachment_info apiInfo = new patient_attachment_info()
            {
                Id = @params.PatientId,
                Heading = @params.Heading,
                Detail = @params.Detail,
                DateAttached = @params.DateAttached.Value,
                StaffId = @params.StaffId,
                StaffGUID = @params.StaffGuid
            };
            // write systolic
            coded_data systData = GetSystolicCode();
            systData.AssignedDate = @params.DateAttached;
            // Each entry gets exactly one value, matching the single-value limit that
            // patient_attach enforces.
            systData.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.systolic, @params.Systolic.ToString(), "mmHg");
            apiInfo.Coding.Add(systData);

            // write diastolic
            coded_data diastData = GetDiastolicCode();
            diastData.AssignedDate = @params.DateAttached;
            diastData.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.diastolic, @params.Diastolic.ToString(), "mmHg");
            apiInfo.Coding.Add(diastData);

            return patient_attach(@params.PatientId, apiInfo, null, false);
        }

        /// <summary>
        /// Overridable source of the systolic code. Its scheme label maps to SNOMED in
        /// GetCodeScheme, and its code value must stay in base_attach's examination list for the
        /// reading to be filed as an examination.
        /// </summary>
        protected virtual coded_data GetSystolicCode()
        {
            return new coded_data()
            {
                CodeScheme = "SNOMED CT",
                CodeValue = "254075012",
                CodeTerm = "O/E - Systolic BP reading"
            };
        }
        /// <summary>
        /// Diastolic counterpart of GetSystolicCode, under the same rules for scheme label and
        /// examination list membership.
        /// </summary>
        protected virtual coded_data GetDiastolicCode()
        {
            return new coded_data()
            {
                CodeScheme = "SNOMED CT",
                CodeValue = "254076013",
                CodeTerm = "O/E - Diastolic BP reading"
            };
        }
    }
}
