// Stand-in for the SingleInstance library's reactive part (not served by any registry): the first
// instance's loopback listener, whose received argument lists come out as an observable.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reactive.Subjects;
using System.Threading;

namespace SingleInstance.Extensions.Reactive.Core
{
    public class ArgumentsListener
    {
        private readonly Subject<string[]> received = new Subject<string[]>();
        private TcpListener listener;

        public IObservable<string[]> ArgumentsReceived => received;

        /// <summary>Listens on a free loopback port and returns it.</summary>
        public int Start()
        {
            listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            new Thread(AcceptLoop) { IsBackground = true, Name = "SingleInstance listener" }.Start();
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        private void AcceptLoop()
        {
            while (true)
            {
                string[] args;
                using (TcpClient client = listener.AcceptTcpClient())
                using (NetworkStream stream = client.GetStream())
                {
                    try
                    {
                        var reader = new BinaryReader(stream);
                        args = new string[reader.ReadInt32()];
                        for (int i = 0; i < args.Length; i++)
                            args[i] = reader.ReadString();
                        stream.WriteByte(1);
                    }
                    catch (IOException)
                    {
                        continue;
                    }
                }
                received.OnNext(args);
            }
        }

        /// <summary>Sends the arguments to the listener on the port; returns whether it acknowledged them.</summary>
        public static bool Send(int port, string[] args)
        {
            try
            {
                using (var client = new TcpClient())
                {
                    client.Connect(IPAddress.Loopback, port);
                    NetworkStream stream = client.GetStream();
                    var writer = new BinaryWriter(stream);
                    writer.Write(args.Length);
                    foreach (string arg in args)
                        writer.Write(arg);
                    writer.Flush();
                    return stream.ReadByte() == 1;
                }
            }
            catch (Exception e) when (e is SocketException || e is IOException)
            {
                return false;
            }
        }
    }
}
