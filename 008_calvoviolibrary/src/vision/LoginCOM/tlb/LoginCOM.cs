/*
 * Declares COM interop types for a login component: a result enum, an ordering enum and the
 * IVisionLogin interface, whose methods are called by dispatch ID.
 */
using System.Runtime.InteropServices;

namespace vision.LoginCOM.tlb
{
    #region Enumerations

    /// <summary>
    /// The type library GUID plus the full type name let embedded copies of this enum in separate
    /// assemblies count as one type.
    /// </summary>
    [TypeIdentifier("f14190b1-05c3-11d6-9dc2-00a0c94c7a2a", "vision.LoginCOM.tlb.VisionLoginResultConstants")]
    public enum VisionLoginResultConstants
    {
        VISION_LOGIN_FAILED = 0,
        VISION_LOGIN_SUCCESS = 1
    }

    [TypeIdentifier("f14190b1-05c3-11d6-9dc2-00a0c94c7a2a", "vision.LoginCOM.tlb.VisionAppOrder")]
    public enum VisionAppOrder
    {
        VISION_APP_ORDER_ALL = 1,
        VISION_APP_ORDER_FIRST = 2,
        VISION_APP_ORDER_LAST = 3
    }
    #endregion

    #region Interface: IVisionLogin

    [ComImport]
    [Guid("F14190C0-05C3-11D6-9DC2-00A0C94C7A2A")]
    [TypeIdentifier]
    public interface IVisionLogin
    {
        /// <summary>
        /// Dispatch IDs must match the COM server's numbering rather than the order of declaration.
        /// </summary>
        [DispId(1)]
        VisionLoginResultConstants Login();

        [DispId(2)]
        void Logout();

        /// <summary>
        /// The BSTR that the server returns is converted into a .NET string.
        /// </summary>
        [DispId(5)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetVisionUserDetails();
    }
    #endregion
}
