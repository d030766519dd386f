' Drives one full compare-and-synchronise run between a source and a target database by calling
' ProcessAnOperation once per operation type, in a fixed order. Drops run before creates, schema
' changes before data steps, and extended properties last. Steps are gated by the compatibility
' level, by whether the target edition is SQL Azure, and by the user's check settings. Each step
' reports into a shared status variable, which is merged into the caller's status at the end. The
' helpers below pick the tables for the data check, run the queued trigger and foreign-key enable
' statements, and recreate missing keys, indexes and foreign keys.
Imports System.Data.sqlclient
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.RegexUtils
Imports Jalvaria.DBGhost.Common.XmlSupport
Imports System.Xml
Imports Jalvaria.DBGhost.Common.DeltaInformation
Imports Jalvaria.DBGhost.Common.Settings
Imports Jalvaria.DBGhost.Common.SyncSupport
Imports Jalvaria.DBGhost.Common.ObjectSupport
Imports Jalvaria.DBGhost.Features
Imports Jalvaria.DBGhost.Features.REDGateTeamCity
Imports Jalvaria.DBGhost.Features.DictionarySupport

Partial Public Class CompAndSync

    ''' <summary>
    ''' Runs every operation in the sync order and writes the merged status back into
    ''' CurrentOverallProcessStatus. The early exit after the column-rename check sets both that
    ''' parameter and the return value to Failed. Otherwise only the ByRef parameter is assigned at
    ''' the end, so callers should read the outcome from it. Moving a call can break dependencies:
    ''' TableDrop comes before TableCreate so that renamed tables are not blocked by an existing
    ''' object, and the data steps run before IndexCreate and ForeignKeyCreate.
    ''' </summary>
    Private Function ProcessAllOperations(ByRef CurrentOverallProcessStatus As ProcessStatus) As ProcessStatus
        'Create a collection of tables to analyse if any CheckSchemaForAdditionalTables is set 
        'to true to know if compare data is going to be able to take place or not - when
        'CheckSchemaForAdditionalTables is on and the target is empty a table needs to be 
        'added otherwise the data compare would not be done.
        Dim bTargetHasAtLeastOneTable As Boolean = True
        ' Set once TableCreate has run, so the CheckSchemaForMissingObjects block later does not
        ' create tables a second time.
        Dim bTablesCreated As Boolean
        ' Guards KeysNeedRenaming, which can be reached from three places. With this flag it runs
        ' at most once per call.
        Dim bKeysRenamed As Boolean
        ' Starts as Succeeded and is handed to every ProcessAnOperation call, then merged into the
        ' caller's status at the end of the method.
        Dim OverallProcessResult As ProcessStatus = ProcessStatus.Succeeded
        ' The settings below are applied to the instance taken from g_oCompareDatabases, so later
        ' calls in this class work with those options.
        mvarCompareDatabases = g_oCompareDatabases
        mvarCompareDatabases.DoingDeltaForPackagerPlus = DoingDeltaForPackagerPlus
        mvarCompareDatabases.IgnoreAnsiPadding = IgnoreAnsiPadding
        ' When changes are being made, the collation and ordinal-position options go to the change
        ' engine. Otherwise they go to the comparer, so only the object that acts in this mode
        ' receives them.
        If ChangeSetting = DBOperation.MakeChanges Then
            mvarAddDropChange.IgnoreCollations = IgnoreCollations
            mvarAddDropChange.CheckOrdinalPosition = CheckOrdinalPosition
        Else
            mvarCompareDatabases.IgnoreCollations = IgnoreCollations
            mvarCompareDatabases.CheckOrdinalPosition = CheckOrdinalPosition
        End If

        ' Both lookup dictionaries are filled before the first operation is processed.
        mvarCompareDatabases.FillTablesTypesInSourceAndTargetDictionary()
        FillExtraTablesDictionary()

        ProcessAnOperation(OperationType.LoginCreate, OverallProcessResult)

        ProcessAnOperation(OperationType.RenameColumns, OverallProcessResult)

        ' A separate status is used so that a failure in this step can be checked on its own
        ' before it is folded into OverallProcessResult.
        Dim iDetectPotentialColumnRenamesStatus As ProcessStatus = ProcessStatus.Succeeded
        ProcessAnOperation(OperationType.DetectPotentialColumnRenames, iDetectPotentialColumnRenamesStatus)
        ' A failure stops the run only when StopOnError is set and changes are being made. In
        ' every other case the failure is merged at the GetOverallProcessStatus call and
        ' processing continues.
        If iDetectPotentialColumnRenamesStatus = ProcessStatus.Failed Then
            If DetectPotentialColumnRenames.StopOnError And ChangeSetting = DBOperation.MakeChanges Then
                ' Stays False unless an event handler changes it. So with UpdateDBAutomatically
                ' set, no event is raised and the run stops as Failed.
                Dim bUpdateDBAnyway As Boolean = False
                'Ask the caller if the user wants to update db anyway, or not, before raising error now
                If Not UpdateDBAutomatically Then
                    ' Handlers get a new list filled from _colDifferences, so adding to or
                    ' removing from it does not change the class's own collection.
                    Dim oList As New List(Of String)
                    For Each item As String In _colDifferences
                        oList.Add(item)
                    Next
                    RaiseEvent PotentialColumnRenamesFound(bUpdateDBAnyway, oList)
                End If
                If Not bUpdateDBAnyway Then
                    CurrentOverallProcessStatus = ProcessStatus.Failed
                    ProcessAllOperations = ProcessStatus.Failed
                    Exit Function
                End If
            End If
        End If

        ' Folds the rename-detection result into the running status, so a non-stopping failure is
        ' still reported at the end.
        OverallProcessResult = GetOverallProcessStatus(iDetectPotentialColumnRenamesStatus, OverallProcessResult)

        ' Schema drops are attempted only at compatibility level 9 or above, the same gate used
        ' for the other schema-related steps below.
        If mvarlVersionCompatibility >= 9 Then
            ProcessAnOperation(OperationType.SchemaDrop, OverallProcessResult)
        End If
        ProcessAnOperation(OperationType.UserDelete, OverallProcessResult)
        ProcessAnOperation(OperationType.RoleDelete, OverallProcessResult)

        ProcessAnOperation(OperationType.UserDefinedDataTypesdrop, OverallProcessResult)

        If mvarlVersionCompatibility >= 11 Then
            ProcessAnOperation(OperationType.SequenceObjectDrop, OverallProcessResult)
        End If

        ' On SQL Azure, defaults and rules are skipped here, and their create steps below only
        ' produce a message.
        If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
            ProcessAnOperation(OperationType.DefaultDelete, OverallProcessResult)
            ProcessAnOperation(OperationType.RuleDrop, OverallProcessResult)
        End If
        ProcessAnOperation(OperationType.UserCreate, OverallProcessResult)
        ProcessAnOperation(OperationType.RoleCreate, OverallProcessResult)
        ' For SQL Azure the create operations are not processed. When one would be required,
        ' HandleSQLAzureMessages reports it instead, and OverallProcessResult is not passed to it.
        If mvarCompareDatabases.ServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
            If OperationIsRequired(OperationType.DefaultCreate) Then
                HandleSQLAzureMessages(OperationType.DefaultCreate, "The creation of Database Defaults are not supported in SQL Azure.")
            End If
            If OperationIsRequired(OperationType.RuleCreate) Then
                HandleSQLAzureMessages(OperationType.RuleCreate, "The creation of Database Rules are not supported in SQL Azure.")
            End If
        Else
            ProcessAnOperation(OperationType.DefaultCreate, OverallProcessResult)
            ProcessAnOperation(OperationType.RuleCreate, OverallProcessResult)
        End If
        If mvarlVersionCompatibility >= 9 Then
            ProcessAnOperation(OperationType.SchemaCreate, OverallProcessResult)

            If mvarCompareDatabases.ServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                If OperationIsRequired(OperationType.XMLSchemaCollectionCreate) Then
                    HandleSQLAzureMessages(OperationType.XMLSchemaCollectionCreate, "The creation of XML Schema Collections are not supported in SQL Azure.")
                End If
                If OperationIsRequired(OperationType.AssemblyCreate) Then
                    HandleSQLAzureMessages(OperationType.AssemblyCreate, "The creation of Assemblies are not supported in SQL Azure.")
                End If
            Else
                ProcessAnOperation(OperationType.XMLSchemaCollectionCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.AssemblyCreate, OverallProcessResult)
            End If

        End If
        ProcessAnOperation(OperationType.UserDefinedDataTypesCreate, OverallProcessResult)

        If mvarlVersionCompatibility >= 11 Then
            ProcessAnOperation(OperationType.SequenceObjectCreate, OverallProcessResult)
        End If

        'Drop DB Objects that have been renamed and need re-creating:
        'Drop first to avoid errors caused by object that exists already.
        ProcessAnOperation(OperationType.TableDrop, OverallProcessResult)
        ' The table check is taken before TableCreate runs, so it describes the target as it was.
        ' A False value later skips ColumnCreate and ColumnsDiffer at the end-of-schema step.
        If CheckSchemaForAdditionalObjects Then
            'Returns true if target database has no tables or false if one or more 
            'tables exist 
            'If db is missing one or more tables, create missing tables.
            bTargetHasAtLeastOneTable = mvarCompareDatabases.TargetDatabaseHasTables()
            ProcessAnOperation(OperationType.TableCreate, OverallProcessResult)
            ' Marks the table and key-rename work as done, so the CheckSchemaForMissingObjects
            ' block and the within-objects check below skip them.
            bTablesCreated = True
            '---------------------------------------------------------------
            ProcessAnOperation(OperationType.KeysNeedRenaming, OverallProcessResult)
            bKeysRenamed = True
        End If
        If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
            '---------------------------------------------------------------
            ProcessAnOperation(OperationType.FullTextIndexesDrop, OverallProcessResult)
            ProcessAnOperation(OperationType.FullTextCatalogDrop, OverallProcessResult)
        End If
        ' Constraints, keys and indexes are dropped before columns, because a column that a
        ' constraint or index still uses cannot be dropped.
        ProcessAnOperation(OperationType.CheckDrop, OverallProcessResult)
        ProcessAnOperation(OperationType.ForeignKeyDrop, OverallProcessResult)
        ProcessAnOperation(OperationType.KeyDrop, OverallProcessResult)
        ProcessAnOperation(OperationType.IndexDrop, OverallProcessResult)
        ProcessAnOperation(OperationType.ColumnDrop, OverallProcessResult)
        ProcessAnOperation(OperationType.ViewDrop, OverallProcessResult)
        ProcessAnOperation(OperationType.IndexOnViewDrop, OverallProcessResult)
        ProcessAnOperation(OperationType.UDFDrop, OverallProcessResult)
        ProcessAnOperation(OperationType.SPDrop, OverallProcessResult)
        ProcessAnOperation(OperationType.TriggerDrop, OverallProcessResult)
        If mvarlVersionCompatibility >= 9 Then
            ProcessAnOperation(OperationType.DDLTriggerDrop, OverallProcessResult)
        End If
        ProcessAnOperation(OperationType.UserDeleteFromRole, OverallProcessResult)
        If mvarlVersionCompatibility >= 9 Then
            If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
                ProcessAnOperation(OperationType.AssemblyDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.XMLSchemaCollectionDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerMessageTypesDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerContractsDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerQsDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerServicesDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerRoutesDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerRemoteSrvBindingsDrop, OverallProcessResult)
            End If
            ProcessAnOperation(OperationType.SynonymsDrop, OverallProcessResult)
            If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
                ProcessAnOperation(OperationType.PartitionSchemasDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.PartitionFunctionsDrop, OverallProcessResult)
            End If
            ProcessAnOperation(OperationType.AggregateFunctionsDrop, OverallProcessResult)
        End If
        '---------------------------------------------------------------
        ProcessAnOperation(OperationType.UserCreateWithinRole, OverallProcessResult)
        ' Per-user and per-role permission differences are handled here only at level 8 or below.
        ' Higher levels use PermissionsAll near the end.
        If mvarlVersionCompatibility <= 8 Then
            ProcessAnOperation(OperationType.UserPermissionsDiffer, OverallProcessResult)
            'User permissions.
            ProcessAnOperation(OperationType.RolePermissionsDiffer, OverallProcessResult)
        End If

        If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
            ProcessAnOperation(OperationType.DefaultsDiffer, OverallProcessResult)
            ProcessAnOperation(OperationType.RulesDiffer, OverallProcessResult)
        End If

        ProcessAnOperation(OperationType.UserDefinedDataTypesDiffer, OverallProcessResult)

        If mvarlVersionCompatibility >= 11 Then
            ProcessAnOperation(OperationType.SequenceObjectDiffer, OverallProcessResult)
        End If

        ' Key renaming runs here only if the additional-objects block above did not already do it.
        If bKeysRenamed = False Then
            If CheckSchemaForDifferencesWithinObjects Then
                ProcessAnOperation(OperationType.KeysNeedRenaming, OverallProcessResult)
                bKeysRenamed = True
            End If
        End If
        If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
            ProcessAnOperation(OperationType.FullTextCatalogAlter, OverallProcessResult)
        End If
        ProcessAnOperation(OperationType.ChecksDiffer, OverallProcessResult)
        ProcessAnOperation(OperationType.IndexesDiffer, OverallProcessResult)
        ProcessAnOperation(OperationType.KeysDiffer, OverallProcessResult)
        ProcessAnOperation(OperationType.ForeignKeysDiffer, OverallProcessResult)
        ' Index-on-view differences are left alone when the task is EncryptDatabase.
        If g_oUserSettings.Task <> ProcessTasks.EncryptDatabase Then
            ProcessAnOperation(OperationType.IndexOnViewDiffer, OverallProcessResult)
        End If
        If mvarlVersionCompatibility >= 9 Then
            If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
                ProcessAnOperation(OperationType.AssemblyDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.XMLSchemaCollectionDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerMessageTypesDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerContractsDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerQsDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerServicesDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerRoutesDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerRemoteSrvBindingsDiffer, OverallProcessResult)
            End If
            ProcessAnOperation(OperationType.SchemaDiffer, OverallProcessResult)
            ProcessAnOperation(OperationType.SynonymsDiffer, OverallProcessResult)
            If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
                ProcessAnOperation(OperationType.PartitionFunctionsDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.AggregateFunctionsAlter, OverallProcessResult)
            End If
        End If
        '---------------------------------------------------------------
        ProcessAnOperation(OperationType.SPsDiffer, OverallProcessResult)
        ProcessAnOperation(OperationType.TriggersDiffer, OverallProcessResult)
        If mvarlVersionCompatibility >= 9 Then
            ProcessAnOperation(OperationType.DDLTriggersDiffer, OverallProcessResult)
        End If

        '---------------------------------------------------------------
        ' Creates tables that were dropped outside of DBGhost
        If CheckSchemaForMissingObjects Then
            ' Tables are created here only if the additional-objects block did not already create
            ' them.
            If bTablesCreated = False Then
                'Returns true if target database has no tables or false if one or more
                'tables exist 
                'If db is missing one or more tables, create missing tables.
                bTargetHasAtLeastOneTable = mvarCompareDatabases.TargetDatabaseHasTables()
                ProcessAnOperation(OperationType.TableCreate, OverallProcessResult)
                bTablesCreated = True
                If bKeysRenamed = False Then
                    'Only rename keys if Delta is not being done to the target database.
                    If bKeysRenamed = False And Not Task = ProcessTasks.CopyDatabase And Not g_oUserSettings.CreatingTargetCopyForDelta Then
                        ProcessAnOperation(OperationType.KeysNeedRenaming, OverallProcessResult)
                        bKeysRenamed = True
                    End If
                End If
            End If
        End If
        If mvarCompareDatabases.ServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
            If OperationIsRequired(OperationType.FullTextCatalogCreate) Then
                HandleSQLAzureMessages(OperationType.FullTextCatalogCreate, "The creation of Full Text Catalogs are not supported in SQL Azure.")
            End If
        Else
            ProcessAnOperation(OperationType.FullTextCatalogCreate, OverallProcessResult)
        End If
        ' Column creation and column differences need tables in the target. With no tables,
        ' TableCreate above has already built them in full from the source.
        If bTargetHasAtLeastOneTable = True Then
            'Create columns that exist in source but not in target.
            ProcessAnOperation(OperationType.ColumnCreate, OverallProcessResult)
            ProcessAnOperation(OperationType.ColumnsDiffer, OverallProcessResult)
        End If
        ProcessAnOperation(OperationType.ViewCreate, OverallProcessResult)
        ProcessAnOperation(OperationType.IndexOnViewCreate, OverallProcessResult)
        If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
            ProcessAnOperation(OperationType.FullTextIndexesAlter, OverallProcessResult)
        End If
        If mvarlVersionCompatibility >= 9 Then
            If mvarCompareDatabases.ServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                ' If any of the six Service Broker creates is required on SQL Azure, a single
                ' message is raised under ServiceBrokerQsCreate.
                If OperationIsRequired(OperationType.ServiceBrokerMessageTypesCreate) Or OperationIsRequired(OperationType.ServiceBrokerContractsCreate) Or OperationIsRequired(OperationType.ServiceBrokerQsCreate) Or OperationIsRequired(OperationType.ServiceBrokerServicesCreate) Or OperationIsRequired(OperationType.ServiceBrokerRoutesCreate) Or OperationIsRequired(OperationType.ServiceBrokerRemoteSrvBindingsCreate) Then
                    HandleSQLAzureMessages(OperationType.ServiceBrokerQsCreate, "The creation of Service Broker objects are not supported in SQL Azure.")
                End If
            Else
                ProcessAnOperation(OperationType.ServiceBrokerMessageTypesCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerContractsCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerQsCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerServicesCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerRoutesCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.ServiceBrokerRemoteSrvBindingsCreate, OverallProcessResult)
            End If

            ProcessAnOperation(OperationType.SynonymsCreate, OverallProcessResult)

            If mvarCompareDatabases.ServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                If OperationIsRequired(OperationType.PartitionFunctionsCreate) Or OperationIsRequired(OperationType.PartitionSchemasCreate) Then
                    HandleSQLAzureMessages(OperationType.PartitionFunctionsCreate, "The creation of Partition Functions and Schemas are not supported in SQL Azure.")
                End If
            Else
                ProcessAnOperation(OperationType.PartitionFunctionsCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.PartitionSchemasCreate, OverallProcessResult)
            End If

            ProcessAnOperation(OperationType.AggregateFunctionsCreate, OverallProcessResult)
        End If
        ProcessAnOperation(OperationType.SPCreate, OverallProcessResult)
        ' And binds tighter than Or here, so this reads as (FireTriggersOnDataActions And
        ' CheckData) Or Not CheckData. For example, with CheckData True and
        ' FireTriggersOnDataActions False, the test is False, and triggers are created only after
        ' the data steps.
        If FireTriggersOnDataActions And CheckData Or Not CheckData Then
            ProcessAnOperation(OperationType.TriggerCreate, OverallProcessResult)
        End If
        ProcessAnOperation(OperationType.ViewsDiffer, OverallProcessResult)
        ProcessAnOperation(OperationType.UDFCreate, OverallProcessResult)
        ProcessAnOperation(OperationType.UDFsDiffer, OverallProcessResult)
        If mvarlVersionCompatibility >= 9 Then
            ProcessAnOperation(OperationType.DDLTriggerCreate, OverallProcessResult)
        End If
        '---------------------------------------------------------------
        ProcessAnOperation(OperationType.RetryingChanges, OverallProcessResult)
        '-----------------------------------------------------------------------
        If mvarlVersionCompatibility >= 9 Then
            ' From level 9 up, all permissions are handled in one operation. Below that, they are
            ' handled per object kind.
            ProcessAnOperation(OperationType.PermissionsAll, OverallProcessResult)
        Else
            ProcessAnOperation(OperationType.PermissionsTable, OverallProcessResult)
            ProcessAnOperation(OperationType.PermissionsView, OverallProcessResult)
            ProcessAnOperation(OperationType.PermissionsStoredProc, OverallProcessResult)
            ProcessAnOperation(OperationType.PermissionsUDF, OverallProcessResult)
        End If
        '-----------------------------------------------------------------------
        If CheckData Then
            If CheckDataForDifferencesWithinRows = True Or CheckDataForAdditionalRows = True Then
                ProcessAnOperation(OperationType.KeyCreate, OverallProcessResult)
            End If
            ' The comparison scenario is set before any table list is built or any data operation
            ' runs.
            DataComparisonScenarioSet()

            'To improve performance, dynamically create a collection of 
            ' tables that have data so that only those tables have the data check done.
            If DynamicallySelTablesForDataCheck Then DynamicallyCreateTableDataCol()
            ' New lists are created for each data pass. ReEnableTriggersAndForeignKeys replays and
            ' empties whatever the data steps add to them. It is only called when CheckData is
            ' set, and so only after these lists exist.
            g_EnableTriggerStatements = New List(Of String)
            g_EnableForeignKeyStatements = New List(Of String)

            ' The four data operations run only when at least one table is listed for comparison.
            If g_oUserSettings.GetTablesToCompare.Count <> 0 Then
                ProcessAnOperation(OperationType.DataDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.DataDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.DataCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.DataRelated, OverallProcessResult)
            End If

            'Re-enable triggers and foreign keys when data is being compared
            ReEnableTriggersAndForeignKeys()

            ' If triggers were held back at the earlier TriggerCreate step, they are created now,
            ' after the data has been synchronised, so they do not fire during it.
            If Not FireTriggersOnDataActions Then ProcessAnOperation(OperationType.TriggerCreate, OverallProcessResult)
            If CheckDataForDifferencesWithinRows = True Or CheckDataForAdditionalRows = True Then
                'Create indexes after data so that more data is not dropped
                'than expected during data synchronisation.
                ProcessAnOperation(OperationType.IndexCreate, OverallProcessResult)
                'Create missing foreign keys
                ProcessAnOperation(OperationType.ForeignKeyCreate, OverallProcessResult)
            Else
                ' When rows are not being compared, missing keys, indexes and foreign keys are
                ' still recreated, so that schema changes do not leave them missing.
                CheckForMissingKeysIndexes(OverallProcessResult)
            End If
            ProcessAnOperation(OperationType.CheckCreate, OverallProcessResult)
        Else
            CheckForMissingKeysIndexes(OverallProcessResult)
            ProcessAnOperation(OperationType.CheckCreate, OverallProcessResult)
        End If
        ' Clearing the flag before TablesDiffer means only a non-empty retry dictionary can set it
        ' again below.
        If CheckTables = True Then
            g_bRecheckForMissingFKs = False
        End If
        ProcessAnOperation(OperationType.TablesDiffer, OverallProcessResult)
        If mvarCompareDatabases.ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
            ProcessAnOperation(OperationType.FullTextIndexesCreate, OverallProcessResult)
        End If
        '---------------------------------------------------------------
        'Third time checking the retry code to check for fulltext indexes
        'which fail when created for the first time.
        If g_oDicRetryChangingObjects.Count <> 0 Then g_bRecheckForMissingFKs = True
        ProcessAnOperation(OperationType.RetryingChanges2, OverallProcessResult)
        '-----------------------------------------------------------------------
        'Re-enable triggers and foreign keys when data is being compared
        If CheckData Then ReEnableTriggersAndForeignKeys()
        'Forces checking for missing foreign keys in tables once again
        If g_bRecheckForMissingFKs Then
            ' The recheck repeats the key, index and foreign-key creation and TablesDiffer, and
            ' only when missing objects are being checked.
            If CheckSchemaForMissingObjects = True Then
                CheckForMissingKeysIndexes(OverallProcessResult)
                If CheckTables = True Then
                    g_bRecheckForMissingFKs = False
                End If
                ProcessAnOperation(OperationType.TablesDiffer, OverallProcessResult)
            End If
        End If
        'Check for duplicated indexes or foreign keys
        ProcessAnOperation(OperationType.IndexesDuplicated, OverallProcessResult)
        ProcessAnOperation(OperationType.ForeignKeysDuplicated, OverallProcessResult)
        ' Show all errors that happen in extended properties
        mvarShowAllErrors = True
        If ExcludeExtendedProperties = False Then
            If mvarCompareDatabases.ServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                ' On SQL Azure only DBExtPropCreate is checked for a message. None of the other
                ' extended-property steps are processed there.
                If OperationIsRequired(OperationType.DBExtPropCreate) Then
                    HandleSQLAzureMessages(OperationType.DBExtPropCreate, "Extended properties are not supported in SQL Azure.")
                End If
            Else
                ' Extended properties are created first, then updated, then dropped, each in the
                ' same object order.
                ProcessAnOperation(OperationType.DBExtPropCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.RuleExtPropCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.DefaultExtPropCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.UDDTExtPropCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.TableExtPropCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.TableSubObjExtPropCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.ViewExtPropCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.UDFExtPropCreate, OverallProcessResult)
                If mvarlVersionCompatibility >= 11 Then
                    ProcessAnOperation(OperationType.SequenceObjectExtPropCreate, OverallProcessResult)
                End If
                If mvarlVersionCompatibility >= 9 Then
                    ProcessAnOperation(OperationType.AggFuncExtPropCreate, OverallProcessResult)
                End If
                ProcessAnOperation(OperationType.SPExtPropCreate, OverallProcessResult)
                ProcessAnOperation(OperationType.DBExtPropDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.RuleExtPropDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.DefaultExtPropDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.UDDTExtPropDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.TableExtPropDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.TableSubObjExtPropDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.ViewExtPropDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.UDFExtPropDiffer, OverallProcessResult)
                If mvarlVersionCompatibility >= 11 Then
                    ProcessAnOperation(OperationType.SequenceObjectExtPropDiffer, OverallProcessResult)
                End If
                If mvarlVersionCompatibility >= 9 Then
                    ProcessAnOperation(OperationType.AggFuncExtPropDiffer, OverallProcessResult)
                End If
                ProcessAnOperation(OperationType.SPExtPropDiffer, OverallProcessResult)
                ProcessAnOperation(OperationType.DBExtPropDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.RuleExtPropDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.DefaultExtPropDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.UDDTExtPropDrop, OverallProcessResult)
                If mvarlVersionCompatibility >= 11 Then
                    ProcessAnOperation(OperationType.SequenceObjectExtPropDrop, OverallProcessResult)
                End If
                If mvarlVersionCompatibility >= 9 Then
                    ProcessAnOperation(OperationType.AggFuncExtPropDrop, OverallProcessResult)
                End If
                ProcessAnOperation(OperationType.TableExtPropDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.TableSubObjExtPropDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.ViewExtPropDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.UDFExtPropDrop, OverallProcessResult)
                ProcessAnOperation(OperationType.SPExtPropDrop, OverallProcessResult)
            End If
        End If

        ' Merges this run's result into the status the caller passed in, which is the value the
        ' caller reads.
        CurrentOverallProcessStatus = GetOverallProcessStatus(OverallProcessResult, CurrentOverallProcessStatus)
    End Function

    ''' <summary>
    ''' Rebuilds the table compare list from the tables the comparer reports as holding data. An
    ''' empty or null DataTableFilter adds every such table. Otherwise only names matching the
    ''' regular expression are added. For example, with tables A and B holding data and a filter
    ''' that matches only A, the list ends up containing just A.
    ''' </summary>
    Private Sub DynamicallyCreateTableDataCol()
        Dim colTables As List(Of String)
        Dim sTable As String

        ' The list is fetched before the existing collection is cleared. If no table qualifies,
        ' the collection is left empty after the clear.
        colTables = mvarCompareDatabases.GetTablesWithData()
        'Add the tables with data into the table collection and tag them as data checks.
        ClearTablesToCompareCollection()
        'Add table names to the table collection and set all tables to "Data Check".
        If String.IsNullOrEmpty(DataTableFilter) Then
            For Each sTable In colTables
                AddTableToCompare(sTable)
            Next
        Else
            For Each sTable In colTables
                If JalvariaRegex.IsMatch(sTable, DataTableFilter) Then
                    AddTableToCompare(sTable)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replays the queued enable statements against the target, triggers first and then foreign
    ''' keys, only when changes are being made. Otherwise nothing runs and the lists are kept.
    ''' </summary>
    Private Sub ReEnableTriggersAndForeignKeys()
        Dim ErrorMessage As String = String.Empty
        If ChangeSetting = DBOperation.MakeChanges Then
            For Each sTriggerStatement As String In g_EnableTriggerStatements
                ' A failed statement throws with the server's error text. The remaining statements
                ' are not run, and the list is not cleared.
                If mvarTSQL.ExecuteNoRs(TSQL.Server.Target, sTriggerStatement, ErrorMessage) = False Then Throw New Exception(ErrorMessage)
                ' Each statement that succeeds is also recorded through CaptureSQL, so it appears
                ' in the captured change script.
                mvarAddDropChange.CaptureSQL(String.Empty, sTriggerStatement, True)
            Next
            ' Clearing after the loop stops a later call from running the same statements again.
            g_EnableTriggerStatements.Clear()

            For Each sForeignKeyStatement As String In g_EnableForeignKeyStatements
                If mvarTSQL.ExecuteNoRs(TSQL.Server.Target, sForeignKeyStatement, ErrorMessage) = False Then Throw New Exception(ErrorMessage)
                mvarAddDropChange.CaptureSQL(String.Empty, sForeignKeyStatement, True)
            Next
            g_EnableForeignKeyStatements.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Recreates any missing keys, indexes and foreign keys in that order. A foreign key must
    ''' reference an existing primary or unique key, so keys come first.
    ''' </summary>
    Private Sub CheckForMissingKeysIndexes(ByRef OverallProcessResult As ProcessStatus)
        'When indexes or keys are switching from unique to non-unique and vice-versa
        'within the same table but one of them has PrimaryKey = true, then the code was
        'dropping the primary key in which it is used and then recreating it.
        'This was dropping the data in the table when data differences were being compared
        'in that space of time.  So, this block of code makes sure
        'missing keys are being recreated and avoids data dropping.
        ProcessAnOperation(OperationType.KeyCreate, OverallProcessResult)
        ProcessAnOperation(OperationType.IndexCreate, OverallProcessResult)
        ProcessAnOperation(OperationType.ForeignKeyCreate, OverallProcessResult)
    End Sub

    '******************************************************************************************
    '******************************************************************************************
    '** Variable: TablesThatCanBeRebuilt
    '** Type: List
    '** Description: Holds the tables that can be rebuilt during an encrypt command
    '******************************************************************************************
    Public Property TablesThatCanBeRebuilt() As List(Of String)
        Get
            ' The list is kept in g_oUserSettings, so reading and writing it here goes to the
            ' shared settings object.
            Return g_oUserSettings.TablesThatCanBeRebuilt
        End Get
        Set(ByVal Value As List(Of String))
            g_oUserSettings.TablesThatCanBeRebuilt = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwards the text to ReportMessage, so external callers can add to the same message output
    ''' the operations use.
    ''' </summary>
    Public Sub WriteLog(ByVal message As String)
        ReportMessage(message)
    End Sub
End Class
