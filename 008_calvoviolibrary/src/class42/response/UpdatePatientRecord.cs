/*
 * Parses the reply to a patient record update: the patient's identity when present, lists of
 * event, appointment, visit and task UIDs, and a record state string. LoadValues reads the
 * identity first, then fills each UID list through LoadUIDs from the matching child elements.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace calvovio.library.class42.response
{
    internal class UpdatePatientRecord : AbstractResponse
    {
        private PatientIdentity _Identity;

        private List<string> _EventUIDs;
        private List<string> _AppointmentUIDs;
        private List<string> _VisitUIDs;
        private List<string> _TaskUIDs;

        private string _RecordState;

        public PatientIdentity Identity
        {
            get { return _Identity; }
        }

        public List<string> EventUIDs
        {
            get { return _EventUIDs; }
        }

        public List<string> AppointmentUIDs
        {
            get { return _AppointmentUIDs; }
        }

        public List<string> VisitUIDs
        {
            get { return _VisitUIDs; }
        }

        public List<string> TaskUIDs
        {
            get { return _TaskUIDs; }
        }

        public string RecordState
        {
            get { return _RecordState; }
        }

        /// <summary>
        /// Copies each node's InnerText into a new list in document order and keeps duplicate
        /// texts. A null list throws ArgumentNullException, while a list with no nodes gives an
        /// empty list.
        /// </summary>
        private List<string> LoadUIDs(XmlNodeList elements)
        {
            if (elements == null) throw new ArgumentNullException("elements");
            List<string> uids = new List<string>();
            foreach (XmlNode node in elements) uids.Add(node.InnerText);
            return uids;
        }

        protected override void LoadValues(XmlElement el)
        {
            XmlNode elIdentity = Parser.GetElement(el, "Identity");
            // A missing Identity element leaves Identity null rather than holding an empty
            // PatientIdentity.
            if (elIdentity == null)
            {
                _Identity = null;
            }
            else
            {
                _Identity = new PatientIdentity();
                Identity.LoadValues((XmlElement)elIdentity);
            }

            // Each list is rebuilt on every call, so lists obtained from the getters earlier are
            // not updated.
            _EventUIDs = LoadUIDs(Parser.GetElements(el, "EventUID"));
            _AppointmentUIDs = LoadUIDs(Parser.GetElements(el, "AppointmentUID"));
            _VisitUIDs = LoadUIDs(Parser.GetElements(el, "VisitUID"));
            _TaskUIDs = LoadUIDs(Parser.GetElements(el, "TaskUID"));
            _RecordState = Parser.GetValue(el, "RecordState", (string)null);
        }

        public UpdatePatientRecord(string input) :
            base(input)
        {
        }
    }
}
