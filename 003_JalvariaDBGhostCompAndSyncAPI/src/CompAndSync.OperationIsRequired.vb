' Decides, for each kind of comparison or synchronisation step, whether that step should run under
' the current settings. OperationIsRequired takes an OperationType and returns a Boolean. For most
' steps it combines two flags on the class: a mode flag for the kind of difference wanted
' (missing, additional or changed objects, permissions, duplicates, or data rows) and a category
' flag for the object type being compared. A few steps instead read user settings or the retry
' dictionary. The function assigns nothing itself, and any operation type without a matching Case
' is reported as not required.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient

Imports Jalvaria.DBGhost
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.Entities
Imports Jalvaria.DBGhost.Common.Enumerations
Imports Jalvaria.DBGhost.Common.Interfaces
Imports Jalvaria.DBGhost.Features

Partial Public Class CompAndSync

#Region " Private Helper Methods "

#Region " OperationIsRequired "

    ''' <summary>
    ''' Returns True only when every flag the step depends on is set. Schema steps follow a fixed
    ''' pattern: Create steps need CheckSchemaForMissingObjects, Drop or Delete steps need
    ''' CheckSchemaForAdditionalObjects, and Differ or Alter steps need
    ''' CheckSchemaForDifferencesWithinObjects, each combined with the category flag. For example,
    ''' SynonymsDrop with CheckSchemaForAdditionalObjects on and CheckSynonyms off gives True And
    ''' False, so False.
    ''' </summary>
    Private Function OperationIsRequired(ByVal DBOperation As OperationType) As Boolean

        ' Each enum value appears in at most one Case, so the first match decides the result. A
        ' new OperationType member must be added to a Case here, or it falls through to Case Else
        ' and is silently treated as not required.
        Select Case DBOperation

            Case OperationType.DetectPotentialColumnRenames
                ' Detecting column renames is gated by its own feature object rather than by the
                ' schema mode and category flags.
                Return DetectPotentialColumnRenames.Execute

            Case OperationType.RenameColumns
                ' The = comparison binds tighter than And, so this reads as Execute And
                ' (ChangeSetting = MakeChanges). Renames therefore run only when detection is
                ' enabled and the run is set to apply changes, not merely report them.
                Return DetectPotentialColumnRenames.Execute And ChangeSetting = CompAndSync.DBOperation.MakeChanges

                '----------------------------------
                'Create Logins
                '----------------------------------
            Case OperationType.LoginCreate
                ' Logins have only a create step here; a login drop or differ value would reach
                ' Case Else and return False.
                Return CheckSchemaForMissingObjects And CheckLogins

                '----------------------------------
                'Alter FullText Index
                '----------------------------------
            Case OperationType.FullTextIndexesAlter
                ' Full-text indexes sit on tables, so they are gated by CheckTables rather than by
                ' a flag of their own, unlike the full-text catalogs below.
                Return CheckSchemaForDifferencesWithinObjects And CheckTables

                '----------------------------------
                'Drop FullText Index
                '----------------------------------
            Case OperationType.FullTextIndexesDrop
                Return CheckSchemaForAdditionalObjects And CheckTables

                '----------------------------------
                'Create FullText Index
                '----------------------------------
            Case OperationType.FullTextIndexesCreate
                Return CheckSchemaForMissingObjects And CheckTables

                '----------------------------------
                'Create FullText Catalogs
                '----------------------------------
            Case OperationType.FullTextCatalogCreate
                ' Catalogs have a separate category flag, so catalogs can be compared while tables
                ' are excluded, and the reverse.
                Return CheckSchemaForMissingObjects And CheckFullTextCatalogs


                '----------------------------------
                'Alter FullText Catalog
                '----------------------------------
            Case OperationType.FullTextCatalogAlter
                Return CheckSchemaForDifferencesWithinObjects And CheckFullTextCatalogs

                '----------------------------------
                'drop FullText Catalogs
                '----------------------------------
            Case OperationType.FullTextCatalogDrop
                Return CheckSchemaForAdditionalObjects And CheckFullTextCatalogs

                '----------------------------------
                'Create PartitionFunctions
                '----------------------------------
            Case OperationType.PartitionFunctionsCreate
                ' Partition functions and partition schemes share one category flag, so turning it
                ' off skips all six partition steps together.
                Return CheckSchemaForMissingObjects And CheckPartitionFunctionsAndSchemes

            Case OperationType.PartitionFunctionsDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckPartitionFunctionsAndSchemes

            Case OperationType.PartitionFunctionsDrop
                Return CheckSchemaForAdditionalObjects And CheckPartitionFunctionsAndSchemes

                '----------------------------------
                'Create PartitionSchemas
                '----------------------------------
            Case OperationType.PartitionSchemasCreate
                Return CheckSchemaForMissingObjects And CheckPartitionFunctionsAndSchemes

            Case OperationType.PartitionSchemasDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckPartitionFunctionsAndSchemes

            Case OperationType.PartitionSchemasDrop
                Return CheckSchemaForAdditionalObjects And CheckPartitionFunctionsAndSchemes

                '----------------------------------
                'Create Synonyms
                '----------------------------------
            Case OperationType.SynonymsCreate
                Return CheckSchemaForMissingObjects And CheckSynonyms

                '----------------------------------
                'Differ Synonyms
                '----------------------------------
            Case OperationType.SynonymsDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckSynonyms

                '----------------------------------
                'Drop Synonyms
                '----------------------------------
            Case OperationType.SynonymsDrop
                Return CheckSchemaForAdditionalObjects And CheckSynonyms

                '----------------------------------
                'Create Service Broker RemoteServiceBindings
                '----------------------------------
            Case OperationType.ServiceBrokerRemoteSrvBindingsCreate
                ' The five Service Broker object kinds (remote service bindings, routes, services,
                ' queues, contracts, message types) each have their own category flag, but all
                ' follow the same create, differ and drop pattern.
                Return CheckSchemaForMissingObjects And CheckServiceBrokerRemoteServiceBindings

            Case OperationType.ServiceBrokerRemoteSrvBindingsDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckServiceBrokerRemoteServiceBindings

            Case OperationType.ServiceBrokerRemoteSrvBindingsDrop
                Return CheckSchemaForAdditionalObjects And CheckServiceBrokerRemoteServiceBindings

                '----------------------------------
                'Create Service Broker Routes
                '----------------------------------
            Case OperationType.ServiceBrokerRoutesCreate
                Return CheckSchemaForMissingObjects And CheckServiceBrokerRoutes

            Case OperationType.ServiceBrokerRoutesDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckServiceBrokerRoutes

            Case OperationType.ServiceBrokerRoutesDrop
                Return CheckSchemaForAdditionalObjects And CheckServiceBrokerRoutes

                '----------------------------------
                'Create Service Broker Services
                '----------------------------------
            Case OperationType.ServiceBrokerServicesCreate
                Return CheckSchemaForMissingObjects And CheckServiceBrokerServices

            Case OperationType.ServiceBrokerServicesDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckServiceBrokerServices

            Case OperationType.ServiceBrokerServicesDrop
                Return CheckSchemaForAdditionalObjects And CheckServiceBrokerServices

                '----------------------------------
                'Create Service Broker Queues
                '----------------------------------
            Case OperationType.ServiceBrokerQsCreate
                Return CheckSchemaForMissingObjects And CheckServiceBrokerQueues

            Case OperationType.ServiceBrokerQsDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckServiceBrokerQueues

            Case OperationType.ServiceBrokerQsDrop
                Return CheckSchemaForAdditionalObjects And CheckServiceBrokerQueues

                '----------------------------------
                'Create Service Broker Contracts
                '----------------------------------
            Case OperationType.ServiceBrokerContractsCreate
                Return CheckSchemaForMissingObjects And CheckServiceBrokerContracts

            Case OperationType.ServiceBrokerContractsDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckServiceBrokerContracts

            Case OperationType.ServiceBrokerContractsDrop
                Return CheckSchemaForAdditionalObjects And CheckServiceBrokerContracts

                '----------------------------------
                'Create Service Broker MessageTypes
                '----------------------------------
            Case OperationType.ServiceBrokerMessageTypesCreate
                Return CheckSchemaForMissingObjects And CheckServiceBrokerMessageTypes

            Case OperationType.ServiceBrokerMessageTypesDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckServiceBrokerMessageTypes

            Case OperationType.ServiceBrokerMessageTypesDrop
                Return CheckSchemaForAdditionalObjects And CheckServiceBrokerMessageTypes

                '----------------------------------
                'Drop DDLTriggers
                '----------------------------------
            Case OperationType.DDLTriggerDrop
                ' DDL triggers have a category flag separate from CheckTriggers, so they are gated
                ' independently of table triggers.
                Return CheckSchemaForAdditionalObjects And CheckDDLTriggers

                '----------------------------------
                'Create DDLTriggers
                '----------------------------------
            Case OperationType.DDLTriggerCreate
                Return CheckSchemaForMissingObjects And CheckDDLTriggers

                '----------------------------------
                'Differ DDLTriggers
                '----------------------------------
            Case OperationType.DDLTriggersDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckDDLTriggers


                '----------------------------------
                'Assemblies
                '----------------------------------
            Case OperationType.AssemblyDiffer
                ' Assemblies support differ, drop and create, each gated by CheckAssemblies and
                ' the matching mode flag.
                Return CheckSchemaForDifferencesWithinObjects And CheckAssemblies

            Case OperationType.AssemblyDrop
                Return CheckSchemaForAdditionalObjects And CheckAssemblies

            Case OperationType.AssemblyCreate
                Return CheckSchemaForMissingObjects And CheckAssemblies

                '----------------------------------
                'Create Schemas
                '----------------------------------
            Case OperationType.SchemaCreate
                Return CheckSchemaForMissingObjects And CheckSchemas

                '----------------------------------
                'Differ Schemas
                '----------------------------------
            Case OperationType.SchemaDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckSchemas

                '----------------------------------
                'Drop Schemas
                '----------------------------------
            Case OperationType.SchemaDrop
                Return CheckSchemaForAdditionalObjects And CheckSchemas

                '----------------------------------
                'Create XMLSchemacollections
                '----------------------------------
            Case OperationType.XMLSchemaCollectionCreate
                Return CheckSchemaForMissingObjects And CheckXMLSchemaCollections

            Case OperationType.XMLSchemaCollectionDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckXMLSchemaCollections

            Case OperationType.XMLSchemaCollectionDrop
                Return CheckSchemaForAdditionalObjects And CheckXMLSchemaCollections

                '----------------------------------
                'Drop Users
                '----------------------------------
            Case OperationType.UserDelete
                ' Users and roles have only delete steps in this block; their create steps appear
                ' further down, after the defaults and rules drops.
                Return CheckSchemaForAdditionalObjects And CheckUsers

                '----------------------------------
                'Drop Roles
                '----------------------------------
            Case OperationType.RoleDelete
                Return CheckSchemaForAdditionalObjects And CheckRoles

                '----------------------------------
                'Sequences
                '----------------------------------
            Case OperationType.SequenceObjectDrop, OperationType.SequenceObjectExtPropDrop
                ' Each sequence step shares a Case with its extended-property step, so extended
                ' properties on sequences follow exactly the same flags as the sequences
                ' themselves.
                Return CheckSchemaForAdditionalObjects And CheckSequences

            Case OperationType.SequenceObjectDiffer, OperationType.SequenceObjectExtPropDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckSequences

            Case OperationType.SequenceObjectCreate, OperationType.SequenceObjectExtPropCreate
                Return CheckSchemaForMissingObjects And CheckSequences

                '----------------------------------
                'Drop UserDefinedDataTypes
                '----------------------------------
            Case OperationType.UserDefinedDataTypesdrop, OperationType.UDDTExtPropDrop
                ' The same pairing of an object step with its extended-property step holds for
                ' user-defined data types, defaults and rules, here for their drop steps.
                Return CheckSchemaForAdditionalObjects And CheckUserDefinedDataTypes

                '----------------------------------
                'Drop Defaults
                '----------------------------------
            Case OperationType.DefaultDelete, OperationType.DefaultExtPropDrop
                Return CheckSchemaForAdditionalObjects And CheckDefaults

                '----------------------------------
                'Drop Rules
                '----------------------------------
            Case OperationType.RuleDrop, OperationType.RuleExtPropDrop
                Return CheckSchemaForAdditionalObjects And CheckRules

            Case OperationType.UserCreate
                Return CheckSchemaForMissingObjects And CheckUsers

            Case OperationType.RoleCreate
                Return CheckSchemaForMissingObjects And CheckRoles

            Case OperationType.DefaultCreate, OperationType.DefaultExtPropCreate
                Return CheckSchemaForMissingObjects And CheckDefaults

            Case OperationType.RuleCreate, OperationType.RuleExtPropCreate
                Return CheckSchemaForMissingObjects And CheckRules

            Case OperationType.UserDefinedDataTypesCreate, OperationType.UDDTExtPropCreate
                Return CheckSchemaForMissingObjects And CheckUserDefinedDataTypes

            ' All table sub-objects (columns, check constraints, indexes, foreign keys, keys and
            ' their extended properties) are gated by CheckTables alone; there are no separate
            ' category flags for them.
            Case OperationType.TableDrop, OperationType.ColumnDrop, _
                 OperationType.CheckDrop, OperationType.IndexDrop, _
                 OperationType.ForeignKeyDrop, OperationType.KeyDrop, OperationType.TableExtPropDrop, OperationType.TableSubObjExtPropDrop
                Return CheckSchemaForAdditionalObjects And CheckTables

            Case OperationType.TableCreate, OperationType.ColumnCreate, _
                    OperationType.CheckCreate, OperationType.IndexCreate, _
                    OperationType.ForeignKeyCreate, OperationType.KeyCreate, OperationType.TableExtPropCreate, OperationType.TableSubObjExtPropCreate
                Return CheckSchemaForMissingObjects And CheckTables

            Case OperationType.TablesDiffer
                ' Unlike the other differ steps, the table comparison also runs when only missing
                ' objects are checked. With CheckSchemaForMissingObjects on,
                ' CheckSchemaForDifferencesWithinObjects off and CheckTables on, this gives (False
                ' Or True) And True, so True.
                Return (CheckSchemaForDifferencesWithinObjects Or CheckSchemaForMissingObjects) And CheckTables

            Case OperationType.KeysNeedRenaming
                ' Key renaming runs if any of the three schema modes is on, since a key may need
                ' renaming whether it is being created, dropped or changed. Only CheckTables off,
                ' or all three modes off, gives False.
                Return (CheckSchemaForMissingObjects Or CheckSchemaForAdditionalObjects Or CheckSchemaForDifferencesWithinObjects) And CheckTables

            ' Indexes on views and view extended properties follow CheckViews, not CheckTables.
            Case OperationType.ViewDrop, OperationType.IndexOnViewDrop, OperationType.ViewExtPropDrop
                Return CheckSchemaForAdditionalObjects And CheckViews

            Case OperationType.UDFDrop, OperationType.UDFExtPropDrop
                Return CheckSchemaForAdditionalObjects And CheckUserDefinedFunctions

            Case OperationType.SPDrop, OperationType.SPExtPropDrop
                Return CheckSchemaForAdditionalObjects And CheckStoredProcs

            Case OperationType.TriggerDrop
                Return CheckSchemaForAdditionalObjects And CheckTriggers

            ' Membership changes are gated by CheckRoles only. A user can be removed from or added
            ' to a role even when CheckUsers is off.
            Case OperationType.UserDeleteFromRole
                Return CheckSchemaForAdditionalObjects And CheckRoles

            Case OperationType.UserCreateWithinRole
                Return CheckSchemaForMissingObjects And CheckRoles

            Case OperationType.UserAndRolePermissionsDiffer
                ' The combined permissions step needs three flags, so turning off either users or
                ' roles turns it off. The two steps below each need only their own category.
                Return CheckForPermissions And CheckUsers And CheckRoles

            Case OperationType.UserPermissionsDiffer
                Return CheckForPermissions And CheckUsers

            Case OperationType.RolePermissionsDiffer
                Return CheckForPermissions And CheckRoles

            Case OperationType.DefaultsDiffer, OperationType.DefaultExtPropDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckDefaults

            Case OperationType.RulesDiffer, OperationType.RuleExtPropDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckRules

            Case OperationType.UserDefinedDataTypesDiffer, OperationType.UDDTExtPropDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckUserDefinedDataTypes

            ' Each sub-object differ step for tables uses the same gate as the table-level differ
            ' steps above, except TablesDiffer, which also accepts the missing-objects mode.
            Case OperationType.ColumnsDiffer, OperationType.ChecksDiffer, _
                 OperationType.IndexesDiffer, OperationType.ForeignKeysDiffer, _
                 OperationType.KeysDiffer, OperationType.TableExtPropDiffer, OperationType.TableSubObjExtPropDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckTables

            Case OperationType.IndexOnViewDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckViews

            ' UDF extended-property differences and UDF differences use identical gates; they are
            ' listed as separate Cases with the same result.
            Case OperationType.UDFExtPropDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckUserDefinedFunctions

            Case OperationType.UDFsDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckUserDefinedFunctions

            Case OperationType.SPsDiffer, OperationType.SPExtPropDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckStoredProcs

            Case OperationType.TriggersDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckTriggers

            Case OperationType.ViewCreate, OperationType.IndexOnViewCreate, OperationType.ViewExtPropCreate
                Return CheckSchemaForMissingObjects And CheckViews

            Case OperationType.UDFCreate, OperationType.UDFExtPropCreate
                Return CheckSchemaForMissingObjects And CheckUserDefinedFunctions

            Case OperationType.SPCreate, OperationType.SPExtPropCreate
                Return CheckSchemaForMissingObjects And CheckStoredProcs

            Case OperationType.TriggerCreate
                Return CheckSchemaForMissingObjects And CheckTriggers

            Case OperationType.ViewExtPropDiffer
                Return CheckSchemaForDifferencesWithinObjects And CheckViews


            Case OperationType.ViewsDiffer
                ' If with three arguments evaluates only one branch. With
                ' CheckSchemaForDifferencesWithinObjects on, the result is CheckViews and the
                ' override is ignored. With it off, the result is the user setting alone, so views
                ' can still be compared for differences when the override is set. For example,
                ' differences off and override True gives True even when CheckViews is False.
                Return If(CheckSchemaForDifferencesWithinObjects, CheckViews, g_oUserSettings.OverRideCheckViewsForDifferences)

            Case OperationType.RetryingChanges, OperationType.RetryingChanges2
                ' Both retry passes depend on state rather than on settings: they run only while
                ' the retry dictionary holds at least one entry, and are skipped when it is empty.
                Return g_oDicRetryChangingObjects.Count <> 0

            Case OperationType.PermissionsTable
                ' Table, view, stored procedure and UDF permission steps combine
                ' CheckForPermissions with their category flag. PermissionsAll needs only the
                ' permissions mode.
                Return CheckForPermissions And CheckTables

            Case OperationType.PermissionsAll
                Return CheckForPermissions

            Case OperationType.PermissionsView
                Return CheckForPermissions And CheckViews

            Case OperationType.PermissionsStoredProc
                Return CheckForPermissions And CheckStoredProcs

            Case OperationType.PermissionsUDF
                Return CheckForPermissions And CheckUserDefinedFunctions

            Case OperationType.IndexesDuplicated, OperationType.ForeignKeysDuplicated
                ' Duplicate index and foreign key detection has its own mode flag, separate from
                ' the three schema modes, and applies only to tables.
                Return CheckForDuplicates And CheckTables

            Case OperationType.DataDrop
                ' Data steps use a separate set of mode flags for additional, changed and missing
                ' rows, together with CheckData, so schema and data comparison can be switched
                ' independently.
                Return CheckDataForAdditionalRows And CheckData

            Case OperationType.DataDiffer
                Return CheckDataForDifferencesWithinRows And CheckData

            Case OperationType.DataCreate
                Return CheckDataForMissingRows And CheckData

            Case OperationType.DataRelated
                ' This step depends only on whether the user settings ask for a target copy for a
                ' delta; no comparison flag is consulted.
                Return g_oUserSettings.CreatingTargetCopyForDelta

            Case OperationType.DBExtPropCreate
                ' Database-level extended properties have no category flag, so they follow the
                ' schema mode alone. With CheckSchemaForMissingObjects on, they are created even
                ' when every object category is off.
                Return CheckSchemaForMissingObjects

            Case OperationType.DBExtPropDiffer
                Return CheckSchemaForDifferencesWithinObjects

            Case OperationType.DBExtPropDrop
                Return CheckSchemaForAdditionalObjects

            Case OperationType.AggregateFunctionsAlter, OperationType.AggFuncExtPropDiffer
                ' Aggregate functions and their extended properties share one Case per mode, gated
                ' by CheckAggregateFunctions.
                Return CheckSchemaForDifferencesWithinObjects And CheckAggregateFunctions

            Case OperationType.AggregateFunctionsCreate, OperationType.AggFuncExtPropCreate
                Return CheckSchemaForMissingObjects And CheckAggregateFunctions

            Case OperationType.AggregateFunctionsDrop, OperationType.AggFuncExtPropDrop
                Return CheckSchemaForAdditionalObjects And CheckAggregateFunctions

            Case Else
                ' This covers every operation type not listed above, including ones with no
                ' create, drop or differ counterpart here, such as dropping a login.
                Return False

        End Select

    End Function

#End Region

#End Region

End Class
