/*
 * Describes a request for one document of a patient record. AddToOutput writes the Identity block,
 * then DocumentUID and WriteTo, then an optional LeaveRecordOpen flag.
 */
using System;

namespace calvovio.library.class42.request
{
    internal class GetDocument : RequestFunction
    {
        private PatientIdentityReq _Identity;
        private string _DocumentUID;
        private string _WriteTo;
        private bool _LeaveRecordOpen;

        public GetDocument()
        { }

        public PatientIdentityReq Identity
        {
            get { return _Identity; }
            set { _Identity = value; }
        }
        public string DocumentUID
        {
            get { return _DocumentUID; }
            set { _DocumentUID = value; }
        }
        public string WriteTo
        {
            get { return _WriteTo; }
            set { _WriteTo = value; }
        }
        public bool LeaveRecordOpen
        {
            get { return _LeaveRecordOpen; }
            set { _LeaveRecordOpen = value; }
        }

        public override string Name
        {
            get { return "GetDocument"; }
        }

        public override string Version
        {
            get { return "1.0"; }
        }

        /// <summary>
        /// Identity must be set before this runs, because it is dereferenced directly. DocumentUID
        /// and WriteTo are written on every call, whatever their value.
        /// </summary>
        public override void AddToOutput(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement("Identity");
            Identity.AddToOutput(writer);
            writer.WriteEndElement();
            writer.WriteElementString("DocumentUID", DocumentUID);
            writer.WriteElementString("WriteTo", WriteTo);
            // The flag is sent by presence only, and false writes nothing.
            if (LeaveRecordOpen)
            {
                writer.WriteStartElement("LeaveRecordOpen");
                writer.WriteEndElement();
            }
        }
    }
}
