// Stand-in for the SingleInstance library (not served by any registry): first-instance detection
// and passing a later instance's arguments to the first one. A lock on a file keyed by the name
// marks the first instance (named mutexes are not shared between processes under Mono); the first
// instance listens on a loopback TCP port that it writes into that file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using SingleInstance.Extensions.Reactive.Core;

namespace SingleInstance
{
    public class SingleInstanceService
    {
        // The locked byte lies past the port text, so other processes can still read the port.
        private const long LockOffset = 1 << 20;

        private readonly string lockPath;
        private readonly FileStream lockStream;
        private readonly ArgumentsListener listener = new ArgumentsListener();

        public SingleInstanceService(string name)
        {
            string key = new string(name.Select(c => char.IsLetterOrDigit(c) || c == '-' ? c : '_').ToArray());
            lockPath = Path.Combine(Path.GetTempPath(), key + ".instance");
            FileStream stream = new FileStream(lockPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite | FileShare.Delete);
            try
            {
                stream.Lock(LockOffset, 1);
                stream.SetLength(0); // a port left by an instance that has ended
                lockStream = stream;
                IsFirstInstance = true;
            }
            catch (IOException)
            {
                stream.Dispose();
            }
        }

        public bool IsFirstInstance { get; }

        public IObservable<string[]> ArgumentsReceived => listener.ArgumentsReceived;

        public void ListenForArgumentsFromSuccessiveInstances()
        {
            if (!IsFirstInstance)
                throw new InvalidOperationException("Only the first instance listens for arguments.");
            int port = listener.Start();
            // Written through the locking stream: closing another handle to the file would drop a POSIX lock.
            byte[] text = Encoding.ASCII.GetBytes(port.ToString());
            lockStream.SetLength(0);
            lockStream.Position = 0;
            lockStream.Write(text, 0, text.Length);
            lockStream.Flush(true);
        }

        /// <summary>Returns whether the first instance received the arguments; waits a few seconds for it to listen.</summary>
        public bool PassArgumentsToFirstInstance(IEnumerable<string> arguments)
        {
            string[] args = arguments.ToArray();
            for (int attempt = 0; attempt < 50; attempt++)
            {
                int port = ReadPort();
                if (port > 0 && ArgumentsListener.Send(port, args))
                    return true;
                Thread.Sleep(100);
            }
            return false;
        }

        private int ReadPort()
        {
            try
            {
                using (var stream = new FileStream(lockPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                using (var reader = new StreamReader(stream, Encoding.ASCII))
                {
                    return int.TryParse(reader.ReadToEnd().Trim(), out int port) ? port : 0;
                }
            }
            catch (IOException)
            {
                return 0;
            }
        }
    }
}
