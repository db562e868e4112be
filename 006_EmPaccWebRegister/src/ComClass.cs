using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace EmPaccWebRegister
{
    static class ComClass
    {
        // The type to create for a COM class id. Off Windows there is no COM: the class of the
        // program whose Guid fits is created instead, as an unregistered class when none does.
        public static Type FromClsid(Guid clsid)
        {
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                return Type.GetTypeFromCLSID(clsid);
            }
            foreach (AssemblyName name in Assembly.GetEntryAssembly().GetReferencedAssemblies())
            {
                Assembly.Load(name);
            }
            Type found = AppDomain.CurrentDomain.GetAssemblies().SelectMany(a => a.GetTypes())
                .FirstOrDefault(t => t.IsClass && t.IsDefined(typeof(GuidAttribute), false) && t.GUID == clsid);
            if (found == null)
            {
                throw new COMException("Class not registered (REGDB_E_CLASSNOTREG)");
            }
            return found;
        }
    }
}
