/*
 * Wraps a clinical system API, reached through the Emis* methods, so callers can start a session,
 * log on, book and arrive appointments, list bookable slot types and slots, and map patient XML to
 * domain objects. InitialiseWithId and Logon both store the session id the API writes back in
 * strSessionID. The booking, status and slot calls pass strSessionID as their first argument, so
 * it must be set before they run. Each call checks the method return, where anything but 1 throws,
 * then switches on an outcome code where 1 is success and most other codes raise MISISAPIException
 * with any error text appended. Successful responses arrive as XML strings, are logged when
 * _logger is set, and are loaded into an XmlDocument and read by XPath; two helpers create and
 * remove uniquely named folders under the system temp path.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Xml;

namespace calvovio.library
{
    public abstract partial class EmisBaseApi : cls_EMIS, IClinicalAPI
    {
        /// <summary>
        /// Books the slot whose numeric id is appointmentId for patientId with staffId, and returns
        /// the SlotId text found in the response. appointmentId must convert to an integer, or
        /// Conversions.ToInteger throws before the API is called. EmisBookAppointment fills slot,
        /// error and outcome by reference.
        /// </summary>
        public virtual string book_appointment(string patientId, string staffId, string appointmentId, System.DateTime startDate)
        {
            object error = null;
            object outcome = null;
            object slot = null;
            XmlDocument XML_API;

            // Empty strings are rejected as well as null, and both raise ArgumentNullException.
            if ((string.IsNullOrEmpty(patientId)))
                throw new ArgumentNullException("patientId");
            if ((string.IsNullOrEmpty(staffId)))
                throw new ArgumentNullException("staffId");
            if ((string.IsNullOrEmpty(appointmentId)))
                throw new ArgumentNullException("appointmentId");

            // A method return other than 1 means the call itself failed. The error text, or an
            // empty string when there is none, becomes the exception detail, and outcome is never
            // inspected.
            if (EmisBookAppointment(strSessionID, Conversions.ToInteger(appointmentId), patientId, null, staffId, null, ref slot, ref error, ref outcome) != 1)
                throw new MISISAPIException("API Error - BookAppointment (Method)", Conversions.ToString((Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), RuntimeHelpers.GetObjectValue(error), ""))));

            // Outcome -1 is a technical error, 1 is booked and 2 is access denied; any other code
            // is reported with its value. For example, outcome 2 with error "Slot taken" gives the
            // detail "Access denied Slot taken", and with an empty error just "Access denied".
            switch (Conversions.ToInteger(outcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - BookAppointment (Outcome)", Conversions.ToString(Operators.ConcatenateObject("Technical error", Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));

                case 1:
                    // slot is a string representation of the booked appointment

                    if (_logger != null)
                        _logger.Write(Conversions.ToString(slot), "BookAppointment_out");

                    // The response passes through removeDefaultNamespaceFromXML before loading.
                    // XPath without a namespace manager, as used in
                    // GetAppointmentIdFromBookedResponse, only matches elements that are in no
                    // namespace.
                    slot = removeDefaultNamespaceFromXML(Conversions.ToString(slot));
                    XML_API = new XmlDocument();

                    // Malformed XML is rethrown as MISISAPIException carrying the parser's
                    // message, so callers handle a single exception type.
                    try
                    {
                        XML_API.LoadXml(Conversions.ToString(slot));
                    }
                    catch (Exception exc)
                    {

                        throw new MISISAPIException("API Error - BookAppointment (XML)", "Failed to Load the returned XML: " + exc.Message);

                    }
                    // The value returned is the SlotId read from the response, converted to
                    // string, not the appointmentId that was passed in.
                    return Conversions.ToString(GetAppointmentIdFromBookedResponse(XML_API));

                case 2:
                    throw new MISISAPIException("API Error - BookAppointment (Outcome)", Conversions.ToString(Operators.ConcatenateObject("Access denied", Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));
                default:
                    throw new MISISAPIException("API Error - BookAppointment (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("Unknown outcome code: ", outcome), Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));
            }
        }

        /// <summary>
        /// Reads BookedAppointment/AppointmentInformation/SlotId, starting from the document root,
        /// and returns it through ChkXMLNode. A missing AppointmentInformation node throws; because
        /// the method is virtual, subclasses may read the id from elsewhere.
        /// </summary>
        protected virtual object GetAppointmentIdFromBookedResponse(XmlDocument XML_API)
        {
            // Declared dynamic, so the SelectSingleNode call on it below is bound at run time.
            dynamic tempCDB;


            tempCDB = XML_API.SelectSingleNode("BookedAppointment/AppointmentInformation");

            if (tempCDB == null)
                throw new MISISAPIException("API Error - BookAppointment (XML)", "AppointmentInformation node is missing");

            return ModCALVOVIO.ChkXMLNode(tempCDB.SelectSingleNode("SlotId"));

        }


        /// <summary>
        /// Lists the slot types marked bookable in the appointment configuration. Both date
        /// arguments are DateAndTime.Today, so the configuration is requested for a single day. The
        /// failure handling before parsing matches book_appointment: a method return other than 1,
        /// or an outcome of -1, 2 or an unknown code, throws.
        /// </summary>
        public calvovio.library.domain.appointment_slot_type_list get_appointment_slot_types()
        {
            calvovio.library.domain.appointment_slot_type_list returnVal = new calvovio.library.domain.appointment_slot_type_list();
            object error = null;
            object outcome = null;
            object appointmentConfiguration = null;
            XmlDocument XML_API;
            DateTime dateToToday = DateAndTime.Today;
            DateTime dateFromToday = DateAndTime.Today;

            if (EmisGetAppointmentConfiguration(strSessionID, Conversions.ToString(dateToToday), Conversions.ToString(dateFromToday), ref appointmentConfiguration, ref error, ref outcome) != 1)
                throw new MISISAPIException("API Error - GetAppointmentConfiguration (Method)", Conversions.ToString((Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), RuntimeHelpers.GetObjectValue(error), ""))));

            switch (Conversions.ToInteger(outcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (Outcome)", Conversions.ToString(Operators.ConcatenateObject("Technical error", Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));

                case 1:
                    // appointmentConfiguration is a string representation of configuration
                    if (_logger != null)
                        _logger.Write(Conversions.ToString(appointmentConfiguration), "GetAppointmentConfiguration_out");

                    // Unlike book_appointment, the default namespace is not removed here. The
                    // unprefixed XPath below therefore only matches when the response's elements
                    // are in no namespace.
                    XML_API = new XmlDocument();

                    try
                    {
                        XML_API.LoadXml(Conversions.ToString(appointmentConfiguration));
                    }


                    catch (Exception exc)
                    {
                        throw new MISISAPIException("API Error - GetAppointmentConfiguration (XML)", "Failed to Load the returned XML: " + exc.Message);
                    }
                    // Only case 1 leaves the switch without throwing, so XML_API is always loaded
                    // when the code below runs.
                    break;
                case 2:
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (Outcome)", Conversions.ToString(Operators.ConcatenateObject("Access denied", Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));
                default:
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("Unknown outcome code: ", outcome), Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));


            }

            {
                // AppointmentConfiguration is selected as a child of the document itself, so it
                // has to be the root element.
                XmlNode appointmentConfigurationNode = XML_API.SelectSingleNode("AppointmentConfiguration");
                if (appointmentConfigurationNode == null)
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration (XML)", "AppointmentConfiguration node is missing");

                // A failure on any single slot type, including one thrown by an override of
                // IsBookable, abandons the whole list and is rethrown as a parsing failure.
                try
                {
                    // Each SlotTypeList/SlotType is kept only when IsBookable returns true, with
                    // ID becoming Id and Display becoming Description. If no type is bookable, the
                    // method returns an empty list.
                    foreach (XmlNode oSlotType in appointmentConfigurationNode.SelectNodes("SlotTypeList/SlotType"))
                    {


                        if (Conversions.ToBoolean(IsBookable(oSlotType)))
                        {

                            calvovio.library.domain.appointment_slot_type slotType = new calvovio.library.domain.appointment_slot_type
                            {
                                Id = ModCALVOVIO.ChkXMLNode(oSlotType.SelectSingleNode("ID")),
                                Description = ModCALVOVIO.ChkXMLNode(oSlotType.SelectSingleNode("Display"))
                            };

                            returnVal.Add(slotType);



                        }



                    }
                }
                catch (Exception exc)
                {
                    throw new MISISAPIException("API Error - GetAppointmentConfiguration  (XML)", "Failure whilst parsing the returned XML: " + exc.Message);
                }

            }

            return returnVal;
        }
        /// <summary>
        /// Returns a boxed bool that is true only when the Bookable child's text equals "True"
        /// exactly. The comparison is binary and case-sensitive, so "true" or "TRUE" counts as not
        /// bookable.
        /// </summary>
        protected virtual object IsBookable(XmlNode node)
        {
            return (Operators.CompareString(ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("Bookable")), "True", false) == 0);
        }
        /// <summary>
        /// Sets the appointment's status to arrived, using status code 1, and returns appointmentId
        /// unchanged on success. appointmentId must be non-empty and must convert to an integer.
        /// </summary>
        public string arrive_patient(string patientId, string appointmentId)
        {
            int statusArrived = 1;

            object error = null;
            object outcome = null;
            if ((string.IsNullOrEmpty(appointmentId)))
                throw new ArgumentNullException("appointmentId");
            // If the call throws with "Root element is missing.", the message .NET's XML parser
            // gives for empty input, the same call is made exactly once more. A second failure
            // propagates, and any other exception is rethrown with its stack trace intact by the
            // bare throw.
            try
            {
                EmisSetAppointmentStatus(strSessionID, Conversions.ToInteger(appointmentId), statusArrived, ref error, ref outcome);
            }
            catch (Exception ex)
            {
                if (ex.Message == "Root element is missing.")
                {
                    EmisSetAppointmentStatus(strSessionID, Conversions.ToInteger(appointmentId), statusArrived, ref error, ref outcome);
                }
                else
                {
                    throw;
                }
            }

            // Outcomes 1 and 3 are both accepted as success. -1, 2 and unknown codes throw with
            // the same messages used by the other calls.
            switch (Conversions.ToInteger(outcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - SetAppointmentStatus (Outcome)", Conversions.ToString(Operators.ConcatenateObject("Technical error", Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));
                case 1:
                    break;
                case 2:
                    throw new MISISAPIException("API Error - SetAppointmentStatus (Outcome)", Conversions.ToString(Operators.ConcatenateObject("Access denied", Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));
                case 3:
                    break;
                default:
                    throw new MISISAPIException("API Error - SetAppointmentStatus (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("Unknown outcome code: ", outcome), Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));
            }

            return appointmentId;
        }

        /// <summary>
        /// Has an empty body, so strSessionID and any session held by the API are left as they are.
        /// </summary>
        public void Teardown()
        {
        }


        /// <summary>
        /// Starts a session with the API and returns whether logon happened automatically, together
        /// with the logon id the API reported. parameters must hold host, db and supplier_id, and
        /// lookups in StringDictionary ignore key case. SupplierId is assigned before the API call,
        /// so it keeps the new value even when initialisation then fails.
        /// </summary>
        protected InitialiseResult InitialiseWithId(int emisType, System.Collections.Specialized.StringDictionary parameters)
        {
            // A process whose bitness is not 32 is rejected before any parameter is read.
            if (wiggly.lib.Misc.BitnessOfProcess() != 32)
                throw new MISISAPIException("Must execute within a 32-bit process to use this API");

            // check mandatory parameters
            if (!(parameters.ContainsKey("host")))
            {
                throw new MISISAPIException("Value for host not supplied");
            }
            object host = parameters["host"];

            if (!(parameters.ContainsKey("db")))
            {
                throw new MISISAPIException("Value for db not supplied");
            }
            object database = parameters["db"];

            if (!(parameters.ContainsKey("supplier_id")))
            {
                throw new MISISAPIException("Value for supplier_id not supplied");
            }
            // The Guid constructor throws on text that is not a valid Guid. Hyphenated text with
            // or without braces is accepted, and it is later sent as 36 upper-case hex characters
            // with hyphens, for example "0F8FAD5B-D9CB-4FA4-A56D-2D5C6E6F3A8B".
            SupplierId = new Guid((string)parameters["supplier_id"]);


            object CDBGetString = null;
            object version = null;
            object UCI = null;
            object logonID = null;
            object iError = null;
            object intInitOutcome = null;
            int emisInit;

            try
            {
                // The session id goes through an object local because the API takes it by
                // reference as object. Whatever the API writes back is stored as a string, so
                // later calls use the new session.
                object sessionId = strSessionID;
                emisInit = EmisInitialiseWithId(emisType, Conversions.ToString(host), "", "", Conversions.ToString(database), SupplierId.ToString("D").ToUpper(), ref CDBGetString, ref version, ref UCI, ref logonID, ref iError, ref intInitOutcome, ref sessionId);
                strSessionID = Conversions.ToString(sessionId);
            }
            catch (Exception exc)
            {
                // Exceptions thrown by the call itself are wrapped, so this step only ever
                // surfaces MISISAPIException.
                throw new MISISAPIException(exc);
            }

            if (emisInit != 1)
                throw new MISISAPIException("API Error - InitializeWithID (Method)", Conversions.ToString(iError));

            bool autoLoginSuccessful = false;

            // Outcome 1 is a plain connection; 4 also succeeds but sets the auto-login flag. -1,
            // 2, 3 and unknown codes throw; for example, code 7 with error "x" gives "Unknown
            // outcome code: 7 x".
            switch (Conversions.ToInteger(intInitOutcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - InitializeWithID (Outcome)", Conversions.ToString(iError));

                case 1:
                    break;
                case 2:
                    throw new MISISAPIException("API Error - InitializeWithID (Outcome)", "Unable to connect to server due to absent server or incorrect details");

                case 3:
                    throw new MISISAPIException("API Error - InitializeWithID (Outcome)", "Unmatched Supplier ID");

                case 4:
                    autoLoginSuccessful = true;
                    break;
                default:
                    throw new MISISAPIException("API Error - InitializeWithID (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("Unknown outcome code: ", intInitOutcome), " "), iError)));
            }

            InitialiseResult result = new InitialiseResult();
            result.AutoLoginSuccessful = autoLoginSuccessful;
            // logonID, as written back by the API, is converted to string and returned alongside
            // the flag.
            result.LogonId = Conversions.ToString(logonID);

            return result;
        }

        /// <summary>
        /// Logs on under logonId with the uid and pwd held in parameters, and stores the session id
        /// the API writes back in strSessionID. A missing uid or pwd throws MISISAPILogonException
        /// before any API call is made.
        /// </summary>
        protected void Logon(System.Collections.Specialized.StringDictionary parameters, string logonId)
        {

            object userNode = null;
            object passwordNode = null;


            if ((parameters.ContainsKey("uid")))
            {
                userNode = parameters["uid"];
            }

            if ((parameters.ContainsKey("pwd")))
            {
                passwordNode = parameters["pwd"];
            }



            // Only an absent key leaves these values null; a key that is present with an empty
            // string value passes both checks.
            if ((userNode == null))
            {

                throw new MISISAPILogonException("Value for uid not supplied");
            }
            if ((passwordNode == null))
            {

                throw new MISISAPILogonException("Value for pwd not supplied");
            }
            object error = null;
            object outCome = null;
            object logonReturn;

            try
            {
                object sessionId = strSessionID;
                logonReturn = EmisLogon(logonId, Conversions.ToString(userNode), Conversions.ToString(passwordNode), ref sessionId, ref error, ref outCome);
                strSessionID = Conversions.ToString(sessionId);
            }
            catch (Exception exc)
            {
                // Failures of the call itself are wrapped in MISISAPIException. Failures reported
                // by the API below use MISISAPILogonException instead.
                throw new MISISAPIException(exc);
            }

            // logonReturn is an object, so it is compared with 1 under late-bound VB rules; any
            // other value throws with the error text.
            if ((Operators.ConditionalCompareObjectNotEqual(logonReturn, 1, false)))
            {
                throw new MISISAPILogonException("API Error - Logon (Method)", Conversions.ToString(error));
            }

            // Outcome 1 is success. Codes 2, 3 and 4 each throw a fixed message, and the API's
            // error text is included only for unknown codes.
            switch (Conversions.ToInteger(outCome))
            {
                case 1:
                    //the account is fine.
                    break;
                case 2:
                    throw new MISISAPILogonException("API Error - Logon (Outcome)", "Account has expired");
                case 3:
                    throw new MISISAPILogonException("API Error - Logon (Outcome)", "Logon failed, please check the credentials");

                case 4:
                    throw new MISISAPILogonException("API Error - Logon (Outcome)", "Logon failed - Invalid Log in ID");

                default:
                    throw new MISISAPILogonException("API Error - Logon (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("Unknown outcome code: ", outCome), " "), error)));
            }
        }


        /// <summary>
        /// Fetches the slots of one appointment session and returns the response loaded into an
        /// XmlDocument, with namespaces left in place. appointmentSessionID must convert to an
        /// integer; a method return other than 1, or an outcome of -1, 2 or an unknown code,
        /// throws.
        /// </summary>
        private XmlDocument GetSlotsForSession(string appointmentSessionID)
        {

            object error = null;
            object outcome = null;
            object slotsForSession = null;
            XmlDocument XML_API;

            if (EmisGetSlotsForSession(strSessionID, Conversions.ToInteger(appointmentSessionID), ref slotsForSession, ref error, ref outcome) != 1)
                throw new MISISAPIException("API Error - GetSlotsForSession (Method)", Conversions.ToString((Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), RuntimeHelpers.GetObjectValue(error), ""))));

            switch (Conversions.ToInteger(outcome))
            {
                case -1:
                    throw new MISISAPIException("API Error - GetSlotsForSession (Outcome)", Conversions.ToString(Operators.ConcatenateObject("Technical error", Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));

                case 1:
                    // slotsForSession is a string representation of the slots


                    if (_logger != null)
                        _logger.Write(Conversions.ToString(slotsForSession), "GetSlotsForSession_out");

                    XML_API = new XmlDocument();

                    try
                    {
                        XML_API.LoadXml(Conversions.ToString(slotsForSession));
                    }
                    catch (Exception exc)
                    {
                        throw new MISISAPIException("API Error - GetSlotsForSession (XML)", "Failed to Load the returned XML: " + exc.Message);
                    }


                    // This is the only path out of the switch that does not throw, so XML_API is
                    // assigned whenever the return below is reached.
                    break;

                case 2:
                    throw new MISISAPIException("API Error - GetSlotsForSession (Outcome)", Conversions.ToString(Operators.ConcatenateObject("Access denied", Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));

                default:
                    throw new MISISAPIException("API Error - GetSlotsForSession (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("Unknown outcome code: ", outcome), Interaction.IIf((Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0), Operators.ConcatenateObject(" ", error), ""))));

            }
            return XML_API;
        }

        /// <summary>
        /// Builds the domain slot list for one session by fetching its XML and turning each
        /// SlotList/Slot into an appointment_slot through initialiseAppointmentFromSlotXML, which
        /// also receives the session node. A missing SlotList root throws, and an empty one yields
        /// an empty list.
        /// </summary>
        private calvovio.library.domain.appointment_slot_list GetSlotsForSession(string appointmentSessionID, XmlNode oAppointmentSession)
        {
            calvovio.library.domain.appointment_slot_list returnVal = new calvovio.library.domain.appointment_slot_list();
            XmlDocument XML_API = GetSlotsForSession(appointmentSessionID);

            if (XML_API.SelectSingleNode("SlotList") == null)
                throw new MISISAPIException("API Error - GetSlotsForSession (XML)", "SlotList node is missing");

            // An exception on any single slot discards the whole list and is rethrown as a parsing
            // failure carrying the original message.
            try
            {
                foreach (XmlNode oSlot in XML_API.SelectNodes("SlotList/Slot"))
                {
                    calvovio.library.domain.appointment_slot appointment = initialiseAppointmentFromSlotXML(oSlot, oAppointmentSession);

                    returnVal.Add(appointment);
                }
            }
            catch (Exception exc)
            {
                throw new MISISAPIException("API Error - GetSlotsForSession (XML)", "Failure whilst parsing the returned XML: " + exc.Message);
            }
            return returnVal;
        }
        /// <summary>
        /// Maps a Registration or Patient element to a patient, taking its id, title, names, sex,
        /// dates, NHS number and a home address from the element's children. A null node throws
        /// ArgumentNullException, and any other element name throws ArgumentException; the name
        /// check is case-sensitive.
        /// </summary>
        protected virtual calvovio.library.domain.patient NewPatientObject(System.Xml.XmlNode patientNode)
        {

            string forename = null;
            string middlenames = null;
            calvovio.library.domain.patient returnVal = new calvovio.library.domain.patient();
            calvovio.library.domain.address homeAddress = new calvovio.library.domain.address();

            if ((patientNode == null))
            {
                throw new ArgumentNullException("patientNode");
            }

            dynamic tempCDBName;
            tempCDBName = patientNode.Name;

            if (Operators.CompareString(tempCDBName, "Registration", false) != 0 && Operators.CompareString(tempCDBName, "Patient", false) != 0)
            {
                throw new ArgumentException("<Registration> or <Patient> element expected", "patientNode");
            }


            returnVal = new calvovio.library.domain.patient
            {
                ID = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("DBID")),
                Title = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Title")),
                Initials = ModCALVOVIO.GetInitials(ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("FirstNames")), "")
            };


            // FirstNames is split at its first space, with the text before it as the forename and
            // the rest as the middle names. For "Anne Marie Louise" the space is at position 5, so
            // the forename is Left 4 = "Anne" and the middle names are Right 17-5 = 12 = "Marie
            // Louise". With no space, the whole text is the forename and the middle names are
            // empty.
            forename = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("FirstNames"));
            middlenames = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("FirstNames"));

            if (Strings.InStr(1, forename, " ") > 0)
            {
                forename = Strings.Left(forename, Strings.InStr(1, forename, " ") - 1);
            }

            if (Strings.InStr(1, middlenames, " ") > 0)
            {
                middlenames = Strings.Right(middlenames, Strings.Len(middlenames) - Strings.InStr(1, middlenames, " "));
            }
            else
            {
                middlenames = "";
            }

            returnVal.Forename = forename;
            returnVal.Middlenames = middlenames;
            returnVal.Surname = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("FamilyName"));
            returnVal.Alias = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("CallingName"));

            // Sex text passes through unchanged, except that "Indeterminate" is shortened to "I".
            string tempCDBSex = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Sex"));

            if (Operators.CompareString(tempCDBSex, "Indeterminate", false) == 0)
            {
                tempCDBSex = "I";
            }
            returnVal.Sex = tempCDBSex;

            //Put the DOD and DOB in
            returnVal.DOB = cls_EMIS.APIXMLElementToDate(patientNode.SelectSingleNode("DateOfBirth"));
            // An empty DateOfDeath text leaves DOD null; only non-empty text is converted to a
            // date.
            if (Operators.CompareString(ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("DateOfDeath")), "", false) == 0)
            {
                returnVal.DOD = null;
            }
            else
            {
                returnVal.DOD = cls_EMIS.APIXMLElementToDate(patientNode.SelectSingleNode("DateOfDeath"));
            }
            //Find the NHS number and write
            returnVal.NHS = GetNhsNumber(patientNode);

            //patient may have an address


            homeAddress = new calvovio.library.domain.address
            {
                Id = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Address/RefID")),
                Title = "home",
                Address1 = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Address/HouseNameFlat")),
                Address2 = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Address/Street")),
                Address3 = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Address/Village")),
                Address4 = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Address/Town")),
                Address5 = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Address/County")),
                PostCode = ModCALVOVIO.ChkXMLNode(patientNode.SelectSingleNode("Address/PostCode")),
                Country = string.Empty,
                Position = string.Empty
            };

            // One address titled "home" is added on every call, even when the node has no Address
            // child. Its fields then hold whatever ChkXMLNode returns for missing nodes, and
            // Country and Position are always empty.
            returnVal.Addresses.Add(homeAddress);
            return returnVal;
        }

        /// <summary>
        /// Creates and returns a new folder under a CALVOVIO.library directory in the system temp
        /// path, named from the current local time. The format yyyyMMddHHmmssFFFF appends up to
        /// four fractional-second digits and drops trailing zeros.
        /// </summary>
        private string TempFolderPath()
        {
            DateTime now = DateTime.Now;
            TimeSpan offset = TimeSpan.FromMilliseconds(1);
            string path;

            while (true)
            {
                path = Path.Combine(Path.GetTempPath(), "CALVOVIO.library");
                path = Path.Combine(path, now.ToString("yyyyMMddHHmmssFFFF"));

                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                    return path;

                }

                // When the name is taken, the time is moved on by one millisecond and the name
                // built again, so the loop ends at the first unused name. For example, a clash at
                // 10:15:30.1230, named "...101530123", retries with .1240, named "...101530124".
                now = now.Add(offset);
            }
        }
        /// <summary>
        /// Path.GetDirectoryName drops the last segment of path, so the directory containing path
        /// is deleted recursively rather than path itself; for .../A/B, all of .../A and its
        /// contents are removed.
        /// </summary>
        private void TidyUpTempFolder(string path)
        {
            path = Path.GetDirectoryName(path);
            Directory.Delete(path, true);
        }
    }
}
