// Stand-in for the EMIS Web partner API COM library (Em_Pacc_WEB.dll), which is not to be had here.
// It holds only what this project calls; there is no COM, so the class is found by its Guid.
// Every call returns 1 (it ran) and an outcome: 1 done, 2 access denied, 3 nothing found.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Em_Pacc_WEB
{
    [ComVisible(true), Guid("5B0D3C41-7A3E-4E5C-9C1B-2F6A1D0E8B21")]
    public interface IPatientAccessEmisWeb
    {
        object InitializeWithID(int applicationType, string address, string uci, string volumeGroup, string databaseName, string supplierId, out object CDB, out object productName, out object version, out object loginID, out object error, out object outcome, out object sessionID);
        object Logon(string loginId, string userName, string password, out object sessionId, out object error, out object outcome);
        object FileRecord(string sessionId, string accessPassword, string patientId, string fileXml, string attachmentPath, out object error, out object outcome);
        object GetBase64AttachmentData(string sessionId, int patientId, string documentId, out object xmlAttachment, out object error, out object outcome);
        object GetAttachments(string sessionId, int patientId, ref object medicalRecordXml, ref object error, ref object outcome);
        object GetCodedRecord(string sessionId, int patientId, out object medicalRecordXml, out object error, out object outcome);
        object GetPatientDemographics(string sessionId, int patientId, out object outputXml, out object error, out object outcome);
        object GetCurrentPatientID(string sessionId, out int patientId, out object error, out object outcome);
        object SwapPatient(string sessionId, int patientId, out object error, out object outcome);
        object GetPatientSequence(string sessionId, int startId, int batchSize, out object outputXml, out object error, out object outcome);
        object GetMatchedPatient(string sessionId, string matchedTerms, out object matchedLists, out object error, out object outcome);
        object GetOrganisation(string sessionId, out object organisationXml, out object error, out object outcome);
        object GetCurrentUser(string sessionId, out object outputXml, out object error, out object outcome);
        object GetAppointmentSessions(string sessionId, int appSite, string slotType, string fromDate, string endDate, out object appointmentSessions, out object error, out object outcome);
        object BookAppointment(string sessionId, int slotId, string patientId, string reason, string bookedBy, string bookingNote, out object slot, out object error, out object outcome);
        object GetAppointmentConfiguration(string sessionId, string fromDate, string endDate, out object appointmentConfiguration, out object error, out object outcome);
        object GetSlotsForSession(string sessionId, int appointmentSessionId, out object slotsForSession, out object error, out object outcome);
        object GetPatientAppointments(string sessionId, string patientId, string fromDate, string endDate, out object patientAppointments, out object error, out object outcome);
        object GetBookedPatients(string sessionId, int minutesWithin, int minutesBefore, out object outputXml, out object error, out object outcome);
        object GetArrived(string sessionId, int minutesWithin, int minutesBefore, int appsite, out object outputXml, out object error, out object outcome);
        object SetAppointmentStatus(string sessionId, int slotId, int statusId, out object error, out object outcome);
        object CancelAppointment(string sessionId, int slotId, string patientId, out object error, out object outcome);
        object GetChangedPatients(string sessionId, string time, out object patients, out object error, out object outcome);
    }

    [ComVisible(true), Guid("0F4E2A63-91C8-4B7D-A5E2-6C3B8D9F1A07"), ClassInterface(ClassInterfaceType.None)]
    public class PatientAccessEMISWeb : IPatientAccessEmisWeb
    {
        protected virtual string ProductName => "EMIS Web";
        private static readonly HashSet<string> _logonIds = new HashSet<string>();
        private static readonly HashSet<string> _sessions = new HashSet<string>();

        public object InitializeWithID(int applicationType, string address, string uci, string volumeGroup, string databaseName, string supplierId, out object CDB, out object productName, out object version, out object loginID, out object error, out object outcome, out object sessionID)
        {
            // Connected, but the user still has to log on (outcome 1); the logon id names this
            // connection for Logon.
            CDB = databaseName;
            productName = ProductName;
            version = "1.0";
            loginID = Guid.NewGuid().ToString("D").ToUpperInvariant();
            lock (_logonIds) _logonIds.Add((string)loginID);
            sessionID = null;
            error = null;
            outcome = 1;
            return 1;
        }

        public object Logon(string loginId, string userName, string password, out object sessionId, out object error, out object outcome)
        {
            // Outcome 1 with a new session for a logon id from InitializeWithID; 2 (denied) for
            // any other id or an empty user name.
            sessionId = null;
            error = null;
            bool known;
            lock (_logonIds) known = _logonIds.Contains(loginId);
            if (!known || string.IsNullOrEmpty(userName))
            {
                error = "Access denied";
                outcome = 2;
                return 1;
            }
            sessionId = Guid.NewGuid().ToString("D").ToUpperInvariant();
            lock (_sessions) _sessions.Add((string)sessionId);
            outcome = 1;
            return 1;
        }

        public object FileRecord(string sessionId, string accessPassword, string patientId, string fileXml, string attachmentPath, out object error, out object outcome)
        {
            return Answer(sessionId, out error, out outcome);
        }

        public object GetBase64AttachmentData(string sessionId, int patientId, string documentId, out object xmlAttachment, out object error, out object outcome)
        {
            xmlAttachment = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetAttachments(string sessionId, int patientId, ref object medicalRecordXml, ref object error, ref object outcome)
        {
            medicalRecordXml = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetCodedRecord(string sessionId, int patientId, out object medicalRecordXml, out object error, out object outcome)
        {
            medicalRecordXml = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetPatientDemographics(string sessionId, int patientId, out object outputXml, out object error, out object outcome)
        {
            outputXml = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetCurrentPatientID(string sessionId, out int patientId, out object error, out object outcome)
        {
            patientId = 0;
            return Answer(sessionId, out error, out outcome);
        }

        public object SwapPatient(string sessionId, int patientId, out object error, out object outcome)
        {
            return Answer(sessionId, out error, out outcome);
        }

        public object GetPatientSequence(string sessionId, int startId, int batchSize, out object outputXml, out object error, out object outcome)
        {
            outputXml = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetMatchedPatient(string sessionId, string matchedTerms, out object matchedLists, out object error, out object outcome)
        {
            matchedLists = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetOrganisation(string sessionId, out object organisationXml, out object error, out object outcome)
        {
            organisationXml = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetCurrentUser(string sessionId, out object outputXml, out object error, out object outcome)
        {
            outputXml = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetAppointmentSessions(string sessionId, int appSite, string slotType, string fromDate, string endDate, out object appointmentSessions, out object error, out object outcome)
        {
            appointmentSessions = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object BookAppointment(string sessionId, int slotId, string patientId, string reason, string bookedBy, string bookingNote, out object slot, out object error, out object outcome)
        {
            slot = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetAppointmentConfiguration(string sessionId, string fromDate, string endDate, out object appointmentConfiguration, out object error, out object outcome)
        {
            appointmentConfiguration = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetSlotsForSession(string sessionId, int appointmentSessionId, out object slotsForSession, out object error, out object outcome)
        {
            slotsForSession = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetPatientAppointments(string sessionId, string patientId, string fromDate, string endDate, out object patientAppointments, out object error, out object outcome)
        {
            patientAppointments = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetBookedPatients(string sessionId, int minutesWithin, int minutesBefore, out object outputXml, out object error, out object outcome)
        {
            outputXml = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object GetArrived(string sessionId, int minutesWithin, int minutesBefore, int appsite, out object outputXml, out object error, out object outcome)
        {
            outputXml = null;
            return Answer(sessionId, out error, out outcome);
        }

        public object SetAppointmentStatus(string sessionId, int slotId, int statusId, out object error, out object outcome)
        {
            return Answer(sessionId, out error, out outcome);
        }

        public object CancelAppointment(string sessionId, int slotId, string patientId, out object error, out object outcome)
        {
            return Answer(sessionId, out error, out outcome);
        }

        public object GetChangedPatients(string sessionId, string time, out object patients, out object error, out object outcome)
        {
            patients = null;
            return Answer(sessionId, out error, out outcome);
        }


        // The session check every call makes: a session that Logon did not give is denied
        // (outcome 2); a known one finds nothing, as this stand-in holds no records yet (outcome 3).
        private int Answer(string sessionId, out object error, out object outcome)
        {
            bool known;
            lock (_sessions) known = sessionId != null && _sessions.Contains(sessionId);
            error = known ? "No record found" : "Access denied";
            outcome = known ? 3 : 2;
            return 1;
        }
    }
}
