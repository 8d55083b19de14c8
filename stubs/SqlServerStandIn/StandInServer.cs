// Stand-in for SQL Server, written for this project: the TCP listener (127.0.0.1 only), its public API for
// in-process hosting by tests, and the program entry `mono SqlServerStandIn.exe <port> <data folder>`.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SqlServerStandIn
{
    /// <summary>A stand-in for SQL Server: speaks TDS 7.4 to System.Data.SqlClient on a loopback port and runs every
    /// statement on SQLite, one file per database (&lt;NAME&gt;.db) in the data folder.</summary>
    public sealed class StandInServer : IDisposable
    {
        readonly string dataFolder;
        readonly List<TcpClient> clients = new List<TcpClient>();
        Engine engine;
        TcpListener listener;
        Thread acceptThread;
        int nextSpid = 50;

        /// <param name="dataFolder">Folder of SQLite files, created if missing.</param>
        public StandInServer(string dataFolder)
        {
            this.dataFolder = Path.GetFullPath(dataFolder);
            Directory.CreateDirectory(this.dataFolder);
        }

        /// <summary>The bound port (0 before Start).</summary>
        public int Port { get; private set; }

        /// <summary>Binds 127.0.0.1:<paramref name="port"/> (0 = any free port) and starts accepting clients.</summary>
        /// <returns>The bound port.</returns>
        public int Start(int port)
        {
            if (listener != null) throw new InvalidOperationException("The stand-in is already started.");
            engine = new Engine(dataFolder);
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            var l = listener; var e = engine;
            acceptThread = new Thread(() => AcceptLoop(l, e)) { IsBackground = true, Name = "SqlServerStandIn accept" };
            acceptThread.Start();
            return Port;
        }

        void AcceptLoop(TcpListener l, Engine e)
        {
            while (true)
            {
                TcpClient c;
                try { c = l.AcceptTcpClient(); }
                catch (SocketException) { return; }
                catch (ObjectDisposedException) { return; }
                catch (InvalidOperationException) { return; }
                c.NoDelay = true;
                lock (clients) clients.Add(c);
                var session = new TdsSession(c, e, Interlocked.Increment(ref nextSpid));
                new Thread(() => { session.Run(); lock (clients) clients.Remove(c); }) { IsBackground = true, Name = "SqlServerStandIn client" }.Start();
            }
        }

        /// <summary>Closes the listener and every client connection, then the SQLite connection.</summary>
        public void Stop()
        {
            if (listener == null) return;
            listener.Stop();
            lock (clients) { foreach (var c in clients) c.Close(); clients.Clear(); }
            acceptThread.Join(500);
            engine.Dispose();
            listener = null; engine = null; acceptThread = null;
            Port = 0;
        }

        public void Dispose() => Stop();
    }

    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2 || !int.TryParse(args[0], out int port))
            {
                Console.Error.WriteLine("usage: mono SqlServerStandIn.exe <port> <data folder>");
                return 2;
            }
            var server = new StandInServer(args[1]);
            int bound = server.Start(port);
            try { Console.WriteLine("listening on 127.0.0.1," + bound); Console.Out.Flush(); }
            catch (IOException) { }   // stdout closed: keep serving
            var stop = new ManualResetEvent(false);
            Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
            AppDomain.CurrentDomain.ProcessExit += (s, e) => stop.Set();
            stop.WaitOne();
            server.Stop();
            return 0;
        }
    }
}
