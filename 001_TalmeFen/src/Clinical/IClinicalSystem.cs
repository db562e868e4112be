using System;
using System.Threading.Tasks;
using TalmeFen.Clinical.Models;
using TalmeFen.Config;

namespace TalmeFen.Clinical
{
    /// <summary>
    /// Connected and Disconnected let callers track IsConnected changes without polling it.
    /// </summary>
    public interface IClinicalSystem: IDisposable
    {
        ClinicalSystemId ApiId { get; }
        bool IsConnected { get; }
        event EventHandler Connected;
        event EventHandler Disconnected;
        /// <summary>
        /// Call Connect before the appointment and arrival requests.
        /// </summary>
        Task Connect();
        Task<GetBookedAppointmentsResponse> GetBookedAppointments(GetBookedAppointmentsRequest request);
        Task<ArrivePatientResponse> ArrivePatient(ArrivePatientRequest request);
        Task<PatientAppointmentsResponse> PatientAppointments(PatientAppointmentsRequest request);
    }
}
