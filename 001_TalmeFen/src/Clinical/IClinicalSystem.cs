/*
 * Contract for a disposable clinical system backend, identified by ApiId. It connects, reports
 * connection changes through Connected and Disconnected, raises activation and patient call-in
 * events, and runs appointment, patient, staff and location operations as awaited request and
 * response calls. StepDownAgent is a settable delegate taking StepDownAgentEventArgs and returning
 * Task<bool>, so unlike an event it yields a result.
 */
using System;
using System.Threading.Tasks;
using calvovio.library;
using TalmeFen.Clinical.Models;
using TalmeFen.Config;
using TalmeFen.Models.EventArgs;

namespace TalmeFen.Clinical
{
    public interface IClinicalSystem: IDisposable
    {
        ClinicalSystemId ApiId { get; }
        bool IsConnected { get; }
        event EventHandler Connected;
        event EventHandler Disconnected;
        event EventHandler<ActivationRequiredEventArgs> ActivationRequired;
        event EventHandler<PatientCallInEventArgs> PatientCallIn;
        /// <summary>
        /// Being a property, assigning it replaces any earlier handler, whereas the events above
        /// collect every subscriber.
        /// </summary>
        Func<StepDownAgentEventArgs, Task<bool>> StepDownAgent { get; set; }
        Task Connect();
        Task<AppointmentListResponse> GetBookedAppointments(GetBookedAppointmentsRequest request);
        Task<AppointmentListResponse> GetBookedAppointmentsByDate(GetBookedAppointmentsByDateRequest request);
        Task<ArrivePatientResponse> ArrivePatient(ArrivePatientRequest request);
        Task<AppointmentListResponse> PatientAppointments(PatientAppointmentsRequest request);
        /// <summary>
        /// StaffList, GetLocations and GetAppointmentSlotTypes take no request object; the other
        /// queries each take their own request type.
        /// </summary>
        Task<StaffListResponse> StaffList();
        Task<GetPatientDetailsResponse> GetPatientDetails(GetPatientDetailsRequest request);
        Task<CancelAppointmentResponse> CancelAppointment(CancelAppointmentRequest request);
        Task<AttachResponse> Attach(AttachRequest request);
        Task<AppointmentListResponse> GetCompletedAppointments(GetCompletedAppointmentsRequest request);
        Task<AppointmentListResponse> GetAvailableAppointments(GetAvailableAppointmentsRequest request);
        Task<BookAppointmentResponse> BookAppointment(BookAppointmentRequest request);
        Task<GetLocationsResponse> GetLocations();
        Task<GetAppointmentSlotTypesResponse> GetAppointmentSlotTypes();
    }
}
