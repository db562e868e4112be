/*
 * Adapts the IClinicalAPI interface to a clinical system reached over one TCP socket. Each public
 * call fills in request objects built by Req.Factory, sends them through ExchangeObjects and maps
 * the typed responses back into the library's patient, staff, appointment and attachment types.
 * Setup must run first: it reads host, port and api_key, sets the timeouts and the
 * GetPatientRecord throttle, creates the factory and loads a stored device id through the
 * GetSetting event. Each exchange holds _socketLock and runs Connect, Send and Receive in that
 * order, and the async callbacks report back through the shared goSignal and commsError fields.
 * When the factory has no device id yet, the id in the reply is adopted and handed to the
 * PersistSetting event. Most public methods check is_active, turn an Error response into
 * MISISAPIException and wrap any other unexpected exception in it.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using calvovio.library.class42;
using calvovio.library.class42.request;
using calvovio.library.class42.response;
using calvovio.library.domain;
using Microsoft.VisualBasic;
using static calvovio.library.ModCALVOVIO;
using wiggly.lib;
using Conversions = Microsoft.VisualBasic.CompilerServices.Conversions;
using Operators = Microsoft.VisualBasic.CompilerServices.Operators;
using ProjectData = Microsoft.VisualBasic.CompilerServices.ProjectData;
using Tuple = System.Tuple;
using Req = calvovio.library.class42.request;
using Res = calvovio.library.class42.response;

namespace calvovio.library
{
    /// <summary>
    /// Connection state is kept per instance. goSignal and commsError are shared by connect, send
    /// and receive, so two exchanges on one instance must never interleave; ExchangeObjects
    /// prevents that by holding _socketLock for the whole Connect/Send/Receive sequence.
    /// </summary>
    public class TPP_SystmOne_GPSOC_Desktop_API : IClinicalAPI, IClinicalAPIPersistentSettings
    {
        /// <summary>
        /// Setup raises this once, with the DEVICE_ID key, to read a stored device id. Whatever
        /// value the handlers leave in the args replaces the factory's empty id.
        /// </summary>
        public event IClinicalAPIPersistentSettings.GetSettingEventHandler GetSetting
        {
            add { GetSettingEvent += value; }
            remove { GetSettingEvent -= value; }
        }
        private IClinicalAPIPersistentSettings.GetSettingEventHandler GetSettingEvent;
        /// <summary>
        /// Raised by PersistDeviceId after a reply supplies a device id, so the host can store it
        /// and hand it back through GetSetting on the next Setup.
        /// </summary>
        public event IClinicalAPIPersistentSettings.PersistSettingEventHandler PersistSetting
        {
            add { PersistSettingEvent += value; }
            remove { PersistSettingEvent -= value; }
        }
        private IClinicalAPIPersistentSettings.PersistSettingEventHandler PersistSettingEvent;

        public event IClinicalAPI.PatientCallInEventHandler PatientCallIn
        {
            add { PatientCallInEvent += value; }
            remove { PatientCallInEvent -= value; }
        }
        private IClinicalAPI.PatientCallInEventHandler PatientCallInEvent;
        public event IClinicalAPI.PatientCallErrorEventHandler PatientCallError
        {
            add { PatientCallErrorEvent += value; }
            remove { PatientCallErrorEvent -= value; }
        }
        private IClinicalAPI.PatientCallErrorEventHandler PatientCallErrorEvent;

        /// <summary>
        /// The settings key under which the device id is both read in Setup and persisted in
        /// PersistDeviceId.
        /// </summary>
        private const string DEVICE_ID = "device_id";

        private IClinicalAPI.Options _options;
        private XMLLogFile _logger;
        /// <summary>
        /// Built by Setup from the "host" IP literal and the "port" number; each connect attempt
        /// targets it.
        /// </summary>
        private IPEndPoint _ep;
        /// <summary>
        /// Created lazily by ExchangeObjects and replaced inside Connect when a connect is refused
        /// as already connected. DiscardSocket sets it to null after any failed receive and in
        /// Teardown, so the next exchange starts on a fresh socket.
        /// </summary>
        private Socket _socket;

        /// <summary>
        /// Builds each request and carries the device id, device version and API key into it. It is
        /// null before Setup and after Teardown.
        /// </summary>
        private Req.Factory _factory;

        /// <summary>
        /// When false, is_active reports true without asking ActivationChecker. Setup may override
        /// it from the optional "require_ui" parameter.
        /// </summary>
        private bool requireUi = true;

        /// <summary>
        /// Setup accepts msecs_to_wait_for_response only from 1000 to 180000 ms inclusive. The
        /// default of 30000 ms bounds the connect wait and each ordinary receive; the send wait has
        /// no bound.
        /// </summary>
        private const int MIN_MSECS_TO_WAIT_FOR_RESPONSE = 1_000;
        private const int MAX_MSECS_TO_WAIT_FOR_RESPONSE = 3 * 60 * 1_000;
        private int _msecsToWaitForResponse = 30_000;

        /// <summary>
        /// A value of 0 disables the throttle altogether. With the default 5000 ms, a
        /// non-demographic GetPatientRecord sent less than 5 s after the last accepted one is
        /// refused.
        /// </summary>
        private const int MIN_MSECS_BETWEEN_GETPATIENTRECORD_REQUESTS = 0;
        private const int MAX_MSECS_BETWEEN_GETPATIENTRECORD_REQUESTS = 3 * 60 * 1_000;
        private int _msecsBetweenGetPatientRecordRequests = 5_000;

        /// <summary>
        /// Held for the whole connect/send/receive sequence so that only one request is on the wire
        /// at a time and replies cannot be paired with the wrong request.
        /// </summary>
        private readonly object _socketLock = new object();

        private const int MAX_RESULTS_FROM_PATIENT_SEARCH = 5;

        /// <summary>
        /// implements a throttle on how often a request may be made
        /// </summary>
        private class Throttle
        {
            /// <summary>
            /// Starts at DateTime.MinValue, so the first check sees an enormous delta and is always
            /// accepted.
            /// </summary>
            private DateTime _lastAttempt;
            private int _withinPeriod; // milliseconds

            /// <summary>
            /// Returns true when a request must be refused. For example, with a 5000 ms period: an
            /// attempt at 0 s is accepted and stamped; one at 3 s is refused and leaves the stamp
            /// at 0 s; one at 6 s is accepted and moves the stamp to 6 s.
            /// </summary>
            private bool InternalCheck(bool dryRun)
            {
                if (_withinPeriod == 0)
                    return false;

                TimeSpan delta = DateAndTime.Now.Subtract(_lastAttempt);
                if (delta.TotalMilliseconds < _withinPeriod)
                    return true;

                if (!dryRun)
                    _lastAttempt = DateAndTime.Now;

                return false;
            }

            /// <summary>
            /// Asks the same question without stamping the time, so calling it never changes when
            /// the next request is allowed.
            /// </summary>
            public bool WillBeThrottled()
            {
                return InternalCheck(dryRun: true);
            }

            // Once this returns True, it should be called repeatedly until
            // it eventually returns False, that is oncee we start throttling, continue throttling until
            // we are allowed at least one go at the throttled request
            public bool IsThrottled()
            {
                // Only an accepted attempt updates the stamp. Refused calls therefore never push
                // the window forward, and a caller that keeps retrying gets through once the full
                // period has passed since the last accepted request.
                return InternalCheck(dryRun: false);
            }

            /// <summary>
            /// withinPeriod is in milliseconds; 0 makes InternalCheck always answer false.
            /// </summary>
            public Throttle(int withinPeriod)
            {
                _withinPeriod = withinPeriod;
            }
        }

        /// <summary>
        /// Set up by Setup and checked in ExchangeObjects. Only GetPatientRecord requests whose
        /// filter is not demographics-only are counted against it.
        /// </summary>
        private Throttle _GetPatientRecordLimiter;

        // State object for receiving data from remote device.  
        private class ReceiveStateObject
        {
            // Client socket.  
            public Socket workSocket = null;
            // Size of receive buffer.  
            public const int bufferSize = 256;
            // Receive buffer.  
            public byte[] buffer = new byte[bufferSize];
            // Received data string.  
            public StringBuilder finalResponse = new StringBuilder();
            // Keeps partial multi-byte characters between chunks.
            public Decoder decoder = new UTF8Encoding().GetDecoder();
        }

        /// <summary>
        /// Classifies what the clinical system currently has open relative to the requested
        /// patient; patient_setcurrent uses it to decide whether to refuse, stop, or open the
        /// record.
        /// </summary>
        private enum PatientRecord
        {
            Nobody = 0,
            Target = 1,
            SomeoneElse = 2,
        }

        /// <summary>
        /// A manual-reset event shared by the three socket steps. Each step resets it before
        /// starting the async call and waits on it, and the matching callback sets it on both
        /// success and failure.
        /// </summary>
        private ManualResetEvent goSignal = new ManualResetEvent(false);
        /// <summary>
        /// Cleared before each step and written by a callback before it sets goSignal, so the
        /// waiting thread reads the outcome of that step only after it wakes.
        /// </summary>
        private Exception commsError;

        /// <summary>
        /// Probes the socket with a zero-byte non-blocking send. The socket's original blocking
        /// mode is restored afterwards in every case. A socket never connected is not probed:
        /// Mono answers a zero-byte send on it without an error.
        /// </summary>
        private bool IsConnected(Socket socket)
        {
            if (!socket.Connected)
                return false;
            bool blockingState = socket.Blocking;
            bool result;   // NB, socket.Connected property is no use - it only returns for the most recent *send*

            try
            {
                // The count of 0 means nothing is transmitted; only whether Send throws decides
                // the result.
                byte[] tmp = new byte[1];
                socket.Blocking = false;
                socket.Send(tmp, 0, SocketFlags.None);
                result = true;
            }
            catch (SocketException e)
            {
                // a WSAEWOULDBLOCK error will occur in a non-blocking mode if there is no outgoing bufer space available
                // that means, if we're here, the connection is fine, but the OS is awaiting outbound buffer space, so count it as connected 
                if (e.NativeErrorCode.Equals(10035))
                    result = true;
                else
                    result = false;
            }
            finally
            {
                socket.Blocking = blockingState;
            }

            return result;
        }

        /// <summary>
        /// Returns at once if the probe says the socket is connected. Otherwise it starts
        /// BeginConnect and blocks until ConnectCallback signals or the response timeout expires. A
        /// connect refused as already connected is retried on a brand-new socket.
        /// </summary>
        private void Connect()
        {
            if (IsConnected(_socket))
                return;

            // Both are reset before BeginConnect so that a signal or error left by an earlier send
            // or receive cannot be taken as this connect's outcome.
            commsError = null;
            goSignal.Reset();
            try
            {
                _socket.BeginConnect(_ep, new AsyncCallback(ConnectCallback), _socket);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                // The error is recognised by its message text. The old socket is shut down and
                // dropped, and a fresh socket starts the connect; any other synchronous error
                // propagates unchanged.
                if (e.Message.Contains("A connect request was made on an already connected socket"))
                {
                    DiscardSocket();
                    // need to use a new socket now
                    _socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                    _socket.BeginConnect(_ep, new AsyncCallback(ConnectCallback), _socket);
                }
                else
                    throw;
                ProjectData.ClearProjectError();
            }
            // For example, the default 30000 ms gives the message "within 30 seconds".
            if (!goSignal.WaitOne(_msecsToWaitForResponse))
                throw new MISISAPIException(string.Format("Failed to connect to API within {0} seconds", _msecsToWaitForResponse / 1000.0));
            if (!ReferenceEquals(commsError, null))
            {
                // The same message coming back through the callback is handled by replacing the
                // socket and calling Connect again. The new socket is unconnected, so the probe
                // fails and a fresh BeginConnect follows; recursion goes deeper only if that
                // attempt fails in the same way.
                if (commsError.Message.Contains("A connect request was made on an already connected socket"))
                {
                    DiscardSocket();
                    // need to use a new socket now
                    _socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                    Connect();
                    return;
                }
                throw commsError;
            }
        }

        /// <summary>
        /// Runs on the async completion thread. It stores any EndConnect failure in commsError
        /// before setting goSignal, so Connect sees the error once it wakes.
        /// </summary>
        private void ConnectCallback(IAsyncResult ar)
        {
            try
            {
                Socket client = (Socket)ar.AsyncState;
                client.EndConnect(ar);
                goSignal.Set();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                commsError = e;
                goSignal.Set();
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Requires a connected socket, so callers must run Connect first. It serialises the
        /// request, logs it, and blocks until SendCallback reports, rethrowing any send error on
        /// the calling thread.
        /// </summary>
        private void Send(Request req)
        {
            if ((object)req == null)
                throw new ArgumentNullException("req");

            if (_socket == null || !_socket.Connected)
                throw new InvalidOperationException("Socket not connected");

            MemoryStream ms = new MemoryStream();
            // Persist writes the request's wire form into the stream. The same bytes are logged as
            // UTF-8 text under the function name plus "_in".
            req.Persist(ms);
            byte[] b = ms.ToArray();

            if (!ReferenceEquals(_logger, null))
                _logger.Write(new UTF8Encoding().GetString(b), string.Concat(req.Function.Name, "_in"));

            commsError = null;
            goSignal.Reset();
            _socket.BeginSend(b, 0, b.Length, SocketFlags.None, new AsyncCallback(SendCallback), _socket);

            // This wait has no timeout, so it lasts until the send completes or fails.
            goSignal.WaitOne();

            if (commsError != null)
                throw commsError;
        }

        private void SendCallback(IAsyncResult ar)
        {
            try
            {
                Socket client = (Socket)ar.AsyncState;
                client.EndSend(ar);
                goSignal.Set();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                commsError = e;
                goSignal.Set();
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Reads one reply to req and parses it. waitMsecs may be -1, which makes WaitOne wait
        /// without limit. Any failure, including a timeout or a parse error, discards the socket
        /// before rethrowing.
        /// </summary>
        private AbstractResponse Receive(Request req, int waitMsecs)
        {
            if (req == null)
                throw new ArgumentNullException("req");

            if ((_socket == null) || !_socket.Connected)
                throw new InvalidOperationException("Socket not connected");

            try
            {
                // The state, with its buffer, text and UTF-8 decoder, is fresh for each reply, so
                // nothing left over from an earlier reply can leak into this one.
                ReceiveStateObject state = new ReceiveStateObject() { workSocket = _socket };

                commsError = null;
                goSignal.Reset();
                _socket.BeginReceive(state.buffer, 0, ReceiveStateObject.bufferSize, SocketFlags.None, new AsyncCallback(ReceiveCallback), state);

                // With waitMsecs 30000 the message reads "within 30 seconds". ExchangeObjects
                // passes -1 while no device id is known, so that first reply is awaited
                // indefinitely.
                if (!goSignal.WaitOne(waitMsecs))
                    throw new MISISAPIException(string.Format("API failed to respond within {0} seconds", waitMsecs / 1000.0));

                if (commsError != null)
                    throw commsError;

                if (!ReferenceEquals(_logger, null))
                    _logger.Write(state.finalResponse.ToString(), string.Concat(req.Function.Name, "_out"));
                // Res.Factory.Make receives the request together with the text, so the reply is
                // parsed in the context of the request that produced it.
                return Res.Factory.Make(req, state.finalResponse.ToString());
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                // Dropping the socket here makes the next ExchangeObjects create and connect a new
                // one instead of reading a stale or half-read stream. The exception itself is
                // rethrown unchanged.
                DiscardSocket();
                throw;
            }
        }

        /// <summary>
        /// Handles each completed chunk. It appends the decoded text, then either signals
        /// completion, records a premature close as an error, or starts another receive into the
        /// same state object.
        /// </summary>
        private void ReceiveCallback(IAsyncResult ar)
        {
            try
            {
                ReceiveStateObject state = (ReceiveStateObject)ar.AsyncState;
                Socket client = state.workSocket;

                int bytesRead = client.EndReceive(ar);
                // A zero-byte read appends nothing; if the text still lacks the terminator,
                // the receive fails because the connection has closed.
                if (bytesRead > 0)
                {
                    char[] chars = new char[state.decoder.GetCharCount(state.buffer, 0, bytesRead)];
                    int charCount = state.decoder.GetChars(state.buffer, 0, bytesRead, chars, 0);
                    state.finalResponse.Append(chars, 0, charCount);
                }

                // A reply counts as complete when the accumulated text ends with CRLF. The check
                // runs after every chunk, including a zero-byte one.
                if (state.finalResponse.ToString().EndsWith("\r\n"))
                {
                    goSignal.Set();
                }
                else if (bytesRead == 0)
                {
                    commsError = new MISISAPIException("API closed the connection before the response was complete");
                    goSignal.Set();
                }
                else
                {
                    // Chaining the receive with the same state keeps the text accumulating in
                    // finalResponse, and lets the decoder carry a UTF-8 sequence that is split
                    // across two 256-byte reads.
                    client.BeginReceive(
                        state.buffer,
                        0,
                        ReceiveStateObject.bufferSize,
                        SocketFlags.None,
                        new AsyncCallback(ReceiveCallback),
                        state
                    );
                }
            }
            catch (ObjectDisposedException ex)
            {
                // Reached when the socket was closed while a receive was still pending. It neither
                // records an error nor sets goSignal, so a Receive still waiting ends only through
                // its own timeout.
                ProjectData.SetProjectError(ex);
                var e = ex;
                ProjectData.ClearProjectError();
            }
            catch (Exception ex2)
            {
                // Any other failure is stored before the signal is set, so Receive rethrows it on
                // the calling thread.
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                commsError = e;
                goSignal.Set();
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// The single path by which requests reach the API. It applies the throttle, then holds
        /// _socketLock through connect, send and receive. It checks that the reply's RequestUID
        /// matches the request, and adopts and persists a newly issued device id.
        /// </summary>
        private AbstractResponse ExchangeObjects(Request req)
        {
            AbstractResponse resp;
            if (req == null)
                throw new ArgumentNullException("req");

            // The throttle is checked before the lock and before any socket work, so a refused
            // request never touches the connection. Demographics-only record reads are never
            // counted.
            if (req.Function is Req.GetPatientRecord && !((Req.GetPatientRecord) req.Function).Filter.IsDemographicsOnly && _GetPatientRecordLimiter.IsThrottled())
                throw new MISISAPIThrottleException("GetPatientRecord", ITS_TOO_SOON);

            bool wantNewDeviceId;
            lock (_socketLock)
            {
                // A null socket means there has been no exchange yet or the last one failed; a new
                // unconnected socket is created here and Connect does the rest.
                if (_socket == null)
                    _socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

                Connect();
                Send(req);
                // Checked after Send, so the request has already gone out with whatever id the
                // factory held. An unknown id means this reply will carry the newly issued one.
                wantNewDeviceId = !_factory.DeviceIdIsKnown();
                // The value is milliseconds, or -1 for no limit when a device id is still awaited.
                int secondsToWait = ((wantNewDeviceId) ? -1 : _msecsToWaitForResponse);
                resp = Receive(req, secondsToWait); // hang and wait for a response
            }

            // The comparison is binary and case-sensitive. A mismatch raises a plain Exception,
            // which the public methods wrap into MISISAPIException.
            if (Operators.CompareString(resp.RequestUID, req.UID, false) != 0)
                throw new Exception(string.Format("Expecting response to {0} but received {1}", req.UID, resp.RequestUID));

            // note that upon the initial request for a new device id and thereafter each time we connect
            // our new device id will be returned. Nice stable API
            if (wantNewDeviceId)
                PersistDeviceId(resp);

            return resp;
        }

        /// <summary>
        /// An Error reply changes nothing and returns false. Otherwise the reply's DeviceId becomes
        /// the factory's id for all later requests and is offered to PersistSetting handlers; with
        /// no handlers it is kept in memory only.
        /// </summary>
        private bool PersistDeviceId(AbstractResponse response)
        {
            if (response is Error)
                return false;

            _factory.DeviceId = response.DeviceId;

            // now persist it...
            PersistSettingEventArgs args = new PersistSettingEventArgs(DEVICE_ID, response.DeviceId);
            if (PersistSettingEvent != null)
                PersistSettingEvent(this, args);
            return true;
        }

        /// <summary>
        /// Shutdown, disconnect and close run in that order, and any error from them is ignored
        /// because the socket may already be broken. The field is always nulled afterwards, even
        /// when closing fails.
        /// </summary>
        private void DiscardSocket()
        {
            if (!ReferenceEquals(_socket, null))
            {
                try
                {
                    _socket.Shutdown(SocketShutdown.Both);
                    _socket.Disconnect(reuseSocket: true);
                    _socket.Close();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    var e = ex;
                    ProjectData.ClearProjectError();
                }
                _socket = null;
            }
        }

        /// <summary>
        /// Passed to MISISAPIThrottleException whenever the GetPatientRecord throttle refuses a
        /// request.
        /// </summary>
        private const string ITS_TOO_SOON = "Sorry, SystmOne restricts how frequently patient records may be opened";

        // ---------------------------------------------------------------
        private static address SystmOneAddressToOurs(AbstractAddress theirs)
        {
            // Collects the non-empty address parts in order (house name, house number with road,
            // locality, town, county) so that gaps are closed up. For example, an address with
            // only a number, a road and a town yields Address1 "number road", Address2 the town,
            // and Address3 to Address5 null.
            Queue<string> lines = new Queue<string>();
            if (!string.IsNullOrEmpty(theirs.HouseName))
                lines.Enqueue(theirs.HouseName);

            string tmp;
            // Joining with a space and trimming keeps a lone number or a lone road without a stray
            // space. When both are null or empty the result is an empty string, and that line is
            // skipped.
            tmp = (theirs.HouseNumber + " " + theirs.Road).Trim();
            if (!string.IsNullOrEmpty(tmp))
                lines.Enqueue(tmp);

            if (!string.IsNullOrEmpty(theirs.Locality))
                lines.Enqueue(theirs.Locality);

            if (!string.IsNullOrEmpty(theirs.Town))
                lines.Enqueue(theirs.Town);

            if (!string.IsNullOrEmpty(theirs.County))
                lines.Enqueue(theirs.County);

            // Each Address field takes the next queued line or null once the queue runs out. The
            // postcode is copied separately and never takes part in the compaction.
            return new address
            {
                Address1 = ((lines.Count == 0) ? null : lines.Dequeue()),
                Address2 = ((lines.Count == 0) ? null : lines.Dequeue()),
                Address3 = ((lines.Count == 0) ? null : lines.Dequeue()),
                Address4 = ((lines.Count == 0) ? null : lines.Dequeue()),
                Address5 = ((lines.Count == 0) ? null : lines.Dequeue()),
                PostCode = theirs.Postcode,
            };
        }
        /// <summary>
        /// "M", "F", "I" and "U" pass through unchanged. Anything else, including null, lower case
        /// or an empty string, becomes 'U'.
        /// </summary>
        private static char SystmOneGenderCodeToOurs(string genderCode)
        {
            char result;
            switch (genderCode)
            {
                case "M":
                    {
                        result = 'M';
                        break;
                    }
                case "F":
                    {
                        result = 'F';
                        break;
                    }
                case "I":
                    {
                        result = 'I';
                        break;
                    }
                case "U":
                    {
                        result = 'U';
                        break;
                    }
                default:
                    {
                        result = 'U';
                        break;
                    }
            }

            return result;
        }
        /// <summary>
        /// The reverse of SystmOneGenderCodeToOurs. The match is case-sensitive, so 'm' or any
        /// other character becomes "U".
        /// </summary>
        private static string OurGenderCodeToSystmOnes(char genderCode)
        {
            string result;
            switch (genderCode)
            {
                case 'M':
                    {
                        result = "M";
                        break;
                    }
                case 'F':
                    {
                        result = "F";
                        break;
                    }
                case 'I':
                    {
                        result = "I";
                        break;
                    }
                case 'U':
                    {
                        result = "U";
                        break;
                    }
                default:
                    {
                        result = "U";
                        break;
                    }
            }

            return result;
        }
        /// <summary>
        /// Flattens every clinical-code entry of every event into one list. Each code takes its
        /// AssignedDate from its event's OnThe, and entries of other kinds are skipped.
        /// </summary>
        private static coded_data_list SystmOneCodedDataToOurs(Res.GetPatientRecord fromAPIRec)
        {
            coded_data_list result = new coded_data_list();
            
            foreach (var tmp in fromAPIRec.Clinical.Events)
            {
                var evnt = tmp.Value;
                foreach (var entry in evnt.Entries)
                {
                    if (entry is GetPatientRecord_ClinicalEventEntryClinicalCode)
                    {
                        GetPatientRecord_ClinicalEventEntryClinicalCode entr = (GetPatientRecord_ClinicalEventEntryClinicalCode)entry;
                        var cd = new coded_data();
                        cd.AssignedDate = evnt.OnThe;
                        cd.CodeValue = entr.CodeValue;
                        cd.CodeScheme = entr.CodeScheme;
                        cd.CodeTerm = entr.CodeTerm;
                        result.Add(cd);
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Builds a patient from a record that must carry Identity and Demographics. The local ID
        /// is Identity.Value and the NHS field is Identity.NHSNumber.
        /// </summary>
        private static patient SystmOnePatientToOurs(Res.GetPatientRecord fromAPIRec)
        {
            var result = new patient();
            result.ID = fromAPIRec.Identity.Value;
            result.Title = fromAPIRec.Demographics.Title;
            result.NHS = fromAPIRec.Identity.NHSNumber;
            result.Forename = fromAPIRec.Demographics.FirstName;
            result.Middlenames = fromAPIRec.Demographics.MiddleNames;
            // Initials are derived from the forename followed by the middle names, joined with a
            // space.
            result.Initials = ModCALVOVIO.GetInitials(result.Forename + " " + result.Middlenames, "");
            result.Surname = fromAPIRec.Demographics.Surname;
            result.Alias = fromAPIRec.Demographics.KnownAs;
            result.Sex = Conversions.ToString(SystmOneGenderCodeToOurs(fromAPIRec.Demographics.Sex));
            result.DOB = fromAPIRec.Demographics.DateOfBirth;
            // Always true here. patient_search_by_NHS_number's "Current" test therefore always
            // passes for patients mapped by this method.
            result.Current = true;
            result.UsualGPId = fromAPIRec.Demographics.UsualGPUserName;

            var consent = new patient_consent();
            // Only the exact, case-sensitive texts "Yes" and "No" set SmsConsent. Any other value,
            // including null, leaves the consent object at its default.
            if (Operators.CompareString(fromAPIRec.Demographics.SMSConsent, "Yes", false) == 0)
                consent.SmsConsent = true;
            else if (Operators.CompareString(fromAPIRec.Demographics.SMSConsent, "No", false) == 0)
                consent.SmsConsent = false;
            result.Consent = consent;

            if (fromAPIRec.Demographics.Address != null)
            {
                var addr = SystmOneAddressToOurs(fromAPIRec.Demographics.Address);
                // The single address is tagged "home", which is why the home telephone below is
                // attached to the first address.
                addr.Title = "home";
                result.Addresses.Add(addr);
            }
            if (!string.IsNullOrEmpty(fromAPIRec.Demographics.HomeTelephone))
            {
                var self = ModCALVOVIO.GetTelephoneParts(fromAPIRec.Demographics.HomeTelephone);
                telephoneContact tel = new telephoneContact(self) { Title = "Home" };
                // The home number is filed under the first address when one exists and under the
                // patient otherwise. The alternate, mobile, work and email contacts always go
                // under the patient.
                if (result.Addresses.Count > 0)
                    result.Addresses[0].Contacts.Add(tel);
                else
                    result.Contacts.Add(tel);
            }
            if (!string.IsNullOrEmpty(fromAPIRec.Demographics.AlternateTelephone))
            {
                var self = ModCALVOVIO.GetTelephoneParts(fromAPIRec.Demographics.AlternateTelephone);
                telephoneContact tel = new telephoneContact(self) { Title = "Alternate" };
                result.Contacts.Add(tel);
            }
            if (!string.IsNullOrEmpty(fromAPIRec.Demographics.MobileTelephone))
            {
                var self = ModCALVOVIO.GetTelephoneParts(fromAPIRec.Demographics.MobileTelephone);
                telephoneContact tel = new telephoneContact(self) { Title = "Mobile" };
                result.Contacts.Add(tel);
            }
            if (!string.IsNullOrEmpty(fromAPIRec.Demographics.WorkTelephone))
            {
                var self = ModCALVOVIO.GetTelephoneParts(fromAPIRec.Demographics.WorkTelephone);
                telephoneContact tel = new telephoneContact(self) { Title = "Work" };
                result.Contacts.Add(tel);
            }

            if (!string.IsNullOrEmpty(fromAPIRec.Demographics.EmailAddress))
            {
                var tel = new emailContact() { Address = fromAPIRec.Demographics.EmailAddress };
                result.Contacts.Add(tel);
            }

            return result;
        }
        /// <summary>
        /// The user name serves as ID, AppointmentStaffId and Mnemonic, so staff are matched
        /// everywhere else in this class by user name.
        /// </summary>
        private static staff SystmOneStaffToOurs(GetOrganisationMetaData_User fromUserRecord)
        {
            staff result = new staff();
            result.ID = fromUserRecord.UserName;
            result.AppointmentStaffId = fromUserRecord.UserName;
            // For example, NationalIDType "T" and NationalID "123" give GUID "T/123". An empty or
            // null NationalID leaves GUID null.
            result.GUID = string.IsNullOrEmpty(fromUserRecord.NationalID) ? null : fromUserRecord.NationalIDType + "/" + fromUserRecord.NationalID;
            result.Title = fromUserRecord.Title;
            result.Forename = fromUserRecord.FirstName;
            result.Middlenames = fromUserRecord.MiddleNames;
            result.Surname = fromUserRecord.Surname;
            result.Initials = ModCALVOVIO.GetInitials(fromUserRecord.FirstName + " " + fromUserRecord.MiddleNames, "");
            result.Sex = Conversions.ToString(SystmOneGenderCodeToOurs(fromUserRecord.Gender));
            result.Mnemonic = fromUserRecord.UserName;
            // these are available through the API's GetOrganisationMetaData.Site.Users call but not through GetOrganisationMetaData
            result.Consult = fromUserRecord.AccessRights["Sees Patients"];
            // Always true, so get_appointment_owners ends up including every user returned by the
            // API.
            result.Active = true;
            result.Category = fromUserRecord.Role;
            return result;
        }
        /// <summary>
        /// Turns each free slot of a clinic into an Available appointment_slot. The slot's Id packs
        /// in everything book_appointment later needs to book it.
        /// </summary>
        private static appointment_slot_list SystmOneClinicToOurAppointments(AppointmentClinic fromClinic)
        {
            var result = new appointment_slot_list();
            foreach (var slot in fromClinic.Slots)
            {
                var cand_slot = new appointment_slot();

                // create a unique id that contains details of this slot.
                // We have to do this because AppointmentInFull API method
                // needs these details and they don't come back with the AppointmentGetSlots                
                DateTime dt = Conversions.ToDate(slot.DateTimeStart).ToUniversalTime();
                // The start is converted to UTC and written with a literal Z, so book_appointment
                // can parse it back and convert it to local time.
                string dtw = dt.ToString("yyyy-MM-ddTHH:mm:ssZ");
                string[] parts = { fromClinic.UserName, fromClinic.SiteName, fromClinic.ClinicType, slot.SlotType, dtw, slot.Duration };
                // The Id has six fields in a fixed order, for example
                // "user|site|clinic|slottype|<UTC start>|15". book_appointment splits it on '|'
                // and reads the fields by position, so the order here and there must stay in step.
                cand_slot.Id = string.Join("|", parts);
                cand_slot.StartTime = dt;

                // The Id keeps the raw duration text while Duration holds its integer value; a
                // non-numeric duration makes ToInteger throw.
                cand_slot.Duration = new int?(Conversions.ToInteger(slot.Duration));
                cand_slot.Type = slot.SlotType;
                cand_slot.TypeId = slot.SlotType;
                cand_slot.Site = fromClinic.SiteName;
                cand_slot.SiteId = fromClinic.SiteName;
                cand_slot.Session = fromClinic.ClinicType;
                cand_slot.SessionId = fromClinic.ClinicType;
                cand_slot.SessionHolders = new List<string> { fromClinic.UserName };
                cand_slot.Status = appointment_slot.SlotStatus.Available;
                cand_slot.Notes = new Dictionary<string, string>();
                cand_slot.ConsultingStaffId = fromClinic.UserName;

                result.Add(cand_slot);
            }
            return result;
        }
        /// <summary>
        /// Maps appointments from a patient record keyed by UID. Each slot's Id is the appointment
        /// UID, and its comments go into Notes under "Notes".
        /// </summary>
        private static appointment_slot_list SystmOnePatientAppointmentListToOurs(Dictionary<string, GetPatientRecord_NonClinical_Appointment> from)
        {
            var result = new appointment_slot_list();
            foreach (var appt in from.Values)
            {
                var cand_slot = new appointment_slot();
                cand_slot.Id = appt.UID;
                cand_slot.StartTime = appt.clinic_slot_start;
                cand_slot.Duration = appt.clinic_slot_duration;
                cand_slot.Type = appt.clinic_slot_slottype;
                cand_slot.Site = appt.clinic_sitename;
                cand_slot.Session = appt.clinic_clinictype;
                cand_slot.SessionHolders = new List<string> { appt.clinic_username };
                // The cast between the two SlotStatus enums works by underlying numeric value, so
                // their members must line up for the status to survive.
                cand_slot.Status = (appointment_slot.SlotStatus)SystmOneAppointmentStatusStringToSlotStatus(appt.status);
                if (!string.IsNullOrEmpty(appt.comments))
                    cand_slot.Notes.Add("Notes", appt.comments);

                cand_slot.ConsultingStaffId = appt.clinic_username;

                result.Add(cand_slot);
            }
            return result;
        }
        /// <summary>
        /// The API gives slot types only as names, so the name serves as both Id and Description.
        /// </summary>
        private static appointment_slot_type SystmOneSlotTypeToOurs(string SlotType)
        {
            return new appointment_slot_type
            {
                Id = SlotType,
                Description = SlotType,
            };
        }

        /// <summary>
        /// Maps the API's appointment status text onto SlotStatus. Several texts share one result:
        /// "waiting" and "arrived" both become Waiting, all four cancellation reasons become
        /// Cancelled, and any unrecognised text becomes NotKnown.
        /// </summary>
        private static AppointmentSlotInFull.SlotStatus SystmOneAppointmentStatusStringToSlotStatus(string s)
        {
            AppointmentSlotInFull.SlotStatus result;
            // Lowercasing makes the match case-insensitive, so "Did Not Attend" becomes DNA. A
            // null status throws here.
            string si = s.ToLower();
            switch (si)
            {
                case "available":
                    result = AppointmentSlotInFull.SlotStatus.Available;
                    break;
                case "blocked":
                    result = AppointmentSlotInFull.SlotStatus.Unavailable;
                    break;
                case "booked":
                    result = AppointmentSlotInFull.SlotStatus.Booked;
                    break;
                case "waiting":
                    result = AppointmentSlotInFull.SlotStatus.Waiting;
                    break;
                case "arrived":
                    result = AppointmentSlotInFull.SlotStatus.Waiting;
                    break;
                case "in progress":
                    result = AppointmentSlotInFull.SlotStatus.BeingSeen;
                    break;
                case "finished":
                    result = AppointmentSlotInFull.SlotStatus.Left;
                    break;
                case "cancelled by patient":
                case "cancelled by unit":
                case "cancelled due to death":
                case "cancelled by other service":
                    result = AppointmentSlotInFull.SlotStatus.Cancelled;
                    break;
                case "did not attend":
                    result = AppointmentSlotInFull.SlotStatus.DNA;
                    break;
                case "patient walked out":
                    result = AppointmentSlotInFull.SlotStatus.WalkedOut;
                    break;
                default:
                    result = AppointmentSlotInFull.SlotStatus.NotKnown;
                    break;
            }

            return result;
        }

        /// <summary>
        /// Expands one diary result, which holds one patient and their appointments, into one slot
        /// per clinic slot. An optional status filter applies, and slots starting before
        /// minDateTime are dropped.
        /// </summary>
        private static List<appointment_slot> SystmOneDiaryResultToOurAppointments(GetDiary_Result fromResult, DateTime minDateTime, AppointmentSlotInFull.SlotStatus? status = null)
        {
            var result = new List<appointment_slot>();

            // A single demographics object is shared by every slot built from this result. Both ID
            // and NhsNumber take Identity.Value.
            var fromPatient = new patient_demographics
            {
                Title = fromResult.Demographics.Title,
                Forename = fromResult.Demographics.FirstName,
                Middlenames = fromResult.Demographics.MiddleNames,
                Surname = fromResult.Demographics.Surname,
                KnownAs = fromResult.Demographics.KnownAs,
                Sex = Conversions.ToString(SystmOneGenderCodeToOurs(fromResult.Demographics.Sex)),
                DOB = fromResult.Demographics.DateOfBirth,
                ID = fromResult.Identity.Value,
                NhsNumber = fromResult.Identity.Value
            };

            foreach (var appt in fromResult.Appointments)
            {
                var ourStatus = SystmOneAppointmentStatusStringToSlotStatus(appt.Status);

                // With no status every appointment passes. Otherwise only appointments whose
                // mapped status equals it by numeric value pass; for example, Waiting keeps both
                // "waiting" and "arrived".
                if (status == null || ((int)ourStatus == (int?)status))
                {
                    foreach (var slot in appt.Clinic.Slots)
                    {
                        DateTime sta = Conversions.ToDate(slot.DateTimeStart);

                        // The cut-off is compared before the UTC conversion below, so minDateTime
                        // must be in the same local clock as the slot text. patient_appointments
                        // and get_booked_appointments_by_date pass values already run through
                        // ToLocalTime.
                        if (DateTime.Compare(sta, minDateTime) >= 0)
                        {
                            // This returns local time, convert it to UTC time
                            TimeZoneInfo srcTime = TimeZoneConverter.TZConvert.GetTimeZoneInfo("GMT Standard Time");
                            // The slot text is read as UK local time and converted with daylight
                            // saving taken into account. For example, a 10:00 summer start becomes
                            // 09:00 UTC, and a 10:00 winter start stays 10:00 UTC.
                            sta = TimeZoneInfo.ConvertTimeToUtc(sta, srcTime);
                            Dictionary<string, string> tmp = new Dictionary<string, string>();
                            // A null comment leaves Notes empty, while an empty string is still
                            // added under "Notes".
                            if (!ReferenceEquals(appt.Comments, null))
                                tmp.Add("Notes", appt.Comments);

                            // Each slot takes its Id from the appointment UID, which is the id
                            // that arrive_patient and cancel_appointment send back. The three
                            // booleans record whether Flags contains each of the listed texts.
                            var o = new appointment_slot
                            {
                                Id = appt.AppointmentUID,
                                Patient = fromPatient,
                                StartTime = sta,
                                Duration = new int?(Conversions.ToInteger(slot.Duration)),
                                Type = slot.SlotType,
                                TypeId = slot.SlotType,
                                Site = appt.Clinic.SiteName,
                                SiteId = appt.Clinic.SiteName,
                                Session = appt.Clinic.ClinicType,
                                SessionId = appt.Clinic.ClinicType,
                                Notes = tmp,
                                ConsultingStaffId = appt.Clinic.UserName,
                                Status = (appointment_slot.SlotStatus)ourStatus,
                                SessionHolders = new List<string> { appt.Clinic.UserName },
                                IsTelephoneAppointment = appt.Flags.Contains("Telephone Appointment"),
                                IsVideoAppointment = appt.Flags.Contains("Video Consultation"),
                                PreventSelfCheckIn = appt.Flags.Contains("Prevent Self Check-In"),
                            };

                            result.Add(o);
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Returns only -1, when ActivationChecker reports the application active, or 0 otherwise.
        /// It is a presence marker, not a real window handle.
        /// </summary>
        private nint handleOfClinicalGUI()
        {
            ActivationChecker actChk = new ActivationChecker();
            return (nint)(actChk.IsSystmOneActive() ? -1 : 0);
        }

        /// <summary>
        /// Every API method that calls this fails when it returns false. Setting require_ui to
        /// false makes it always return true, so calls go straight to the socket.
        /// </summary>
        public bool is_active()
        {
            // return true if the clinical system is running
            if (!requireUi) return true; // because we don't care
            return !(handleOfClinicalGUI() == IntPtr.Zero);
        }

        /// <summary>
        /// Creates and returns a folder named temp/&lt;assembly name&gt;/42/&lt;local time to
        /// ten-thousandths of a second&gt;. Each call normally gets its own folder, so deleting
        /// that folder later removes only its own files.
        /// </summary>
        private string TempPathForAttachedFiles()
        {
            var path = Path.Combine(Path.Combine(Path.Combine(Path.GetTempPath(), Assembly.GetExecutingAssembly().GetName().Name), 42.ToString()), DateTime.Now.ToString("yyyyMMddHHmmssffff"));
            Directory.CreateDirectory(path);
            return path;
        }

        /// <summary>
        /// Prepares coded entries, URLs and files for base_attach. It modifies the passed info and
        /// coded_data objects in place, and adds a free-text line only when there is nothing else
        /// to record.
        /// </summary>
        public string patient_attach(string id, patient_attachment_info info, patient_attachment_data[] attachments, bool dryRun)
        {
            if (!string.IsNullOrEmpty(info.Detail))
                info.Detail = "\r\n" + info.Detail;

            var freeText = new List<string>();
            var codes = new List<coded_data>();
            var urls = new List<attachment_url>();
            urls.AddRange(info.Urls);

            var attachmentsToDeleteAfterUpload = new List<patient_attachment_data>();

            // SystmOne API (25 March 2019) only allows for 1 codedvalue per code
            foreach (var c in info.Coding)
            {
                bool storeWhereItBelongs = true;
                // "Synthesize" a value from CodedDataValues if we don't have a Value field
                // or we don't have a Value field and no extended values lis
                if (c.CodedDataValues != null)
                {
                    if (c.CodedDataValues.Count > 1)
                        throw new CALVOVIOException("Too many coded values, this API only accepts 1 per coded entry");

                    if (c.CodedDataValues.Count > 0)
                    {
                        if (!string.IsNullOrEmpty(c.CodedDataValues[0].UOM))
                        {
                            c.Value = c.CodedDataValues[0].Value;
                            c.Units = c.CodedDataValues[0].UOM;
                        }
                        else
                            c.FreeText = c.CodedDataValues[0].Value;

                        storeWhereItBelongs = false;
                    }
                }

                // Codes without an extra value carry the (CRLF-prefixed) detail as their free
                // text, so a code-only upload still keeps the detail.
                if (storeWhereItBelongs)
                    c.FreeText = info.Detail;

                codes.Add(c);
            }

            bool firstFileAttached = true;
            if (attachments != null)
            {
                foreach (patient_attachment_data attachment in attachments)
                {
                    // Only the first file gets the formatted heading and detail as its comments;
                    // later files keep the comments they came with.
                    if (firstFileAttached)
                        attachment.Comments = info.HeadingTitleAndDetailLooselyFormatted;
                    firstFileAttached = false;

                    attachmentsToDeleteAfterUpload.Add(attachment);
                }
            }

            // The heading and detail are stored as a lone free-text line only when there are no
            // URLs, files or codes to carry them.
            if ((urls.Count == 0) && (attachmentsToDeleteAfterUpload.Count == 0) && (codes.Count == 0))
            {
                // patient has merely typed something into Heading or Detail in CALVOVIO
                string snippet = info.HeadingTitleAndDetailLooselyFormatted;
                freeText.Add(snippet);
            }
            return base_attach(id, info, freeText, codes, urls, attachmentsToDeleteAfterUpload);
        }

        /// <summary>
        /// Builds one clinical event for patient id, with entries in the order URLs, codes, files,
        /// free text, and sends it as an UpdatePatientRecord. It returns the first event UID of the
        /// reply. Files are written to temporary folders that are always removed afterwards.
        /// </summary>
        public string base_attach(string id, patient_attachment_info info, IEnumerable<string> freeText, IEnumerable<coded_data> codes, IEnumerable<attachment_url> urls, IEnumerable<patient_attachment_data> attachments)
        {
            if (string.IsNullOrEmpty(id))
                throw new ArgumentNullException("id");

            // DateAttached is converted into UK local time for the event's OnThe. This also
            // changes the caller's info object.
            info.DateAttached = TimeZoneInfo.ConvertTime(info.DateAttached, TimeZoneConverter.TZConvert.GetTimeZoneInfo("GMT Standard Time"));

            string returnIdOfUploadedDocument;
            var filesToDelete = new List<string>();

            try
            {
                // This check sits inside the try, but its MISISAPIException passes through the
                // first catch unchanged.
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                var data = new List<UpdatePatientRecord_ClinicalEventEntryAbstract>();

                foreach (var url in urls)
                {
                    var c = new UpdatePatientRecord_ClinicalEventEntryUrlAttachment
                    {                        
                        Url = url.Url,
                        Comments = url.Comments,
                    };
                    data.Add(c);
                }
                foreach (var code in codes)
                {
                    string v3scheme;
                    // A null scheme is treated as empty. "Read V2" and empty both become CTV3,
                    // "SNOMED CT" becomes Snomed, and any other scheme is skipped without error.
                    switch (code.CodeScheme ?? string.Empty)
                    {
                        case "Read V2":
                            v3scheme = "CTV3";
                            break;
                        case "SNOMED CT":
                            v3scheme = "Snomed";
                            break;
                        case "":
                            v3scheme = "CTV3";
                            break;
                        default:
                            continue;
                    }

                    var c = new UpdatePatientRecord_ClinicalEventEntryClinicalCode
                    {
                        Scheme = v3scheme,
                        Code = code.CodeValue,
                        FreeText = code.FreeText,
                        Value = code.Value,
                        Units = code.Units
                    };
                    data.Add(c);
                }
                // Each file goes into its own new temporary folder, which the finally block
                // deletes by the file's parent directory.
                foreach (var attach in attachments)
                {
                    // save to a temp file
                    string folder = Path.GetFullPath(TempPathForAttachedFiles());
                    string path = Path.GetFullPath(Path.Combine(folder, attach.Name));
                    // Rejects a name whose full path resolves outside the folder; for example,
                    // "..\x.txt" resolves one level up and raises ArgumentException, which the
                    // general catch wraps into MISISAPIException.
                    if (!path.StartsWith(folder.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
                        throw new ArgumentException(string.Format("Invalid attachment name '{0}'", attach.Name), "attachments");
                    File.WriteAllBytes(path, attach.Data);
                    filesToDelete.Add(path);

                    var f = new UpdatePatientRecord_ClinicalEventEntryAttachment
                    {
                        DocumentPath = path,
                        Comments = attach.Comments,
                    };
                    data.Add(f);
                }
                foreach (string line in freeText)
                {
                    var f = new UpdatePatientRecord_ClinicalEventEntryFreeText
                    {
                        Line = line,
                    };
                    data.Add(f);
                }
                // All entries go into a single event attributed to StaffId, so the reply's first
                // event UID identifies the whole upload.
                var evnt = new UpdatePatientRecord_ClinicalEvent();
                foreach (var entry in data)
                    evnt.Entries.Add(entry);
                evnt.UserName = info.StaffId;
                evnt.OnThe = info.DateAttached;

                var reqObj = _factory.CreateUpdatePatientRecordObject();

                Req.UpdatePatientRecord v3MakeRecord = (Req.UpdatePatientRecord)reqObj.Function;
                v3MakeRecord.Identity = PatientIdentityReq.Matching(id);
                v3MakeRecord.Clinical.Events.Add(evnt);
                // No appointment data goes with this update, and the record is closed again when
                // it is done.
                v3MakeRecord.NonClinical = null;
                v3MakeRecord.LeaveRecordOpen = false;

                var response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                var write_resp = (Res.UpdatePatientRecord)response;

                // An empty or missing EventUIDs list leaves nothing to return as the attachment
                // id, so the call fails.
                if (write_resp.EventUIDs == null || write_resp.EventUIDs.Count == 0)
                    throw new CALVOVIOException("Could not determine attachmentId");

                returnIdOfUploadedDocument = write_resp.EventUIDs[0];
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                throw;
            }
            catch (CALVOVIOException ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw;
            }
            catch (Exception ex3)
            {
                ProjectData.SetProjectError(ex3);
                var e = ex3;
                // Everything else, such as IO errors or the attachment-name check, is wrapped so
                // callers see a single exception type.
                throw new MISISAPIException(e.Message, e);
            }
            finally
            {
                // Deletion failures are ignored so that cleanup cannot replace the upload's own
                // result or exception.
                if (filesToDelete.Count > 0)
                {
                    try
                    {
                        foreach (string s in filesToDelete)
                            Directory.Delete(Path.GetDirectoryName(s), recursive: true);
                    }
                    catch (Exception ex4)
                    {
                        ProjectData.SetProjectError(ex4);
                        var e = ex4;
                        ProjectData.ClearProjectError();
                    }
                }
            }
            return returnIdOfUploadedDocument;
        }
        /// <summary>
        /// Records a blood-pressure pair as two coded entries through patient_attach, after
        /// checking the patient, staff, date and both readings.
        /// </summary>
        public string patient_attach_bp(attach_params_bp @params)
        {
            if (string.IsNullOrEmpty(@params.PatientId))
                throw new ArgumentNullException("PatientId");

            if (string.IsNullOrEmpty(@params.StaffId))
                throw new ArgumentNullException("StaffId");

            if (!@params.DateAttached.HasValue)
                throw new ArgumentNullException("DateAttached");

            // Zero and negative readings are rejected before anything is sent.
            if (@params.Systolic <= 0)
                throw new ArgumentOutOfRangeException("Systolic", @params.Systolic, "Must be a numeric value > 0");

            if (@params.Diastolic <= 0)
                throw new ArgumentOutOfRangeException("Diastolic", @params.Diastolic, "Must be a numeric value > 0");

            // 24 May 2019 A much better approach is to use CodedData's
            /*  DateAttached will be the assigned date
                CodePair will be code (Read V2) & value (numeric value)
                Heading & Detail will go in free text 
            */
            patient_attachment_info info = new patient_attachment_info
            {
                Id = @params.PatientId,
                Heading = @params.Heading,
                Detail = @params.Detail,    // 24 May 2019 -- this can go in the comments
                DateAttached = @params.DateAttached.Value,
                StaffId = @params.StaffId,
                StaffGUID = null,
            };

            // CodeScheme is empty here while the diastolic code uses "Read V2"; base_attach maps
            // both to CTV3, so the two readings go out under the same scheme.
            coded_data systolic = new coded_data
            {
                AssignedDate = @params.DateAttached,
                CodeScheme = string.Empty,
                CodeValue = "2469.",              // "Read Version 2" term for systolic BP 
                CodeTerm = "Systolic blood pressure"
            };
            // Each code carries one value with the unit "mmHg", so patient_attach moves it into
            // Value and Units. Because codes are present, no separate free-text line is added.
            systolic.CodedDataValues.Add(coded_data_value.WellKnownDescription.systolic, @params.Systolic.ToString(), "mmHg");
            info.Coding.Add(systolic);

            coded_data diastolic = new coded_data
            {
                AssignedDate = @params.DateAttached,
                CodeScheme = "Read V2",
                CodeValue = "246A.",              // "Read V2" term for diastolic BP 
                CodeTerm = "Diastolic blood pressure"
            };
            diastolic.CodedDataValues.Add(coded_data_value.WellKnownDescription.diastolic, @params.Diastolic.ToString(), "mmHg");
            info.Coding.Add(diastolic);

            // An empty array means no files are uploaded; only the two coded entries are sent.
            var attachments = new List<patient_attachment_data>();
            var dataArray = attachments.ToArray();

            // NB - we only get an ID for the attachment - other information like associated heading etc are gone forever
            return patient_attach(@params.PatientId, info, dataArray, false);
        }

        /// <summary>
        /// Asks the API to write document attachment_id of patient id into a fresh temporary
        /// folder, then loads it into a patient_attachment_data. The folder is deleted in every
        /// case.
        /// </summary>
        public patient_attachment_data patient_attachment(string id, string attachment_id)
        {
            if (string.IsNullOrEmpty(id))
                throw new ArgumentNullException("id");

            if (string.IsNullOrEmpty(attachment_id))
                throw new ArgumentNullException("attachment_id");

            patient_attachment_data result;
            string tempDir = null;

            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                // save to a temp file
                tempDir = Path.Combine(Path.GetTempPath(), Assembly.GetExecutingAssembly().GetName().Name);
                // Same layout as TempPathForAttachedFiles: temp/<assembly name>/42/<timestamp>.
                tempDir = Path.Combine(tempDir, 42.ToString());
                tempDir = Path.Combine(tempDir, DateTime.Now.ToString("yyyyMMddHHmmssffff"));
                Directory.CreateDirectory(tempDir);

                var reqObj = _factory.CreateGetDocumentObject();

                var docRec = (Req.GetDocument)reqObj.Function;
                docRec.Identity = PatientIdentityReq.Matching(id);
                docRec.DocumentUID = attachment_id;
                // The API writes the document file into this folder, and the reply's DocumentFile
                // names the file it wrote.
                docRec.WriteTo = tempDir;
                docRec.LeaveRecordOpen = false;

                var response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                var docFile = (Res.GetDocument)response;

                // The data object is built while the file still exists, because the finally block
                // deletes the folder right after.
                result = new patient_attachment_data(docFile.DocumentFile)
                {
                    Path = null
                };  // don't need to pass the path because we are about to destroy it...
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            finally
            {
                // A null tempDir means the failure happened before the folder was named, so there
                // is nothing to clean up. Deletion errors are ignored.
                if (!string.IsNullOrEmpty(tempDir))
                {
                    try
                    {
                        Directory.Delete(tempDir, recursive: true);
                    }
                    catch (Exception ex3)
                    {
                        ProjectData.SetProjectError(ex3);
                        var e = ex3;
                        ProjectData.ClearProjectError();
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Lists downloadable documents for patient id from filterStart onward. Both file
        /// attachments and letters are included, provided they have a DocumentUID.
        /// </summary>
        public patient_attachment_download_list patient_attachments(string id, DateTime filterStart)
        {
            if (string.IsNullOrEmpty(id))
                throw new ArgumentNullException("id");

            patient_attachment_download_list result;

            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                result = new patient_attachment_download_list();

                // ToLocalTime converts a UTC or unspecified value and leaves a Local value as it
                // is.
                filterStart = filterStart.ToLocalTime();    // convert from UTC to local-time for this API's exchange

                var reqObj = _factory.CreateGetPatientRecordObject();

                Req.GetPatientRecord v2Record = (Req.GetPatientRecord)reqObj.Function;
                v2Record.Identity = PatientIdentityReq.Matching(id);
                v2Record.LeaveRecordOpen = false;
                // This filter is not demographics-only unless it says so, so the request is
                // counted by the GetPatientRecord throttle and can be refused as too soon.
                v2Record.Filter = GetPatientRecord_Filter.AttachmentsOnly(filterStart);

                var response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                var pat_rec = (Res.GetPatientRecord)response;

                foreach (var events in pat_rec.Clinical.Events)
                {
                    var tmp = events.Value;
                    foreach (var tmp2 in tmp.Entries)
                    {
                        GetPatientRecord_ClinicalEventEntryAbstract entry = tmp2;

                        // Entries of other kinds are skipped, as are attachments and letters
                        // without a DocumentUID. The date and user come from the enclosing event.
                        if (entry is GetPatientRecord_ClinicalEventEntryAttachment)
                        {
                            var att = (GetPatientRecord_ClinicalEventEntryAttachment)entry;
                            if (!string.IsNullOrEmpty(att.DocumentUID))
                            {
                                var temp = new patient_attachment_download
                                {
                                    DateAttached = tmp.OnThe,
                                    StaffId = tmp.UserName,
                                    StaffGUID = "",
                                    Id = att.DocumentUID,
                                    FileName = att.FileName,
                                    FileSize = att.FileSize,
                                    Comments = att.Comments,
                                };
                                result.Add(temp);
                            }

                        }
                        else if (entry is GetPatientRecord_ClinicalEventEntryLetter)
                        {
                            var lett = (GetPatientRecord_ClinicalEventEntryLetter)entry;
                            if (!string.IsNullOrEmpty(lett.DocumentUID))
                            {
                                // Letters have no file name, so one is built from the type and the
                                // event time; for example, type "Referral" at 14:05 gives
                                // "Referral-<yyyy-MM-dd>-1405". FileSize stays null.
                                var temp = new patient_attachment_download
                                {
                                    DateAttached = tmp.OnThe,
                                    StaffId = tmp.UserName,
                                    StaffGUID = "",
                                    Id = lett.DocumentUID,
                                    FileName = lett.Type + "-" + tmp.OnThe.ToString("yyyy-MM-dd-HHmm"),
                                    FileSize = null,
                                    Comments = lett.Type + "-" + lett.Direction + "-" + tmp.OnThe.ToString("yyyy-MM-dd-HHmm"),
                                };
                                result.Add(temp);
                            }
                        }
                    }
                }
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Reads demographics only and maps them with SystmOnePatientToOurs. Consent is always part
        /// of the result.
        /// </summary>
        public patient patient_demographic(string id, bool getConsent = false)
        {
            if (string.IsNullOrEmpty(id))
                throw new ArgumentNullException("id");

            if (!is_active())
                throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

            patient result;
            try
            {
                var reqObj = _factory.CreateGetPatientRecordObject();
                Req.GetPatientRecord rec = (Req.GetPatientRecord)reqObj.Function;
                rec.Identity = PatientIdentityReq.Matching(id);
                rec.LeaveRecordOpen = false;
                // A demographics-only filter bypasses the GetPatientRecord throttle.
                rec.Filter = GetPatientRecord_Filter.DemographicsOnly();
                AbstractResponse response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                Res.GetPatientRecord resp = (Res.GetPatientRecord)response;
                // A reply without demographics cannot be mapped, so it is treated as a failure.
                if (resp.Demographics == null)
                    throw new MISISAPIException("No demographics for the patient");

                result = SystmOnePatientToOurs(resp);
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Returns the local id of the patient currently open in the clinical application.
        /// </summary>
        public string patient_getcurrent()
        {
            // This check sits outside the try, so it throws CALVOVIOException rather than a
            // wrapped MISISAPIException.
            if (!is_active())
                throw new CALVOVIOException("Cannot find a running instance of TPP SystmOne");

            string result;
            try
            {
                var reqObj = _factory.CreateGetCurrentActivityObject();

                var response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                var resp = (Res.GetCurrentActivity)response;
                // A reply without an Identity means no patient is open. The exception is rethrown
                // as is if it derives from MISISAPIException, and wrapped otherwise.
                if (resp.Identity == null)
                {
                    // no error, but no current patient
                    throw new MISISAPIPatientNotSelectedException("API Error - No active patient or not logged on");
                }
                result = resp.Identity.Value;
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Opens patient id in the clinical application unless another patient's record is already
        /// open. The application window is brought forward before the record is opened.
        /// </summary>
        public void patient_setcurrent(string id)
        {
            if (string.IsNullOrEmpty(id))
                throw new ArgumentNullException("id");

            // set our current patient
            IntPtr i = handleOfClinicalGUI();
            // The marker is -1 or 0, and the int conversion keeps it, so zero still means the
            // application was not found.
            int hSystmOne = (int)i;
            if ((IntPtr)hSystmOne == IntPtr.Zero)
                throw new CALVOVIOException("Cannot find a running instance of TPP SystmOne");

            try
            {
                var reqObj = _factory.CreateGetCurrentActivityObject();

                var response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                var resp = (Res.GetCurrentActivity)response;

                PatientRecord record;

                // The id comparison ignores case.
                if (ReferenceEquals(resp.Identity, null))
                    record = PatientRecord.Nobody;
                else if (string.Compare(resp.Identity.Value, id, ignoreCase: true) == 0)
                    record = PatientRecord.Target;
                else
                    record = PatientRecord.SomeoneElse;

                // An open record belonging to someone else is never replaced; the caller must have
                // it closed first.
                if (record == PatientRecord.SomeoneElse)
                    throw new MISISAPIException("A patient record is already open in TPP SystmOne");

                // The window is brought forward even when the target record is already open.
                bool isIconic = WinAPI.IsIconic(i);
                WinAPI.SwitchToThisWindow(hSystmOne, isIconic);

                // Nothing more to do: the requested patient is already open.
                if (record == PatientRecord.Target)
                    return;

                reqObj = _factory.CreateGetPatientRecordObject();
                var req = (Req.GetPatientRecord)reqObj.Function;
                req.Identity = PatientIdentityReq.Matching(id);
                // LeaveRecordOpen true keeps the record open in the application. The
                // demographics-only filter keeps this request outside the throttle.
                req.LeaveRecordOpen = true;
                req.Filter = GetPatientRecord_Filter.DemographicsOnly();

                response = ExchangeObjects(reqObj);
                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
        }

        /// <summary>
        /// Looks up one patient by NHS number, then keeps the patient only if every other criterion
        /// supplied also matches. The result therefore has zero or one match.
        /// </summary>
        private patient_search_results patient_search_by_NHS_number(patient_search_criteria criteria)
        {
            if (criteria == null)
                throw new ArgumentNullException("criteria");

            if (string.IsNullOrEmpty(criteria.NHS))
                throw new InvalidOperationException("This method needs an NHS number to search for");

            patient_search_results result;
            // A not-found reply is returned as this empty result, not as an error.
            var results = new patient_search_results { maxMatches = int.MaxValue };

            // using GPSOC, you open a patient details and then you can use it. There is no searching by other demographics
            // also, we go straight to the patient
            var reqObj = _factory.CreateGetPatientRecordObject();

            var req = (Req.GetPatientRecord)reqObj.Function;
            req.Identity = PatientIdentityReq.Matching(criteria.NHS);
            req.Filter = GetPatientRecord_Filter.DemographicsOnly();
            req.LeaveRecordOpen = false;

            var response = ExchangeObjects(reqObj);
            if (response is Error)
            {
                // Only an error message starting with the not-found text counts as "no match"; any
                // other error is thrown.
                var e_resp = (Error)response;
                // it's OK if the patient wasn't found...
                if (e_resp.ErrorMessage.StartsWith("No Patient found for NHSNumber"))
                    return results;

                throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
            }

            var resp = (Res.GetPatientRecord)response;
            if (resp.Demographics == null)
                throw new MISISAPIException("No demographics for the patient");

            var found = SystmOnePatientToOurs(resp);

            // patient found, do we match the other search criteria ?
            bool match = true;
            // SystmOnePatientToOurs always sets Current, so this test never rejects a patient
            // mapped here.
            if (!found.Current)
                match = false;
            // Names match by prefix, ignoring case; for example, "sm" matches "Smith".
            if (!string.IsNullOrEmpty(criteria.Forename))
                match = match && found.Forename.StartsWith(criteria.Forename, StringComparison.CurrentCultureIgnoreCase);
            if (!string.IsNullOrEmpty(criteria.Surname))
                match = match && found.Surname.StartsWith(criteria.Surname, StringComparison.CurrentCultureIgnoreCase);
            if (!string.IsNullOrEmpty(criteria.Sex))
                match = match && string.Compare(found.Sex, criteria.Sex, ignoreCase: true) == 0;
            // DateTime.MinValue means "no date given". When a date is given, a patient without a
            // DOB never matches.
            if (DateTime.Compare(criteria.DateOfBirth, DateTime.MinValue) > 0)
                match = match && ((found.DOB is DateTime dob ? DateTime.Compare(dob, criteria.DateOfBirth) : (int?)null) == 0);
            // A postcode criterion requires at least one address, and every address's postcode
            // must start with it.
            if (!string.IsNullOrEmpty(criteria.PostCode))
            {
                match = match && (found.Addresses.Count > 0);
                foreach (var addr in found.Addresses)
                    match = match && addr.PostCode.StartsWith(criteria.PostCode, StringComparison.CurrentCultureIgnoreCase);
            }

            if (!match)
                result = results;
            else
            {
                results.matches.Add(found);
                result = results;
            }
            return result;
        }

        /// <summary>
        /// Sends only the criteria that were supplied, and maps every match into a patient with its
        /// address and an untitled telephone contact.
        /// </summary>
        private patient_search_results patient_search_by_demographics(patient_search_criteria criteria)
        {
            if (criteria == null)
                throw new ArgumentNullException("criteria");

            var reqObj = _factory.CreatePatientSearchObject();
            Req.PatientSearch req = (Req.PatientSearch)reqObj.Function;

            if (!string.IsNullOrEmpty(criteria.Forename))
                req.FirstName = criteria.Forename;
            if (!string.IsNullOrEmpty(criteria.Surname))
                req.Surname = criteria.Surname;
            if (DateTime.Compare(criteria.DateOfBirth, DateTime.MinValue) > 0)
                req.DateOfBirth = new DateTime?(criteria.DateOfBirth);
            if (!string.IsNullOrEmpty(criteria.PostCode))
                req.PostCode = criteria.PostCode;
            // Only the first character is used, and case matters; for example, "Female" gives "F"
            // while "f" gives "U".
            if (!string.IsNullOrEmpty(criteria.Sex))
                req.Gender = OurGenderCodeToSystmOnes(criteria.Sex.FirstOrDefault());

            // This clears only the local variable; the filled-in request stays in reqObj.Function
            // and is sent below.
            req = null;

            AbstractResponse response = ExchangeObjects(reqObj);

            if (response is Error)
            {
                var e_resp = (Error)response;
                throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
            }

            var resp = (Res.PatientSearch)response;

            // maxMatches is int.MaxValue, so every result the API returns is kept.
            var result = new patient_search_results() { maxMatches = int.MaxValue };
            foreach (var x in resp.Result)
            {
                var x2 = new patient
                {
                    ID = x.Identity.Value,
                    NHS = x.Identity.NHSNumber,
                    Forename = x.FirstName,
                    Middlenames = x.MiddleNames,
                    Surname = x.Surname,
                    DOB = x.DateOfBirth,
                    Sex = Conversions.ToString(SystmOneGenderCodeToOurs(x.Sex))
                };
                if (!ReferenceEquals(x.Address, null))
                    x2.Addresses.Add(SystmOneAddressToOurs(x.Address));

                if (!string.IsNullOrEmpty(x.Telephone))
                {
                    var test = ModCALVOVIO.GetTelephoneParts(x.Telephone);
                    x2.Contacts.Add(new telephoneContact(test));
                }
                x2.Current = true;
                result.matches.Add(x2);
            }
            return result;
        }

        /// <summary>
        /// A supplied NHS number always selects the exact-lookup path; otherwise the demographic
        /// search runs.
        /// </summary>
        public patient_search_results patient_search(patient_search_criteria criteria)
        {
            if (criteria == null)
                throw new ArgumentNullException("criteria");

            if (!is_active())
                throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

            try
            {
                if (string.IsNullOrEmpty(criteria.NHS))
                    return patient_search_by_demographics(criteria);
                return patient_search_by_NHS_number(criteria);
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
        }

        /// <summary>
        /// National and local ids are the same value here, so the input is returned unchanged after
        /// the null check.
        /// </summary>
        public string patient_nationalId_to_localId(string nationalId)
        {
            if (string.IsNullOrEmpty(nationalId))
                throw new ArgumentNullException("nationalId");

            return nationalId;
        }

        /// <summary>
        /// Asks for the whole diary between the two times, for all users and sites, and keeps only
        /// results whose Identity.Value equals id. Every status is included.
        /// </summary>
        public appointment_slot_list patient_appointments(string id, DateTime startDate, DateTime endDate, bool includeDetailsForArrived = false)
        {
            // GPSOC SystmOne Asynchronous API only supports patient appointment reading through the GetDiary class
            // im theory, we could do GetPatientRecord with Non_Clinical section
            // but it does not exist now and is not part of the plan
            if (string.IsNullOrEmpty(id))
                throw new ArgumentNullException("id");

            appointment_slot_list result;

            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                // The API's diary works in local time, and the converted start is also the cut-off
                // passed to SystmOneDiaryResultToOurAppointments.
                DateTime mindt = startDate.ToLocalTime();
                DateTime maxdt = endDate.ToLocalTime();

                var reqObj = _factory.CreateGetDiaryObject();
                Req.GetDiary req = (Req.GetDiary)reqObj.Function;
                req.MinDateTime = new DateTime?(mindt);
                req.MaxDateTime = new DateTime?(maxdt);
                req.UserNames = null;
                req.SiteNames = null;
                req.Appointments = true;
                req.Visits = false;

                var response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                Res.GetDiary resp = (Res.GetDiary)response;

                var stuff = new appointment_slot_list();
                foreach (var tmp in resp.Results)
                {
                    // The id match is binary and case-sensitive.
                    if (Operators.CompareString(id, tmp.Identity.Value, false) == 0)
                        stuff.AddRange(SystmOneDiaryResultToOurAppointments(tmp, mindt));
                }
                result = stuff;
            }

            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }

            return result;
        }
        /// <summary>
        /// Returns the first site flagged as primary, with its id and address; NationalCode is
        /// always empty.
        /// </summary>
        public organisation primary_organisation()
        {
            organisation result;
            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                var reqObj = _factory.CreateGetOrganisationMetaDataObject();
                Req.GetOrganisationMetaData req = (Req.GetOrganisationMetaData)reqObj.Function;
                req.LoggedOnUserOnly = false;

                AbstractResponse response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                // The sites come from a second exchange made by GetOrganisationMetaData; the first
                // reply is only checked for an error.
                var resp = GetOrganisationMetaData(loggedOnUserOnly: false);

                foreach (GetOrganisationMetaData_Site site in resp.Sites)
                {
                    if (site.PrimarySite)
                    {
                        result = new organisation
                        {
                            ID = site.Id,
                            NationalCode = string.Empty,
                            Address = SystmOneAddressToOurs(site.Address)
                        };
                        return result;
                    }
                }
                // No primary site is a failure. The general catch wraps this unless
                // CALVOVIOException derives from MISISAPIException.
                throw new CALVOVIOException("No primary site in the API's response");
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
        }

        /// <summary>
        /// Must run before any other call, because it creates _ep, the throttle and _factory.
        /// Validation failures throw MISISAPIException, except where an optional parameter falls
        /// back to its default.
        /// </summary>
        public void Setup(XMLLogFile logger, StringDictionary parameters, IClinicalAPI.Options options)
        {
            _logger = logger;
            _options = options;

            if (!parameters.ContainsKey("host"))
                throw new MISISAPIException("Value for host not supplied");

            if (string.IsNullOrEmpty(parameters["host"]))
                throw new MISISAPIException("Value for host not supplied");

            IPAddress ip = null;
            // Only an IP literal is accepted; host names are not resolved.
            if (!IPAddress.TryParse(parameters["host"], out ip))
                throw new MISISAPIException("Invalid value supplied for host. An IP address is required");

            if (!parameters.ContainsKey("port"))
                throw new MISISAPIException("Value for port not supplied");

            int port;
            // Only the parse is checked here; IPEndPoint's constructor rejects a port outside 0 to
            // 65535.
            if (!int.TryParse(parameters["port"], out port))
                throw new MISISAPIException("Invalid value supplied for port");

            _ep = new IPEndPoint(ip, port);

            if (!parameters.ContainsKey("api_key"))
                throw new MISISAPIException("Value for api_key not supplied");
            if (string.IsNullOrEmpty(parameters["api_key"]))
                throw new MISISAPIException("Value for api_key not supplied");

            // optional parameter - should be a boolean - if not there or not a boolean use default
            if (parameters.ContainsKey("require_ui"))
            {
                try
                {
                    // Convert.ToBoolean accepts "true" or "false" in any case. Any other text
                    // throws, the assignment never happens, and requireUi keeps its default of
                    // true.
                    requireUi = Convert.ToBoolean(parameters["require_ui"]);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    var e = ex;
                    ProjectData.ClearProjectError();
                }
            }

            // optional parameter - should be an integer - if not there or not an integer use default
            if (parameters.ContainsKey("msecs_to_wait_for_response"))
            {
                bool integer = true;
                // Both a failed parse and an out-of-range number are rejected, and the bounds are
                // inclusive; for example, "500" is refused while "1000" and "30000" are accepted.
                if (!int.TryParse(parameters["msecs_to_wait_for_response"], out _msecsToWaitForResponse))
                    integer = false;

                if (_msecsToWaitForResponse < MIN_MSECS_TO_WAIT_FOR_RESPONSE || _msecsToWaitForResponse > MAX_MSECS_TO_WAIT_FOR_RESPONSE)
                    integer = false;

                if (!integer)
                    throw new MISISAPIException(string.Format("Invalid value supplied for msecs_to_wait_for_response.  Numeric value {0}<n<={1} required", MIN_MSECS_TO_WAIT_FOR_RESPONSE, MAX_MSECS_TO_WAIT_FOR_RESPONSE));
            }

            if (parameters.ContainsKey("msecs_between_get_patient_record_requests"))
            {
                bool integer = true;
                if (!int.TryParse(parameters["msecs_between_get_patient_record_requests"], out _msecsBetweenGetPatientRecordRequests))
                    integer = false;

                // Accepted range is 0 to 180000 ms inclusive, where 0 turns the throttle off.
                if (_msecsBetweenGetPatientRecordRequests < MIN_MSECS_BETWEEN_GETPATIENTRECORD_REQUESTS || _msecsBetweenGetPatientRecordRequests > MAX_MSECS_TO_WAIT_FOR_RESPONSE)
                    integer = false;

                if (!integer)
                    throw new MISISAPIException(string.Format("Invalid value supplied for msecs_between_get_patient_record_requests.  Numeric value {0}<n<={1} required", MIN_MSECS_BETWEEN_GETPATIENTRECORD_REQUESTS, MAX_MSECS_TO_WAIT_FOR_RESPONSE));
            }
            // Built from the final value, which is 5000 ms when the parameter is absent.
            _GetPatientRecordLimiter = new Throttle(_msecsBetweenGetPatientRecordRequests);

            _factory = new Req.Factory();
            // An empty id means "unknown", so the first exchange waits indefinitely for the API to
            // issue one, unless a stored id is loaded below.
            _factory.DeviceId = string.Empty;    // api will issue one for us
            // The device version sent with each request is this assembly's file version.
            _factory.DeviceVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
            _factory.APIKey = parameters["api_key"];

            // if API remembered the device ID for us, move it into our factory
            // DANGER - some users complained that SystmOne lost track of which organisation they were connected to
            // could be something else was wrong and somesoft was hiding the error,
            // but it may be that we're better off asking SystmOne for new device IDs
            // rather than using ones that were build for other organisations/smartcards/users etc
            GetSettingEventArgs z = new GetSettingEventArgs(DEVICE_ID);
            // Whatever a handler leaves in z.value replaces the empty id, so a stored id is reused
            // and no new one is requested.
            if (GetSettingEvent != null)
                GetSettingEvent(this, z);

            _factory.DeviceId = z.value;
        }

        /// <summary>
        /// Asks for the logged-on user only and maps the first user in the reply.
        /// </summary>
        public staff staff_getcurrent()
        {
            try
            {
                var resp = GetOrganisationMetaData(true);

                if (resp.Users.Count.Equals(0))
                    throw new CALVOVIOException("No current user in the API's response");

                return SystmOneStaffToOurs(resp.Users[0]);  // first user should be "us"
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
        }

        /// <summary>
        /// Maps every user from the organisation metadata; each one is marked active.
        /// </summary>
        public staff_list staff_list()
        {
            staff_list result;

            try
            {
                var resp = GetOrganisationMetaData();

                // even CALVOVIO's old clinic system (v3) had a list of consulting users going back years
                // but systmOne is the same user(s) for the last X years
                var stuff = new staff_list();
                foreach (var tmp in resp.Users)
                {
                    stuff.Add(SystmOneStaffToOurs(tmp));
                }

                result = stuff;
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Returns the Waiting slots of one user's diary between the two times; Waiting covers both
        /// "waiting" and "arrived". With includeDetails, each slot also gets its staff record.
        /// </summary>
        public appointment_slot_list staff_appointments(DateTime startDate, DateTime endDate, string staffId, bool includeDetails = false)
        {
            appointment_slot_list result;
            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                    var reqObj = _factory.CreateGetDiaryObject();
                    Req.GetDiary req = (Req.GetDiary)reqObj.Function;
                    // Unlike the date-range methods, these times are sent as given, and startDate
                    // is also used as the local cut-off for slot starts.
                    req.MinDateTime = new DateTime?(startDate);
                    req.MaxDateTime = new DateTime?(endDate);
                    req.UserNames = new List<string>() { staffId };
                    req.SiteNames = null;
                    req.Appointments = true;
                    req.Visits = false;
                    var response = ExchangeObjects(reqObj);

                    if (response is Error)
                    {
                        var e_resp = (Error)response;
                        throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                    }

                    var resp = (Res.GetDiary)response;

                    // An empty diary is treated as an error, not as an empty list.
                    if (resp.Results.Count.Equals(0))
                        throw new CALVOVIOException("No appointments in the API's response");

                    result = new appointment_slot_list();
                    foreach (var tmp in resp.Results)
                        result.AddRange(SystmOneDiaryResultToOurAppointments(tmp, startDate, AppointmentSlotInFull.SlotStatus.Waiting));

                    if (includeDetails)
                        GetExtraAppointmentDetails(ref result);
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Returns the Booked slots of all users between the two times. Staff details and a
        /// slot-type filter are optional.
        /// </summary>
        public appointment_slot_list get_booked_appointments_by_date(DateTime startDate, DateTime endDate, bool includeDetails = false, AppointmentFilters filters = null)
        {
            appointment_slot_list result;
            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                // Converted to local time both for the request and for the slot cut-off.
                DateTime sd = startDate.ToLocalTime();
                DateTime ed = endDate.ToLocalTime();

                    var reqObj = _factory.CreateGetDiaryObject();
                    Req.GetDiary req = (Req.GetDiary)reqObj.Function;
                    req.MinDateTime = new DateTime?(sd);
                    req.MaxDateTime = new DateTime?(ed);
                    req.UserNames = null;
                    req.SiteNames = null;
                    req.Appointments = true;
                    req.Visits = false;
                    var response = ExchangeObjects(reqObj);

                    if (response is Error)
                    {
                        var e_resp = (Error)response;
                        throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                    }

                    var resp = (Res.GetDiary)response;
                    if (resp.Results.Count.Equals(0))
                        throw new CALVOVIOException("No appointments in the API's response");

                    result = new appointment_slot_list();
                    foreach (var tmp in resp.Results)
                        result.AddRange(SystmOneDiaryResultToOurAppointments(tmp, sd, AppointmentSlotInFull.SlotStatus.Booked));

                    if (includeDetails)
                        GetExtraAppointmentDetails(ref result);

                    // filters
                    if (filters != null)
                    {
                        // Keeps only slots whose TypeId, the slot type name, is in SlotTypes. A
                        // null filters object or null SlotTypes leaves the list unfiltered.
                        if (filters.SlotTypes != null)
                        {
                            var filtered = new appointment_slot_list();
                            foreach (var tmp in result)
                            {
                                if (filters.SlotTypes.Contains(tmp.TypeId))
                                    filtered.Add(tmp);
                            }
                            result = filtered;
                        }
                    }
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Makes one extra metadata exchange and attaches to each slot the staff member whose ID
        /// equals its ConsultingStaffId.
        /// </summary>
        private void GetExtraAppointmentDetails(ref appointment_slot_list appointments)
        {
            var allStaff = staff_list();
            foreach (var tmp in appointments)
            {
                // The match is case-sensitive, and List.Find returns null when no staff member
                // matches.
                var staff = allStaff.Find(s => Operators.CompareString(s.ID, tmp.ConsultingStaffId, false) == 0);
                tmp.ConsultingStaff = staff;
            }
        }

        /// <summary>
        /// Builds a window around the current local time; for example, at 10:00 with minsBefore 30
        /// and minsAfter 60 it covers 09:30 to 11:00. Local values pass through ToLocalTime
        /// unchanged.
        /// </summary>
        public appointment_slot_list get_booked_appointments(int minsBefore, int minsAfter, bool includeDetails = false, AppointmentFilters filters = null)
        {
            DateTime endDate = System.DateTime.Now.AddMinutes(minsAfter);
            DateTime startDate = System.DateTime.Now.AddMinutes(-1 * minsBefore);

            return get_booked_appointments_by_date(startDate, endDate, includeDetails, filters);
        }

        /// <summary>
        /// Fetches free slots for the whole range in one request, optionally limited to one slot
        /// type.
        /// </summary>
        public appointment_slot_list get_appointment_slots(DateTime startDate, DateTime endDate, string slotType = null, bool includePast = false)
        {
            appointment_slot_list result;
            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                var newList = new appointment_slot_list();
                startDate = startDate.ToLocalTime();
                endDate = endDate.ToLocalTime();

                // A start after the end returns an empty list without contacting the API, while
                // equal times still send a request.
                if (DateTime.Compare(startDate, endDate) > 0)
                {
                    result = newList;
                }
                else
                {
                    var reqObj = _factory.CreateGetAppointmentSlotsObject();

                    var req = (Req.GetAppointmentSlots)reqObj.Function;
                    req.MinDateTime = new DateTime?(startDate);
                    req.MaxDateTime = new DateTime?(endDate);
                    // An empty slotType adds no filter, so every type is returned.
                    if (!string.IsNullOrEmpty(slotType))
                        req.SlotTypes.Add(slotType);
                    // This clears only the local reference; the request stays in reqObj.
                    req = null;

                    var response = ExchangeObjects(reqObj);

                    if (response is Error)
                    {
                        var e_resp = (Error)response;
                        throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                    }

                    var resp = (Res.GetAppointmentSlots)response;

                    // Every clinic's slots are flattened into one list, each with the composite Id
                    // that book_appointment can decode.
                    foreach (var tmp in resp.Clinics)
                    {
                        newList.AddRange(SystmOneClinicToOurAppointments(tmp));
                    }

                    result = newList;
                }
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Calls SharedGetAppointmentSlots and trickles through data by date until enough slots by
        /// page & provider have been found.
        /// By breaking it into chunks by date, and leaving as much to the client as possible we avoid the problem of
        /// timeouts and memory depletion when requesting a large number of slots.
        /// 
        /// 10 seems to be a sensible "minGroups" for a paginated call, as this maps to the minimum blocks
        /// per business rules in CALVOVIO_Slot_Search.
        /// </summary>
        /// <param name="minGroups">Minimum number of page/provider groups to return with slots</param>
        /// <returns>A CALVOVIO slot list with an arbitrary number of results but guaranteed minimum group amount</returns>
        public appointment_slot_list paginated_get_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null, int minGroups = 10)
        {
            // Stops fetching date batches once slots for minGroups distinct day/clinician pairs
            // have been collected.
            return SharedGetAppointmentSlots(startDate, endDate, slotTypes, locations, clinicians, minGroups: minGroups);
        }

        /// <summary>
        /// Fetches batches until at least 10000 slots are collected or the range ends, then caps
        /// the count.
        /// </summary>
        public virtual int count_appointment_slots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null)
        {
            int maxLimit = 10000;
            var results = SharedGetAppointmentSlots(startDate, endDate, slotTypes, locations, clinicians, minResults: maxLimit);
            // A batch can overshoot the limit; for example, 10350 collected slots are reported as
            // 10000.
            return Math.Min(maxLimit, results.Count);
        }

        /// <summary>
        /// Books the slot encoded in appointmentId for patientId and returns the new appointment
        /// UID from the reply.
        /// </summary>
        public string book_appointment(string patientId, string staffId, string appointmentId, DateTime startDate)
        {
            string result;
            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                // appointmentId must be a slot Id from SystmOneClinicToOurAppointments; for
                // example, "user|site|clinic|slottype|<UTC start>|15" gives user name, site,
                // clinic type, slot type, start and duration "15". Fewer than six fields throws
                // IndexOutOfRangeException, which is then wrapped.
                string[] parts = appointmentId.Split('|');
                // Parsing text that ends in Z yields a local time, and ToLocalTime leaves that
                // unchanged before it is formatted for the API.
                DateTime tmpDate = DateTime.Parse(parts[4]).ToLocalTime();

                var appt = new UpdatePatientRecord_NonClinicalAppointment
                {
                    UserName = parts[0],            // clinic_username
                    SiteName = parts[1],            // site_name
                    ClinicType = parts[2],          // ClinicType
                    SlotType = parts[3],               // slot_type
                    DateTimeStart = Parser.FormatDateTimeAsTPPString(tmpDate),
                    Duration = parts[5],            // duration 
                };
                var non_clin = new UpdatePatientRecord_NonClinical
                {
                    Appointment = appt                    
                };
                
                var reqObj = _factory.CreateUpdatePatientRecordObject();

                Req.UpdatePatientRecord rec = (Req.UpdatePatientRecord)reqObj.Function;
                rec.Identity = PatientIdentityReq.Matching(patientId);
                rec.Clinical = null;
                rec.NonClinical = non_clin;
                rec.LeaveRecordOpen = false;
                var response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                var resp = (Res.UpdatePatientRecord)response;
                // An empty AppointmentUIDs list means there is no booking id to return.
                if (resp.AppointmentUIDs.Count.Equals(0))
                    throw new CALVOVIOException("No appointment uid in the API's response");

                result = resp.AppointmentUIDs[0];
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Lists the slot type names found in the organisation metadata, each as both id and
        /// description.
        /// </summary>
        public appointment_slot_type_list get_appointment_slot_types()
        {
            appointment_slot_type_list result;
            try
            {
                // GPSOC asynch doesn't have an explicit method for this, so we rely on the GetOrganisationMetaData class to return site user names
                var resp = GetOrganisationMetaData();

                var stuff = new appointment_slot_type_list();
                foreach (var tmp in resp.SlotTypes)
                {
                    stuff.Add(SystmOneSlotTypeToOurs(tmp));
                }

                result = stuff;
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Sets the appointment's status to "arrived" and returns the same appointmentId once the
        /// update succeeds.
        /// </summary>
        public string arrive_patient(string patientId, string appointmentId)
        {
            string result;
            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                var appt = new UpdatePatientRecord_NonClinicalAppointment
                {
                    AppointmentUID = appointmentId,     // our "appointment id" is SystmOne's AppointmentUID
                    Status = "arrived"
                };
                var non_clin = new UpdatePatientRecord_NonClinical
                {
                    Appointment = appt
                };

                var reqObj = _factory.CreateUpdatePatientRecordObject();

                var rec = (Req.UpdatePatientRecord)reqObj.Function;
                rec.Identity = PatientIdentityReq.Matching(patientId);
                rec.Clinical = null;
                rec.NonClinical = non_clin;
                rec.LeaveRecordOpen = false;

                var response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                // The cast makes any reply of an unexpected type fail, and that failure is wrapped
                // into MISISAPIException.
                var _ = ((Res.UpdatePatientRecord)response);
                result = appointmentId;      // success, return the ID of the upated appt
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Sets the appointment's status to "cancelled by patient", which the status mapping reads
        /// back as Cancelled, and returns appointmentId on success.
        /// </summary>
        public string cancel_appointment(string patientId, string appointmentId)
        {
            string result;
            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                var appt = new UpdatePatientRecord_NonClinicalAppointment
                {
                    AppointmentUID = appointmentId,     // our "appointment id" is SystmOne's AppointmentUID
                    Status = "cancelled by patient"
                };
                var non_clin = new UpdatePatientRecord_NonClinical
                {
                    Appointment = appt
                };

                var reqObj = _factory.CreateUpdatePatientRecordObject();
                var rec = (Req.UpdatePatientRecord)reqObj.Function;
                rec.Identity = PatientIdentityReq.Matching(patientId);
                rec.Clinical = null;
                rec.NonClinical = non_clin;
                rec.LeaveRecordOpen = false;

                var response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                var _ = ((Res.UpdatePatientRecord)response);
                result = appointmentId;      // success, return the ID of the upated appt
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// After this, calls that build requests fail until Setup runs again, because the factory
        /// is null.
        /// </summary>
        public void Teardown()
        {
            // disconnect
            DiscardSocket();
            _factory = null;
        }

        /// <summary>
        /// Reads demographics only and reports SMS consent. The consent object stays at its
        /// defaults when there are no demographics or the value is neither "Yes" nor "No".
        /// </summary>
        public patient_consent get_patient_consent(string patientId)
        {
            if (string.IsNullOrEmpty(patientId))
                throw new ArgumentNullException("patientId");

            if (!is_active())
                throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

            patient_consent result;
            try
            {
                var consent = new patient_consent();

                var reqObj = _factory.CreateGetPatientRecordObject();
                Req.GetPatientRecord req = (Req.GetPatientRecord)reqObj.Function;
                req.Identity = PatientIdentityReq.Matching(patientId);
                req.LeaveRecordOpen = false;
                req.Filter = GetPatientRecord_Filter.DemographicsOnly();

                AbstractResponse response = ExchangeObjects(reqObj);

                if (response is Error)
                {
                    var e_resp = (Error)response;
                    throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                }

                var resp = (Res.GetPatientRecord)response;

                // Missing demographics are not an error here, unlike in patient_demographic.
                if (resp.Demographics != null)
                {
                    if (Operators.CompareString(resp.Demographics.SMSConsent, "Yes", false) == 0)
                        consent.SmsConsent = true;
                    else if (Operators.CompareString(resp.Demographics.SMSConsent, "No", false) == 0)
                        consent.SmsConsent = false;
                }

                result = consent;
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }

        /// <summary>
        /// Lists every site from the organisation metadata. The primary site appears once, like any
        /// other site.
        /// </summary>
        public IEnumerable<site> get_locations()
        {
            IEnumerable<site> result;
            try
            {
                var resp = GetOrganisationMetaData();

                List<site> stuff = new List<site>();
                // this list will include the primary site which is also included in the sites list
                foreach (GetOrganisationMetaData_Site i in resp.Sites)
                {
                    // Id and Name both hold the site name, matching the site names used in slots
                    // and the SiteNames filter that SharedGetAppointmentSlots builds from
                    // locations.
                    var sit = new site
                    {
                        LocalId = i.Id,
                        Id = i.Name,
                        Name = i.Name
                    };
                    stuff.Add(sit);
                }

                result = stuff;
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }
        /// <summary>
        /// Fetches organisation metadata, either for all users or only for the logged-on one. It is
        /// shared by the staff, slot type and location methods, and an Error reply becomes
        /// MISISAPIException.
        /// </summary>
        private Res.GetOrganisationMetaData GetOrganisationMetaData(bool loggedOnUserOnly = false)
        {
            if (!is_active())
                throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");
            var reqObj = _factory.CreateGetOrganisationMetaDataObject();
            Req.GetOrganisationMetaData req = (Req.GetOrganisationMetaData)reqObj.Function;
            // appears to work but the examples use false
            req.LoggedOnUserOnly = loggedOnUserOnly;

            var response = ExchangeObjects(reqObj);

            if (response is Error)
            {
                var e_resp = (Error)response;
                throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
            }

            return (Res.GetOrganisationMetaData)response;
        }
        /// <summary>
        /// Fetches free slots in date batches, each request applying the optional slot type, site
        /// and user filters. It stops early once minGroups day/clinician pairs or minResults slots
        /// have been collected, checked after each whole batch.
        /// </summary>
        private appointment_slot_list SharedGetAppointmentSlots(DateTime startDate, DateTime endDate, string[] slotTypes = null, string[] locations = null, string[] clinicians = null, int? minGroups = null, int? minResults = null)
        {
            appointment_slot_list result;
            try
            {
                if (!is_active())
                    throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

                var newList = new appointment_slot_list();
                startDate = startDate.ToLocalTime();
                endDate = endDate.ToLocalTime();

                if (DateTime.Compare(startDate, endDate) > 0)
                {
                    result = newList;
                }
                else
                {
                    // Batches span 21 days, or 105 days when clinicians are named.
                    int numDays = 21;
                    if (clinicians != null && clinicians.Length > 0)
                        numDays = 105;

                    DateTime batch = startDate;
                    DateTime batchEnd;
                    int cliniciansFound = 0;
                    // For example, a 50-day range with no clinicians runs batches of days 0 to 21,
                    // 21 to 42 and 42 to 50. A start equal to the end runs no batch and returns an
                    // empty list.
                    for (; DateTime.Compare(batch, endDate) < 0; batch = batchEnd)
                    {
                        batchEnd = batch.AddDays(numDays);
                        if (DateTime.Compare(batchEnd, endDate) > 0)
                            batchEnd = endDate;

                        var reqObj = _factory.CreateGetAppointmentSlotsObject();

                        Req.GetAppointmentSlots req = (Req.GetAppointmentSlots)reqObj.Function;
                        req.MinDateTime = new DateTime?(batch);
                        req.MaxDateTime = new DateTime?(batchEnd);
                        if (slotTypes != null && slotTypes.Length > 0)
                            req.SlotTypes = slotTypes.ToList();
                        if (locations != null && locations.Length > 0)
                            req.SiteNames = locations.ToList();
                        if (clinicians != null && clinicians.Length > 0)
                            req.UserNames = clinicians.ToList();

                        req = null;

                        AbstractResponse response = ExchangeObjects(reqObj);

                        if (response is Error)
                        {
                            var e_resp = (Error)response;
                            throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
                        }

                        var resp = (Res.GetAppointmentSlots)response;

                        foreach (AppointmentClinic tmp in resp.Clinics)
                        {
                            var newSlots = SystmOneClinicToOurAppointments(tmp);
                            newList.AddRange(newSlots);
                            // Counts distinct (date, staff) pairs within each clinic's new slots
                            // and adds them to the running total. A pair that appears in two
                            // clinics or two batches is therefore counted twice.
                            cliniciansFound += newSlots.Select<appointment_slot, Tuple<DateTime, string>>(a => {
                                return Tuple.Create(a.StartTime.Date, a.ConsultingStaffId);
                            }).Distinct().Count();
                        }

                        // && binds tighter than ||, so this reads as (minGroups reached) or
                        // (minResults reached); with neither set, every batch is fetched.
                        if (minGroups.HasValue && cliniciansFound >= minGroups.Value || minResults.HasValue && newList.Count >= minResults.Value)
                            break;
                    }

                    result = newList;
                }
            }
            catch (MISISAPIException ex)
            {
                ProjectData.SetProjectError((Exception)ex);
                var e = ex;
                throw;
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                var e = ex2;
                throw new MISISAPIException(e.Message, e);
            }
            return result;
        }
        /// <summary>
        /// Call-in notifications are not available through this API, so stopping them is not
        /// supported.
        /// </summary>
        public void stop_listening_for_call_in()
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// Listening for call-ins is not supported either; PatientCallIn and PatientCallError are
        /// never raised here.
        /// </summary>
        public void listen_for_call_in()
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// The three parameters Setup requires. A new array is returned on each read.
        /// </summary>
        public string[] KeyParameterNames
        {
            get
            {
                string[] arrTmp = new string[] {
                "host",
                "port",
                "api_key",
                };
                return arrTmp;
            }
        }
        /// <summary>
        /// These interface properties run a fresh API exchange on every read; nothing is cached.
        /// </summary>
        appointment_slot_type_list IClinicalAPI.appointment_slot_types => get_appointment_slot_types();
        IEnumerable<site> IClinicalAPI.locations => get_locations();
        IEnumerable<appointment_owner> IClinicalAPI.appointment_owners => get_appointment_owners();
        string IClinicalAPI.attach(string id, patient_attachment_info info, patient_attachment_data[] attachments, bool dryRun) => patient_attach(id, info, attachments, dryRun);
        /// <summary>
        /// The shorter interface overload passes empty URL and file arrays, so only free text and
        /// codes are sent.
        /// </summary>
        string IClinicalAPI.base_attach(string id, patient_attachment_info info, IEnumerable<string> freeText, IEnumerable<coded_data> codes) => base_attach(id, info, freeText, codes, new attachment_url[0], new patient_attachment_data[0]);
       /// <summary>
       /// Maps active staff into appointment owners. The Where and Select run lazily over the list
       /// fetched on this call.
       /// </summary>
       public IEnumerable<appointment_owner> get_appointment_owners()
       {
           staff_list stfilist = staff_list();

           var actStaff = stfilist.Where(staff => staff.Active);

           var appOwnlist = actStaff.Select(staff => new appointment_owner
           {
               Id = staff.ID,
               Name = staff.Fullname,
           });

           return appOwnlist;
       }

       /// <summary>
       /// Returns diary slots with status Left, meaning "finished", between the two times as given,
       /// optionally limited to one slot type. An empty diary is an error.
       /// </summary>
       public IEnumerable<appointment_slot> get_completed_appointments(DateTime startDate, DateTime endDate, string slotType = null)
       {
           IEnumerable<appointment_slot> result;
           try
           {
               if (!is_active())
                   throw new MISISAPIException("Cannot find a running instance of TPP SystmOne");

               // GPSOC SystmOne Asynchronous API only supports patient appointment reading through the GetDiary class
               Request reqObj = _factory.CreateGetDiaryObject();
               Req.GetDiary req = (Req.GetDiary)reqObj.Function;
               req.MinDateTime = new DateTime?(startDate);
               req.MaxDateTime = new DateTime?(endDate);
               req.UserNames = null;
               req.SiteNames = null;
               req.Appointments = true;
               req.Visits = false;

               var response = ExchangeObjects(reqObj);

               if (response is Error)
               {
                   var e_resp = (Error)response;
                   throw new MISISAPIException(string.Format("API Error - {0}", reqObj.Function.Name), e_resp.ErrorMessage);
               }

               Res.GetDiary resp = (Res.GetDiary)response;
               if (resp.Results.Count.Equals(0))
                   throw new CALVOVIOException("No appointments in the API's response");

               var result2 = new List<appointment_slot>();
               // startDate is passed unconverted as the slot cut-off.
               foreach (var tmp in resp.Results)
                   result2.AddRange(SystmOneDiaryResultToOurAppointments(tmp, startDate, AppointmentSlotInFull.SlotStatus.Left));

               if (slotType != null)
               {
                   // The slot type comparison is binary and case-sensitive.
                   result2 = result2.Where(a => Operators.CompareString(a.Type, slotType, false) == 0).ToList();
               }
               result = result2;
           }
           catch (MISISAPIException ex)
           {
               ProjectData.SetProjectError((Exception)ex);
               var e = ex;
               throw;
           }
           catch (Exception ex2)
           {
               ProjectData.SetProjectError(ex2);
               var e = ex2;
               throw new MISISAPIException(e.Message, e);
           }
           return result;
       }

       /// <summary>
       /// Change tracking is not supported by this API; every call throws.
       /// </summary>
       public IEnumerable<patient> get_changed_patients(DateTime since)
       {
           throw new NotSupportedException();
       }
    }
}
