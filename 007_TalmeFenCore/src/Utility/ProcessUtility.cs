/*
 * Backs the process interfaces with System.Diagnostics.Process: ProcessUtility forwards its
 * explicit interface members to inherited Process members, while ProcessFactory creates instances
 * or launches processes.
 */
using System.Diagnostics;

namespace TalmeFen.Core.Utility;

public class ProcessUtility:Process, IProcessUtility
{
    ProcessStartInfo IProcessUtility.StartInfo
    {
        get => StartInfo;
        set => StartInfo = value;
    }

    /// <summary>
    /// StartInfo needs a file name first; otherwise Process.Start throws.
    /// </summary>
    bool IProcessUtility.Start()
    {
        return Start();
    }
}

public class ProcessFactory: IProcessFactory
{
    public IProcessUtility CreateNew()
    {
        return new ProcessUtility();
    }

    /// <summary>
    /// The Process that Process.Start returns is dropped, so callers get no handle to it.
    /// </summary>
    public void Start(string command, string arguments)
    {
        Process.Start(command, arguments);
    }

    public void Start(ProcessStartInfo startInfo)
    {
        Process.Start(startInfo);
    }
}
