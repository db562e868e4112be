/*
 * Contract over Socket.IO channels: join and leave named channels, send an event with data through
 * Whisper, and register per-channel event callbacks.
 */
using System;
using System.Threading.Tasks;
using SocketIOClient;

namespace TalmeFen.Api
{
    public interface IBaseSocketIO
    {
        string Id { get; }
        Task Subscribe(string channelName);
        Task Unsubscribe(string channelName);
        Task Whisper(string channel, string eventName, object data);
        void On(string channelName, string eventName, Action<SocketIOResponse> callback);
    }
}
