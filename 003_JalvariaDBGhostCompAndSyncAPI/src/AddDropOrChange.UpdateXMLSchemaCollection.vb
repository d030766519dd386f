' Rebuilds an XML schema collection on the target database by dropping it and creating it again,
' after clearing the objects the catalog reports as bound to it. UpdateXMLSchemaCollection first
' queries the target catalog for dependent routines, table types, table columns and Service Broker
' objects. Inside one explicit transaction it then drops or untypes those dependents, most
' dependent first, drops the collection, recreates it from GetXmlSchemaCollectionProperties and
' applies its extended properties. Each handled dependent gets a retry record and a captured
' description and statement pair, and the pairs reach CaptureSQL only after the commit succeeds. A
' failure inside the transaction is thrown, caught, turned into sErr and rolled back, and the
' Finally block closes the reader and resets session options on every exit.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

Friend Partial Class AddDropOrChange


#Region " XML Schema Collection support "

    ''' <summary>
    ''' Returns True only when the collection has been dropped, recreated and committed; on False,
    ''' sErr holds the reason. The full name is passed as given to GetDropXMLSchemaCollectionSQL and
    ''' GetXmlSchemaCollectionProperties, and is split into owner and name for the catalog queries.
    ''' Dependents dropped here are not recreated by this method; the captured text says a later
    ''' statement re-creates them.
    ''' </summary>
    Friend Function UpdateXMLSchemaCollection(ByVal XMLSchemaCollectionSchemaName As String, ByRef sErr As String) As Boolean

        ' True from a successful begin tran until commit, so the Catch block knows a rollback is
        ' needed; failures before the transaction opens return without one.
        Dim bTransActive As Boolean
        ' Shared by every catalog query below and declared outside the inner Try so the Finally
        ' block can still close it after an early Return False or an exception.
        Dim oRs As SqlDataReader = Nothing
        Try
            Try

                ' Scratch row of schema, object name and, for table columns, column name; each
                ' filled row is cloned before it is stored so the lists don't all point at one
                ' array.
                Dim arrDependencies() As String
                ' One list per dependent kind, filled by the queries and emptied by the drop loops
                ' in a fixed order; routine, table type and column lists hold string arrays,
                ' Service Broker lists hold bare names.
                Dim lAggFunctionDepsList As New List(Of String())
                Dim lUDFDepsList As New List(Of String())
                Dim lSPDepsList As New List(Of String())
                Dim lUDDTDepsList As New List(Of String())
                Dim lTablesDepsList As New List(Of String())
                Dim lServiceBrokerMessageTypes As New List(Of String)
                Dim lServiceBrokerContracts As New List(Of String)
                Dim lServiceBrokerServices As New List(Of String)

                Dim oXmlSchemaCollectionProperties As CompAndSync.XmlSchemaCollectionProperties
                Dim sSQL As String

                Dim sXMLSchemaCollectionOwner As String = String.Empty
                Dim sXMLSchemaCollectionName As String = String.Empty
                Dim MsgTypeName As String
                Dim ServiceContractName As String
                Dim ServiceName As String

                ' Three slots, indices 0 to 2, because the table-column query needs a third value
                ' for the column name; the routine and table type rows use only slots 0 and 1.
                ReDim arrDependencies(2)

                ' thisRetryRecord is created once and its fields are reassigned before each Add to
                ' retryList.
                Dim retryList As New List(Of CompAndSync.RetryRecord)
                Dim thisRetryRecord As New CompAndSync.RetryRecord()
                ' Description and SQL pairs kept in execution order and written out only after
                ' commit, so a rolled-back run captures nothing; capturedStatement is a two-slot
                ' buffer cloned on each Add.
                Dim capturedStatements As New List(Of String())
                Dim capturedStatement(1) As String
                Dim sFullObjectName As String

                ' Splits the combined name into owner and bare name; both feed the SCHEMA_ID and
                ' name filters of every catalog query and the messages built below.
                SeperateOwnerNameFromString(XMLSchemaCollectionSchemaName, sXMLSchemaCollectionOwner, sXMLSchemaCollectionName)

                ' In VB, And binds tighter than Or and neither short-circuits, so this reads as
                ' (additional And missing And UDFs) Or StoredProcs: CheckStoredProcs alone is
                ' enough to run the routine query.
                If g_oUserSettings.CheckSchemaForAdditionalObjects And g_oUserSettings.CheckSchemaForMissingObjects And g_oUserSettings.CheckUserDefinedFunctions _
                    Or g_oUserSettings.CheckStoredProcs Then

                    ' Finds routines with a parameter typed by this collection; single quotes are
                    ' doubled so an owner such as o'brien becomes 'o''brien' inside the SQL
                    ' literal.
                    sSQL = "select SCHEMA_NAME(o.[schema_id]),o.name,o.[type] from sys.xml_schema_collections t " & _
                             "join sys.parameters as c on c.xml_collection_id = t.xml_collection_id " & _
                             "join sys.objects as o on o.[object_id] = c.[object_id] " & _
                             "where t.[schema_id] = SCHEMA_ID('" & sXMLSchemaCollectionOwner.Replace("'", "''") & "') and t.name = '" & sXMLSchemaCollectionName.Replace("'", "''") & "'"

                    ' No transaction is open yet, so returning directly is enough; the Finally
                    ' block still runs.
                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, oRs) Then Return False

                    Do While oRs.Read

                        ' Columns 0 and 1 are schema and object name, converted implicitly from
                        ' the reader's Object values to String.
                        arrDependencies(0) = oRs.Item(0)
                        arrDependencies(1) = oRs.Item(1)

                        ' sys.objects.type is a two-character code padded with a space, so 'P '
                        ' has to be trimmed before it can match "P".
                        Select Case oRs.Item(2).ToString.Trim.ToUpperInvariant
                            ' AF is a CLR aggregate function; it is kept only when user-defined
                            ' function checking is on.
                            Case "AF"
                                If g_oUserSettings.CheckUserDefinedFunctions Then
                                    lAggFunctionDepsList.Add(DirectCast(arrDependencies.Clone, String()))
                                End If
                            ' P is a SQL stored procedure and RF a replication-filter procedure;
                            ' both go to the procedure list when procedure checking is on.
                            Case "P", "RF"
                                If g_oUserSettings.CheckStoredProcs Then
                                    lSPDepsList.Add(DirectCast(arrDependencies.Clone, String()))
                                End If
                            ' PC, a CLR stored procedure, takes the same path as P and RF.
                            Case "PC"
                                If g_oUserSettings.CheckStoredProcs Then
                                    lSPDepsList.Add(DirectCast(arrDependencies.Clone, String()))
                                End If
                            ' Every other code, such as the scalar, inline and table-valued
                            ' function codes, is treated as a user-defined function.
                            Case Else
                                If g_oUserSettings.CheckUserDefinedFunctions Then
                                    lUDFDepsList.Add(DirectCast(arrDependencies.Clone, String()))
                                End If
                        End Select

                    Loop
                    ' Closed so oRs can be handed to the next query; if an exception leaves it
                    ' open, the Finally block closes it.
                    oRs.Close()

                End If

                ' AndAlso skips the version test when the earlier terms are False; the version
                ' test limits this to targets with major version 10 or later, where
                ' sys.table_types exists.
                If g_oUserSettings.CheckSchemaForAdditionalObjects And g_oUserSettings.CheckSchemaForMissingObjects And g_oUserSettings.CheckUserDefinedDataTypes AndAlso mvarServerTargetMajorVersion >= 10 Then

                    ' Finds user-defined table types with a column bound to this collection,
                    ' joining the type's columns through type_table_object_id.
                    sSQL = "select SCHEMA_NAME(tt.[schema_id]),tt.name from sys.xml_schema_collections t " & _
                             "join sys.columns as c on c.xml_collection_id = t.xml_collection_id " & _
                             "join sys.table_types as tt on tt.type_table_object_id = c.[object_id] " & _
                             "where t.[schema_id] = SCHEMA_ID('" & sXMLSchemaCollectionOwner.Replace("'", "''") & "') and t.name = '" & sXMLSchemaCollectionName.Replace("'", "''") & "'"

                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, oRs) Then Return False

                    Do While oRs.Read

                        arrDependencies(0) = oRs.Item(0)
                        arrDependencies(1) = oRs.Item(1)

                        ' Table types need only slots 0 and 1; the clone copies slot 2 as well,
                        ' and the drop loop does not read it.
                        lUDDTDepsList.Add(DirectCast(arrDependencies.Clone, String()))

                    Loop
                    oRs.Close()

                End If

                ' Table columns are gathered under the within-object differences setting, not the
                ' additional and missing object settings used for the other dependents.
                If g_oUserSettings.CheckSchemaForDifferencesWithinObjects And g_oUserSettings.CheckTables Then
                    ' Returns one row per bound column, so a table with two such columns yields
                    ' two entries with the same schema and table name.
                    sSQL = "select SCHEMA_NAME(tbl.[schema_id]),tbl.name,c.name from sys.xml_schema_collections t " & _
                 "join sys.columns as c on c.xml_collection_id = t.xml_collection_id " & _
                 "join sys.tables as tbl on tbl.[object_id] = c.[object_id] " & _
                 "where t.[schema_id] = SCHEMA_ID('" & sXMLSchemaCollectionOwner.Replace("'", "''") & "') and t.name = '" & sXMLSchemaCollectionName.Replace("'", "''") & "'"

                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, oRs) Then Return False

                    Do While oRs.Read

                        arrDependencies(0) = oRs.Item(0)
                        arrDependencies(1) = oRs.Item(1)
                        ' The column name goes in slot 2, which the ALTER COLUMN statement reads
                        ' later.
                        arrDependencies(2) = oRs.Item(2)

                        lTablesDepsList.Add(DirectCast(arrDependencies.Clone, String()))

                    Loop
                    oRs.Close()
                End If

                ' Message types are the root of the Service Broker chain; contracts and services
                ' are searched only when at least one message type is found here.
                If g_oUserSettings.CheckSchemaForAdditionalObjects And g_oUserSettings.CheckSchemaForMissingObjects And g_oUserSettings.CheckServiceBrokerMessageTypes Then
                    sSQL = "select smt.name from sys.message_type_xml_schema_collection_usages mt join sys.xml_schema_collections t " & _
                           "on mt.xml_collection_id = t.xml_collection_id " & _
                           "join sys.service_message_types smt on smt.message_type_id = mt.message_type_id " & _
                           "where t.[schema_id] = SCHEMA_ID('" & sXMLSchemaCollectionOwner.Replace("'", "''") & "') and t.name = '" & sXMLSchemaCollectionName.Replace("'", "''") & "'"

                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, oRs) Then Return False

                    Do While oRs.Read
                        lServiceBrokerMessageTypes.Add(oRs.Item(0))
                    Loop
                    oRs.Close()
                End If

                ' Count is used as a Boolean: zero is False and any positive count is True.
                If lServiceBrokerMessageTypes.Count Then
                    If g_oUserSettings.CheckSchemaForAdditionalObjects And g_oUserSettings.CheckSchemaForMissingObjects And g_oUserSettings.CheckServiceBrokerContracts Then
                        ' Extends the message-type join through
                        ' sys.service_contract_message_usages to the contracts that carry those
                        ' message types.
                        sSQL = "select sc.name from sys.message_type_xml_schema_collection_usages mt join sys.xml_schema_collections t " & _
                               "on mt.xml_collection_id = t.xml_collection_id " & _
                               "join sys.service_message_types smt on smt.message_type_id = mt.message_type_id " & _
                               "join sys.service_contract_message_usages scmu on scmu.message_type_id = smt.message_type_id " & _
                               "join sys.service_contracts sc on sc.service_contract_id = scmu.service_contract_id " & _
                               "where t.[schema_id] = SCHEMA_ID('" & sXMLSchemaCollectionOwner.Replace("'", "''") & "') and t.name = '" & sXMLSchemaCollectionName.Replace("'", "''") & "'"

                        If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, oRs) Then Return False

                        Do While oRs.Read
                            lServiceBrokerContracts.Add(oRs.Item(0))
                        Loop
                        oRs.Close()
                    End If

                    ' Services are reached through contracts, so with no contracts found there is
                    ' nothing to search for.
                    If lServiceBrokerContracts.Count Then
                        If g_oUserSettings.CheckSchemaForAdditionalObjects And g_oUserSettings.CheckSchemaForMissingObjects And g_oUserSettings.CheckServiceBrokerServices Then
                            ' Adds sys.service_contract_usages and sys.services to reach the
                            ' services offering one of those contracts.
                            sSQL = "select s.name from sys.message_type_xml_schema_collection_usages mt join sys.xml_schema_collections t " & _
                                   "on mt.xml_collection_id = t.xml_collection_id " & _
                                   "join sys.service_message_types smt on smt.message_type_id = mt.message_type_id " & _
                                   "join sys.service_contract_message_usages scmu on scmu.message_type_id = smt.message_type_id " & _
                                   "join sys.service_contracts sc on sc.service_contract_id = scmu.service_contract_id " & _
                                   "join sys.service_contract_usages scu on scu.service_contract_id = sc.service_contract_id " & _
                                   "join sys.services s on s.service_id = scu.service_id " & _
                                   "where t.[schema_id] = SCHEMA_ID('" & sXMLSchemaCollectionOwner.Replace("'", "''") & "') and t.name = '" & sXMLSchemaCollectionName.Replace("'", "''") & "'"

                            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, oRs) Then Return False

                            Do While oRs.Read
                                lServiceBrokerServices.Add(oRs.Item(0))
                            Loop
                            oRs.Close()
                        End If
                    End If
                End If

                ' Go with the drops...
                sSQL = "begin tran"
                ' Opens an explicit transaction so every drop and the recreate commit or roll back
                ' together; if it fails, nothing has changed yet and the method returns False.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then Return False

                ' Set only after begin tran succeeded, so the Catch block never sends a rollback
                ' without an open transaction.
                bTransActive = True

                ' Drop any aggregate functions first
                For Each arrDependencies In lAggFunctionDepsList
                    ' Aggregates are the first kind dropped; each loop below handles one kind and
                    ' throws on its first failure, leaving the rollback to the Catch block.
                    sSQL = GetDropAggregateFunctionSQL(arrDependencies(0), arrDependencies(1))

                    ' Bracketed schema and name, used as the permissions key and in the messages.
                    sFullObjectName = "[" & arrDependencies(0) & "].[" & arrDependencies(1) & "]"

                    ' When CheckForPermissions is off, the object's permissions are read while it
                    ' still exists, before the drop; ContainsKey keeps an object reached twice
                    ' from being added again.
                    If Not g_oUserSettings.CheckForPermissions Then
                        If Not dicAggFunction_Permissions.ContainsKey(sFullObjectName) Then
                            dicAggFunction_Permissions.Add(sFullObjectName, GetPermissionsForObject(TSQL.Server.Target, arrDependencies(0), arrDependencies(1), CompareDatabases.DatabaseObjectTypes.db_AggregateFunction))
                        End If
                    End If

                    ' ExecuteNoRs reports failure through its return value and sErr, not by
                    ' throwing, which is why each drop branches on the result.
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then

                        thisRetryRecord.FullObjectName = sFullObjectName
                        ' Marked Failed because the aggregate no longer exists after the drop; the
                        ' message gives the collection change as the reason.
                        thisRetryRecord.OperationResult = CompAndSync.ProcessStatus.Failed
                        thisRetryRecord.Message = "The Aggregated Function " & sFullObjectName & " has to be re-created as it has been dropped " & _
                            "due to the dependence on the XML Schema Collection " & _
                            "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                            "XML Schema Collection required altering."
                        thisRetryRecord.ProcessType = CompAndSync.OperationType.AggregateFunctionsCreate
                        retryList.Add(thisRetryRecord)

                        capturedStatement(0) = "The Aggregated Function " & sFullObjectName & " is dropped " & _
                            "due to the dependence on the XML Schema Collection " & _
                            "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                            "XML Schema Collection required altering. It will be re-created in a later statement."
                        capturedStatement(1) = sSQL
                        ' Cloned so later writes to capturedStatement leave this entry unchanged.
                        capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                    Else

                        ' The server's error text is appended to a message naming both the
                        ' collection and the dependent, then thrown so the Catch block rolls back.
                        sErr = "Updating XML Schema Collection [" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] failed as the Aggregated Function " & sFullObjectName & " is " & _
                                   "dependant on it and could not be dropped and re-created due to the following error:" & _
                            Environment.NewLine & sErr

                        Throw New Exception(sErr)
                    End If

                Next

                ' Drop any UDFs
                For Each arrDependencies In lUDFDepsList
                    ' Same pattern as the aggregates, for the other functions, with permissions
                    ' kept in dicUDF_Permissions.
                    sSQL = GetDropFunctionSQL(arrDependencies(0), arrDependencies(1))

                    sFullObjectName = "[" & arrDependencies(0) & "].[" & arrDependencies(1) & "]"

                    If Not g_oUserSettings.CheckForPermissions Then
                        If Not dicUDF_Permissions.ContainsKey(sFullObjectName) Then
                            dicUDF_Permissions.Add(sFullObjectName, GetPermissionsForObject(TSQL.Server.Target, arrDependencies(0), arrDependencies(1), CompareDatabases.DatabaseObjectTypes.db_UserDefinedFunction))
                        End If
                    End If

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then

                        thisRetryRecord.FullObjectName = sFullObjectName
                        thisRetryRecord.OperationResult = CompAndSync.ProcessStatus.Failed
                        thisRetryRecord.Message = "The Function " & sFullObjectName & " has to be re-created as it has been dropped " & _
                            "due to the dependence on the XML Schema Collection " & _
                            "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                            "XML Schema Collection required altering."
                        thisRetryRecord.ProcessType = CompAndSync.OperationType.UDFCreate
                        retryList.Add(thisRetryRecord)

                        capturedStatement(0) = "The Function " & sFullObjectName & " is dropped " & _
                            "due to the dependence on the XML Schema Collection " & _
                            "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                            "XML Schema Collection required altering. It will be re-created in a later statement."
                        capturedStatement(1) = sSQL
                        capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                    Else

                        sErr = "Updating XML Schema Collection [" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] failed as the Function " & sFullObjectName & " is " & _
                                   "dependant on it and could not be dropped and re-created due to the following error:" & _
                            Environment.NewLine & sErr

                        Throw New Exception(sErr)
                    End If

                Next

                ' Drop any SPs
                For Each arrDependencies In lSPDepsList
                    ' Covers the P, RF and PC objects; permissions go to dicSP_Permissions.
                    sSQL = GetDropStoredProcedureSQL(arrDependencies(0), arrDependencies(1))

                    sFullObjectName = "[" & arrDependencies(0) & "].[" & arrDependencies(1) & "]"

                    If Not g_oUserSettings.CheckForPermissions Then
                        If Not dicSP_Permissions.ContainsKey(sFullObjectName) Then
                            dicSP_Permissions.Add(sFullObjectName, GetPermissionsForObject(TSQL.Server.Target, arrDependencies(0), arrDependencies(1), CompareDatabases.DatabaseObjectTypes.db_StoredProcedure))
                        End If
                    End If

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then

                        thisRetryRecord.FullObjectName = sFullObjectName
                        thisRetryRecord.OperationResult = CompAndSync.ProcessStatus.Failed
                        thisRetryRecord.Message = "The Stored Procedure " & sFullObjectName & " has to be re-created as it has been dropped " & _
                            "due to the dependence on the XML Schema Collection " & _
                            "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                            "XML Schema Collection required altering."
                        thisRetryRecord.ProcessType = CompAndSync.OperationType.UDFCreate
                        retryList.Add(thisRetryRecord)

                        capturedStatement(0) = "The Stored Procedure " & sFullObjectName & " is dropped " & _
                           "due to the dependence on the XML Schema Collection " & _
                           "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                           "XML Schema Collection required altering. It will be re-created in a later statement."
                        capturedStatement(1) = sSQL
                        capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                    Else

                        sErr = "Updating XML Schema Collection [" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] failed as the Stored Procedure " & sFullObjectName & " is " & _
                                   "dependant on it and could not be dropped and re-created due to the following error:" & _
                            Environment.NewLine & sErr

                        Throw New Exception(sErr)
                    End If

                Next

                ' Drop any UDDTs
                For Each arrDependencies In lUDDTDepsList
                    ' Table types are dropped without any permissions being captured, unlike the
                    ' routines above.
                    sSQL = GetDropUDDTSQL(arrDependencies(0), arrDependencies(1))

                    sFullObjectName = "[" & arrDependencies(0) & "].[" & arrDependencies(1) & "]"

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then

                        thisRetryRecord.FullObjectName = sFullObjectName
                        thisRetryRecord.OperationResult = CompAndSync.ProcessStatus.Failed
                        thisRetryRecord.Message = "The User Defined Table Type " & sFullObjectName & " has to be re-created as it has been dropped " & _
                            "due to the dependence on the XML Schema Collection " & _
                            "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                            "XML Schema Collection required altering."
                        ' Table types are recorded under the user-defined data type create
                        ' operation.
                        thisRetryRecord.ProcessType = CompAndSync.OperationType.UserDefinedDataTypesCreate
                        retryList.Add(thisRetryRecord)

                        capturedStatement(0) = "The User Defined Table Type " & sFullObjectName & " is dropped " & _
                           "due to the dependence on the XML Schema Collection " & _
                           "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                           "XML Schema Collection required altering. It will be re-created in a later statement."
                        capturedStatement(1) = sSQL
                        capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                    Else

                        sErr = "Updating XML Schema Collection [" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] failed as the User Defined Table Type " & sFullObjectName & " is " & _
                                   "dependant on it and could not be dropped and re-created due to the following error:" & _
                            Environment.NewLine & sErr

                        Throw New Exception(sErr)
                    End If

                Next

                ' Drop any Table Columns
                For Each arrDependencies In lTablesDepsList
                    ' Retypes the column as untyped xml instead of dropping it, which removes the
                    ' binding while keeping the column; closing brackets are doubled so a table
                    ' named a]b becomes [a]]b]. The column is declared NULL whatever its
                    ' nullability was.
                    sSQL = "ALTER TABLE [" & arrDependencies(0).Replace("]", "]]") & "].[" & arrDependencies(1).Replace("]", "]]") & "] ALTER COLUMN [" & arrDependencies(2).Replace("]", "]]") & "] XML NULL"

                    ' Three-part name including the column, so two bound columns of one table get
                    ' separate entries.
                    sFullObjectName = "[" & arrDependencies(0) & "].[" & arrDependencies(1) & "].[" & arrDependencies(2) & "]"

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then

                        thisRetryRecord.FullObjectName = sFullObjectName
                        thisRetryRecord.OperationResult = CompAndSync.ProcessStatus.Failed
                        thisRetryRecord.Message = "The Table column " & sFullObjectName & " has to be altered as it has been altered " & _
                            "due to the dependence on the XML Schema Collection " & _
                            "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                            "XML Schema Collection required altering."
                        ' Recorded as a column difference; the message says the column is
                        ' re-altered in a later statement.
                        thisRetryRecord.ProcessType = CompAndSync.OperationType.ColumnsDiffer
                        retryList.Add(thisRetryRecord)

                        capturedStatement(0) = "The Table column " & sFullObjectName & " is altered " & _
                           "due to the dependence on the XML Schema Collection " & _
                           "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                           "XML Schema Collection required altering. It will be re-altered in a later statement."
                        capturedStatement(1) = sSQL
                        capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                    Else

                        sErr = "Updating XML Schema Collection [" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] failed as the Table column " & sFullObjectName & " is " & _
                                   "dependant on it and could not be altered and re-altered due to the following error:" & _
                            Environment.NewLine & sErr

                        Throw New Exception(sErr)
                    End If

                Next

                ' Drop Service Broker Services
                For Each ServiceName In lServiceBrokerServices
                    ' Services go before contracts, and contracts before message types: the
                    ' reverse of the order the queries found them, so nothing dropped is still
                    ' referenced by an object that remains.
                    sSQL = GetDropServiceBrokerServiceSQL(ServiceName)

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then

                        ' Service Broker names are stored bare, with no schema or brackets.
                        thisRetryRecord.FullObjectName = ServiceName
                        thisRetryRecord.OperationResult = CompAndSync.ProcessStatus.Failed
                        thisRetryRecord.Message = "The Service Broker Service " & ServiceName & _
                                                  " has to be re-created as it has been dropped " & _
                                                  "due to the dependence on the XML Schema Collection " & _
                                                  "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                                                  "XML Schema Collection required altering."
                        thisRetryRecord.ProcessType = CompAndSync.OperationType.ServiceBrokerServicesCreate
                        retryList.Add(thisRetryRecord)

                        capturedStatement(0) = "The Service Broker Service " & ServiceName & _
                                               " is dropped " & _
                                               "due to the dependence on the XML Schema Collection " & _
                                               "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                                               "XML Schema Collection required altering. It will be re-created in a later statement."
                        capturedStatement(1) = sSQL
                        capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                    Else

                        sErr = "Updating XML Schema Collection [" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] failed as the Service Broker Service " & ServiceName & " is " & _
                                   "dependant on it and could not be dropped and re-created due to the following error:" & _
                            Environment.NewLine & sErr

                        Throw New Exception(sErr)
                    End If

                Next

                ' Drop Service Broker Contracts
                For Each ServiceContractName In lServiceBrokerContracts
                    ' Runs after every found service has been dropped, so none of those services
                    ' still uses these contracts.
                    sSQL = GetDropServiceBrokerContractSQL(ServiceContractName)

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then

                        thisRetryRecord.FullObjectName = ServiceContractName
                        thisRetryRecord.OperationResult = CompAndSync.ProcessStatus.Failed
                        thisRetryRecord.Message = "The Service Broker Contract " & ServiceContractName & _
                                                  " has to be re-created as it has been dropped " & _
                                                  "due to the dependence on the XML Schema Collection " & _
                                                  "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                                                  "XML Schema Collection required altering."
                        thisRetryRecord.ProcessType = CompAndSync.OperationType.ServiceBrokerContractsCreate
                        retryList.Add(thisRetryRecord)

                        capturedStatement(0) = "The Service Broker Contract " & ServiceContractName & _
                                               " is dropped " & _
                                               "due to the dependence on the XML Schema Collection " & _
                                               "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                                               "XML Schema Collection required altering. It will be re-created in a later statement."
                        capturedStatement(1) = sSQL
                        capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                    Else

                        sErr = "Updating XML Schema Collection [" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] failed as the Service Broker Contract " & ServiceContractName & " is " & _
                                   "dependant on it and could not be dropped and re-created due to the following error:" & _
                            Environment.NewLine & sErr

                        Throw New Exception(sErr)
                    End If

                Next

                ' Drop Service Broker Message Types
                For Each MsgTypeName In lServiceBrokerMessageTypes
                    ' Last of the dependents: once the found contracts are gone, these message
                    ' types can be dropped.
                    sSQL = GetDropServiceBrokerMessageTypeSQL(MsgTypeName)

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then

                        thisRetryRecord.FullObjectName = MsgTypeName
                        thisRetryRecord.OperationResult = CompAndSync.ProcessStatus.Failed
                        thisRetryRecord.Message = "The Service Broker Message Type " & MsgTypeName & _
                                                  " has to be re-created as it has been dropped " & _
                                                  "due to the dependence on the XML Schema Collection " & _
                                                  "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                                                  "XML Schema Collection required altering."
                        thisRetryRecord.ProcessType = CompAndSync.OperationType.ServiceBrokerMessageTypesCreate
                        retryList.Add(thisRetryRecord)

                        capturedStatement(0) = "The Service Broker Message Type " & MsgTypeName & _
                                               " is dropped " & _
                                               "due to the dependence on the XML Schema Collection " & _
                                               "[" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] where the " & _
                                               "XML Schema Collection required altering. It will be re-created in a later statement."
                        capturedStatement(1) = sSQL
                        capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                    Else

                        sErr = "Updating XML Schema Collection [" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "] failed as the Service Broker Message Type " & MsgTypeName & " is " & _
                                   "dependant on it and could not be dropped and re-created due to the following error:" & _
                            Environment.NewLine & sErr

                        Throw New Exception(sErr)
                    End If

                Next

                ' Drop XML Schema Collection
                sSQL = GetDropXMLSchemaCollectionSQL(XMLSchemaCollectionSchemaName)

                ' The collection is dropped only after each dependent found above has been removed
                ' or untyped, since the server refuses to drop a collection still in use.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                    Throw New Exception(sErr)
                End If

                ' Only the drop entry carries a description; the create and extended-property
                ' entries that follow use an empty one.
                capturedStatement(0) = "Updating XML Schema Collection [" & sXMLSchemaCollectionOwner & "].[" & sXMLSchemaCollectionName & "]"
                capturedStatement(1) = sSQL
                capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                ' Create the XML Schema Collection
                oXmlSchemaCollectionProperties = GetXmlSchemaCollectionProperties(XMLSchemaCollectionSchemaName)
                ' oXmlSchemaCollectionProperties also supplies the extended-property statements
                ' run below.
                sSQL = GetAddXMLSchemaCollectionSQL(oXmlSchemaCollectionProperties)

                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                    Throw New Exception(sErr)
                End If

                capturedStatement(0) = ""
                capturedStatement(1) = sSQL
                capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                ' Each extended-property statement runs inside the same transaction and is
                ' captured in turn, after the create.
                For Each sExtPropStatement As String In oXmlSchemaCollectionProperties.extended_properties

                    ' Run any additional XML Schema Collection Extended properties...
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sExtPropStatement, sErr) Then
                        Throw New Exception(sErr)
                    End If

                    capturedStatement(0) = ""
                    capturedStatement(1) = sExtPropStatement
                    capturedStatements.Add(DirectCast(capturedStatement.Clone, String()))

                Next

                ' After this commit succeeds, the Catch block no longer rolls back.
                sSQL = "commit"
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                    Throw New Exception(sErr)
                End If

                ' Cleared straight after commit so an exception from CaptureSQL does not send a
                ' rollback with no transaction open.
                bTransActive = False

                ' Captured pairs are replayed in execution order, with True as the third argument
                ' to CaptureSQL.
                For Each capturedStatement In capturedStatements
                    CaptureSQL(capturedStatement(0), capturedStatement(1), True)
                Next

                Return True

            Catch Ex As Exception

                ' The thrown messages already carry context, so sErr becomes the exception text,
                ' replacing any raw error left in it.
                sErr = Ex.Message

                If bTransActive Then
                    Dim sAnotherError As String = String.Empty
                    ' Rollback errors go to a separate variable so they can't overwrite the
                    ' message in sErr, and a failed rollback is ignored.
                    g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "rollback", sAnotherError)
                End If

                Return False

            End Try

        Finally
            ' Also closes the reader when an exception arrives while a result set is still being
            ' read.
            If (Not oRs Is Nothing) Then
                If Not oRs.IsClosed Then
                    oRs.Close()
                End If
            End If

            ' Runs on every exit, whether success, early return or error, to reset session SET
            ' options.
            ResetSetOptions()
        End Try

    End Function

#End Region

End Class
