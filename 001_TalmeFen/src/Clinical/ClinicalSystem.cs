/*
 * Connects the agent to a clinical system API and runs appointment look-ups and patient arrivals
 * against it on thread-pool tasks. The constructor turns the agent's clinical settings into a
 * connection parameter set and wires a one-shot reconnect timer to Connect. A failed Connect
 * starts that timer, so retries repeat each minute until one succeeds or the object is disposed.
 * The operations turn exceptions into a response with Success false and the error message, log
 * them locally and post them to the client logs API. Dispose cancels pending connects, disposes
 * the timer and tears down the API.
 */
using calvovio.library;
using calvovio.library.enums;
using System.Collections.Specialized;
using TalmeFen.Api;
using TalmeFen.Clinical.Models;
using TalmeFen.Config;
using TalmeFen.Models.AgentDataModel;
using TalmeFen.Services;
using TalmeFen.Utility;
using Facade;
using Newtonsoft.Json;
using static System.Net.Mime.MediaTypeNames;
using calvovio.library.domain;
using TalmeFen.Api.GraphQLModels;

namespace TalmeFen.Clinical
{
    public class ClinicalSystem : IClinicalSystem
    {
        private readonly IClinicalAPI theApi;
        private bool disposedValue;
        /// <summary>
        /// Built once in the constructor and passed unchanged to every Setup attempt, so settings
        /// changed on the agent afterwards are not picked up by reconnects.
        /// </summary>
        private readonly StringDictionary connectionParams;
        private readonly IClinicalLoggingService loggingService;
        private readonly IStatusService statusService;
        private readonly ITimer reconnectTimer;
        /// <summary>
        /// Cancelled only in Dispose. Connect passes its token to Task.Run and checks it after
        /// Setup, so a disposed instance neither reports success nor restarts the timer.
        /// </summary>
        private readonly CancellationTokenSource reconnectTokenSource;
        private readonly IClientLogsApi clientLogsApi;
        private readonly IFormOpener formOpener;
        private readonly IRegisterService registerService;
        /// <summary>
        /// Set on the first missing-component failure, so the install prompt and registration run
        /// at most once per instance; later failures just rethrow.
        /// </summary>
        private bool comAsked;

        public event EventHandler Connected;
        public event EventHandler Disconnected;

        public bool IsConnected { get; private set; } = false;
        public ClinicalSystemId ApiId { get; private set; }

        public ClinicalSystem(
            IClinicalAPI api,
            IAgent agent,
            IClinicalLoggingService _loggingService,
            IStatusService _statusService,
            ITimer _timer,
            IClientLogsApi _clientLogsApi,
            AppSettings _appSettings,
            IAgentUpdateService agentUpdateService,
            IFormOpener _formOpener,
            IRegisterService _registerService)
        {
            theApi = api;
            loggingService = _loggingService;
            statusService = _statusService;
            clientLogsApi = _clientLogsApi;
            formOpener = _formOpener;
            registerService = _registerService;
            reconnectTokenSource = new CancellationTokenSource();
            reconnectTimer = _timer;
            reconnectTimer.Interval = 60 * 1000; // 1 min
            // With AutoReset false the timer fires once per Start, and only a failed Connect
            // starts it again, so retries stop after the first success.
            reconnectTimer.AutoReset = false;
            // The Task from Connect is discarded here, so a retry's outcome is seen only through
            // the events, status service and trace.
            reconnectTimer.Elapsed += (s, e) => Connect();
            var clinicalSettings = agent.AgentSettings.ClinicalSettings;
            // A missing clinical system falls back to unconfigured, which gives null supplier ids
            // below.
            ApiId = agent.AgentSettings.ClinicalSystem ?? ClinicalSystemId.unconfigured;

            // api_key and supplier_id both take the value from GetSupplierId, and db comes from
            // GetDb, so a site code replaces the database name.
            connectionParams = new StringDictionary
            {
                { "host", clinicalSettings.IP },
                { "db", GetDb(clinicalSettings) },
                { "uid",  clinicalSettings.User },
                { "pwd", clinicalSettings.Password },
                { "api_key", GetSupplierId(ApiId, _appSettings.UseTestApis) },
                { "supplier_id", GetSupplierId(ApiId, _appSettings.UseTestApis) },
                { "port", clinicalSettings.Port }
            };

            // Only APIs that implement persistent settings get these handlers. Reads return the
            // agent's DeviceId, and each persist stores the new value on the agent and writes the
            // agent file at once.
            if (theApi is IClinicalAPIPersistentSettings settingsApi)
            {
                settingsApi.GetSetting += (s, e) => e.value = agent.DeviceId;
                settingsApi.PersistSetting += (s, e) =>
                {
                    agent.DeviceId = e.value;
                    agentUpdateService.SaveAgentFile(agent);
                };
            }
        }

        private string GetDb(ClinicalSystemSettingsModel clinicalSettings)
        {
            // The site code wins whenever it is non-empty: DB "X" with SiteCode "" gives "X", and
            // with SiteCode "S1" gives "S1".
            var db = clinicalSettings.DB;

            // Allow SiteCode to be set instead of PCS database
            if (!string.IsNullOrEmpty(clinicalSettings.SiteCode))
            {
                db = clinicalSettings.SiteCode;
            }

            return db;
        }

        private string GetSupplierId(ClinicalSystemId apiId, bool useTestApis)
        {
            // The test flag picks one of two tables; any system other than emispcs, emisweb or
            // systmone, unconfigured included, maps to null in both.
            return useTestApis ? apiId switch
            {
                ClinicalSystemId.emispcs => "<TEST_EMISPCS_SUPPLIER_ID>",
                ClinicalSystemId.emisweb => "<TEST_EMISWEB_SUPPLIER_ID>",
                ClinicalSystemId.systmone => "<TEST_SYSTMONE_SUPPLIER_ID>",
                _ => null
            } : apiId switch
            {
                ClinicalSystemId.emispcs => "<EMISPCS_SUPPLIER_ID>",
                ClinicalSystemId.emisweb => "<EMISWEB_SUPPLIER_ID>",
                ClinicalSystemId.systmone => "<SYSTMONE_SUPPLIER_ID>",
                _ => null
            };
        }

        public Task Connect()
        {
            // The token is read once. Task.Run does not run the work at all if the token is
            // already cancelled when the task would start.
            var ct = reconnectTokenSource.Token;

            return Task.Run(() =>
            {
                try
                {
                    try
                    {
                        theApi.Setup(null, connectionParams); // this can be slow and need to be in task
                    }
                    catch (CalvovioComMissingException)
                    {
                        // Both branches rethrow, so the outer catch handles this like any other
                        // failure; the prompt and RegisterEmPaccWeb run only on the first
                        // missing-component error.
                        if (!comAsked)
                        {
                            comAsked = true;
                            formOpener.ShowMessageBox("An EMIS Web component is required in order to connect, do you want to install this now? This will require Admin privileges on your computer.", "TalmeFen: EMIS Web Component missing", MessageBoxButtons.OK);
                            registerService.RegisterEmPaccWeb();
                            throw;
                        }
                        else
                        {
                            throw;
                        }
                    }

                    if (ApiId == ClinicalSystemId.systmone)
                    {
                        theApi.staff_getcurrent();  // need to do this to get the TPP session
                    }

                    if (ct.IsCancellationRequested)
                    {
                        Program.TalmeFenTrace.TraceInformation($"Connect to clinical system cancelled");
                    }
                    // Throwing here lands in the outer catch, which sees the same cancellation and
                    // rethrows, so a disposed instance leaves without setting IsConnected or
                    // starting the timer.
                    ct.ThrowIfCancellationRequested();

                    IsConnected = true;
                    // Connected is raised on the thread-pool thread that runs this task, not on
                    // the caller's thread.
                    Connected?.Invoke(this, EventArgs.Empty);
                    
                    statusService.ClinicalSuccessStatus();
                    Program.TalmeFenTrace.TraceInformation($"Connected to clinical system");
                }
                catch (Exception ex)
                {
                    if (ct.IsCancellationRequested)
                    {
                        Program.TalmeFenTrace.TraceInformation($"Connect to clinical system cancelled");
                    }
                    // Once cancelled, any failure leaves as an OperationCanceledException and the
                    // timer is not restarted. Otherwise the timer starts before the state and
                    // events are updated.
                    ct.ThrowIfCancellationRequested();
                    reconnectTimer.Start();

                    IsConnected = false;
                    Disconnected?.Invoke(this, EventArgs.Empty);

                    statusService.ClinicalFailStatus($"Not connected: {ex.Message}");
                    Program.TalmeFenTrace.TraceWarning($"Failed to connect to clinical system: {ex}");
                }
            }, ct);
        }

        public Task<GetBookedAppointmentsResponse> GetBookedAppointments(GetBookedAppointmentsRequest request)
        {
            return Task.Run(() =>
            {
                // The response starts as a failure with a generic message, so only a completed API
                // call turns it into a success.
                var response = new GetBookedAppointmentsResponse
                {
                    Success = false,
                    ErrorMessage = "Unknown Error"
                };
                try
                {
                    Program.TalmeFenTrace.TraceInformation($"Getting booked appointments");
                    var result = theApi.get_booked_appointments(request.minsBefore, request.minsAfter);
                    response.Success = true;
                    response.Result = result;
                    response.ErrorMessage = null;
                    loggingService.AddLogEntry($"Getting booked appointments: Success");
                }
                catch (Exception ex)
                {
                    Program.TalmeFenTrace.TraceError($"Getting booked appointments: {ex}");
                    // The operation name and the whole request object go with the message to the
                    // client logs API.
                    clientLogsApi.Post(ex.Message, "get_booked_appointments", request);
                    response.ErrorMessage = ex.Message;
                    loggingService.AddLogEntry($"Getting booked appointments: {ex.Message}");
                }
                return response;
            });
        }

        public Task<ArrivePatientResponse> ArrivePatient(ArrivePatientRequest request)
        {
            return Task.Run(() =>
            {
                // AppointmentId starts as the input id, so a failed arrival still reports which
                // appointment it was for. On success it is replaced by the id arrive_patient
                // returns. Notes is not set here.
                var response = new ArrivePatientResponse
                {
                    Success = false,
                    AppointmentId = request.inputAppointmentId,
                    ErrorMessage = "Unknown Error"
                };
                try
                {
                    Program.TalmeFenTrace.TraceInformation($"Arriving patient");
                    var newAppointmentId = theApi.arrive_patient(request.inputPatientId, request.inputAppointmentId);
                    response.Success = true;
                    response.AppointmentId = newAppointmentId;
                    response.ErrorMessage = null;
                    loggingService.AddLogEntry($"Arriving patient: Success");
                }
                catch (Exception ex)
                {
                    Program.TalmeFenTrace.TraceError($"Arriving patient: {ex}");
                    clientLogsApi.Post(ex.Message, "arrive_patient", request);
                    response.ErrorMessage = ex.Message;
                    loggingService.AddLogEntry($"Arriving patient: {ex.Message}");
                }
                return response;
            });
        }

        public Task<PatientAppointmentsResponse> PatientAppointments(PatientAppointmentsRequest request)
        {
            return Task.Run(() =>
            {
                var response = new PatientAppointmentsResponse
                {
                    Success = false,
                    ErrorMessage = "Unknown Error"
                };
                try
                {
                    Program.TalmeFenTrace.TraceInformation($"Getting patients appointments");
                    var result = theApi.patient_appointments(request.PatientId, request.StartDate, request.EndDate);
                    response.Success = true;
                    response.Result = result;
                    response.ErrorMessage = null;
                    loggingService.AddLogEntry($"Getting patients appointments: Success");
                }
                catch (Exception ex)
                {
                    clientLogsApi.Post(ex.Message, "patient_appointments", request);
                    response.ErrorMessage = ex.Message;
                    loggingService.AddLogEntry($"Failed getting patients appointments: {ex.Message}");
                }
                return response;
            });
        }



        #region IDisposable
        /// <summary>
        /// The finalizer runs the same cleanup as Dispose, Teardown included, when Dispose was
        /// never called.
        /// </summary>
        ~ClinicalSystem()
        {
            Dispose(disposing: false);
        }

        public void Dispose()
        {
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // disposedValue makes repeated Dispose calls do nothing. Cancelling before the timer
            // is disposed means a Connect already running sees the cancellation and does not
            // restart the timer.
            if (!disposedValue)
            {
                reconnectTokenSource.Cancel();
                reconnectTokenSource.Dispose();
                reconnectTimer.Dispose();
                disposedValue = true;
                // Teardown runs after the flag is set, so if it throws, a second Dispose will not
                // try it again.
                theApi.Teardown();
            }
            
        }
        #endregion
    }



}
