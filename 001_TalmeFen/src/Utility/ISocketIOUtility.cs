/*
 * Contract over a Socket.IO client: connect and disconnect, check Connected and Id, register
 * handlers for named events or for any event, and emit events with arguments. Its events report
 * connection, errors and reconnection failures.
 */
using System;
using System.Threading.Tasks;
using SocketIOClient;

namespace TalmeFen.Utility
{
    public interface ISocketIOUtility
    {
        string Id { get; }
        bool Connected { get; }
        event EventHandler OnConnected;
        event EventHandler<string> OnError;
        event EventHandler OnReconnectFailed;
        event EventHandler<Exception> OnReconnectError;
        Task ConnectAsync();
        Task DisconnectAsync();
        void On(string eventName, Action<SocketIOResponse> callback);
        void OnAny(OnAnyHandler onAnyHandler);
        Task EmitAsync(string eventName, params object[] data);
    }
}
