using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Jalvaria.DBGhost.Common;
using Xunit;

namespace JalvariaDBGhostCommon.Tests
{
    // Runs SQLFunctions' server checks against the SQL Server stand-in (stubs/SqlServerStandIn), which holds
    // no data: every statement it gets reads as an empty result.
    public class SqlServerStandInTests
    {
        [Fact]
        public void ServerChecksReachTheStandInAndItsJournalHoldsWhatWasSent()
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe");
            string journal = Path.GetTempFileName();
            int port = FreePort();
            var standIn = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + port + " \"" + journal + "\" 13.0.5026") { UseShellExecute = false, RedirectStandardOutput = true });
            try
            {
                standIn.StandardOutput.ReadLine(); // written once it listens
                var server = new DBLoginSettings("127.0.0.1," + port, "sa", "x", "master", false);

                Assert.True(SQLFunctions.DoesServerExist(server));
                var noVersion = Assert.Throws<Exception>(() => SQLFunctions.GetTargetSQLServerVersion(server));
                Assert.Equal("Unable to determine SQL Server version type.", noVersion.Message);
                Assert.Equal("-- master: batch" + Environment.NewLine + "select serverproperty('ProductVersion')" + Environment.NewLine, File.ReadAllText(journal));

                // Nothing listens on this port: the failed Open leaves DoesServerExist by its exception.
                Assert.Throws<SqlException>(() => SQLFunctions.DoesServerExist(new DBLoginSettings("127.0.0.1," + FreePort(), "sa", "x", "master", false)));
            }
            finally
            {
                standIn.Kill();
                standIn.Dispose();
                File.Delete(journal);
            }
        }

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }
    }
}
