/*
 * Patient-level calls on the clinical API: fetching one attachment's bytes, listing a patient's
 * attachments since a date, reading demographics with optional consent, reading or switching the
 * patient open in the desktop application, and searching for patients. Each reader follows the
 * same path: call a wrapper with the shared strSessionID, treat a return other than 1 as a method
 * failure, accept outcome 1 and turn 2, 3 or any other code into a MISISAPIException, log the raw
 * XML when _logger is set, strip the default namespace, then load an XmlDocument and read nodes by
 * XPath. Parse and load failures are always rethrown wrapped, so callers catch one exception type.
 */
extern alias ns1;
using ns1::Em_Pacc_WEB;
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.Generic;
using wiggly.lib;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using Microsoft.VisualBasic;
using calvovio.library.domain;
using System.Security.Policy;

namespace calvovio.library
{
    abstract public partial class EmisBaseApi : cls_EMIS, IClinicalAPI
    {
        /// <summary>
        /// Returns the file name and decoded bytes of one attachment. Both arguments must be
        /// non-empty, and id must convert through Conversions.ToInteger, which throws before any
        /// API call when it is not numeric.
        /// </summary>
        public calvovio.library.domain.patient_attachment_data patient_attachment(string id, string attachment_id)
        {
            if (string.IsNullOrEmpty(id))
            {
                throw new ArgumentNullException("id");
            }
            if (string.IsNullOrEmpty(attachment_id))
            {
                throw new ArgumentNullException("attachment_id");
            }

            calvovio.library.domain.patient_attachment_data attachment_data;
            // The wrapper fills these by reference: xmlAnswer with the response text, error with
            // message text and outcome with a status code.
            object error = null;
            object outcome = null;
            object xmlAnswer = null;
            // A return other than 1 means the call itself failed; the error text, or an empty
            // string when error has zero length, becomes the exception detail.
            if (EmisGetBase64AttachmentData(strSessionID, Conversions.ToInteger(id), attachment_id, ref xmlAnswer, ref error, ref outcome) != 1)
            {
                throw new MISISAPIException("API Error - GetBase64AttachmentData (Method)", Conversions.ToString(Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, RuntimeHelpers.GetObjectValue(error), "")));
            }
            // Here the response is logged before the outcome check, so denied or unknown outcomes
            // still leave the raw answer in the log.
            if (this._logger != null)
            {
                this._logger.Write(Conversions.ToString(xmlAnswer), "GetBase64AttachmentData_out");
            }
            // Only outcome 1 continues; 2 becomes "Access denied", 3 "Patient not found", and any
            // other code an "Unknown outcome code" message with the error text appended after a
            // space when present.
            object obj1 = outcome;
            if (!Operators.ConditionalCompareObjectEqual(obj1, (object)1, false))
            {
                if (!Operators.ConditionalCompareObjectEqual(obj1, (object)2, false))
                {
                    if (!Operators.ConditionalCompareObjectEqual(obj1, (object)3, false))
                    {
                        throw new MISISAPIException("API Error - GetBase64AttachmentData (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject((object)"Unknown outcome code: ", outcome), Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, Operators.ConcatenateObject((object)" ", error), (object)""))));
                    }
                    throw new MISISAPIException("API Error - GetBase64AttachmentData (Outcome)", "Patient not found");
                }
                throw new MISISAPIException("API Error - GetBase64AttachmentData (Outcome)", "Access denied");
            }

            // Remove the default namespace attribute from the XML answer so the XPath queries below match
            xmlAnswer = removeDefaultNamespaceFromXML(Conversions.ToString(xmlAnswer));

            // Load failures are rethrown with the parser's message so callers see the same
            // exception type as for API errors.
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(Conversions.ToString(xmlAnswer));
            }
            catch (Exception ex)
            {
                // Records the exception in the Visual Basic runtime's error state before wrapping
                // it, as every catch block in this class does.
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                throw new MISISAPIException("API Error - GetBase64AttachmentData (XML)", "Failed to Load the returned XML: " + e.Message);
            }
            try
            {
                // The answer must have a root element named root; if it is missing, node is null
                // and the next member access throws, which the catch reports as a parsing failure.
                XmlNode node = doc.SelectSingleNode("root");
                // Path.GetFileName keeps only the last path segment, e.g. "a\b\scan.pdf" becomes
                // "scan.pdf"; Path is left empty, and filedata is Base64-decoded, so malformed
                // Base64 throws FormatException into the catch.
                attachment_data = new calvovio.library.domain.patient_attachment_data
                {
                    Name = Path.GetFileName(ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("filename"))),
                    Path = "",
                    Data = Convert.FromBase64String(ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("filedata")))
                };
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                Exception e = ex2;
                throw new MISISAPIException("API Error - GetBase64AttachmentData (XML)", "Failure whilst parsing the returned XML: " + e.Message);
            }
            return attachment_data;
        }


        /// <summary>
        /// Fetches the raw Attachment nodes for one patient. Unlike patient_attachment, the
        /// response is logged only after outcome 1 has been confirmed.
        /// </summary>
        private XmlNodeList GetPatientAttachmentsFromAPI(string patientId)
        {
            object error = null;
            object outcome = null;
            object xmlAnswer = null;
            if (EmisGetAttachments(strSessionID, Conversions.ToInteger(patientId), ref xmlAnswer, ref error, ref outcome) != 1)
            {
                throw new MISISAPIException("API Error - GetAttachments (Method)", Conversions.ToString(Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, RuntimeHelpers.GetObjectValue(error), "")));
            }
            object obj1 = outcome;
            if (!Operators.ConditionalCompareObjectEqual(obj1, (object)1, false))
            {
                if (!Operators.ConditionalCompareObjectEqual(obj1, (object)2, false))
                {
                    if (!Operators.ConditionalCompareObjectEqual(obj1, (object)3, false))
                    {
                        throw new MISISAPIException("API Error - GetAttachments (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject((object)"Unknown outcome code: ", outcome), Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, Operators.ConcatenateObject((object)" ", error), (object)""))));
                    }
                    throw new MISISAPIException("API Error - GetAttachments (Outcome)", "Patient not found");
                }
                throw new MISISAPIException("API Error - GetAttachments (Outcome)", "Access denied");
            }
            if (this._logger != null)
            {
                this._logger.Write(Conversions.ToString(xmlAnswer), "GetAttachments_out");
            }

            // Remove the default namespace attribute from the XML answer so the XPath queries below match
            xmlAnswer = removeDefaultNamespaceFromXML(Conversions.ToString(xmlAnswer));

            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(Conversions.ToString(xmlAnswer));
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                throw new MISISAPIException("API Error - GetAttachments (XML)", "Failed to Load the returned XML: " + e.Message);
            }
            // The descendant axis picks up Attachment elements at any depth; when there are none
            // the loop in patient_attachments simply adds nothing.
            return doc.SelectNodes("//Attachment");
        }

        /// <summary>
        /// Builds the download list from GetPatientAttachmentsFromAPI, keeping only attachments
        /// assigned on or after filterStart; API and outcome errors come from the helper before the
        /// parsing try block.
        /// </summary>
        public calvovio.library.domain.patient_attachment_download_list patient_attachments(string id, DateTime filterStart)
        {
            if (string.IsNullOrEmpty(id))
            {
                throw new ArgumentNullException("id");
            }

            calvovio.library.domain.patient_attachment_download_list results = new calvovio.library.domain.patient_attachment_download_list();
            XmlNodeList attachments = GetPatientAttachmentsFromAPI(id);

            // Any exception inside the loop aborts the whole list rather than skipping the one bad
            // attachment.
            try
            {
                foreach (XmlNode xmlNode in attachments)
                {
                    // When the converted AssignedDate has no value, reading .Value throws and the
                    // catch reports a parsing failure.
                    DateTime dateAttached = APIXMLElementToDate(xmlNode.SelectSingleNode("AssignedDate")).Value;
                    // The test is inclusive: with filterStart at midnight on some day, an
                    // attachment assigned exactly at midnight is kept and one a second earlier is
                    // dropped; DateTime.MinValue keeps every attachment.
                    if (DateTime.Compare(dateAttached, filterStart) >= 0)
                    {
                        // FileSize is left empty, and Comments always contains the " - "
                        // separator, even when DisplayTerm or DescriptiveText is empty.
                        var attachmentFromAPI = new  calvovio.library.domain.patient_attachment_download
                        {
                            Id = ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("DDSIdentifier")),
                            DateAttached = dateAttached,
                            StaffId = ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("OriginalAuthor/User/RefID")),
                            StaffGUID = ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("OriginalAuthor/User/GUID")),
                            FileName = ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("Title")),
                            FileSize = "",
                            Comments = ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("DisplayTerm")) + " - " + ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("DescriptiveText"))
                        };

                        // Each attachment gets one coding entry from TermID: the scheme text is
                        // mapped by CodingScheme, and that mapped scheme is passed to GetCode with
                        // the raw value, so the code is read in that scheme.
                        ModCALVOVIO.defCode code_record = default(ModCALVOVIO.defCode);
                        code_record.Scheme = CodingScheme(ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("TermID/Scheme")));
                        code_record.Code = ModCALVOVIO.GetCode(ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("TermID/Value")), CodingScheme(ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("TermID/Scheme"))));
                        code_record.Term = ModCALVOVIO.CleanText(ModCALVOVIO.ChkXMLNode(xmlNode.SelectSingleNode("TermID/Term")));

                        attachmentFromAPI.Coding.Add(new coded_data(code_record));
                        results.Add(attachmentFromAPI);
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception second_exception = ex;
                throw new MISISAPIException("API Error - GetAttachments (XML)", "Failure whilst parsing the returned XML: " + second_exception.Message);
            }

            return results;
        }

        /// <summary>
        /// Reads one patient's registration record and contact details. There is no empty-id guard
        /// here, unlike the attachment calls. getConsent adds a second round trip through
        /// get_patient_consent, made only after parsing succeeds.
        /// </summary>
        public calvovio.library.domain.patient patient_demographic(string id, bool getConsent = false)
        {
            object error = null;
            object outcome = null;
            object xmlAnswer = null;
            if (EmisGetPatientDemographics(strSessionID, Conversions.ToInteger(id), ref xmlAnswer, ref error, ref outcome) != 1)
            {
                throw new MISISAPIException("API Error - GetPatientDemographics (Method)", Conversions.ToString(Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, RuntimeHelpers.GetObjectValue(error), "")));
            }
            object obj1 = outcome;
            if (!Operators.ConditionalCompareObjectEqual(obj1, (object)1, false))
            {
                if (!Operators.ConditionalCompareObjectEqual(obj1, (object)2, false))
                {
                    if (!Operators.ConditionalCompareObjectEqual(obj1, (object)3, false))
                    {
                        throw new MISISAPIException("API Error - GetPatientDemographics (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject((object)"Unknown outcome code: ", outcome), Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, Operators.ConcatenateObject((object)" ", error), (object)""))));
                    }
                    throw new MISISAPIException("API Error - GetPatientDemographics (Outcome)", "Patient not found");
                }
                // Access denied here also appends the error text, unlike the attachment calls.
                throw new MISISAPIException("API Error - GetPatientDemographics (Outcome)", Conversions.ToString(Operators.ConcatenateObject((object)"Access denied", Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, Operators.ConcatenateObject((object)" ", error), (object)""))));
            }
            if (_logger != null)
            {
                _logger.Write(Conversions.ToString(xmlAnswer), "GetPatientDemographics_out");
            }

            // Remove the default namespace attribute from the XML answer so the XPath queries below match
            xmlAnswer = removeDefaultNamespaceFromXML(Conversions.ToString(xmlAnswer));

            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(Conversions.ToString(xmlAnswer));
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                throw new MISISAPIException("API Error - GetPatientDemographics (XML)", "Failed to Load the returned XML: " + e.Message);
            }
            calvovio.library.domain.patient patient;
            try
            {
                // NewPatientObject builds the base patient from the Registration node and the
                // steps below add the rest. If Registration is missing, node.SelectSingleNode
                // throws into the catch.
                XmlNode node = doc.SelectSingleNode("MedicalRecord/Registration");
                patient = NewPatientObject(node);
                patient.GUID = ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("GUID"));

                // Ethnicity comes from a custom registration field named Ethnicity and is set only
                // when the lookup yields a non-empty code, always paired with the id "1".
                ModCALVOVIO.defCode ethnicity = ModCALVOVIO.GetEthnicityFromText(GetCustomEMISReg(node.SelectSingleNode("CustomRegistrationFields"), "Ethnicity"));
                if (Operators.CompareString(ethnicity.Code, "", false) != 0)
                {
                    patient.Ethnicity = new coded_data_and_id_pair("1", new coded_data(ethnicity));
                }

                XmlNode node2 = doc.SelectSingleNode("MedicalRecord/RegistrationStatus");
                // Current is true only when the status code wrapped in pipes occurs in
                // PatientCurrent: a code X counts only if PatientCurrent contains "|X|", so a
                // short code cannot match inside a longer one. A missing CurrentStatus here throws
                // and fails the whole read.
                patient.Current = Strings.InStr(1, PatientCurrent, "|" + node2.SelectSingleNode("CurrentStatus/Code/Value").InnerText + "|", CompareMethod.Binary) != 0;

                // Item(0) is the first Registration element, the same one node already holds; the
                // GP references are read from it.
                node2 = doc.SelectNodes("MedicalRecord/Registration").Item(0);
                patient.RegisteredWithGPId = ModCALVOVIO.ChkXMLNode(node2.SelectSingleNode("RegisteredGpID/RefID"));
                patient.RegisteredWithGPGUID = ModCALVOVIO.ChkXMLNode(node2.SelectSingleNode("RegisteredGpID/GUID"));
                patient.UsualGPId = ModCALVOVIO.ChkXMLNode(node2.SelectSingleNode("UsualGpID/RefID"));
                patient.UsualGPGUID = ModCALVOVIO.ChkXMLNode(node2.SelectSingleNode("UsualGpID/GUID"));

                // Addresses[0] must exist after NewPatientObject or the index throws; the home
                // number is attached to this address and reuses its Id.
                address address = patient.Addresses[0];

                //home landline
                string text3 = ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("HomeTelephone"));
                if (!String.IsNullOrEmpty(text3))
                {
                    ModCALVOVIO.defTelephone defTelephone = ModCALVOVIO.GetTelephoneParts(text3);

                    telephoneContact homeContact = new telephoneContact(defTelephone)
                    {
                        Id = address.Id,
                        Title = "Home",
                    };

                    address.Contacts.Add(homeContact);
                }

                //mobile phone
                string text2 = ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("Mobile"));
                // CompareString treats null as equal to "", so a missing or empty mobile is
                // skipped. Unlike the home number, it goes on the patient with a fixed Id of "2".
                if (Operators.CompareString(text2, "", false) != 0)
                {
                    ModCALVOVIO.defTelephone defTelephone = ModCALVOVIO.GetTelephoneParts(text2);

                    telephoneContact mobileContact = new telephoneContact(defTelephone)
                    {
                        Id = "2",
                        Title = "Mobile",
                    };
                    patient.Contacts.Add(mobileContact);
                }

                string email = ModCALVOVIO.ChkXMLNode(node.SelectSingleNode("Email"));

                // An email, when present, is added to the patient's contacts with the title
                // "Primary".
                if (Operators.CompareString(email, "", false) != 0)
                {
                    emailContact emailContact = new emailContact
                    {
                        Title = "Primary",
                        Address = email,
                    };
                    patient.Contacts.Add(emailContact);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception second_exception = ex;
                throw new MISISAPIException("API Error - GetPatientDemographics (XML)", "Failure whilst parsing the returned XML: " + second_exception.Message);
                
            }

            // Consent errors are not wrapped by the parsing catch above and reach the caller as
            // get_patient_consent raises them.
            if (getConsent)
            {
                patient.Consent = get_patient_consent(id);
            }

            return patient;
        }

        /// <summary>
        /// Returns the id of the patient currently open, as text. A wrapper return other than 1
        /// yields "-1" instead of throwing, so callers must check for that value. An exception from
        /// the call itself is wrapped, outcome 2 and unknown codes throw MISISAPIException, and
        /// outcome 3 throws MISISAPIPatientNotSelectedException, which callers can catch
        /// separately.
        /// </summary>
        public string patient_getcurrent()
        {
            if (!is_active())
            {
                throw new MISISAPIException("Cannot find a running instance of EMIS Web");
            }

            string cNHSNO;

            object error = null;
            object outcome = null;
            // The wrapper fills this integer by reference; whatever the names suggest, the
            // returned string is this id converted to text.
            int strPatientID = 0;
            int callResult;

            try //EmisGetCurrentPatientID
            {
                callResult = EmisGetCurrentPatientID(strSessionID, ref strPatientID, ref error, ref outcome);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exception3 = ex;
                throw new MISISAPIException("API Error - GetCurrentPatientID (Exception): ", exception3);
            }

            if (callResult != 1)
            {
                return "-1";
            }

            object obj1 = outcome;

            if (Operators.ConditionalCompareObjectEqual(obj1, (object)1, false))
            {
                cNHSNO = Conversions.ToString(strPatientID);
            }
            else
            {
                if (Operators.ConditionalCompareObjectEqual(obj1, (object)2, false))
                {
                    // In this method the error text is appended in square brackets, e.g. "
                    // [text]", and only when it is non-empty.
                    throw new MISISAPIException(Conversions.ToString(Operators.ConcatenateObject((object)"API Error - GetCurrentPatientID (Outcome): Unable to create object", Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, Operators.ConcatenateObject(Operators.ConcatenateObject((object)" [", error), (object)"]"), (object)""))));
                }
                if (Operators.ConditionalCompareObjectEqual(obj1, (object)3, false))
                {
                    throw new MISISAPIPatientNotSelectedException(Conversions.ToString(Operators.ConcatenateObject((object)"API Error - GetCurrentPatientID (Outcome): No Active patient or EMIS Web not logged on", Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, Operators.ConcatenateObject(Operators.ConcatenateObject((object)" [", error), (object)"]"), (object)""))));
                }

                throw new MISISAPIException(Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject((object)"API Error - GetCurrentPatientID (Outcome): Unknown outcome code: ", outcome), Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, Operators.ConcatenateObject(Operators.ConcatenateObject((object)" [", error), (object)"]"), (object)""))));
            }
            return cNHSNO;
        }

        /// <summary>
        /// Switches the desktop application to the given patient. It looks up the main and locked
        /// windows by title; if only the locked one exists, it brings that window forward and
        /// throws asking the user to unlock. Otherwise it brings the main window forward and then
        /// makes the swap call.
        /// </summary>
        public virtual void patient_setcurrent(string id)
        {
            if (!is_active())
            {
                throw new MISISAPIException("Cannot find a running instance of EMIS Web");
            }
            string str = "EMIS Web Health Care System";
            // The code treats a null or empty title as no matching window.
            string emisOpenTitle = ModCALVOVIO.FindWindow_Title(ref str);
            str = "Locked";
            string emisLockedTitle = ModCALVOVIO.FindWindow_Title(ref str);

            if (emisOpenTitle == null || emisOpenTitle.Length == 0)
            {
                if (emisLockedTitle == null || emisLockedTitle.Length == 0)
                {
                    throw new MISISAPIException("Cannot find a running instance of EMIS Web");
                }

                str = null;
                // A null class name with the title found above looks the window up by title alone;
                // a zero handle is treated as no window.
                int emisLockedWind = wiggly.lib.WinAPI.FindWindow(ref str, ref emisLockedTitle);
                if (emisLockedWind != 0)
                {
                    // Whether the window is minimised is passed as the second argument when
                    // switching to it.
                    bool IsIcon = wiggly.lib.WinAPI.IsIconic((IntPtr)emisLockedWind);
                    wiggly.lib.WinAPI.SwitchToThisWindow(emisLockedWind, IsIcon);
                }
                // The locked path always throws, even after it has brought the locked window
                // forward.
                throw new MISISAPIException("EMIS Web is locked, please unlock and try again");
            }

            str = null;
            int emisLauncherWind = wiggly.lib.WinAPI.FindWindow(ref str, ref emisOpenTitle);
            if (emisLauncherWind == 0)
            {
                throw new MISISAPIException("Cannot find a running instance of EMIS Web");
            }

            bool emisLauncherWindIcon = wiggly.lib.WinAPI.IsIconic((IntPtr)emisLauncherWind);
            wiggly.lib.WinAPI.SwitchToThisWindow(emisLauncherWind, emisLauncherWindIcon);

            // error is kept as a string, so it is copied into the by-ref object error2 and
            // converted back after the call.
            string error = null;
            object outcome = null;
            try
            {
                object error2 = error;
                int recordSwitch = EmisSwapPatient(strSessionID, Conversions.ToInteger(id), ref error2, ref outcome);
                error = Conversions.ToString(error2);
                // This throw is inside the try, so the catch below wraps it again as a
                // "SwapPatient (Exception)" error, with the method error as the inner exception.
                if (recordSwitch != 1)
                {
                    throw new MISISAPIException(Conversions.ToString(Operators.ConcatenateObject((object)"API Error - SwapPatient (Method)", Interaction.IIf(Strings.Len(error) != 0, (object)(": [" + error + "]"), (object)""))));
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exception3 = ex;
                throw new MISISAPIException("API Error - SwapPatient (Exception): ", exception3);
            }
            // Only outcome 1 counts as success; any other value, including null, throws with the
            // method-style message.
            if (!Operators.ConditionalCompareObjectEqual(outcome, (object)1, false))
            {
                throw new MISISAPIException(Conversions.ToString(Operators.ConcatenateObject((object)"API Error - SwapPatient (Method)", Interaction.IIf(Strings.Len(error) != 0, (object)(": [" + error + "]"), (object)""))));
            }
        }

        /// <summary>
        /// Hook for derived classes to build one search result from a Patient node. patient_search
        /// casts the return to patient, so an override must return a patient or the cast fails
        /// inside the catch and the whole search fails.
        /// </summary>
        protected virtual object ParsePatientSearchResult(XmlNode patientNode)
        {
            return NewPatientObject(patientNode);
        }

        /// <summary>
        /// Sends one primary key to the matching call, then filters the returned patients locally
        /// against every supplied criterion. The criteria object is normalised in place, so the
        /// caller sees the trimmed values afterwards.
        /// </summary>
        public virtual calvovio.library.domain.patient_search_results patient_search(calvovio.library.domain.patient_search_criteria criteria)
        {
            if (criteria == null)
            {
                throw new ArgumentNullException("criteria");
            }

            //trim the search criteria
            if (criteria.Forename != null)
            {
                criteria.Forename = criteria.Forename.Trim();
            }
            if (criteria.Surname != null)
            {
                criteria.Surname = criteria.Surname.Trim();
            }
            if (criteria.PostCode != null)
            {
                // Postcode and NHS lose every space rather than being trimmed, e.g. " X1 2YZ "
                // becomes "X12YZ", matching how result postcodes are stripped before comparison.
                criteria.PostCode = criteria.PostCode.Replace(" ", "");
            }
            if (criteria.Sex != null)
            {
                criteria.Sex = criteria.Sex.Trim();
            }
            if (criteria.NHS != null)
            {
                criteria.NHS = criteria.NHS.Replace(" ", "");
            }

            calvovio.library.domain.patient_search_results results;

            string strMatchSearchDetails;
            // The search key is chosen in order: NHS, then date of birth, then postcode, then
            // fullname. A date of birth counts as given when it is later than DateTime.MinValue
            // and is sent as dd/MM/yyyy. With none of these set, the search is refused before any
            // API call.
            if (!string.IsNullOrEmpty(criteria.NHS))
            {
                strMatchSearchDetails = criteria.NHS;
            }
            else if (DateTime.Compare(criteria.DateOfBirth, DateTime.MinValue) > 0)
            {
                strMatchSearchDetails = criteria.DateOfBirth.ToString("dd/MM/yyyy");
            }
            else if (!string.IsNullOrEmpty(criteria.PostCode))
            {
                strMatchSearchDetails = criteria.PostCode;
            }
            else if (!string.IsNullOrEmpty(criteria.fullname))
            {
                strMatchSearchDetails = criteria.fullname;
            }
            else
            {
                throw new InvalidOperationException("Search criteria too wide");
            }

            // maxMatches is int.MaxValue, so no limit is applied to the number of matches this
            // method adds.
            results = new calvovio.library.domain.patient_search_results
            {
                maxMatches = int.MaxValue
            };
            
            //info on the patient
            object error = null;
            object outcome = null;
            object xmlResult = null;
            if (EmisGetMatchedPatient(strSessionID, strMatchSearchDetails, ref xmlResult, ref error, ref outcome) != 1)
            {
                throw new MISISAPIException("API Error - GetMatchedPatient (Method)", Conversions.ToString(Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, RuntimeHelpers.GetObjectValue(error), "")));
            }
            // Outcome 1 parses and filters the matches; 3 returns Success with no matches added; 2
            // and any other code throw.
            switch (Conversions.ToInteger(outcome))
            {
                case 1:
                    {
                        if (_logger != null)
                        {
                            _logger.Write(Conversions.ToString(xmlResult), "GetMatchedPatient_out");
                        }

                        // Remove the default namespace attribute from the XML answer so the XPath queries below match
                        xmlResult = removeDefaultNamespaceFromXML(Conversions.ToString(xmlResult));

                        XmlDocument doc = new XmlDocument();
                        try
                        {
                            doc.LoadXml(Conversions.ToString(xmlResult));                        
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            Exception e = ex;
                            throw new MISISAPIException("API Error - GetMatchedPatient (XML)", "Failed to Load the returned XML: " + e.Message);
                        }
                        try
                        {
                            // Each Patient element is parsed through ParsePatientSearchResult, and
                            // a failure on any one node aborts the whole search.
                            XmlNodeList matchingPatientNodes = doc.SelectNodes("PatientMatches/PatientList/Patient");

                            foreach (XmlNode patientNode in (IEnumerable)matchingPatientNodes)
                            {
                                calvovio.library.domain.patient result;
                                try
                                {
                                    result = (patient)ParsePatientSearchResult(patientNode);
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    Exception e = ex;
                                    throw new MISISAPIException("API Error - GetMatchedPatient (XML)", "Failure whilst parsing the returned XML: " + e.Message);

                                }

                                XmlNode currentStatus = patientNode.SelectSingleNode("CurrentStatus/Code/Value");
                                // A missing status leaves Current unchanged rather than failing,
                                // unlike patient_demographic.
                                if (currentStatus != null)
                                {
                                    result.Current = Strings.InStr(1, PatientCurrent, "|" + currentStatus.InnerText + "|", CompareMethod.Binary) != 0;
                                }

                                // When an NHS number was given, the result must match it exactly
                                // with a binary, case-sensitive compare. The server key alone does
                                // not guarantee that the other criteria match, so each is checked
                                // here.
                                if (string.IsNullOrEmpty(criteria.NHS) || Operators.CompareString(result.NHS, criteria.NHS, false) == 0)
                                {
                                    if (DateTime.Compare(criteria.DateOfBirth, DateTime.MinValue) > 0)
                                    {

                                        // A result with no DOB passes; only a known DOB on a
                                        // different calendar day is rejected, and time of day is
                                        // ignored.
                                        if (result.DOB.HasValue && result.DOB.Value.Date != criteria.DateOfBirth.Date)
                                            continue;
                                    }

                                    if (!string.IsNullOrEmpty(criteria.PostCode))
                                    {
                                        // With a postcode given, results with no address or no
                                        // postcode are dropped; otherwise the space-free postcode
                                        // must start with the criterion, ignoring case, so "X1"
                                        // matches "X12YZ".
                                        if (result.Addresses.Count == 0)
                                            continue;
                                        var resultPostCode = result.Addresses[0].PostCode;

                                        if (resultPostCode == null)
                                            continue;
                                        resultPostCode = resultPostCode.Replace(" ", "");
                                        if (!resultPostCode.StartsWith(criteria.PostCode, StringComparison.InvariantCultureIgnoreCase))
                                            continue;

                                    }


                                    // Forename and surname match as case-insensitive substrings,
                                    // e.g. "ann" matches "Joanne"; sex must match in full,
                                    // ignoring case.
                                    if (string.IsNullOrEmpty(criteria.Forename) || result.Forename.IndexOf(criteria.Forename, StringComparison.InvariantCultureIgnoreCase) != -1)
                                    {
                                        if (string.IsNullOrEmpty(criteria.Surname) || result.Surname.IndexOf(criteria.Surname, StringComparison.InvariantCultureIgnoreCase) != -1)
                                        {
                                            if (string.IsNullOrEmpty(criteria.Sex) || string.Compare(result.Sex, criteria.Sex, StringComparison.InvariantCultureIgnoreCase) == 0)
                                            {
                                                results.matches.Add(result);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            Exception e = ex;
                            throw new MISISAPIException("API Error - GetMatchedPatient (XML)", "Failure whilst parsing the returned XML: " + e.Message);
                        }
                        // Success is set only after every node has been parsed and filtered
                        // without error.
                        results.outcome = patient_search_results.Outcomes.Success;
                        break;
                    }
                case 2:
                    // Access denied appends the error text after a space when it is non-empty.
                    throw new MISISAPIException("API Error - GetMatchedPatient (Outcome)", Conversions.ToString(Operators.ConcatenateObject((object)"Access denied", Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, Operators.ConcatenateObject((object)" ", error), (object)""))));
                case 3:
                    results.outcome = patient_search_results.Outcomes.Success;
                    break;
                default:
                    throw new MISISAPIException("API Error - GetMatchedPatient (Outcome)", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject((object)"Unknown outcome code: ", outcome), Interaction.IIf(Strings.Len(RuntimeHelpers.GetObjectValue(error)) != 0, Operators.ConcatenateObject((object)" ", error), (object)""))));
            }
            return results;
        }
    }
}
