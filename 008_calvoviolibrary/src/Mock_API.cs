/*
 * Implements IClinicalAPI entirely in memory, over a fixed set of organisations, staff, patients
 * and appointment slots that Setup loads into dictionaries keyed by their ids. Most lookups index
 * those dictionaries or fixed keys directly, so Setup must run before other calls, and calling it
 * again rebuilds every collection from scratch. patient_attach stores each new attachment twice
 * per patient: once with its data, for patient_attachment to return, and once as a listing entry,
 * for patient_attachments to filter by date. The appointment methods read a booked and an
 * available slot dictionary that Setup fills with five- and ten-minute slots for the current day.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace calvovio.library
{
    public partial class Mock_API : cls_EMIS, IClinicalAPI
    {
        /// <summary>
        /// Options handed to Setup, kept as given.
        /// </summary>
        private IClinicalAPI.Options _options;

        /// <summary>
        /// Patients keyed by local id. Search, lookup, attachment and booking calls all check this
        /// dictionary first.
        /// </summary>
        private Dictionary<string, domain.mock.patient> _patients;
        private Dictionary<string, domain.organisation> _organisations;
        private Dictionary<string, domain.staff> _staffs;
        /// <summary>
        /// Per-patient attachment store: outer key is the patient id, and each inner list is keyed
        /// by the generated attachment id.
        /// </summary>
        private Dictionary<string, domain.mock.patient_attachment_list> _attachmentLists;
        /// <summary>
        /// Listing entries per patient id. An entry is created at the same moment as the matching
        /// entry in _attachmentLists, and both are cleared together in Setup, so a patient has an
        /// entry in both or in neither.
        /// </summary>
        private Dictionary<string, domain.patient_attachment_download_list> _downloadLists;
        private domain.appointment_configuration _appointmentConfiguration;
        /// <summary>
        /// Booked slots keyed by the slot id built in Setup: the slot's start time as text, a '|'
        /// separator, then a staff ID.
        /// </summary>
        private Dictionary<string, domain.appointment_slot> _bookedAppointmentSlots;
        /// <summary>
        /// Open slots, keyed the same way as _bookedAppointmentSlots. book_appointment accepts only
        /// ids found here.
        /// </summary>
        private Dictionary<string, domain.appointment_slot> _availableAppointmentSlots;

        #region Events

        public event IClinicalAPI.PatientCallInEventHandler PatientCallIn;
        public event IClinicalAPI.PatientCallErrorEventHandler PatientCallError;

        #endregion

        /// <summary>
        /// Every collection starts empty. Until Setup runs, calls that index fixed keys, such as
        /// primary_organisation and staff_getcurrent, throw KeyNotFoundException.
        /// </summary>
        public Mock_API()
        {
            _patients = new Dictionary<string, domain.mock.patient>();
            _organisations = new Dictionary<string, domain.organisation>();
            _staffs = new Dictionary<string, domain.staff>();
            _attachmentLists = new Dictionary<string, domain.mock.patient_attachment_list>();
            _downloadLists = new Dictionary<string, domain.patient_attachment_download_list>();
            _appointmentConfiguration = new domain.appointment_configuration();
            _bookedAppointmentSlots = new Dictionary<string, domain.appointment_slot>();
            _availableAppointmentSlots = new Dictionary<string, domain.appointment_slot>();
        }

        /// <summary>
        /// Reports the connection as active unconditionally. No Setup is required first.
        /// </summary>
        public bool is_active()
        {
            return true;
        }

        /// <summary>
        /// Stores one attachment for a known patient and returns its new GUID. With dryRun set, the
        /// checks still run but nothing is stored, info is left untouched and the empty string is
        /// returned, so a caller can test a request without side effects.
        /// </summary>
        public string patient_attach(string id, domain.patient_attachment_info info, domain.patient_attachment_data[] attachments, bool dryRun)
        {
            if (string.IsNullOrEmpty(id))
            {
                throw new ArgumentNullException("id");
            }

            if (info == null)
            {
                throw new ArgumentNullException("info");
            }

            // Checked before dryRun, so a dry run against an unknown patient fails exactly as a
            // real attach would.
            if (!_patients.ContainsKey(id))
            {
                throw new MISISAPIException("Patient not found");
            }

            string attachmentId;
            if (dryRun)
            {
                attachmentId = string.Empty;
            }
            else
            {
                // The caller's info object is modified in place. Its Id is overwritten even if one
                // was already set, and the same object is then stored.
                info.Id = Guid.NewGuid().ToString();
                // Only the first element of attachments is kept. Any further elements are not
                // stored, and with none (a reading or coding only) the data stays null.
                domain.mock.patient_attachment newAttachment = new domain.mock.patient_attachment()
                {
                    info = info,
                    data = attachments?.FirstOrDefault()
                };

                domain.mock.patient_attachment_list patientAttachments;
                // Each patient's lists are created lazily on that patient's first stored attachment.
                if (_attachmentLists.ContainsKey(id))
                {
                    patientAttachments = _attachmentLists[id];
                }
                else
                {
                    patientAttachments = new domain.mock.patient_attachment_list();
                    _attachmentLists.Add(id, patientAttachments);
                    _downloadLists.Add(id, new domain.patient_attachment_download_list());
                }

                patientAttachments.Add(newAttachment.info.Id, newAttachment);
                // The listing entry patient_attachments returns for it.
                var download = new domain.patient_attachment_download() { Id = info.Id, DateAttached = info.DateAttached, FileName = newAttachment.data?.Name, FileSize = newAttachment.data?.Data?.Length.ToString(), Comments = info.HeadingTitleAndDetailLooselyFormatted, StaffId = info.StaffId, StaffGUID = info.StaffGUID };
                // Coding entries are copied into the listing entry's own list, so items added to
                // info.Coding afterwards do not show in the listing.
                download.Coding.AddRange(info.Coding);
                // The lazy branch above guarantees this key exists, because it adds the download
                // list in the same step as the attachment list.
                _downloadLists[id].Add(download);
                attachmentId = newAttachment.info.Id;
            }

            return attachmentId;
        }

        /// <summary>
        /// Builds a blood-pressure coding from the parameters and stores it through patient_attach
        /// as a coding-only attachment with no file data. The result is the new attachment id. The
        /// patient's existence is checked later, inside patient_attach.
        /// </summary>
        public string patient_attach_bp(attach_params_bp @params)
        {
            if (string.IsNullOrEmpty(@params.PatientId))
            {
                throw new ArgumentNullException("PatientId");
            }

            if (string.IsNullOrEmpty(@params.StaffId))
            {
                throw new ArgumentNullException("StaffId");
            }

            // DateAttached is nullable in the parameters but required here, because its value
            // becomes both the attachment date and the coding's assigned date.
            if (!@params.DateAttached.HasValue)
            {
                throw new ArgumentNullException("DateAttached");
            }

            // Both readings must be strictly positive. For example, Systolic 0 throws
            // ArgumentOutOfRangeException before anything is built or stored.
            if (@params.Systolic <= 0)
            {
                throw new ArgumentOutOfRangeException("Systolic", @params.Systolic, "Must be a numeric value > 0");
            }

            if (@params.Diastolic <= 0)
            {
                throw new ArgumentOutOfRangeException("Diastolic", @params.Diastolic, "Must be a numeric value > 0");
            }

            // The Id set here is the patient id, but patient_attach replaces it with a fresh GUID
            // before storing, so the returned id is never the patient id.
            domain.patient_attachment_info info = new domain.patient_attachment_info()
            {
                Id = @params.PatientId,
                Heading = @params.Heading,
                Detail = @params.Detail,
                DateAttached = @params.DateAttached.Value,
                StaffId = @params.StaffId,
                StaffGUID = @params.StaffGuid
            };

            domain.coded_data coding = new domain.coded_data()
            {
                AssignedDate = @params.DateAttached,
                CodeScheme = String.Empty,
                CodeValue = "246..",
                CodeTerm = "O/E - blood pressure reading"
            };

            // Each reading goes in as text with mmHg as its unit. For example, Systolic 120
            // becomes the value "120".
            coding.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.systolic, @params.Systolic.ToString(), "mmHg");
            coding.CodedDataValues.Add(domain.coded_data_value.WellKnownDescription.diastolic, @params.Diastolic.ToString(), "mmHg");

            info.Coding.Add(coding);

            // Passing null attachments with dryRun false means a real store whose data is null.
            // FileName and FileSize in the listing entry are then null too.
            return patient_attach(@params.PatientId, info, null, false);
        }

        /// <summary>
        /// Returns the stored data of one attachment. The order of checks gives different
        /// exceptions: an empty id or attachment_id gives ArgumentNullException, an unknown patient
        /// gives ArgumentException, and a known patient with no such attachment gives a plain
        /// Exception.
        /// </summary>
        public domain.patient_attachment_data patient_attachment(string id, string attachment_id)
        {
            if (string.IsNullOrEmpty(id))
            {
                throw new ArgumentNullException("id");
            }

            if (string.IsNullOrEmpty(attachment_id))
            {
                throw new ArgumentNullException("attachment_id");
            }

            if (!_patients.ContainsKey(id))
            {
                throw new ArgumentException("Patient not found", "id");
            }

            // A patient who exists but has never had an attachment stored has no list at all, and
            // reports the same error as a missing attachment id.
            if (!_attachmentLists.ContainsKey(id))
            {
                throw new Exception("Attachment not found");
            }

            domain.mock.patient_attachment_list patientAttachments = _attachmentLists[id];
            if (!patientAttachments.ContainsKey(attachment_id))
            {
                throw new Exception("Attachment not found");
            }

            // Null for attachments stored without data, such as those made by patient_attach_bp,
            // so callers must handle a null result.
            return patientAttachments[attachment_id].data;
        }

        /// <summary>
        /// Returns a new list holding the patient's listing entries dated on or after filterStart.
        /// The entries themselves are the stored objects, not copies.
        /// </summary>
        public domain.patient_attachment_download_list patient_attachments(string id, DateTime filterStart)
        {
            if (string.IsNullOrEmpty(id))
            {
                throw new ArgumentNullException("id");
            }

            if (!_patients.ContainsKey(id))
            {
                throw new ArgumentException("Patient not found", "id");
            }

            var attachments = new domain.patient_attachment_download_list();

            // A known patient with nothing attached gets an empty list rather than an error.
            if (!_attachmentLists.ContainsKey(id))
            {
                return attachments;
            }

            // Reading _downloadLists after checking _attachmentLists relies on patient_attach
            // adding and Setup clearing the two dictionaries together.
            var downloaded = _downloadLists[id];
            foreach (var attachment in downloaded)
            {
                // The bound is inclusive. For example, with filterStart 09:00, an entry attached
                // at exactly 09:00 is returned and one at 08:59 is not.
                if (DateTime.Compare(attachment.DateAttached, filterStart) >= 0)
                {
                    attachments.Add(attachment);
                }
            }

            return attachments;
        }

        /// <summary>
        /// Returns the stored patient object itself, so changes a caller makes to it persist for
        /// later calls. A null id throws from Dictionary.ContainsKey before the not-found check.
        /// </summary>
        public domain.patient patient_demographic(string id, bool getConsent = false)
        {
            if (!_patients.ContainsKey(id))
            {
                throw new MISISAPIException("Patient not found");
            }

            return _patients[id];
        }

        /// <summary>
        /// Returns the id set by patient_setcurrent. If none has been set, it returns a randomly
        /// chosen loaded patient id, so two calls can return different ids.
        /// </summary>
        public string patient_getcurrent()
        {
            string outResult = null;

            if (_selectedPatientId != null)
            {
                // Use server's record of selected patient
                outResult = _selectedPatientId;
            }
            else
            {
                // No current patient is selected.  In mock API mode we will randomly return an id for any patient in the database.
                string[] mockSelectedPatientIds = new string[_patients.Count];
                // The keys are copied to an array so that a random index can pick one. Dictionary
                // key order is not defined, but every key has an equal chance.
                _patients.Keys.CopyTo(mockSelectedPatientIds, 0);
                Random rnd = new Random();
                // With no patients loaded, Next(0) returns 0 and indexing the empty array throws
                // IndexOutOfRangeException.
                int randomIndex = rnd.Next(_patients.Count);
                outResult = mockSelectedPatientIds[randomIndex];
            }

            return outResult;
        }

        /// <summary>
        /// Set only by patient_setcurrent, and not reset by Setup. Because Setup reloads the same
        /// patient ids, a selection still refers to a loaded patient afterwards.
        /// </summary>
        private string _selectedPatientId = null;
        /// <summary>
        /// Validates the id, records it as current, then shows a modal message box. The call does
        /// not return until the user dismisses the box, so it needs an interactive Windows Forms
        /// session.
        /// </summary>
        public void patient_setcurrent(string id)
        {
            if (!_patients.ContainsKey(id))
            {
                throw new MISISAPIException("Patient not found");
            }

            _selectedPatientId = id;

            // Format item {1} is a carriage-return/line-feed pair, so {1}{1} puts a blank line
            // between the two sentences.
            System.Windows.Forms.MessageBox.Show(string.Format("Current patient is now: {0}.{1}{1}A real clinical system would show that patient's record in the UI, but this is just mock.  Too bad.", id, "\r\n"), "Information", System.Windows.Forms.MessageBoxButtons.OK);
        }

        /// <summary>
        /// Cap on collected matches, also reported to callers as maxMatches.
        /// </summary>
        private const int MAX_RESULTS_FROM_PATIENT_SEARCH = 5;

        /// <summary>
        /// Scans patients in dictionary order, collecting those whose matches(criteria) is true,
        /// until five have been collected.
        /// </summary>
        public domain.patient_search_results patient_search(domain.patient_search_criteria criteria)
        {
            if (criteria == null)
            {
                throw new ArgumentNullException("criteria");
            }

            domain.patient_search_results results = new domain.patient_search_results()
            {
                maxMatches = MAX_RESULTS_FROM_PATIENT_SEARCH
            };

            foreach (var item in _patients)
            {
                // The cap is checked before testing the next patient. Once five matches are held,
                // any further patient in the loop ends the search as TooManyMatches, whether or
                // not that patient would match. If the fifth match is the last entry, the outcome
                // is Success.
                if (results.matches.Count == MAX_RESULTS_FROM_PATIENT_SEARCH)
                {
                    results.outcome = domain.patient_search_results.Outcomes.TooManyMatches;
                    return results;
                }

                if (item.Value.matches(criteria))
                {
                    results.matches.Add(item.Value);
                }
            }

            // Reached only when the loop runs out of patients before a sixth iteration begins with
            // five matches. This includes zero matches, which also reports Success with an empty
            // list.
            results.outcome = domain.patient_search_results.Outcomes.Success;
            return results;
        }

        /// <summary>
        /// Maps a national id to the local key by a linear scan of every patient. It returns the
        /// first one whose NHS field equals the input exactly, with a case-sensitive, ordinal
        /// string comparison.
        /// </summary>
        public string patient_nationalId_to_localId(string nationalId)
        {
            if (string.IsNullOrEmpty(nationalId))
            {
                throw new ArgumentNullException("nationalId");
            }

            foreach (KeyValuePair<string, domain.mock.patient> pair in _patients)
            {
                if (pair.Value.NHS == nationalId)
                {
                    return pair.Key;
                }
            }

            // Thrown when no patient matches. Empty input is rejected earlier with
            // ArgumentNullException.
            throw new CALVOVIOException("Not found");
        }

        /// <summary>
        /// Builds its result from the booked slots only, not from the patient or the given dates.
        /// The list holds at most one slot.
        /// </summary>
        public domain.appointment_slot_list patient_appointments(string id, DateTime startDate, DateTime endDate, bool includeDetailsForArrived = false)
        {
            var appointments = new domain.appointment_slot_list();

            foreach (domain.appointment_slot appointment in _bookedAppointmentSlots.Values)
            {
                // The first booked slot in dictionary order starting at or after the current time
                // is returned on its own. If every slot has already started, the list is empty.
                if (DateTime.Compare(appointment.StartTime, DateTime.Now) >= 0)
                {
                    appointments.Add(appointment);
                    return appointments;
                }
            }

            return appointments;
        }

        /// <summary>
        /// Always the organisation loaded under the first key in Setup. It throws
        /// KeyNotFoundException if Setup has not run.
        /// </summary>
        public domain.organisation primary_organisation()
        {
            return _organisations["O7834"];
        }

        /// <summary>
        /// Setup can be called more than once. Organisations, staff, patients, attachments, the
        /// appointment configuration and the slots are cleared before reloading, so their keys never clash.
        /// </summary>
        public void Setup(XMLLogFile logger, System.Collections.Specialized.StringDictionary parameters, IClinicalAPI.Options options)
        {
            _options = options;

            #region Organisations

            // Each section is cleared before adding, because Dictionary.Add throws
            // ArgumentException on a key that already exists from an earlier Setup.
            _organisations.Clear();

            _organisations.Add("O7834", domain.mock.organisation.O7834());
            _organisations.Add("O9221", domain.mock.organisation.O9221());
            _organisations.Add("O4285", domain.mock.organisation.O4285());
            _organisations.Add("O6467", domain.mock.organisation.O6467());
            _organisations.Add("O1828", domain.mock.organisation.O1828());
            _organisations.Add("O8944", domain.mock.organisation.O8944());
            _organisations.Add("O5111", domain.mock.organisation.O5111());
            _organisations.Add("O4481", domain.mock.organisation.O4481());
            _organisations.Add("O0410", domain.mock.organisation.O0410());
            _organisations.Add("O2704", domain.mock.organisation.O2704());

            #endregion

            #region Staffs

            // Staff keys are used later in this method to build slot ids and creators, so this
            // section must stay ahead of the slot loops.
            _staffs.Clear();

            _staffs.Add("GP02198", domain.mock.staff.GP02198());
            _staffs.Add("GP65322", domain.mock.staff.GP65322());
            _staffs.Add("GP945309", domain.mock.staff.GP945309());
            _staffs.Add("GP832057", domain.mock.staff.GP832057());
            _staffs.Add("GP43994", domain.mock.staff.GP43994());
            _staffs.Add("GP89412", domain.mock.staff.GP89412());

            #endregion

            #region Patients

            // The patient keyed L122321 is read by the booked-slot loops below, so this section
            // must also come before them.
            _patients.Clear();

            _patients.Add("M658360", domain.mock.patient.M658360());
            _patients.Add("V277071", domain.mock.patient.V277071());
            _patients.Add("F119596", domain.mock.patient.F119596());
            _patients.Add("B637074", domain.mock.patient.B637074());
            _patients.Add("G444541", domain.mock.patient.G444541());
            _patients.Add("C533724", domain.mock.patient.C533724());
            _patients.Add("R113017", domain.mock.patient.R113017());
            _patients.Add("A748145", domain.mock.patient.A748145());
            _patients.Add("Q609156", domain.mock.patient.Q609156());
            _patients.Add("X879377", domain.mock.patient.X879377());
            _patients.Add("Q836272", domain.mock.patient.Q836272());
            _patients.Add("L999594", domain.mock.patient.L999594());
            _patients.Add("W523600", domain.mock.patient.W523600());
            _patients.Add("X410681", domain.mock.patient.X410681());
            _patients.Add("O109243", domain.mock.patient.O109243());
            _patients.Add("Z951580", domain.mock.patient.Z951580());
            _patients.Add("Z870354", domain.mock.patient.Z870354());
            _patients.Add("E890821", domain.mock.patient.E890821());
            _patients.Add("P025275", domain.mock.patient.P025275());
            _patients.Add("L871958", domain.mock.patient.L871958());
            _patients.Add("W104756", domain.mock.patient.W104756());
            _patients.Add("N857751", domain.mock.patient.N857751());
            _patients.Add("P350081", domain.mock.patient.P350081());
            _patients.Add("U289917", domain.mock.patient.U289917());
            _patients.Add("Z272001", domain.mock.patient.Z272001());
            _patients.Add("R379011", domain.mock.patient.R379011());
            _patients.Add("P326071", domain.mock.patient.P326071());
            _patients.Add("Q339578", domain.mock.patient.Q339578());
            _patients.Add("U849994", domain.mock.patient.U849994());
            _patients.Add("P638064", domain.mock.patient.P638064());
            _patients.Add("Q444248", domain.mock.patient.Q444248());
            _patients.Add("J628364", domain.mock.patient.J628364());
            _patients.Add("N937292", domain.mock.patient.N937292());
            _patients.Add("Y909706", domain.mock.patient.Y909706());
            _patients.Add("B374575", domain.mock.patient.B374575());
            _patients.Add("W510389", domain.mock.patient.W510389());
            _patients.Add("G281894", domain.mock.patient.G281894());
            _patients.Add("A328439", domain.mock.patient.A328439());
            _patients.Add("L410894", domain.mock.patient.L410894());
            _patients.Add("Q248610", domain.mock.patient.Q248610());
            _patients.Add("Y875656", domain.mock.patient.Y875656());
            _patients.Add("I898976", domain.mock.patient.I898976());
            _patients.Add("P951344", domain.mock.patient.P951344());
            _patients.Add("Y885495", domain.mock.patient.Y885495());
            _patients.Add("E467565", domain.mock.patient.E467565());
            _patients.Add("I285205", domain.mock.patient.I285205());
            _patients.Add("Q301375", domain.mock.patient.Q301375());
            _patients.Add("O971106", domain.mock.patient.O971106());
            _patients.Add("Q186674", domain.mock.patient.Q186674());
            _patients.Add("G884337", domain.mock.patient.G884337());
            _patients.Add("T814633", domain.mock.patient.T814633());
            _patients.Add("R246617", domain.mock.patient.R246617());
            _patients.Add("X870681", domain.mock.patient.X870681());
            _patients.Add("G468610", domain.mock.patient.G468610());
            _patients.Add("K367291", domain.mock.patient.K367291());
            _patients.Add("Z721146", domain.mock.patient.Z721146());
            _patients.Add("O165984", domain.mock.patient.O165984());
            _patients.Add("E217366", domain.mock.patient.E217366());
            _patients.Add("G355808", domain.mock.patient.G355808());
            _patients.Add("K651840", domain.mock.patient.K651840());
            _patients.Add("N788895", domain.mock.patient.N788895());
            _patients.Add("F241328", domain.mock.patient.F241328());
            _patients.Add("G204138", domain.mock.patient.G204138());
            _patients.Add("A097315", domain.mock.patient.A097315());
            _patients.Add("H364805", domain.mock.patient.H364805());
            _patients.Add("S638736", domain.mock.patient.S638736());
            _patients.Add("O209282", domain.mock.patient.O209282());
            _patients.Add("Q471880", domain.mock.patient.Q471880());
            _patients.Add("T905562", domain.mock.patient.T905562());
            _patients.Add("V248811", domain.mock.patient.V248811());
            _patients.Add("K427883", domain.mock.patient.K427883());
            _patients.Add("S977432", domain.mock.patient.S977432());
            _patients.Add("K581950", domain.mock.patient.K581950());
            _patients.Add("Q858722", domain.mock.patient.Q858722());
            _patients.Add("F785103", domain.mock.patient.F785103());
            _patients.Add("K513289", domain.mock.patient.K513289());
            _patients.Add("W169402", domain.mock.patient.W169402());
            _patients.Add("G590674", domain.mock.patient.G590674());
            _patients.Add("Q908735", domain.mock.patient.Q908735());
            _patients.Add("Y272739", domain.mock.patient.Y272739());
            _patients.Add("U373446", domain.mock.patient.U373446());
            _patients.Add("U420118", domain.mock.patient.U420118());
            _patients.Add("O662506", domain.mock.patient.O662506());
            _patients.Add("Y883254", domain.mock.patient.Y883254());
            _patients.Add("N343344", domain.mock.patient.N343344());
            _patients.Add("B539538", domain.mock.patient.B539538());
            _patients.Add("T461567", domain.mock.patient.T461567());
            _patients.Add("W938450", domain.mock.patient.W938450());
            _patients.Add("X896212", domain.mock.patient.X896212());
            _patients.Add("L362271", domain.mock.patient.L362271());
            _patients.Add("N068260", domain.mock.patient.N068260());
            _patients.Add("Q923704", domain.mock.patient.Q923704());
            _patients.Add("C126541", domain.mock.patient.C126541());
            _patients.Add("N579344", domain.mock.patient.N579344());
            _patients.Add("U318841", domain.mock.patient.U318841());
            _patients.Add("D955720", domain.mock.patient.D955720());
            _patients.Add("M937380", domain.mock.patient.M937380());
            _patients.Add("A200241", domain.mock.patient.A200241());
            _patients.Add("Q259837", domain.mock.patient.Q259837());
            _patients.Add("X126399", domain.mock.patient.X126399());
            _patients.Add("B123971", domain.mock.patient.B123971());
            _patients.Add("L122321", domain.mock.patient.L122321());

            #endregion

            // Attachments stored before a repeat Setup are dropped, and both dictionaries are
            // emptied together to keep them in step.
            _attachmentLists.Clear();
            _downloadLists.Clear();

            // The configuration and both slot dictionaries are rebuilt too, so a second Setup
            // neither repeats the configuration nor re-adds the same slot ids.
            _appointmentConfiguration.SlotTypes.Clear();
            _appointmentConfiguration.Sites.Clear();
            _appointmentConfiguration.ClinicTypes.Clear();
            _bookedAppointmentSlots.Clear();
            _availableAppointmentSlots.Clear();
            _appointmentConfiguration.SlotTypes.AddRange(domain.mock.appointment_slot_type.All);
            _appointmentConfiguration.Sites.AddRange(domain.mock.site.All);
            _appointmentConfiguration.ClinicTypes.AddRange(domain.mock.clinic_type.All);

            // The first entry of each mock list is used for every generated slot, so these lists
            // must not be empty.
            var bookingType = _appointmentConfiguration.SlotTypes[0];
            var clinicType = _appointmentConfiguration.ClinicTypes[0];
            var site = _appointmentConfiguration.Sites[0];

            // Runs once, with j = 0, so all generated slots fall on the current day. The day
            // offset is computed with AddDays(j).
            for (int j = 0; j <= 0; j++)
            {
                // booked 5min appts, twice a day
                for (int i = Convert.ToInt32(System.TimeSpan.FromHours(6).TotalMinutes); i <= (System.Convert.ToInt32(System.TimeSpan.FromHours(11).TotalMinutes) + 55); i = (i + 5))
                {
                    // The loop runs from 360 minutes (06:00) to 715 (11:55) in steps of 5, giving
                    // 72 slots. For example, i = 365 gives a start at 06:05 today, and the id is
                    // that date-time as text followed by '|' and the staff ID. Minutes differ on
                    // each pass, so ids stay unique within the dictionary.
                    var id = (Conversions.ToString(System.DateTime.Today.AddDays(j).AddMinutes(i)) + "|" + _staffs["GP89412"].ID);
                    var appointment = domain.mock.appointment_slot.make(id, _patients["L122321"].GetDemographics(), System.DateTime.Today.AddDays(j).AddMinutes(i), 5, bookingType.Description, Conversions.ToString(site.Name), clinicType.Description, _staffs["GP89412"].ID, domain.appointment_slot.SlotStatus.Booked, note: "[NOTE MESSAGE] Private Stuff", reason: "[REASON MESSAGE] Private Stuff", createdBy: _staffs["GP89412"].ID);
                    // Add throws if two ids collide. The clear above and the distinct start
                    // minutes keep every id unique.
                    _bookedAppointmentSlots.Add(id, appointment);
                }

                // From 840 minutes (14:00) to 1375 (22:55) in steps of 5, giving 108 more booked
                // slots. With the morning run, that makes 180 booked slots, all for the same
                // patient.
                for (int i = Convert.ToInt32(System.TimeSpan.FromHours(14).TotalMinutes); i <= (System.Convert.ToInt32(System.TimeSpan.FromHours(22).TotalMinutes) + 55); i = (i + 5))
                {
                    var id = (Conversions.ToString(System.DateTime.Today.AddDays(j).AddMinutes(i)) + "|" + _staffs["GP89412"].ID);
                    var appointment = domain.mock.appointment_slot.make(id, _patients["L122321"].GetDemographics(), System.DateTime.Today.AddDays(j).AddMinutes(i), 5, bookingType.Description, Conversions.ToString(site.Name), clinicType.Description, _staffs["GP89412"].ID, domain.appointment_slot.SlotStatus.Booked, note: "[NOTE MESSAGE] Private Stuff", reason: "[REASON MESSAGE] Private Stuff", createdBy: _staffs["GP89412"].ID);
                    _bookedAppointmentSlots.Add(id, appointment);
                }
            }

            for (int j = 0; j <= 0; j++)
            {
                // available 10 min appts twice a day
                for (int i = Convert.ToInt32(System.TimeSpan.FromHours(8).TotalMinutes); i <= (System.Convert.ToInt32(System.TimeSpan.FromHours(11).TotalMinutes) + 55); i = (i + 10))
                {
                    // From 480 minutes (08:00) in steps of 10, the last start is 710 (11:50),
                    // because 720 is past the 715 limit: 24 open ten-minute slots. The id carries
                    // GP945309's ID.
                    var id1 = (Conversions.ToString(System.DateTime.Today.AddDays(j).AddMinutes(i)) + "|" + _staffs["GP945309"].ID);
                    var appointment1 = domain.mock.appointment_slot.make(id1, null, System.DateTime.Today.AddDays(j).AddMinutes(i), 10, bookingType.Description, Conversions.ToString(site.Name), clinicType.Description, _staffs["GP89412"].ID, domain.appointment_slot.SlotStatus.Available, note: "[NOTE MESSAGE] Private Stuff", reason: "[REASON MESSAGE] Private Stuff", createdBy: _staffs["GP89412"].ID);
                    _availableAppointmentSlots.Add(id1, appointment1);
                }
                // From 840 (14:00) to 1190 (19:50) in steps of 10, giving 36 slots, for 60 open
                // slots in total. This run also passes the slot's start and end, i and i + 10
                // minutes, to make.
                for (int i = Convert.ToInt32(System.TimeSpan.FromHours(14).TotalMinutes); i <= (System.Convert.ToInt32(System.TimeSpan.FromHours(19).TotalMinutes) + 55); i = (i + 10))
                {
                    var id = (Conversions.ToString(System.DateTime.Today.AddDays(j).AddMinutes(i)) + "|" + _staffs["GP945309"].ID);
                    var appointment = domain.mock.appointment_slot.make(id, null, System.DateTime.Today.AddDays(j).AddMinutes(i), 10, bookingType.Description, Conversions.ToString(site.Name), clinicType.Description, _staffs["GP945309"].ID, domain.appointment_slot.SlotStatus.Available, null, null, DateTime.Today.AddDays(j).AddMinutes(i), DateTime.Today.AddDays(j).AddMinutes(i + 10), note: "[NOTE MESSAGE] Private Stuff", reason: "[REASON MESSAGE] Private Stuff", createdBy: _staffs["GP945309"].ID);
                    _availableAppointmentSlots.Add(id, appointment);
                }
            }
        }

        /// <summary>
        /// Always returns the same fixed staff member, and throws KeyNotFoundException before
        /// Setup.
        /// </summary>
        public domain.staff staff_getcurrent()
        {
            return _staffs["GP945309"];
        }

        /// <summary>
        /// Copies the staff into a new list, so changing the list does not change _staffs. The
        /// staff objects themselves are shared.
        /// </summary>
        public domain.staff_list staff_list()
        {
            domain.staff_list staffs = new domain.staff_list();

            foreach (domain.staff staff in _staffs.Values)
            {
                staffs.Add(staff);
            }

            return staffs;
        }

        /// <summary>
        /// Converts a date range into minute offsets from now and reuses get_booked_appointments.
        /// The offsets are passed crossed, with minsAfter as that method's minsBefore, so the
        /// window becomes now minus (now - startDate) to now plus (endDate - now), which is roughly
        /// startDate to endDate.
        /// </summary>
        public domain.appointment_slot_list get_booked_appointments_by_date(DateTime startDate, DateTime endDate, bool includeDetails = false, AppointmentFilters filters = null)
        {
            // Whole minutes from now to endDate. For example, at 10:00 with endDate 12:00 this is
            // 120, and with endDate 09:00 it is -60.
            long minsBefore = DateAndTime.DateDiff(DateInterval.Minute, DateTime.Now, endDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1);
            long minsAfter = DateAndTime.DateDiff(DateInterval.Minute, startDate, DateTime.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1);

            // The checked casts throw OverflowException when a range is too long in minutes to fit
            // in an int.
            return get_booked_appointments(checked((Int32)minsAfter), checked((Int32)minsBefore));
        }

        /// <summary>
        /// Returns booked slots whose start lies in the window from minsBefore minutes ago to
        /// minsAfter minutes ahead, both ends inclusive. For example, at 10:00 with 30 and 60,
        /// slots starting from 09:30 through 11:00 qualify.
        /// </summary>
        public domain.appointment_slot_list get_booked_appointments(int minsBefore, int minsAfter, bool includeDetails = false, AppointmentFilters filters = null)
        {
            domain.appointment_slot_list appointments = new domain.appointment_slot_list();

            foreach (domain.appointment_slot appointment in _bookedAppointmentSlots.Values)
            {
                // DateTime.Now is read separately for each slot and each bound, so the window can
                // shift slightly during a long scan.
                if (DateTime.Compare(appointment.StartTime, DateTime.Now.AddMinutes((0 - minsBefore))) >= 0 && DateTime.Compare(appointment.StartTime, DateTime.Now.AddMinutes(minsAfter)) <= 0)
                {
                    appointments.Add(appointment);
                }
            }

            return appointments;
        }

        /// <summary>
        /// Copies every open slot into a new list, in dictionary order, whatever the range or type
        /// requested.
        /// </summary>
        public domain.appointment_slot_list get_appointment_slots(DateTime startDate, DateTime endDate, string slotType = null, bool includePast = false)
        {
            domain.appointment_slot_list outList = new domain.appointment_slot_list();

            foreach (domain.appointment_slot slot in _availableAppointmentSlots.Values)
            {
                outList.Add(slot);
            }

            return outList;
        }

        public domain.appointment_slot_list paginated_get_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null, int minGroups = 10)
        {
            domain.appointment_slot_list outList = new domain.appointment_slot_list();

            foreach (domain.appointment_slot slot in _availableAppointmentSlots.Values)
            {
                outList.Add(slot);
            }

            return outList;
        }

        /// <summary>
        /// Returns the size of the open-slot dictionary, so it equals the number of slots the two
        /// slot-listing methods return.
        /// </summary>
        public int count_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null)
        {
            return _availableAppointmentSlots.Count;
        }

        /// <summary>
        /// Echoes the appointment id back. No slot dictionary is changed.
        /// </summary>
        public string cancel_appointment(string patientId, string appointmentId)
        {
            return appointmentId;
        }

        /// <summary>
        /// Validates a booking request and returns appointmentId. Neither slot dictionary is
        /// changed, so the same open slot can be booked again.
        /// </summary>
        public string book_appointment(string patientId, string staffId, string appointmentId, DateTime startDate)
        {
            if (string.IsNullOrEmpty(patientId))
            {
                throw new ArgumentNullException("patientId");
            }

            if (string.IsNullOrEmpty(appointmentId))
            {
                throw new ArgumentNullException("appointmentId");
            }

            // A null staffId is not checked for explicitly, so ContainsKey throws
            // ArgumentNullException here.
            if (! _staffs.ContainsKey(staffId))
            {
                throw new MISISAPIException("Staff Member not found");
            }

            if (!_patients.ContainsKey(patientId))
            {
                throw new MISISAPIException("Patient not found");
            }

            // An id already booked is refused before the open-slot check. Both failures give the
            // same message, so callers cannot tell them apart from the text.
            if (_bookedAppointmentSlots.ContainsKey(appointmentId))
            {
                throw new MISISAPIException("Appointment not available");
            }

            if (!_availableAppointmentSlots.ContainsKey(appointmentId))
            {
                throw new MISISAPIException("Appointment not available");
            }

            return appointmentId;
        }

        /// <summary>
        /// Returns the mock type list directly rather than the copy held in
        /// _appointmentConfiguration, so this call works even before Setup.
        /// </summary>
        public domain.appointment_slot_type_list get_appointment_slot_types()
        {
            return domain.mock.appointment_slot_type.All;
        }

        /// <summary>
        /// Confirms that a known patient and a booked slot id exist, then echoes the id. The slot
        /// is not changed.
        /// </summary>
        public string arrive_patient(string patientId, string appointmentId)
        {
            if (string.IsNullOrEmpty(patientId))
            {
                throw new ArgumentNullException("patientId");
            }

            if (string.IsNullOrEmpty(appointmentId))
            {
                throw new ArgumentNullException("appointmentId");
            }

            if (!_patients.ContainsKey(patientId))
            {
                throw new MISISAPIException("Patient not found");
            }

            if (!_bookedAppointmentSlots.ContainsKey(appointmentId))
            {
                throw new MISISAPIException("Appointment not booked");
            }

            return appointmentId;
        }

        /// <summary>
        /// Holds no resources, so there is nothing to release. Data stays in memory until the next
        /// Setup or until the object is discarded.
        /// </summary>
        public void Teardown()
        {
        }

        /// <summary>
        /// Grants SMS consent for any id, known or not, without checking _patients.
        /// </summary>
        public domain.patient_consent get_patient_consent(string patientId)
        {
            domain.patient_consent consent = new domain.patient_consent();

            consent.SmsConsent = true;

            return consent;
        }

        /// <summary>
        /// A new empty array on each read, so this implementation reports no parameter names.
        /// </summary>
        public string[] KeyParameterNames
        {
            get
            {
                return new string[]
                {
                };
            }
        }

        /// <summary>
        /// Select is deferred: the staff list is rebuilt and projected each time the result is
        /// enumerated, so it reflects _staffs at that moment.
        /// </summary>
        public IEnumerable<appointment_owner> get_appointment_owners()
        {
            return staff_list().Select(staff => new appointment_owner() { Id = staff.ID, Name = staff.Fullname });
        }
    }
}
