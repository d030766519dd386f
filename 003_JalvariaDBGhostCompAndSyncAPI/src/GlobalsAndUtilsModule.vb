' Holds the process-wide state that the compare-and-sync code shares, plus the helpers it uses to
' log messages and tidy SQL text. The state is a set of module-level dictionaries, most of them
' keyed by object name and kept as source and target pairs, along with settings and output flags
' that any caller reads and writes directly. ClearDownObjectDictionaries empties most of the
' dictionaries so a new run starts from empty lookups. ReportMessage and ReportError prefix a
' timestamp, echo to the console or error writer when console output is on, and then append to the
' report file through ReoprtToLog. The remaining functions split bracketed or dotted names and
' machine\instance strings, strip GO separators and control characters, and rewrite control
' characters inside SQL string literals as char() concatenations.
Option Strict On
Option Explicit On 

Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common

''' <summary>
''' Module members are shared, so each field below exists once per process and every caller sees the
''' same instance; nothing here is reset except by explicit assignment or
''' ClearDownObjectDictionaries.
''' </summary>
Module GlobalsAndUtilsModule

    ''' <summary>
    ''' Members are numbered from 1, so a variable of this type left at its default value of 0
    ''' matches none of the named members.
    ''' </summary>
    Public Enum TableProperty
        TableHasUniqueCnst = 1
        TableHasPrimaryKey = 2
        TableHasIdentity = 3
        TableHasUniqueIndex = 4
    End Enum

    ''' <summary>
    ''' Opening and closing markers come in pairs, START before END, for the error and warning
    ''' kinds.
    ''' </summary>
    Public Const gERROR_START As String = "<ERROR>"
    Public Const gERROR_END As String = "</ERROR>"
    Public Const gWARNING_START As String = "<WARNING>"
    Public Const gWARNING_END As String = "</WARNING>"

    ''' <summary>
    ''' Gates only the console and StdErr echo in ReportMessage and ReportError. Report-file output
    ''' is controlled separately by g_oUserSettings.CreateRpt, so with the default False messages
    ''' still reach the log when reports are on.
    ''' </summary>
    Public g_ConsoleOutput As Boolean = False
    ''' <summary>
    ''' ClearDownObjectDictionaries leaves this dictionary untouched, so its entries persist across
    ''' that call.
    ''' </summary>
    Public g_oDicRetryChangingObjects As New Generic.Dictionary(Of String, CompAndSync.RetryRecord)
    ''' <summary>
    ''' Must be assigned before the first ReportMessage or ReportError call, because ReoprtToLog
    ''' dereferences it on every message.
    ''' </summary>
    Public g_oUserSettings As clsUserSettings
    Public g_oCompareDatabases As CompareDatabases
    Public g_bRecheckForMissingFKs As Boolean
    ''' <summary>
    ''' Created empty at load. ClearDownObjectDictionaries does not clear it, so entries persist
    ''' across that call.
    ''' </summary>
    Public g_ForeignKeysInDeltaDBCpyNonTrusted As New System.Collections.Generic.List(Of String)

    ''' <summary>
    ''' These Collection fields have no New, so they are Nothing until code elsewhere assigns them.
    ''' ClearDownObjectDictionaries does not touch them.
    ''' </summary>
    Public g_colServiceBrokerServicesTarget, g_colServiceBrokerServicesSource As Collection
    Public g_colServiceBrokerRoutesTarget, g_colServiceBrokerRoutesSource As Collection
    Public g_colServiceBrokerRemoteSrvBindingsTarget, g_colServiceBrokerRemoteSrvBindingsSource As Collection
    Public g_colPartitionFunctionsTarget, g_colPartitionFunctionsSource As Collection

    ''' <summary>
    ''' Both lists start as Nothing and are not cleared by ClearDownObjectDictionaries; a caller
    ''' must assign them before adding statements.
    ''' </summary>
    Public g_EnableTriggerStatements As List(Of String)
    Public g_EnableForeignKeyStatements As List(Of String)

    ''SQL 2005
    Public g_dicSequencesSource As Generic.Dictionary(Of String, CompAndSync.SequenceProperties) = New Generic.Dictionary(Of String, CompAndSync.SequenceProperties)
    Public g_dicSequencesTarget As Generic.Dictionary(Of String, CompAndSync.SequenceProperties) = New Generic.Dictionary(Of String, CompAndSync.SequenceProperties)
    ''' <summary>
    ''' Despite the col prefix, this and the next field are generic dictionaries, not Collection
    ''' objects, and ClearDownObjectDictionaries clears them like the other dictionaries.
    ''' </summary>
    Public g_colServiceBrokerMessageTypesTarget As Generic.Dictionary(Of String, CompAndSync.ServiceBrokerGenericType) = New Generic.Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
    Public g_colServiceBrokerMessageTypesSource As Generic.Dictionary(Of String, CompAndSync.ServiceBrokerGenericType) = New Generic.Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
    Public g_dicSchemasTarget As Generic.Dictionary(Of String, CompAndSync.SchemaProperties) = New Generic.Dictionary(Of String, CompAndSync.SchemaProperties)
    Public g_dicSchemasSource As Generic.Dictionary(Of String, CompAndSync.SchemaProperties) = New Generic.Dictionary(Of String, CompAndSync.SchemaProperties)
    Public g_dicXMLSchemaCollectionsTarget As Generic.Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties) = New Generic.Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties)
    Public g_dicXMLSchemaCollectionsSource As Generic.Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties) = New Generic.Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties)
    Public g_dicSynonymsTarget As Generic.Dictionary(Of String, CompAndSync.SynonymProperties) = New Generic.Dictionary(Of String, CompAndSync.SynonymProperties)
    Public g_dicSynonymsSource As Generic.Dictionary(Of String, CompAndSync.SynonymProperties) = New Generic.Dictionary(Of String, CompAndSync.SynonymProperties)
    Public g_dicServiceBrokerQueueTarget As Generic.Dictionary(Of String, CompAndSync.ServiceBrokerGenericType) = New Generic.Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
    Public g_dicServiceBrokerQueueSource As Generic.Dictionary(Of String, CompAndSync.ServiceBrokerGenericType) = New Generic.Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
    Public g_dicDDLTriggerTarget As Generic.Dictionary(Of String, CompAndSync.DDLTriggerProperties) = New Generic.Dictionary(Of String, CompAndSync.DDLTriggerProperties)
    Public g_dicDDLTriggerSource As Generic.Dictionary(Of String, CompAndSync.DDLTriggerProperties) = New Generic.Dictionary(Of String, CompAndSync.DDLTriggerProperties)
    Public g_dicAssembliesSource As Generic.Dictionary(Of String, CompAndSync.AssemblyProperties) = New Generic.Dictionary(Of String, CompAndSync.AssemblyProperties)
    Public g_dicAssembliesTarget As Generic.Dictionary(Of String, CompAndSync.AssemblyProperties) = New Generic.Dictionary(Of String, CompAndSync.AssemblyProperties)

    ''SQL 2000 and 2005
    Public g_dicTriggersSource As Generic.Dictionary(Of String, CompAndSync.TriggerProperties) = New Generic.Dictionary(Of String, CompAndSync.TriggerProperties)
    ''' <summary>
    ''' This group, which starts with g_dicTriggersSource just above, keeps only a source-side
    ''' dictionary with no target counterpart.
    ''' </summary>
    Public g_dicStoredProcsSource As Generic.Dictionary(Of String, CompAndSync.SPProperties) = New Generic.Dictionary(Of String, CompAndSync.SPProperties)
    Public g_dicFunctionsSource As Generic.Dictionary(Of String, CompAndSync.SPProperties) = New Generic.Dictionary(Of String, CompAndSync.SPProperties)
    Public g_dicAggregateFunctionsSource As Generic.Dictionary(Of String, CompAndSync.SPProperties) = New Generic.Dictionary(Of String, CompAndSync.SPProperties)
    Public g_dicViewsSource As Generic.Dictionary(Of String, CompAndSync.ViewProperties) = New Generic.Dictionary(Of String, CompAndSync.ViewProperties)
    ''' <summary>
    ''' Two-level lookup: each outer key maps to its own inner dictionary. Clearing the outer
    ''' dictionary drops the inner ones along with it, so the inner ones need no separate clearing.
    ''' </summary>
    Public g_dicTablesColumnSource As Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.ColumnProperties)) = New Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.ColumnProperties))
    Public g_dicUserDefinedDataTypesSource As Generic.Dictionary(Of String, CompAndSync.UserDefinedDataTypeProperties) = New Generic.Dictionary(Of String, CompAndSync.UserDefinedDataTypeProperties)
    Public g_dicTableIndexesSource As Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.IndexProperties)) = New Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.IndexProperties))
    Public g_dicTableKeyConstraintsSource As Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.IndexProperties)) = New Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.IndexProperties))
    Public g_dicViewIndexesSource As Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.IndexProperties)) = New Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.IndexProperties))
    Public g_dicForeignKeysSource As Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.FKProperties)) = New Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.FKProperties))
    Public g_dicCheckConstraintsSource As Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.CheckConstraintProperties)) = New Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.CheckConstraintProperties))
    Public g_dicTablesSource As Generic.Dictionary(Of String, CompAndSync.TableProperties) = New Generic.Dictionary(Of String, CompAndSync.TableProperties)
    Public g_dicDefaultsSource As Generic.Dictionary(Of String, CompAndSync.DefaultRuleProperties) = New Generic.Dictionary(Of String, CompAndSync.DefaultRuleProperties)
    Public g_dicRulesSource As Generic.Dictionary(Of String, CompAndSync.DefaultRuleProperties) = New Generic.Dictionary(Of String, CompAndSync.DefaultRuleProperties)
    Public g_dicRolesSource As Generic.Dictionary(Of String, CompAndSync.DbRoleProperties) = New Generic.Dictionary(Of String, CompAndSync.DbRoleProperties)
    Public g_dicUsersSource As Generic.Dictionary(Of String, CompAndSync.UserProperties) = New Generic.Dictionary(Of String, CompAndSync.UserProperties)
    Public g_dicLoginsSource As Generic.Dictionary(Of String, CompAndSync.LoginProperties) = New Generic.Dictionary(Of String, CompAndSync.LoginProperties)

    ''' <summary>
    ''' Full-text catalogs and indexes are held for both sides; the index maps are two-level like
    ''' the table column map above.
    ''' </summary>
    Public g_dicFullTextCatalogsSource As Generic.Dictionary(Of String, CompAndSync.FullTextCatalogProperties) = New Generic.Dictionary(Of String, CompAndSync.FullTextCatalogProperties)
    Public g_dicFullTextCatalogsTarget As Generic.Dictionary(Of String, CompAndSync.FullTextCatalogProperties) = New Generic.Dictionary(Of String, CompAndSync.FullTextCatalogProperties)
    Public g_dicFullTextsIndexesSource As Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.FullTextIndexProperties)) = New Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.FullTextIndexProperties))
    Public g_dicFullTextsIndexesTarget As Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.FullTextIndexProperties)) = New Generic.Dictionary(Of String, Generic.Dictionary(Of String, CompAndSync.FullTextIndexProperties))

    Public g_dicTableSourcePermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicTableTargetPermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicStoredProcedureSourcePermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicStoredProcedureTargetPermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicViewSourcePermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicViewTargetPermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicFunctionSourcePermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicFunctionTargetPermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.ObjectPremissionProperties))

    ''' <summary>
    ''' Each key maps to one CompareDatabases.PermissionRecord. Adding a key that already exists
    ''' with Add throws, so writers must check for the key or assign through the indexer.
    ''' </summary>
    Public g_dicTable2005SourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicTable2005TargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicStoredProcedure2005SourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicStoredProcedure2005TargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicView2005SourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicView2005TargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicFunction2005SourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicFunction2005TargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAggFunction2005SourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAggFunction2005TargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSynonymSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSynonymTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSequenceSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSequenceTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicUserSourcePermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.UserAndRolePermissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.UserAndRolePermissionProperties))
    Public g_dicUserTargetPermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.UserAndRolePermissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.UserAndRolePermissionProperties))
    Public g_dicRoleSourcePermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.UserAndRolePermissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.UserAndRolePermissionProperties))
    Public g_dicRoleTargetPermissions As Generic.Dictionary(Of String, Generic.List(Of CompAndSync.UserAndRolePermissionProperties)) = New Generic.Dictionary(Of String, Generic.List(Of CompAndSync.UserAndRolePermissionProperties))
    Public g_dicAssemblySourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAssemblyTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAsymmetricKeySourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAsymmetricKeyTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicCertificateSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicCertificateTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabaseSourcePermissionsForUsers As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabaseSourcePermissionsForRoles As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabaseTargetPermissionsForUsers As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabaseTargetPermissionsForRoles As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabasePrincipalSourcePermissionsForUsers As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabasePrincipalSourcePermissionsForRoles As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabasePrincipalTargetPermissionsForUsers As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabasePrincipalTargetPermissionsForRoles As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicFullTextCatalogSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicFullTextCatalogTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicMessageTypeSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicMessageTypeTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicRemoteServiceBindingSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicRemoteServiceBindingTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicRouteSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicRouteTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSchemaSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSchemaTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicServiceSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicServiceTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicServiceContractSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicServiceContractTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSymmetricKeySourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSymmetricKeyTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicTypeSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicTypeTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicXmlSchemaCollectionSourcePermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicXmlSchemaCollectionTargetPermissions As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
    ''' <summary>
    ''' Row counts are stored as Long per key, one map for each side of the comparison.
    ''' </summary>
    Public g_dicSourceTableRowCounts As Generic.Dictionary(Of String, Long) = New Generic.Dictionary(Of String, Long)
    Public g_dicTargetTableRowCounts As Generic.Dictionary(Of String, Long) = New Generic.Dictionary(Of String, Long)
    ''' <summary>
    ''' ClearDownObjectDictionaries does not clear this map, so its entries persist across that
    ''' call.
    ''' </summary>
    Public g_dicPermissionParentType As Generic.Dictionary(Of String, CompAndSync.ParentInformationFor2005PlusPermisions) = New Generic.Dictionary(Of String, CompAndSync.ParentInformationFor2005PlusPermisions)

    ''' <summary>
    ''' Empties the source and target object maps, permission maps and row counts in place rather
    ''' than replacing them, so any code holding a reference to one of these dictionaries sees it
    ''' empty afterwards. It does not touch the retry dictionary, the Collection and List fields,
    ''' the non-trusted foreign-key list or g_dicPermissionParentType. The order of the Clear calls
    ''' has no effect, since the maps do not refer to one another.
    ''' </summary>
    Friend Sub ClearDownObjectDictionaries()

        g_dicSourceTableRowCounts.Clear()
        g_dicTargetTableRowCounts.Clear()
        g_colServiceBrokerMessageTypesTarget.Clear()
        g_colServiceBrokerMessageTypesSource.Clear()
        g_dicAssembliesSource.Clear()
        g_dicAssembliesTarget.Clear()

        g_dicSequenceSourcePermissions.Clear()
        g_dicSequenceTargetPermissions.Clear()
        g_dicSynonymSourcePermissions.Clear()
        g_dicSynonymTargetPermissions.Clear()
        g_dicTable2005SourcePermissions.Clear()
        g_dicTable2005TargetPermissions.Clear()
        g_dicStoredProcedure2005SourcePermissions.Clear()
        g_dicStoredProcedure2005TargetPermissions.Clear()
        g_dicView2005SourcePermissions.Clear()
        g_dicView2005TargetPermissions.Clear()
        g_dicFunction2005SourcePermissions.Clear()
        g_dicFunction2005TargetPermissions.Clear()
        g_dicAggFunction2005SourcePermissions.Clear()
        g_dicAggFunction2005TargetPermissions.Clear()
        g_dicXmlSchemaCollectionSourcePermissions.Clear()
        g_dicXmlSchemaCollectionTargetPermissions.Clear()
        g_dicTypeSourcePermissions.Clear()
        g_dicTypeTargetPermissions.Clear()
        g_dicSymmetricKeySourcePermissions.Clear()
        g_dicSymmetricKeyTargetPermissions.Clear()
        g_dicServiceContractSourcePermissions.Clear()
        g_dicServiceContractTargetPermissions.Clear()
        g_dicServiceSourcePermissions.Clear()
        g_dicServiceTargetPermissions.Clear()
        g_dicSchemaSourcePermissions.Clear()
        g_dicSchemaTargetPermissions.Clear()
        g_dicRouteSourcePermissions.Clear()
        g_dicRouteTargetPermissions.Clear()
        g_dicRemoteServiceBindingSourcePermissions.Clear()
        g_dicRemoteServiceBindingTargetPermissions.Clear()
        g_dicMessageTypeSourcePermissions.Clear()
        g_dicMessageTypeTargetPermissions.Clear()
        g_dicFullTextCatalogSourcePermissions.Clear()
        g_dicFullTextCatalogTargetPermissions.Clear()
        g_dicDatabasePrincipalSourcePermissionsForUsers.Clear()
        g_dicDatabasePrincipalTargetPermissionsForUsers.Clear()
        g_dicDatabaseSourcePermissionsForUsers.Clear()
        g_dicDatabaseTargetPermissionsForUsers.Clear()
        g_dicDatabasePrincipalSourcePermissionsForRoles.Clear()
        g_dicDatabasePrincipalTargetPermissionsForRoles.Clear()
        g_dicDatabaseSourcePermissionsForRoles.Clear()
        g_dicDatabaseTargetPermissionsForRoles.Clear()
        g_dicCertificateSourcePermissions.Clear()
        g_dicCertificateTargetPermissions.Clear()
        g_dicAsymmetricKeySourcePermissions.Clear()
        g_dicAsymmetricKeyTargetPermissions.Clear()
        g_dicTriggersSource.Clear()
        g_dicStoredProcsSource.Clear()
        g_dicFunctionsSource.Clear()
        g_dicAggregateFunctionsSource.Clear()
        g_dicViewsSource.Clear()
        ' Clearing the outer maps of the two-level dictionaries here releases every inner per-key
        ' dictionary at once.
        g_dicTablesColumnSource.Clear()
        g_dicUserDefinedDataTypesSource.Clear()
        g_dicTableIndexesSource.Clear()
        g_dicTableKeyConstraintsSource.Clear()
        g_dicViewIndexesSource.Clear()
        g_dicForeignKeysSource.Clear()
        g_dicCheckConstraintsSource.Clear()
        g_dicTablesSource.Clear()
        g_dicDefaultsSource.Clear()
        g_dicRulesSource.Clear()
        g_dicRolesSource.Clear()
        g_dicUsersSource.Clear()
        g_dicLoginsSource.Clear()

        g_dicFullTextCatalogsSource.Clear()
        g_dicFullTextCatalogsTarget.Clear()
        g_dicFullTextsIndexesSource.Clear()
        g_dicFullTextsIndexesTarget.Clear()

        g_dicSynonymsTarget.Clear()
        g_dicSynonymsSource.Clear()
        g_dicServiceBrokerQueueTarget.Clear()
        g_dicServiceBrokerQueueSource.Clear()
        g_dicDDLTriggerTarget.Clear()
        g_dicDDLTriggerSource.Clear()

        g_dicSchemasTarget.Clear()
        g_dicSchemasSource.Clear()
        g_dicXMLSchemaCollectionsTarget.Clear()
        g_dicXMLSchemaCollectionsSource.Clear()

        g_dicTableSourcePermissions.Clear()
        g_dicTableTargetPermissions.Clear()
        g_dicStoredProcedureSourcePermissions.Clear()
        g_dicStoredProcedureTargetPermissions.Clear()
        g_dicViewSourcePermissions.Clear()
        g_dicViewTargetPermissions.Clear()
        g_dicFunctionSourcePermissions.Clear()
        g_dicFunctionTargetPermissions.Clear()
        g_dicUserSourcePermissions.Clear()
        g_dicUserTargetPermissions.Clear()
        g_dicRoleSourcePermissions.Clear()
        g_dicRoleTargetPermissions.Clear()
        g_dicAssemblySourcePermissions.Clear()
        g_dicAssemblyTargetPermissions.Clear()
        g_dicSequencesSource.Clear()
        g_dicSequencesTarget.Clear()

    End Sub

    ''' <summary>
    ''' Builds a SQL-style hexadecimal literal: "0x" followed by two uppercase hex digits per byte.
    ''' For example, bytes 0A and FF give "0x0AFF", and an empty array gives just "0x".
    ''' </summary>
    Public Function BinaryToHex(ByVal Binary_value As System.Array) As String

        ' 8000 is only the builder's starting capacity; longer input grows the buffer, so it does
        ' not cap the output length.
        Dim sb As New System.Text.StringBuilder("0x", 8000)
        Dim b As Byte

        ' Each element is read into a Byte, so the array is expected to hold bytes; format "X2"
        ' zero-pads, so a value of 5 becomes "05", not "5".
        For Each b In Binary_value
            sb.Append(b.ToString("X2"))
        Next

        BinaryToHex = sb.ToString

    End Function

    ''' <summary>
    ''' Writes a timestamped line to the console when g_ConsoleOutput is on, and always passes it to
    ''' ReoprtToLog, which decides whether a report file is written. The timestamp comes from Now()
    ''' converted with the current culture's date format.
    ''' </summary>
    Public Sub ReportMessage(ByVal sMsg As String)

        'add time stamp
        sMsg = Now() & "..." & sMsg

        ' A console failure is wrapped and rethrown, and in that case the message never reaches
        ' the report file because ReoprtToLog runs after this block.
        Try
            If g_ConsoleOutput Then
                ' Messages that already end in a newline are written without adding another, so
                ' the output does not gain a blank line.
                If sMsg.EndsWith(Environment.NewLine) Then
                    Console.Write(sMsg)
                Else
                    Console.WriteLine(sMsg)
                End If
            End If
        Catch ex As Exception
            Throw New Exception("Error writing to console ", ex)
        End Try

        ' Runs whether or not console output is enabled, so the report file can hold messages that
        ' never appeared on screen.
        ReoprtToLog(sMsg)

    End Sub

    ''' <summary>
    ''' Same flow as ReportMessage, but the echo goes to CompAndSync.StdErr instead of the console,
    ''' and the timestamped text is kept in a separate variable.
    ''' </summary>
    Public Sub ReportError(ByVal sMsg As String)

        'add time stamp
        Dim sErrorMsg As String = Now() & "..." & sMsg

        Try
            If g_ConsoleOutput Then
                ' The newline test looks at the unstamped sMsg. The timestamp only adds a prefix,
                ' so the ending is the same as that of sErrorMsg.
                If sMsg.EndsWith(Environment.NewLine) Then
                    CompAndSync.StdErr.Write(sErrorMsg)
                Else
                    CompAndSync.StdErr.WriteLine(sErrorMsg)
                End If
            End If
        Catch ex As Exception
            Throw New Exception("Error writing to StdErr ", ex)
        End Try

        ReoprtToLog(sErrorMsg)

    End Sub

    ''' <summary>
    ''' Appends one message to the report file when CreateRpt is True, opening and closing the file
    ''' for each message so every line is on disk before the call returns. The path comes from
    ''' FileUtils.ResolveOutputFilePath, given the report name and the current selections file name.
    ''' </summary>
    Private Sub ReoprtToLog(ByVal Msg As String)

        Try
            ' Requires g_oUserSettings to be assigned. If it is Nothing, the access fails here,
            ' and the catch block's message-building reads it again.
            If g_oUserSettings.CreateRpt = True Then
                ' Passing True to StreamWriter opens the file for appending and creates it if it
                ' is absent, so earlier messages from the same or previous runs are kept.
                Using outFile As New System.IO.StreamWriter(FileUtils.ResolveOutputFilePath(g_oUserSettings.ReportFileName, g_oUserSettings.CurrentSelectionsFileName), True)
                    outFile.AutoFlush = True
                    If Msg.EndsWith(Environment.NewLine) Then
                        outFile.Write(Msg)
                    Else
                        outFile.WriteLine(Msg)
                    End If
                    ' Flush, Close and Dispose are repeated by the Using block's own disposal;
                    ' disposing a StreamWriter twice is harmless.
                    outFile.Flush()
                    outFile.Close()
                    outFile.Dispose()
                End Using
            End If
        Catch ex As Exception
            ' Any failure, such as an unwritable path or a locked file, surfaces as a new
            ' exception that names the resolved path and carries the original as its inner
            ' exception.
            Throw New Exception("Error writing to report file " & FileUtils.ResolveOutputFilePath(g_oUserSettings.ReportFileName, g_oUserSettings.CurrentSelectionsFileName), ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the trimmed text before the first "(", or, if there is none, before the first ";". A
    ''' "(" anywhere takes priority over an earlier ";". Whatever precedes the parenthesis is kept,
    ''' so the caller must pass text that starts at the name.
    ''' </summary>
    Public Function GetOwnerTableName(ByVal FullString As String) As String

        'this subroutine searches a (table def) line of sql and returns the 
        'table name - note the user has permission to get a table's name only
        'in SPs 

        'example table def: 
        '	TABLE [dbo].[Orders] (
	    '       OrderID int IDENTITY (1, 1) NOT NULL 

        'so with the above example the name returned would be "[dbo].[Orders]"

        If InStr(1, FullString, "(") <> 0 Then

            ' Example: "[dbo].[Orders] (" has "(" at position 16, so Mid takes 15 characters,
            ' "[dbo].[Orders] ", and Trim returns "[dbo].[Orders]".
            GetOwnerTableName = Trim(Mid(FullString, 1, InStr(1, FullString, "(") - 1))

        ElseIf InStr(1, FullString, ";") <> 0 Then

            ' Example: "[dbo].[T];" returns "[dbo].[T]".
            GetOwnerTableName = Trim(Mid(FullString, 1, InStr(1, FullString, ";") - 1))

        Else

            ' With neither delimiter, the input comes back exactly as given, without the Trim
            ' applied in the other branches.
            GetOwnerTableName = FullString

        End If

    End Function

    ''' <summary>
    ''' Returns the part before the first backslash, so "SRV01\INST" gives "SRV01". A string without
    ''' a backslash comes back whole.
    ''' </summary>
    Public Function GetMachineNameFromString(ByVal MachineInstance As String) As String

        'this function takes a undelimited machine\instance string
        'and extracts just the machine name
        Dim i As Int16

        If InStr(1, MachineInstance, "\") <> 0 Then

            ' The position is stored in an Int16, so a backslash beyond position 32767 makes
            ' CShort throw an OverflowException.
            i = CShort(InStr(1, MachineInstance, "\"))

            GetMachineNameFromString = Mid(MachineInstance, 1, i - 1)

        Else

            GetMachineNameFromString = MachineInstance

        End If

    End Function

    ''' <summary>
    ''' Returns the tail from the first backslash on, or Nothing when there is no backslash.
    ''' </summary>
    Public Function GetInstanceNameFromString(ByVal MachineInstance As String) As String

        'this function takes a undelimited machine\instance string
        'and extracts the instance name
        Dim i As Int16

        If InStr(1, MachineInstance, "\") <> 0 Then

            i = CShort(InStr(1, MachineInstance, "\"))

            ' Mid starts at the backslash itself, so "SRV01\INST" yields "\INST" with the
            ' backslash included.
            GetInstanceNameFromString = Mid(MachineInstance, i)

        Else

            ' Callers must handle Nothing here, which is how a default instance with no backslash
            ' is reported.
            GetInstanceNameFromString = Nothing

        End If

    End Function

    ''' <summary>
    ''' Removes every CRLF+GO+CRLF sequence anywhere in the text, not just a trailing one, and the
    ''' match is case-sensitive. "SELECT 1" &amp; vbCrLf &amp; "GO" &amp; vbCrLf gives "SELECT 1",
    ''' while "A" &amp; vbCrLf &amp; "GO" &amp; vbCrLf &amp; "B" joins into "AB".
    ''' </summary>
    Public Function TrimOffGo(ByVal ToTrim As String) As String


        If InStr(1, ToTrim, vbCrLf & "GO" & vbCrLf) <> 0 Then

            ' A GO on the last line with no CRLF after it does not match and stays in the text.
            TrimOffGo = Replace(ToTrim, vbCrLf & "GO" & vbCrLf, "")

        Else

            TrimOffGo = ToTrim

        End If

    End Function

    ''' <summary>
    ''' Strips characters with Asc value 0 to 31 from both ends only; control characters in the
    ''' middle are kept. Empty input is returned as is, and input made only of such characters
    ''' returns Nothing.
    ''' </summary>
    Public Function TrimOffCrapCharacters(ByVal ToTrim As String) As String

        'this function searches for characters < Chr(32) and trims these off
        'they cause error when searching for perm changes

        Dim iStrLen As Integer
        Dim iFirstPos As Integer
        Dim iLastPos As Integer

        iStrLen = Len(ToTrim)

        ' Returning early avoids running both loops on an empty string.
        If iStrLen = 0 Then Return ToTrim

        'get first valid character position
        For iFirstPos = 1 To iStrLen
            ' If no character passes, the loop runs to completion and leaves iFirstPos at iStrLen
            ' + 1, which the check below uses to detect an all-invalid string.
            If Asc(Mid$(ToTrim, iFirstPos, 1)) > 31 Then 'ok this is valid
                Exit For
            End If
        Next

        'get last valid character position
        For iLastPos = iStrLen To 1 Step -1
            If Asc(Mid$(ToTrim, iLastPos, 1)) > 31 Then 'ok this is valid
                Exit For
            End If
        Next

        ' After this test, iLastPos is turned from a position into a length. Example: Chr(9) &
        ' "ab" & Chr(13) has length 4, first valid position 2 and last valid position 3, giving
        ' length 2 and Mid result "ab". When nothing was cut, the original is returned unchanged,
        ' surrounding spaces included. Otherwise the result is also passed through Trim, so spaces
        ' next to the removed characters go too.
        If iFirstPos > iStrLen Then

            'all chars invalid, return NULL string
            Return Nothing

        Else

            'now calc trim length
            iLastPos = iLastPos - (iFirstPos - 1)

            'whole string is valid
            If iFirstPos = 1 And iLastPos = iStrLen Then Return ToTrim

            'some part of string is valid
            Return Trim(Mid$(ToTrim, iFirstPos, iLastPos))

        End If

    End Function

    ''' <summary>
    ''' Splits "[owner].[name]" or "owner.name" into its two parts through the ByRef arguments. For
    ''' "[dbo].[Orders]", "].[" is at 5, so Owner is Mid from 2 for 3 characters, "dbo", and Name is
    ''' Mid from 8 for 14 - 8 = 6 characters, "Orders", dropping the closing bracket. "dbo.Orders"
    ''' splits at the first "." into "dbo" and "Orders". With neither "].[" nor ".", InStr gives 0
    ''' and Left(OwnerName, -1) throws an ArgumentException.
    ''' </summary>
    Public Sub SeperateOwnerNameFromString(ByVal OwnerName As String, ByRef Owner As String, ByRef Name As String)

        'this sub takes a object name which is delimited
        'into owner and name. It returns string variables
        'of the owner and name 

        Dim i As Integer

        If InStr(1, OwnerName, "].[") <> 0 Then

            i = InStr(1, OwnerName, "].[")

            ' Starting at 2 skips the opening bracket, and a length of i - 2 stops just before the
            ' "]" of the owner part.
            Owner = Mid(OwnerName, 2, i - 2)

            ' The length stops one character short of the end, which drops the final "]". This
            ' relies on the bracketed input ending in "]".
            Name = Mid(OwnerName, i + 3, Len(OwnerName) - (i + 3))

            ' For a three-part name such as "[a].[b].[c]", the first split gives Owner "a" and
            ' Name "b].[c". Name is then rewrapped as "[b].[c]", keeping the remaining parts
            ' together as a bracketed name.
            If InStr(1, Name, "].[") <> 0 Then

                Name = "[" & Name & "]"

            End If

        Else

            'should always be a '.' seperator
            i = InStr(1, OwnerName, ".")

            'get owner name
            Owner = Left(OwnerName, i - 1)

            'get name
            Name = Mid(OwnerName, i + 1)

        End If

    End Sub

    ''' <summary>
    ''' Normalises a SQL fragment to one trimmed line: it first removes GO separators and control
    ''' characters at the ends, then deletes every LF, CR, tab and backspace anywhere, then trims
    ''' again. Lines are joined with no space between them, so "A" &amp; vbCrLf &amp; "B" becomes
    ''' "AB".
    ''' </summary>
    Public Function RemoveSpuriosCharactersFromString(ByVal InputString_Renamed As String) As String

        Dim sVal As String

        ' When TrimOffCrapCharacters returns Nothing for all-control input, the VB Trim function
        ' turns it into an empty string, so the steps below work on "" and the function returns
        ' "".
        sVal = Trim(TrimOffCrapCharacters(TrimOffGo(InputString_Renamed)))
        ' Each InStr test only skips a Replace that would change nothing; the result is the same
        ' either way.
        If InStr(1, sVal, vbLf) <> 0 Then sVal = Replace(sVal, vbLf, "")
        If InStr(1, sVal, vbCr) <> 0 Then sVal = Replace(sVal, vbCr, "")
        If InStr(1, sVal, vbTab) <> 0 Then sVal = Replace(sVal, vbTab, "")
        If InStr(1, sVal, vbBack) <> 0 Then sVal = Replace(sVal, vbBack, "")
        sVal = TrimOffCrapCharacters((Trim(sVal)))

        RemoveSpuriosCharactersFromString = Trim(sVal)

    End Function

    ''' <summary>
    ''' Rewrites control and listed special characters inside a SQL string literal as T-SQL char()
    ''' concatenations, so a literal can be scripted without raw unprintable characters. For
    ''' example, "N'a" &amp; Chr(10) &amp; "b'" becomes "N'a' + char(10) + N'b'".
    ''' </summary>
    Public Function ReplaceNonDisplayableChars(ByVal sValue As String) As String

        ' A Nothing argument throws a NullReferenceException here, so callers must pass a string;
        ' an empty string is returned unchanged.
        If sValue.Length = 0 Then
            Return sValue
        End If

        ' Every byte in this table gets the same char() rewrite as codes 0 to 31. Chr maps values
        ' above 127 through the current ANSI code page, so the character matched for those entries
        ' depends on that code page.
        Dim arr() As Byte = {&H7F, &H81, &H8D, &H8F, &H90, &H9D, &HAD}
        ' A leading N means the literal is Unicode, so each reopened segment must also start with
        ' N to keep later text Unicode.
        Dim bIsNUnicodeString As Boolean = sValue.StartsWith("N")
        Dim arrByte As Byte
        Dim sNewString As String
        ' Codes are handled in ascending order. The replacement text is plain printable ASCII, so
        ' a later pass never rematches text inserted by an earlier one.
        For arrByte = 0 To 31
            If sValue.Contains(Chr(arrByte)) Then
                If bIsNUnicodeString Then
                    sNewString = "' + char(" & arrByte & ") + N'"
                Else
                    sNewString = "' + char(" & arrByte & ") + '"
                End If
                sValue = sValue.Replace(Chr(arrByte), sNewString)
            End If
        Next
        ' The loop variable is reused to walk the extra table after the control-code range.
        For Each arrByte In arr
            If sValue.Contains(Chr(arrByte)) Then
                If bIsNUnicodeString Then
                    sNewString = "' + char(" & arrByte & ") + N'"
                Else
                    sNewString = "' + char(" & arrByte & ") + '"
                End If
                sValue = sValue.Replace(Chr(arrByte), sNewString)
            End If
        Next
        ' Two adjacent special characters leave an empty literal between their char() calls. For
        ' example, Chr(13) & Chr(10) inside 'x…y' becomes 'x' + char(13) + '' + char(10) + 'y',
        ' and the step below collapses " + '' + " to " + ".
        Dim strEmptyString As String
        If bIsNUnicodeString Then
            strEmptyString = " + N'' + "
        Else
            strEmptyString = " + '' + "
        End If
        ' A literal that starts or ends with a special character can still keep an empty '' or N''
        ' at that end, because that empty literal is not surrounded by " + " on both sides.
        If sValue.Contains(strEmptyString) Then
            sValue = sValue.Replace(strEmptyString, " + ")
        End If
        Return sValue

    End Function
End Module
