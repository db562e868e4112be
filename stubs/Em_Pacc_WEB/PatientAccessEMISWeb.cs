// Stand-in for the EMIS Web partner API COM library (Em_Pacc_WEB.dll), which is not to be had here.
// It holds only what this project calls; there is no COM, so the class is found by its Guid.
using System.Runtime.InteropServices;

namespace Em_Pacc_WEB
{
    [ComVisible(true), Guid("5B0D3C41-7A3E-4E5C-9C1B-2F6A1D0E8B21")]
    public interface IPatientAccessEmisWeb
    {
    }

    [ComVisible(true), Guid("0F4E2A63-91C8-4B7D-A5E2-6C3B8D9F1A07"), ClassInterface(ClassInterfaceType.None)]
    public class PatientAccessEMISWeb : IPatientAccessEmisWeb
    {
    }
}
