/*
 * Abstracts a pipe server that carries messages of type T. It is started and disposed
 * asynchronously, sends T values with WriteAsync, and reports client connections, disconnections
 * and exceptions through events.
 */
using H.Pipes.Args;
using System;
using System.IO.Pipes;
using System.Threading.Tasks;

namespace TalmeFen.Utility
{
    /// <summary>
    /// Abstraction over a pipe server.
    /// </summary>
    public interface IPipeServerUtility<T>
    {
        event EventHandler<IConnectionEventArgs<T>> ClientConnected;
        event EventHandler<IConnectionEventArgs<T>> ClientDisconnected;
        event EventHandler<ExceptionEventArgs> ExceptionOccurred;

        Task StartAsync();
        Task WriteAsync(T data);
        void AllowUsersReadWrite();
        Task DisposeAsync();
    }
}
