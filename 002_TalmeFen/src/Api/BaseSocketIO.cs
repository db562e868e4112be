/*
 * Keeps one Socket.IO connection alive and routes its events to callbacks registered per channel
 * and event name. The constructor links error and reconnect events to a single background retry
 * loop, links each successful connect to a replay of the remembered channels, and installs a
 * catch-all listener that dispatches events by event name and channel name. Subscribe, Unsubscribe
 * and On change two lock-guarded lists that socket event threads also read. A subscription error
 * from the server schedules a rejoin of that channel one minute later.
 */
using TalmeFen.Config;
using TalmeFen.Models;
using TalmeFen.Utility;
using GraphQL;
using SocketIOClient;
using System.Text.Json;

namespace TalmeFen.Api
{
    public class BaseSocketIO : IBaseSocketIO
    {
        private readonly ISocketIOUtility socketIO;
        private readonly IClinicalLoggingService loggingService;
        private readonly IStatusService statusService;
        private readonly IAgent agent;
        /// <summary>
        /// Seconds to wait between reconnect attempts in RetryConnectionAsync; every connection
        /// failure message also quotes it.
        /// </summary>
        private readonly int retrySeconds = 30;
        /// <summary>
        /// Each entry is an anonymous object with eventName, channelName and callback, read through
        /// dynamic binding when events arrive; access is guarded by locking the list itself.
        /// </summary>
        private readonly List<dynamic> callbacks = [];
        /// <summary>
        /// Channels to join again after each connect; Subscribe keeps it free of duplicates and
        /// SubscribeToChannels reads a copy of it.
        /// </summary>
        private readonly List<string> channels = [];
        /// <summary>
        /// Set while the reconnect loop runs so further error events don't start a second loop; the
        /// loop clears it when it exits and SubscribeToChannels clears it on connect.
        /// </summary>
        private bool retryingConnection = false;

        public string Id { get { return socketIO.Id; } }

        public BaseSocketIO(ISocketIOUtility _socketIO, IAgent _agent, IClinicalLoggingService _loggingService, IStatusService _statusService)
        {
            socketIO = _socketIO;
            agent = _agent;
            loggingService = _loggingService;
            statusService = _statusService;

            // Error events pass their argument to HandleConnectionIssue, which logs it and starts
            // the retry loop unless one is already running.
            socketIO.OnError += (s, e) => HandleConnectionIssue(e);
            // Reconnect failure and reconnect errors each report their own args and start the
            // retry loop.
            socketIO.OnReconnectFailed += (s, e) => HandleConnectionIssue(e);
            socketIO.OnReconnectError += (s, e) => HandleConnectionIssue(e);
            // Every successful connect, reconnects included, replays the remembered channel list.
            socketIO.OnConnected += SubscribeToChannels;
            // Each server event is read as the channel name at index 0 and a JSON payload at index
            // 1; the raw payload text is used here only in the error message.
            socketIO.OnAny((eventName, response) =>
            {
                string channelName = response.GetValue<string>(0);
                string data = response.GetValue<JsonElement>(1).GetRawText();

                // A failed join is logged and reported as a failure status and is not dispatched
                // to callbacks.
                if (eventName == "subscription_error")
                {
                    loggingService.AddLogEntry("Failed to join channel", true);
                    Facade.Log.LogError("Failed to join channel {channelName}: {data}", channelName, data);
                    statusService.EvvovelFailStatus("Failed to join channel " + channelName + ": " + data, true);

                    // The rejoin runs in the background after one minute; the channel is already
                    // in the list, so Subscribe only emits the join again.
                    _ = Task.Run(async () =>
                    {
                        await Task.Delay(TimeSpan.FromMinutes(1));
                        loggingService.AddLogEntry("Attempting to join channel " + channelName, false);
                        await Subscribe(channelName);
                    });
                    return;
                }

                List<dynamic> matching;
                // Matches are copied under the lock and invoked outside it, so a callback that
                // calls On or Unsubscribe changes the list without disturbing this lookup.
                lock (callbacks)
                {
                    matching = callbacks.Where(i => i.eventName == eventName && i.channelName == channelName).ToList();
                }
                // One event can match several callbacks; they run in registration order, and an
                // exception from one, rethrown by the wrapper in On, stops the rest.
                matching.ForEach(i => i.callback.Invoke(response));
            });

            // Connecting starts without waiting; channels subscribed before it finishes are joined
            // by SubscribeToChannels once connected.
            socketIO.ConnectAsync();
        }

        /// <summary>
        /// Remembers the channel for later reconnects and, if connected, asks the server to join
        /// now with the agent's token; otherwise the join happens on the next connect.
        /// </summary>
        public async Task Subscribe(string channelName)
        {
            if (!socketIO.Connected)
            {
                socketIO.ConnectAsync();
            }

            lock (channels)
            {
                if (!channels.Contains(channelName))
                {
                    channels.Add(channelName);
                }
            }

            if (socketIO.Connected)
            {
                SubscribeModel subscription = new(channelName, agent.Token);
                await socketIO.EmitAsync("subscribe", subscription);
            }
            else
            {
                loggingService.AddLogEntry("socket io not connected yet", false);
                Facade.Log.LogError("socket io not conected yet");
            }
        }

        /// <summary>
        /// Removes the channel and all of its callbacks before telling the server, so a later
        /// reconnect does not rejoin it.
        /// </summary>
        public async Task Unsubscribe(string channelName)
        {
            lock (channels)
            {
                channels.Remove(channelName);
            }
            lock (callbacks)
            {
                callbacks.RemoveAll(i => i.channelName == channelName);
            }

            if (socketIO.Connected)
            {
                SubscribeModel subscription = new(channelName, agent.Token);
                await socketIO.EmitAsync("unsubscribe", subscription);
            }
        }

        /// <summary>
        /// Sends a client event to a channel with the event name prefixed, e.g. eventName "typing"
        /// goes out as "client-typing"; it connects first if needed.
        /// </summary>
        public async Task Whisper(string channel, string eventName, object data)
        {
            if (!socketIO.Connected)
            {
                await socketIO.ConnectAsync();
            }
            await socketIO.EmitAsync("client event", new { channel, eventName = "client-" + eventName, data });
        }

        /// <summary>
        /// Registering the same callback twice keeps both entries, so it runs twice per event;
        /// callback errors are logged with the event and channel, then rethrown.
        /// </summary>
        public void On(string channelName, string eventName, Action<SocketIOResponse> callback)
        {
            Action<SocketIOResponse> handler = (response) =>
            {
                try
                {
                    callback.Invoke(response);
                }
                catch (Exception ex)
                {
                    Facade.Log.LogError("Error in callback for {eventName} on {channelName}: {ex}", eventName, channelName, ex);
                    throw;
                }
            };

            lock (callbacks)
            {
                callbacks.Add(new { eventName, channelName, callback = handler });
            }
        }

        /// <summary>
        /// Connected handler: clears the retry flag, reports success, then joins each remembered
        /// channel from a snapshot so other calls can change the list meanwhile.
        /// </summary>
        private void SubscribeToChannels(object? a, EventArgs e)
        {
            try
            {
                retryingConnection = false;
                loggingService.AddLogEntry("Connected to Northwind servers.", false);
                Facade.Log.LogInformation("Connected to Northwind servers.");
                statusService.EvvovelSuccessStatus();

                List<string> channelsCopy;
                lock (channels)
                {
                    channelsCopy = new(channels);
                }
                foreach (string channelName in channelsCopy)
                {
                    // Each SafeSubscribe is started without waiting, so the joins run concurrently
                    // and their emit failures are handled inside SafeSubscribe rather than by the
                    // catch below.
                    SafeSubscribe(channelName);
                }
            }
            catch (Exception ex)
            {
                statusService.EvvovelFailStatus("Error subscribing to channels after reconnecting.", false);
                Facade.Log.LogError("{ex}", ex);
            }
        }

        /// <summary>
        /// A failed emit waits 100 ms and tries again until retryCount reaches 3, so there are at
        /// most four attempts (0, 1, 2, 3); it returns at once if the socket is not connected.
        /// </summary>
        private async Task SafeSubscribe(string channelName, int retryCount = 0)
        {
            if (!socketIO.Connected)
            {
                Facade.Log.LogInformation("Cannot subscribe to channel {channelName} because socket is not connected.", channelName);
                return;
            }

            try
            {
                SubscribeModel subscription = new(channelName, agent.Token);
                await socketIO.EmitAsync("subscribe", subscription);
            }
            catch (Exception ex)
            {
                Facade.Log.LogError("Error subscribing to channel {channelName}, attempt number {retryCount}: {ex}", channelName, retryCount, ex);
                if (retryCount < 3)
                {
                    await Task.Delay(100);
                    await SafeSubscribe(channelName, retryCount + 1);
                }
            }
            
        }

        /// <summary>
        /// Each pass tries to connect and then waits retrySeconds, so even a successful attempt is
        /// followed by one 30-second wait before the loop sees Connected and ends.
        /// </summary>
        private async Task RetryConnectionAsync()
        {
            if (retryingConnection)
            {
                // do not allow concurrent retries, it can run for 30 seconds
                return;
            }
            retryingConnection = true;

            while (!socketIO.Connected)
            {
                try
                {
                    await socketIO.ConnectAsync();
                }
                catch (Exception ex)
                {
                    LogSocketError(ex);
                }
                await Task.Delay(TimeSpan.FromSeconds(retrySeconds));
            }
            retryingConnection = false;
        }

        /// <summary>
        /// Reports the same failure to the clinical log, the application log and the status
        /// service.
        /// </summary>
        private void LogSocketError(object error)
        {
            loggingService.AddLogEntry($"Failed to connect to socket. Retrying in {retrySeconds} seconds.", true);
            Facade.Log.LogError("Failed to connect to socket. Retrying in {retrySeconds} seconds:\n {error}", retrySeconds, error);
            statusService.EvvovelFailStatus($"Failed to connect to socket. Retrying in {retrySeconds} seconds:\n {error}", true);
        }

        /// <summary>
        /// Returns at once while a retry loop runs, so errors during retries are neither logged
        /// again nor start a second loop; a null error is reported as "unknown error".
        /// </summary>
        private void HandleConnectionIssue(object? error)
        {
            if (retryingConnection)
            {
                return;
            }

            LogSocketError(error ?? "unknown error");

            // The loop runs in the background so the socket event handler returns immediately.
            _ = Task.Run(async () =>
            {
                await RetryConnectionAsync();
            });
        }
    }

}
