using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace calvovio.library
{
    internal static class ComClass
    {
        // The type to create for a COM class id. Off Windows there is no COM: the class whose Guid
        // fits, among the assemblies this library references, is created instead (as CreateObject
        // does here); none fitting is an unregistered class.
        public static Type FromClsid(Guid clsid)
        {
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                return Type.GetTypeFromCLSID(clsid);
            }
            Type found = typeof(ComClass).Assembly.GetReferencedAssemblies().Select(Assembly.Load).Where(a => !a.GlobalAssemblyCache).SelectMany(a => a.GetTypes())
                .FirstOrDefault(t => t.IsClass && t.IsDefined(typeof(GuidAttribute), false) && t.GUID == clsid);
            if (found == null)
            {
                throw new COMException("Class not registered (REGDB_E_CLASSNOTREG)");
            }
            return found;
        }
    }
}
