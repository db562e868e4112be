/*
 * Error log entry; type defaults to AGENT_ERROR, and method and error must be set on creation.
 */
using System;

namespace TalmeFen.Models;

public class ClientLogModel
{
    public string type { get; set; } = "AGENT_ERROR";
    public DateTime datetime { get; set; }
    public int? wcms_id { get; set; }
    public required string method { get; set; }
    public required string error { get; set; }
    public string? agent_version { get; set; }
}
