/*
 * One listening stream waits for a client; when one connects, that stream becomes the client's, is
 * added to the shared list, and a new listening stream is made for the next client. Each client
 * then has a read loop whose end, by close or error, removes it and raises ClientDisconnected.
 * WriteAsync frames a value and writes it to a snapshot of the list. AllowUsersReadWrite takes
 * effect only when called before StartAsync, and DisposeAsync stops accepting and closes every
 * stream.
 */
using H.Pipes.Args;
using System.IO.Pipes;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;

namespace TalmeFen.Utility
{
    /// <summary>
    /// A named-pipe server (System.IO.Pipes) for any number of clients. Each value written goes to
    /// every connected client as a 4-byte length followed by its UTF-8 text; what clients send is
    /// only read to notice that they have gone.
    /// </summary>
    public class PipeServerUtility<T> : IPipeServerUtility<T>
    {
        private readonly string pipeName;
        /// <summary>
        /// Guarded by its own lock, since the accept loop, the client watchers and writers touch it
        /// from different threads.
        /// </summary>
        private readonly List<PipeConnectionUtility<T>> connections = new();
        private PipeSecurity? security;
        private NamedPipeServerStream? listening;
        /// <summary>
        /// Set by DisposeAsync so the accept loop ends and the exceptions that closing causes are
        /// swallowed rather than reported.
        /// </summary>
        private bool stopped;
        /// <summary>
        /// Only grows, so each connection's name is distinct, e.g. the third client of pipe x is
        /// named x_3.
        /// </summary>
        private int clientCount;

        public event EventHandler<IConnectionEventArgs<T>>? ClientConnected;
        public event EventHandler<IConnectionEventArgs<T>>? ClientDisconnected;
        public event EventHandler<ExceptionEventArgs>? ExceptionOccurred;

        public PipeServerUtility(string pipeName)
        {
            this.pipeName = pipeName;
        }

        public void AllowUsersReadWrite()
        {
            // Pipes off Windows are sockets, without Windows access rules.
            if (System.Environment.OSVersion.Platform != PlatformID.Win32NT)
            {
                return;
            }
            // The current user gets full control and the built-in Users group read and write, so
            // any local user account can connect.
            security = new PipeSecurity();
            security.AddAccessRule(new PipeAccessRule(WindowsIdentity.GetCurrent().User, PipeAccessRights.FullControl, AccessControlType.Allow));
            security.AddAccessRule(new PipeAccessRule(new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null), PipeAccessRights.ReadWrite, AccessControlType.Allow));
        }

        /// <summary>
        /// Opens the pipe (a failure throws here) and accepts clients in the background.
        /// </summary>
        public Task StartAsync()
        {
            listening = CreateStream();
            // Not awaited: the loop keeps running in the background and its failures arrive
            // through ExceptionOccurred.
            _ = AcceptClients();
            return Task.CompletedTask;
        }

        private NamedPipeServerStream CreateStream()
        {
            // MaxAllowedServerInstances lets a new listening instance exist beside those already
            // serving clients; zero buffer sizes leave the system defaults.
            return security == null
                ? new NamedPipeServerStream(pipeName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
                : new NamedPipeServerStream(pipeName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances, PipeTransmissionMode.Byte, PipeOptions.Asynchronous, 0, 0, security);
        }

        private async Task AcceptClients()
        {
            try
            {
                while (!stopped)
                {
                    await listening!.WaitForConnectionAsync();
                    // The prefix increment numbers clients from 1.
                    var connection = new PipeConnectionUtility<T>(pipeName + "_" + ++clientCount, listening);
                    lock (connections)
                    {
                        connections.Add(connection);
                    }
                    // Replaced before ClientConnected is raised, so the next client can connect
                    // while handlers run.
                    listening = CreateStream();
                    ClientConnected?.Invoke(this, new ConnectionEventArgs<T>(connection));
                    _ = WatchClient(connection);
                }
            }
            catch (Exception e) when (!stopped)
            {
                // Any failure while running ends the accept loop, and no further clients are
                // accepted after it.
                ExceptionOccurred?.Invoke(this, new ExceptionEventArgs(e));
            }
            catch (Exception)
            {
            }
        }

        private async Task WatchClient(PipeConnectionUtility<T> connection)
        {
            byte[] buffer = new byte[256];
            try
            {
                // Incoming bytes are discarded; ReadAsync returning 0 means the client closed its
                // end, and IOException or ObjectDisposedException mean the pipe broke or the
                // server disposed it.
                while (await connection.Stream.ReadAsync(buffer, 0, buffer.Length) > 0)
                {
                }
            }
            catch (IOException)
            {
            }
            catch (ObjectDisposedException)
            {
            }
            lock (connections)
            {
                connections.Remove(connection);
            }
            // Removed under the lock before disposing, so later writes' snapshots no longer
            // include it.
            connection.Stream.Dispose();
            ClientDisconnected?.Invoke(this, new ConnectionEventArgs<T>(connection));
        }

        public async Task WriteAsync(T data)
        {
            byte[] text = Encoding.UTF8.GetBytes(Convert.ToString(data) ?? "");
            // The length prefix uses the machine's byte order, little-endian on x86 and x64: "hi"
            // is sent as 02 00 00 00 68 69, and a null value sends four zero bytes.
            byte[] message = BitConverter.GetBytes(text.Length).Concat(text).ToArray();
            PipeConnectionUtility<T>[] clients;
            lock (connections)
            {
                // Copied under the lock so the writes run without holding it, and connects or
                // disconnects during them do not alter the loop.
                clients = connections.ToArray();
            }
            foreach (PipeConnectionUtility<T> client in clients)
            {
                // Clients are written one after another; an exception from one leaves WriteAsync,
                // and clients after it in the snapshot are not written that time.
                await client.Stream.WriteAsync(message, 0, message.Length);
                await client.Stream.FlushAsync();
            }
        }

        public Task DisposeAsync()
        {
            // Set first, so exceptions the disposals raise in the accept loop are swallowed.
            stopped = true;
            listening?.Dispose();
            lock (connections)
            {
                // Closing each client stream ends its pending read, after which its watcher
                // removes it and raises ClientDisconnected.
                connections.ForEach(c => c.Stream.Dispose());
            }
            return Task.CompletedTask;
        }
    }

    /// <summary>
    /// One client's end of the server, named after the pipe and the client's number.
    /// </summary>
    public class PipeConnectionUtility<T> : IPipeConnectionUtility<T>
    {
        public PipeConnectionUtility(string pipeName, NamedPipeServerStream stream)
        {
            PipeName = pipeName;
            Stream = stream;
        }

        public string PipeName { get; }

        /// <summary>
        /// Internal, so only server code in this assembly reads or writes the stream;
        /// IPipeConnectionUtility callers see the name.
        /// </summary>
        internal NamedPipeServerStream Stream { get; }
    }

    public class ConnectionEventArgs<T> : EventArgs, IConnectionEventArgs<T>
    {
        public ConnectionEventArgs(IPipeConnectionUtility<T> connection)
        {
            Connection = connection;
        }

        public IPipeConnectionUtility<T> Connection { get; }
    }
}
