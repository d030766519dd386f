' Decides whether the source and target databases differ for one synchronisation step, and returns
' the names of the differing objects through a by-reference collection. Most operations go to a
' "No…" check on the mvarCompareDatabases comparer, which answers whether nothing differs. Column
' renames, role membership and retries are instead answered by calls that do not go through the
' comparer. The resulting names are then narrowed by the user's object filter from
' g_oUserSettings. Finally the answer is inverted, so the caller gets True when differences
' remain.
Option Strict On
Option Explicit On

Imports Jalvaria.DBGhost.Common

Partial Public Class CompAndSync

    ''' <summary>
    ''' Takes one OperationType and returns True when that operation has differences to act on.
    ''' colDifferences is ByRef because branches may replace it: RenameColumns assigns a new
    ''' collection, and the combined permissions branch assigns the result of SortOutCollection.
    ''' Callers must therefore read the list from their own variable after the call. After
    ''' filtering, the flag and the list agree in one direction only. An emptied list forces "no
    ''' differences", but a non-empty list does not by itself force "differences".
    ''' </summary>
    Private Function CompareOperationFindsDifferences( _
            ByVal DBOperation As OperationType, _
            ByRef colDifferences As Collection) As Boolean

        ' Holds the comparer-style answer, where True means nothing differs. It starts False, so
        ' an OperationType that matches no Case below leaves colDifferences as passed in and the
        ' function reports differences.
        Dim boolNoDifferences As Boolean
        Dim strObjectName As String
        Dim counter As Integer
        Dim strObjectFullName As String
        ' Filled from DetectPotentialColumnRenames and walked only in the RenameColumns case; each
        ' item supplies the schema, table, old column name and new column name.
        Dim ptrColumnsToRename As ColumnToRename
        Dim detectPotCRen As DetectPotentialColumnRenamesStructure
        ' Scratch collection for the user-permission half of UserAndRolePermissionsDiffer. It is
        ' kept apart so the role results already in colDifferences are not overwritten.
        Dim oColl As Collection

        ' Each Case maps one OperationType to one check. Create and Drop (or Delete) pairs reuse
        ' the same Missing method and differ only in its Boolean argument: True in the create
        ' case, False in the drop case. Differ and Alter cases call the separate Differ method.
        Select Case DBOperation
            Case OperationType.AggregateFunctionsCreate
                boolNoDifferences = mvarCompareDatabases.NoAggregateFunctionsMissing(colDifferences, True)
            Case OperationType.AggregateFunctionsAlter
                boolNoDifferences = mvarCompareDatabases.NoAggregateFunctionsDiffer(colDifferences)
            Case OperationType.AggregateFunctionsDrop
                boolNoDifferences = mvarCompareDatabases.NoAggregateFunctionsMissing(colDifferences, False)
            Case OperationType.DetectPotentialColumnRenames
                ' The comparer reports potential renames here. The RenameColumns case below does
                ' not call the comparer; it builds its own list from DetectPotentialColumnRenames.
                boolNoDifferences = mvarCompareDatabases.NoPotentialColumnRenamesExist(colDifferences)
            Case OperationType.RenameColumns
                ' Whatever collection the caller passed is discarded. Each planned rename becomes
                ' one four-part bracketed entry in a fresh collection.
                colDifferences = New Collection
                detectPotCRen = DetectPotentialColumnRenames
                For Each ptrColumnsToRename In detectPotCRen.ColumnsToRename
                    ' For schema dbo, table Orders, old column Cust and new column CustomerId, the
                    ' entry is [dbo].[Orders].[Cust].[CustomerId]. The object filter further down
                    ' is matched against this whole string.
                    colDifferences.Add("[" & ptrColumnsToRename.Schema & "].[" & ptrColumnsToRename.TableName _
                                        & "].[" & ptrColumnsToRename.OldColumnName & "].[" _
                                        & ptrColumnsToRename.NewColumnName & "]")
                Next
                ' The only test in this case is the count. With nothing to rename the list is
                ' empty and the result is "no differences".
                boolNoDifferences = colDifferences.Count = 0
            Case OperationType.LoginCreate
                ' Logins have only this create case in the Select; no drop or differ operation for
                ' logins is handled here.
                boolNoDifferences = mvarCompareDatabases.NoLoginsMissing(colDifferences, True)
            Case OperationType.FullTextIndexesAlter
                boolNoDifferences = mvarCompareDatabases.NoFullTextIndexesDiffer(colDifferences)
            Case OperationType.FullTextIndexesCreate
                boolNoDifferences = mvarCompareDatabases.NoFullTextIndexesMissing(colDifferences, True)
            Case OperationType.FullTextIndexesDrop
                boolNoDifferences = mvarCompareDatabases.NoFullTextIndexesMissing(colDifferences, False)
            Case OperationType.FullTextCatalogAlter
                boolNoDifferences = mvarCompareDatabases.NoFullTextCatalogsDiffer(colDifferences)
            Case OperationType.FullTextCatalogCreate
                boolNoDifferences = mvarCompareDatabases.NoFullTextCatalogsMissing(colDifferences, True)
            Case OperationType.FullTextCatalogDrop
                boolNoDifferences = mvarCompareDatabases.NoFullTextCatalogsMissing(colDifferences, False)
            Case OperationType.PartitionFunctionsCreate
                boolNoDifferences = mvarCompareDatabases.NoPartitionFunctionsMissing(colDifferences, True)
            Case OperationType.PartitionFunctionsDiffer
                boolNoDifferences = mvarCompareDatabases.NoPartitionFunctionsDiffer(colDifferences)
            Case OperationType.PartitionFunctionsDrop
                boolNoDifferences = mvarCompareDatabases.NoPartitionFunctionsMissing(colDifferences, False)
            Case OperationType.PartitionSchemasCreate
                boolNoDifferences = mvarCompareDatabases.NoPartitionSchemasMissing(colDifferences, True)
            Case OperationType.PartitionSchemasDiffer
                boolNoDifferences = mvarCompareDatabases.NoPartitionSchemasDiffer(colDifferences)
            Case OperationType.PartitionSchemasDrop
                boolNoDifferences = mvarCompareDatabases.NoPartitionSchemasMissing(colDifferences, False)
            Case OperationType.SynonymsCreate
                boolNoDifferences = mvarCompareDatabases.NoSynonymsMissing(colDifferences, True)
            Case OperationType.SynonymsDiffer
                boolNoDifferences = mvarCompareDatabases.NoSynonymsDiffer(colDifferences)
            Case OperationType.SynonymsDrop
                boolNoDifferences = mvarCompareDatabases.NoSynonymsMissing(colDifferences, False)
            Case OperationType.ServiceBrokerRemoteSrvBindingsCreate
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerRemoteSrvBindingsMissing(colDifferences, True)
            Case OperationType.ServiceBrokerRemoteSrvBindingsDiffer
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerRemoteSrvBindingsDiffer(colDifferences)
            Case OperationType.ServiceBrokerRemoteSrvBindingsDrop
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerRemoteSrvBindingsMissing(colDifferences, False)
            Case OperationType.ServiceBrokerRoutesCreate
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerRoutesMissing(colDifferences, True)
            Case OperationType.ServiceBrokerRoutesDiffer
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerRoutesDiffer(colDifferences)
            Case OperationType.ServiceBrokerRoutesDrop
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerRoutesMissing(colDifferences, False)
            Case OperationType.ServiceBrokerServicesCreate
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerServicesMissing(colDifferences, True)
            Case OperationType.ServiceBrokerServicesDiffer
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerServicesDiffer(colDifferences)
            Case OperationType.ServiceBrokerServicesDrop
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerServicesMissing(colDifferences, False)
            Case OperationType.ServiceBrokerQsCreate
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerQsMissing(colDifferences, True)
            Case OperationType.ServiceBrokerQsDiffer
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerQsDiffer(colDifferences)
            Case OperationType.ServiceBrokerQsDrop
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerQsMissing(colDifferences, False)
            Case OperationType.ServiceBrokerContractsCreate
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerContractsMissing(colDifferences, True)
            Case OperationType.ServiceBrokerContractsDiffer
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerContractsDiffer(colDifferences)
            Case OperationType.ServiceBrokerContractsDrop
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerContractsMissing(colDifferences, False)
            Case OperationType.ServiceBrokerMessageTypesCreate
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerMessageTypesMissing(colDifferences, True)
            Case OperationType.ServiceBrokerMessageTypesDiffer
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerMessageTypesDiffer(colDifferences)
            Case OperationType.ServiceBrokerMessageTypesDrop
                boolNoDifferences = mvarCompareDatabases.NoServiceBrokerMessageTypesMissing(colDifferences, False)
            Case OperationType.XMLSchemaCollectionCreate
                boolNoDifferences = mvarCompareDatabases.NoXMLSchemaCollectionsMissing(colDifferences, True)
            Case OperationType.XMLSchemaCollectionDiffer
                boolNoDifferences = mvarCompareDatabases.NoXMLSchemaCollectionsDiffer(colDifferences)
            Case OperationType.XMLSchemaCollectionDrop
                boolNoDifferences = mvarCompareDatabases.NoXMLSchemaCollectionsMissing(colDifferences, False)
            Case OperationType.AssemblyDiffer
                boolNoDifferences = mvarCompareDatabases.NoAssembliesDiffer(colDifferences)
            Case OperationType.AssemblyDrop
                boolNoDifferences = mvarCompareDatabases.NoAssembliesMissing(colDifferences, False)
            Case OperationType.AssemblyCreate
                boolNoDifferences = mvarCompareDatabases.NoAssembliesMissing(colDifferences, True)
            Case OperationType.SchemaCreate
                boolNoDifferences = mvarCompareDatabases.NoSchemasMissing(colDifferences, True)
            Case OperationType.SchemaDrop
                boolNoDifferences = mvarCompareDatabases.NoSchemasMissing(colDifferences, False)
            Case OperationType.SchemaDiffer
                boolNoDifferences = mvarCompareDatabases.NoSchemasDiffer(colDifferences)
            Case OperationType.UserCreate
                boolNoDifferences = mvarCompareDatabases.NoUsersMissing(colDifferences, True)
            Case OperationType.UserDelete
                boolNoDifferences = mvarCompareDatabases.NoUsersMissing(colDifferences, False)
            Case OperationType.RoleCreate
                boolNoDifferences = mvarCompareDatabases.NoRolesMissing(colDifferences, True)
            Case OperationType.RoleDelete
                boolNoDifferences = mvarCompareDatabases.NoRolesMissing(colDifferences, False)
            Case OperationType.RuleCreate
                boolNoDifferences = mvarCompareDatabases.NoRulesMissing(colDifferences, True)
            Case OperationType.RuleDrop
                boolNoDifferences = mvarCompareDatabases.NoRulesMissing(colDifferences, False)
            Case OperationType.SequenceObjectCreate
                boolNoDifferences = mvarCompareDatabases.NoSequencesMissing(colDifferences, True)
            Case OperationType.SequenceObjectDrop
                boolNoDifferences = mvarCompareDatabases.NoSequencesMissing(colDifferences, False)
            Case OperationType.SequenceObjectDiffer
                ' The second argument is a Boolean worked out on the spot. It is True only when
                ' ChangeSetting equals RptDifferencesOnly, and False for every other change
                ' setting.
                boolNoDifferences = mvarCompareDatabases.NoSequencesDiffer(colDifferences, ChangeSetting = CompAndSync.DBOperation.RptDifferencesOnly)
            Case OperationType.DefaultDelete
                boolNoDifferences = mvarCompareDatabases.NoDefaultsMissing(colDifferences, False)
            Case OperationType.DefaultCreate
                boolNoDifferences = mvarCompareDatabases.NoDefaultsMissing(colDifferences, True)
            Case OperationType.UserDefinedDataTypesCreate
                boolNoDifferences = mvarCompareDatabases.NoUDDTsMissing(colDifferences, True)
            Case OperationType.UserDefinedDataTypesdrop
                boolNoDifferences = mvarCompareDatabases.NoUDDTsMissing(colDifferences, False)
            Case OperationType.UserDefinedDataTypesDiffer
                boolNoDifferences = mvarCompareDatabases.NoUDDTsDiffer(colDifferences)
            Case OperationType.TableDrop
                boolNoDifferences = mvarCompareDatabases.NoTablesMissing(colDifferences, False)
            Case OperationType.TableCreate
                boolNoDifferences = mvarCompareDatabases.NoTablesMissing(colDifferences, True)
            Case OperationType.TablesDiffer
                boolNoDifferences = mvarCompareDatabases.NoTablesDiffer(colDifferences)
            Case OperationType.KeysNeedRenaming
                boolNoDifferences = mvarCompareDatabases.NoKeysToBeRenamed(colDifferences)
            Case OperationType.CheckDrop
                boolNoDifferences = mvarCompareDatabases.NoChecksMissing(colDifferences, False)
            Case OperationType.ForeignKeyDrop
                boolNoDifferences = mvarCompareDatabases.NoFKsMissing(colDifferences, False)
            Case OperationType.KeyDrop
                boolNoDifferences = mvarCompareDatabases.NoKeysMissing(colDifferences, False)
            Case OperationType.IndexDrop
                ' Index Missing checks take a third flag. It is True in the IndexDrop and
                ' IndexCreate cases and False in the IndexOnViewDrop and IndexOnViewCreate cases,
                ' so one comparer method serves both groups.
                boolNoDifferences = mvarCompareDatabases.NoIndexesMissing(colDifferences, False, True)
            Case OperationType.ColumnDrop
                boolNoDifferences = mvarCompareDatabases.NoColumnsMissing(colDifferences, False, "")
            Case OperationType.ViewDrop
                boolNoDifferences = mvarCompareDatabases.NoViewsMissing(colDifferences, False)
            Case OperationType.IndexOnViewDrop
                boolNoDifferences = mvarCompareDatabases.NoIndexesMissing(colDifferences, False, False)
            Case OperationType.UDFDrop
                boolNoDifferences = mvarCompareDatabases.NoUDFsMissing(colDifferences, False)
            Case OperationType.SPDrop
                boolNoDifferences = mvarCompareDatabases.NoSPsMissing(colDifferences, False)
            Case OperationType.TriggerDrop
                boolNoDifferences = mvarCompareDatabases.NoTriggersMissing(colDifferences, False)
            Case OperationType.DDLTriggerDrop
                boolNoDifferences = mvarCompareDatabases.NoDDLTriggersMissing(colDifferences, False)
            Case OperationType.UserDeleteFromRole
                ' Role membership is answered by GetDifferencesInRoles rather than by the
                ' comparer. False here and True in the next case match the delete-from-role and
                ' create-within-role operations.
                boolNoDifferences = GetDifferencesInRoles(colDifferences, False)
            Case OperationType.UserCreateWithinRole
                boolNoDifferences = GetDifferencesInRoles(colDifferences, True)
            Case OperationType.UserAndRolePermissionsDiffer
                ' Combines the two checks that RolePermissionsDiffer (True) and
                ' UserPermissionsDiffer (False) run separately. The True check runs first and
                ' fills colDifferences.
                boolNoDifferences = mvarCompareDatabases.NoUserAndRolePermissionsDiffer(colDifferences, True)
                ' When the first check found nothing, the False check alone decides the result and
                ' supplies the list.
                If boolNoDifferences Then
                    boolNoDifferences = mvarCompareDatabases.NoUserAndRolePermissionsDiffer(colDifferences, False)
                Else
                    ' Differences already exist here, so the result stays False whatever the
                    ' second check says. Its return value is discarded; only its list is used.
                    ' oColl is reset to Nothing and then read with Count, so this relies on the
                    ' comparer assigning a collection to it.
                    oColl = Nothing
                    mvarCompareDatabases.NoUserAndRolePermissionsDiffer(oColl, False)
                    If oColl.Count <> 0 Then
                        ' Appends each entry from the second check after the first check's
                        ' entries. colDifferences is then replaced with the collection
                        ' SortOutCollection returns. If the second check produced nothing, the
                        ' first list is left as returned and does not pass through
                        ' SortOutCollection.
                        For Each strObjectName In oColl
                            colDifferences.Add(strObjectName)
                        Next
                        colDifferences = mvarCompareDatabases.SortOutCollection(colDifferences)
                    End If
                End If
            Case OperationType.RolePermissionsDiffer
                boolNoDifferences = mvarCompareDatabases.NoUserAndRolePermissionsDiffer(colDifferences, True)
            Case OperationType.UserPermissionsDiffer
                boolNoDifferences = mvarCompareDatabases.NoUserAndRolePermissionsDiffer(colDifferences, False)
            Case OperationType.DefaultsDiffer
                boolNoDifferences = mvarCompareDatabases.NoDefaultsDiffer(colDifferences)
            Case OperationType.RulesDiffer
                boolNoDifferences = mvarCompareDatabases.NoRulesDiffer(colDifferences)
            Case OperationType.ColumnsDiffer
                boolNoDifferences = mvarCompareDatabases.NoColumnsDiffer(colDifferences)
            Case OperationType.ChecksDiffer
                boolNoDifferences = mvarCompareDatabases.NoChecksDiffer(colDifferences)
            Case OperationType.IndexesDiffer
                ' NoIndexesDiffer is called with (True, False) here, (True, True) for KeysDiffer
                ' and (False, False) for IndexOnViewDiffer. The second flag is False only in the
                ' view case, and the third is True only in the keys case.
                boolNoDifferences = mvarCompareDatabases.NoIndexesDiffer(colDifferences, True, False)
            Case OperationType.KeysDiffer
                boolNoDifferences = mvarCompareDatabases.NoIndexesDiffer(colDifferences, True, True)
            Case OperationType.ForeignKeysDiffer
                boolNoDifferences = mvarCompareDatabases.NoFKsDiffer(colDifferences)
            Case OperationType.IndexOnViewDiffer
                boolNoDifferences = mvarCompareDatabases.NoIndexesDiffer(colDifferences, False, False)
            Case OperationType.UDFsDiffer
                boolNoDifferences = mvarCompareDatabases.NoUDFsDiffer(colDifferences)
            Case OperationType.SPsDiffer
                boolNoDifferences = mvarCompareDatabases.NoSPsDiffer(colDifferences, False)
            Case OperationType.TriggersDiffer
                boolNoDifferences = mvarCompareDatabases.NoTriggersDiffer(colDifferences)
            Case OperationType.DDLTriggersDiffer
                boolNoDifferences = mvarCompareDatabases.NoDDLTriggersDiffer(colDifferences)
            Case OperationType.ColumnCreate
                boolNoDifferences = mvarCompareDatabases.NoColumnsMissing(colDifferences, True, "")
            Case OperationType.CheckCreate
                boolNoDifferences = mvarCompareDatabases.NoChecksMissing(colDifferences, True)
            Case OperationType.ViewCreate
                boolNoDifferences = mvarCompareDatabases.NoViewsMissing(colDifferences, True)
            Case OperationType.IndexOnViewCreate
                boolNoDifferences = mvarCompareDatabases.NoIndexesMissing(colDifferences, True, False)
            Case OperationType.UDFCreate
                boolNoDifferences = mvarCompareDatabases.NoUDFsMissing(colDifferences, True)
            Case OperationType.SPCreate
                boolNoDifferences = mvarCompareDatabases.NoSPsMissing(colDifferences, True)
            Case OperationType.TriggerCreate
                boolNoDifferences = mvarCompareDatabases.NoTriggersMissing(colDifferences, True)
            Case OperationType.DDLTriggerCreate
                boolNoDifferences = mvarCompareDatabases.NoDDLTriggersMissing(colDifferences, True)
            Case OperationType.ViewsDiffer
                boolNoDifferences = mvarCompareDatabases.NoViewsDiffer(colDifferences)
            ' Both retry operations share one handler, ProcessRetry. It receives the list and
            ' returns the no-differences flag itself, with no comparer involved.
            Case OperationType.RetryingChanges, OperationType.RetryingChanges2
                boolNoDifferences = ProcessRetry(colDifferences)
            Case OperationType.PermissionsAll
                ' PermissionsAll is answered by one NoPermissionsDiffer2005 call with no object
                ' kind. The four cases below instead call NoPermissionsDiffer2000 once per
                ' ObjectWithPermissions kind: tables, views, stored procedures and user-defined
                ' functions.
                boolNoDifferences = mvarCompareDatabases.NoPermissionsDiffer2005(colDifferences)
            Case OperationType.PermissionsTable
                boolNoDifferences = mvarCompareDatabases.NoPermissionsDiffer2000(colDifferences, CompareDatabases.ObjectWithPermissions.Tables)
            Case OperationType.PermissionsView
                boolNoDifferences = mvarCompareDatabases.NoPermissionsDiffer2000(colDifferences, CompareDatabases.ObjectWithPermissions.Views)
            Case OperationType.PermissionsStoredProc
                boolNoDifferences = mvarCompareDatabases.NoPermissionsDiffer2000(colDifferences, CompareDatabases.ObjectWithPermissions.StoredProcedures)
            Case OperationType.PermissionsUDF
                boolNoDifferences = mvarCompareDatabases.NoPermissionsDiffer2000(colDifferences, CompareDatabases.ObjectWithPermissions.UserDefinedFunctions)
            Case OperationType.KeyCreate
                boolNoDifferences = mvarCompareDatabases.NoKeysMissing(colDifferences, True)
            Case OperationType.IndexCreate
                boolNoDifferences = mvarCompareDatabases.NoIndexesMissing(colDifferences, True, True)
            Case OperationType.ForeignKeyCreate
                boolNoDifferences = mvarCompareDatabases.NoFKsMissing(colDifferences, True)
            Case OperationType.IndexesDuplicated
                boolNoDifferences = mvarCompareDatabases.NoIndexesDuplicated(colDifferences)
            Case OperationType.ForeignKeysDuplicated
                boolNoDifferences = mvarCompareDatabases.NoFKsDuplicated(colDifferences)
            Case OperationType.DataDrop
                boolNoDifferences = mvarCompareDatabases.NoDataMissing(colDifferences, False)
            Case OperationType.DataDiffer
                boolNoDifferences = mvarCompareDatabases.NoDataDiffers(colDifferences)
            Case OperationType.DataCreate
                boolNoDifferences = mvarCompareDatabases.NoDataMissing(colDifferences, True)
            Case OperationType.DataRelated
                ' The related-data check also receives the mvarDoAllRelatedData field, so its
                ' outcome depends on that instance setting as well as on the two databases.
                boolNoDifferences = mvarCompareDatabases.NoDataRelated(colDifferences, mvarDoAllRelatedData)
            Case OperationType.DBExtPropCreate
                ' Extended-property cases come in three runs of the same shape: create
                ' (NoExtPropsMissing with True), differ (NoExtPropsDiffer) and drop
                ' (NoExtPropsMissing with False). Each case passes an object kind and a comparison
                ' level. CompareLevel0 is used only for the database, Comparelevel2 only for table
                ' sub-objects, and Comparelevel1 for the rest.
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exDATABASE, CompareDatabases.CompareExtPropLevel.CompareLevel0)

            Case OperationType.RuleExtPropCreate
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exRULE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.DefaultExtPropCreate
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exDEFAULT, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.UDDTExtPropCreate
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exUDDT, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.SequenceObjectExtPropCreate
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exSEQUENCE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.TableExtPropCreate
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exTABLE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.TableSubObjExtPropCreate
                ' Table sub-objects reuse exTABLE. The level argument, Comparelevel2 instead of
                ' Comparelevel1, is the only thing separating this case from TableExtPropCreate
                ' above.
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exTABLE, CompareDatabases.CompareExtPropLevel.Comparelevel2)

            Case OperationType.ViewExtPropCreate
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exVIEW, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.UDFExtPropCreate
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exFUNCTION, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.AggFuncExtPropCreate
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exAGGREGATE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.SPExtPropCreate
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, True, _
                                        CompareDatabases.ExtendedPropertySQLObject.exPROCEDURE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.DBExtPropDiffer
                ' Differ run: the same object kinds and levels as the create run, but with no
                ' direction flag.
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exDATABASE, CompareDatabases.CompareExtPropLevel.CompareLevel0)

            Case OperationType.RuleExtPropDiffer
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exRULE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.DefaultExtPropDiffer
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exDEFAULT, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.UDDTExtPropDiffer
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exUDDT, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.SequenceObjectExtPropDiffer
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exSEQUENCE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.TableExtPropDiffer
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exTABLE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.TableSubObjExtPropDiffer
                ' As in the create run, table sub-objects reuse exTABLE and are told apart from
                ' TableExtPropDiffer only by Comparelevel2.
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exTABLE, CompareDatabases.CompareExtPropLevel.Comparelevel2)

            Case OperationType.ViewExtPropDiffer
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exVIEW, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.UDFExtPropDiffer
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exFUNCTION, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.AggFuncExtPropDiffer
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exAGGREGATE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.SPExtPropDiffer
                boolNoDifferences = mvarCompareDatabases.NoExtPropsDiffer(colDifferences, _
                                        CompareDatabases.ExtendedPropertySQLObject.exPROCEDURE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.DBExtPropDrop
                ' Drop run: mirrors the create run, with False as the direction flag and the same
                ' kind and level for each object.
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exDATABASE, CompareDatabases.CompareExtPropLevel.CompareLevel0)

            Case OperationType.RuleExtPropDrop
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exRULE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.DefaultExtPropDrop
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exDEFAULT, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.UDDTExtPropDrop
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exUDDT, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.SequenceObjectExtPropDrop
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exSEQUENCE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.TableExtPropDrop
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exTABLE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.TableSubObjExtPropDrop
                ' Again exTABLE with Comparelevel2, matching the sub-object cases of the create
                ' and differ runs.
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exTABLE, CompareDatabases.CompareExtPropLevel.Comparelevel2)

            Case OperationType.ViewExtPropDrop
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exVIEW, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.UDFExtPropDrop
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exFUNCTION, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.AggFuncExtPropDrop
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exAGGREGATE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

            Case OperationType.SPExtPropDrop
                boolNoDifferences = mvarCompareDatabases.NoExtPropsMissing(colDifferences, _
                                        False, CompareDatabases.ExtendedPropertySQLObject.exPROCEDURE, CompareDatabases.CompareExtPropLevel.Comparelevel1)

        End Select

        'Handles ObjectFilter

        If Not g_oUserSettings.CreatingTargetCopyForDelta Then

            ' Filtering is skipped entirely while CreatingTargetCopyForDelta is set, and also when
            ' ObjectFilter is Nothing or empty. In those runs the list and answer from the Select
            ' pass through unchanged.
            If Not String.IsNullOrEmpty(g_oUserSettings.ObjectFilter) Then

                ' Collection indexes are 1-based and Remove shifts later items down, so the loop
                ' runs from the end. With three entries, removing item 2 moves the old item 3 into
                ' slot 2; going backwards, that item was already checked, so nothing is skipped.
                ' An empty list gives a loop from 0 down to 1, which runs zero times.
                For counter = colDifferences.Count To 1 Step -1

                    ' CStr requires every entry to convert to a string. Entries from all the
                    ' branches above are matched as text.
                    strObjectFullName = CStr(colDifferences(counter))

                    ' Only the text after the first "::" is matched. For "abc::[dbo].[Orders]",
                    ' IndexOf returns 3, so Substring(5) leaves "[dbo].[Orders]"; an entry without
                    ' "::" is matched whole. The stored entry keeps its prefix, and only this
                    ' local copy is trimmed.
                    If strObjectFullName.Contains("::") Then

                        strObjectFullName = strObjectFullName.Substring(strObjectFullName.IndexOf("::") + 2)

                    End If

                    ' JalvariaRegex.IsMatch receives the trimmed name and the filter pattern.
                    ' Entries for which it returns False are removed, so the filter keeps matching
                    ' names rather than excluding them.
                    If Not JalvariaRegex.IsMatch(strObjectFullName, g_oUserSettings.ObjectFilter) Then

                        colDifferences.Remove(counter)

                    End If

                Next

                ' If the filter removed every entry, the step is treated as having no differences.
                ' The reverse is never applied: a list that still has entries keeps whatever
                ' answer the Select produced.
                If colDifferences.Count = 0 Then

                    boolNoDifferences = True

                End If

            End If

        End If

        ' The comparer methods answer "nothing differs", while this function answers "differences
        ' found", hence the negation. A comparer result of True, or a list emptied by the filter,
        ' returns False to the caller.
        Return Not boolNoDifferences

    End Function

End Class
