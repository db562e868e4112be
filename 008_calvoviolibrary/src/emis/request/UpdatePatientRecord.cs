/*
 * Builds the parameters for adding entries to one patient's record. AddToOutput writes the
 * Identity wrapper first, then the clinical and non-clinical parts, then an optional
 * LeaveRecordOpen marker. The constructor creates both parts, so they are written unless a caller
 * sets them to null.
 */
namespace calvovio.library.class42.request
{
    using System;
    using System.Xml;
    
    /// <summary>
    /// 
    /// Class to provide a [UpdatePatientRecord] request to EMIS Web,
    /// which adds clinical and non-clinical entries for the identified patient.
    /// 
    /// </summary>
    class UpdatePatientRecord : RequestFunction
    {
        #region Class Properties

        /// <summary>
        /// Must be set before serialising, because AddToOutput calls Identity.AddToOutput without a
        /// null check.
        /// </summary>
        public PatientIdentityReq Identity
        {
            get { return _Identity; }
            set { _Identity = value; }
        }

        public UpdatePatientRecord_Clinical Clinical
        {
            get { return _Clinical; }
            set { _Clinical = value; }
        }

        public UpdatePatientRecord_NonClinical NonClinical
        {
            get { return _NonClinical; }
            set { _NonClinical = value; }
        }

        public Boolean LeaveRecordOpen
        {
            get { return _LeaveRecordOpen; }
            set { _LeaveRecordOpen = value; }
        }
        #endregion
        #region Class Members

        private PatientIdentityReq _Identity;
        private UpdatePatientRecord_Clinical _Clinical;
        private UpdatePatientRecord_NonClinical _NonClinical;
        private Boolean _LeaveRecordOpen;
        #endregion
        #region RequestFunction Implementation

        public override String Name
        {
            get
            {
                return "UpdatePatientRecord";
            }
        }

        public override String Version
        {
            get
            {
                return "1.0";
            }
        }

        public override void AddToOutput(XmlWriter writer)
        {
            // The Identity element is always written, wrapping whichever of NHSNumber or
            // PseudoNumber the identity holds.
            writer.WriteStartElement("Identity");
            Identity.AddToOutput(writer);
            writer.WriteEndElement();
            // A null part is skipped. Since the constructor fills both, a fresh instance writes a
            // Clinical element even when it has no events.
            if (Clinical != null)
            {
                Clinical.AddToOutput(writer);
            }
            if (NonClinical != null)
            {
                NonClinical.AddToOutput(writer);
            }
            // Written as an empty element only when true; false writes nothing.
            if (LeaveRecordOpen)
            {
                writer.WriteStartElement("LeaveRecordOpen");
                writer.WriteEndElement();
            }
        }
        #endregion

        /// <summary>
        /// Constructor for the function.
        /// </summary>
        public UpdatePatientRecord() 
            : base()
        {
            // Both parts start non-null, so callers can add events straight away without creating
            // them first.
            this.Clinical = new UpdatePatientRecord_Clinical();
            this.NonClinical = new UpdatePatientRecord_NonClinical();
        }
    }
}
