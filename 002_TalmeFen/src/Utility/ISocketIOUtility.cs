using SocketIOClient;
using System;
using System.Threading.Tasks;

namespace TalmeFen.Utility
{
    /// <summary>
    /// An abstraction around the websocket system.
    /// </summary>
    public interface ISocketIOUtility
    {
        /// <summary>
        /// The session ID of the currently connected socket.
        /// </summary>
        string Id { get; }
        /// <summary>
        /// Is the socket connected?
        /// </summary>
        bool Connected { get; }
        /// <summary>
        /// Emitted when the client is connected to server successfully.
        /// </summary>
        /// <remarks>
        /// Can't be same as .NET Connected event.
        /// </remarks>
        event EventHandler OnConnected;
        /// <summary>
        /// Emitted when an error has occurred and some source codes can be found in data.
        /// </summary>
        /// <remarks>
        /// Only available for socket.io server v1.1.0+. 
        /// </remarks>
        event EventHandler<string> OnError;
        /// <summary>
        /// Emitted after attempting to reconnect and exceeding the maximum number of reconnection attempts.
        /// </summary>
        /// <remarks>
        /// Can't be same as .NET Disconnected event.
        /// </remarks>
        event EventHandler OnReconnectFailed;
        /// <summary>
        /// Emitted when occuring an error of the connection machanism.
        /// </summary>
        /// <remarks>
        /// Can't be same as .NET Disconnected event.
        /// </remarks>
        event EventHandler<Exception> OnReconnectError;
        /// <summary>
        /// Connects to the websocket server.
        /// </summary>
        Task ConnectAsync();
        /// <summary>
        /// Closes the websocket connection.
        /// </summary>
        Task DisconnectAsync();
        /// <summary>
        /// Registers new message handler for the specific event.
        /// </summary>
        void On(string eventName, Action<SocketIOResponse> callback);
        /// <summary>
        /// Registers a new message handler for all events.
        /// </summary>
        void OnAny(OnAnyHandler onAnyHandler);
        /// <summary>
        /// Sends message to the server.
        /// </summary>
        Task EmitAsync(string eventName, params object[] data);
    }
}
