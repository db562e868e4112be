/*
 * Maps agent data JSON onto nested settings classes and derives two values from them; the derived
 * getters return false or null when a nested object is missing instead of throwing.
 */
using TalmeFen.Config;
using Newtonsoft.Json;
using System;

namespace TalmeFen.Models
{
    public class AgentDataModel
    {
        [JsonProperty("type")]
        public string Type { get; set; }

        /// <summary>
        /// The JSON key approveConnection, not a key named after the property, sets AgentEnabled.
        /// </summary>
        [JsonProperty("approveConnection")]
        public bool AgentEnabled { get; set; }

        public bool GlobalArriveEnabled
        {
            // True only for the exact, case-sensitive string "yes"; a missing site, install or
            // value gives false.
            get => Site?.Install?.MobileEnabled == "yes";
        }

        public ClinicalSystemId? ClinicalSystem
        {
            // Null when organisationSettings is absent, otherwise the organisation's
            // clinicalSystem value.
            get => OrganisationSettings?.ClinicalSystem;
        }

        [JsonProperty("touchSite")]
        public TouchSiteModel Site { get; set; }

        [JsonProperty("organisationSettings")]
        public OrganisationSettingsModel OrganisationSettings { get; set; }


        /// <summary>
        /// Read from the agentSettings key; holds connection details such as address, database,
        /// user, password and site code, with Port typed as a string.
        /// </summary>
        [JsonProperty("agentSettings")]
        public ClinicalSystemSettingsModel ClinicalSettings { get; set; }

        public class TouchSiteModel
        {
            [JsonProperty("install")]
            public TouchInstallModel Install { get; set; }

            public class TouchInstallModel
            {
                [JsonProperty("mobileEnabled")]
                public string MobileEnabled { get; set; }
            }
        }

        public class OrganisationSettingsModel
        {
            [JsonProperty("clinicalSystem")]
            public ClinicalSystemId ClinicalSystem{ get; set; }

        }

        public class ClinicalSystemSettingsModel
        {
            [JsonProperty("updatedAt")]
            public string UpdatedAt { get; set; }

            [JsonProperty("ipAddress")]
            public string IP { get; set; }

            [JsonProperty("databaseName")]
            public string DB { get; set; }

            [JsonProperty("username")]
            public string User { get; set; }

            [JsonProperty("password")]
            public string Password { get; set; }

            [JsonProperty("siteCode")]
            public string SiteCode { get; set; }

            [JsonProperty("port")]
            public string Port { get; set; }
        }
    }
}
