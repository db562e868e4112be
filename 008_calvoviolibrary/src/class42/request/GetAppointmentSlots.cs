/*
 * Carries the optional filters for an appointment slot query and writes them as child elements.
 * The constructor starts every list empty so callers can add entries directly. AddToOutput then
 * emits only what was set, in a fixed order: the two date bounds, then one element per user name,
 * site name, clinic type and slot type.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using calvovio.library.class42;

namespace calvovio.library.class42.request
{
    internal class GetAppointmentSlots : RequestFunction
    {
        private DateTime? _MinDateTime;
        private DateTime? _MaxDateTime;
        private List<string> _UserNames;
        private List<string> _SiteNames;
        private List<string> _ClinicTypes;
        private List<string> _SlotTypes;

        /// <summary>
        /// The setters can still replace a list with null, so AddToOutput checks each list before
        /// iterating.
        /// </summary>
        public GetAppointmentSlots()
        {
            UserNames = new List<string>();
            SiteNames = new List<string>();
            ClinicTypes = new List<string>();
            SlotTypes = new List<string>();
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
        
        public List<String> ClinicTypes
        {
            get { return _ClinicTypes; }
            set { _ClinicTypes = value;  }
        }

        public List<String> SlotTypes
        {
            get {
                return _SlotTypes; 
            }
            set 
            { 
                _SlotTypes = value;  }
        }

        public override string Name
        {
            get { return "GetAppointmentSlots"; }
        }

        public override string Version
        {
            get { return "1.0"; }
        }

        /// <summary>
        /// Unset bounds and empty or null lists write nothing, so a fresh instance produces no
        /// elements. Dates go through Parser.FormatDateTimeAsTPPString, which drops milliseconds
        /// and any time zone, so two values within the same second are written identically. A list
        /// {"a", "b"} gives two UserName elements with no wrapping parent.
        /// </summary>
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
            if (ClinicTypes != null)
            {
                foreach (string clinicType in ClinicTypes)
                    writer.WriteElementString("ClinicType", clinicType);
            }
            if (SlotTypes != null)
            {
                foreach (string slotType in SlotTypes)
                    writer.WriteElementString("SlotType", slotType);
            }
        }
    }
}
