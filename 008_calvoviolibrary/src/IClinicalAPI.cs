/*
 * Sets out the calls a host uses to work with a clinical system, plus a separate contract for
 * systems that keep settings through their host. EmisBaseApi implements IClinicalAPI, and several
 * members there just forward to others. attach calls patient_attach, and the four-argument
 * base_attach passes empty url and file arrays to the six-argument form.
 * get_booked_appointments_by_date turns its dates into minute offsets and calls
 * get_booked_appointments.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using calvovio.library.domain;

namespace calvovio.library
{
    /// <summary>
    /// One clinical system behind one interface. Setup connects, Teardown lets go; the patient,
    /// staff, attachment and appointment calls answer from the connected system.
    /// </summary>
    public interface IClinicalAPI
    {
        /// <summary>
        /// Flags lets values combine bitwise. With only Synchronise defined, a value is either None
        /// (0) or Synchronise (1).
        /// </summary>
        [Flags]
        enum Options
        {
            None = 0,
            Synchronise = 1
        }

        enum PrescriptionStatus { Active, Inactive, Expired }
        enum PrescriptionType { Acute, Repeat }
        enum ProblemStatus { Past }
        enum ProblemSignificance { }
        enum Certainty { }
        enum ReactionType { }
        enum AllergySeverity { }

        delegate void PatientCallInEventHandler(object sender, PatientCallInEventArgs e);
        delegate void PatientCallErrorEventHandler(object sender, System.IO.ErrorEventArgs e);

        event PatientCallInEventHandler PatientCallIn;
        event PatientCallErrorEventHandler PatientCallError;

        /// <summary>
        /// options defaults to None, so a caller that passes nothing leaves Synchronise unset.
        /// </summary>
        void Setup(XMLLogFile logger, StringDictionary parameters, Options options = Options.None);
        void Teardown();
        bool is_active();

        patient_search_results patient_search(patient_search_criteria criteria);
        /// <summary>
        /// In EmisBaseApi an empty ID throws ArgumentNullException and a missing patient throws
        /// CALVOVIOException. Other failures throw MISISAPIException, so callers can catch
        /// not-found on its own.
        /// </summary>
        string patient_nationalId_to_localId(string nationalId);
        patient patient_demographic(string id, bool getConsent = false);
        string patient_getcurrent();
        void patient_setcurrent(string id);
        patient_attachment_download_list patient_attachments(string id, DateTime filterStart);
        patient_attachment_data patient_attachment(string id, string attachment_id);
        string patient_attach(string id, patient_attachment_info info, patient_attachment_data[] attachments, bool dryRun);
        /// <summary>The name callers log for an attach; it is patient_attach.</summary>
        string attach(string id, patient_attachment_info info, patient_attachment_data[] attachments, bool dryRun);
        string patient_attach_bp(attach_params_bp @params);
        string base_attach(string id, patient_attachment_info info, IEnumerable<string> freeText, IEnumerable<coded_data> codes, IEnumerable<attachment_url> urls, IEnumerable<patient_attachment_data> attachments);
        /// <summary>Files free text and codes only: base_attach with no urls and no files.</summary>
        string base_attach(string id, patient_attachment_info info, IEnumerable<string> freeText, IEnumerable<coded_data> codes);
        /// <summary>
        /// EmisBaseApi fetches the range in 90-day windows and keeps only appointments whose start
        /// lies within both bounds. A reversed range returns an empty list without calling the
        /// system.
        /// </summary>
        appointment_slot_list patient_appointments(string id, DateTime startDate, DateTime endDate, bool includeDetailsForArrived = false);

        organisation primary_organisation();
        staff staff_getcurrent();
        staff_list staff_list();

        /// <summary>
        /// minsBefore and minsAfter count minutes back from and forward of the current time.
        /// get_booked_appointments_by_date computes them from dates and caps the look-back at 60
        /// minutes.
        /// </summary>
        appointment_slot_list get_booked_appointments(int minsBefore, int minsAfter, bool includeDetails = false, AppointmentFilters filters = null);
        appointment_slot_list get_booked_appointments_by_date(DateTime startDate, DateTime endDate, bool includeDetails = false, AppointmentFilters filters = null);
        appointment_slot_list staff_appointments(DateTime startDate, DateTime endDate, string staffId, bool includeDetails = false);
        IEnumerable<appointment_slot> get_completed_appointments(DateTime startDate, DateTime endDate, string slotType = null);
        appointment_slot_list get_appointment_slots(DateTime startDate, DateTime endDate, string slotType = null, bool includePast = false);
        appointment_slot_list paginated_get_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null, int minGroups = 10);
        int count_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null);
        string book_appointment(string patientId, string staffId, string appointmentId, DateTime startDate);
        string cancel_appointment(string patientId, string appointmentId);
        string arrive_patient(string patientId, string appointmentId);

        /// <summary>
        /// EmisBaseApi implements these three explicitly by calling get_appointment_slot_types,
        /// get_locations and get_appointment_owners. Each read therefore runs the lookup again
        /// rather than returning a stored value.
        /// </summary>
        appointment_slot_type_list appointment_slot_types { get; }
        IEnumerable<site> locations { get; }
        IEnumerable<appointment_owner> appointment_owners { get; }

        void listen_for_call_in();
        void stop_listening_for_call_in();
    }

    /// <summary>
    /// A clinical system that keeps settings between runs through its host: it asks with
    /// GetSetting and hands new values over with PersistSetting.
    /// </summary>
    public interface IClinicalAPIPersistentSettings
    {
        /// <summary>
        /// The key in GetSettingEventArgs is fixed when the args are built and has no setter, so a
        /// handler can only fill in value.
        /// </summary>
        delegate void GetSettingEventHandler(object sender, GetSettingEventArgs e);
        delegate void PersistSettingEventHandler(object sender, PersistSettingEventArgs e);

        event GetSettingEventHandler GetSetting;
        event PersistSettingEventHandler PersistSetting;
    }
}
