using System.Diagnostics;
using System.Reflection;

namespace TalmeFen.Core.Utility;

public class EnvironmentUtility: IEnvironmentUtility
{
    /// <summary>
    /// Environment.ProcessPath can be null, and the null-forgiving operator only silences the
    /// warning, so callers may still receive null.
    /// </summary>
    public string ProcessPath { get { return Environment.ProcessPath!; } }
    public string MachineName { get { return Environment.MachineName; } }
    public string Version { get { return Environment.Version.ToString(); } }

    
    public string GetFileVersion(string fileName)
    {
        // FileVersion is null when the file carries no version resource; a missing file throws
        // FileNotFoundException.
        return FileVersionInfo.GetVersionInfo(fileName).FileVersion!;
    }
    
    
    public string GetExecutingAssemblyLocation()
    {
        return Assembly.GetExecutingAssembly().Location;
    }
    
    public void Exit(int exitCode)
    {
        Environment.Exit(exitCode);
    }
}
