// Stand-in for the EMIS PCS PatientAccess COM library (EM_PACC), which is not to be had here.
// It holds only what this project calls; there is no COM, so the class is found by its Guid.
// It takes the same calls and answers as the EMIS Web partner API's stand-in (stubs/Em_Pacc_WEB).
using System.Runtime.InteropServices;

namespace EM_PACC
{
    [ComVisible(true), Guid("C005A110-81AE-4989-8167-AF71508BDCC6"), ClassInterface(ClassInterfaceType.None)]
    public class PatientAccess_20100519 : Em_Pacc_WEB.PatientAccessEMISWeb
    {
        protected override string ProductName => "EMIS PCS";
    }
}
