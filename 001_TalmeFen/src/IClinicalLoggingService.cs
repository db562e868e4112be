/*
 * Contract that records log entries, optionally flagged as errors, and raises NewLogEntry with a
 * string.
 */
using System;
using Newtonsoft.Json;
using TalmeFen.Config;
using TalmeFen.Utility;

namespace TalmeFen
{
    public interface IClinicalLoggingService
    {
        event EventHandler<string> NewLogEntry;

        void AddLogEntry(string entry, bool isError = false);
    }
}
