/*
 * Connects the library to the EMIS Web patient access COM component and forwards each Emis*
 * override to it. Setup must run first: it creates the COM object in objAPI, opens a session with
 * InitialiseWithId, calls Logon with uid and pwd when the system did not log on by itself, then
 * reads the primary organisation's GUID on a background task. The session id travels by ref
 * through both steps into the inherited strSessionID field. Each Emis* override calls the matching
 * COM method, returning its status as an int and its out values through the caller's ref
 * parameters.
 */
using Em_Pacc_WEB;
using System;
using System.Collections.Specialized;
using System.Runtime.CompilerServices;
using calvovio.library;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace calvovio.library
{
    public class EMIS_Web_API : EmisBaseApi
    {
        /// <summary>
        /// The COM component instance. It stays null until Setup creates it, and every Emis*
        /// override calls through it, so none of them can run before Setup.
        /// </summary>
        private IPatientAccessEmisWeb objAPI;
        public EMIS_Web_API()
        {
        }

        /// <summary>
        /// Asks ActivationChecker whether EMIS Web is active. It touches neither objAPI nor the
        /// session, so it can be called before Setup.
        /// </summary>
        public override bool is_active()
        {
            ActivationChecker oActivationChecker = new ActivationChecker();
            return oActivationChecker.IsEmisWebActive();
        }

        /// <summary>
        /// Prepares the object for use: stores the logger and options, creates the COM object,
        /// initialises a session and logs on when needed. Any failure along the way throws, and the
        /// steps after it do not run.
        /// </summary>
        public override void Setup(XMLLogFile logger, StringDictionary parameters, IClinicalAPI.Options options)
        {

            // Checked before anything is stored, so a null dictionary leaves the logger and
            // options unchanged.
            if (parameters == null)
            {
                throw new ArgumentNullException("parameters");
            }
            _logger = logger;
            _options = options;

            InitialiseResult initResult;
            try
            {
                // Resolves the COM type from the GUID of the interop class and instantiates it;
                // objAPI is assigned only if both succeed.
                Type objAPItype = ComClass.FromClsid(typeof(Em_Pacc_WEB.PatientAccessEMISWeb).GUID);
                objAPI = (IPatientAccessEmisWeb)Activator.CreateInstance(objAPItype);
            }
            catch (System.Runtime.InteropServices.COMException ex)
            {
                // A class-not-registered COM error means the component's class is not registered
                // on this machine. It is reported with its own exception type naming Em_Pacc_Web,
                // while any other COM error is wrapped like the generic case below.
                if (ex.Message.Contains("REGDB_E_CLASSNOTREG"))
                {
                    throw new CalvovioComMissingException("Em_Pacc_Web", ex);
                }

                throw new MISISAPIException(ex);
            }
            catch (Exception ex)
            {

                throw new MISISAPIException(ex);
            }

            // Passes 2 as the application type; the session id returned by the system is written
            // into strSessionID through the ref argument.
            initResult = InitialiseWithId(2, parameters, objAPI, ref strSessionID);

            // Outcome 4 of InitialiseWithId means the system logged on by itself. Otherwise Logon
            // uses the returned logon id with the uid and pwd parameters and replaces strSessionID
            // with its own session id.
            if (!initResult.AutoLoginSuccessful)
            {
                Logon(parameters, initResult.LogonId, objAPI, ref strSessionID);
            }
            // Not awaited, so Setup returns while primary_organisation may still be running and
            // OrganisationGuid may not be set yet. A null GUID sets OrganisationGuid to null;
            // otherwise the GUID is stored lower-cased.
            System.Threading.Tasks.Task.Run(() => {
                domain.organisation org = primary_organisation();
                OrganisationGuid = org.GUID?.ToLower();
            });

        }

        /// <summary>
        /// Checks the process and the parameters, then calls InitializeWithID and turns its status
        /// and outcome into either an exception or an InitialiseResult. Missing host, db or
        /// supplier_id keys throw before the COM call; StringDictionary keys are case-insensitive,
        /// so Host also matches.
        /// </summary>
        protected InitialiseResult InitialiseWithId(int emisType, StringDictionary parameters, IPatientAccessEmisWeb api, ref string sessionId)
        {
            // This API must be used in a 32-bit process, so make sure that that is the situation.
            if (wiggly.lib.Misc.BitnessOfProcess() != 32)
            {
                throw new MISISAPIException("Must execute within a 32-bit process to use this API");
            }

            if (!parameters.ContainsKey("host"))
            {
                throw new MISISAPIException("Value for host not supplied");
            }

            object host = parameters["host"];

            if (!parameters.ContainsKey("db"))
            {
                throw new MISISAPIException("Value for db not supplied");
            }

            object db = parameters["db"];

            if (!parameters.ContainsKey("supplier_id"))
            {
                throw new MISISAPIException("Value for supplier_id not supplied");
            }

            // Parsed outside the try below, so text that is not a GUID, or a null value, raises
            // the Guid constructor's own exception rather than a MISISAPIException. The parsed
            // value is kept in SupplierId.
            SupplierId = new Guid(parameters["supplier_id"]);

            object productName = null;
            object version = null;
            object CDB = null;
            object logonId = null;
            object error = null;
            object outcome = null;
            int status;
            bool autoLoginSuccessful = false;

            try
            {
                object sessionObject = sessionId;
                // Sends empty strings for the uci and the volume group. The supplier id goes in
                // hyphenated D format, upper-cased: 32 hex digits in groups of 8-4-4-4-12.
                object result = api.InitializeWithID(emisType, Conversions.ToString(host), "", "", Conversions.ToString(db), SupplierId.ToString("D").ToUpper(), out CDB, out productName, out version, out logonId, out error, out outcome, out sessionObject);
                sessionId = Conversions.ToString(sessionObject);
                status = Conversions.ToInteger(result);
            }
            catch (Exception ex)
            {

                // Wraps any exception from the call, or from converting the session id or the
                // status.
                throw new MISISAPIException(ex);
            }

            // A status other than 1 means the call itself failed; the error text from the system
            // is passed on.
            if (status != 1)
            {
                throw new MISISAPIException("API Error - InitializeWithID (Method)", Conversions.ToString(error));
            }

            var vOutcome = outcome;
            // Outcome is compared with Visual Basic value rules, using binary rather than text
            // compare. Only 1 and 4 succeed, 4 meaning the system also logged on by itself. -1, 2
            // and 3 throw with their own messages, and any other code throws with the code and
            // error appended: outcome 7 with error x gives Unknown outcome code: 7 x.
            if (Operators.ConditionalCompareObjectEqual(vOutcome, -1, false))
            {
                throw new MISISAPIException("API Error - InitializeWithID (Outcome)", Conversions.ToString(error));
            }
            else if (Operators.ConditionalCompareObjectEqual(vOutcome, 1, false))
            {
            }
            else if (Operators.ConditionalCompareObjectEqual(vOutcome, 2, false))
            {
                throw new MISISAPIException("API Error - InitializeWithID (Outcome)", "Unable to connect to server due to absent server or incorrect details");
            }
            else if (Operators.ConditionalCompareObjectEqual(vOutcome, 3, false))
            {
                throw new MISISAPIException("API Error - InitializeWithID (Outcome)", "Unmatched Supplier ID");
            }
            else if (Operators.ConditionalCompareObjectEqual(vOutcome, 4, false))
            {
                autoLoginSuccessful = true;
            }
            else
            {
                throw new MISISAPIException("API Error - InitializeWithID (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("Unknown outcome code: ", outcome), " "), error)));
            }

            // LogonId is kept even when the system logged on by itself, but Setup uses it only for
            // Logon.
            return new InitialiseResult
            {
                AutoLoginSuccessful = autoLoginSuccessful,
                LogonId = Conversions.ToString(logonId)
            };
        }

        /// <summary>
        /// Logs on with the uid and pwd parameters under the logon id from InitialiseWithId and
        /// writes the new session id into sessionId. Credential and outcome problems throw
        /// MISISAPILogonException, while an exception from the COM call itself is wrapped in
        /// MISISAPIException.
        /// </summary>
        protected void Logon(StringDictionary parameters, string logonId, IPatientAccessEmisWeb api, ref string sessionId)
        {
            object uid = null;
            object pwd = null;

            if (parameters.ContainsKey("uid"))
            {
                uid = parameters["uid"];
            }

            if (parameters.ContainsKey("pwd"))
            {
                pwd = parameters["pwd"];
            }

            // A key present with a null value also counts as not supplied, since only these null
            // checks decide. Both are checked before the system is contacted.
            if (uid == null)
            {
                throw new MISISAPILogonException("Value for uid not supplied");
            }

            if (pwd == null)
            {
                throw new MISISAPILogonException("Value for pwd not supplied");
            }

            object error = null;
            object outcome = null;
            object status;

            try
            {
                object sessionObject = sessionId;
                object result = api.Logon(logonId, Conversions.ToString(uid), Conversions.ToString(pwd), out sessionObject, out error, out outcome);
                sessionId = Conversions.ToString(sessionObject);
                // Status stays an object here and is compared below with Visual Basic value rules,
                // rather than being converted to int first.
                status = RuntimeHelpers.GetObjectValue(result);
            }
            catch (Exception ex)
            {

                throw new MISISAPIException(ex);
            }

            // A status other than 1 is a failed call and throws with the system's error text.
            if (Operators.ConditionalCompareObjectNotEqual(status, 1, false))
            {
                throw new MISISAPILogonException("API Error - Logon (Method)", Conversions.ToString(error));
            }

            var vOutcome = outcome;
            // Only outcome 1 is success. Outcomes 2, 3 and 4 map to expired account, bad
            // credentials and invalid log-in id, and any other code throws with the code and error
            // text appended, as in InitialiseWithId.
            if (Operators.ConditionalCompareObjectEqual(vOutcome, 1, false))
            {
                return;
            }
            else if (Operators.ConditionalCompareObjectEqual(vOutcome, 2, false))
            {
                throw new MISISAPILogonException("API Error - Logon (Outcome)", "Account has expired");
            }
            else if (Operators.ConditionalCompareObjectEqual(vOutcome, 3, false))
            {
                throw new MISISAPILogonException("API Error - Logon (Outcome)", "Logon failed, please check the credentials");
            }
            else if (Operators.ConditionalCompareObjectEqual(vOutcome, 4, false))
            {
                throw new MISISAPILogonException("API Error - Logon (Outcome)", "Logon failed - Invalid Log in ID");
            }
            else
            {
                throw new MISISAPILogonException("API Error - Logon (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("Unknown outcome code: ", outcome), " "), error)));
            }
        }

        /// <summary>
        /// Like each Emis* override below, this is a direct pass-through to objAPI with no checks
        /// of its own. The COM status comes back as an int and the out values reach the caller's
        /// ref arguments, so the caller must test the status for 1 and then the outcome, as
        /// GetPatientFullRecordFromId does.
        /// </summary>
        protected override int EmisInitialiseWithId(int applicationType, string address, string uci, string volumeGroup, string databaseName, string SupplierId, ref object CDB, ref object productName, ref object version, ref object loginID, ref object error, ref object outcome, ref object sessionID)
        {
            return Conversions.ToInteger(objAPI.InitializeWithID(applicationType, address, uci, volumeGroup, databaseName, SupplierId, out CDB, out productName, out version, out loginID, out error, out outcome, out sessionID));
        }

        protected override int EmisLogon(string loginId, string userName, string password, ref object sessionId, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.Logon(loginId, userName, password, out sessionId, out error, out outcome));
        }

        protected override int EmisFileRecord(string sessionId, string accessPassword, string patientId, string fileXml, string attachmentPath, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.FileRecord(sessionId, accessPassword, patientId, fileXml, attachmentPath, out error, out outcome));
        }

        protected override int EmisGetBase64AttachmentData(string sessionId, int patientId, string documentId, ref object xmlAttachment, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetBase64AttachmentData(sessionId, patientId, documentId, out xmlAttachment, out error, out outcome));
        }

        protected override int EmisGetAttachments(string sessionId, int patientId, ref object medicalRecordXml, ref object error, ref object outcome)
        {
            // GetAttachments is called with ref rather than out, so the current values of
            // medicalRecordXml, error and outcome are passed into the COM call as well as read
            // back.
            return Conversions.ToInteger(objAPI.GetAttachments(sessionId, patientId, ref medicalRecordXml, ref error, ref outcome));
        }

        protected override int EmisGetCodedRecord(string sessionId, int patientId, ref object medicalRecordXml, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetCodedRecord(sessionId, patientId, out medicalRecordXml, out error, out outcome));
        }

        protected override int EmisGetPatientDemographics(string sessionId, int patientId, ref object outputXml, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetPatientDemographics(sessionId, patientId, out outputXml, out error, out outcome));
        }

        protected override int EmisGetCurrentPatientID(string sessionId, ref int patientId, ref object error, ref object outcome)
        {
            // The patient id comes back directly as an int, with no conversion from object.
            return Conversions.ToInteger(objAPI.GetCurrentPatientID(sessionId, out patientId, out error, out outcome));
        }

        protected override int EmisSwapPatient(string sessionId, int patientId, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.SwapPatient(sessionId, patientId, out error, out outcome));
        }

        protected override int EmisGetPatientSequence(string sessionId, int startId, int batchSize, ref object outputXml, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetPatientSequence(sessionId, startId, batchSize, out outputXml, out error, out outcome));
        }

        protected override int EmisGetMatchedPatient(string sessionId, string matchedTerms, ref object matchedLists, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetMatchedPatient(sessionId, matchedTerms, out matchedLists, out error, out outcome));
        }

        protected override int EmisGetOrganisation(string sessionId, ref object organisationXml, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetOrganisation(sessionId, out organisationXml, out error, out outcome));
        }

        protected override int EmisGetCurrentUser(string sessionId, ref object outputXml, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetCurrentUser(sessionId, out outputXml, out error, out outcome));
        }

        protected override int EmisGetAppointmentSessions(string sessionId, int appSite, string slotType, string fromDate, string endDate, ref object appointmentSessions, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetAppointmentSessions(sessionId, appSite, slotType, fromDate, endDate, out appointmentSessions, out error, out outcome));
        }

        protected override int EmisBookAppointment(string sessionId, int slotId, string patientId, string reason, string bookedBy, string bookingNote, ref object slot, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.BookAppointment(sessionId, slotId, patientId, reason, bookedBy, bookingNote, out slot, out error, out outcome));
        }

        protected override int EmisGetAppointmentConfiguration(string sessionId, string fromDate, string endDate, ref object appointmentConfiguration, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetAppointmentConfiguration(sessionId, fromDate, endDate, out appointmentConfiguration, out error, out outcome));
        }

        protected override int EmisGetSlotsForSession(string sessionId, int appointmentSessionId, ref object slotsForSession, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetSlotsForSession(sessionId, appointmentSessionId, out slotsForSession, out error, out outcome));
        }

        protected override int EmisGetPatientAppointments(string sessionId, string patientId, string fromDate, string endDate, ref object patientAppointments, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetPatientAppointments(sessionId, patientId, fromDate, endDate, out patientAppointments, out error, out outcome));
        }

        protected override int EmisGetBookedPatients(string sessionId, int minutesWithin, int minutesBefore, ref object outputXml, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetBookedPatients(sessionId, minutesWithin, minutesBefore, out outputXml, out error, out outcome));
        }

        protected override int EmisGetArrived(string sessionId, int minutesWithin, int minutesBefore, int appsite, ref object outputXml, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetArrived(sessionId, minutesWithin, minutesBefore, appsite, out outputXml, out error, out outcome));
        }

        protected override int EmisSetAppointmentStatus(string sessionId, int slotId, int statusId, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.SetAppointmentStatus(sessionId, slotId, statusId, out error, out outcome));
        }

        protected override int EmisCancelAppointment(string sessionId, int slotId, string patientId, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.CancelAppointment(sessionId, slotId, patientId, out error, out outcome));
        }

        protected override int EmisGetChangedPatients(string sessionId, string time, ref string patients, ref object error, ref object outcome)
        {
            object argpatients;
            // The COM method returns the patients as an object, which is converted to a string for
            // the caller's ref string.
            int result = Conversions.ToInteger(objAPI.GetChangedPatients(sessionId, time, out argpatients, out error, out outcome));
            patients = Conversions.ToString(argpatients);

            return result;
        }

    }
}
