/*
 * Holds one Socket.IO channel name and forwards event listeners, whispers and subscription calls
 * for it to the shared socket wrapper. It also records whether a subscribe was last requested.
 */
using Facade;
using SocketIOClient;
using Newtonsoft.Json;
using TalmeFen.Config;

namespace TalmeFen.Api
{
    internal class BaseChannel
    {
        public bool Subscribed { get; private set; } = false;
        private readonly IBaseSocketIO socketIO;
        private readonly string channelName;

        public BaseChannel(IBaseSocketIO _socketIO, AppSettings appSettings, string name, string type = "private")
        {
            this.socketIO = _socketIO;
            // For example, type "private", prefix "app_" and name "agent.42" give
            // "private-app_agent.42".
            this.channelName = $"{type}-{appSettings.ChannelPrefix}{name}";
        }

        public void On(string eventName, Action<SocketIOResponse> callback)
        {
            socketIO.On(channelName, eventName, callback);
        }

        public void Whisper(string eventName, object data)
        {
            socketIO.Whisper(channelName, eventName, data);
        }

        public async Task Subscribe()
        {
            // The flag is set before the socket call is awaited, so it reflects the last request
            // rather than a completed subscription.
            this.Subscribed = true;
            await socketIO.Subscribe(channelName);
        }

        public async Task Unsubscribe()
        {
            this.Subscribed = false;
            await socketIO.Unsubscribe(channelName);
        }
    }
}
