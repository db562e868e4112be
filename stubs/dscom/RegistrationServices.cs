// Stand-in for dSPACE.Runtime.InteropServices (dscom), which is not served here: registering a .NET
// type as a COM class for clients of this process. There is no COM here; the registration is kept
// in a table, by class id.
using System;
using System.Collections.Generic;

namespace dSPACE.Runtime.InteropServices
{
    public class RegistrationServices
    {
        private static readonly Dictionary<int, KeyValuePair<Guid, Type>> Registered = new Dictionary<int, KeyValuePair<Guid, Type>>();
        private static int _lastCookie;

        /// <summary>Registers the type under the class id; returns the cookie that revokes it.</summary>
        public int RegisterTypeForComClients(Type type, ref Guid g)
        {
            if (type == null) throw new ArgumentNullException("type");
            lock (Registered)
            {
                Registered.Add(++_lastCookie, new KeyValuePair<Guid, Type>(g, type));
                return _lastCookie;
            }
        }
    }
}
