/*
 * Ensures the PatientAccessEMISWeb COM class is registered, by trying to create it through its
 * CLSID and, if COM reports it unregistered, copying Em_Pacc_WEB.dll from the executable's folder
 * to a fixed folder and registering it there. Access failures relaunch the program elevated once.
 */
using Em_Pacc_WEB;

using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace EmPaccWebRegister
{
    class Program
    {
        static void Main(string[] args)
        {
            try
            {
                try
                {
                    Activator.CreateInstance(ComClass.FromClsid(typeof(PatientAccessEMISWeb).GUID));
                }
                catch (COMException e)
                {
                    if (e.Message.Contains("REGDB_E_CLASSNOTREG"))
                    {
                        // If the System folder is C:\Windows\System32, the root is "C:\", giving
                        // C:\EMIS\PartnerAPI.
                        string register_dir = Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)) + @"EMIS\PartnerAPI";
                        string exe_dir = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
                        // The leading backslash joins this name to directory paths that lack a
                        // trailing separator.
                        string em_pacc_web_location = @"\Em_Pacc_WEB.dll";

                        Directory.CreateDirectory(register_dir);
                        File.Copy(exe_dir + em_pacc_web_location, register_dir + em_pacc_web_location, true);

                        Assembly newAssembly = Assembly.LoadFile(register_dir + em_pacc_web_location);
                        RegistrationServices registrationServices = new RegistrationServices();
                        // SetCodeBase records the copied DLL's path so COM can load it from there.
                        registrationServices.RegisterAssembly(newAssembly, AssemblyRegistrationFlags.SetCodeBase);
                    }
                }
            }
            catch (UnauthorizedAccessException e)
            {
                // The elevated instance gets -retry, so a second access failure is rethrown
                // instead of relaunching forever.
                if (args.Contains("-retry"))
                {
                    throw e;
                }

                Process proc = new Process();
                proc.StartInfo.FileName = Process.GetCurrentProcess().MainModule.FileName;
                proc.StartInfo.Arguments = "-retry";
                proc.StartInfo.UseShellExecute = true;
                // The runas verb, which needs UseShellExecute, requests elevation; this instance
                // does not wait for the child.
                proc.StartInfo.Verb = "runas";
                proc.Start();
            }
        }
    }
}
