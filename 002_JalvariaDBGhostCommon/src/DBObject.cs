using System.IO;

namespace Jalvaria.DBGhost.Common
{
    /// <summary>
    /// One database object chosen for scripting: its type, schema and name, the folder its script goes in
    /// and the file name of that script.
    /// </summary>
    public class DBObject
    {
        public DBObject(ScriptingObjectType type, string name) : this(type, string.Empty, name) { }

        public DBObject(ScriptingObjectType type, string schema, string name)
        {
            Type = type;
            Schema = schema ?? string.Empty;
            Name = name;
        }

        public ScriptingObjectType Type { get; private set; }
        public string Schema { get; private set; }
        public string Name { get; private set; }

        /// <summary>
        /// "[name]", or "[schema].[name]" when the object has a schema.
        /// </summary>
        public string FullyQualifiedNameWithDelimiters
        {
            get { return Schema.Length == 0 ? "[" + Name + "]" : "[" + Schema + "].[" + Name + "]"; }
        }

        /// <summary>
        /// "schema.name.sql" (or "name.sql"), with characters a file name cannot hold replaced by "_".
        /// </summary>
        public string Filename
        {
            get
            {
                string file = (Schema.Length == 0 ? Name : Schema + "." + Name) + ".sql";
                foreach (char c in Path.GetInvalidFileNameChars()) file = file.Replace(c, '_');
                return file;
            }
        }

        /// <summary>
        /// The folder that holds scripts of this type, both in the output of the scripter and in a
        /// database project file ("Begin Folder = ..."): the project folder names of Constants, and the
        /// type's own name for the types that have none.
        /// </summary>
        public string TypeAsTextForReading
        {
            get
            {
                switch (Type)
                {
                    case ScriptingObjectType.Logins: return Constants.Logins;
                    case ScriptingObjectType.Roles: return "Roles";
                    case ScriptingObjectType.Users: return "Users";
                    case ScriptingObjectType.ApplicationRoles: return "ApplicationRoles";
                    case ScriptingObjectType.UserDefinedDatatypes: return Constants.UDDT;
                    case ScriptingObjectType.UserDefinedTypes: return "UserDefinedTypes";
                    case ScriptingObjectType.Defaults: return Constants.Defaults;
                    case ScriptingObjectType.Rules: return Constants.Rules;
                    case ScriptingObjectType.Tables: return Constants.Tables;
                    case ScriptingObjectType.Views: return Constants.Views;
                    case ScriptingObjectType.Triggers: return Constants.Triggers;
                    case ScriptingObjectType.UserDefinedFunctions: return Constants.UDFs;
                    case ScriptingObjectType.StoredProcedures: return Constants.StoredProcedures;
                    case ScriptingObjectType.FullTextCatalogs: return Constants.FullTextCatalogs;
                    case ScriptingObjectType.Schemas: return Constants.Schemas;
                    case ScriptingObjectType.PartitionSchemes: return "PartitionSchemes";
                    case ScriptingObjectType.PartitionFunctions: return "PartitionFunctions";
                    case ScriptingObjectType.Assemblies: return Constants.Assemblies;
                    case ScriptingObjectType.Synonyms: return Constants.Synonyms;
                    case ScriptingObjectType.XMLSchemaCollections: return Constants.XMLSchemaCollections;
                    case ScriptingObjectType.DDLTriggers: return Constants.DDLTriggers;
                    case ScriptingObjectType.AggregateFunctions: return Constants.AggregateFunctions;
                    case ScriptingObjectType.Services: return Constants.ServiceBrokerServices;
                    case ScriptingObjectType.MessageTypes: return Constants.ServiceBrokerMessageTypes;
                    case ScriptingObjectType.Contracts: return Constants.ServiceBrokerContracts;
                    case ScriptingObjectType.Queues: return Constants.ServiceBrokerQueues;
                    case ScriptingObjectType.Routes: return Constants.ServiceBrokerRoutes;
                    case ScriptingObjectType.RemoteServiceBindings: return Constants.ServiceBrokerRemoteServiceBindings;
                    case ScriptingObjectType.Sequences: return Constants.Sequences;
                    case ScriptingObjectType.UserDefinedTableType: return "UserDefinedTableTypes";
                    default: return Type.ToString();
                }
            }
        }
    }
}
