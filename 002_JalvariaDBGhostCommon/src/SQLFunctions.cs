/*
 * Runs administrative and inspection queries against SQL Server instances. Most methods build a
 * connection string from a DBLoginSettings (or from loose server, database, user and password
 * values), open their own unpooled SqlConnection and close it in a finally block. The version and
 * engine-edition probes (GetTargetSQLServerVersion, IsAzureServer) are called from other methods
 * to choose between SQL2000 catalog queries, sys-view queries and Azure-specific queries, so one
 * public call can open several connections in turn. DropDatabases first kills sessions locking the
 * database through KillDatabaseSpids and then drops it. LoadStaticDataTables lists user tables
 * with row counts on two databases and pairs them by name.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;

namespace Jalvaria.DBGhost.Common
{
    /// <summary>
    /// Stateless helper class with only static members and no fields, so its methods can be called
    /// in any order and nothing carries over between calls.
    /// </summary>
    public static class SQLFunctions
    {
        #region "Methods"

        public static string DBNameAbstraction(string stmt)
        {
            StringBuilder ConstructedStatement = new StringBuilder();

            // The name is read once at the start of the batch, so the dynamic statement sees the
            // database the whole batch runs in.
            ConstructedStatement.AppendLine("DECLARE @dbName sysname SET @dbName = db_name()");

            //Double apostrophes
            stmt = stmt.Replace("'", "''");

            //replace 'db_name()' by ' + @dbName + '
            stmt = "'" + stmt.Replace("db_name()", "' + @dbName + '") + "'";

            // The variable holds at most 4000 characters of statement text.
            ConstructedStatement.AppendLine("DECLARE @alterStmt NVARCHAR(4000)");
            ConstructedStatement.AppendLine("SET @alterStmt = " + stmt);
            ConstructedStatement.AppendLine("EXEC (@alterStmt)");

            return ConstructedStatement.ToString();
        }

        /// <summary>
        /// Kills open spids on the given database and drops it if it still exists.
        /// </summary>
        public static void DropDatabases(DBLoginSettings database)
        {
            // Windows authentication is chosen only when user name and password are both exactly
            // empty; a null in either field selects SQL authentication.
            bool isWindowsAuth = false;

            SqlConnection sqlCon = null;

            try
            {
                //Determine whether to use windows authentication or sql auth.
                if (database.DBUserName == String.Empty && database.DBPassword == String.Empty)
                {
                    isWindowsAuth = true;
                }

                bool lExists = false;
                // Sessions holding locks on the database are killed first. The out flag also
                // reports whether the database exists, so no drop is attempted for a missing one.
                KillDatabaseSpids(database, out lExists);

                if (lExists) // database still exists so we need to delete it
                {
                    // The existence check is repeated inside the batch, so the drop is skipped if
                    // the database is gone by the time this second connection runs.
                    string stmt = "if exists (select 1 from sysdatabases where name = @dbName) \r\n";
                    // DROP DATABASE cannot take the name as a parameter, so it is spliced in
                    // bracket-quoted with every ] doubled; for example a]b becomes [a]]b]. A null
                    // name becomes empty, which the existence check does not match.
                    stmt += "drop database [" + (database.DBName ?? string.Empty).Replace("]", "]]") + "]";

                    //generate connection string
                    string sqlConStr = "Initial Catalog=master; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";

                    // The connection targets master, because a database cannot be dropped by a
                    // session that is using it; pooling=false makes Close end the server session
                    // instead of keeping it in a pool.
                    sqlCon = new SqlConnection(sqlConStr);
                    SqlCommand cmd = new SqlCommand(stmt, sqlCon);
                    cmd.Parameters.AddWithValue("@dbName", database.DBName ?? string.Empty);
                    sqlCon.Open();
                    cmd.ExecuteScalar();
                }
            }
            finally
            {
                // Runs whether or not the drop throws, so an opened connection is closed;
                // exceptions still propagate to the caller.
                if (sqlCon != null && sqlCon.State != ConnectionState.Closed)
                {
                    sqlCon.Close();
                }

                sqlCon = null;
            }
        }

        /// <summary>
        /// Kill open spids on a target database
        /// </summary>
        /// <param name="database"></param>
        /// <param name="databaseexists"></param>
        private static void KillDatabaseSpids(DBLoginSettings database, out bool databaseexists)
        {
            // Sends one batch of two SELECTs over a master connection: the first returns the
            // database's dbid, the second the req_spid values of syslockinfo rows with rsc_type 2
            // joined to that database. Only when the first set shows a nonzero dbid does it read
            // the second set and issue a kill for each spid over the same connection.
            bool isWindowsAuth = false;

            SqlConnection sqlCon = null;
            SqlDataReader reader = null;
            SqlCommand cmd = null;

            // Stays false unless the first result set yields a nonzero dbid, so a missing database
            // produces no kills and no drop in DropDatabases.
            databaseexists = false;

            string stmt = "";

            try
            {
                // Both queries share the @dbName parameter and run as one batch, giving two result
                // sets that are read in order below.
                stmt += "select  ";
                stmt += "\tdbid ";
                stmt += "from  ";
                stmt += "\tsysdatabases  ";
                stmt += "where ";
                stmt += "name = @dbName ";
                stmt += "select req_spid from ";
                stmt += "syslockinfo ";
                stmt += "inner join sysdatabases on dbid = rsc_dbid ";
                stmt += "where ";
                stmt += "rsc_type = 2 and name = @dbName";

                //Determine whether to use windows authentication or sql auth.
                if (database.DBUserName == String.Empty && database.DBPassword == String.Empty)
                {
                    isWindowsAuth = true;
                }

                //generate connection string
                string sqlConStr = "Initial Catalog=master; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";

                // Connects to master with the same authentication rule as DropDatabases; pooling
                // is off so this session ends at Close.
                sqlCon = new SqlConnection(sqlConStr);

                cmd = new SqlCommand(stmt, sqlCon);
                cmd.Parameters.AddWithValue("@dbName", database.DBName ?? string.Empty);
                sqlCon.Open();

                reader = cmd.ExecuteReader();

                List<string> spids = new List<string>();

                // Only the existence of a nonzero dbid matters, so the loop stops at the first
                // one; with no matching row the flag stays false.
                while (reader.Read())
                {
                    if (Convert.ToUInt32(reader["dbid"]) != 0)
                    { databaseexists = true; break; }
                }

                if (databaseexists)
                {
                    // NextResult moves on to the lock query's rows. Spids are kept as strings
                    // because they are only concatenated into KILL text.
                    if (reader.NextResult())
                    {
                        while (reader.Read())
                        {
                            // Null spids are skipped. Duplicates are not removed, so a spid
                            // holding several database locks is listed and killed more than once.
                            if (reader["req_spid"] != DBNull.Value)
                            {
                                spids.Add(Convert.ToString(reader["req_spid"]));
                            }
                        }
                    }

                    // The reader is closed before the same connection runs the KILL commands,
                    // since a connection without multiple active result sets cannot run a new
                    // command while a reader is open.
                    reader.Close();
                    stmt = String.Empty;

                    if (spids.Count > 0)
                    {
                        cmd = new SqlCommand();
                        cmd.Connection = sqlCon;

                        // Each kill has its own try, so a failing kill (for example for a spid
                        // that has already ended) does not stop the rest of the loop.
                        foreach (string spid in spids)
                        {
                            stmt = String.Empty;
                            try
                            {
                                // Example: spid 57 gives the command text kill 57 followed by a
                                // line break.
                                stmt = "kill " + spid + "\r\n";
                                cmd.CommandText = stmt;
                                cmd.ExecuteScalar();
                            }
                            catch
                            {
                                //We dont care because this part of the code forcibly kills all the spids on 
                                //a target database.
                                //Normally there would be no open spids because the database would have a teardown being fired.
                                //this part of the code is required when we do a teardown before we create. the build
                                //procedure puts the database itself in single-user mode and thus this part of the 
                                //code (used to drop a db if it exists already) might fail to kill spids.
                                //thus we loop ignoring all exceptions. this way we allow open spids to exist.
                                //worst case is that the database is dropped regardless of--and despite of--open spids.
                            }
                        }

                        cmd.Dispose();
                    }
                }
            }
            finally
            {
                // Cleanup runs on every path; the reader is closed before its connection, and
                // exceptions from the queries still propagate.
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }

                if (sqlCon != null && sqlCon.State != ConnectionState.Closed)
                {
                    sqlCon.Close();
                }
            }
        }

        /// <summary>
        /// Retrieves a list of static data tables from a provided server and database.
        /// </summary>
        /// <param name="serverName"></param>
        /// <param name="databaseName"></param>
        /// <param name="userName"></param>
        /// <param name="password"></param>
        /// <returns></returns>
        public static Collection<DbTable> GetStaticDataTables(string serverName, string databaseName, string userName, string password)
        {
            // Probes the engine edition over a separate master connection, then delegates; passing
            // isAzure to the other overload avoids this extra round trip.
            bool isAzure = IsAzureServer(serverName, databaseName, userName, password);
            return GetStaticDataTables(serverName, databaseName, userName, password, isAzure);
        }


        /// <summary>
        /// Lists user tables of a database with their row counts, ordered by schema and then table
        /// name. It picks one of three catalog queries from the server version and the isAzure
        /// flag.
        /// </summary>
        public static Collection<DbTable> GetStaticDataTables(string serverName, string databaseName, string userName, string password, bool isAzure)
        {
            var Tables = new Collection<DbTable>();
            SqlDataReader reader = null;
            SqlConnection connection = null;

            try
            {
                // All four arguments empty means nothing was configured, so an empty collection is
                // returned without contacting any server.
                if (serverName.Length == 0 && databaseName.Length == 0 && userName.Length == 0 && password.Length == 0) return Tables;

                var sb = new StringBuilder(1000);
                string SchemaName, TableName;
                long RowCount = 0;

                // The version probe opens its own connection to master and is not wrapped in a
                // catch, so an unreachable server throws from here rather than yielding an empty
                // list.
                var Version = GetTargetSQLVersion(new DBLoginSettings(serverName, userName, password, databaseName, false));

                //Work out the compatibility of the target server
                if (Version >= SQLVersion.SQL2005)
                {
                    // SYS
                    if (isAzure)
                    {
                        // On Azure the row count comes from sys.dm_db_partition_stats joined on
                        // index_id 1, so a table appears only when it has partition-stats rows for
                        // that index.
                        sb.Append(" select [schema_name]=schema_name(sta.[schema_id]), sta.[name], [rows]=s.row_count");
                        sb.Append(" from sys.tables sta");
                        sb.Append(" join sys.dm_db_partition_stats s ON sta.object_id = s.object_id");
                        // In LIKE an underscore matches any single character, so conflict_%_%
                        // excludes every table whose name starts with conflict followed by at
                        // least two more characters, such as conflictAB as well as conflict_dbo_T.
                        sb.Append(" where sta.[type]='U' and s.index_id = 1 and sta.is_ms_shipped = 0 and sta.name not like 'conflict_%_%'");
                        // temporal_type is referenced only for SQL2016 and later; rows whose
                        // temporal_type is 1 are left out.
                        if (Version >= SQLVersion.SQL2016) sb.Append(" and sta.temporal_type <> 1");
                        sb.Append(" order by 1,2");
                    }
                    else
                    {
                        // Row counts are summed over every partition with index_id below 2, which
                        // covers both heaps and clustered indexes, and isnull turns an empty sum
                        // into 0.
                        sb.Append(" select [schema_name]=schema_name(sta.[schema_id]), sta.[name], [rows]=isnull(sum(rows),0)");
                        sb.Append(" from sys.partitions spa inner join sys.tables sta on sta.[object_id]=spa.[object_id]");
                        sb.Append(" where sta.[type]='U' and spa.index_id < 2");
                        // For msdb the shipped-object filter is left off, so its system-supplied
                        // tables are listed too; the name is lower-cased first, so MSDB and Msdb
                        // match as well.
                        if (!databaseName.ToLower().Equals("msdb")) sb.Append(" and sta.is_ms_shipped = 0");
                        sb.Append(" and sta.name not like 'conflict_%_%'");

                        // FileTables are excluded. is_filetable does not exist before SQL2012, so
                        // the filter is added only from that version on.
                        if (Version >= SQLVersion.SQL2012) sb.Append(" and isnull(sta.is_filetable,0)=0");
                        if (Version >= SQLVersion.SQL2016) sb.Append(" and sta.temporal_type <> 1");

                        // Grouping by schema and name folds the partitions of each table into one
                        // row.
                        sb.Append(" group by schema_name(sta.[schema_id]), sta.[name]");
                        sb.Append(" order by 1,2");
                    }
                }
                else
                {
                    // LEGACY
                    sb.Append(" select schema_name=user_name(objectproperty(so.[id],'OwnerId')), so.[name], [rows]=isnull(rowcnt,0)");
                    // The legacy query for servers older than SQL2005 reads rowcnt from sysindexes
                    // rows with indid 0 or 1, and uses the object owner's name as the schema.
                    sb.Append(" from sysindexes si inner join sysobjects so on so.[id]=si.[id]");
                    sb.Append(" where indid < 2 and so.[type] = 'U'");
                    // Some static tables are created without marking them as is_ms_shipped == 0.
                    // This could be problematic, but because this legacy support code is being phased out anyway
                    // we will take the risk.
                    sb.Append(" and (");
                    // A table is kept if it is neither shipped nor a system table, or if it
                    // matches the single dbo.dtproperties exception below.
                    sb.Append("(OBJECTPROPERTY(so.[id], N'IsMSShipped') = 0 and OBJECTPROPERTY(so.[id], N'IsSystemTable') = 0)");
                    sb.Append(" OR");
                    sb.Append("(user_name(objectproperty(so.[id],'OwnerId')) = 'dbo' AND so.[name] = 'dtproperties')");
                    sb.Append(")");
                    sb.Append(" order by 1,2");
                }

                // Unlike the master-connection helpers, this connects straight to the database
                // being listed, and it picks Windows authentication whenever userName is empty,
                // whatever the password.
                string sqlConStr = "Initial Catalog=" + databaseName + "; Data Source=" + serverName + ";" + ((userName != string.Empty) ? "user id=" + userName + "; password=" + password + ";" : "Integrated security=SSPI;") + "pooling=false;";

                connection = new SqlConnection(sqlConStr);

                var command = new SqlCommand(sb.ToString(), connection);
                // A failed Open is swallowed and yields the same empty collection as a database
                // with no user tables.
                try
                {
                    connection.Open();
                }
                catch
                {
                    return Tables;
                }

                reader = command.ExecuteReader();

                while (reader.Read())
                {
                    SchemaName = reader.GetValue(0).ToString();
                    TableName = reader.GetValue(1).ToString();
                    // Columns are read by position as schema, name and row count, matching the
                    // select order of all three queries.
                    RowCount = Convert.ToInt64(reader.GetValue(2));

                    Tables.Add(new DbTable(SchemaName, TableName, RowCount));
                }
            }
            finally
            {
                // Also runs after the early return following a failed Open; the reader is still
                // null then and the connection is already closed, so nothing is released twice.
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }

                if (connection != null && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }

                reader = null;
                connection = null;
            }

            return Tables;
        }

        /// <summary>
        /// checks if any of the textboxes on the Database Panel are empty, for example to check if the connections have been set.
        /// </summary>
        /// <param name="dbSetting"></param>
        /// <returns></returns>
        private static bool IsDBSettingsEmpty(DBLoginSettings dbSetting)
        {
            //If nothing entered, return true
            if (dbSetting.DBServer.Trim().Length == 0 && dbSetting.DBName.Trim().Length == 0 && dbSetting.DBUserName.Trim().Length == 0 && dbSetting.DBPassword.Trim().Length == 0)
            {
                // Reached only when server, database, user and password are all blank after
                // trimming; a single non-blank field makes the result false, and a null field
                // throws from Trim.
                return true;
            }

            //OK, we have something of a setting here
            return false;
        }

        /// <summary>
        /// Checks the login's right to read object definitions in database.DBName and returns true
        /// for any nonzero result. For SQL2000 the query sums IS_MEMBER over db_owner, db_ddladmin
        /// and db_securityadmin, so membership in any one of them is enough; every other version
        /// asks HAS_PERMS_BY_NAME for VIEW DEFINITION on the current database.
        /// </summary>
        public static bool UserCanViewDefinitions(DBLoginSettings database, SQLVersion version)
        {
            //Determine whether to use windows authentication or sql auth.

            bool isWindowsAuth = false;
            if (database.DBUserName == string.Empty && database.DBPassword == string.Empty) isWindowsAuth = true;

            SqlConnection cnn = null;
            SqlCommand cmd = null;

            string stmt;
            if (version == SQLVersion.SQL2000)
                stmt = "select sum(IS_MEMBER(name)) from sysusers where name in ('db_owner','db_ddladmin','db_securityadmin')";
            else
                stmt = "SELECT HAS_PERMS_BY_NAME('[' + db_name() + ']', 'DATABASE', 'VIEW DEFINITION')";

            try
            {
                // DBName is the initial catalog, so db_name() inside the query refers to the
                // database being checked.
                string sqlConStr = "Initial Catalog=" + database.DBName + "; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";

                cnn = new SqlConnection(sqlConStr);

                cmd = new SqlCommand(stmt, cnn);
                cnn.Open();

                // The scalar is unboxed directly to int, so a NULL result throws
                // InvalidCastException instead of returning false.
                int rowcount = (int)cmd.ExecuteScalar();

                if (rowcount == 0) return false;

                return true;
            }
            finally
            {
                if (cnn != null && cnn.State != ConnectionState.Closed) cnn.Close();
            }
        }

        /// <summary>
        /// Checks whether the login may create databases, over a master connection; any nonzero
        /// total means yes. Example: a login holding only CREATE ANY DATABASE scores 0 + 1 + 0 = 1
        /// in the non-Azure query, so the method returns true.
        /// </summary>
        public static bool UserCanCreateDatabase(DBLoginSettings database, SQLVersion version)
        {
            bool isWindowsAuth = false;
            //Determine whether to use windows authentication or sql auth.
            if (database.DBUserName == string.Empty && database.DBPassword == string.Empty) isWindowsAuth = true;

            SqlConnection cnn = null;
            SqlCommand cmd = null;

            string stmt;
            if (version == SQLVersion.SQL2000)
            {
                // Adds sysadmin and dbcreator membership to the count of sysprotects rows for the
                // current user with action 203 and a protecttype other than 206.
                stmt = "select isnull(IS_SRVROLEMEMBER('sysadmin'),0) + isnull(IS_SRVROLEMEMBER('dbcreator'),0) + count(*) from sysprotects where uid=user_id() and action=203 and protecttype<>206";
            }
            else
            {
                // The Azure probe opens another master connection before the permission query; on
                // Azure the query returns 1 only when the current principal has a
                // database_permissions row of class 4 on dbmanager with state G or W.
                if (IsAzureServer(database))
                    stmt = "if exists(select * from sys.database_permissions where class=4 and major_id = DATABASE_PRINCIPAL_ID('dbmanager') and grantee_principal_id = DATABASE_PRINCIPAL_ID() and [state] in ('G','W'))select 1 else select 0";
                else
                    stmt = "SELECT isnull(HAS_PERMS_BY_NAME(null,null,'CREATE DATABASE'),0) + isnull(HAS_PERMS_BY_NAME(null,null,'CREATE ANY DATABASE'),0) + isnull(HAS_PERMS_BY_NAME(null,null,'ALTER ANY DATABASE'),0)";
            }

            try
            {
                string sqlConStr = "Initial Catalog=master; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";

                cnn = new SqlConnection(sqlConStr);

                cmd = new SqlCommand(stmt, cnn);
                cnn.Open();

                // Any nonzero total counts as permission, so sums from 1 to 3 need no normalising.
                int rowcount = (int)cmd.ExecuteScalar();

                if (rowcount == 0) return false;

                return true;
            }
            finally
            {
                if (cnn != null && cnn.State != ConnectionState.Closed) cnn.Close();
            }
        }

        /// <summary>
        /// Checks whether the login can change schema objects in database.DBName, returning true
        /// for any nonzero result. For SQL2000 it adds sysadmin, db_owner and db_ddladmin
        /// membership, plus 1 when at least six matching sysprotects rows exist.
        /// </summary>
        public static bool UserCanUpdateDDL(DBLoginSettings database, SQLVersion version)
        {
            bool isWindowsAuth = false;
            //Determine whether to use windows authentication or sql auth.
            if (database.DBUserName == string.Empty && database.DBPassword == string.Empty) isWindowsAuth = true;

            SqlConnection cnn = null;
            SqlCommand cmd = null;

            string stmt;
            if (version == SQLVersion.SQL2000)
            {
                stmt = "select isnull(IS_SRVROLEMEMBER('sysadmin'),0) + isnull(is_member('db_owner'),0) + isnull(is_member('db_ddladmin'),0) + case when count(*)>=6 then 1 else 0 end from sysprotects where uid=user_id() and action in (178,198,207,222,233,236) and protecttype<>206";
            }
            else
            {
                // For later versions a single CASE yields 1 only when every listed permission is
                // held; lacking just CREATE QUEUE, for example, makes the whole result 0 and the
                // method false.
                StringBuilder sb = new StringBuilder();
                sb.Append("select case when");
                // Each check is wrapped in isnull(...,0)=1, so a NULL answer from
                // HAS_PERMS_BY_NAME counts as a missing permission.
                sb.Append("\tisnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE TABLE'),0)=1 and");
                sb.Append("\tisnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE VIEW'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE PROCEDURE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE FUNCTION'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE DEFAULT'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE TYPE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE ASSEMBLY'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE XML SCHEMA COLLECTION'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE SCHEMA'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE SYNONYM'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE AGGREGATE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE ROLE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE MESSAGE TYPE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE SERVICE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE CONTRACT'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE REMOTE SERVICE BINDING'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE ROUTE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE QUEUE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE SYMMETRIC KEY'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE ASYMMETRIC KEY'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE FULLTEXT CATALOG'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE CERTIFICATE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','CREATE DATABASE DDL EVENT NOTIFICATION'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY USER'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY ROLE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY APPLICATION ROLE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY SCHEMA'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY ASSEMBLY'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY DATASPACE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY MESSAGE TYPE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY CONTRACT'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY SERVICE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY REMOTE SERVICE BINDING'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY ROUTE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY FULLTEXT CATALOG'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY SYMMETRIC KEY'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY ASYMMETRIC KEY'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY CERTIFICATE'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY DATABASE DDL TRIGGER'),0)=1 and");
                sb.Append(" isnull(HAS_PERMS_BY_NAME('[' + db_name() + ']','DATABASE','ALTER ANY DATABASE EVENT NOTIFICATION'),0)=1");
                sb.Append(" then 1 else 0 end");
                stmt = sb.ToString();
            }

            try
            {
                // DBName is the initial catalog, so db_name() in the permission checks names the
                // database being changed.
                string sqlConStr = "Initial Catalog=" + database.DBName + "; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";

                cnn = new SqlConnection(sqlConStr);

                cmd = new SqlCommand(stmt, cnn);
                cnn.Open();

                int rowcount = (int)cmd.ExecuteScalar();

                if (rowcount == 0) return false;

                return true;
            }
            finally
            {
                if (cnn != null && cnn.State != ConnectionState.Closed) cnn.Close();
            }
        }

        /// <summary>
        /// Maps each listed SQLVersion to its display name; any value not listed returns Unknown.
        /// </summary>
        public static string SQLVersionName(SQLVersion v)
        {
            switch (v)
            {
                case SQLVersion.SQL2000:
                    return "SQL2000";
                case SQLVersion.SQL2005:
                    return "SQL2005";
                case SQLVersion.SQL2008:
                    return "SQL2008";
                case SQLVersion.SQL2012:
                    return "SQL2012";
                case SQLVersion.SQL2014:
                    return "SQL2014";
                case SQLVersion.SQL2016:
                    return "SQL2016";
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// Reduces the major version number from GetTargetSQLServerVersion to a SQLVersion. Majors
        /// 8 to 13 map one to one, and any other number, higher or lower, falls to SQL2016, so 15
        /// and 7 both give SQL2016. Connection errors from the probe propagate.
        /// </summary>
        public static SQLVersion GetTargetSQLVersion(DBLoginSettings database)
        {
            SQLVersion v;

            switch (GetTargetSQLServerVersion(database))
            {
                case 8:
                    v = SQLVersion.SQL2000;
                    break;
                case 9:
                    v = SQLVersion.SQL2005;
                    break;
                case 10:
                    v = SQLVersion.SQL2008;
                    break;
                case 11:
                    v = SQLVersion.SQL2012;
                    break;
                case 12:
                    v = SQLVersion.SQL2014;
                    break;
                case 13:
                    v = SQLVersion.SQL2016;
                    break;
                default:
                    v = SQLVersion.SQL2016;
                    break;
            }

            return v;
        }

        /// <summary>
        /// Returns the major version number of the SQL Server hosting the given database.
        /// </summary>
        /// <param name="database"></param>
        /// <returns></returns>
        public static int GetTargetSQLServerVersion(DBLoginSettings database)
        {
            // Reads serverproperty('ProductVersion') over a master connection and returns the
            // number before the first dot.
            bool isWindowsAuth = false;
            //Determine whether to use windows authentication or sql auth.
            if (database.DBUserName == string.Empty && database.DBPassword == string.Empty)
            {
                isWindowsAuth = true;
            }

            SqlConnection cnn = null;
            SqlCommand cmd = null;
            string stmt = "select serverproperty('ProductVersion')";

            try
            {
                // Windows authentication here requires both user name and password to be exactly
                // empty.
                string sqlConStr = "Initial Catalog=master; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";
                
                cnn = new SqlConnection(sqlConStr);
                cmd = new SqlCommand(stmt, cnn);
                cnn.Open();

                var version = (string)cmd.ExecuteScalar();

                // A null or empty version string raises an exception instead of guessing a
                // version.
                if (string.IsNullOrEmpty(version))
                {
                    throw new Exception("Unable to determine SQL Server version type.");
                }

                // Example: 13.0.5026.0 gives Substring(0, 2) = "13" and returns 13. A value with
                // no dot makes IndexOf return -1, and Substring then throws.
                return Convert.ToInt32(version.Substring(0, version.IndexOf(".")));
            }
            finally
            {
                if (cnn != null && cnn.State != ConnectionState.Closed)
                {
                    cnn.Close();
                }
            }
        }

        /// <summary>
        /// Wraps the four values in a DBLoginSettings and delegates, so the same master-connection
        /// rules apply.
        /// </summary>
        public static bool IsAzureServer(string serverName, string databaseName, string userName, string password)
        {
            var db = new DBLoginSettings(serverName, userName, password, databaseName, false);
            return SQLFunctions.IsAzureServer(db);
        }

        /// <summary>
        /// Reads EngineEdition as text over a master connection and returns true only when it
        /// parses to 5.
        /// </summary>
        public static bool IsAzureServer(DBLoginSettings database)
        {
            bool isWindowsAuth = false;
            //Determine whether to use windows authentication or sql auth.
            if (database.DBUserName == string.Empty && database.DBPassword == string.Empty)
            {
                isWindowsAuth = true;
            }

            SqlConnection cnn = null;
            SqlCommand cmd = null;

            string stmt = "select convert(varchar,serverproperty('EngineEdition'))";

            try
            {
                string sqlConStr = "Initial Catalog=master; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";

                cnn = new SqlConnection(sqlConStr);
                cmd = new SqlCommand(stmt, cnn);
                cnn.Open();

                var edition = (string)cmd.ExecuteScalar();

                if (string.IsNullOrEmpty(edition))
                {
                    throw new Exception("Unable to determine SQL Server engine edition.");
                }
                // A non-numeric edition makes Convert.ToInt32 throw; a null or empty one is caught
                // just above by the explicit exception.
                return Convert.ToInt32(edition) == 5;
            }
            finally
            {
                if (cnn != null && cnn.State != ConnectionState.Closed)
                {
                    cnn.Close();
                }
            }
        }

        /// <summary>
        /// Checks if the given database exists on the given server
        /// </summary>
        /// <param name="database"></param>
        /// <returns></returns>
        public static bool DoesServerAndDatabaseExist(DBLoginSettings database)
        {
            // Reports whether database.DBName exists on database.DBServer. It first calls
            // GetTargetSQLServerVersion on its own connection, so an unreachable server throws
            // rather than returning false; both queries return -1 for a missing database, and any
            // other value counts as existing.
            bool isWindowsAuth = false;
            SqlConnection cnn = null;
            SqlCommand cmd = null;
            bool exists = false;

            try
            {
                string stmt;
                if (GetTargetSQLServerVersion(database) > 9)
                {
                    // Majors above 9 check sys.sysdatabases and return 1 or -1; the name is
                    // embedded as a literal with apostrophes doubled, so O'Brien becomes
                    // 'O''Brien'.
                    stmt = "if exists(select dbid from sys.sysdatabases where name = '" + database.DBName.Replace("'", "''") + "') select CAST(1 AS smallint)" + "else select CAST(-1 AS smallint)";
                }
                else
                {
                    // Older servers use db_id, which returns the database id, or NULL turned into
                    // -1 by isnull.
                    stmt = "select isnull(db_id('" + database.DBName.Replace("'", "''") + "'),-1)";
                }

                //Determine whether to use windows authentication or sql auth.
                isWindowsAuth = string.IsNullOrEmpty(database.DBUserName);

                //generate connection string
                string sqlConStr = "Initial Catalog=master; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";

                // Windows authentication here depends only on the user name being null or empty,
                // unlike the helpers that also require an empty password.
                cnn = new SqlConnection(sqlConStr);
                cmd = new SqlCommand(stmt, cnn);


                cnn.Open();

                // Both queries return a small integer, so Convert.ToInt16 covers the 1, -1 and
                // db_id results.
                short databaseID = Convert.ToInt16(cmd.ExecuteScalar());

                if (databaseID != -1) exists = true;
            }
            finally
            {
                if (cmd != null) cmd.Dispose();
                if (cnn != null && cnn.State != ConnectionState.Closed)
                {
                    cnn.Close();
                    cnn.Dispose();
                }
                cnn = null;
            }

            return exists;
        }

        /// <summary>
        /// Tells whether database.DBName and buildDbName resolve to the same database id on
        /// database.DBServer. A missing name yields -1, so if neither database exists both ids are
        /// -1 and the method returns true; if only one exists it returns false.
        /// </summary>
        public static bool AreTheBuildDbAndTargetDbTheSame(DBLoginSettings database, string buildDbName)
        {
            bool sameDb = false;
            bool isWindowsAuth = false;
            SqlConnection cnn = null;
            SqlCommand cmd = null;
            SqlDataReader reader = null;

            try
            {
                string stmt;
                // The Azure probe runs on its own connection before the comparison query is built.
                bool isAzure = IsAzureServer(database);
                if (isAzure)
                {
                    // On Azure the batch produces two single-row result sets, target first and
                    // build second, each holding the database_id or -1.
                    stmt = "if exists(select 1 from sys.databases where name = '" + database.DBName.Replace("'", "''") + "') " + System.Environment.NewLine;
                    stmt += "    select database_id from sys.databases where name = '" + database.DBName.Replace("'", "''") + "'" + System.Environment.NewLine;
                    stmt += "else select -1" + System.Environment.NewLine;
                    stmt += "if exists(select 1 from sys.databases where name = '" + buildDbName.Replace("'", "''") + "') " + System.Environment.NewLine;
                    stmt += "    select database_id from sys.databases where name = '" + buildDbName.Replace("'", "''") + "'" + System.Environment.NewLine;
                    stmt += "else select -1" + System.Environment.NewLine;
                }
                else
                {
                    // Elsewhere one row carries both ids as two columns, with isnull turning a
                    // missing db_id into -1.
                    stmt = "select isnull(db_id('" + database.DBName.Replace("'", "''") + "'),-1),isnull(db_id('" + buildDbName.Replace("'", "''") + "'),-1)";
                }

                //Determine whether to use windows authentication or sql auth.
                isWindowsAuth = string.IsNullOrEmpty(database.DBUserName);

                //generate connection string
                var sqlConStr = "Initial Catalog=master; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";

                cnn = new SqlConnection(sqlConStr);
                cmd = new SqlCommand(stmt, cnn);
                cnn.Open();

                // SingleRow is requested only for the one-row non-Azure batch; the Azure batch
                // must stay readable past its first result set.
                reader = isAzure ? cmd.ExecuteReader() : cmd.ExecuteReader(CommandBehavior.SingleRow);

                reader.Read();
                // Column 0 of the first row is the target id in both forms.
                var targetId = Convert.ToInt32(reader.GetValue(0));

                int buildId;
                if (isAzure)
                {
                    // The build id comes from the second result set on Azure and from column 1 of
                    // the same row otherwise.
                    reader.NextResult();
                    reader.Read();
                    buildId = Convert.ToInt32(reader.GetValue(0));
                }
                else
                {
                    buildId = Convert.ToInt32(reader.GetValue(1));
                }

                reader.Close();

                // Example: target id 7 and build id 7 give true; 7 and -1 give false.
                if (targetId.Equals(buildId)) sameDb = true;
            }
            finally
            {
                if (reader != null)
                {
                    if (!reader.IsClosed) reader.Close();
                    reader.Dispose();
                }
                if (cmd != null) cmd.Dispose();
                if (cnn != null)
                {
                    if (cnn.State != ConnectionState.Closed) cnn.Close();
                    cnn.Dispose();
                }
                cnn = null;
            }

            return sameDb;

        }

        /// <summary>
        /// Checks if the given server exists
        /// </summary>
        /// <param name="database"></param>
        /// <returns></returns>
        public static bool DoesServerExist(DBLoginSettings database)
        {
            // Returns true once Open succeeds against master. There is no catch, so a failed Open
            // propagates as an exception and the method never returns false.
            bool isWindowsAuth = false;
            bool exists = false;
            SqlConnection cnn = null;

            try
            {
                //Determine whether to use windows authentication or sql auth.
                isWindowsAuth = string.IsNullOrEmpty(database.DBUserName);

                //generate connection string
                var sqlConStr = "Initial Catalog=master; Data Source=" + database.DBServer + ";" + (!isWindowsAuth ? "user id=" + database.DBUserName + "; password=" + database.DBPassword + ";" : "Integrated security=SSPI;") + "pooling=false";

                cnn = new SqlConnection(sqlConStr);

                cnn.Open();
                exists = true;
            }
            finally
            {
                if (cnn != null && cnn.State != ConnectionState.Closed)
                {
                    cnn.Close();
                    cnn.Dispose();
                }
                cnn = null;
            }

            return exists;
        }

        /// <summary>
        /// Builds the static-data comparison between source and target. Each GetStaticDataTables
        /// call probes the Azure edition and the version itself, so producing the two lists opens
        /// several connections per database.
        /// </summary>
        public static Collection<StaticTables> LoadStaticDataTables(DBLoginSettings databaseSource, DBLoginSettings databaseTarget)
        {

            Collection<DbTable> sourceDbTables = SQLFunctions.GetStaticDataTables(databaseSource.DBServer, databaseSource.DBName, databaseSource.DBUserName, databaseSource.DBPassword);
            Collection<DbTable> targetDbTables = SQLFunctions.GetStaticDataTables(databaseTarget.DBServer, databaseTarget.DBName, databaseTarget.DBUserName, databaseTarget.DBPassword);

            StaticTables staticTableComparison;
            var StaticTablesComparison = new Collection<StaticTables>();

            // Fill up and match data
            foreach (DbTable sourceTable in sourceDbTables)
            {
                // Every source table gets exactly one entry, with an empty target name and 0
                // target rows until a match is found.
                staticTableComparison = new StaticTables(sourceTable.FullName, sourceTable.Rows, "", 0);

                foreach (var targetTable in targetDbTables)
                {
                    // Names match ignoring case under the current culture, and the first match
                    // wins, so source Country pairs with target COUNTRY and the entry keeps the
                    // target's spelling.
                    if (targetTable.FullName.Equals(sourceTable.FullName, StringComparison.CurrentCultureIgnoreCase))
                    {
                        staticTableComparison.TargetRows = targetTable.Rows;
                        staticTableComparison.Target = targetTable.FullName;
                        break;
                    }
                }

                StaticTablesComparison.Add(staticTableComparison);
            }

            // Fill up leftover target static tables
            bool exists = false;
            // The second pass adds only target tables with no source match, using an empty source
            // name and 0 rows. Example: source {A, B} and target {b, C} give (A, none), (B, b),
            // then (none, C): source order first, then leftover targets in target order.
            foreach (var targetTable in targetDbTables)
            {
                // The entry is built before the search and simply dropped when a source table with
                // the same name exists.
                staticTableComparison = new StaticTables("", 0, targetTable.FullName, targetTable.Rows);

                foreach (var sourceTable in sourceDbTables)
                {
                    if (sourceTable.FullName.Equals(targetTable.FullName, StringComparison.CurrentCultureIgnoreCase))
                    {
                        exists = true;
                        break;
                    }
                }

                if (!exists)
                {
                    StaticTablesComparison.Add(staticTableComparison);
                }

                // Resetting the flag for every target table keeps one match from hiding later
                // unmatched tables.
                exists = false;
            }

            // The collection is new on each call and is not cached.
            return StaticTablesComparison;
        }

        #endregion
    }

}
