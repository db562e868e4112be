using System.Diagnostics;
using System.Reflection;

namespace TalmeFen.Core.Utility;

public class EnvironmentUtility: IEnvironmentUtility
{
    /// <summary>
    /// The program's own file: the entry assembly's, which under Mono (where the process file is
    /// the runtime) is still the program. GetEntryAssembly can be null, and the null-forgiving
    /// operator only silences the warning, so callers may still receive null.
    /// </summary>
    public string ProcessPath { get { return Assembly.GetEntryAssembly()?.Location!; } }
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
