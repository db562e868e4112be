/*
 * Holds the choices for a patient record query (optional date bounds, an on/off switch for each
 * record type, and lists of codes and user names) and writes them as XML elements into a writer
 * the caller has already opened a parent element on. AddToOutput emits only what is set: a date
 * element for each non-null bound, an empty element for each true record-type switch, and one
 * element for each array entry, in a fixed order. The static factories start from LeaveItAllOut,
 * under which nothing is emitted, and switch on just the parts a query needs. NowtLeftOut instead
 * switches every record type on with no date, code or user limits.
 */
namespace calvovio.library.class42.request
{
    using System;
    using System.Globalization;
    using System.Linq;
    using System.Xml;
    
    
    /// <summary>
    /// 
    /// Class to represent the filter that determines what types of clinical records should be returned from
    /// the GetPatientRecord request to EMIS Web.
    /// 
    /// As the filter filters based on an event date, this means that the attachments query on it's own won't
    /// make sense, and instead any attachment event matches with a corresponding letter.
    /// 
    /// </summary>
    class GetPatientRecord_Filter
    {
        #region Class Properties
        
        /// <summary>
        /// Lower bound on the effective date; null means no element is written. Only the calendar
        /// date is sent, because AddToOutput formats it as yyyy-MM-dd, so any time of day set here
        /// is dropped.
        /// </summary>
        public DateTime? MinEffectiveDate
        {
            get { return _MinEffectiveDate; }
            set { _MinEffectiveDate = value; }
        }

        public DateTime? MaxEffectiveDate
        {
            get { return _MaxEffectiveDate; }
            set { _MaxEffectiveDate = value; }
        }
     
        /// <summary>
        /// Entry-date bounds are separate from the effective-date pair, and AttachmentsOnly sets
        /// the lower one from its start date. As with the other bounds, null means no element is
        /// written.
        /// </summary>
        public DateTime? MinEntryDate
        {
            get { return _MinEntryDate; }
            set { _MinEntryDate = value; }
        }

        public DateTime? MaxEntryDate
        {
            get { return _MaxEntryDate; }
            set { _MaxEntryDate = value; }
        }

        public Boolean Appointments
        {
            get { return _Appointments; }
            set { _Appointments = value; }
        }

        public Boolean CarePlans
        {
            get { return _CarePlans; }
            set { _CarePlans = value; }
        }

        public Boolean Demographics
        {
            get { return _Demographics; }
            set { _Demographics = value; }
        }

        public Boolean IsDemographicsOnly
        {
            get { return _IsDemographicsOnly; }
            set { _IsDemographicsOnly = value; }
        }

        /// <summary>
        /// When true, writes an empty ClinicalCodes element. It is independent of the ClinicalCode
        /// array below, so either, both or neither can be set.
        /// </summary>
        public Boolean ClinicalCodes
        {
            get { return _ClinicalCodes; }
            set { _ClinicalCodes = value; }
        }
        
        /// <summary>
        /// Each code is written as its own ClinicalCode element, in array order; null or an empty
        /// array writes none. A duplicate code is written as many times as it appears.
        /// </summary>
        public String[] ClinicalCode
        {
            get { return _ClinicalCode; }
            set { _ClinicalCode = value; }
        }

        public Boolean Letters
        {
            get { return _Letters; }
            set { _Letters = value; }
        }

        public Boolean Medication
        {
            get { return _Medication; }
            set { _Medication = value; }
        }

        public Boolean Sensitivities
        {
            get { return _Sensitivities; }
            set { _Sensitivities = value; }
        }

        public Boolean Recalls
        {
            get { return _Recalls; }
            set { _Recalls = value; }
        }

        public Boolean Referrals
        {
            get { return _Referrals; }
            set { _Referrals = value; }
        }

        public Boolean Relationships
        {
            get { return _Relationships; }
            set { _Relationships = value; }
        }

        public Boolean Results
        {
            get { return _Results; }
            set { _Results = value; }
        }

        public Boolean Vaccinations
        {
            get { return _Vaccinations; }
            set { _Vaccinations = value; }
        }

        public Boolean Reminders
        {
            get { return _Reminders; }
            set { _Reminders = value; }
        }

        public Boolean Activity
        {
            get { return _Activity; }
            set { _Activity = value; }
        }

        /// <summary>
        /// AddToOutput writes this switch independently of Letters; AttachmentsOnly turns both on
        /// together.
        /// </summary>
        public Boolean Attachments
        {
            get { return _Attachments; }
            set { _Attachments = value; }
        }

        public Boolean Narrative
        {
            get { return _Narrative; }
            set { _Narrative = value; }
        }

        public Boolean Visits
        {
            get { return _Visits; }
            set { _Visits = value; }
        }

        public Boolean Tasks
        {
            get { return _Tasks; }
            set { _Tasks = value; }
        }


        /// <summary>
        /// Each name is written as its own UserNameDoneBy element, after every other element; null
        /// or an empty array writes nothing.
        /// </summary>
        public String[] UserNameDoneBy
        {
            get { return _UserNameDoneBy; }
            set { _UserNameDoneBy = value; }
        }
        #endregion
        #region Class Members
        private DateTime? _MinEffectiveDate;
        private DateTime? _MaxEffectiveDate;
        private DateTime? _MinEntryDate;
        private DateTime? _MaxEntryDate;
        private Boolean _Appointments;
        private Boolean _CarePlans;
        private Boolean _Demographics;
        private Boolean _IsDemographicsOnly;
        private Boolean _ClinicalCodes;
        private String[] _ClinicalCode;
        private Boolean _Letters;
        private Boolean _Medication;
        private Boolean _Sensitivities;
        private Boolean _Recalls;
        private Boolean _Referrals;
        private Boolean _Relationships;
        private Boolean _Results;
        private Boolean _Vaccinations;
        private Boolean _Reminders;
        private Boolean _Activity;
        private Boolean _Attachments;
        private Boolean _Narrative;
        private Boolean _Visits;
        private Boolean _Tasks;
        private String[] _UserNameDoneBy;
        #endregion
        
        /// <summary>
        /// Constructor for the class.
        /// </summary>
        public GetPatientRecord_Filter()
        {
            //do nothing
        }

        /// <summary>
        /// Add the filter to the output as a series of XML element and attribute instructions.
        /// </summary>
        /// <param name="writer"></param>
        public void AddToOutput(XmlWriter writer) 
        {
            // Date bounds are written first, each only when set. For example, a filter with just
            // MaxEntryDate produces a single MaxEntryDate element here.
            if (MinEffectiveDate.HasValue)
            {
                // InvariantCulture keeps the yyyy-MM-dd digits and separators fixed whatever the
                // thread culture is. The format has no time part, so 23:59 and 00:00 on the same
                // day give the same text.
                writer.WriteElementString("MinEffectiveDate", MinEffectiveDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
            }
            if (MaxEffectiveDate.HasValue)
            {
                writer.WriteElementString("MaxEffectiveDate", MaxEffectiveDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
            }
            if (MinEntryDate.HasValue)
            {
                writer.WriteElementString("MinEntryDate", MinEntryDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
            }
            if (MaxEntryDate.HasValue)
            {
                writer.WriteElementString("MaxEntryDate", MaxEntryDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
            }
            // Each true switch becomes an empty element with no attributes. A false switch writes
            // nothing at all rather than a false value, so excluded types have no element in the
            // output.
            if (Appointments)
            {
                writer.WriteStartElement("Appointments");
                writer.WriteEndElement();
            }
            if (CarePlans)
            {
                writer.WriteStartElement("CarePlans");
                writer.WriteEndElement();
            }
            if (Demographics)
            {
                writer.WriteStartElement("Demographics");
                writer.WriteEndElement();
            }
            if (ClinicalCodes)
            {
                writer.WriteStartElement("ClinicalCodes");
                writer.WriteEndElement();
            }
            // The code list follows the ClinicalCodes switch and is written whether or not that
            // switch is on.
            if (ClinicalCode != null)
            {
                foreach (var clinCode in ClinicalCode)
                {
                    writer.WriteElementString("ClinicalCode", clinCode);
                }
            }
            if (Letters)
            {
                writer.WriteStartElement("Letters");
                writer.WriteEndElement();
            }
            if (Medication)
            {
                writer.WriteStartElement("Medication");
                writer.WriteEndElement();
            }
            if (Sensitivities)
            {
                writer.WriteStartElement("Sensitivities");
                writer.WriteEndElement();
            }
            if (Recalls)
            {
                writer.WriteStartElement("Recalls");
                writer.WriteEndElement();
            }
            if (Referrals)
            {
                writer.WriteStartElement("Referrals");
                writer.WriteEndElement();
            }
            if (Relationships)
            {
                writer.WriteStartElement("Relationships");
                writer.WriteEndElement();
            }
            if (Results)
            {
                writer.WriteStartElement("Results");
                writer.WriteEndElement();
            }
            if (Vaccinations)
            {
                writer.WriteStartElement("Vaccinations");
                writer.WriteEndElement();
            }
            if (Reminders)
            {
                writer.WriteStartElement("Reminders");
                writer.WriteEndElement();
            }
            if (Activity)
            {
                writer.WriteStartElement("Activity");
                writer.WriteEndElement();
            }
            if (Attachments)
            {
                writer.WriteStartElement("Attachments");
                writer.WriteEndElement();
            }
            if (Narrative)
            {
                writer.WriteStartElement("Narrative");
                writer.WriteEndElement();
            }
            if (Visits)
            {
                writer.WriteStartElement("Visits");
                writer.WriteEndElement();
            }
            if (Tasks)
            {
                writer.WriteStartElement("Tasks");
                writer.WriteEndElement();
            }
            // User names come last; for two names, the output ends with two UserNameDoneBy
            // elements in array order.
            if (UserNameDoneBy != null)
            {
                foreach (var user in UserNameDoneBy)
                {
                    writer.WriteElementString("UserNameDoneBy", user);
                }
            }
        }

        /// <summary>
        /// A filter that returns patient details for a single patient and only their appointments.
        /// </summary>
        public static GetPatientRecord_Filter AppointmentsOnly()
        {
            // Starting from LeaveItAllOut leaves every other switch false and every date null, so
            // AddToOutput writes only an empty Appointments element.
            GetPatientRecord_Filter result = LeaveItAllOut();
            result.Appointments = true;

            return result;
        }

        /// <summary>
        /// A filter that returns patient details for a single patient and only their demographics.
        /// </summary>
        public static GetPatientRecord_Filter DemographicsOnly()
        {
            // Built on LeaveItAllOut, so Demographics is the only element AddToOutput writes for
            // this filter.
            GetPatientRecord_Filter result = LeaveItAllOut();
            result.Demographics = true;
            result.IsDemographicsOnly = true;

            return result;
        }

        /// <summary>
        /// A filter to return attachments and letters entered on or after the given date.
        /// </summary>
        public static GetPatientRecord_Filter AttachmentsOnly(DateTime StartDate)
        {
            GetPatientRecord_Filter result = LeaveItAllOut();
            // Letters is switched on alongside Attachments, so the output holds two empty elements
            // plus a MinEntryDate element.
            result.Attachments = true;
            result.Letters = true;
            // Only the date part of StartDate reaches the output, because AddToOutput formats
            // MinEntryDate as yyyy-MM-dd.
            result.MinEntryDate = StartDate;

            return result;
        }

        /// <summary>
        /// A filter with no dates and every record type switched off.
        /// </summary>
        public static GetPatientRecord_Filter LeaveItAllOut()
        {
            //Create a new instance with every property set to nothing and
            //every Boolean property disabled.
            GetPatientRecord_Filter result = new GetPatientRecord_Filter()
            {
                MinEffectiveDate = null,
                MaxEffectiveDate = null,
                MinEntryDate = null,
                MaxEntryDate = null,
                Appointments = false,
                CarePlans = false,
                Demographics = false,
                ClinicalCodes = false,
                ClinicalCode = null,
                Letters = false,
                Medication = false,
                Sensitivities = false,
                Recalls = false,
                Referrals = false,
                Relationships = false,
                Results = false,
                Vaccinations = false,
                Reminders = false,
                Activity = false,
                Attachments = false,
                Narrative = false,
                Visits = false,
                Tasks = false,
                UserNameDoneBy = null
            };

            // Serialised unchanged, this instance writes no elements at all. The single-purpose
            // factories above build on it and then switch on only what they need.
            return result;
        }

        /// <summary>
        /// A filter with no dates and every record type switched on.
        /// </summary>
        public static GetPatientRecord_Filter NowtLeftOut()
        {
            //Create a new instance with no date, code or user restrictions
            //and every Boolean property enabled.
            GetPatientRecord_Filter result = new GetPatientRecord_Filter()
            {
                MinEffectiveDate = null,
                MaxEffectiveDate = null,
                MinEntryDate = null,
                MaxEntryDate = null,
                Appointments = true,
                CarePlans = true,
                Demographics = true,
                ClinicalCodes = true,
                ClinicalCode = null,
                Letters = true,
                Medication = true,
                Sensitivities = true,
                Recalls = true,
                Referrals = true,
                Relationships = true,
                Results = true,
                Vaccinations = true,
                Reminders = true,
                Activity = true,
                Attachments = true,
                Narrative = true,
                Visits = true,
                Tasks = true,
                UserNameDoneBy = null
            };

            // Serialised unchanged, this writes the 18 record-type switches as empty elements and
            // no date, code or user elements.
            return result;
        }
    }
}
