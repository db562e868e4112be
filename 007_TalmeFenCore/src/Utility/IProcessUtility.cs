/*
 * Separates building a process (CreateNew, set StartInfo, then Start) from launching one directly
 * through the factory overloads.
 */
using System.Diagnostics;

namespace TalmeFen.Core.Utility;

public interface IProcessUtility
{
    ProcessStartInfo StartInfo { get; set; }

    bool Start();
}

public interface IProcessFactory
{
    IProcessUtility CreateNew();
    void Start(string command, string arguments);
    void Start(ProcessStartInfo startInfo);
}
