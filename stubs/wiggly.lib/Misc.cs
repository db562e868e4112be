// Stand-in for the wiggly.lib utility library (not to be had here): Misc, only what this project calls.
using System;

namespace wiggly.lib
{
    public static class Misc
    {
        /// <summary>
        /// 32 or 64: the width of a pointer in the running process.
        /// </summary>
        public static int BitnessOfProcess()
        {
            return IntPtr.Size * 8;
        }
    }
}
