/*
 * Socket connection contract: join or leave channels, whisper events to a channel, and register
 * per-event callbacks.
 */
using SocketIOClient;

namespace TalmeFen.Api;

public interface IBaseSocketIO
{
	string Id { get; }

	Task Subscribe(string channelName);

	Task Unsubscribe(string channelName);

	Task Whisper(string channel, string eventName, object data);

	void On(string channelName, string eventName, Action<SocketIOResponse> callback);
}
