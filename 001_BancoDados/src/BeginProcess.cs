/*
 * Runs the package install on a BackgroundWorker so the wizard stays responsive. processFinish
 * starts the worker; DoWork calls Install, which picks Build, BuildAndSync or a scripts-only run
 * from settings.InstallType. Each step calls Report, and ReportProgress hands the message to
 * ShowStatus on the UI thread, which adds it as a line in the list. When the work ends, Finished
 * turns the CompAndSync status into a ResultState and passes the status to the parent
 * InstallerPlusStart form. The shared SelectedDBsSettings instance is read on the worker thread.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using Jalvaria.DBGhost.Common;
using Jalvaria.DBGhost.CompAndSyncAPI;

namespace BancoDados
{
    /// <summary>
    /// Last wizard page: runs the install off the UI thread and lists its progress.
    /// </summary>
    internal class BeginProcess : WizardPage
    {
        private ListBox _progress = new ListBox();
        /// <summary>
        /// WorkerReportsProgress must be true, otherwise BackgroundWorker.ReportProgress throws
        /// InvalidOperationException and every Report call would fail.
        /// </summary>
        private BackgroundWorker _worker = new BackgroundWorker { WorkerReportsProgress = true };
        /// <summary>
        /// Set back to PreProcess at each start and replaced in Finished, so it reads PreProcess
        /// while a run is still going.
        /// </summary>
        private InstallerEnums.ResultState _result = InstallerEnums.ResultState.PreProcess;

        public BeginProcess() : base("Install")
        {
            _progress.SetBounds(20, 50, 540, 260);
            Controls.Add(_progress);
            // DoWork runs on a thread-pool thread. Install's return value reaches Finished as
            // e.Result, and any exception it throws reaches Finished as e.Error instead of
            // escaping.
            _worker.DoWork += delegate(object sender, DoWorkEventArgs e) { e.Result = Install((PackagerOptions)e.Argument); };
            // ProgressChanged is raised through the synchronisation context captured by
            // RunWorkerAsync, so the list box is only touched on the UI thread that started the
            // worker.
            _worker.ProgressChanged += delegate(object sender, ProgressChangedEventArgs e) { ShowStatus(this, (InstallStatusEventArgs)e.UserState); };
            _worker.RunWorkerCompleted += Finished;
        }

        internal InstallerEnums.ResultState Result
        {
            get { return _result; }
        }

        /// <summary>
        /// Starts the install; its result becomes the wizard's ProcessResult (the exit code). A second
        /// start while one runs is refused on the page.
        /// </summary>
        internal void processFinish()
        {
            try
            {
                // The exception is caught just below and becomes a line in the list, so a second
                // click does nothing else.
                if (_worker.IsBusy) throw new AlreadyRunningException();
                _result = InstallerEnums.ResultState.PreProcess;
                // Only BuildAndSync needs the sync options, and the other modes get null. The cast
                // requires the page to be hosted in an InstallerPlusStart form.
                _worker.RunWorkerAsync(settings.InstallType == InstallerEnums.InstallType.BuildAndSync ? ((InstallerPlusStart)ParentForm).syncOptions : null);
            }
            catch (Exception e)
            {
                // Any failure to start, including a failed cast, is shown as a line rather than
                // thrown, and _result stays PreProcess.
                ShowStatus(this, new InstallStatusEventArgs(e.Message));
            }
        }

        /// <summary>
        /// Adds one line to the progress list for each status report.
        /// </summary>
        internal void ShowStatus(object sender, InstallStatusEventArgs e)
        {
            _progress.Items.Add(e.Message);
        }

        private void Finished(object sender, RunWorkerCompletedEventArgs e)
        {
            // Starts as Failed so that a run ending in an exception maps to ProcessFail.
            CompAndSync.ProcessStatus status = CompAndSync.ProcessStatus.Failed;
            if (e.Error != null)
                ShowStatus(this, new InstallStatusEventArgs(e.Error.Message));
            else
                status = (CompAndSync.ProcessStatus)e.Result;
            // Succeeded maps to ProcessSuccess and Attention maps to ProcessAttention; Failed and
            // every other status map to ProcessFail.
            _result = status == CompAndSync.ProcessStatus.Succeeded ? InstallerEnums.ResultState.ProcessSuccess
                : status == CompAndSync.ProcessStatus.Attention ? InstallerEnums.ResultState.ProcessAttention : InstallerEnums.ResultState.ProcessFail;
            // The result's enum name is the last line in the list.
            ShowStatus(this, new InstallStatusEventArgs(_result.ToString()));
            ((InstallerPlusStart)ParentForm).ProcessResult = status;
        }

        /// <summary>
        /// Installs the package on the target in SelectedDBsSettings: the wizard's choices, or in the
        /// silent modes the package's own settings, which no page has changed.
        /// </summary>
        private CompAndSync.ProcessStatus Install(PackagerOptions options)
        {
            DBLoginSettings target = new DBLoginSettings(settings.ServerName, settings.Login, settings.Password, settings.DatabaseName, false);
            // An empty database name stops the install before any connection is opened.
            if (string.IsNullOrEmpty(target.DBName)) throw new InstallExceptionTargetDBMissingArgs();
            // A stage of -1 makes Report send 0 percent with the flag false.
            Report(settings.InstallType + ": " + target.DBName + " on " + target.DBServer, -1);
            // The comparison ignores case, so "True" and "TRUE" both turn compression on and any
            // other text leaves it off.
            bool compressed = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLWITHCOMPRESSION).ToLower() == bool.TrueString.ToLower();
            BatchFacade package = new BatchFacade(compressed);

            switch (settings.InstallType)
            {
                case InstallerEnums.InstallType.BuildOnly:
                    Build(target, package);
                    // This is reached only if every Execute in Build returned; a SQL error throws
                    // instead and Finished records Failed.
                    return CompAndSync.ProcessStatus.Succeeded;
                case InstallerEnums.InstallType.BuildAndSync:
                    return BuildAndSync(target, package, options);
                default:
                    // Any other type, CustomScriptsOnly included, runs the before-sync scripts and
                    // then the after-sync scripts straight against the target, with no schema
                    // build.
                    foreach (string sql in package.get_before_sync_sql()) Execute(target, sql, "Before-sync script run", -1);
                    foreach (string sql in package.get_after_sync_sql()) Execute(target, sql, "After-sync script run", -1);
                    return CompAndSync.ProcessStatus.Succeeded;
            }
        }

        /// <summary>
        /// Creates the database with the new-database settings, then runs every schema batch of the
        /// package in it, in order.
        /// </summary>
        private void Build(DBLoginSettings database, BatchFacade package)
        {
            // The new database does not exist yet, so CREATE DATABASE runs on a connection to
            // master with the same server and login.
            Execute(new DBLoginSettings(database.DBServer, database.DBUserName, database.DBPassword, "master", false), CreateDatabaseSql(database.DBName), "Database " + database.DBName + " created", 0);
            long count = package.get_batch_count(), done = 0;
            // Progress is done/count as a percentage. For example, with count 4, after the second
            // batch the percentage is 2*100/4 = 50.
            foreach (string batch in package.get_sql())
                Execute(database, batch, "Schema batch " + ++done + " of " + count + " run", (int)(done * 100 / count));
        }

        /// <summary>
        /// CREATE DATABASE takes no parameters: names are quoted with [ ] and file names are N'' literals.
        /// A setting left empty keeps the server's default.
        /// </summary>
        private string CreateDatabaseSql(string name)
        {
            // Quote doubles any ] in the name, so a]b becomes [a]]b].
            string sql = "CREATE DATABASE " + Quote(name);
            // TrimEnd prevents a doubled separator. For example, folder D:\Data\ and name Shop
            // give N'D:\Data/Shop.mdf', and size 100 adds ", SIZE = 100MB". SIZE is only written
            // when a data folder is set, and a non-numeric size makes int.Parse throw.
            if (settings.DataLocation.Length > 0)
                sql += " ON PRIMARY (NAME = " + Literal(name) + ", FILENAME = " + Literal(settings.DataLocation.TrimEnd('/', '\\') + "/" + name + ".mdf")
                    + (settings.DatabaseSize.Length > 0 ? ", SIZE = " + int.Parse(settings.DatabaseSize) + "MB" : "") + ")";
            if (settings.LogLocation.Length > 0)
                sql += " LOG ON (NAME = " + Literal(name + "_log") + ", FILENAME = " + Literal(settings.LogLocation.TrimEnd('/', '\\') + "/" + name + "_log.ldf") + ")";
            if (settings.Collation.Length > 0)
                sql += " COLLATE " + Quote(settings.Collation);
            // The ALTER is appended after a line break and is sent in the same command text as the
            // CREATE.
            if (settings.RecoveryMode.Length > 0)
                sql += Environment.NewLine + "ALTER DATABASE " + Quote(name) + " SET RECOVERY " + settings.RecoveryMode;
            return sql;
        }

        /// <summary>
        /// Builds the package into a temporary database on the target server and synchronises the target
        /// with it through CompAndSync; the temporary database is dropped at the end, also on failure.
        /// </summary>
        private CompAndSync.ProcessStatus BuildAndSync(DBLoginSettings target, BatchFacade package, PackagerOptions options)
        {
            // The temporary database sits on the target's server with the target's login. Its name
            // is the target name plus "_" and a string from RandomUtil.
            DBLoginSettings source = new DBLoginSettings(target.DBServer, target.DBUserName, target.DBPassword, target.DBName + "_" + RandomUtil.GetShortAlmostUniqueString(), false);
            // Collects each temporary script file so the outer finally can delete them.
            List<string> scripts = new List<string>();
            try
            {
                Build(source, package);
                CompAndSync sync = new CompAndSync();
                sync.ServerSource = source.DBServer;
                sync.dbSource = source.DBName;
                sync.UIDSource = source.DBUserName;
                sync.PWDSource = source.DBPassword;
                // An empty user name means Windows authentication, the same rule Execute uses.
                sync.UseNTAuthenticationSource = source.DBUserName.Length == 0;
                sync.ServerTarget = target.DBServer;
                sync.dbTarget = target.DBName;
                sync.UIDTarget = target.DBUserName;
                sync.PWDTarget = target.DBPassword;
                sync.UseNTAuthenticationTarget = target.DBUserName.Length == 0;
                sync.Task = CompAndSync.ProcessTasks.CompareAndSynchronize;
                CopyOptions(options, sync);
                foreach (string sql in package.get_before_sync_sql())
                {
                    string file = ScriptFile(sql, scripts);
                    sync.AddAdhocScript_TargetDB_BeforeChanges(ref file);
                }
                foreach (string sql in package.get_after_sync_sql())
                {
                    string file = ScriptFile(sql, scripts);
                    sync.AddAdhocScript_TargetDB_AfterChanges(ref file);
                }
                // For example, current 3 of total 12 reports 25 percent. A total of 0 reports -1,
                // which Report turns into 0 percent with the flag false.
                sync.DatabaseBuildStatus += (type, status, current, total, message, messages, tag, process) => Report(message, total > 0 ? current * 100 / total : -1, type.ToString());
                sync.DatabaseComparisonStatus += (type, status, current, total, message, messages, tag, process, name) => Report(message, total > 0 ? current * 100 / total : -1, type.ToString());
                try
                {
                    // The inner finally disposes sync before the outer finally drops the temporary
                    // database.
                    return sync.Process();
                }
                finally
                {
                    sync.Dispose();
                }
            }
            finally
            {
                // This also runs when Build or Process throws; the exception then still reaches
                // Finished as e.Error.
                SQLFunctions.DropDatabases(source);
                foreach (string file in scripts) File.Delete(file);
            }
        }

        /// <summary>
        /// The package's options on the CompAndSync properties of the same meaning.
        /// </summary>
        private static void CopyOptions(PackagerOptions options, CompAndSync sync)
        {
            sync.CheckSchemaForMissingObjects = options.MissingObjects;
            sync.CheckSchemaForDifferencesWithinObjects = options.DifferencesWithObjects;
            sync.CheckSchemaForAdditionalObjects = options.ExtraObjects;
            sync.CheckForPermissions = options.Permissions;
            sync.CheckForDuplicates = options.DuplicatedObjects;
            // IgnoreCollations, ExcludeExtendedProperties and StopProcessingOnBuildFailure take
            // the negation of their option, because each property means the opposite.
            sync.IgnoreCollations = !options.CollationDifferences;
            sync.CheckOrdinalPosition = options.ColumnOrdinal;
            sync.ExcludeExtendedProperties = !options.ExtendedProperties;
            sync.DisableFKsOnDataActions = options.DisableForeignKeys;
            sync.FireTriggersOnDataActions = options.FireTrigger;
            sync.RequestApplicationPassword = options.AppRoleRequirePassword;
            sync.StopProcessingOnBuildFailure = !options.ContinueOnBuildBreak;
            sync.EnableCustomScripts = options.EnableBeforeAfterScripts;
            sync.CheckDefaults = options.CheckDefaults;
            sync.CheckRules = options.CheckRules;
            sync.CheckLogins = options.CheckLogins;
            sync.CheckStoredProcs = options.CheckStoredProcs;
            sync.CheckTables = options.CheckTables;
            sync.CheckTriggers = options.CheckTriggers;
            sync.CheckUserDefinedDataTypes = options.CheckUserDefinedDataTypes;
            sync.CheckUserDefinedFunctions = options.CheckUserDefinedFunctions;
            sync.CheckUsersAndRoles = options.CheckUsersAndRoles;
            sync.CheckViews = options.CheckViews;
            sync.CheckXMLSchemaCollections = options.CheckXMLSchemaCollections;
            sync.CheckSchemas = options.CheckSchemas;
            sync.CheckAssemblies = options.CheckAssemblies;
            sync.CheckDDLTriggers = options.CheckDDLTriggers;
            sync.CheckServiceBrokerMessageTypes = options.CheckServiceBrokerMessageTypes;
            sync.CheckServiceBrokerContracts = options.CheckServiceBrokerContracts;
            sync.CheckServiceBrokerQueues = options.CheckServiceBrokerQueues;
            sync.CheckServiceBrokerServices = options.CheckServiceBrokerServices;
            sync.CheckServiceBrokerRoutes = options.CheckServiceBrokerRoutes;
            sync.CheckServiceBrokerRemoteServiceBindings = options.CheckServiceBrokerRemoteServiceBindings;
            sync.CheckAggregateFunctions = options.CheckAggregateFunctions;
            sync.CheckAsymmetricKeys = options.CheckAsymmetricKeys;
            sync.CheckCertificates = options.CheckCertificates;
            sync.CheckFullTextCatalogs = options.CheckFullTextCatalogs;
            sync.CheckPartitionFunctionsAndSchemes = options.CheckPartitionFunctionsAndSchemes;
            sync.CheckSymmetricKeys = options.CheckSymmetricKeys;
            sync.CheckSynonyms = options.CheckSynonyms;
            sync.EncryptSPs = options.EncryptStoredProcedures;
            sync.EncryptFunctions = options.EncryptFunctions;
            sync.EncryptViews = options.EncryptViews;
            sync.EncryptTriggers = options.EncryptTriggers;
            sync.DoNotDropColumns = options.DoNotDropColumns;
            sync.DoNotDropTables = options.DoNotDropTables;
            // Data comparison is turned on only when at least one static-data table is listed, and
            // each listed table is added for comparison.
            sync.CheckData = options.StaticDataTablesForUpgrade.Count > 0;
            foreach (string table in options.StaticDataTablesForUpgrade) sync.AddTableToCompare(table);
        }

        /// <summary>
        /// CompAndSync runs custom scripts from files, so each packaged script is written to a temporary .sql file.
        /// </summary>
        private static string ScriptFile(string sql, List<string> scripts)
        {
            // Each script gets its own file in the user's temp folder, and the file is recorded in
            // scripts for deletion.
            string file = Path.Combine(Path.GetTempPath(), "BancoDados_" + RandomUtil.GetShortAlmostUniqueString() + ".sql");
            File.WriteAllText(file, sql);
            scripts.Add(file);
            return file;
        }

        private void Execute(DBLoginSettings database, string sql, string message, int stage)
        {
            // The builder puts server, database and credentials into the connection string. An
            // empty user name switches to integrated security instead of a SQL login.
            SqlConnectionStringBuilder connection = new SqlConnectionStringBuilder { DataSource = database.DBServer, InitialCatalog = database.DBName };
            if (database.DBUserName.Length == 0)
                connection.IntegratedSecurity = true;
            else
            {
                connection.UserID = database.DBUserName;
                connection.Password = database.DBPassword;
            }
            using (SqlConnection cnn = new SqlConnection(connection.ConnectionString))
            using (SqlCommand cmd = new SqlCommand(sql, cnn))
            {
                cnn.Open();
                // The whole text is sent as a single command.
                cmd.ExecuteNonQuery();
            }
            // The report is sent only after the command succeeded; a failure throws before it.
            Report(message, stage);
        }

        private void Report(string message, int stage, string type = null)
        {
            // A negative stage is reported as 0 percent, while the event args keep the raw stage
            // and whether it was zero or more.
            _worker.ReportProgress(Math.Max(stage, 0), new InstallStatusEventArgs(message, stage, stage >= 0, type));
        }

        private static string Quote(string name)
        {
            return "[" + name.Replace("]", "]]") + "]";
        }

        private static string Literal(string text)
        {
            // Quotes are doubled, so O'Brien becomes N'O''Brien'.
            return "N'" + text.Replace("'", "''") + "'";
        }
    }
}
