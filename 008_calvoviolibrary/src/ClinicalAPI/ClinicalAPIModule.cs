using System;

namespace calvovio.library.ClinicalAPI
{
    /// <summary>
    /// Picks the IClinicalAPI implementation for an identifier. A module, so Visual Basic callers
    /// reach FromId and IsSupportedId through the namespace alone.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class ClinicalAPIModule
    {
        /// <summary>
        /// A new, not yet set up, API object for the system; an unsupported id throws.
        /// </summary>
        public static IClinicalAPI FromId(identifiers id)
        {
            switch (id)
            {
                case identifiers.EMIS_WEB:
                    return new EMIS_Web_API();
                case identifiers.EMIS_PCS:
                    return new EmisPcsApi();
                case identifiers.TPP_SystmOne:
                    return new TPP_SystmOne_GPSOC_Desktop_API();
                case identifiers.Mock:
                    return new Mock_API();
                case identifiers.Vision:
                case identifiers.Vision_Aeros:
                    return new INPS_Vision_API();
                default:
                    throw new NotSupportedException("Clinical system not supported: " + id.ToString());
            }
        }

        public static bool IsSupportedId(identifiers id)
        {
            switch (id)
            {
                case identifiers.EMIS_WEB:
                case identifiers.EMIS_PCS:
                case identifiers.TPP_SystmOne:
                case identifiers.Mock:
                case identifiers.Vision:
                case identifiers.Vision_Aeros:
                    return true;
                default:
                    return false;
            }
        }
    }
}
