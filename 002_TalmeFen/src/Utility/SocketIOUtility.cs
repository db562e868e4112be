using Microsoft.Extensions.Options;
using TalmeFen.Config;

namespace TalmeFen.Utility
{
    /// <summary>
    /// The socket.io client (which has every member ISocketIOUtility names), for the settings'
    /// EchoUrl.
    /// </summary>
    public class SocketIOUtility : SocketIOClient.SocketIO, ISocketIOUtility
    {
        public SocketIOUtility(IOptions<AppSettings> options) : base(options.Value.EchoUrl)
        {
        }
    }
}
