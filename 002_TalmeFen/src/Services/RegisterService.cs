/*
 * Launches the setup executable beside the running process through the shell with the runas verb,
 * so Windows asks for elevation.
 */
using Microsoft.Extensions.DependencyInjection;

namespace TalmeFen.Services;

public class RegisterService : IRegisterService
{
    public void RegisterEmPaccWeb()
    {
        Core.Utility.IProcessUtility proc = Facade.ProcessFactory.CreateNew();
        proc.StartInfo.FileName = Path.GetDirectoryName(Facade.Environment.ProcessPath) + "\\Example Setup.exe";
        proc.StartInfo.UseShellExecute = true;
        proc.StartInfo.Verb = "runas";
        proc.Start();
    }
}
