/*
 * Carries the filters for a diary query, like GetAppointmentSlots but with two on/off flags in
 * place of clinic and slot types. AddToOutput writes the date bounds, then one element per user
 * and site name, then the flags.
 */
using System;
using System.Collections.Generic;

namespace calvovio.library.class42.request
{
    internal class GetDiary : RequestFunction
    {
        private DateTime? _MinDateTime;
        private DateTime? _MaxDateTime;
        private List<string> _UserNames;
        private List<string> _SiteNames;
        private bool _Appointments;
        private bool _Visits;

        /// <summary>
        /// Only the name lists are created here. The flags default to false and the dates to null,
        /// so a fresh instance writes nothing.
        /// </summary>
        public GetDiary()
        {
            UserNames = new List<string>();
            SiteNames = new List<string>();
        }

        public DateTime? MinDateTime
        {
            get { return _MinDateTime; }
            set { _MinDateTime = value;  }
        }


        public DateTime? MaxDateTime
        {
            get { return _MaxDateTime; }
            set { _MaxDateTime = value; }
        }


        public List<String> UserNames
        {
            get { return _UserNames; }
            set { _UserNames = value;  }
        }


        public List<String> SiteNames
        {
            get { return _SiteNames; }
            set { _SiteNames = value;  }
        }

        public bool Appointments
        {
            get { return _Appointments; }
            set { _Appointments = value;  }
        }

        public bool Visits
        {
            get { return _Visits; }
            set { _Visits = value;  }
        }

        public override string Name
        {
            get { return "GetDiary"; }
        }

        public override string Version
        {
            get { return "1.0"; }
        }

        public override void AddToOutput(System.Xml.XmlWriter writer)
        {
            if (MinDateTime.HasValue)
                writer.WriteElementString("MinDateTime", Parser.FormatDateTimeAsTPPString(MinDateTime.Value));
            if (MaxDateTime.HasValue)
                writer.WriteElementString("MaxDateTime", Parser.FormatDateTimeAsTPPString(MaxDateTime.Value));
            if (UserNames != null)
            {
                foreach (string userName in UserNames)
                    writer.WriteElementString("UserName", userName);
            }
            if (SiteNames != null)
            {
                foreach (string siteName in SiteNames)
                    writer.WriteElementString("SiteName", siteName);
            }
            // Each flag is sent by presence alone: true writes an empty element and false omits
            // it, so the element's content carries no meaning.
            if (Appointments)
                writer.WriteElementString("Appointments", "");
            if (Visits)
                writer.WriteElementString("Visits", "");
        }
    }
}
