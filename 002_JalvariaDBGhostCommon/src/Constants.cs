using System.Collections.Generic;

namespace Jalvaria.DBGhost.Common
{
    /// <summary>
    /// Enumerates the SQL server version
    /// </summary>
    //User wanted to be able to deploy to SQL2000 this restricts features in the database generated to SQL2000 compatible T-SQL
    public enum SQLVersion
    {
        /// <summary>
        /// Tells DBGhost to generate SQL2000 compatible T-SQL
        /// </summary>
        SQL2000 = 0,
        /// <summary>
        /// Enables the generation of SQL2005 compatible T-SQL
        /// </summary>
        SQL2005 = 1,
        /// <summary>
        /// Enables the generation of SQL2008 compatible T-SQL
        /// </summary>
        SQL2008 = 2,
        /// <summary>
        /// Enables the generation of SQL2012 compatible T-SQL
        /// </summary>
        SQL2012 = 3,
        /// <summary>
        /// Enables the generation of SQL2014 compatible T-SQL
        /// </summary>
        SQL2014 = 4,
        /// <summary>
        /// Enables the generation of SQL2016 compatible T-SQL
        /// </summary>
        SQL2016 = 5
    }

    /// <summary>
    /// Brings types along together
    /// </summary>
    public enum ScriptingObjectType
    {
        // 0x00
        /// <summary>
        /// No ObjectType
        /// </summary>
        None = 0,

        // 0x01
        /// <summary>
        /// SQL Server Login
        /// </summary>
        Logins = 1,
        /// <summary>
        /// SQL Server Role
        /// </summary>
        Roles = 2,
        /// <summary>
        /// SQL Server User
        /// </summary>
        Users = 3,
        /// <summary>
        /// User defined datatype
        /// </summary>
        UserDefinedDatatypes = 4,
        /// <summary>
        /// Default
        /// </summary>
        Defaults = 5,
        /// <summary>
        /// Rule
        /// </summary>
        Rules = 6,
        /// <summary>
        /// Table
        /// </summary>
        Tables = 7,
        /// <summary>
        /// View
        /// </summary>
        Views = 8,
        /// <summary>
        /// Trigger
        /// </summary>
        Triggers = 9,
        /// <summary>
        /// User defined function
        /// </summary>
        UserDefinedFunctions = 10,
        /// <summary>
        /// Stored procedure
        /// </summary>
        StoredProcedures = 11,
        /// <summary>
        /// Full text catalog
        /// </summary>
        FullTextCatalogs = 12,
        /// <summary>
        /// Application Roles
        /// </summary>
        ApplicationRoles = 13,
        /// <summary>
        /// Constraints
        /// </summary>
        Constraint = 14,

        // 0x64
        //Schemas, Partitions, Assemblies & Sysnonyms
        /// <summary>
        /// Schemas
        /// </summary>
        Schemas = 100,
        /// <summary>
        /// Partition Schemes
        /// </summary>
        PartitionSchemes = 101,
        /// <summary>
        /// Partition Functions
        /// </summary>
        PartitionFunctions = 102,
        /// <summary>
        /// Assemblies (SQLClr only)
        /// </summary>
        Assemblies = 103,
        /// <summary>
        /// Synonyms
        /// </summary>
        Synonyms = 104,
        /// <summary>
        /// XML Schema Collections
        /// </summary>
        XMLSchemaCollections = 105,

        /// <summary>
        /// DDL Triggers
        /// </summary>
        DDLTriggers = 106,

        /// <summary>
        /// Service Broker User Defined Types (Message Types)
        /// </summary>
        UserDefinedTypes = 107,

        /// <summary>
        /// Aggregate Functions
        /// </summary>
        AggregateFunctions = 108,

        // 0xc8
        //Service Broker
        /// <summary>
        /// Service Broker Services
        /// </summary>
        Services = 200,
        /// <summary>
        /// Service Broker Message Types
        /// </summary>
        MessageTypes = 201,
        /// <summary>
        /// Service Broker Contracts
        /// </summary>
        Contracts = 202,
        /// <summary>
        /// Service Broker Queues
        /// </summary>
        Queues = 203,
        /// <summary>
        /// Service Broker Routes
        /// </summary>
        Routes = 204,
        /// <summary>
        /// Service Broker Remote Service Links
        /// </summary>
        RemoteServiceBindings = 205,

        /// <summary>
        /// Drop-and-create database script. This value continues the numbering of the 200 (0xc8)
        /// Service Broker range, but it is not a Service Broker object. Every member of this enum
        /// has an explicit value, so the numbers stay fixed even if members are reordered or new
        /// ones are inserted. Renumbering this member would change what any stored or compared
        /// integer for it means. New Service Broker kinds therefore need a value other than 206.
        /// </summary>
        DropCreateDatabaseScript = 206,

        // 0x12D
        /// <summary>
        /// Sequences
        /// </summary>
        Sequences = 301,


        // 0x3E8
        // hardcoded to the starnt of 1000
        /// <summary>
        /// Static data blob
        /// </summary>
        StaticData = 1000,
        /// <summary>
        /// Static data blob row by row 
        /// </summary>
        StaticDataRowByRow = 1001,

        // 0x7D0
        /// <summary>
        /// Project File
        /// </summary>
        DatabaseProjectFile = 2000,

        /// <summary>
        /// Deleting old directories
        /// </summary>
        DeletingDirectory = 3000,

        // Kinds that are no scriptable object: progress of a whole run, and types a project file has no folder for
        All = 4000, Instance = 4001, Server = 4002, Unknown = 4003, Back_UpDevice = 4004, Task_UserGenerated = 4005,
        /// <summary>
        /// User defined table type
        /// </summary>
        UserDefinedTableType = 109,

        // Other names the callers use for the same object types (VB ignores case, so one spelling each)
        Login = Logins,
        Role = Roles, DatabaseRole = Roles, DATABASE_ROLE = Roles,
        User = Users, DATABASE_USER = Users,
        UserDefinedDatatype = UserDefinedDatatypes, USER_DEFINED_DATATYPE = UserDefinedDatatypes, DataType = UserDefinedDatatypes, UserDefinedAliasDataTypes = UserDefinedDatatypes,
        UserDefinedDatatypeCLR = UserDefinedTypes, USER_DEFINED_DATATYPE_CLR = UserDefinedTypes, CLRDataType = UserDefinedTypes,
        Default = Defaults, db_Default = Defaults,
        Rule = Rules, db_Rule = Rules,
        TABLE = Tables, db_Table = Tables,
        VIEW = Views, db_View = Views,
        TRIGGER = Triggers, db_Trigger = Triggers,
        Function = UserDefinedFunctions, USERDEFINED_FUNCTION = UserDefinedFunctions, db_UserDefinedFunction = UserDefinedFunctions,
        StoredProcedure = StoredProcedures, STORED_PROCEDURE = StoredProcedures, db_StoredProcedure = StoredProcedures,
        FullTextCatalog = FullTextCatalogs, FULL_TEXT_CATALOG = FullTextCatalogs, db_FullTextCatalog = FullTextCatalogs,
        ApplicationRole = ApplicationRoles, APPLICATION_ROLE = ApplicationRoles,
        Schema = Schemas, db_Schema = Schemas,
        PartitionScheme = PartitionSchemes, PARTITION_SCHEME = PartitionSchemes, db_PartitionSchema = PartitionSchemes,
        PartitionFunction = PartitionFunctions, PARTITION_FUNCTION = PartitionFunctions, db_PartitionFunction = PartitionFunctions,
        Assembly = Assemblies, db_Assembly = Assemblies,
        Synonym = Synonyms, Synoyms = Synonyms, db_Synonym = Synonyms,
        XMLSchemaCollection = XMLSchemaCollections, XML_SCHEMA_COLLECTION = XMLSchemaCollections, db_XMLSchemaCollection = XMLSchemaCollections,
        DDLTrigger = DDLTriggers, DDL_TRIGGER = DDLTriggers, DatabaseTrigger = DDLTriggers, db_DDLTrigger = DDLTriggers,
        Aggregate = AggregateFunctions, AggregateFunction = AggregateFunctions, AGGREGATED_FUNCTION = AggregateFunctions, db_AggregateFunction = AggregateFunctions,
        ServiceBrokerService = Services, SERVICE_BROKER_SERVICE = Services, db_ServiceBrokerService = Services,
        ServiceBrokerMessageType = MessageTypes, SERVICE_BROKER_MESSAGE_TYPE = MessageTypes, db_ServiceBrokerMessageType = MessageTypes,
        ServiceBrokerContract = Contracts, SERVICE_BROKER_CONTRACT = Contracts, db_ServiceBrokerContract = Contracts,
        Queue = Queues, ServiceBrokerQueue = Queues, SERVICE_BROKER_QUEUE = Queues, db_ServiceBrokerQueue = Queues,
        ServiceBrokerRoute = Routes, SERVICE_BROKER_ROUTE = Routes, db_ServiceBrokerRoute = Routes,
        ServiceBrokerBinding = RemoteServiceBindings, ServiceBrokerRemoteServiceBinding = RemoteServiceBindings, REMOTE_SERVICE_BINDING = RemoteServiceBindings, db_ServiceBrokerRemoteSrvBinding = RemoteServiceBindings,
        SequenceObject = Sequences, SEQUENCE = Sequences, db_SequenceObject = Sequences
    }

    /// <summary>
    /// Scripting progress handler
    /// </summary>
    /// <param name="ObjectType"> Which object</param>
    /// <param name="Status">Status type</param>
    /// <param name="FilePathName">Which file</param>
    /// <param name="CurrentCount">Current no of completed</param>
    /// <param name="TotalCount">Total Count</param>
    /// <param name="Message">Status message</param>
    /// <param name="IsFile">Pass thru param</param>
    public delegate void ScriptingProgress(ScriptingObjectType ObjectType, ScriptingStatus Status, string FilePathName, int CurrentCount, int TotalCount, string Message, bool IsFile);

    /// <summary>
    /// SCripting status
    /// </summary>
    public enum ScriptingStatus
    {
        /// <summary>
        /// Executing
        /// </summary>
        Executing = 1,
        /// <summary>
        /// Failed
        /// </summary>
        Failed,
        /// <summary>
        /// Succeeded
        /// </summary>
        Succeeded,
        /// <summary>
        /// Needs attention
        /// </summary>
        Attention,

        // Other names the callers use for the same statuses
        Info = Executing, Error_ = Failed, Success = Succeeded, WARNING = Attention
    }

    /// <summary>
    /// Options for ordering the table select statements for static
    /// </summary>
    public enum DataScriptColumnOrderBy
    {
        /// <summary>
        /// No order
        /// </summary>
        NoOrder = 0,
        /// <summary>
        /// Use the database details for the ordinal position
        /// </summary>
        OrdinalPosition = 1,
        /// <summary>
        /// Column name
        /// </summary>
        Name = 2
    }

    /// <summary>
    /// An Abstract type representing a sql project. Used for the build engines. 
    /// </summary>
    /// <see cref="ProjectFromDirectory"/>
    /// <seealso cref="ProjectFromProjectFile"/>
    public interface IScriptDirectorys
    {
        /// <summary>
        /// Before build script list
        /// </summary>
        List<string> BeforeBuildScript { get; set; }
        /// <summary>
        /// After build script
        /// </summary>
        List<string> AfterBuildScript { get; set; }
        /// <summary>
        /// Before sync script list
        /// </summary>
        List<string> BeforeSyncScript { get; set; }
        /// <summary>
        /// After sync script list
        /// </summary>
        List<string> AfterSyncScript { get; set; }
        /// <summary>
        /// Assembly list
        /// </summary>
        List<string> Assemblies { get; set; }
        /// <summary>
        /// DDL triggers
        /// </summary>
        List<string> DDLTriggers { get; set; }
        /// <summary>
        /// Default list
        /// </summary>
        List<string> Defaults { get; set; }
        /// <summary>
        /// Logins list
        /// </summary>
        List<string> Logins { get; set; }
        /// <summary>
        /// Root directory path
        /// </summary>
        string RootDirectory { get; set; }
        /// <summary>
        /// Rules list
        /// </summary>
        List<string> Rules { get; set; }
        /// <summary>
        /// Schemas list
        /// </summary>
        List<string> Schemas { get; set; }
        /// <summary>
        /// Service broker contrats
        /// </summary>
        List<string> ServiceBrokerContracts { get; set; }
        /// <summary>
        /// Service broker message type
        /// </summary>
        List<string> ServiceBrokerMessageTypes { get; set; }
        /// <summary>
        /// Service broker queues
        /// </summary>
        List<string> ServiceBrokerQueues { get; set; }
        /// <summary>
        /// Service broiker remote bingings
        /// </summary>
        List<string> ServiceBrokerRemoteServiceBindings { get; set; }
        /// <summary>
        /// service broker route
        /// </summary>
        List<string> ServiceBrokerRoutes { get; set; }
        /// <summary>
        /// service broker servie
        /// </summary>
        List<string> ServiceBrokerServices { get; set; }
        /// <summary>
        /// static data
        /// </summary>
        List<string> StaticData { get; set; }
        /// <summary>
        /// stored procedures
        /// </summary>
        List<string> StoredProcedures { get; set; }
        /// <summary>
        /// Tables
        /// </summary>
        List<string> Tables { get; set; }
        /// <summary>
        /// Capture a string XML representation of the project
        /// </summary>
        /// <param name="InstanceName">Name of sample instance</param>
        /// <returns>A valid DBGhost .dbp XML string</returns>
        string ToStringXML(string InstanceName);
        /// <summary>
        /// Persist the project to disk
        /// </summary>
        /// <param name="InstanceName">Name of sample inatance</param>
        /// <param name="xmlWriter">xmlwriter set up</param>
        void ToStringXML(string InstanceName, System.Xml.XmlTextWriter xmlWriter);
        /// <summary>
        /// Tiggers
        /// </summary>
        List<string> Triggers { get; set; }
        /// <summary>
        /// user defined datatypes
        /// </summary>
        List<string> UDDT { get; set; }
        /// <summary>
        /// UDF
        /// </summary>
        List<string> UDFs { get; set; }
        /// <summary>
        /// Users and roles
        /// </summary>
        List<string> UsersAndRoles { get; set; }
        /// <summary>
        /// Views
        /// </summary>
        List<string> Views { get; set; }
        /// <summary>
        /// XMLSchemaCollections
        /// </summary>
        List<string> XMLSchemaCollections { get; set; }

        /// <summary>
        /// Aggregate Functions
        /// </summary>
        List<string> AggregateFunctions { get; set; }

        /// <summary>
        /// Asymmetric keys
        /// </summary>
        List<string> AsymmetricKeys { get; set; }

        /// <summary>
        /// Certificates
        /// </summary>
        List<string> Certificates { get; set; }

        /// <summary>
        /// Full text catalogs
        /// </summary>
        List<string> FullTextCatalogs { get; set; }

        /// <summary>
        /// Partition functions/schemes
        /// </summary>
        List<string> PartitionFunctionsAndSchemes { get; set; }

        /// <summary>
        /// Symmetric keys
        /// </summary>
        List<string> SymmetricKeys { get; set; }

        /// <summary>
        /// Synonyms
        /// </summary>
        List<string> Synonyms { get; set; }

        /// <summary>
        /// Seqeunces
        /// </summary>
        List<string> Sequences { get; set; }

        /// <summary>
        /// Determine whether a given project is valid
        /// </summary>
        /// <returns>True if file</returns>
        bool Validate();
    }

    /// <summary>
    /// Constants
    /// </summary>
    public static class Constants
    {
        #region Project Constants
        /// <summary>
        /// Database Project
        /// </summary>
        public const string Logins = "Logins";
        /// <summary>
        /// Project
        /// </summary>
        public const string Defaults = "Defaults";
        /// <summary>
        /// Project
        /// </summary>
        public const string Rules = "Rules";
        /// <summary>
        /// Proejct
        /// </summary>
        public const string StoredProcedures = "StoredProcedures";
        /// <summary>
        /// Project
        /// </summary>
        public const string Tables = "Tables";
        /// <summary>
        /// Project
        /// </summary>
        public const string Triggers = "Triggers";
        /// <summary>
        /// Project
        /// </summary>
        public const string UDDT = "UDDT";
        /// <summary>
        /// Project
        /// </summary>
        public const string UDFs = "UDFs";
        /// <summary>
        /// Project
        /// </summary>
        public const string UsersAndRoles = "UsersAndRoles";
        /// <summary>
        /// Project
        /// </summary>
        public const string Views = "Views";
        /// <summary>
        /// Project
        /// </summary>
        public const string StaticData = "StaticData";
        /// <summary>
        /// Project
        /// </summary>
        public const string BeforeBuildScript = "BeforeBuildScript";
        /// <summary>
        /// Project
        /// </summary>
        public const string AfterBuildScript = "AfterBuildScript";
        /// <summary>
        /// Project
        /// </summary>
        public const string BeforeSyncAdhoc = "BeforeSyncAdhoc";
        /// <summary>
        /// Project
        /// </summary>
        public const string AfterSyncAdhoc = "AfterSyncAdhoc";
        /// <summary>
        /// Project
        /// </summary>
        public const string XMLSchemaCollections = "XMLSchemaCollections";
        /// <summary>
        /// Project
        /// </summary>
        public const string Schemas = "Schemas";
        /// <summary>
        /// Project
        /// </summary>
        public const string Assemblies = "Assemblies";
        /// <summary>
        /// DDL Triggers
        /// </summary>
        public const string DDLTriggers = "DDLTriggers";

        #region Service Broker Constants

        /// <summary>
        /// SB message types
        /// </summary>
        public const string ServiceBrokerMessageTypes = "ServiceBrokerMessageTypes";
        /// <summary>
        /// SB contracts
        /// </summary>
        public const string ServiceBrokerContracts = "ServiceBrokerContracts";
        /// <summary>
        /// SB Queues
        /// </summary>
        public const string ServiceBrokerQueues = "ServiceBrokerQueues";
        /// <summary>
        /// SB Services
        /// </summary>
        public const string ServiceBrokerServices = "ServiceBrokerServices";
        /// <summary>
        /// SB Routes
        /// </summary>
        public const string ServiceBrokerRoutes = "ServiceBrokerRoutes";
        /// <summary>
        /// SB Remote service bindings
        /// </summary>
        public const string ServiceBrokerRemoteServiceBindings = "ServiceBrokerRemoteServiceBindings";

        #endregion

        /// <summary>
        /// Aggregate Functions
        /// </summary>
        public const string AggregateFunctions = "AggregateFunctions";

        /// <summary>
        /// Asymmetric Keys
        /// </summary>
        public const string AsymmetricKeys = "AsymmetricKeys";

        /// <summary>
        /// Certificates
        /// </summary>
        public const string Certificates = "Certificates";

        /// <summary>
        /// Full Text Catalogs
        /// </summary>
        public const string FullTextCatalogs = "FullTextCatalogs";

        /// <summary>
        /// partitions
        /// </summary>
        public const string PartitionFunctionsAndSchemes = "PartitionFunctionsAndSchemes";

        /// <summary>
        /// Symmetric Keys
        /// </summary>
        public const string SymmetricKeys = "SymmetricKeys";

        /// <summary>
        /// Synonyms
        /// </summary>
        public const string Synonyms = "Synonyms";

        /// <summary>
        /// Sequences
        /// </summary>
        public const string Sequences = "Sequences";
        #endregion
    }

    /// <summary>
    /// Enumerates connection stategies used during a build
    /// </summary>
    public enum ConnectionAuthenticationMode
    {
        /// <summary>
        /// Use windows authentication to connect to the target database
        /// </summary>
        Windows = 0,
        /// <summary>
        /// Use a seperate user and pass to connect to the target database
        /// </summary>
        SQLServer = 1
    }

    /// <summary>
    /// Database server type
    /// </summary>
    public enum ServerTypes
    {
        /// <summary>
        /// Unknown
        /// </summary>
        Unknown = 0,
        /// <summary>
        /// SQL Server 7.0
        /// </summary>
        SQLServer7 = 1,
        /// <summary>
        /// SQL Server 2000
        /// </summary>
        SQLServer2000,
        /// <summary>
        /// SQL Server 2005
        /// </summary>
        SQLServer2005,
        /// <summary>
        /// SQL Server 2008
        /// </summary>
        SQLServer2008,
        /// <summary>
        /// SQL Server 2012
        /// </summary>
        SQLServer2012
    }

    /// <summary>
    /// Structure to represent the proxy information from the windows LAN Settings. User passes these values 
    /// to hit a web URL successfully when a proxy is used and sql data type building via the applications 
    /// website is enabled.
    /// </summary>
    public struct WINHTTP_CURRENT_USER_IE_PROXY_CONFIG
    {
        //// Fields

        /// <summary>
        /// Stores if auto detect is on
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)]
        public bool AutoDetect;
        /// <summary>
        /// Stores the auto config url if set
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)]
        public string AutoConfigUrl;
        /// <summary>
        /// Stores the proxy string value
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)]
        public string Proxy;
        /// <summary>
        /// Stores the proxy byypass string value
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)]
        public string ProxyBypass;
    }
}
