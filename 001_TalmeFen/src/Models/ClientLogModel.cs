/*
 * Error report record whose property names serialize as written; type defaults to AGENT_ERROR and
 * the other fields are left for the caller to set.
 */
using TalmeFen.Config;
using System;

namespace TalmeFen.Models
{
    public class ClientLogModel
    {
        public string type { get; set; } = "AGENT_ERROR";
        public DateTime datetime { get; set; }
        public int wcms_id { get; set; }
        public string method { get; set; }
        public string request { get; set; }
        public string error { get; set; }
        public ClinicalSystemId api_id { get; set; }
        public string agent_version { get; set; }
    }
}
