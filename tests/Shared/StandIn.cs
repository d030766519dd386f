using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace Tests.Shared
{
    /// <summary>
    /// Runs the SQL Server stand-in (stubs/SqlServerStandIn) on a free loopback port for one test, with its
    /// own journal of what it was sent. Linked into each test project that talks to a server.
    /// </summary>
    internal sealed class StandIn : IDisposable
    {
        private readonly Process _process;
        private readonly string _journal = Path.GetTempFileName();

        internal StandIn()
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe");
            Port = FreePort();
            _process = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + Port + " \"" + _journal + "\" 13.0.5026") { UseShellExecute = false, RedirectStandardOutput = true });
            _process.StandardOutput.ReadLine(); // written once it listens
        }

        internal int Port { get; private set; }

        internal string Server
        {
            get { return "127.0.0.1," + Port; }
        }

        internal string Journal
        {
            get
            {
                using (var reader = new StreamReader(new FileStream(_journal, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                    return reader.ReadToEnd();
            }
        }

        internal static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            _process.Kill();
            _process.Dispose();
            File.Delete(_journal);
        }
    }
}
