/*
 * Keeps one socket connection's channel subscriptions and event callbacks, and routes incoming
 * events to them. Subscribe and Unsubscribe edit the stored channel list and emit right away only
 * while connected; on every connect, the stored list is emitted again as subscribe requests.
 * Incoming events are matched on event name plus the channel name carried as the first argument.
 * Socket errors, final reconnect failures and subscription errors all go to the logging service,
 * the trace and the status service.
 */
using TalmeFen.Utility;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TalmeFen.Models;
using SocketIOClient;

namespace TalmeFen.Api
{
    public class BaseSocketIO : IBaseSocketIO
    {

        private readonly ISocketIOUtility socketIO;
        private readonly IClinicalLoggingService loggingService;
        private readonly IStatusService statusService;
        private readonly Config.IAgent agent;
        /// <summary>
        /// Holds anonymous objects with eventName, channelName and callback, read back through
        /// dynamic, so a renamed member fails only at runtime.
        /// </summary>
        private readonly List<dynamic> callbacks;
        /// <summary>
        /// Kept so that reconnects subscribe again; repeated Subscribe calls store the same name
        /// more than once.
        /// </summary>
        private readonly List<string> channels;

        public string Id { get { return socketIO.Id; } }


        public BaseSocketIO(ISocketIOUtility _socketIO, Config.IAgent _agent, IClinicalLoggingService _loggingService, IStatusService _statusService)
        {
            socketIO = _socketIO;
            agent = _agent;
            loggingService = _loggingService;
            statusService = _statusService;
            callbacks = new List<dynamic>();
            channels = new List<string>();

            // Shared by the two reconnect handlers below, so the final failure logs the last
            // reconnect error; it is null if the failure comes before any reconnect error.
            Exception lastError = null;            

            socketIO.OnError += (s, e) =>
            {
                this.LogSocketError(e);
            };

            socketIO.OnReconnectError += (s, e) =>
            {
                lastError = e;
            };

            socketIO.OnReconnectFailed += (s, e) =>
            {
                this.LogSocketError(lastError);
            };

            socketIO.OnConnected += this.SubscribeToChannels;

            // The payload is read as at least two values: the channel name, then a JSON body kept
            // as raw text.
            socketIO.OnAny((eventName, e) =>
            {
                var channelName = e.GetValue<string>();
                var data = e.GetValue<System.Text.Json.JsonElement>(1).GetRawText();

                // Subscription errors stop here and never reach registered callbacks.
                if (eventName == "subscription_error")
                {
                    loggingService.AddLogEntry("Failed to join channel");
                    Program.TalmeFenTrace.TraceError($"Failed to join channel {channelName}: {data}");
                    statusService.EvvovelFailStatus($"Failed to join channel {channelName}: {data}", true);
                    return;
                }

                // ToList takes a snapshot, so a callback that calls On or Unsubscribe does not
                // change the list while it is being walked.
                callbacks
                .Where(i => i.eventName == eventName && i.channelName == channelName)
                .ToList()
                .ForEach(i =>  i.callback(e));
            });
        }

        private void LogSocketError(dynamic error)
        {
            loggingService.AddLogEntry("Failed to connect to socket");
            Program.TalmeFenTrace.TraceError((string)$"Failed to connect to socket: {error}");
            statusService.EvvovelFailStatus($"Failed to connect to socket: {error}", true);
        }

        /// <summary>
        /// The name is stored even while disconnected, and SubscribeToChannels emits it on the next
        /// connect.
        /// </summary>
        public async Task Subscribe(string channelName)
        {
            channels.Add(channelName);

            if (socketIO.Connected)
            {
                var subscribeModel = new SubscribeModel(channelName, agent.Token);
                await socketIO.EmitAsync("subscribe", subscribeModel);
            }
        }

        /// <summary>
        /// Drops every callback for the channel, so a later resubscribe needs fresh On calls.
        /// </summary>
        public async Task Unsubscribe(string channelName)
        {
            channels.Remove(channelName);
            callbacks.RemoveAll(i => i.channelName == channelName);

            if (socketIO.Connected)
            {
                var subscribeModel = new SubscribeModel(channelName, agent.Token);
                await socketIO.EmitAsync("unsubscribe", subscribeModel);
            }
        }

        /// <summary>
        /// Sent whether or not the channel is subscribed; an event name "typing" goes out as
        /// "client-typing".
        /// </summary>
        public async Task Whisper(string channel, string eventName, dynamic data)
        {
            var whisperModel = new { channel, @event = $"client-{eventName}", data = (object)data };
            await socketIO.EmitAsync("client event", whisperModel);
        }

        /// <summary>
        /// Only registers the handler; events reach it only after the channel has been subscribed.
        /// </summary>
        public void On(string channelName, string eventName, Action<SocketIOResponse> callback)
        {
            callbacks.Add(new
            {
                eventName,
                channelName,
                callback
            });
        }

        /// <summary>
        /// Runs on each connect, reconnects included, and emits once for each stored name,
        /// duplicates too.
        /// </summary>
        private void SubscribeToChannels(object a, EventArgs e)
        {
            // The async lambda is fire-and-forget: the handler returns before the emits finish and
            // their exceptions are logged inside the lambda rather than rethrown.
            channels.ForEach(async channelName =>
            {
                try
                {
                    var subscribeModel = new SubscribeModel(channelName, agent.Token);
                    await socketIO.EmitAsync("subscribe", subscribeModel);
                }
                catch (Exception ex)
                {
                    this.LogSocketError(ex);
                }
            });
        }
    }
}
