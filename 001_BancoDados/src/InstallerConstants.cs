/*
 * Holds the string keys the installer uses to read settings from its embedded InstallationSettings
 * resource, plus a few script naming parts and one integer limit. InstallerResource builds the
 * resource base name from the assembly name and ResourseFile, and looks values up by key;
 * GetInstallerProperty turns a missing key into an empty string rather than failing.
 */
namespace BancoDados
{
	internal class InstallerConstants
	{
        internal const string INSTALLCREATIONDATE = "DATE_CREATED";
        internal const string INSTALLNAME = "INSTALLATION_NAME";
        internal const string INSTALLNOTES = "INSTALLATION_NOTES";
        internal const string INSTALLNEWDATABASEFILESIZE = "NEW_DATABASE_SIZE";
        internal const string INSTALLNEWDATABASEDIRECTORY = "NEW_DATABASE_LOCATION";
        internal const string INSTALLNEWLOGDIRECTORY = "NEW_LOG_LOCATION";
        internal const string INSTALLNEWCOLLATION = "NEW_COLLATION";
        internal const string INSTALLNEWRECOVERYMODE = "NEW_RECOVERY_MODE";
        internal const string INSTALLUPGRADEDATABASE = "UPGRADE_DATABASE";
        internal const string INSTALLDATABASENAME = "DATABASE_NAME";
        internal const string INSTALLMODE = "INSTALL_MODE";
        internal const string BACKUPTARGET = "BACKUP_TARGET";
        internal const string INSTALLSERVERLOGIN = "SERVER_LOGIN";
        internal const string INSTALLSERVERNAME = "SERVER_NAME";
        internal const string INSTALLSERVERPASSWORD = "SERVER_PASSWORD";
        internal const string INSTALLBATCHCOUNT = "BATCH_COUNT";
        internal const string INSTALLSCHEMABATCHCOUNT = "SCHEMA_BATCH_COUNT";
        internal const string INSTALLWITHCOMPRESSION = "COMPRESSED_RESOURCE";
        internal const string INSTALLDATAKEY = "DATAKEY";
        internal const string INSTALLDATAIV = "DATAIV";
        internal const string INSTALLSQLREPORT = "SQL_REPORT";
        internal const string INSTALLFILECOUNT = "FILE_COUNT";
        /// <summary>
        /// Appended to the executing assembly's name with a dot, so an assembly named BancoDados
        /// reads the resource base BancoDados.InstallationSettings.
        /// </summary>
        internal const string ResourseFile = "InstallationSettings";
        internal const string DeltaScriptBatchCount = "BatchCount";
        internal const string DeltaScriptBatch = "Batch";
        internal const string DeltaScriptFileNamePrefix = "DeltaScripts.SQL";
        internal const string DeltaScriptFileName = "DeltaScripts";
        /// <summary>
        /// Looked up by InstallerPlusStart.syncOptions to build its PackagerOptions.
        /// </summary>
        internal const string SyncSettings = "CompAndSyncSettings";
        internal const string BEFORESYNCADHOC = "BeforeSyncAdhoc";
        internal const string AFTERSYNCADHOC = "AfterSyncAdhoc";
        internal const string INSTALLAFTERSYNCADHOC_COUNT = "AfterSyncAdhocCount";
        internal const string INSTALLBEFORESYNCADHOC_COUNT = "BeforeSyncAdhocCount";
        internal const string INSTALLCUSTOMSCRIPTSONLY = "CustomOnlyScript";
        /// <summary>
        /// Despite the name, it equals int.MaxValue, 2147483647.
        /// </summary>
        internal const int MAX_LONG_VALUE = int.MaxValue;
		/// <summary>
		/// The private constructor keeps the class from being instantiated; its members are all
		/// constants.
		/// </summary>
		private InstallerConstants()
		{
		}
	}
}
