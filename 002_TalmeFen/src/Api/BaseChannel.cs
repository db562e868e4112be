/*
 * Composes the full channel name once from the configured prefix, the given name and the type.
 * Listen, whisper, subscribe and unsubscribe calls then go to the shared socket client under that
 * name, and a Subscribed flag is kept in step.
 */
using TalmeFen.Config;
using Microsoft.Extensions.Options;
using SocketIOClient;

namespace TalmeFen.Api
{
    internal class BaseChannel
    {
        private readonly IBaseSocketIO socketIO;
        private readonly string channelName;
        public bool Subscribed { get; private set; }

        public BaseChannel(
            IBaseSocketIO _socketIO,
            IOptions<AppSettings> appSettings,
            string name,
            string type = "private"
        )
        {
            socketIO = _socketIO;
            channelName = appSettings.Value.ChannelPrefix + name;

            // Example: with prefix "app." and name "agent.42", the default type gives
            // "private-app.agent.42", while "public" gives "app.agent.42".
            if (type != "public")
            {
                channelName = type + "-" + channelName;
            }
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
            // The flag is set before the await, so it reads true while the subscribe is still
            // pending, and it stays true if that call fails.
            Subscribed = true;
            await socketIO.Subscribe(channelName);
        }

        public async Task Unsubscribe()
        {
            Subscribed = false;
            await socketIO.Unsubscribe(channelName);
        }
    }
}
