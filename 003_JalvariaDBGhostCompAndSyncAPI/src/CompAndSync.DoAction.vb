' Dispatches one synchronization step, picked by an OperationType value, to the matching add,
' drop, rename or update call on mvarAddDropChange, passing the object name and collecting error
' text through the ByRef sErrorMessage. Most calls produce a Boolean that DoAction turns into
' ProcessStatus.Succeeded or ProcessStatus.Failed at the end of the Select. Table drops, table
' updates, stored procedures, view updates and function updates instead return their callee's
' result directly, so they can report more than those two outcomes. The two retry flags go only to
' the operations whose callees accept them, so a retry changes behaviour only there. User-role
' membership changes and data operations go through DoUsersInRoles and DoDataAction in this class
' rather than straight to mvarAddDropChange.
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features
Imports Jalvaria.DBGhost.CompAndSyncAPI.CompareDatabases
Imports System.Data.SqlClient


Partial Public Class CompAndSync
#Region "Declarations"

#End Region

    ''' <summary>
    ''' Performs the action based on the given DB operation
    ''' </summary>
    ''' <remarks>Called only by Synchronize. Populates the sErrorMessage appropriately</remarks>
    Public Function DoAction(ByVal DBOperation As OperationType, _
                            ByVal ObjectName As String, ByRef sErrorMessage As String, _
                            ByVal IsRetry2 As Boolean, ByVal IsRetry1 As Boolean) _
                            As ProcessStatus

        ' Holds the outcome for every case that does not Return on its own. Each such case assigns
        ' it, and the code after End Select maps True to Succeeded and False to Failed.
        Dim blnSuccess As Boolean
        ' Handed to DropExtProp in each extended property drop case below; none of the other cases
        ' use it.
        Dim retval As Object

        ' *** Initialize the error message
        sErrorMessage = Nothing

        ' Each branch either assigns blnSuccess or returns at once. Because sErrorMessage was
        ' cleared just before, any text it holds on return was written by the callee chosen here
        ' and not left over from an earlier call.
        Select Case DBOperation
            ' UpdateAggregatedFunction's result is compared with zero instead of being assigned:
            ' any nonzero result, for example 1, counts as success, and zero counts as failure.
            Case OperationType.AggregateFunctionsAlter
                If mvarAddDropChange.UpdateAggregatedFunction(ObjectName, sErrorMessage) <> 0 Then
                    blnSuccess = True
                Else
                    blnSuccess = False
                End If
            Case OperationType.AggregateFunctionsCreate
                ' The aggregate create passes a third argument, False, that the alter and drop
                ' calls around it do not take.
                blnSuccess = mvarAddDropChange.AddAggregateFunction(ObjectName, sErrorMessage, False)
            Case OperationType.AggregateFunctionsDrop
                blnSuccess = mvarAddDropChange.DropAggregateFunction(ObjectName, sErrorMessage)
            Case OperationType.RenameColumns
                blnSuccess = mvarAddDropChange.RenameColumn(ObjectName, sErrorMessage)
            ' Logins have only this create case in the Select; no drop or differ operation for
            ' logins is routed here.
            Case OperationType.LoginCreate
                blnSuccess = mvarAddDropChange.AddLogin(ObjectName, sErrorMessage)
            ' Full-text indexes and catalogs each have alter, create and drop cases. Only the
            ' index drop passes an extra flag, True, which the catalog drop does not take.
            Case OperationType.FullTextIndexesAlter
                blnSuccess = mvarAddDropChange.AlterFullTextIndex(ObjectName, sErrorMessage)
            Case OperationType.FullTextIndexesCreate
                blnSuccess = mvarAddDropChange.AddFullTextIndex(ObjectName, sErrorMessage)
            Case OperationType.FullTextIndexesDrop
                blnSuccess = mvarAddDropChange.DropFullTextIndex(ObjectName, sErrorMessage, True)
            Case OperationType.FullTextCatalogAlter
                blnSuccess = mvarAddDropChange.AlterFullTextCatalog(ObjectName, sErrorMessage)
            Case OperationType.FullTextCatalogCreate
                blnSuccess = mvarAddDropChange.AddFullTextCatalog(ObjectName, sErrorMessage)
            Case OperationType.FullTextCatalogDrop
                blnSuccess = mvarAddDropChange.DropFullTextCatalog(ObjectName, sErrorMessage)
            ' From partition functions down through service broker message types, each object kind
            ' has a Create, a Differ and a Drop case, mapped to an Add, Update and Drop call. The
            ' Boolean each returns becomes blnSuccess unchanged.
            Case OperationType.PartitionFunctionsCreate
                blnSuccess = mvarAddDropChange.AddPartitionFunction(ObjectName, sErrorMessage)
            Case OperationType.PartitionFunctionsDiffer
                blnSuccess = mvarAddDropChange.UpdatePartitionFunction(ObjectName, sErrorMessage)
            Case OperationType.PartitionFunctionsDrop
                blnSuccess = mvarAddDropChange.DropPartitionFunction(ObjectName, sErrorMessage)
            Case OperationType.PartitionSchemasCreate
                blnSuccess = mvarAddDropChange.AddPartitionScheme(ObjectName, sErrorMessage)
            Case OperationType.PartitionSchemasDiffer
                blnSuccess = mvarAddDropChange.UpdatePartitionScheme(ObjectName, sErrorMessage)
            Case OperationType.PartitionSchemasDrop
                blnSuccess = mvarAddDropChange.DropPartitionScheme(ObjectName, sErrorMessage)
            Case OperationType.SynonymsCreate
                blnSuccess = mvarAddDropChange.AddSynonym(ObjectName, sErrorMessage)
            Case OperationType.SynonymsDiffer
                blnSuccess = mvarAddDropChange.UpdateSynonym(ObjectName, sErrorMessage)
            Case OperationType.SynonymsDrop
                blnSuccess = mvarAddDropChange.DropSynonym(ObjectName, sErrorMessage)
            ' The service broker cases follow the same three-way pattern for remote service
            ' bindings, routes, services, queues, contracts and message types, each with its own
            ' Add, Update and Drop method.
            Case OperationType.ServiceBrokerRemoteSrvBindingsCreate
                blnSuccess = mvarAddDropChange.AddServiceBrokerRemoteServiceBinding(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerRemoteSrvBindingsDiffer
                blnSuccess = mvarAddDropChange.UpdateServiceBrokerRemoteServiceBinding(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerRemoteSrvBindingsDrop
                blnSuccess = mvarAddDropChange.DropServiceBrokerRemoteServiceBinding(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerRoutesCreate
                blnSuccess = mvarAddDropChange.AddServiceBrokerRoute(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerRoutesDiffer
                blnSuccess = mvarAddDropChange.UpdateServiceBrokerRoute(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerRoutesDrop
                blnSuccess = mvarAddDropChange.DropServiceBrokerRoute(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerServicesCreate
                blnSuccess = mvarAddDropChange.AddServiceBrokerService(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerServicesDiffer
                blnSuccess = mvarAddDropChange.UpdateServiceBrokerService(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerServicesDrop
                blnSuccess = mvarAddDropChange.DropServiceBrokerService(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerQsCreate
                blnSuccess = mvarAddDropChange.AddServiceBrokerQ(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerQsDiffer
                blnSuccess = mvarAddDropChange.UpdateServiceBrokerQ(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerQsDrop
                blnSuccess = mvarAddDropChange.DropServiceBrokerQ(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerContractsCreate
                blnSuccess = mvarAddDropChange.AddServiceBrokerContract(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerContractsDiffer
                blnSuccess = mvarAddDropChange.UpdateServiceBrokerContract(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerContractsDrop
                blnSuccess = mvarAddDropChange.DropServiceBrokerContract(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerMessageTypesCreate
                blnSuccess = mvarAddDropChange.AddServiceBrokerMessageType(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerMessageTypesDiffer
                blnSuccess = mvarAddDropChange.UpdateServiceBrokerMessageType(ObjectName, sErrorMessage)
            Case OperationType.ServiceBrokerMessageTypesDrop
                blnSuccess = mvarAddDropChange.DropServiceBrokerMessageType(ObjectName, sErrorMessage)
            Case OperationType.UserDelete
                blnSuccess = mvarAddDropChange.DropUser(ObjectName, sErrorMessage)
            Case OperationType.RoleDelete
                ' The role drop is the only call in this group that takes two extra flags, here
                ' False and True. The user, data type, default and rule drops pass just the name
                ' and the error message.
                blnSuccess = mvarAddDropChange.DropRole(ObjectName, sErrorMessage, False, True)
            Case OperationType.UserDefinedDataTypesdrop
                blnSuccess = mvarAddDropChange.DropUDDT(ObjectName, sErrorMessage)
            ' Sequences, assemblies, XML schema collections and schemas each have their drop,
            ' create and differ cases grouped together here. The other object kinds have theirs
            ' spread across the Select.
            Case OperationType.SequenceObjectDrop
                blnSuccess = mvarAddDropChange.DropSequence(ObjectName, sErrorMessage)
            Case OperationType.SequenceObjectCreate
                blnSuccess = mvarAddDropChange.AddSequence(ObjectName, sErrorMessage)
            Case OperationType.SequenceObjectDiffer
                blnSuccess = mvarAddDropChange.UpdateSequence(ObjectName, sErrorMessage)
            Case OperationType.DefaultDelete
                blnSuccess = mvarAddDropChange.DropDefault(ObjectName, sErrorMessage)
            Case OperationType.RuleDrop
                blnSuccess = mvarAddDropChange.DropRule(ObjectName, sErrorMessage)
            Case OperationType.AssemblyDiffer
                blnSuccess = mvarAddDropChange.UpdateAssembly(ObjectName, sErrorMessage)
            Case OperationType.AssemblyCreate
                blnSuccess = mvarAddDropChange.AddAssembly(ObjectName, sErrorMessage)
            Case OperationType.AssemblyDrop
                blnSuccess = mvarAddDropChange.DropAssembly(ObjectName, sErrorMessage)
            Case OperationType.XMLSchemaCollectionCreate
                blnSuccess = mvarAddDropChange.AddXMLSchemaCollection(ObjectName, sErrorMessage)
            Case OperationType.XMLSchemaCollectionDiffer
                blnSuccess = mvarAddDropChange.UpdateXMLSchemaCollection(ObjectName, sErrorMessage)
            Case OperationType.XMLSchemaCollectionDrop
                blnSuccess = mvarAddDropChange.DropXMLSchemaCollection(ObjectName, sErrorMessage)
            Case OperationType.SchemaCreate
                blnSuccess = mvarAddDropChange.AddSchema(ObjectName, sErrorMessage)
            Case OperationType.SchemaDiffer
                blnSuccess = mvarAddDropChange.UpdateSchema(ObjectName, sErrorMessage)
            Case OperationType.SchemaDrop
                blnSuccess = mvarAddDropChange.DropSchema(ObjectName, sErrorMessage)
            ' These create cases pair with the user, role, default, rule and data type drops
            ' higher up; each passes only the object name and the error message.
            Case OperationType.UserCreate
                blnSuccess = mvarAddDropChange.AddUser(ObjectName, sErrorMessage)
            Case OperationType.RoleCreate
                blnSuccess = mvarAddDropChange.AddRole(ObjectName, sErrorMessage)
            Case OperationType.DefaultCreate
                blnSuccess = mvarAddDropChange.AddDefault(ObjectName, sErrorMessage)
            Case OperationType.RuleCreate
                blnSuccess = mvarAddDropChange.AddRule(ObjectName, sErrorMessage)
            Case OperationType.UserDefinedDataTypesCreate
                blnSuccess = mvarAddDropChange.AddUDDT(ObjectName, sErrorMessage)
            ' DropTable's status is returned as it is, without being collapsed into Succeeded or
            ' Failed. A status other than those two therefore reaches the caller unchanged, and
            ' that is how a foreign key failure can be told apart.
            Case OperationType.TableDrop
                ' If the Drop Table fails for foreign keys then require a synch operation, not a post-synch
                ' Did this by exception (e.g. returning a different error code
                Return mvarAddDropChange.DropTable(ObjectName, sErrorMessage)
            Case OperationType.TableCreate
                ' Post-synchronization can fix add column fails
                blnSuccess = mvarAddDropChange.AddTable(ObjectName, sErrorMessage)
            ' Like the table drop, this skips the Boolean mapping at the end, so the caller gets
            ' UpdateTable's own status.
            Case OperationType.TablesDiffer
                ' Same as Postsynch, but not retry-able
                Return mvarAddDropChange.UpdateTable(ObjectName, sErrorMessage)
            Case OperationType.KeysNeedRenaming
                blnSuccess = mvarAddDropChange.RenameKey(ObjectName, sErrorMessage)
            Case OperationType.CheckDrop
                blnSuccess = mvarAddDropChange.DropCheck(ObjectName, sErrorMessage)
            Case OperationType.ForeignKeyDrop
                blnSuccess = mvarAddDropChange.DropFK(ObjectName, sErrorMessage)
            Case OperationType.KeyDrop
                blnSuccess = mvarAddDropChange.DropKey(ObjectName, sErrorMessage)
            ' Index drops on tables and index drops on views both call DropIndex with the same
            ' arguments. Only ObjectName differs between the two cases.
            Case OperationType.IndexDrop
                blnSuccess = mvarAddDropChange.DropIndex(ObjectName, sErrorMessage)
            Case OperationType.ColumnDrop
                blnSuccess = mvarAddDropChange.DropColumn(ObjectName, sErrorMessage)
            Case OperationType.ViewDrop
                blnSuccess = mvarAddDropChange.DropView(ObjectName, sErrorMessage)
            Case OperationType.IndexOnViewDrop
                blnSuccess = mvarAddDropChange.DropIndex(ObjectName, sErrorMessage)
            Case OperationType.UDFDrop
                blnSuccess = mvarAddDropChange.DropUDF(ObjectName, sErrorMessage)
            Case OperationType.SPDrop
                blnSuccess = mvarAddDropChange.DropSP(ObjectName, sErrorMessage)
            Case OperationType.TriggerDrop
                blnSuccess = mvarAddDropChange.DropTrigger(ObjectName, sErrorMessage)
            Case OperationType.DDLTriggerDrop
                blnSuccess = mvarAddDropChange.DropDDLTrigger(ObjectName, sErrorMessage)
            ' DoUsersInRoles gets DBOperation itself, unlike the other calls, because this one
            ' branch covers both adding a user to a role and removing one. The callee has to tell
            ' those two apart from the operation value.
            Case OperationType.UserCreateWithinRole, OperationType.UserDeleteFromRole
                ' Same error processing as primary keys
                blnSuccess = DoUsersInRoles(DBOperation, ObjectName, sErrorMessage)
            Case OperationType.UserAndRolePermissionsDiffer, OperationType.UserPermissionsDiffer, OperationType.RolePermissionsDiffer
                ' Permissions operations are always operations on individual permissions of
                '  a user or role. Since there is nothing to post-synch if a permissions error
                '  occurs, we set flags accordingly and log the CREATE/DROP column in permissions
                ' Note: permissions drops are handled by the generic drop error function
                blnSuccess = mvarAddDropChange.UpdateUserAndRolePermissions(ObjectName, sErrorMessage)
            Case OperationType.DefaultsDiffer
                blnSuccess = mvarAddDropChange.UpdateDefault(ObjectName, sErrorMessage)
            Case OperationType.RulesDiffer
                blnSuccess = mvarAddDropChange.UpdateRule(ObjectName, sErrorMessage)
            Case OperationType.UserDefinedDataTypesDiffer
                ' This is the only call that receives both retry flags; no other case in the
                ' Select forwards IsRetry1.
                blnSuccess = mvarAddDropChange.UpdateUDDT(ObjectName, sErrorMessage, _
                    IsRetry2, IsRetry1)
            Case OperationType.ColumnsDiffer
                ' UpdateColumn takes four extra arguments. This case passes an empty string and
                ' three zeros for them.
                blnSuccess = mvarAddDropChange.UpdateColumn(ObjectName, sErrorMessage, "", 0, 0, 0)
            Case OperationType.ChecksDiffer
                blnSuccess = mvarAddDropChange.UpdateCheck(ObjectName, sErrorMessage)
            Case OperationType.IndexesDiffer
                blnSuccess = mvarAddDropChange.UpdateIndex(ObjectName, sErrorMessage)
            Case OperationType.KeysDiffer
                blnSuccess = mvarAddDropChange.UpdateKey(ObjectName, sErrorMessage)
            Case OperationType.ForeignKeysDiffer
                blnSuccess = mvarAddDropChange.UpdateFK(ObjectName, sErrorMessage)
            ' Index changes on views reuse UpdateIndex with the same arguments as index changes on
            ' tables.
            Case OperationType.IndexOnViewDiffer
                blnSuccess = mvarAddDropChange.UpdateIndex(ObjectName, sErrorMessage)
            Case OperationType.TriggersDiffer
                blnSuccess = mvarAddDropChange.UpdateTrigger(ObjectName, sErrorMessage)
            Case OperationType.DDLTriggersDiffer
                blnSuccess = mvarAddDropChange.UpdateDDLTrigger(ObjectName, sErrorMessage)
            Case OperationType.ColumnCreate
                ' Can do no more
                blnSuccess = mvarAddDropChange.AddColumn(ObjectName, sErrorMessage, False)
            Case OperationType.CheckCreate
                ' Can do no more
                blnSuccess = mvarAddDropChange.AddCheckConstraint(ObjectName, sErrorMessage, "", TSQL.Server.Source)
            Case OperationType.ViewCreate
                ' Can do no more
                blnSuccess = mvarAddDropChange.AddView(ObjectName, sErrorMessage, False, False, False, True)
            ' The view index create and the table index create further down call AddIndex with the
            ' same arguments except the last one. It is False here and True for table indexes.
            Case OperationType.IndexOnViewCreate
                ' Can do no more
                blnSuccess = mvarAddDropChange.AddIndex(TSQL.Server.Source, ObjectName, sErrorMessage, False, "", False)
            Case OperationType.UDFCreate
                ' Can do no more
                blnSuccess = mvarAddDropChange.AddUDF(ObjectName, sErrorMessage, True, False, True)
            Case OperationType.TriggerCreate
                ' Can do no more
                blnSuccess = mvarAddDropChange.AddTrigger(ObjectName, sErrorMessage)
            Case OperationType.DDLTriggerCreate
                blnSuccess = mvarAddDropChange.AddDDLTrigger(ObjectName, sErrorMessage)
            ' PermissionsAll calls the UpdatePermissions overload that takes no object kind. The
            ' next four cases call the overload that takes a
            ' CompareDatabases.ObjectWithPermissions value for tables, views, stored procedures or
            ' user-defined functions.
            Case OperationType.PermissionsAll
                blnSuccess = mvarAddDropChange.UpdatePermissions(ObjectName, sErrorMessage)
            Case OperationType.PermissionsTable
                blnSuccess = mvarAddDropChange.UpdatePermissions(CompareDatabases.ObjectWithPermissions.Tables, ObjectName, sErrorMessage)
            Case OperationType.PermissionsView
                blnSuccess = mvarAddDropChange.UpdatePermissions(CompareDatabases.ObjectWithPermissions.Views, ObjectName, sErrorMessage)
            Case OperationType.PermissionsStoredProc
                blnSuccess = mvarAddDropChange.UpdatePermissions(CompareDatabases.ObjectWithPermissions.StoredProcedures, ObjectName, sErrorMessage)
            Case OperationType.PermissionsUDF
                blnSuccess = mvarAddDropChange.UpdatePermissions(CompareDatabases.ObjectWithPermissions.UserDefinedFunctions, ObjectName, sErrorMessage)
            Case OperationType.KeyCreate
                blnSuccess = mvarAddDropChange.AddKey(ObjectName, sErrorMessage)
            Case OperationType.IndexCreate
                blnSuccess = mvarAddDropChange.AddIndex(TSQL.Server.Source, ObjectName, sErrorMessage, False, "", True)
            Case OperationType.ForeignKeyCreate
                blnSuccess = mvarAddDropChange.AddFK(ObjectName, sErrorMessage)
            ' All four data cases go through DoDataAction with IsRetry2 and a DataOperation value:
            ' Deleting, Updating, Inserting or RelatedDataInsert. IsRetry1 is not passed on, so
            ' only the second retry flag affects data work.
            Case OperationType.DataDrop
                blnSuccess = DoDataAction(ObjectName, sErrorMessage, IsRetry2, AddDropOrChange.DataOperation.Deleting)
            Case OperationType.DataDiffer
                blnSuccess = DoDataAction(ObjectName, sErrorMessage, IsRetry2, AddDropOrChange.DataOperation.Updating)
            Case OperationType.DataCreate
                blnSuccess = DoDataAction(ObjectName, sErrorMessage, IsRetry2, AddDropOrChange.DataOperation.Inserting)
            Case OperationType.DataRelated
                blnSuccess = DoDataAction(ObjectName, sErrorMessage, IsRetry2, AddDropOrChange.DataOperation.RelatedDataInsert)
            ' Extended property creates pick a level by object kind. The database uses level0.
            ' Rules, defaults, data types, sequences, tables, views, functions, aggregates and
            ' procedures use level1. Table sub-objects use level2.
            Case OperationType.DBExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level0, _
                                                         ExtendedPropertySQLObject.exDATABASE)
            Case OperationType.RuleExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exRULE)
            Case OperationType.DefaultExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exDEFAULT)
            Case OperationType.UDDTExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exUDDT)
            Case OperationType.SequenceObjectExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exSEQUENCE)
            Case OperationType.TableExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exTABLE)
            Case OperationType.ViewExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exVIEW)
            Case OperationType.UDFExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exFUNCTION)
            Case OperationType.AggFuncExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exAGGREGATE)
            Case OperationType.SPExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exPROCEDURE)
            ' Table sub-object properties pass exTABLE just as table properties do. Only the level
            ' separates them: level2 here, level1 for the table itself.
            Case OperationType.TableSubObjExtPropCreate
                blnSuccess = mvarAddDropChange.AddExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level2, _
                                                         ExtendedPropertySQLObject.exTABLE)
            ' Extended property updates use exactly the same level and object kind pairs as the
            ' create cases above. For example, the database pairs level0 with exDATABASE, and
            ' table sub-objects pair level2 with exTABLE.
            Case OperationType.DBExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level0, _
                                                         ExtendedPropertySQLObject.exDATABASE)
            Case OperationType.RuleExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exRULE)
            Case OperationType.DefaultExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exDEFAULT)
            Case OperationType.UDDTExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exUDDT)
            Case OperationType.SequenceObjectExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exSEQUENCE)
            Case OperationType.TableExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exTABLE)
            Case OperationType.ViewExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exVIEW)
            Case OperationType.UDFExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exFUNCTION)
            Case OperationType.AggFuncExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level1, _
                                                         ExtendedPropertySQLObject.exAGGREGATE)
            Case OperationType.SPExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                     AddDropOrChange.ExtPropLevel.level1, _
                                     ExtendedPropertySQLObject.exPROCEDURE)
            ' Like the create case, this is told apart from the table property update only by
            ' level2 against level1; both pass exTABLE.
            Case OperationType.TableSubObjExtPropDiffer
                blnSuccess = mvarAddDropChange.UpdateExtProp(ObjectName, sErrorMessage, _
                                                         AddDropOrChange.ExtPropLevel.level2, _
                                                         ExtendedPropertySQLObject.exTABLE)
            ' Each extended property drop passes an ExtPropLevel one step above its matching
            ' Create and Differ cases. Here the database uses level1 where they use level0. Rules
            ' through procedures use level2 where they use level1. Table sub-objects use level2,
            ' the deepest level DropExtProp has, as their Create and Differ cases do.
            Case OperationType.DBExtPropDrop
                ' Each drop passes retval as a fifth argument, which the create and update calls
                ' do not take. The outcome is still taken only from the Boolean DropExtProp
                ' returns.
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level1, _
                        ExtendedPropertySQLObject.exDATABASE, retval)
            Case OperationType.RuleExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exRULE, retval)
            Case OperationType.DefaultExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exDEFAULT, retval)
            Case OperationType.UDDTExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exUDDT, retval)
            Case OperationType.SequenceObjectExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exSEQUENCE, retval)
            Case OperationType.TableExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exTABLE, retval)
            Case OperationType.ViewExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exVIEW, retval)
            Case OperationType.UDFExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exFUNCTION, retval)
            Case OperationType.AggFuncExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exAGGREGATE, retval)
            Case OperationType.SPExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exPROCEDURE, retval)
            ' After the level shift described above, table properties and table sub-object
            ' properties both pass level2 and exTABLE. These two cases therefore call DropExtProp
            ' with the same arguments, differing only in ObjectName.
            Case OperationType.TableSubObjExtPropDrop
                blnSuccess = mvarAddDropChange.DropExtProp(ObjectName, sErrorMessage, _
                        AddDropOrChange.ExtPropLevel.level2, _
                        ExtendedPropertySQLObject.exTABLE, retval)
            ' Stored procedure creates and updates share one Case and are split by the inner test.
            ' Both results are cast to ProcessStatus, so the value AddSP or UpdateSP returns
            ' becomes the ProcessStatus member with that value and goes straight to the caller.
            Case OperationType.SPCreate, OperationType.SPsDiffer
                If DBOperation = OperationType.SPsDiffer Then
                    Return CType(mvarAddDropChange.UpdateSP(ObjectName, sErrorMessage, IsRetry2), ProcessStatus)
                Else
                    Return CType(mvarAddDropChange.AddSP(ObjectName, sErrorMessage, IsRetry2), ProcessStatus)
                End If
            ' View and function updates return their callee's status directly and pass IsRetry2.
            ' Their create cases go through blnSuccess and so can only report Succeeded or Failed.
            Case OperationType.ViewsDiffer
                Return mvarAddDropChange.UpdateView(ObjectName, sErrorMessage, IsRetry2)
            Case OperationType.UDFsDiffer
                Return mvarAddDropChange.UpdateUDF(ObjectName, sErrorMessage, IsRetry2)
            ' An operation type with no case here returns Failed without calling anything.
            ' sErrorMessage then stays Nothing, because it was cleared before the Select.
            Case Else
                'should not happen
                Return ProcessStatus.Failed
        End Select
        ' Only cases that assigned blnSuccess reach this point, and they can only report Succeeded
        ' or Failed. For example, a False from DropView becomes ProcessStatus.Failed, with
        ' whatever error text DropView wrote into sErrorMessage.
        If blnSuccess Then
            Return ProcessStatus.Succeeded
        Else
            Return ProcessStatus.Failed
        End If
    End Function

End Class
