/*
 * Holds packager options: a set of boolean switches, a list of table names, an installer version
 * string and a backup path, each starting from the default in its field initializer. The
 * parameterless constructor keeps those defaults. The string constructor parses an XML document,
 * overwrites every boolean field from a child element of PackagerOptionSettings, appends any
 * listed static-data table names and reads an optional installer version. After construction each
 * value is an ordinary read/write property, so callers can change options before using them. Any
 * failure while parsing surfaces as a single InstallerException.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using System.Collections.Generic;

namespace BancoDados
{
    #region Classes de Configuração do Banco de Dados

    /// <summary>
    /// Controle de cada opção de configuração do DBGhost
    /// </summary>
    internal class PackagerOptions
    {
        #region Atributos

        /// <summary>
        /// Defaults used when the parameterless constructor is chosen; the XML constructor replaces
        /// every one of these booleans, so an initializer only matters for instances built without
        /// XML.
        /// </summary>
        private bool _MissingObjects = true;
        private bool _DifferencesWithObjects = true;
        private bool _ExtraObjects = true;
        private bool _Permissions = true;
        /// <summary>
        /// The defaults mix true and false: most Check* switches start false, while the
        /// aggregate-function, key, certificate, catalog, partition and synonym switches start
        /// true.
        /// </summary>
        private bool _DuplicatedObjects = false;
        private bool _CollationDifferences = true;
        private bool _ColumnOrdinal = false;
        private bool _ExtendedProperties = true;
        private bool _DisableForeignKeys = false;
        private bool _FireTrigger = false;
        private bool _AppRoleRequirePassword = true;
        private bool _ContinueOnBuildBreak = false;
        private bool _EnableBeforeAfterScripts = false;
        private bool _CheckDefaults = false;
        private bool _CheckRules = false;
        private bool _CheckLogins = false;
        private bool _CheckStoredProcs = false;
        private bool _CheckTables = false;
        private bool _CheckTriggers = false;
        private bool _CheckUserDefinedDataTypes = false;
        private bool _CheckUserDefinedFunctions = false;
        private bool _CheckUsersAndRoles = false;
        private bool _CheckViews = false;
        private bool _checkXMLSchemaCollections = false;
        private bool _checkSchemas = false;
        private bool _checkAssemblies = false;
        private bool _checkDDLTriggers = false;
        private bool _checkServiceBrokerMessageTypes = false;
        private bool _checkServiceBrokerContracts = false;
        private bool _checkServiceBrokerQueues = false;
        private bool _checkServiceBrokerServices = false;
        private bool _checkServiceBrokerRoutes = false;
        private bool _checkServiceBrokerRemoteServiceBindings = false;
        /// <summary>
        /// The fields from here to _Synonyms lack the Check prefix, but both their XML element
        /// names and their property names have it (for example, CheckAggregateFunctions), so search
        /// by the element name when tracing a value.
        /// </summary>
        private bool _AggregateFunctions = true;
        private bool _AsymmetricKeys = true;
        private bool _Certificates = true;
        private bool _FullTextCatalogs = true;
        private bool _PartitionFunctionsAndSchemes = true;
        private bool _SymmetricKeys = true;
        private bool _Synonyms = true;
        private bool _EncryptStoredProcedures = false;
        private bool _EncryptFunctions = false;
        private bool _EncryptViews = false;
        private bool _EncryptTriggers = false;
        /// <summary>
        /// Starts empty and is filled in place by the XML constructor, so table names from the
        /// document are appended rather than replacing the list object.
        /// </summary>
        private List<string> _StaticDataTablesForUpgrade = new List<string>();
        /// <summary>
        /// Stays string.Empty unless the XML holds an InstallerVersion element, which is the only
        /// optional element the constructor reads.
        /// </summary>
        private string _InstallerVersion = string.Empty;
        private bool _BackupTarget = true;
        /// <summary>
        /// No XML element feeds this path, so it stays empty until the BackupTargetPath property is
        /// set.
        /// </summary>
        private string _BackupTargetPath = string.Empty;
        /// <summary>
        /// Loaded from XML with the same rule as the other booleans, even though they are declared
        /// after the list and strings.
        /// </summary>
        private bool _DoNotDropColumns = false;
        private bool _DoNotDropTables = false;

        #endregion
        /// <summary>
        /// Leaves every field at its initializer value, with no XML involved.
        /// </summary>
        internal PackagerOptions() { }
        /// <summary>
        /// Expects a complete options document as a string, not a file path, because it is passed
        /// to LoadXml.
        /// </summary>
        internal PackagerOptions(string XMLIsntance)
        {
            // Malformed XML, a missing required element or any other exception in this block is
            // caught and rethrown as InstallerException with a fixed message and the innermost
            // exception from GetBaseException, so callers see one exception type for every load
            // failure.
            try
            {
                XmlDocument xmlSelections = new XmlDocument();
                // LoadXml parses the whole document before any field is touched; if parsing fails,
                // the exception is raised before any field is overwritten.
                xmlSelections.LoadXml(XMLIsntance);

                // Each boolean is true unless the element text, lowercased, equals "false". For
                // example, "False" or "FALSE" gives false, while "no", "0" or an empty element
                // gives true. The "//" path matches a PackagerOptionSettings element at any depth,
                // and SelectSingleNode takes the first match in document order.
                this._MissingObjects = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/MissingObjects").InnerText.ToLower() != bool.FalseString.ToLower());
                // Every boolean element read in this way is required: if it is absent,
                // SelectSingleNode returns null and reading InnerText throws, which the catch
                // turns into InstallerException.
                this._DifferencesWithObjects = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/DifferencesWithObjects").InnerText.ToLower() != bool.FalseString.ToLower());
                this._ExtraObjects = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/ExtraObjects").InnerText.ToLower() != bool.FalseString.ToLower());
                this._Permissions = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/Permissions").InnerText.ToLower() != bool.FalseString.ToLower());
                this._DuplicatedObjects = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/DuplicatedObjects").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CollationDifferences = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CollationDifferences").InnerText.ToLower() != bool.FalseString.ToLower());
                this._ColumnOrdinal = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/ColumnOrdinal").InnerText.ToLower() != bool.FalseString.ToLower());
                this._ExtendedProperties = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/ExtendedProperties").InnerText.ToLower() != bool.FalseString.ToLower());
                this._DisableForeignKeys = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/DisableForeignKeys").InnerText.ToLower() != bool.FalseString.ToLower());
                this._FireTrigger = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/FireTrigger").InnerText.ToLower() != bool.FalseString.ToLower());
                this._AppRoleRequirePassword = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/AppRoleRequirePassword").InnerText.ToLower() != bool.FalseString.ToLower());
                this._ContinueOnBuildBreak = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/ContinueOnBuildBreak").InnerText.ToLower() != bool.FalseString.ToLower());
                this._EnableBeforeAfterScripts = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/EnableBeforeAfterScripts").InnerText.ToLower() != bool.FalseString.ToLower());
                // The Check* elements follow the same rule, so a document that leaves one empty
                // turns that check on even though its field default is false.
                this._CheckDefaults = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckDefaults").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CheckRules = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckRules").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CheckLogins = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckLogins").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CheckStoredProcs = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckStoredProcs").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CheckTables = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckTables").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CheckTriggers = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckTriggers").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CheckUserDefinedDataTypes = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckUserDefinedDataTypes").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CheckUserDefinedFunctions = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckUserDefinedFunctions").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CheckUsersAndRoles = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckUsersAndRoles").InnerText.ToLower() != bool.FalseString.ToLower());
                this._CheckViews = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckViews").InnerText.ToLower() != bool.FalseString.ToLower());
                // These two elements are read in the middle of the list; the order of these
                // assignments does not matter because each line sets only its own field.
                this._DoNotDropColumns = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/DoNotDropColumns").InnerText.ToLower() != bool.FalseString.ToLower());
                this._DoNotDropTables = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/DoNotDropTables").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkXMLSchemaCollections = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckXMLSchemaCollections").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkSchemas = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckSchemas").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkAssemblies = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckAssemblies").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkDDLTriggers = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckDDLTriggers").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkServiceBrokerMessageTypes = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckServiceBrokerMessageTypes").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkServiceBrokerContracts = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckServiceBrokerContracts").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkServiceBrokerQueues = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckServiceBrokerQueues").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkServiceBrokerRoutes = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckServiceBrokerRoutes").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkServiceBrokerServices = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckServiceBrokerServices").InnerText.ToLower() != bool.FalseString.ToLower());
                this._checkServiceBrokerRemoteServiceBindings = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckServiceBrokerRemoteServiceBindings").InnerText.ToLower() != bool.FalseString.ToLower());
                // The element names here carry the Check prefix while the fields do not; renaming
                // either side breaks the mapping without any compile error.
                this._AggregateFunctions = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckAggregateFunctions").InnerText.ToLower() != bool.FalseString.ToLower());
                this._AsymmetricKeys= (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckAsymmetricKeys").InnerText.ToLower() != bool.FalseString.ToLower());
                this._Certificates= (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckCertificates").InnerText.ToLower() != bool.FalseString.ToLower());
                this._FullTextCatalogs= (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckFullTextCatalogs").InnerText.ToLower() != bool.FalseString.ToLower());
                this._PartitionFunctionsAndSchemes= (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckPartitionFunctionsAndSchemes").InnerText.ToLower() != bool.FalseString.ToLower());
                this._SymmetricKeys= (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckSymmetricKeys").InnerText.ToLower() != bool.FalseString.ToLower());
                this._Synonyms= (xmlSelections.SelectSingleNode("//PackagerOptionSettings/CheckSynonyms").InnerText.ToLower() != bool.FalseString.ToLower());
                // The four Encrypt elements default to false in the fields, but once a document is
                // loaded they follow only the element text.
                this._EncryptStoredProcedures = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/EncryptStoredProcedures").InnerText.ToLower() != bool.FalseString.ToLower());
                this._EncryptFunctions = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/EncryptFunctions").InnerText.ToLower() != bool.FalseString.ToLower());
                this._EncryptViews = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/EncryptViews").InnerText.ToLower() != bool.FalseString.ToLower());
                this._EncryptTriggers = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/EncryptTriggers").InnerText.ToLower() != bool.FalseString.ToLower());
                // BackupTarget is the last boolean loaded; the matching BackupTargetPath is never
                // read from the document.
                this._BackupTarget = (xmlSelections.SelectSingleNode("//PackagerOptionSettings/BackupTarget").InnerText.ToLower() != bool.FalseString.ToLower());
                // Collects the text of every TableName child under StaticDataTablesForUpgrade.
                // With no such elements the node list is empty and the list stays empty; duplicate
                // names are kept in document order.
                AddValueToArrayFromNodeList(xmlSelections.SelectNodes("//PackagerOptionSettings/StaticDataTablesForUpgrade/TableName"), this._StaticDataTablesForUpgrade);
                // Only InstallerVersion is checked for null first, so leaving it out is allowed
                // and keeps the empty-string default instead of failing the load.
                if (xmlSelections.SelectSingleNode("//PackagerOptionSettings/InstallerVersion") != null)
                {
                    // Repeats the same XPath query rather than reusing the result of the check;
                    // the text is taken as-is, with no trimming or lowercasing.
                    this._InstallerVersion = xmlSelections.SelectSingleNode("//PackagerOptionSettings/InstallerVersion").InnerText;
                }
            }
            catch (Exception e) { throw new InstallerException("Error loading the Selections file", e.GetBaseException()); }
        }
        /// <summary>
        /// Like the other boolean properties, this only reads or writes its backing field, with no
        /// validation or change notification.
        /// </summary>
        internal bool MissingObjects
        {
            get { return _MissingObjects; }
            set { _MissingObjects = value; }
        }

        /// <summary>
        /// Reads or writes _DifferencesWithObjects directly; setting it after an XML load overrides
        /// the value taken from the document.
        /// </summary>
        internal bool DifferencesWithObjects
        {
            get { return _DifferencesWithObjects; }
            set { _DifferencesWithObjects = value; }
        }

        internal bool ExtraObjects
        {
            get { return _ExtraObjects; }
            set { _ExtraObjects = value; }
        }

        internal bool Permissions
        {
            get { return _Permissions; }
            set { _Permissions = value; }
        }

        internal bool DuplicatedObjects
        {
            get { return _DuplicatedObjects; }
            set { _DuplicatedObjects = value; }
        }

        internal bool CollationDifferences
        {
            get { return _CollationDifferences; }
            set { _CollationDifferences = value; }
        }

        internal bool ColumnOrdinal
        {
            get { return _ColumnOrdinal; }
            set { _ColumnOrdinal = value; }
        }

        internal bool ExtendedProperties
        {
            get { return _ExtendedProperties; }
            set { _ExtendedProperties = value; }
        }

        internal bool DisableForeignKeys
        {
            get { return _DisableForeignKeys; }
            set { _DisableForeignKeys = value; }
        }

        internal bool FireTrigger
        {
            get { return _FireTrigger; }
            set { _FireTrigger = value; }
        }

        internal bool AppRoleRequirePassword
        {
            get { return _AppRoleRequirePassword; }
            set { _AppRoleRequirePassword = value; }
        }

        /// <summary>
        /// Declared internal like the switches above, while the properties from CheckDefaults
        /// onward are public; since the class itself is internal, neither group can be reached from
        /// outside the assembly by normal code.
        /// </summary>
        internal bool ContinueOnBuildBreak
        {
            get { return _ContinueOnBuildBreak; }
            set { _ContinueOnBuildBreak = value; }
        }

        internal bool EnableBeforeAfterScripts
        {
            get { return _EnableBeforeAfterScripts; }
            set { _EnableBeforeAfterScripts = value; }
        }

        /// <summary>
        /// Defaults to false, but after an XML load it is true for any element text other than
        /// "false".
        /// </summary>
        public bool CheckDefaults
        {
            get { return _CheckDefaults; }
            set { _CheckDefaults = value; }
        }

        public bool CheckRules
        {
            get { return _CheckRules; }
            set { _CheckRules = value; }
        }

        public bool CheckLogins
        {
            get { return _CheckLogins; }
            set { _CheckLogins = value; }
        }

        public bool CheckStoredProcs
        {
            get { return _CheckStoredProcs; }
            set { _CheckStoredProcs = value; }
        }

        public bool CheckTables
        {
            get { return _CheckTables; }
            set { _CheckTables = value; }
        }

        public bool CheckTriggers
        {
            get { return _CheckTriggers; }
            set { _CheckTriggers = value; }
        }

        public bool CheckUserDefinedDataTypes
        {
            get { return _CheckUserDefinedDataTypes; }
            set { _CheckUserDefinedDataTypes = value; }
        }

        public bool CheckUserDefinedFunctions
        {
            get { return _CheckUserDefinedFunctions; }
            set { _CheckUserDefinedFunctions = value; }
        }

        public bool CheckUsersAndRoles
        {
            get { return _CheckUsersAndRoles; }
            set { _CheckUsersAndRoles = value; }
        }

        public bool CheckViews
        {
            get { return _CheckViews; }
            set { _CheckViews = value; }
        }

        /// <summary>
        /// Backed by _checkXMLSchemaCollections, whose XML element is CheckXMLSchemaCollections;
        /// the Service Broker properties below follow the same lowercase-field pattern.
        /// </summary>
        public bool CheckXMLSchemaCollections
        {
            get { return _checkXMLSchemaCollections; }
            set { _checkXMLSchemaCollections = value; }
        }

        public bool CheckSchemas
        {
            get { return _checkSchemas; }
            set { _checkSchemas = value; }
        }

        public bool CheckAssemblies
        {
            get { return _checkAssemblies; }
            set { _checkAssemblies = value; }
        }

        public bool CheckDDLTriggers
        {
            get { return _checkDDLTriggers; }
            set { _checkDDLTriggers = value; }
        }

        public bool CheckServiceBrokerMessageTypes
        {
            get { return _checkServiceBrokerMessageTypes; }
            set { _checkServiceBrokerMessageTypes = value; }
        }

        public bool CheckServiceBrokerContracts
        {
            get { return _checkServiceBrokerContracts; }
            set { _checkServiceBrokerContracts = value; }
        }

        public bool CheckServiceBrokerQueues
        {
            get { return _checkServiceBrokerQueues; }
            set { _checkServiceBrokerQueues = value; }
        }

        public bool CheckServiceBrokerServices
        {
            get { return _checkServiceBrokerServices; }
            set { _checkServiceBrokerServices = value; }
        }

        public bool CheckServiceBrokerRoutes
        {
            get { return _checkServiceBrokerRoutes; }
            set { _checkServiceBrokerRoutes = value; }
        }

        public bool CheckServiceBrokerRemoteServiceBindings
        {
            get { return _checkServiceBrokerRemoteServiceBindings; }
            set { _checkServiceBrokerRemoteServiceBindings = value; }
        }

        /// <summary>
        /// Backed by _AggregateFunctions, loaded from the CheckAggregateFunctions element, and true
        /// by default.
        /// </summary>
        public bool CheckAggregateFunctions
        {
            get { return _AggregateFunctions; }
            set { _AggregateFunctions = value; }
        }

        public bool CheckAsymmetricKeys
        {
            get { return _AsymmetricKeys; }
            set { _AsymmetricKeys = value; }
        }

        public bool CheckCertificates
        {
            get { return _Certificates; }
            set { _Certificates = value; }
        }

        public bool CheckFullTextCatalogs
        {
            get { return _FullTextCatalogs; }
            set { _FullTextCatalogs = value; }
        }

        public bool CheckPartitionFunctionsAndSchemes
        {
            get { return _PartitionFunctionsAndSchemes; }
            set { _PartitionFunctionsAndSchemes = value; }
        }

        public bool CheckSymmetricKeys
        {
            get { return _SymmetricKeys; }
            set { _SymmetricKeys = value; }
        }

        /// <summary>
        /// Backed by _Synonyms, loaded from the CheckSynonyms element, and true by default.
        /// </summary>
        public bool CheckSynonyms
        {
            get { return _Synonyms; }
            set { _Synonyms = value; }
        }

        /// <summary>
        /// The encrypt switches default to false and are loaded from elements whose names match
        /// these property names exactly.
        /// </summary>
        public bool EncryptStoredProcedures
        {
            get { return _EncryptStoredProcedures; }
            set { _EncryptStoredProcedures = value; }
        }

        public bool EncryptFunctions
        {
            get { return _EncryptFunctions; }
            set { _EncryptFunctions = value; }
        }

        public bool EncryptViews
        {
            get { return _EncryptViews; }
            set { _EncryptViews = value; }
        }

        public bool EncryptTriggers
        {
            get { return _EncryptTriggers; }
            set { _EncryptTriggers = value; }
        }

        /// <summary>
        /// The getter returns the live list, so a caller that adds or removes names changes this
        /// options object. The setter replaces the reference, and null is stored as given.
        /// </summary>
        public List<string> StaticDataTablesForUpgrade
        {
            get { return _StaticDataTablesForUpgrade; }
            set { _StaticDataTablesForUpgrade = value; }
        }

        /// <summary>
        /// Empty unless the XML supplied a version or a caller set one; it is stored and returned
        /// as plain text, with no parsing.
        /// </summary>
        public string InstallerVersion
        {
            get { return _InstallerVersion; }
            set { _InstallerVersion = value; }
        }

        /// <summary>
        /// True by default and loaded from the BackupTarget element; the path used with it is held
        /// separately in BackupTargetPath.
        /// </summary>
        public bool BackupTarget
        {
            get { return _BackupTarget; }
            set { _BackupTarget = value; }
        }

        /// <summary>
        /// Only this setter gives the path a value; neither constructor fills it, so it stays empty
        /// unless a caller assigns it.
        /// </summary>
        public string BackupTargetPath
        {
            get { return _BackupTargetPath; }
            set { _BackupTargetPath = value; }
        }
        /// <summary>
        /// False by default and loaded from the DoNotDropColumns element with the same "anything
        /// but false" rule.
        /// </summary>
        public bool DoNotDropColumns
        {
            get { return _DoNotDropColumns; }
            set { _DoNotDropColumns = value; }
        }

        /// <summary>
        /// False by default and loaded from the DoNotDropTables element with the same rule as
        /// DoNotDropColumns.
        /// </summary>
        public bool DoNotDropTables
        {
            get { return _DoNotDropTables; }
            set { _DoNotDropTables = value; }
        }
        /// <summary>
        /// This is dedicated towards adding a series of static tables to a list (i.e. place an array into the List).
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="targetArray"></param>
        private static void AddValueToArrayFromNodeList(XmlNodeList nodes, ICollection<string> targetArray)
        {
            // Adds the nodes in the order the node list gives them. An empty list adds nothing,
            // and existing entries in the target are kept because nothing is cleared first.
            foreach (XmlNode node in nodes)
            {
                // Uses InnerText, so an element with nested children contributes their text joined
                // together. The value is added untrimmed, so spacing around a table name in the
                // XML ends up in the list.
                targetArray.Add(node.InnerText);
            }
        }
    }

    #endregion
}
