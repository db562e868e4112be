/*
 * Describes a patient record request whose three parts are all optional. AddToOutput writes them
 * in order: an Identity wrapper, the LeaveRecordOpen flag, then a Filter wrapper. The inner
 * content of each wrapper comes from that object's own AddToOutput.
 */
using System;

namespace calvovio.library.class42.request
{
    internal class GetPatientRecord : RequestFunction
    {
        private PatientIdentityReq _Identity;
        private bool _LeaveRecordOpen;
        private GetPatientRecord_Filter _Filter;

        public GetPatientRecord()
        { }

        public PatientIdentityReq Identity
        {
            get { return _Identity; }
            set { _Identity = value; }
        }

        public bool LeaveRecordOpen
        {
            get { return _LeaveRecordOpen; }
            set { _LeaveRecordOpen = value; }
        }

        public GetPatientRecord_Filter Filter
        {
            get { return _Filter; }
            set { _Filter = value; }
        }

        public override string Name
        {
            get { return "GetPatientRecord"; }
        }

        public override string Version
        {
            get { return "1.0"; }
        }

        /// <summary>
        /// A null Identity or Filter drops its wrapper element entirely rather than writing an
        /// empty one, so a fresh instance writes nothing.
        /// </summary>
        public override void AddToOutput(System.Xml.XmlWriter writer)
        {
            if (Identity != null)
            {
                writer.WriteStartElement("Identity");
                Identity.AddToOutput(writer);
                writer.WriteEndElement();
            }

            if (LeaveRecordOpen)
            {
                writer.WriteStartElement("LeaveRecordOpen");
                writer.WriteEndElement();
            }
               
            if (Filter != null)
            {
                writer.WriteStartElement("Filter");
                Filter.AddToOutput(writer);
                writer.WriteEndElement();
            }
        }
    }
}
