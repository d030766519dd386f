/*
 * Checks that DBNameAbstraction turns a statement naming [db_name()] into a batch that reads the
 * current database name into a variable and runs the rebuilt statement through EXEC.
 */
using Jalvaria.DBGhost.Common;
using Xunit;

namespace JalvariaDBGhostCommon.Tests
{
    public class SQLFunctionsTests
    {
        [Fact]
        public void DBNameAbstractionRunsTheStatementWithTheCurrentDatabaseName()
        {
            string sql = SQLFunctions.DBNameAbstraction("ALTER DATABASE [db_name()] SET ANSI_NULLS ON -- 'x'");

            // The quotes around x are doubled because the statement becomes a string literal, and
            // the result's line endings are turned into CRLF so the test holds with either newline
            // style.
            Assert.Equal(
                "DECLARE @dbName sysname SET @dbName = db_name()\r\n" +
                "DECLARE @alterStmt NVARCHAR(4000)\r\n" +
                "SET @alterStmt = 'ALTER DATABASE [' + @dbName + '] SET ANSI_NULLS ON -- ''x'''\r\n" +
                "EXEC (@alterStmt)\r\n", sql.Replace("\n", "\r\n").Replace("\r\r", "\r"));
        }
    }
}
