using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Response from a GetPatientRecord request
    /// </summary>
    internal class GetPatientRecord : AbstractResponse
    {
        private PatientIdentity _Identity;
        private GetPatientRecord_Demographics _Demographics;
        private GetPatientRecord_Clinical _Clinical;
        private GetPatientRecord_NonClinical _NonClinical;

        /// <summary>
        /// The patient identity
        /// </summary>
        public PatientIdentity Identity
        {
            get
            {
                return _Identity;
            }
        }

        /// <summary>
        /// The patient demographic information
        /// </summary>
        public GetPatientRecord_Demographics Demographics
        {
            get
            {
                return _Demographics;
            }
        }

        /// <summary>
        /// Details of the patient's clinical record
        /// </summary>
        public GetPatientRecord_Clinical Clinical
        {
            get
            {
                return _Clinical;
            }
        }

        public GetPatientRecord_NonClinical NonClinical
        {
            get
            {
                return _NonClinical;
            }
        }


        /// <summary>
        /// Each section is optional. A missing element leaves the matching property null, and an
        /// empty element gives an object with no data.
        /// </summary>
        protected override void LoadValues(System.Xml.XmlElement el)
        {
            // Identity is fetched without the null default used for the other sections, yet a null
            // result is still handled.
            var identity = Parser.GetElement(el, "Identity");

            if (identity is null)
            {
                _Identity = null;
            }
            else
            {
                _Identity = new PatientIdentity();
                _Identity.LoadValues((XmlElement)identity);
            }

            var demographics = Parser.GetElement(el, "Demographics", null);

            if (demographics is null)
            {
                _Demographics = null;
            }
            else
            {
                _Demographics = new GetPatientRecord_Demographics();
                _Demographics.LoadValues((XmlElement)demographics);
            }

            var clinical = Parser.GetElement(el, "Clinical", null);

            if (clinical is null)
            {
                _Clinical = null;
            }
            else
            {
                _Clinical = new GetPatientRecord_Clinical();
                _Clinical.LoadValues((XmlElement)clinical);
            }

            var nonclinical = Parser.GetElement(el, "NonClinical", null);

            if (nonclinical is null)
            {
                _NonClinical = null;
            }
            else
            {
                _NonClinical = new GetPatientRecord_NonClinical();
                _NonClinical.LoadValues((XmlElement)nonclinical);
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="input">XML response data</param>
        public GetPatientRecord(string input) : base(input)
        {
        }
    }

    /// <summary>
    /// Contains information about a patient from a GetPatientRecord request
    /// </summary>

    internal class GetPatientRecord_Clinical
    {
        private Dictionary<string, GetPatientRecord_ClinicalEvent> _Events;
        /// <summary>
        /// Constructor
        /// </summary>
        public GetPatientRecord_Clinical() : base()
        {
            _Events = new Dictionary<string, GetPatientRecord_ClinicalEvent>();
        }
        /// <summary>
        /// List of clinical events
        /// </summary>
        public Dictionary<string, GetPatientRecord_ClinicalEvent> Events
        {
            get
            {
                return _Events;
            }
        }

        internal void LoadValues(System.Xml.XmlElement el)
        {
            // A fresh dictionary is built on each load, which drops the one created by the
            // constructor.
            _Events = new Dictionary<string, GetPatientRecord_ClinicalEvent>();
            foreach (XmlNode n in Parser.GetElements(el, "Event"))
            {
                if (n != null)
                {
                    var c = new GetPatientRecord_ClinicalEvent();
                    c.LoadValues((XmlElement)n);
                    // Events are keyed by UID, so two events with the same EventUID make
                    // Dictionary.Add throw and abort the whole load.
                    Events.Add(c.UID, c);
                }
            }
        }
    }
    /// <summary>
    /// Contains information about a particular clinical event. The value that is
    /// returned depends on the data type of the clinical event
    /// </summary>
    internal class GetPatientRecord_ClinicalEvent
    {
        private string _EventType;
        private string _UID;
        /// <summary>
        /// Not nullable, so OnThe always holds a value after loading.
        /// </summary>
        private System.DateTime _OnThe;
        private string _UserName;
        private string _DoneBy;
        private string _At;
        private List<GetPatientRecord_ClinicalEventEntryAbstract> _Entries;

        /// <summary>
        /// The type of event
        /// </summary>
        public string EventType
        {
            get
            {
                return _EventType;
            }
        }
        /// <summary>
        /// The internal identifier for the event
        /// </summary>
        public string UID
        {
            get
            {
                return _UID;
            }
        }
        /// <summary>
        /// The date and time the event occurred. Is stored a universal date/time value
        /// and so should be converted to local time when displayed to the user
        /// </summary>
        public System.DateTime OnThe
        {
            get
            {
                return _OnThe;
            }
        }
        /// <summary>
        /// The username of the person who recorded the event
        /// </summary>
        public string UserName
        {
            get
            {
                return _UserName;
            }
        }
        /// <summary>
        /// The display name of the person who recorded the event
        /// </summary>
        public string DoneBy
        {
            get
            {
                return _DoneBy;
            }
        }
        /// <summary>
        /// The display name of the organisation who recorded the event
        /// </summary>
        public string At
        {
            get
            {
                return _At;
            }
        }
        /// <summary>
        /// Each clinical event comprises of atleast one entry which depends
        /// on the type of event. Use these properties to determine what is returned
        /// </summary>
        public List<GetPatientRecord_ClinicalEventEntryAbstract> Entries
        {
            get
            {
                return _Entries;
            }
        }

        /// <summary>
        /// The event type is the name of the first child node, and every element child of the event
        /// is then parsed as that one type.
        /// </summary>
        internal void LoadValues(System.Xml.XmlElement el)
        {
            _EventType = "";
            if (el.FirstChild != null)
            {
                // FirstChild can be whitespace or a comment rather than an element, in which case
                // its node name becomes the type and no entries are created.
                _EventType = el.FirstChild.Name;
            }
            ;
            _UID = Parser.GetValue(el, "@EventUID");
            _OnThe = Parser.GetDateValue(el, "@DateTime");
            _UserName = Parser.GetValue(el, "@UserName", null);
            _DoneBy = Parser.GetValue(el, "@DoneBy", null);
            _At = Parser.GetValue(el, "@DoneAt", null);

            _Entries = new List<GetPatientRecord_ClinicalEventEntryAbstract>();
            var n = el.FirstChild;
            // The loop steps through siblings by hand, so every branch must advance n before
            // continuing, or the loop will never end.
            while (n != null)
            {
                if (n.NodeType != XmlNodeType.Element)
                {
                    n = n.NextSibling;
                    continue;
                }
                ;

                // A new entry object is made for each child. Unknown types give null and are
                // skipped, so the event keeps an empty Entries list.
                var abstr = GetPatientRecord_ClinicalEventEntryAbstract.FromTypeName(EventType);
                if (abstr is null)
                {
                    n = n.NextSibling;
                    continue;
                }
                ;

                // A child is loaded only when its first child is an element. Children that hold
                // only text, or that are empty, are dropped without an error.
                if (n.FirstChild != null)
                {
                    if (n.FirstChild.NodeType == XmlNodeType.Element)
                    {
                        abstr.LoadValues((XmlElement)n);
                        Entries.Add(abstr);
                    }
                }

                n = n.NextSibling;
            }
        }
    }
    /// <summary>
    /// Represents the lowest level of information about a clinical event.
    /// </summary>
    internal abstract class GetPatientRecord_ClinicalEventEntryAbstract
    {
        protected GetPatientRecord_ClinicalEventEntryAbstract()
        {
        }

        public virtual void LoadValues(XmlElement el)
        {
        }

        public static GetPatientRecord_ClinicalEventEntryAbstract FromTypeName(string typename)
        {
            // A null type name is mapped to an empty string so that it falls through to the
            // default case.
            switch (typename ?? "")
            {
                case "Attachment":
                    {
                        return new GetPatientRecord_ClinicalEventEntryAttachment();
                    }

                case "ClinicalCode":
                    {
                        return new GetPatientRecord_ClinicalEventEntryClinicalCode();
                    }

                case "Letter":
                    {
                        return new GetPatientRecord_ClinicalEventEntryLetter();
                    }

                default:
                    {
                        return null;
                    }
            }
        }
    }
    /// <summary>
    /// Contains information about an attachment
    /// </summary>
    internal class GetPatientRecord_ClinicalEventEntryAttachment : GetPatientRecord_ClinicalEventEntryAbstract
    {
        private string _FileName;
        /// <summary>
        /// FileSize is kept as text and is not parsed into a number.
        /// </summary>
        private string _FileSize;
        private string _DocumentUID;
        private string _Comments;
        private string _URL;

        public string FileName
        {
            get { return _FileName; }
        }

        public string FileSize
        {
            get { return _FileSize; }
        }

        public string DocumentUID
        {
            get { return _DocumentUID; }
        }

        public string Comments
        {
            get { return _Comments; }
        }

        public string URL
        {
            get { return _URL; }
        }

        public override void LoadValues(XmlElement el)
        {
            base.LoadValues(el);
            _FileName = Parser.GetValue(el, "FileName", null);
            _FileSize = Parser.GetValue(el, "FileSize", null);
            _DocumentUID = Parser.GetValue(el, "DocumentUID", null);
            _Comments = Parser.GetValue(el, "Comments", null);
            _URL = Parser.GetValue(el, "URL", null);
        }
    }

    internal class GetPatientRecord_ClinicalEventEntryClinicalCode : GetPatientRecord_ClinicalEventEntryAbstract
    {
        private string _CodeTerm;
        private string _CodeValue;
        private string _CodeScheme;

        public string CodeTerm
        {
            get
            {
                return _CodeTerm;
            }
        }

        public string CodeValue
        {
            get
            {
                return _CodeValue;
            }
        }

        public string CodeScheme
        {
            get
            {
                return _CodeScheme;
            }
        }






        /// <summary>
        /// Reads attributes from the entry's first child rather than from the entry itself. The
        /// caller only passes entries whose first child is an element, so the cast holds on that
        /// path.
        /// </summary>
        public override void LoadValues(XmlElement el)
        {
            base.LoadValues(el);
            var n = el.FirstChild;
            _CodeTerm = Parser.GetValue((XmlElement)n, "@Term", null);
            _CodeValue = Parser.GetValue((XmlElement)n, "@Code", null);
            _CodeScheme = Parser.GetValue((XmlElement)n, "@Scheme", null);
        }
    }

    /// <summary>
    /// Contains details of a letter in a clinical event entry
    /// </summary>
    internal class GetPatientRecord_ClinicalEventEntryLetter : GetPatientRecord_ClinicalEventEntryAbstract
    {
        private string _Type;
        private string _Direction;
        private string _DocumentUID;
        /// <summary>
        /// An absent DateSentReceived becomes DateTime.MinValue, so that value stands for "no
        /// date".
        /// </summary>
        private System.DateTime _DateSentReceived;

        /// <summary>
        /// The type of message the letter is. This is usually the message code from MedFusion
        /// </summary>
        /// <remarks>Note this can also be set to 'image', 'letter' or 'email' which are values
        ///  synthesised by the web service and do not equal MedFusion message codes</remarks>
        public string Type
        {
            get
            {
                return _Type;
            }
        }
        /// <summary>
        /// The direction of the message
        /// </summary>
        public string Direction
        {
            get
            {
                return _Direction;
            }
        }
        /// <summary>
        /// The Document UID
        /// </summary>
        /// <remarks>This is not the same as the internal UID for the Clinical Event, although there
        /// may well be a relationship between the event which this document UID which cannot be seen
        /// from the API</remarks>
        public string DocumentUID
        {
            get
            {
                return _DocumentUID;
            }
        }

        public System.DateTime DateSentReceived
        {
            get { return _DateSentReceived; }
        }
        public override void LoadValues(System.Xml.XmlElement el)
        {
            base.LoadValues(el);
            _Type = Parser.GetValue(el, "Type", null);
            _Direction = Parser.GetValue(el, "Direction", null);
            _DocumentUID = Parser.GetValue(el, "DocumentUID", null);
            _DateSentReceived = Parser.GetDateValue(el, "DateSentReceived", System.DateTime.MinValue);
        }
    }
}
