/*
 * Process contract: StartInfo is set before Start, which reports whether a process began.
 */
using System.Diagnostics;

namespace TalmeFen.Utility
{
    public interface IProcessUtility
    {
        ProcessStartInfo StartInfo { get; set; }
        bool Start();
    }
}
