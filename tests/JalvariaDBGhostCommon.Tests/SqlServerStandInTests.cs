using System;
using System.Data.SqlClient;
using Jalvaria.DBGhost.Common;
using Tests.Shared;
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
            using (var standIn = new StandIn())
            {
                var server = new DBLoginSettings(standIn.Server, "sa", "x", "master", false);

                Assert.True(SQLFunctions.DoesServerExist(server));
                var noVersion = Assert.Throws<Exception>(() => SQLFunctions.GetTargetSQLServerVersion(server));
                Assert.Equal("Unable to determine SQL Server version type.", noVersion.Message);
                Assert.Equal("-- master: batch" + Environment.NewLine + "select serverproperty('ProductVersion')" + Environment.NewLine, standIn.Journal);

                // Nothing listens on this port: the failed Open leaves DoesServerExist by its exception.
                Assert.Throws<SqlException>(() => SQLFunctions.DoesServerExist(new DBLoginSettings("127.0.0.1," + StandIn.FreePort(), "sa", "x", "master", false)));
            }
        }
    }
}
