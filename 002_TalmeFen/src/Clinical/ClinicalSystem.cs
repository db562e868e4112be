/*
 * Wraps an IClinicalAPI connection. Connect runs the API setup on a background task, using
 * parameters built once in the constructor from agent settings. On success it raises Connected. On
 * failure, HandleConnectError and Disconnect raise Disconnected and start a one-minute timer that
 * calls Connect again. For ClinicalSystemId.systmone, a five-second timer polls is_active and
 * disconnects when it reports false. Each request method hands a lambda to MakeCall, which runs it
 * on the thread pool, turns exceptions into a failed response, retries once on certain message
 * texts, and logs the duration of each attempt.
 */
using calvovio.library;
using calvovio.library.domain;
using TalmeFen.Clinical.Models;
using TalmeFen.Config;
using static TalmeFen.Models.AgentDataModel;
using TalmeFen.Utility;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;
using System.Collections.Specialized;
using Newtonsoft.Json;
using TalmeFen.Core.Models;
using TalmeFen.Api;
using TalmeFen.Models.EventArgs;
using TalmeFen.Services;

namespace TalmeFen.Clinical
{

    public class ClinicalSystem : IClinicalSystem, IDisposable
	{
        private readonly IClinicalAPI clinicalApi;
        private bool disposedValue;
        /// <summary>
        /// Built once in the constructor and passed to Setup on every Connect; HandleConnectError
        /// reads host, db and supplier_id back from it for the activation event.
        /// </summary>
        private readonly StringDictionary connectionParams;

        private readonly IClinicalLoggingService loggingService;
        private readonly IStatusService statusService;
        private readonly ITimer reconnectTimer;
		private readonly ITimer stateTimer;
		/// <summary>
		/// Dispose cancels and disposes this source, so reading Token in a later Connect throws
		/// ObjectDisposedException and Connect returns at once.
		/// </summary>
		private readonly CancellationTokenSource reconnectTokenSource = new();
		private readonly IIm1TransactionsApi im1TransactionsApi;
		private readonly IRegisterService registerService;

		/// <summary>
		/// Set on the first missing-COM failure; if that failure comes again while this is already
		/// set, it is rethrown into HandleConnectError.
		/// </summary>
		private bool comAsked;


		public event EventHandler? Connected;
        public event EventHandler? Disconnected;
        public event EventHandler<ActivationRequiredEventArgs>? ActivationRequired;
		public event EventHandler<PatientCallInEventArgs>? PatientCallIn;
		/// <summary>
		/// MakeCall awaits this for two connection error texts and copies its bool into the
		/// response's ShouldRetry; when it is null, ShouldRetry stays false.
		/// </summary>
		public Func<StepDownAgentEventArgs, Task<bool>>? StepDownAgent {get;set;}

        /// <summary>
        /// Set true only at the end of a successful Connect, and set false by Disconnect.
        /// </summary>
        public bool IsConnected { get; private set;} = false;

        public ClinicalSystemId ApiId { get; private set; }

        public Task Connect()
        {
			// Reading the token can throw after Dispose, which is how a timer-driven Connect after
			// disposal becomes a no-op.
			CancellationToken ct;
			try
			{
				ct = reconnectTokenSource.Token;
			}
			catch (ObjectDisposedException)
			{
				return Task.CompletedTask;
			}
			// Passing ct makes a task cancelled before it starts never run, and makes the rethrow
			// in HandleConnectError end the task as cancelled rather than faulted.
			return Task.Run(() =>
			{
				try
				{
					// The state timer is stopped during setup and restarted only after the
					// systmone check below succeeds, so is_active is never polled mid-connect.
					stateTimer.Stop();
					statusService.ClinicalProgressStatus();

					try
					{
						clinicalApi.Setup(null, connectionParams);
					}
					catch (CalvovioComMissingException)
					{
						// On the first occurrence the process requests re-registration and then
						// ends with exit code 1.
						if (!comAsked)
						{
							//com has been removed (not available), ask user to reinstall wsemispaccwb
							comAsked = true;
							registerService.RegisterEmPaccWeb();

							//we can't run now, need to wait for an update
							Environment.Exit(1);
						}
						else
						{
							//com is not there even after ask, propagate error
							throw;
						}
					}

					// A throw from staff_getcurrent goes to the outer catch, so the state timer
					// starts only after this check passes.
					if (ApiId == ClinicalSystemId.systmone)
					{
						//we can't detect if systmone is force closed, so set up state timer to check current staff member is available
						//it's throws an exception if systm one has been killed
						clinicalApi.staff_getcurrent();
						stateTimer.Start();
					}


					if (ct.IsCancellationRequested)
					{
						Facade.Log.LogInformation("Connect to clinical system cancelled");
					}

					// On cancellation, Connected is never raised; HandleConnectError rethrows
					// before Disconnect, so no reconnect is scheduled.
					ct.ThrowIfCancellationRequested();


					// A success cancels any pending one-minute reconnect.
					reconnectTimer.Stop();
					IsConnected = true;
					Connected?.Invoke(this, EventArgs.Empty);
					statusService.ClinicalSuccessStatus();

					Facade.Log.LogInformation("Connected to clinical system");
				}
				catch (Exception ex)
				{
                    HandleConnectError(ex, ct);
				}

			}, ct);
        }

        /// <summary>
        /// Raises ActivationRequired when the message contains the activation text, matched
        /// case-insensitively, and still disconnects afterwards. When ct is cancelled it rethrows
        /// before Disconnect, so the reconnect timer is not restarted. Otherwise Disconnect
        /// restarts it, so failed connects repeat about once a minute.
        /// </summary>
        private void HandleConnectError(Exception ex, CancellationToken ct)
        {
            if (ct.IsCancellationRequested)
            {
                Facade.Log.LogInformation("Connect to clinical system cancelled");
            }

            if (ex.Message.Contains("unable to activate product", StringComparison.CurrentCultureIgnoreCase))
            {
                ActivationRequired?.Invoke(this, new ActivationRequiredEventArgs(new ActivateEmisMessage()
                {
                    ClinicalId = (calvovio.library.ClinicalAPI.identifiers)ApiId,
                    Host = connectionParams["host"] ?? "",
                    Db = connectionParams["db"] ?? "",
                    SupplierId = connectionParams["supplier_id"] ?? ""
                }));
            }

            ct.ThrowIfCancellationRequested();

            Disconnect(ex.Message);
            Facade.Log.LogWarning(ex, "Failed to connect to clinical system");
        }

        public ClinicalSystem(IClinicalAPI api,
			IAgent agent,
            IClinicalLoggingService _loggingService,
            IStatusService _statusService,
            ITimerFactory _timerFactory,
			IIm1TransactionsApi _im1TransactionsApi,
            IOptions<AppSettings> options,
			IAgentUpdateService agentUpdateService,
			IRegisterService _registerService)
		{
			var c = options.Value;

			clinicalApi = api;
			loggingService = _loggingService;
			statusService = _statusService;
			im1TransactionsApi = _im1TransactionsApi;
			registerService = _registerService;

			// Runs every 5 s while started; Connect starts it only for ClinicalSystemId.systmone.
			stateTimer = _timerFactory.CreateNew();
			stateTimer.Interval = 5000; //5 seconds
			stateTimer.AutoReset = true;
			stateTimer.Elapsed += (s, e) =>
			{
				// When is_active returns false, the timer stops itself before Disconnect, so
				// Disconnect runs once per closure and the reconnect timer takes over.
				if (!clinicalApi.is_active())
				{
					stateTimer.Stop();
					Disconnect("SystmOne closed");
				}
			};

			// One-shot: Disconnect starts it and a successful Connect stops it. Its handler does
			// not await Connect, and a failed connect restarts it through Disconnect.
			reconnectTimer = _timerFactory.CreateNew();
			reconnectTimer.Interval = 60 * 1000; //1min
			reconnectTimer.AutoReset = false;
			reconnectTimer.Elapsed += (s, e) =>
			{
				Connect();
			};

			var clinicalSettings = agent.AgentSettings?.ClinicalSettings;
			// Missing agent settings give ClinicalSystemId.unknown, for which GetSupplierId
			// returns null.
			ApiId = agent.AgentSettings?.ClinicalSystem ?? ClinicalSystemId.unknown;

			// api_key and supplier_id are given the same value from GetSupplierId. Missing
			// settings leave the matching entries null.
			connectionParams = new StringDictionary
			{
				{"host", clinicalSettings?.IP },
				{"db", GetDb(clinicalSettings) },
				{"uid",  clinicalSettings?.User },
				{"pwd", clinicalSettings?.Password },
				{"api_key", GetSupplierId(ApiId, c.UseTestApis) },
				{"supplier_id", GetSupplierId(ApiId, c.UseTestApis) },
				{"port", clinicalSettings?.Port},
				{"msecs_between_get_patient_record_requests", "0" },
				{"require_ui", "false" }
			};

			//local cache of device id
			if (clinicalApi is IClinicalAPIPersistentSettings persistentSettings)
			{
				// The device id is read from the agent, and each value the API persists is written
				// back to the agent and saved to the agent file.
				persistentSettings.GetSetting += (s, e) => e.value = agent.DeviceId;
				persistentSettings.PersistSetting += (s, e) => 
				{
					agent.DeviceId = e.value;
					agentUpdateService.SaveAgentFile(agent);
				};
			}

			//start listing if supported
			try
			{
				// Call-in listening starts only for emisweb and mock. Failures are logged and do
				// not stop construction.
				if (ApiId == ClinicalSystemId.emisweb || ApiId == ClinicalSystemId.mock)
				{
					clinicalApi.listen_for_call_in();
				}
			}
			catch (NotImplementedException ex)
			{
				Facade.Log.LogInformation(ex, "Call in not available");
			}
			catch (Exception ex)
			{
				Facade.Log.LogError(ex, "Call in error");
			}

			clinicalApi.PatientCallIn += (s, e) => 
			{
				// The event is re-raised with this instance as sender, then a log entry is added.
				this.PatientCallIn?.Invoke(this, e);
				loggingService.AddLogEntry("Patient called in");
			};

            clinicalApi.PatientCallError += (s, e) =>
            {
                var exceptionMessage = e.GetException().Message;
                // Messages that contain "XML:" are logged as they are; any other message has the
                // exception's stack trace appended.
                exceptionMessage = exceptionMessage.Contains("XML:") ? exceptionMessage : exceptionMessage + " Stack trace: " + e.GetException().StackTrace;
                Facade.Log.LogError("Patient call in error: {message}", exceptionMessage);
                loggingService.AddLogEntry("Patient call in error: " + exceptionMessage, true);
            };
		}


		/// <summary>
		/// SiteCode replaces DB when it is non-empty. For example, DB "a" with SiteCode "b" gives
		/// "b", and DB "a" with SiteCode "" gives "a". Null settings give null.
		/// </summary>
		private static string? GetDb(ClinicalSystemSettingsModel? clinicalSettings)
		{
			string? db = clinicalSettings?.DB;

			//overwrite db with site code if it exists
			if (!string.IsNullOrEmpty(clinicalSettings?.SiteCode))
			{
				db = clinicalSettings.SiteCode;
			}

			return db;
		}

		/// <summary>
		/// Picks a fixed supplier id for emispcs, emisweb or systmone, from the test set when
		/// useTestApis is true; any other system gets null.
		/// </summary>
		private static string? GetSupplierId(ClinicalSystemId apiId, bool useTestApis)
		{
			string? supplierId;

			if (useTestApis)
			{
				supplierId = apiId switch
				{
					ClinicalSystemId.emispcs => "YOUR_EMISPCS_TEST_SUPPLIER_ID",
					ClinicalSystemId.emisweb => "YOUR_EMISWEB_TEST_SUPPLIER_ID",
					ClinicalSystemId.systmone => "YOUR_SYSTMONE_TEST_SUPPLIER_ID",
					_ => null,
				};
			}
			else
			{
				supplierId = apiId switch
				{
					ClinicalSystemId.emispcs => "YOUR_EMISPCS_SUPPLIER_ID",
					ClinicalSystemId.emisweb => "YOUR_EMISWEB_SUPPLIER_ID",
					ClinicalSystemId.systmone => "YOUR_SYSTMONE_SUPPLIER_ID",
					_ => null,
				};
			}

			return supplierId;
		}

		/// <summary>
		/// Request methods all follow this shape. The lambda's response is returned on success, and
		/// the name passed to MakeCall is what im1TransactionsApi logs for the call.
		/// </summary>
		public Task<AppointmentListResponse> GetBookedAppointments(GetBookedAppointmentsRequest request)
		{
			return MakeCall(() =>
			{
				var result = clinicalApi.get_booked_appointments(request.minsBefore, request.minsAfter);
				return new AppointmentListResponse() { Success = true, Result = result };
			}, nameof(clinicalApi.get_booked_appointments), "getting booked appointments", request);
		}

		public Task<AppointmentListResponse> GetBookedAppointmentsByDate(GetBookedAppointmentsByDateRequest request)
		{
			return MakeCall(() =>
			{
				var result = clinicalApi.get_booked_appointments_by_date(request.StartDate, request.EndDate, request.IncludeDetails, request.Filters?.ToCalvovio());
				return new AppointmentListResponse() { Success = true, Result = result };
			}, nameof(clinicalApi.get_booked_appointments_by_date), "getting booked appointments by date", request);
		}

		public Task<ArrivePatientResponse> ArrivePatient(ArrivePatientRequest request)
		{
			return MakeCall(() =>
			{
				var id = clinicalApi.arrive_patient(request.inputPatientId, request.inputAppointmentId);
				return new ArrivePatientResponse()
				{
					Success = true,
					AppointmentId = id,
				};
			}, nameof(clinicalApi.arrive_patient), "arriving patient", request);
		}

		public Task<AppointmentListResponse> PatientAppointments(PatientAppointmentsRequest request)
		{
			return MakeCall(() =>
			{
				var result = clinicalApi.patient_appointments(request.PatientId, request.StartDate, request.EndDate, request.IncludeDetailsForArrived);
				return new AppointmentListResponse() { Success = true, Result = result };
			}, nameof(clinicalApi.patient_appointments), "getting patients appointments", request);
		}

		public Task<StaffListResponse> StaffList()
		{
			return MakeCall(() =>
			{
				var result = clinicalApi.staff_list();
				return new StaffListResponse() { Success = true, StaffList = result };
			}, nameof(clinicalApi.staff_list), "getting staff list");
		}

		public Task<GetPatientDetailsResponse> GetPatientDetails(GetPatientDetailsRequest request)
		{
			return MakeCall(() =>
			{
				// A non-null Id is used directly; otherwise the NHS number is converted first.
				// Both API calls run inside the same MakeCall, so a failure in either gives the
				// same failed response.
				var localId = request.Id ?? clinicalApi.patient_nationalId_to_localId(request.NhsNumber);
				var details = clinicalApi.patient_demographic(localId, request.IncludeConsent);
				return new GetPatientDetailsResponse() { Success = true, Result = details };
			}, "patient_demographics", "getting patient details", request);
		}

		public Task<CancelAppointmentResponse> CancelAppointment(CancelAppointmentRequest request)
		{
			return MakeCall(() =>
			{
				var result = clinicalApi.cancel_appointment(request.PatientId, request.AppointmentId);
				// The response echoes request.AppointmentId; the value returned by
				// cancel_appointment is not used.
				return new CancelAppointmentResponse() { Success = true, Result = request.AppointmentId };
			}, nameof(clinicalApi.cancel_appointment), "cancelling appointment", request);
		}

		public Task<AttachResponse> Attach(AttachRequest request)
		{
			return MakeCall(() =>
			{
				var patientId = request.PatientId ?? clinicalApi.patient_nationalId_to_localId(request.NhsNumber);
				// Codes without their own scheme default to Read V2 for emispcs and to SNOMED CT
				// for every other system.
				var defaultCodeScheme = ApiId == ClinicalSystemId.emispcs ? "Read V2" : "SNOMED CT";
				var staffId = request.StaffId;
				var staffGuid = request.StaffGuid;

				// Select is deferred, so ParseCode runs only when codes is enumerated. Null Codes
				// or FreeText become empty sequences.
				var codes = request.Codes?.Select(c => ParseCode(c, defaultCodeScheme, request.DateAttached)) ?? [];
				var freeText = request.FreeText ?? [];

				// The current staff member is fetched only when both fields are empty; if just one
				// is given, the other is passed on as it is.
				if (string.IsNullOrEmpty(staffId) && string.IsNullOrEmpty(staffGuid))
				{
					//staff information has not been provided. Try use current staff
					var currentstaff = clinicalApi.staff_getcurrent();
					staffId = currentstaff.ID;
					staffGuid = currentstaff.GUID;
				}

				var staffInfo = new patient_attachment_info()
				{
					StaffId = staffId,
					StaffGUID = staffGuid,
					DateAttached = request.DateAttached,
					Heading = request.Heading
				};

				var result = clinicalApi.base_attach(patientId, staffInfo, freeText, codes);
				return new AttachResponse() { Success = true, Result = result };
			}, nameof(clinicalApi.attach), "attaching", request);

		}

		public Task<AppointmentListResponse> GetCompletedAppointments(GetCompletedAppointmentsRequest request)
		{
			return MakeCall(() =>
			{
				// An empty slot type is turned into null before the call.
				var slotType = string.IsNullOrEmpty(request.SlotType) ? null : request.SlotType;
				var result = clinicalApi.get_completed_appointments(request.StartDate, request.EndDate, slotType);
				return new AppointmentListResponse() { Success = true, Result = result };
			}, nameof(clinicalApi.get_completed_appointments), "getting completed appointments", request);

		}

		public Task<AppointmentListResponse> GetAvailableAppointments(GetAvailableAppointmentsRequest request)
		{
			return MakeCall(() =>
			{
				var page_size = 11;

				var result = clinicalApi.paginated_get_appointment_slots(request.StartDate, request.EndDate, request.SlotTypes, request.Locations, request.Clinicians, page_size);

				return new AppointmentListResponse() { Success = true, Result = result };
			}, nameof(clinicalApi.paginated_get_appointment_slots), "getting available appointments", request);

		}

		public Task<BookAppointmentResponse> BookAppointment(BookAppointmentRequest request)
		{
			return MakeCall(() =>
			{
				var id = clinicalApi.book_appointment(request.PatientId, request.StaffId, request.AppointmentId, request.StartDate);
				return new BookAppointmentResponse() { Success = true, Result = id };
			}, nameof(clinicalApi.book_appointment), "booking appointment", request);
		}

		/// <summary>
		/// Builds one coded_data per code, using the code's own Scheme or the default. CodeValue
		/// takes ReadCode only when the scheme is exactly "Read V2"; any other scheme takes
		/// SnomedCode. For example, an emispcs code with an empty Scheme uses ReadCode, while one
		/// with Scheme "SNOMED CT" uses SnomedCode.
		/// </summary>
		private static calvovio.library.domain.coded_data ParseCode(ClinicalCode c, string defaultCodeScheme, DateTime dateAttached)
		{
			var codeScheme = string.IsNullOrEmpty(c.Scheme) ? defaultCodeScheme : c.Scheme;

			var code = new calvovio.library.domain.coded_data()
			{
				AssignedDate = dateAttached,
				CodeScheme = codeScheme,
				CodeDescriptionId = c.DescriptionId,
				CodeValue = codeScheme == "Read V2" ? c.ReadCode : c.SnomedCode,
				CodeTerm = c.Term,
				FreeText = c.Notes,
				Value = c.Value,
				Units = c.Units,
			};

			return code;
		}

		public Task<GetLocationsResponse> GetLocations()
		{
			return MakeCall(() =>
			{
				// The property is read inside MakeCall, so a throw from the getter becomes a
				// failed response like any other call.
				var locations = clinicalApi.locations;
				return new GetLocationsResponse() { Success = true, Result = locations };
			}, "get_locations", "getting locations");
		}

		public Task<GetAppointmentSlotTypesResponse> GetAppointmentSlotTypes()
		{
			return MakeCall(() =>
			{
				var slotTypes = clinicalApi.appointment_slot_types;
				return new GetAppointmentSlotTypesResponse() { Success = true, Result = slotTypes };
			}, "get_appointment_slot_types", "getting appointment slot types");
		}

		/// <summary>
		/// Only an explicit Dispose cleans up. Cancelling the token stops an in-flight Connect, and
		/// disposing the timers prevents further polling or reconnects. After that, call-in
		/// listening is stopped and the API is torn down.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!disposedValue && disposing)
			{
				reconnectTokenSource.Cancel();
				reconnectTokenSource.Dispose();
				reconnectTimer.Dispose();
				stateTimer.Dispose();

				// Set before the API calls, so a throw from Teardown cannot make cleanup run a
				// second time. The finalizer does no cleanup.
				disposedValue = true;

				try
				{
					clinicalApi.stop_listening_for_call_in();

				}
				catch (NotImplementedException ex)
				{
					Facade.Log.LogInformation(ex, "Stop listening for call in not available");
				}
				catch (Exception ex)
				{
					Facade.Log.LogError(ex, "Stop listening for call in error");
				}

				clinicalApi.Teardown();
			}
		}

		~ClinicalSystem()
		{
			// Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
			Dispose(disposing: false);
		}

		public void Dispose()
		{
			// Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
			Dispose(disposing: true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Starts the reconnect timer before tearing down the API, so a reconnect stays scheduled
		/// even if Teardown throws. It is called by HandleConnectError, the state timer and
		/// MakeCall.
		/// </summary>
		private void Disconnect(string message)
		{
			reconnectTimer.Start();
			IsConnected = false;
			Disconnected?.Invoke(this, EventArgs.Empty);
			statusService.ClinicalFailStatus("Not connected: " + message);
			clinicalApi.Teardown();
		}


		/// <summary>
		/// Starts from a failed response with "Unknown Error", replaced by the lambda's result on
		/// success. A retry returns the nested call's result directly, so only the nested attempt
		/// is logged to im1TransactionsApi. For example, "Invalid SessionId" leads to Disconnect,
		/// then an awaited Connect, then one more call with shouldRetry false; a second failure
		/// there is returned as it is.
		/// </summary>
		private Task<Type> MakeCall<Type>(Func<Type> functionCall, string functionName, string functionVerb, object? request = null, bool shouldRetry = true)
			 where Type : AbstractClinicalResponse, new()
		{
			return Task.Run(async () =>
			{
				Type resultObj = new()
				{
					Success = false,
					ErrorMessage = "Unknown Error"
				};

				var startTime = DateTime.Now;
				Exception? exception = null;

				try
				{
					Facade.Log.LogInformation("{verb}", functionVerb);
					resultObj = functionCall();
					loggingService.AddLogEntry(functionVerb + ": Success");
				}
				catch (Exception ex)
				{
					exception = ex;
					var messageLower = ex.Message.ToLower();

					// IsRetryable is checked first, so a message matching both lists is retried
					// immediately, without a reconnect.
					if (IsRetryable(ex) & shouldRetry)
					{
						return await MakeCall(functionCall, functionName, functionVerb, request, false);
					}

					if (IsRetryableAfterReconnect(ex) & shouldRetry)
					{
						Disconnect(ex.Message);
						await Connect();
						return await MakeCall(functionCall, functionName, functionVerb, request, false);
					}

					// A refused connection disconnects and asks StepDownAgent with apiOnly true.
					// ShouldRetry stays false when no handler is set.
					if (messageLower.Contains("no connection could be made because the target machine actively refused it"))
					{
						Disconnect(ex.Message);
						resultObj.ShouldRetry = StepDownAgent is not null
						&& await StepDownAgent(new StepDownAgentEventArgs(apiOnly: true));
					}
					else if (messageLower.Contains("unable to add data to patient records") && StepDownAgent is not null)
					{
						resultObj.ShouldRetry = await StepDownAgent(new StepDownAgentEventArgs(apiOnly: false));
					}
				}

				int duration = (int)(DateTime.Now - startTime).TotalMilliseconds;
				// Each attempt that reaches this point is logged; exception is null on success.
				im1TransactionsApi.LogTransaction(duration, functionName, request, exception);

				if (exception != null)
				{
                    // Success is still false from the default object, and ErrorMessage takes the
                    // exception's text.
                    resultObj.ErrorMessage = exception.Message;
                    loggingService.AddLogEntry("Failed " + functionVerb + ": " + exception.Message);
				}
				
				return resultObj;
			});
		}

		/// <summary>
		/// Matches the lowercased message against fixed substrings. These failures are retried at
		/// once, with no reconnect.
		/// </summary>
		private bool IsRetryable(Exception ex)
		{
			var msgLower = ex.Message.ToLower();
			return msgLower.Contains("unable to connect to the remote server")
				|| msgLower.Contains("message processing error in remoting sink")
				|| msgLower.Contains("technical error nullable object must have a value")
				|| msgLower.Contains("technical error technical error");
		}

		/// <summary>
		/// Lowercased session-error texts; matching failures trigger a disconnect, a reconnect and
		/// a single retry.
		/// </summary>
		private bool IsRetryableAfterReconnect(Exception ex)
		{
			var msgLower = ex.Message.ToLower();
			return msgLower.Contains("the session has expired or is not valid")
                || msgLower.Contains("invalid sessionid")
                || msgLower.Contains("invalid session id");
				
		}
    }
}
