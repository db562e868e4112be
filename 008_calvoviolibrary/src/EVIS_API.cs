/*
 * Talks to a remote clinical server by sending pipe-separated text commands over a VcComSession
 * and matching the replies, which arrive on the session's Receive event. Setup stores the
 * connection parameters, creates the session and sends a version check. SendRequest tags each
 * command with a rolling request ID and resends it up to three times, waiting about five seconds
 * each time. ReceiveResponse parses each incoming message into the Responses dictionary keyed by
 * that ID, and WaitForResponse polls the dictionary until the reply appears.
 * get_booked_appointments and arrive_patient build their commands on this path, so Setup must run
 * before either of them.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace calvovio.library
{
	public class INPS_Vision_API : IClinicalAPI
	{
		public enum Platforms { LanNew, LanOld, Aeros }

		/// <summary>
		/// Request IDs wrap within 10000..19999 inclusive; ReceiveResponse drops any reply whose ID
		/// falls outside this range.
		/// </summary>
		private const int MAX_REQUEST_ID = 19999;

		private const int MIN_REQUEST_ID = 10000;

		private VCCOMLib.tlb.VcComSession _VcComSession;

		/// <summary>
		/// Last request ID issued. SendRequest advances it before each command, so after Setup the
		/// first command uses 10001.
		/// </summary>
		private int VcComRequestID;

		private string DataPath;

		private string User;

		private string Password;

		private string ExtendedProps;

		/// <summary>
		/// Filled by ReceiveResponse from the session's event and drained by WaitForResponse, so an
		/// entry lives only from reply arrival until the waiting call picks it up.
		/// </summary>
		private readonly Dictionary<int, EVISResponse> Responses;

		private XMLLogFile Logger;

		private IClinicalAPI.PatientCallInEventHandler PatientCallInEvent;

		private IClinicalAPI.PatientCallErrorEventHandler PatientCallErrorEvent;

		public INPS_Vision_API()
		{
			Responses = new Dictionary<int, EVISResponse>();
		}

		private VCCOMLib.tlb.VcComSession VcComSession
		{
			get
			{
				return _VcComSession;
			}

			set
			{
				// Replies arrive as the session's Receive event; moving the handler with the
				// session keeps ReceiveResponse listening to the current one only.
				if(_VcComSession != null)
				{
					_VcComSession.Receive -= ReceiveResponse;
				}
				_VcComSession = value;
				if(_VcComSession != null)
				{
					_VcComSession.Receive += ReceiveResponse;
				}
			}
		}

		/// <summary>
		/// Lock-free subscription: the handler is combined with a snapshot of the field, and the
		/// result is swapped in only if the field still holds that snapshot. Otherwise the loop
		/// retries with the newer value, so concurrent add/remove calls never lose a handler.
		/// </summary>
		public event IClinicalAPI.PatientCallInEventHandler PatientCallIn
		{
			add
			{
				var patientCallInEvent = PatientCallInEvent;
				IClinicalAPI.PatientCallInEventHandler previous;
				do
				{
					previous = patientCallInEvent;
					var value2 = (IClinicalAPI.PatientCallInEventHandler)Delegate.Combine(previous, value);
					patientCallInEvent = System.Threading.Interlocked.CompareExchange(
						ref PatientCallInEvent,
						value2,
						previous);
				} while ((object)patientCallInEvent != previous);
			}
			remove
			{
				var patientCallInEvent = PatientCallInEvent;
				IClinicalAPI.PatientCallInEventHandler previous;
				do
				{
					previous = patientCallInEvent;
					var value2 = (IClinicalAPI.PatientCallInEventHandler)Delegate.Remove(previous, value);
					patientCallInEvent = System.Threading.Interlocked.CompareExchange(
						ref PatientCallInEvent,
						value2,
						previous);
				} while ((object)patientCallInEvent != previous);
			}
		}

		/// <summary>
		/// Same compare-exchange retry loop as PatientCallIn, applied to the error event's delegate
		/// field.
		/// </summary>
		public event IClinicalAPI.PatientCallErrorEventHandler PatientCallError
		{
			add
			{
				var patientCallErrorEvent = PatientCallErrorEvent;
				IClinicalAPI.PatientCallErrorEventHandler previous;
				do
				{
					previous = patientCallErrorEvent;
					var value2 = (IClinicalAPI.PatientCallErrorEventHandler)Delegate.Combine(previous, value);
					patientCallErrorEvent = System.Threading.Interlocked.CompareExchange(
						ref PatientCallErrorEvent,
						value2,
						previous);
				} while ((object)patientCallErrorEvent != previous);
			}
			remove
			{
				var patientCallErrorEvent = PatientCallErrorEvent;
				IClinicalAPI.PatientCallErrorEventHandler previous;
				do
				{
					previous = patientCallErrorEvent;
					var value2 = (IClinicalAPI.PatientCallErrorEventHandler)Delegate.Remove(previous, value);
					patientCallErrorEvent = System.Threading.Interlocked.CompareExchange(
						ref PatientCallErrorEvent,
						value2,
						previous);
				} while ((object)patientCallErrorEvent != previous);
			}
		}

		public string[] KeyParameterNames
		{
			get
			{
				throw new NotImplementedException();
			}
		}

		/// <summary>
		/// The session is created and subscribed before the parameters are checked, so a missing
		/// db, uid or pwd throws after the session exists. StringDictionary lowercases its keys, so
		/// these lookups ignore case. Setup ends with a server handshake and fails if the server
		/// does not answer.
		/// </summary>
		public void Setup(XMLLogFile _logger, StringDictionary parameters, IClinicalAPI.Options options)
		{
			this.Logger = _logger;
			// Resetting here means every Setup restarts numbering, so the handshake goes out as
			// 10001.
			VcComRequestID = MIN_REQUEST_ID;

			VcComSession = new VCCOMLib.tlb.VcComSession();
			VcComSession.name = "INPS Touchie";

			if(parameters.ContainsKey("db") == false)
			{
				throw new MISISAPIException("Value for db not supplied");
			}

			DataPath = parameters["db"];

			if(parameters.ContainsKey("uid") == false)
			{
				throw new MISISAPIException("Value for uid not supplied");
			}

			User = parameters["uid"];

			if(parameters.ContainsKey("pwd") == false)
			{
				throw new MISISAPIException("Value for pwd not supplied");
			}

			Password = parameters["pwd"];

			// Cleared first so an "extra" value from an earlier Setup does not carry into the
			// connection string when this call omits it.
			ExtendedProps = null;

			if(parameters.ContainsKey("extra"))
			{
				ExtendedProps = parameters["extra"];
			}

			// The reply content is discarded; only SendRequest's exceptions matter, on no reply or
			// on an error field.
			SendRequest("AreYouRunningAndUTD", "version~2");
		}

		public void Teardown()
		{
			// Going through the property unsubscribes ReceiveResponse from the old session before
			// releasing it.
			VcComSession = null;
		}

		public void patient_setcurrent(string id)
		{
			throw new NotImplementedException();
		}

		public domain.staff_list staff_list()
		{
			throw new NotImplementedException();
		}

		public domain.patient_search_results patient_search(domain.patient_search_criteria criteria)
		{
			throw new NotImplementedException();
		}

		public string patient_nationalId_to_localId(string nationalId)
		{
			throw new NotImplementedException();
		}

		public domain.patient patient_demographic(string id, bool getConsent = false)
		{
			throw new NotImplementedException();
		}

		public domain.patient_attachment_download_list patient_attachments(string id, DateTime filterStart)
		{
			throw new NotImplementedException();
		}

		public domain.patient_attachment_data patient_attachment(string id, string attachment_id)
		{
			throw new NotImplementedException();
		}

		public string patient_attach(string id, domain.patient_attachment_info info, domain.patient_attachment_data[] attachments, bool dryRun)
		{
			throw new NotImplementedException();
		}

		public string patient_attach_bp(attach_params_bp @params)
		{
			throw new NotImplementedException();
		}

		public string patient_getcurrent()
		{
			throw new NotImplementedException();
		}

		public domain.appointment_slot_list patient_appointments(string id, DateTime startDate, DateTime endDate, bool includeDetailsForArrived = false)
		{
			throw new NotImplementedException();
		}

		public bool is_active()
		{
			throw new NotImplementedException();
		}

		public domain.staff staff_getcurrent()
		{
			throw new NotImplementedException();
		}

		public domain.organisation primary_organisation()
		{
			throw new NotImplementedException();
		}

		/// <summary>
		/// Asks the server for slots between now minus minsBefore and now plus minsAfter, in local
		/// time. For example, at 10:00 with 30 and 60 the window is 09:30 to 11:00. The XML reply
		/// has one child element per slot under the root.
		/// </summary>
		public domain.appointment_slot_list get_booked_appointments(int minsBefore, int minsAfter, bool includeDetails = false, AppointmentFilters filters = null)
		{
			DateTime startDate = DateAndTime.DateAdd(DateInterval.Minute, 0 - minsBefore, DateAndTime.Now);
			DateTime endDate = DateAndTime.DateAdd(DateInterval.Minute, minsAfter, DateAndTime.Now);
			// Arguments use the same key~value pairs joined by "|" that ParseResponseString splits
			// on when reading replies.
			string functionParams = "start_date~" + startDate.ToString("dd/MM/yyyy HH:mm:ss") + "|end_date~" + endDate.ToString("dd/MM/yyyy HH:mm:ss") + "|data_path~" + DataPath + "|user_id~" + User;

			string functionName = "GetTodaysSlots";
			string strResponse = SendRequest(functionName, functionParams);

			var xEle = new System.Xml.XmlDocument();
			// With no resolver, LoadXml will not fetch external DTDs or entities referenced by the
			// reply.
			xEle.XmlResolver = null;
			xEle.LoadXml(strResponse);

			var Nodes = xEle.DocumentElement.ChildNodes;

			var appointmentSlots = new calvovio.library.domain.appointment_slot_list();


			if(Nodes != null)
			{
				foreach(System.Xml.XmlNode n in Nodes)
				{
					// Only slots whose state is empty or absent are returned, and all of them are
					// marked Booked; a slot with any state text is skipped.
					if(String.IsNullOrEmpty(calvovio.library.class42.Parser.GetValue((System.Xml.XmlElement)n, "state")))
					{
						calvovio.library.domain.appointment_slot appointmentSlot = new calvovio.library.domain.appointment_slot();

						string utcSlotTimeString = calvovio.library.class42.Parser.GetValue((System.Xml.XmlElement)n, "datetime");

						// If parsing fails the slot is still added, with StartTime left at
						// MinValue. If only the zone conversion fails, it keeps the unconverted
						// parsed time.
						DateTime slotTime = DateTime.MinValue;

						try
						{
							slotTime = DateTime.Parse(utcSlotTimeString);

							// Our assumption is that it's always coming from GMT time zone.
							var tizoneInfo = TimeZoneConverter.TZConvert.GetTimeZoneInfo("GMT Standard Time"); // Time zone is hardcoded because our client is in UK.
							// The parsed wall-clock time is treated as UK time. For example, 10:00
							// in July (UTC+1) becomes 09:00 UTC, while 10:00 in January stays
							// 10:00. TZConvert resolves the Windows zone ID on other operating
							// systems too.
							slotTime = TimeZoneInfo.ConvertTimeToUtc(slotTime, tizoneInfo);
						}
						catch(Exception ex)
						{
							Log("Error: " + ex.StackTrace, System.Reflection.MethodBase.GetCurrentMethod().Name);
						}

						appointmentSlot.Id = calvovio.library.class42.Parser.GetValue((System.Xml.XmlElement)n, "id");
						appointmentSlot.StartTime = slotTime;
						// This conversion sits outside the try, so an empty or non-numeric
						// duration throws and aborts the whole call.
						appointmentSlot.Duration = Conversions.ToInteger(calvovio.library.class42.Parser.GetValue((System.Xml.XmlElement)n, "duration"));
						appointmentSlot.Session = calvovio.library.class42.Parser.GetValue((System.Xml.XmlElement)n, "session_id");
						appointmentSlot.ConsultingStaffId = calvovio.library.class42.Parser.GetValue((System.Xml.XmlElement)n, "owner");
						appointmentSlot.Status = calvovio.library.domain.appointment_slot.SlotStatus.Booked;

						string notes = calvovio.library.class42.Parser.GetValue((System.Xml.XmlElement)n, "notes");
						string comment = calvovio.library.class42.Parser.GetValue((System.Xml.XmlElement)n, "comment");

						if(!String.IsNullOrEmpty(notes))
						{
							appointmentSlot.Notes.Add("Notes", notes);
						}

						if(!String.IsNullOrEmpty(comment))
						{
							appointmentSlot.Notes.Add("Comment", comment);
						}

						// The patient element is optional; without it the slot has no Patient.
						var patientNode = calvovio.library.class42.Parser.GetElement((System.Xml.XmlElement)n, "patient");

						if(patientNode != null)
						{
							string dobText = calvovio.library.class42.Parser.GetValue(patientNode, "dob");
							var patient = new calvovio.library.domain.patient_demographics()
							{
								ID = calvovio.library.class42.Parser.GetValue(patientNode, "id"),
								Title = calvovio.library.class42.Parser.GetValue(patientNode, "title"),
								Forename = calvovio.library.class42.Parser.GetValue(patientNode, "forename"),
								Surname = calvovio.library.class42.Parser.GetValue(patientNode, "surname"),
								Sex = calvovio.library.class42.Parser.GetValue(patientNode, "sex")
							};
							// DOB is left unset when the dob text is empty; non-empty text that
							// Conversions.ToDate cannot read throws.
							if(!String.IsNullOrEmpty(dobText))
							{
								patient.DOB = Conversions.ToDate(dobText);
							}
							appointmentSlot.Patient = patient;
						}

						appointmentSlots.Add(appointmentSlot);
					}
				}
			}

			return appointmentSlots;
		}

		public domain.appointment_slot_list staff_appointments(DateTime startDate, DateTime endDate, string staffId, bool includeDetails = false)
		{
			throw new NotImplementedException();
		}

		public domain.appointment_slot_list get_appointment_slots(DateTime startDate, DateTime endDate, string slotType = null, bool includePast = false)
		{
			throw new NotImplementedException();
		}

		public domain.appointment_slot_list paginated_get_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null, int minGroups = 10)
		{
			throw new NotImplementedException();
		}

		public virtual int count_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null)
		{
			throw new NotImplementedException();
		}

		public string book_appointment(string patientId, string staffId, string appointmentId, DateTime startDate)
		{
			throw new NotImplementedException();
		}

		public domain.appointment_slot_type_list get_appointment_slot_types()
		{
			throw new NotImplementedException();
		}

		/// <summary>
		/// Sends ArriveAppointment with a window of four hours either side of now. Success is
		/// decided only by SendRequest not throwing, after which the caller's patientId is echoed
		/// back unchanged.
		/// </summary>
		public string arrive_patient(string patientId, string appointmentId)
		{
			DateTime startDate = DateAndTime.DateAdd(DateInterval.Hour, -4, DateAndTime.Now);
			DateTime endDate = DateAndTime.DateAdd(DateInterval.Hour, 4, DateAndTime.Now);

			string functionParams = "|appointment_id~" + appointmentId + "|data_path~" + DataPath + "|user_id~" + User + "|start_date~" + startDate.ToString("dd/MM/yyyy HH:mm:ss") + "|end_date~" + endDate.ToString("dd/MM/yyyy HH:mm:ss");

			string functionName = "ArriveAppointment";

			var strResponse = SendRequest(functionName, functionParams);

			return patientId;
		}

		private void Log(string message, string functionName)
		{
			if(this.Logger != null)
			{
				this.Logger.Write(message, functionName);
			}
		}

		/// <summary>
		/// Builds an OLE DB connection string with each value in single quotes. For example, uid
		/// "u" and db "d" give "Provider=VisOLEDB;User ID='u';Password='…';Data
		/// Source='d';Location='1';". Extended Properties is appended only when "extra" was
		/// supplied and is non-empty.
		/// </summary>
		private string GetVisOLEDBConnectionMessage()
		{
			string extraPropsSectionText;

			string connectionMessage = "Provider=VisOLEDB;" + "User ID='" + User + "';" + "Password='" + Password + "';" + "Data Source='" + DataPath + "';" + "Location='1';";

			if(!string.IsNullOrEmpty(ExtendedProps))
			{
				extraPropsSectionText = "Extended Properties='" + ExtendedProps + "';";
				connectionMessage = connectionMessage + extraPropsSectionText;
			}

			return connectionMessage;
		}

		/// <summary>
		/// Polls the dictionary every 10 ms until the ID appears, or returns null once the deadline
		/// passes. The caller treats null as "try again".
		/// </summary>
		private EVISResponse WaitForResponse(int seconds, int requestId)
		{
			var timeOutAt = DateAndTime.DateAdd(DateInterval.Second, seconds, DateAndTime.Now);

			EVISResponse @return = null;

			bool containsKeyPresent = Responses.ContainsKey(requestId);

			while(containsKeyPresent == false)
			{
				if(DateAndTime.DateDiff(DateInterval.Second, DateAndTime.Now, timeOutAt, FirstDayOfWeek.Sunday) < 0)
				{
					//Timeout
					return null;
				}

				containsKeyPresent = Responses.ContainsKey(requestId);

				System.Threading.Thread.Sleep(10);
			}

			bool wasTryGetValueSuccessful = Responses.TryGetValue(requestId, out @return);

			// Removing the reply after reading keeps the dictionary from growing and frees the ID
			// for reuse after wraparound.
			Responses.Remove(requestId);

			return @return;
		}

		/// <summary>
		/// The outgoing message is functionName|connection_string~…|request_id~N|params. The same N
		/// is used for all three attempts, so a late reply to an earlier attempt also satisfies a
		/// later wait. The worst case is about fifteen seconds before "No response" is thrown.
		/// </summary>
		private string SendRequest(string functionName, string functionParams)
		{
			int timesToTry = 3;
			EVISResponse response = null;

			string connStr = GetVisOLEDBConnectionMessage();

			// Example: 19998 becomes 19999, and 19999 wraps back to 10000.
			if(VcComRequestID < MAX_REQUEST_ID)
			{
				VcComRequestID++;
			}
			else
			{
				VcComRequestID = MIN_REQUEST_ID;
			}

			// Discards any reply left under this ID from an earlier use, such as one that arrived
			// after its wait had timed out, so it cannot be mistaken for this request's answer.
			Responses.Remove(VcComRequestID);

			while(timesToTry > 0 && response == null)
			{
				timesToTry--;

				VcComSession.SendToName("INPS Server", functionName + "|connection_string~" + connStr + "|request_id~" + VcComRequestID + "|" + functionParams);

				response = WaitForResponse(5, VcComRequestID);
			}

			if(response == null)
			{
				throw new MISISAPIException("No response from EVIS.");
			}

			// A reply carrying an error segment throws even if it also carries xml; otherwise the
			// xml text is returned.
			if(response.ErrorMessage != null)
			{
				throw new MISISAPIException(response.ErrorMessage);
			}

			return response.Response;
		}

		/// <summary>
		/// Splits the message on "|" and each segment on "~". Only the key and the text up to the
		/// next "~" are kept, so a value containing "~" or "|" is cut short. Segments without "~",
		/// and unknown keys, are ignored; a repeated key keeps its last value.
		/// </summary>
		private object ParseResponseString(string response)
		{
			string[] arrResponses = response.Split(new char[]{'|'});

			EVISResponse evisResponse = new EVISResponse();

			foreach(string value in arrResponses)
			{
				string[] keyValues = value.Split(new char[]{'~' });

				if(keyValues.Length > 1)
				{
					// xml|error|request_id
					switch(keyValues[0])
					{
						case "xml":
							evisResponse.Response = keyValues[1];
							break;

						case "error":
							evisResponse.ErrorMessage = keyValues[1];
							break;

						case "request_id":
							int testInt;
							// A non-numeric request_id leaves RequestId null, and ReceiveResponse
							// then discards the reply.
							if(int.TryParse(keyValues[1], out testInt))
							{
								evisResponse.RequestId = testInt;
							}
							break;
					}
				}
			}

			if(arrResponses.Length < 1)
			{
				evisResponse.ErrorMessage = "Not enough message bits supplied. I can not make sense of the message.";
			}

			return evisResponse;
		}

		/// <summary>
		/// Keeps only replies whose request_id parses and lies in 10000..19999. For example, ID
		/// 20500 or a missing ID fails the range checks and is dropped. Remove before Add replaces
		/// an earlier reply with the same ID instead of letting Add throw on the duplicate key.
		/// </summary>
		private void ReceiveResponse(string name, string id, string message)
		{
			EVISResponse response = (EVISResponse)ParseResponseString(message);

			bool? isResponseValid = (!response.RequestId.HasValue) ? false : (response.RequestId >= MIN_REQUEST_ID);

			if(!isResponseValid.HasValue || (bool)isResponseValid)
			{
				bool? isResponseValid2 = (!response.RequestId.HasValue) ? (bool?)null : (response.RequestId <= MAX_REQUEST_ID);

				if(isResponseValid2.GetValueOrDefault() && isResponseValid.HasValue)
				{
					Responses.Remove(response.RequestId.Value);
					Responses.Add(response.RequestId.Value, response);
				}
			}
		}

		public domain.appointment_slot_list get_booked_appointments_by_date(DateTime startDate, DateTime endDate, bool includeDetails = false, AppointmentFilters filters = null)
		{
			throw new NotImplementedException();
		}

		public string cancel_appointment(string patientId, string appointmentId)
		{
			throw new NotImplementedException();
		}

		public string base_attach(string id, calvovio.library.domain.patient_attachment_info info, IEnumerable<string> freeText, IEnumerable<calvovio.library.domain.coded_data> codes, IEnumerable<calvovio.library.domain.attachment_url> urls, IEnumerable<calvovio.library.domain.patient_attachment_data> attachments)
		{
			throw new NotImplementedException();
		}

		public domain.patient_consent get_patient_consent(string patientId)
		{
			throw new NotImplementedException();
		}

		public IEnumerable<domain.site> get_locations()
		{
			throw new NotImplementedException();
		}

		/// <summary>
		/// Explicit interface members forward to the public methods of the same meaning.
		/// </summary>
		domain.appointment_slot_type_list IClinicalAPI.appointment_slot_types => get_appointment_slot_types();
		IEnumerable<domain.site> IClinicalAPI.locations => get_locations();
		IEnumerable<appointment_owner> IClinicalAPI.appointment_owners => get_appointment_owners();
		string IClinicalAPI.attach(string id, domain.patient_attachment_info info, domain.patient_attachment_data[] attachments, bool dryRun) => patient_attach(id, info, attachments, dryRun);
		/// <summary>
		/// This interface overload has no URLs or file attachments, so it passes empty arrays for
		/// both.
		/// </summary>
		string IClinicalAPI.base_attach(string id, domain.patient_attachment_info info, IEnumerable<string> freeText, IEnumerable<domain.coded_data> codes) => base_attach(id, info, freeText, codes, new domain.attachment_url[0], new domain.patient_attachment_data[0]);
		public IEnumerable<appointment_owner> get_appointment_owners()
		{
			throw new NotImplementedException();
		}

		public void stop_listening_for_call_in()
		{
			throw new NotImplementedException();
		}

		public void listen_for_call_in()
		{
			throw new NotImplementedException();
		}

		public IEnumerable<calvovio.library.domain.appointment_slot> get_completed_appointments(DateTime startDate, DateTime endDate, string slotType = null)
		{
			throw new NotImplementedException();
		}

		public IEnumerable<calvovio.library.domain.patient> get_changed_patients(DateTime since)
		{
			throw new NotImplementedException();
		}
	}
}
