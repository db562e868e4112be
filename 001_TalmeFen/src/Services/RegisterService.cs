/*
 * Starts an installer executable from the running process's folder and asks the shell to elevate
 * it with the "runas" verb.
 */
using TalmeFen.Utility;
using System;

namespace TalmeFen.Services
{
    public class RegisterService : IRegisterService
    {
        public RegisterService()
        { }

        public void RegisterEmPaccWeb()
        {
            var process = Facade.ProcessFactory.CreateNew();
            // Evvovel Setup.exe is expected beside the running executable.
            process.StartInfo.FileName = System.IO.Path.GetDirectoryName(Facade.Environment.ProcessPath) + @"\Evvovel Setup.exe";

            //Run process as admin
            process.StartInfo.UseShellExecute = true;
            // The runas verb is honoured only through the shell, which is why UseShellExecute is
            // set to true above.
            process.StartInfo.Verb = "runas";
            process.Start();
            
        }
    }
}
