/*
 * Puts machine, runtime and file-version lookups and process exit behind one substitutable
 * interface.
 */
namespace TalmeFen.Core.Utility;

public interface IEnvironmentUtility
{
    string ProcessPath { get; }
    string MachineName { get; }
    string Version { get; }

    string GetFileVersion(string fileName);
    string GetExecutingAssemblyLocation();
    
    void Exit(int exitCode);
}
