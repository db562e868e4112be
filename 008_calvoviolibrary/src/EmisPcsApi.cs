/*
 * Connects the library to a clinical system through a COM PatientAccess object and fills in the
 * system-specific hooks of EmisBaseApi. Setup creates the COM object, registers a password-hashing
 * type for COM clients, then initialises, and logs on explicitly if automatic login fails. The
 * Emis* methods forward each call to the COM method of the same name, handing back its out values
 * through ref parameters and its status as an int. Smaller overrides supply fixed values or read
 * fields from returned XML, such as patient numbers, bookable flags and booked slot IDs.
 * patient_setcurrent instead drives the PCS window with keystrokes.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Collections.Specialized;
using calvovio.library.My;
using calvovio.library.domain;

namespace calvovio.library
{
    /// <summary>
    /// The COM object is this class's only state, and every Emis* override dereferences it, so
    /// Setup must run before any of them.
    /// </summary>
    public class EmisPcsApi : EmisBaseApi
    {

        /// <summary>
        /// Assigned in Setup and null until then, so an Emis* call made earlier fails with a null
        /// reference.
        /// </summary>
        private EM_PACC.PatientAccess_20100519 objAPI;

        public EmisPcsApi() : base()

        {
        }

        public override void Setup(XMLLogFile logger, StringDictionary parameters, IClinicalAPI.Options options)
        {
            // Checked before anything else, so logger and options stay untouched when parameters
            // is null.
            if (parameters == null) {
                throw new ArgumentNullException ("parameters");
            }

            // These are stored in base-class fields before the COM object is made, so they are set
            // even if activation then fails.
            _logger = logger;
            _options = options;

            // Any failure to create the COM object, such as an unregistered class, is wrapped in
            // MISISAPIException.
            try {
                this.objAPI = (EM_PACC.PatientAccess_20100519)Activator.CreateInstance(
                    ComClass.FromClsid(new Guid("C005A110-81AE-4989-8167-AF71508BDCC6"))
                    );
            }
            catch (Exception ex) {
                // Records the error in the Visual Basic runtime's Err state, then rethrows it
                // wrapped; the new exception takes the COM error's message.
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                throw new MISISAPIException(e);
            }

            // Exposes Hashing.PasswordHashing to COM clients under this class identifier, after
            // the COM object exists and before initialisation.
            Guid gh = new Guid("375E28CF-8AA6-4E7A-897D-217EB89256BD");
            dSPACE.Runtime.InteropServices.RegistrationServices rs;
            rs = new dSPACE.Runtime.InteropServices.RegistrationServices();
            rs.RegisterTypeForComClients(typeof(Hashing.PasswordHashing), ref gh);

            InitialiseResult info;
            // Application type 1 and the caller's parameters go to the base initialisation. Its
            // result says whether the system logged in by itself and gives the logon ID to use if
            // not.
            info = InitialiseWithId(1, parameters);

            // An explicit Logon, with the same parameters, happens only when automatic login did
            // not succeed.
            if (!info.AutoLoginSuccessful) {
                Logon (parameters, info.LogonId);
            }
        }

        protected override object AddEventType(ref XmlWriter writer)
        {
            // Writes a fixed EventType element into the caller's writer; there is no value to
            // return, so the method always returns null.
            writer.WriteElementString ("EventType", "5");
            return null;
        }

        /// <summary>
        /// Reads both identifier children of the patient node and returns one of them.
        /// </summary>
        protected override string GetNhsNumber(XmlNode patientNode)
        {
            string nhsNumber;
            nhsNumber = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("NhsNumber"));
            string chiNumber;
            chiNumber = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("CHINumber"));

            string result;
            // The CHI number wins whenever it has text: CHINumber "123" with NhsNumber "456"
            // yields "123", while an empty CHINumber yields "456".
            if (string.IsNullOrEmpty(chiNumber))
                result = nhsNumber;
            else
                result = chiNumber;

            return result;
        }

        protected override object IsBookable(XmlNode node)
        {
            // The comparison is exact and case-sensitive, so only "Y" gives true and "y" or "Yes"
            // give false; the bool is returned boxed.
            return ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("Bookable")) == "Y";
        }

        protected override object GetAppointmentIdFromBookedResponse(XmlDocument XML_API)
        {
            XmlNode node;
            // On an XmlDocument this relative path matches only a root element named Slot, not one
            // nested deeper.
            node = XML_API.SelectSingleNode("Slot");
            if (node == null) {
                // A response without that root element is treated as an error rather than as an
                // empty ID.
                throw new MISISAPIException("API Error - BookAppointment (XML)", "Slot node is missing");
            }
            else {
                // The appointment ID is the text of Slot's DBID child, as read by ChkXMLNode.
                return ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("DBID"));
            }
        }

        protected override string GetDescriptionText(string heading)
        {
            // The heading is ignored, so every entry gets the same description.
            return "eConsultation";
        }

        protected override coded_data GetSystolicCode ()
        {
            // A new instance is built on each call, so a caller may change it without affecting
            // later calls.
            return new coded_data() {
                CodeScheme = "Read V2",
                CodeValue = "2469.",
                CodeTerm = "Systolic blood pressure"
            };
        }

        protected override coded_data GetDiastolicCode ()
        {
            // Built fresh on each call, like the systolic code.
            return new coded_data() {
                CodeScheme = "Read V2",
                CodeValue = "246A.",
                CodeTerm = "Diastolic blood pressure"
            };
        }

        protected override object ParsePatientSearchResult(XmlNode patientNode)
        {
            // Only the parsed patient's ID is used: the search result is replaced by a full
            // demographic lookup for that ID.
            patient pat = NewPatientObject (patientNode);

            return patient_demographic(pat.ID, false);
        }

        /// <summary>
        /// Maps an entry's code scheme to the name the COM API expects, throwing for any scheme it
        /// cannot map.
        /// </summary>
        protected override string GetCodeScheme(coded_data entry)
        {
            string result;

            // A null scheme is treated the same as an empty one.
            switch (entry.CodeScheme ?? string.Empty) {
                case "Read V2":
                    result = "READ2";
                    break;
                // With no scheme, a code of five characters or fewer, such as "2469.", is taken as
                // READ2, while a six-character code such as "ABCDEF" throws.
                case "":
                    {
                        if (entry.CodeValue.Length <= 5)
                            result = "READ2";
                        else
                            throw new CALVOVIOException("unknown code scheme " + entry.CodeScheme);
                        break;
                    }
                // Any other named scheme is rejected, and the message shows that scheme.
                default:
                    throw new CALVOVIOException("unknown code scheme " + entry.CodeScheme);
            }

            return result;
        }

        public override bool is_active()
        {
            ActivationChecker objChecker;
            // A new checker is made on each call, so nothing is cached between checks.
            objChecker = new ActivationChecker();
            return objChecker.IsEmisPcsActive();
        }

        public override void patient_setcurrent(string id)
        {
            string Title;
            Title = "PCS";
            // The window must come to the front first, because SendKeys types into whichever
            // window has focus.
            Interaction.AppActivate(ModCALVOVIO.FindWindow_Title(ref Title));
            // F5 is sent before the ID. With true, each SendKeys call waits until its keys are
            // processed.
            MyProject.Computer.Keyboard.SendKeys("{F5}", true);
            // SendKeys treats braces as key-name delimiters and tilde as Enter, so these
            // characters are removed from the ID: "{1234}~" becomes "1234". Count -1 removes every
            // occurrence.
            id = Strings.Replace(id, "{", "", 1, -1, CompareMethod.Binary);
            id = Strings.Replace(id, "}", "", 1, -1, CompareMethod.Binary);
            id = Strings.Replace(id, "~", "", 1, -1, CompareMethod.Binary);
            MyProject.Computer.Keyboard.SendKeys(id, true);
            // Enter submits the typed ID.
            MyProject.Computer.Keyboard.SendKeys("{ENTER}", true);
        }

        /// <summary>
        /// Each Emis* wrapper calls the same-named method on objAPI and passes the base class's ref
        /// slots as out arguments, so the COM values land in them. The returned status is converted
        /// to int with Conversions.ToInteger.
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
            return Conversions.ToInteger(objAPI.FileRecord(sessionId, accessPassword, patientId, fileXml,attachmentPath,out error, out outcome));
        }

        protected override int EmisGetBase64AttachmentData(string sessionId, int patientId, string documentId, ref object xmlAttachment, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetBase64AttachmentData(sessionId, patientId, documentId, out xmlAttachment, out error, out outcome));
        }

        protected override int EmisGetAttachments(string sessionId, int patientId, ref object medicalRecordXml, ref object error, ref object outcome)
        {
            // Unlike the other wrappers, this one passes these three by ref, so the caller's
            // current values go into the COM call as well as coming back.
            return Conversions.ToInteger(objAPI.GetAttachments(sessionId, patientId ,ref medicalRecordXml, ref error, ref outcome));
        }

        protected override int EmisGetCodedRecord(string sessionId, int patientId, ref object medicalRecordXml, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetCodedRecord(sessionId, patientId, out medicalRecordXml,out error, out outcome));
        }
        protected override int EmisGetPatientDemographics(string sessionId, int patientId, ref object outputXml, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetPatientDemographics(sessionId, patientId, out outputXml, out error, out outcome));
        }
        protected override int EmisGetCurrentPatientID(string sessionId, ref int patientId, ref object error, ref object outcome)
        {
            return Conversions.ToInteger(objAPI.GetCurrentPatientID(sessionId, out patientId, out error, out outcome));
        }
        /// <summary>
        /// SwapPatient is called late-bound by name, so the member is found at run time rather than
        /// through the interop type.
        /// </summary>
        protected override int EmisSwapPatient(string sessionId, int patientId, ref object error, ref object outcome)
        {
            object[] tParentArguments0;
            tParentArguments0 = (new object[] {
                sessionId,
                patientId,
                error,
                outcome
            });
            bool[] tCopyBack;
            // All four arguments are offered for copy-back. The late binder clears the flag of any
            // argument that does not match a by-ref parameter.
            tCopyBack = (new bool[] {
                true,
                true,
                true,
                true
            });
            object testResult = NewLateBinding.LateGet(objAPI, null, "SwapPatient", tParentArguments0, null, null, tCopyBack);

            // Only arguments whose flags are still set after the call are copied back, the first
            // two converted to their declared types. Only error and outcome reach the caller,
            // because only they are ref here.
            if (tCopyBack[0])
                sessionId = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(tParentArguments0[0]), typeof(string));
            if (tCopyBack[1])
                patientId = (int)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(tParentArguments0[1]), typeof(int));
            if (tCopyBack[2])
                error = RuntimeHelpers.GetObjectValue(tParentArguments0[2]);
            if (tCopyBack[3])
                outcome = RuntimeHelpers.GetObjectValue(tParentArguments0[3]);

            // The late-bound result is an object, converted to the int status like the other
            // wrappers' results.
            return Conversions.ToInteger(testResult);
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
            // The string is boxed into an object local because the COM method's out parameter is
            // object; after the call the value is converted back to string.
            var obj = (object)patients;
            var result = objAPI.GetChangedPatients(sessionId, time, out obj, out error, out outcome);

            patients = Conversions.ToString(obj);
            return Conversions.ToInteger(result);
        }
    }
}
