' Generates T-SQL that drops, creates or alters Service Broker objects, XML schema collections and
' full-text indexes on the target database so that they match the source. Most Friend functions
' build a statement, often through a private Get...SQL helper, and run it with g_oTSQL.ExecuteNoRs
' against the target. They pass it to CaptureSQL only after it succeeds, turn exceptions into a
' False result with the message in the ByRef error string, and call ResetSetOptions in Finally.
' Most updates drop the object and recreate it from the source definition. Services are instead
' altered in place, and their cached target entry is rewritten after each change. Full-text column
' membership is cached in gdicFullTextColumns, which is built lazily from the target catalog and
' kept in step when an index is added.
Imports System.Xml
Imports Jalvaria.DBGhost.Common.GlobalsAndUtilsModule
Imports IODH = Jalvaria.DBGhost.Common.IndexOptionsDefsHelper
Imports Jalvaria.DBGhost.Common.TSQL

Partial Friend Class AddDropOrChange

    ''' <summary>
    ''' The qualified name is split by SeperateOwnerNameFromString. The existence test compares
    ''' quotename(schema) + '.' + quotename(name) against a literal that wraps each part in brackets
    ''' itself, which matches quotename's output for unbracketed parts. Quotes are doubled only
    ''' inside the N'...' literal; the DROP line uses the parts as given.
    ''' </summary>
    Private Function GetDropXMLSchemaCollectionSQL(ByVal XMLSchemaCollectionSchemaName As String) As String

        Dim strNewSQL As String = ""

        Dim Schema As String = String.Empty
        Dim XMLSchemaCollectionName As String = String.Empty

        Call SeperateOwnerNameFromString(XMLSchemaCollectionSchemaName, Schema, XMLSchemaCollectionName)

        ' IF EXISTS makes the drop a no-op when the collection is absent, so dropping an object
        ' that is already gone does not fail.
        strNewSQL = "IF EXISTS (SELECT * FROM sys.xml_schema_collections c, sys.schemas s WHERE c.schema_id = s.schema_id AND (quotename(s.name) + '.' + quotename(c.name)) = N'[" & _
            Schema.Replace("'", "''") & "].[" & XMLSchemaCollectionName.Replace("'", "''") & "]')" & System.Environment.NewLine & "DROP XML SCHEMA COLLECTION [" & Schema & "].[" & XMLSchemaCollectionName & "]"

        Return strNewSQL

    End Function

    ''' <summary>
    ''' Runs the guarded drop on the target and records the statement.
    ''' </summary>
    Friend Function DropXMLSchemaCollection(ByVal XMLSchemaCollectionSchemaName As String, ByRef sErr As String) As Boolean

        Try
            Dim SQL As String = GetDropXMLSchemaCollectionSQL(XMLSchemaCollectionSchemaName)
            ' A failed execution is raised as an exception so that the Catch is the one exit path
            ' for errors; sErr ends up holding the same message.
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then
                Throw New Exception(sErr)
            End If

            ' Logged only after the statement succeeded, so the captured script holds only what
            ' was applied.
            CaptureSQL("Dropping XML SCHEMA COLLECTION " & XMLSchemaCollectionSchemaName, SQL, True)

            Return True

        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Aligns a target service with the source without dropping it, in this order: queue, contracts
    ''' to remove, contracts to add, authorization. Each ALTER runs as soon as its difference is
    ''' found. A failure returns False at once with sErr set by ExecuteNoRs and leaves earlier
    ''' ALTERs in place. After each successful ALTER the cached target entry is updated so that
    ''' later steps compare against the current state.
    ''' </summary>
    Friend Function UpdateServiceBrokerService(ByVal ServiceName As String, ByRef sErr As String) As Boolean
        Try
            Dim strContract As String
            Dim SQL As String
            Dim arrSourceContracts As New List(Of String)
            Dim colTargetContracts As New Dictionary(Of String, String)
            Dim i As Integer
            Dim SvcSource As CompAndSync.ServiceBrokerService
            Dim SvcTarget As CompAndSync.ServiceBrokerService

            ' Strips one surrounding pair of brackets, e.g. "[MySvc]" becomes "MySvc", because the
            ' global collections are looked up by the bare name.
            If ServiceName.StartsWith("[") And ServiceName.EndsWith("]") Then
                ServiceName = ServiceName.Substring(1, ServiceName.Length - 2)
            End If

            SvcSource = g_colServiceBrokerServicesSource.Item(ServiceName)
            SvcTarget = g_colServiceBrokerServicesTarget.Item(ServiceName)

            If SvcSource.Queue <> SvcTarget.Queue Then
                SQL = "ALTER SERVICE [" & ServiceName & "] ON QUEUE " & SvcSource.Queue
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then
                    CaptureSQL("Altering Service " & ServiceName, SQL, True)
                    ' update dictionary
                    SvcTarget.Queue = SvcSource.Queue
                    ' The entry is removed and added back under the same key so that the
                    ' collection entry reflects the change.
                    g_colServiceBrokerServicesTarget.Remove(ServiceName)
                    g_colServiceBrokerServicesTarget.Add(SvcTarget, ServiceName)
                Else
                    Return False
                End If
            End If

            ' When the comparison is case-insensitive, source contracts are lowered so that
            ' "OrderContract" and "ordercontract" count as the same contract.
            If SvcSource.HasContracts Then
                For Each strContract In SvcSource.Contracts
                    arrSourceContracts.Add(IIf(g_oCompareDBs.ComparisonIsCaseSensitive, strContract, strContract.ToLowerInvariant))
                Next
            End If

            If SvcTarget.HasContracts Then
                For Each strContract In SvcTarget.Contracts
                    ' Maps each normalized name to its original spelling, which is what gets
                    ' written back into the array. Two target contracts that normalize to the same
                    ' key make Add throw, ending the method with False.
                    colTargetContracts.Add(IIf(g_oCompareDBs.ComparisonIsCaseSensitive, strContract, strContract.ToLowerInvariant), strContract)
                Next

                ' Walks from the highest index down because the array is rebuilt shorter after
                ' each drop; the indices still to visit are lower and remain within the new
                ' length.
                For i = UBound(SvcTarget.Contracts) To LBound(SvcTarget.Contracts) Step -1
                    strContract = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, SvcTarget.Contracts(i), SvcTarget.Contracts(i).ToLowerInvariant)

                    ' A target contract with no normalized match in the source is dropped from the
                    ' service.
                    If Not arrSourceContracts.Contains(strContract) Then
                        ' remove contract from service

                        SQL = "ALTER SERVICE [" & ServiceName & "] (DROP CONTRACT [" & SvcTarget.Contracts(i) & "])"
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then
                            CaptureSQL("Altering Service " & ServiceName, SQL, True)

                            ' update dictionary
                            colTargetContracts.Remove(strContract)
                            ' When the last contract goes, the array is emptied and HasContracts
                            ' is cleared; the add step below tests HasContracts before sizing the
                            ' array.
                            If colTargetContracts.Count = 0 Then
                                SvcTarget.Contracts = New String() {}
                                SvcTarget.HasContracts = False
                            Else
                                ' Otherwise the array is resized to the remaining count and
                                ' refilled with the dictionary's original-spelling values.
                                ReDim SvcTarget.Contracts(colTargetContracts.Count - 1)

                                Dim j As Integer = 0
                                For Each strContract In colTargetContracts.Values
                                    SvcTarget.Contracts(j) = strContract
                                    j += 1
                                Next
                            End If

                            g_colServiceBrokerServicesTarget.Remove(ServiceName)
                            g_colServiceBrokerServicesTarget.Add(SvcTarget, ServiceName)

                        Else
                            Return False
                        End If

                    End If
                Next
            End If

            ' Adds run after drops and are checked against colTargetContracts, which by now holds
            ' only target contracts that also exist in the source.
            If SvcSource.HasContracts Then
                For Each strContract In SvcSource.Contracts
                    If Not colTargetContracts.ContainsKey(IIf(g_oCompareDBs.ComparisonIsCaseSensitive, strContract, strContract.ToLowerInvariant)) Then
                        ' add contract to service
                        SQL = "ALTER SERVICE [" & ServiceName & "] (ADD CONTRACT [" & strContract & "])"
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then
                            CaptureSQL("Altering Service " & ServiceName, SQL, True)
                            ' update dictionary
                            i = If(SvcTarget.HasContracts, SvcTarget.Contracts.Length, 0)
                            ReDim Preserve SvcTarget.Contracts(i)
                            SvcTarget.Contracts(i) = strContract
                            SvcTarget.HasContracts = True
                            g_colServiceBrokerServicesTarget.Remove(ServiceName)
                            g_colServiceBrokerServicesTarget.Add(SvcTarget, ServiceName)
                        Else
                            Return False
                        End If

                    End If
                Next
            End If

            ' Ownership is applied last, after the contract set is settled.
            If SvcSource.AUTHORIZATION <> SvcTarget.AUTHORIZATION Then
                ' alter authorization

                SQL = "ALTER AUTHORIZATION ON SERVICE::[" & ServiceName & "] TO [" & SvcSource.AUTHORIZATION & "]"
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then
                    CaptureSQL("Altering Service " & ServiceName, SQL, True)

                    SvcTarget.AUTHORIZATION = SvcSource.AUTHORIZATION
                    g_colServiceBrokerServicesTarget.Remove(ServiceName)
                    g_colServiceBrokerServicesTarget.Add(SvcTarget, ServiceName)
                Else
                    Return False
                End If
            End If

            ' Reaching here means every difference that was found has been applied.
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Has no alter logic of its own; the change is applied entirely by the add path.
    ''' </summary>
    Friend Function UpdateServiceBrokerContract(ByVal ContractName As String, ByRef sErr As String) As Boolean

        ' drop and add
        Return AddServiceBrokerContract(ContractName, sErr)

    End Function

    ''' <summary>
    ''' AddServiceBrokerRoute drops the route and recreates it from the source definition, which
    ''' stands in for an alter.
    ''' </summary>
    Friend Function UpdateServiceBrokerRoute(ByVal RouteName As String, ByRef sErr As String) As Boolean

        Return AddServiceBrokerRoute(RouteName, sErr)

    End Function

    ''' <summary>
    ''' Delegates to the add path for the binding, as the other update functions here do.
    ''' </summary>
    Friend Function UpdateServiceBrokerRemoteServiceBinding(ByVal RemoteServiceBindingName As String, ByRef sErr As String) As Boolean

        Return AddServiceBrokerRemoteServiceBinding(RemoteServiceBindingName, sErr)

    End Function

    Friend Function UpdateServiceBrokerMessageType(ByVal MessageTypeName As String, ByRef sErr As String) As Boolean
        Return AddServiceBrokerMessageType(MessageTypeName, sErr)
    End Function

    ''' <summary>
    ''' Strips one pair of surrounding brackets, e.g. "[C]" to "C". The name is then matched
    ''' unqualified in sys.service_contracts, with quotes doubled inside the literal, and
    ''' rebracketed for DROP.
    ''' </summary>
    Private Function GetDropServiceBrokerContractSQL(ByVal ContractName As String) As String
        If ContractName.StartsWith("[") And ContractName.EndsWith("]") Then
            ContractName = ContractName.Substring(1, ContractName.Length - 2)
        End If

        Dim strNewSQL As String = "IF EXISTS(SELECT * FROM sys.service_contracts WHERE name = N'" & ContractName.Replace("'", "''") & "')" & _
            System.Environment.NewLine & _
            "DROP CONTRACT [" & ContractName & "]"

        Return strNewSQL
    End Function

    ''' <summary>
    ''' Unlike DropXMLSchemaCollection, an execution failure returns False directly with sErr as
    ''' ExecuteNoRs set it; only exceptions reach the Catch.
    ''' </summary>
    Friend Function DropServiceBrokerContract(ByVal ContractName As String, ByRef sErr As String) As Boolean

        Try
            Dim strNewSQL As String = GetDropServiceBrokerContractSQL(ContractName)

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strNewSQL, sErr) Then Return False

            CaptureSQL("Dropping Service Broker Contract " & ContractName, strNewSQL, True)

            Return True

        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Same bracket stripping and guarded drop as for contracts, tested against
    ''' sys.service_message_types.
    ''' </summary>
    Private Function GetDropServiceBrokerMessageTypeSQL(ByVal MessageTypeName As String) As String

        If MessageTypeName.StartsWith("[") And MessageTypeName.EndsWith("]") Then
            MessageTypeName = MessageTypeName.Substring(1, MessageTypeName.Length - 2)
        End If

        Dim strNewSQL As String = "IF EXISTS(SELECT * FROM sys.service_message_types WHERE name = N'" & MessageTypeName.Replace("'", "''") & "')" & _
            System.Environment.NewLine & _
            "DROP MESSAGE TYPE [" & MessageTypeName & "]"

        Return strNewSQL

    End Function

    Friend Function DropServiceBrokerMessageType(ByVal MessageTypeName As String, ByRef sErr As String) As Boolean

        Try

            Dim SQL As String = GetDropServiceBrokerMessageTypeSQL(MessageTypeName)

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then Return False
            ' The description doubles quotes in the name, so the logged label differs from the
            ' name passed in when the name contains an apostrophe.
            CaptureSQL("Dropping Service Broker Message Type " & MessageTypeName.Replace("'", "''"), SQL, True)
            Return True

        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Updates a queue by regenerating its definition from the source database and running it on
    ''' the target. Schema and name are split first, and each loses one pair of brackets before the
    ''' lookup.
    ''' </summary>
    Friend Function UpdateServiceBrokerQ(ByVal QSchemaAndName As String, ByRef sErr As String) As Boolean
        Try
            Dim Schema As String = String.Empty
            Dim QName As String = String.Empty
            Dim SQL As String

            Call SeperateOwnerNameFromString(QSchemaAndName, Schema, QName)
            If Schema.StartsWith("[") And Schema.EndsWith("]") Then
                Schema = Schema.Substring(1, Schema.Length - 2)
            End If
            If QName.StartsWith("[") And QName.EndsWith("]") Then
                QName = QName.Substring(1, QName.Length - 2)
            End If

            ' The statement text comes entirely from the source side, so the target queue is set
            ' from the source's settings whatever its current ones are.
            SQL = g_oCompareDBs.GetServiceBrokerQDefinition(Schema, QName, TSQL.Server.Source, False)

            ' Raising here lets the Catch supply both the False result and the message.
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then Throw New Exception(sErr)
            CaptureSQL("Altering Service Broker Queue " & QSchemaAndName, SQL, True)
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' The guard matches sys.services by bare name; services are not schema-qualified here.
    ''' </summary>
    Private Function GetDropServiceBrokerServiceSQL(ByVal ServiceName As String) As String

        If ServiceName.StartsWith("[") And ServiceName.EndsWith("]") Then
            ServiceName = ServiceName.Substring(1, ServiceName.Length - 2)
        End If

        Dim strNewSQL As String = "IF EXISTS(SELECT * FROM sys.services WHERE [name] = N'" & ServiceName.Replace("'", "''") & "')" & _
            System.Environment.NewLine & _
            "DROP SERVICE [" & ServiceName & "]"

        Return strNewSQL

    End Function

    ''' <summary>
    ''' Runs its own ResetSetOptions in Finally, so callers such as AddServiceBrokerService continue
    ''' with options already reset.
    ''' </summary>
    Friend Function DropServiceBrokerService(ByVal ServiceName As String, ByRef sErr As String) As Boolean

        Try

            Dim SQL As String = GetDropServiceBrokerServiceSQL(ServiceName)
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then Return False
            CaptureSQL("Dropping Service Broker Service " & ServiceName, SQL, True)
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' The existence test on sys.routes lets AddServiceBrokerRoute call this even when the route
    ''' does not yet exist on the target.
    ''' </summary>
    Friend Function DropServiceBrokerRoute(ByVal RouteName As String, ByRef sErr As String) As Boolean
        Try
            Dim SQL As String

            If RouteName.StartsWith("[") And RouteName.EndsWith("]") Then
                RouteName = RouteName.Substring(1, RouteName.Length - 2)
            End If

            SQL = "IF EXISTS(SELECT * FROM sys.routes WHERE [name] = N'" & RouteName.Replace("'", "''") & "')" & _
                System.Environment.NewLine & _
                "DROP ROUTE [" & RouteName & "]"

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then Return False

            CaptureSQL("Dropping Service Broker Route " & RouteName, SQL, True)

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Same guarded-drop pattern for remote service bindings, tested in
    ''' sys.remote_service_bindings.
    ''' </summary>
    Friend Function DropServiceBrokerRemoteServiceBinding(ByVal RemoteServiceBindingName As String, ByRef sErr As String) As Boolean

        Try

            Dim SQL As String

            If RemoteServiceBindingName.StartsWith("[") And RemoteServiceBindingName.EndsWith("]") Then
                RemoteServiceBindingName = RemoteServiceBindingName.Substring(1, RemoteServiceBindingName.Length - 2)
            End If

            SQL = "IF EXISTS(SELECT * FROM sys.remote_service_bindings WHERE [name] = N'" & RemoteServiceBindingName.Replace("'", "''") & "')" & _
                System.Environment.NewLine & _
                "DROP REMOTE SERVICE BINDING [" & RemoteServiceBindingName & "]"

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then Return False

            CaptureSQL("Dropping Service Broker Remote Service Binding " & RemoteServiceBindingName, SQL, True)

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Queues are schema-scoped, so the test matches both schema_name(schema_id) and name, and
    ''' is_ms_shipped = 0 keeps system queues out of the match. The parts are used as
    ''' SeperateOwnerNameFromString returns them, without the bracket stripping that
    ''' UpdateServiceBrokerQ applies.
    ''' </summary>
    Friend Function DropServiceBrokerQ(ByVal QSchemaAndName As String, ByRef sErr As String) As Boolean

        Try
            Dim Schema As String = String.Empty
            Dim QName As String = String.Empty
            Dim SQL As String

            Call SeperateOwnerNameFromString(QSchemaAndName, Schema, QName)

            SQL = "IF EXISTS(SELECT * FROM sys.service_queues WHERE is_ms_shipped = 0 and schema_name([schema_id]) = '" & Schema.Replace("'", "''") & "' and [name] = N'" & QName.Replace("'", "''") & "')" & _
                System.Environment.NewLine & _
                "DROP QUEUE [" & Schema & "].[" & QName & "]"

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then Return False

            ' Logged under a fixed description that does not include the queue name.
            CaptureSQL("Dropping Service Broker Queue", SQL, True)

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Creates a service by dropping any existing one and then running the source definition on the
    ''' target; the same sequence also replaces a service wholesale.
    ''' </summary>
    Friend Function AddServiceBrokerService(ByVal ServiceName As String, ByRef sErr As String) As Boolean
        Try
            If ServiceName.StartsWith("[") And ServiceName.EndsWith("]") Then
                ServiceName = ServiceName.Substring(1, ServiceName.Length - 2)
            End If

            ' If the drop fails, creation stops, so CREATE is never attempted against a service
            ' that still exists.
            If Not DropServiceBrokerService(ServiceName, sErr) Then Return False

            ' The definition is read from the source server, and ObjectDefinition is executed
            ' as-is.
            Dim sb As CompAndSync.ServiceBrokerService = g_oCompareDBs.GetServiceBrokerServiceDefinition(TSQL.Server.Source, ServiceName)

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sb.ObjectDefinition, sErr) Then Return False

            CaptureSQL("Creating Service Broker Service " & ServiceName, sb.ObjectDefinition, True)

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Same drop-then-create sequence as for services, using the source route definition.
    ''' </summary>
    Friend Function AddServiceBrokerRoute(ByVal RouteName As String, ByRef sErr As String) As Boolean
        Try
            If RouteName.StartsWith("[") And RouteName.EndsWith("]") Then
                RouteName = RouteName.Substring(1, RouteName.Length - 2)
            End If

            If Not DropServiceBrokerRoute(RouteName, sErr) Then Return False

            Dim r As CompAndSync.ServiceBrokerRoute = g_oCompareDBs.GetServiceBrokerRouteDefinition(TSQL.Server.Source, RouteName)

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, r.ObjectDefinition, sErr) Then Return False

            CaptureSQL("Creating Service Broker Route " & RouteName, r.ObjectDefinition, True)

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' reset setoptions
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Full-text indexes are altered by dropping and recreating them through AddFullTextIndex.
    ''' </summary>
    Friend Function AlterFullTextIndex(ByVal FullTextIndexName As String, ByRef err As String) As Boolean
        Return AddFullTextIndex(FullTextIndexName, err)
    End Function

    ''' <summary>
    ''' Recreates a full-text index on the target from its source definition. It enables full text,
    ''' drops the existing index, reads the source definition, runs each generated statement and
    ''' then records the indexed columns in the shared cache. On any failure the index is dropped
    ''' again so that no partly built index remains, and err keeps the original message.
    ''' </summary>
    Friend Function AddFullTextIndex(ByVal FullTextIndexName As String, ByRef err As String) As Boolean
        Dim strNewSQL() As String = Nothing
        Try
            Dim sSchema As String = String.Empty
            Dim Tablename As String = String.Empty
            Dim tSchema As String = String.Empty
            FullTextEnable()
            If Not DropFullTextIndex(FullTextIndexName, err, True) Then Return False

            Call SeperateOwnerNameFromString(FullTextIndexName, sSchema, Tablename)
            ' The name is split twice. The second call reuses Tablename as both input and first
            ' output, and the three resulting parts go to the source lookup in this order.
            Call SeperateOwnerNameFromString(Tablename, Tablename, tSchema)

            Dim oFTIndex As CompAndSync.FullTextIndexProperties = g_oCompareDBs.SourceDatabaseFullTextIndexDefinition(sSchema, Tablename, tSchema)
            strNewSQL = g_oCompareDBs.GetFullTextIndexCreateStatements(oFTIndex)
            ' Statements run in the order returned; the first failure throws, which skips the
            ' remaining statements and the cache update.
            For Each sql As String In strNewSQL
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sql, err) Then
                    Throw New Exception(err)
                End If
            Next
            ' Keeps ColumnUsedInFullTextIndex answers current without rereading the target
            ' catalog.
            AddFullTextIndexToDictionary(Tablename, tSchema, oFTIndex.column_list)
            Return True
        Catch ex As Exception
            err = ex.Message
            Dim sTempError As String = String.Empty
            ' The cleanup error goes to a throwaway variable so that err still reports the failure
            ' that triggered cleanup.
            Call DropFullTextIndex(FullTextIndexName, sTempError, False)
            Return False
        Finally
            ' The function name reads the return value already set by Return, so statements are
            ' captured only when the add succeeded: first a header line, then each statement.
            If strNewSQL IsNot Nothing AndAlso strNewSQL.Length > 0 And AddFullTextIndex Then
                CaptureSQL("Adding Full Text Index " & FullTextIndexName, String.Empty, False)
                For Each sql As String In strNewSQL
                    CaptureSQL(String.Empty, sql, True)
                Next
            End If
            ' reset setoptions
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Removes one table's cached entry. If the cache was never built, nothing happens and the
    ''' cache stays unbuilt. The key must use the same "[schema].[table]" form used when the cache
    ''' is built.
    ''' </summary>
    Private Sub RemoveFullTextIndexFromDictionary(ByVal Schema As String, ByVal TableName As String)
        If Not (gdicFullTextColumns Is Nothing) Then
            Dim TableKey As String = "[" & Schema & "].[" & TableName & "]"
            If gdicFullTextColumns.ContainsKey(TableKey) Then
                gdicFullTextColumns.Remove(TableKey)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the cached column set for one table. The cache is built first if it is missing, so
    ''' the new entry sits beside the rows read from the target.
    ''' </summary>
    Private Sub AddFullTextIndexToDictionary(ByVal Schema As String, ByVal TableName As String, ByVal Cols As List(Of CompAndSync.FullTextIndexColumnInfo))
        Dim TableKey As String = "[" & Schema & "].[" & TableName & "]"

        If gdicFullTextColumns Is Nothing Then
            ' GetFullTextColumnsDictionary assigns gdicFullTextColumns itself, so its return value
            ' is not needed here.
            GetFullTextColumnsDictionary()
        End If

        If gdicFullTextColumns.ContainsKey(TableKey) Then
            gdicFullTextColumns.Remove(TableKey)
        End If
        ' The inner dictionary reuses the outer comparer, so column lookups follow the same case
        ' rule as table lookups. A column name repeated in Cols makes Add throw.
        gdicFullTextColumns.Add(TableKey, New Dictionary(Of String, Boolean)(gdicFullTextColumns.Comparer))
        For Each col As CompAndSync.FullTextIndexColumnInfo In Cols
            gdicFullTextColumns(TableKey).Add(col.column_name, True)
        Next
    End Sub

    ''' <summary>
    ''' Lazily builds, per table, the set of target columns that belong to a full-text index. Once
    ''' built, the cache is returned without querying, so later changes show up only through the
    ''' helpers above. Errors propagate to the caller; the Finally only closes the reader.
    ''' </summary>
    Private Function GetFullTextColumnsDictionary() As Dictionary(Of String, Dictionary(Of String, Boolean))
        Dim sErr As String
        Dim ColName As String

        Dim dbr_local As SqlClient.SqlDataReader
        dbr_local = Nothing

        Try
            'build it 
            If gdicFullTextColumns Is Nothing Then

                sErr = String.Empty

                ' Case sensitivity follows the comparison settings; when it is insensitive,
                ' "[dbo].[Docs]" and "[DBO].[docs]" are the same key.
                If g_oCompareDBs.ComparisonIsCaseSensitive = True Then
                    gdicFullTextColumns = New Dictionary(Of String, Dictionary(Of String, Boolean))(StringComparer.InvariantCulture)
                Else
                    gdicFullTextColumns = New Dictionary(Of String, Dictionary(Of String, Boolean))(StringComparer.InvariantCultureIgnoreCase)
                End If

                ' A target version of 8 or lower uses sp_help_fulltext_columns, and only when the
                ' database reports full text as enabled. Later versions read the catalog views
                ' instead.
                If g_oTSQL.TargetServerVersion <= 8 Then
                    Dim sp_sql As String = "if isnull(databaseproperty(db_name(),'IsFulltextEnabled'),0)=1 exec sp_help_fulltext_columns"
                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sp_sql, sErr, dbr_local) Then
                        Throw New Exception(sErr)
                    Else
                        If dbr_local.HasRows Then
                            While dbr_local.Read
                                ' Rows are grouped into one inner dictionary per table key, e.g.
                                ' owner dbo and table Docs give "[dbo].[Docs]". A column listed
                                ' twice for the same table would make Add throw.
                                Dim tablekey As String = "[" & dbr_local("TABLE_OWNER") & "].[" & dbr_local("TABLE_NAME") & "]"
                                ColName = dbr_local("FULLTEXT_COLUMN_NAME")
                                'add column to collection
                                If Not gdicFullTextColumns.ContainsKey(tablekey) Then
                                    gdicFullTextColumns.Add(tablekey, New Dictionary(Of String, Boolean)(gdicFullTextColumns.Comparer))
                                End If
                                gdicFullTextColumns(tablekey).Add(ColName, True)
                            End While
                            dbr_local.Close()
                        End If
                    End If
                Else
                    ' Uses the same three column aliases as the procedure output, so both branches
                    ' read rows identically; results are ordered by owner, table and column_id.
                    Dim sp_sql As String = "select TABLE_OWNER=s.name,TABLE_NAME=so.name,FULLTEXT_COLUMN_NAME=c.name from sys.fulltext_index_columns ft " & _
                                            "join sys.objects so on so.[object_id] = ft.[object_id] " & _
                                            "join sys.schemas s on s.[schema_id] = so.[schema_id] " & _
                                            "join sys.columns c on c.[object_id] = ft.[object_id] and c.column_id = ft.column_id " & _
                                            "order by 1,2,ft.column_id"
                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sp_sql, sErr, dbr_local) Then
                        Throw New Exception(sErr)
                    Else
                        If dbr_local.HasRows Then
                            While dbr_local.Read
                                Dim tablekey As String = "[" & dbr_local("TABLE_OWNER") & "].[" & dbr_local("TABLE_NAME") & "]"
                                ColName = dbr_local("FULLTEXT_COLUMN_NAME")
                                'add column to collection
                                If Not gdicFullTextColumns.ContainsKey(tablekey) Then
                                    gdicFullTextColumns.Add(tablekey, New Dictionary(Of String, Boolean)(gdicFullTextColumns.Comparer))
                                End If
                                gdicFullTextColumns(tablekey).Add(ColName, True)
                            End While
                            dbr_local.Close()
                        End If
                    End If
                End If
            End If

            Return gdicFullTextColumns
        Finally
            ' Closes the reader on every path, including when the read loop throws before reaching
            ' its own Close.
            If Not dbr_local Is Nothing Then
                If Not dbr_local.IsClosed Then
                    dbr_local.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the cached set for "[Schema].[TableName]" contains the column; an
    ''' unknown table yields False. The first call may throw while it builds the cache.
    ''' </summary>
    Private Function ColumnUsedInFullTextIndex(ByVal Schema As String, ByVal TableName As String, ByVal ColumnName As String) As Boolean
        Dim FullTextColumns As Dictionary(Of String, Dictionary(Of String, Boolean)) = GetFullTextColumnsDictionary()
        Dim retVal As Boolean = False

        If FullTextColumns.ContainsKey("[" & Schema & "].[" & TableName & "]") Then
            retVal = FullTextColumns("[" & Schema & "].[" & TableName & "]").ContainsKey(ColumnName)
        End If
        Return retVal
    End Function

End Class
