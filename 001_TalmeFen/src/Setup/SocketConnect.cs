/*
 * Resolves the socket utility and starts its connect call without awaiting it, so startup does not
 * wait for the connection.
 */
using TalmeFen.Utility;

namespace TalmeFen.Setup
{
    public static class SocketConnect
    {
        public static void ConnectSocketIO(SimpleInjector.Container container)
        {
            ISocketIOUtility socketIOService = container.GetInstance<ISocketIOUtility>();
            socketIOService.ConnectAsync();
        }
    }
}
