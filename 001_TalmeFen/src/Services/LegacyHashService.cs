/*
 * Hashes a string to a 32-bit integer by passing its ASCII bytes to the Windows Shlwapi HashData
 * function with a 4-byte output buffer. Null or empty input yields null.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace TalmeFen.Services
{
    public class LegacyHashService : ILegacyHashService
    {
        [DllImport("Shlwapi.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
        internal static extern int HashData(byte[] pbData, int cbData, byte[] piet, int outputLen);

        public Int32? Hash(string pStr)
        {
            if (string.IsNullOrEmpty(pStr))
                return null;

            // ASCII encoding turns each non-ASCII character into '?', so strings that differ only
            // in such characters hash the same.
            var bytes = Encoding.ASCII.GetBytes(pStr);
            var outputBuffer = new byte[4];
            HashData(bytes, bytes.Length, outputBuffer, 4);
            // BitConverter reads the four bytes in the machine's byte order.
            return BitConverter.ToInt32(outputBuffer, 0);
        }
    }
}
