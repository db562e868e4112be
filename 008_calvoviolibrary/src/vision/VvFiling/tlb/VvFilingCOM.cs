/*
 * Declares COM interop types for a filing component: a result enum and the IVisionFiling interface
 * with its single File call.
 */
using System.Runtime.InteropServices;

namespace vision.VvFiling.tlb
{
    #region Enumerations

    [TypeIdentifier("3b5250c3-b73c-11d5-8dd5-00a0c94c7a2a", "vision.VvFiling.tlb.VvFilingResultConstants")]
    public enum VvFilingResultConstants
    {
        /// <summary>
        /// This is the only negative code; the other values report a filing or login outcome.
        /// </summary>
        VVFILING_ERROR_CREATING_XML30_DOCUMENT = -1,
        VVFILING_NO_ITEMS_FILED = 0,
        VVFILING_ALL_ITEMS_FILED = 1,
        VVFILING_SOME_ITEMS_FILED = 2,
        VVFILING_LOGIN_SUCCESS = 3,
        VVFILING_LOGIN_FAILED = 4
    }
    #endregion

    #region Interface: IVisionFiling

    [ComImport]
    [Guid("3B5250D0-B73C-11D5-8DD5-00A0C94C7A2A")]
    [TypeIdentifier]
    public interface IVisionFiling
    {
        /// <summary>
        /// Both strings cross as BSTRs, with the request going in and the result text coming back
        /// through the out parameter alongside the status enum.
        /// </summary>
        [DispId(1)]
        VvFilingResultConstants File([In, MarshalAs(UnmanagedType.BStr)] string strRequest, 
                [Out, MarshalAs(UnmanagedType.BStr)] out string strResult);
    }
    #endregion
}
