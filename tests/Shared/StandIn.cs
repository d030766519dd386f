using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace Tests.Shared
{
    /// <summary>
    /// Runs the SQL Server stand-in (stubs/SqlServerStandIn) on a free loopback port for one test, with its
    /// own journal of what it was sent. Referenced by each test project that talks to a server.
    /// </summary>
    public sealed class StandIn : IDisposable
    {
        private readonly Process _process;
        private readonly string _journal = Path.GetTempFileName();

        public StandIn()
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe");
            Port = FreePort();
            _process = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + Port + " \"" + _journal + "\" 13.0.5026") { UseShellExecute = false, RedirectStandardOutput = true });
            _process.StandardOutput.ReadLine(); // written once it listens
        }

        public int Port { get; private set; }

        public string Server
        {
            get { return "127.0.0.1," + Port; }
        }

        public string Journal
        {
            get
            {
                using (var reader = new StreamReader(new FileStream(_journal, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                    return reader.ReadToEnd();
            }
        }

        public static int FreePort()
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
