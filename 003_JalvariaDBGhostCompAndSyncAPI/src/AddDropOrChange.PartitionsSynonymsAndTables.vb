' Copies schema objects from a source database to a target one: partitions, synonyms, Service
' Broker objects, XML schema collections, check constraints and table options. Most Add methods
' drop the object on the target, read its definition from the source through g_oCompareDBs, run it
' on the target through g_oTSQL, and then pass the run SQL to CaptureSQL. CaptureSQL is called
' only after a statement succeeds, so only applied SQL is recorded. The Friend and Public methods
' report failure by returning False or Failed with the message in sErr, while
' AddPartioningSchemeFilegroup raises errors to its caller. Most methods call ResetSetOptions in a
' Finally block, so it runs whether they succeed or fail.
Imports System.Data.SqlClient

Partial Friend Class AddDropOrChange
    Private mvarSpecialValue As Integer

#Region "Partitioning"
    ''' <summary>
    ''' Gets, from the source, the partition scheme that uses the named function and the filegroup
    ''' at position iRangePosition. Where that scheme also exists on the target, it issues NEXT USED
    ''' there so the next split lands on the same filegroup. It returns True on every path that does
    ''' not raise: no filegroup found on the source, scheme missing on the target, or NEXT USED
    ''' applied. Errors come from Err.Raise and are not caught here, so they reach the caller after
    ''' the Finally block runs.
    ''' </summary>
    Private Function AddPartioningSchemeFilegroup(ByVal iRangePosition As Short, ByVal PartitionFunctionName As String) As Boolean
        Dim rsSysObjects As SqlDataReader = Nothing
        Dim sErr As String = String.Empty
        Dim sSQL As String
        Dim sSQLExists As String
        Dim sFilegroupName As String = String.Empty
        Dim sPartitionSchemeName As String = String.Empty

        Try
            ' With NOCOUNT on, the reader's first result is the SELECT rows rather than row-count
            ' messages.
            sSQL = "set nocount on"
            sSQL += " select"
            sSQL += " s_name=ps.[name]"
            sSQL += " ,fg=ds.[name]"
            sSQL += " from"
            sSQL += " sys.partition_schemes ps"
            sSQL += " join sys.partition_functions pf on pf.function_id = ps.function_id"
            sSQL += " join sys.destination_data_spaces dds on dds.partition_scheme_id=ps.data_space_id"
            sSQL += " join sys.data_spaces ds on dds.data_space_id=ds.data_space_id"
            sSQL += " where"
            ' Single quotes are doubled so the function name stays inside the string literal, e.g.
            ' O'Brien becomes O''Brien.
            sSQL += " pf.[name]='" & Replace(PartitionFunctionName, "'", "''") & "'"
            ' destination_id is the 1-based position of a destination in the scheme, so
            ' iRangePosition picks exactly one filegroup for each scheme that uses this function.
            sSQL += " and dds.destination_id=" & iRangePosition
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sErr, rsSysObjects) = False Then
                Err.Raise(-2147221504, "AddPartioningSchemeFilegroup()", sErr & vbNewLine & "Error caused by SQL: " & vbNewLine & sSQL)
            End If
            ' Each row overwrites the two variables, so if several schemes use the function, the
            ' last row read wins.
            Do While rsSysObjects.Read
                sPartitionSchemeName = rsSysObjects("s_name")
                sFilegroupName = rsSysObjects("fg")
            Loop
            rsSysObjects.Close()
            ' An empty filegroup name means the source query returned no row, so there is nothing
            ' to align and the method succeeds without changes.
            If sFilegroupName = String.Empty Then
                AddPartioningSchemeFilegroup = True
                Exit Function
            End If

            ' The scheme name comes from the source but is checked on the target, because NEXT
            ' USED can only be applied to a scheme that already exists there.
            sSQLExists = "select 1 from sys.partition_schemes where [name]='" & Replace(sPartitionSchemeName, "'", "''") & "'"
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQLExists, sErr, rsSysObjects) = False Then
                Err.Raise(-2147221504, "AddPartioningSchemeFilegroup()", sErr & vbNewLine & "Error caused by SQL: " & vbNewLine & sSQLExists)
            End If
            ' The return value is True when the target has no such scheme, and that case leaves
            ' the method at the next check.
            AddPartioningSchemeFilegroup = rsSysObjects.HasRows = False
            rsSysObjects.Close()
            If AddPartioningSchemeFilegroup = True Then Exit Function

            ' Only reached when the source has a filegroup at this range position and the scheme
            ' exists on the target. The SPLIT RANGE that follows always needs a NEXT USED filegroup.
            ' NEXT USED then sets the target's next filegroup to match the source's.
            sSQL = "ALTER PARTITION SCHEME [" & sPartitionSchemeName & "] NEXT USED [" & sFilegroupName & "]"

            ' Success is recorded with CaptureSQL; on failure the target's error text and the
            ' failing SQL are raised together.
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                CaptureSQL("Altering Partioning Scheme " & sPartitionSchemeName, sSQL, True)
            Else
                Err.Raise(-2147221504, "AddPartioningSchemeFilegroup()", sErr & vbNewLine & "Error caused by SQL: " & vbNewLine & sSQL)
            End If

            AddPartioningSchemeFilegroup = True

        Finally
            ' The reader may still be open if Err.Raise fired between ExecuteWithRs and Close, so
            ' it is closed here on every exit path.
            If rsSysObjects IsNot Nothing Then
                If rsSysObjects.IsClosed = False Then rsSysObjects.Close()
            End If

            ResetSetOptions()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Drops a partition function on the target. Because of the IF EXISTS guard, a missing function
    ''' is not an error and the method still returns True. The inner Try turns exceptions into False
    ''' plus sErr, and the outer Finally resets set options either way.
    ''' </summary>
    Friend Function DropPartitionFunction(ByVal PartitionFunctionName As String, ByRef sErr As String) As Boolean
        Try
            Dim sSQL As String

            Try
                ' Removes one enclosing pair of brackets so the name can be used both as a string
                ' literal and inside fresh brackets, e.g. "[pf_Daily]" gives Mid(s, 2, 10 - 2) =
                ' "pf_Daily".
                If Left(PartitionFunctionName, 1) = "[" And Right(PartitionFunctionName, 1) = "]" Then
                    PartitionFunctionName = Mid(PartitionFunctionName, 2, Len(PartitionFunctionName) - 2)
                End If
                sSQL = "IF EXISTS(SELECT * FROM sys.partition_functions WHERE [name] = N'" & PartitionFunctionName.Replace("'", "''") & "')" & _
                    vbNewLine & "DROP PARTITION FUNCTION [" & PartitionFunctionName & "]"

                ' A failed execution returns False with sErr filled by ExecuteNoRs, and nothing is
                ' captured.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then Return False
                CaptureSQL("Dropping Partition Function " & PartitionFunctionName, sSQL, True)
                Return True

            Catch ex As Exception
                sErr = ex.Message
                Return False
            End Try
        Finally
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Creates the scheme on the target from the first definition the source returns. Unlike the
    ''' other Add methods, it does not drop the scheme first.
    ''' </summary>
    Friend Function AddPartitionScheme(ByVal PartitionSchemeName As String, ByRef sErr As String) As Boolean
        Try
            Dim oPartitionScheme As CompAndSync.PartitionSchemeProperties
            Dim coll As Collection = Nothing

            g_oCompareDBs.GetPartitionSchemeDefinitions(PartitionSchemeName, TSQL.Server.Source, coll)
            ' VB Collection indexes start at 1. An empty collection throws here, and the Catch
            ' turns that into False with the message in sErr.
            oPartitionScheme = coll(1)

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, oPartitionScheme.CreateStatement, sErr) = False Then Return False
            CaptureSQL("Creating Partition Scheme " & PartitionSchemeName, oPartitionScheme.CreateStatement, True)
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

    Friend Function UpdatePartitionScheme(ByVal PartitionSchemeName As String, ByRef sErr As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Works like DropPartitionFunction: brackets are stripped, the name is escaped for the
    ''' literal, and IF EXISTS makes a missing scheme a successful no-op.
    ''' </summary>
    Friend Function DropPartitionScheme(ByVal PartitionSchemeName As String, ByRef sErr As String) As Boolean
        Try
            Dim sSQL As String

            Try
                If Left(PartitionSchemeName, 1) = "[" And Right(PartitionSchemeName, 1) = "]" Then
                    PartitionSchemeName = Mid(PartitionSchemeName, 2, Len(PartitionSchemeName) - 2)
                End If

                'drop partition scheme [ps_Datetime_Daily]
                sSQL = "IF  EXISTS (SELECT * FROM sys.partition_schemes WHERE name = N'" & PartitionSchemeName.Replace("'", "''") & "')" & _
                    vbNewLine & "DROP PARTITION SCHEME [" & PartitionSchemeName & "]"

                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then Return False
                CaptureSQL("Dropping Partition Scheme " & PartitionSchemeName, sSQL, True)
                Return True
            Catch ex As Exception
                sErr = ex.Message
                Return False
            End Try

        Finally
            ResetSetOptions()
        End Try
    End Function


#Region "Synonym"

    ''' <summary>
    ''' Recreates a synonym given as a schema-qualified name by dropping it on the target, reading
    ''' its definition from the source, creating it, and then applying its extended properties.
    ''' </summary>
    Friend Function AddSynonym(ByVal SynonymSchemaName As String, ByRef sErr As String) As Boolean
        Try
            If DropSynonym(SynonymSchemaName, sErr) = False Then Return False

            Dim sSchema As String = String.Empty : Dim sSynonymName As String = String.Empty
            SeperateOwnerNameFromString(SynonymSchemaName, sSchema, sSynonymName)
            Dim Synonym As CompAndSync.SynonymProperties = g_oCompareDBs.GetSynonymDefinition(sSchema, sSynonymName, TSQL.Server.Source)

            ' Throwing sends control to the Catch, which copies the same text back into sErr and
            ' returns False.
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, Synonym.CreateStatement, sErr) = False Then Throw New Exception(sErr)
            CaptureSQL("Creating Synonym " & SynonymSchemaName, Synonym.CreateStatement, True)

            ' An extended-property statement that fails is neither captured nor allowed to stop
            ' the loop. Its error text stays in sErr even though the method then returns True.
            If Synonym.extended_properties.Count <> 0 Then
                For Each sql As String In Synonym.extended_properties
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sql, sErr) Then
                        CaptureSQL(String.Empty, sql, True)
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' An update is a full drop and re-create through AddSynonym, so any change to the synonym is
    ''' handled the same way as an add.
    ''' </summary>
    Friend Function UpdateSynonym(ByVal SynonymSchemaName As String, ByRef sErr As String) As Boolean
        Return AddSynonym(SynonymSchemaName, sErr)
    End Function

    ''' <summary>
    ''' Splits the qualified name into schema and synonym name and drops the synonym only if
    ''' sys.synonyms shows it in that schema, so a missing synonym still returns True.
    ''' </summary>
    Friend Function DropSynonym(ByVal SynonymSchemaName As String, ByRef sErr As String) As Boolean
        Try

            Dim sSQL As String : Dim sSynonymName As String : Dim sSchema As String
            sSchema = String.Empty : sSynonymName = String.Empty
            SeperateOwnerNameFromString(SynonymSchemaName, sSchema, sSynonymName)
            sSQL = "IF EXISTS(SELECT * FROM sys.synonyms WHERE schema_name(schema_id) = N'" & Replace(sSchema, "'", "''") & "' and name = N'" & Replace(sSynonymName, "'", "''") & "')" & _
            Environment.NewLine & "DROP SYNONYM [" & sSchema & "].[" & sSynonymName & "]"

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then Return False
            CaptureSQL("Dropping Synonym " & SynonymSchemaName, sSQL, True)
            Return True

        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region

#Region "Service Broker Remote Service Binding"

    Friend Function AddServiceBrokerRemoteServiceBinding(ByVal RemoteServiceBindingName As String, ByRef sErr As String) As Boolean
        Try
            'remove quotes
            If RemoteServiceBindingName.StartsWith("[") And RemoteServiceBindingName.EndsWith("]") Then
                RemoteServiceBindingName = RemoteServiceBindingName.Substring(1, RemoteServiceBindingName.Length - 2)
            End If

            ' The existing binding is dropped first so the CREATE from the source definition does
            ' not collide with it.
            If DropServiceBrokerRemoteServiceBinding(RemoteServiceBindingName, sErr) = False Then Return False

            Dim oRemote As CompAndSync.ServiceBrokerGenericType = g_oCompareDBs.GetServiceBrokerRemoteSrvBindingDefinition(RemoteServiceBindingName, TSQL.Server.Source)

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, oRemote.ObjectDefinition, sErr) = False Then Return False
            CaptureSQL("Creating Service Broker Remote Service Binding " & RemoteServiceBindingName, oRemote.ObjectDefinition, True)
            Return True

        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region
    
#Region "Service Broker Queue"

    ''' <summary>
    ''' Drops the queue on the target, then creates it from the SQL the source returns for the split
    ''' schema and queue name.
    ''' </summary>
    Friend Function AddServiceBrokerQ(ByVal QSchemaAndName As String, ByRef sErr As String) As Boolean
        Try
            If DropServiceBrokerQ(QSchemaAndName, sErr) = False Then Return False

            Dim sSchema As String = String.Empty : Dim sQName As String = String.Empty
            SeperateOwnerNameFromString(QSchemaAndName, sSchema, sQName)
            Dim sSQL As String = g_oCompareDBs.GetServiceBrokerQDefinition(sSchema, sQName, TSQL.Server.Source, True)

            ' The thrown message reaches sErr through the Catch, so callers see the target's error
            ' text.
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then Throw New Exception(sErr)
            CaptureSQL("Creating Service Broker Queue " & QSchemaAndName, sSQL, True)

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region
#Region "Service Broker Contract"

    ''' <summary>
    ''' Same drop-then-create flow as the remote service binding, but the definition is taken as the
    ''' first entry of the collection the source fills.
    ''' </summary>
    Friend Function AddServiceBrokerContract(ByVal ContractName As String, ByRef sErr As String) As Boolean
        Try
            Dim coll As Collection = Nothing

            'remove quotes
            If ContractName.StartsWith("[") And ContractName.EndsWith("]") Then
                ContractName = ContractName.Substring(1, ContractName.Length - 2)
            End If

            If DropServiceBrokerContract(ContractName, sErr) = False Then Return False

            g_oCompareDBs.GetServiceBrokerContractDefinitions(ContractName, TSQL.Server.Source, coll)
            ' An empty collection throws at coll(1), and the Catch returns False with that
            ' message.
            Dim c As CompAndSync.ServiceBrokerGenericType = coll(1)

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, c.ObjectDefinition, sErr) = False Then Return False
            CaptureSQL("Creating Service Broker Contract " & ContractName, c.ObjectDefinition, True)
            Return True


        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region

#Region "Service Broker Message Type"

    Friend Function AddServiceBrokerMessageType(ByVal MessageTypeName As String, ByRef sErr As String) As Boolean
        Try
            ' The message type name is passed unchanged to both the drop and the source lookup.
            If DropServiceBrokerMessageType(MessageTypeName, sErr) = False Then Return False

            Dim MessageType As CompAndSync.ServiceBrokerGenericType = g_oCompareDBs.GetServiceBrokerMessageTypeDefinition(MessageTypeName, TSQL.Server.Source)

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, MessageType.ObjectDefinition, sErr) = False Then Throw New Exception(sErr)
            CaptureSQL("Creating Service Broker Message Type " & MessageTypeName, MessageType.ObjectDefinition, True)

            'ext props
            For Each sql As String In MessageType.extended_properties
                ' As with synonyms, a failing extended property leaves its error in sErr but does
                ' not stop the method from returning True.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sql, sErr) Then
                    CaptureSQL(String.Empty, sql, True)
                End If
            Next

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region

#Region "XML Schema Collection"

    ''' <summary>
    ''' Builds the CREATE statement with the whole schema text as one N'' literal, doubling its
    ''' quotes so that embedded apostrophes in the XML do not end the string early.
    ''' </summary>
    Private Function GetAddXMLSchemaCollectionSQL(ByVal xmlsc As CompAndSync.XmlSchemaCollectionProperties) As String
        Return "CREATE XML SCHEMA COLLECTION [" & xmlsc.schema & "].[" & xmlsc.name & "] AS N'" & xmlsc.xml_schema_namespace.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Splits the schema-qualified name and reads the collection's properties from the source
    ''' server.
    ''' </summary>
    Private Function GetXmlSchemaCollectionProperties(ByVal XMLSchemaCollectionSchemaName As String) As CompAndSync.XmlSchemaCollectionProperties
        Dim sSchema As String = "" : Dim sName As String = ""
        SeperateOwnerNameFromString(XMLSchemaCollectionSchemaName, sSchema, sName)
        Return g_oCompareDBs.GetXMLSchemaCollection(sSchema, sName, TSQL.Server.Source)
    End Function

    ''' <summary>
    ''' Drops the collection on the target, recreates it from the source definition, and then
    ''' applies its extended properties.
    ''' </summary>
    Friend Function AddXMLSchemaCollection(ByVal XMLSchemaCollectionSchemaName As String, ByRef sErr As String) As Boolean
        Dim sSQL As String
        Try
            If DropXMLSchemaCollection(XMLSchemaCollectionSchemaName, sErr) = False Then Return False

            Dim xmlsc As CompAndSync.XmlSchemaCollectionProperties = GetXmlSchemaCollectionProperties(XMLSchemaCollectionSchemaName)
            sSQL = GetAddXMLSchemaCollectionSQL(xmlsc)

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then Throw New Exception(sErr)
            CaptureSQL("Creating XML Schema Collection " & XMLSchemaCollectionSchemaName, sSQL, True)

            ' sSQL is reused as the loop variable. After the CREATE is captured, it holds each
            ' extended-property statement in turn.
            For Each sSQL In xmlsc.extended_properties
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                    CaptureSQL(String.Empty, sSQL, True)
                End If
            Next


            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Works in two modes chosen by CreateStatement. When it is empty, the constraint is dropped,
    ''' recreated on the target, and its extended properties are applied. When it is non-empty,
    ''' nothing runs and the generated SQL is returned through CreateStatement. Server chooses which
    ''' side the definition is read from.
    ''' </summary>
    Public Function AddCheckConstraint(ByVal SchemaTableNameCheckName As String, ByRef sErr As String, Optional ByRef CreateStatement As String = "", Optional ByVal Server As TSQL.Server = TSQL.Server.Source) As Boolean
        Try
            'This sub is used for both adding and updates
            'Add: CreateStatement = vbNullString
            'Update: CreateStatement contains the SQL

            Dim sSQL As String : Dim sSchema As String : Dim sCheckConstraintName As String : Dim sTableSchemaAndName As String
            sTableSchemaAndName = String.Empty : sSchema = String.Empty : sCheckConstraintName = String.Empty
            If CreateStatement.Length = 0 Then
                'We are wanting to also update so first drop
                If DropCheck(SchemaTableNameCheckName, sErr) = False Then Throw New Exception(sErr)
            End If
            ' The first call takes the schema off the name, and the second splits the rest into
            ' table and constraint name. sTableSchemaAndName serves as both input and output of
            ' the second call.
            SeperateOwnerNameFromString(SchemaTableNameCheckName, sSchema, sTableSchemaAndName)
            SeperateOwnerNameFromString(sTableSchemaAndName, sTableSchemaAndName, sCheckConstraintName)
            sSQL = g_oCompareDBs.GetCheckDefinitionAsSQL(Server, sSchema, sTableSchemaAndName, sCheckConstraintName)
            If CreateStatement.Length = 0 Then
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then Throw New Exception(sErr)
                CaptureSQL("Creating Check constraint " & SchemaTableNameCheckName, sSQL, True)

                Dim oCheckConstraint As CompAndSync.CheckConstraintProperties = g_oCompareDBs.GetCheckConstraintAsStructure(Server, sSchema, sTableSchemaAndName, sCheckConstraintName)
                For Each sSQL In oCheckConstraint.extended_properties
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                        CaptureSQL(String.Empty, sSQL, True)
                    End If
                Next
            Else
                ' CreateStatement is ByRef, so in this mode the caller receives the SQL and the
                ' target is left unchanged.
                CreateStatement = sSQL
            End If

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Passes straight through to g_oCompareDBs, including the ByRef transaction flag and the ANSI
    ''' padding setting, which the caller may read back.
    ''' </summary>
    Private Function GetCreateTableSQL(ByVal Columns As Collection, ByVal Schema As String, ByVal TableName As String, ByRef UseTransaction As Boolean, ByVal PrefixWithTabQty As Integer, ByRef initial_ansi_padding_setting As String) As String
        Return g_oCompareDBs.GetCreateTableSQL(Columns, Schema, TableName, UseTransaction, PrefixWithTabQty, initial_ansi_padding_setting)
    End Function

    ''' <summary>
    ''' Compares the table's options, change tracking and system versioning between source and
    ''' target, and queues the ALTER statements needed on the target. It runs them between BEGIN and
    ''' COMMIT and captures them only after the commit. On success sErr carries any warning text,
    ''' and it is empty when there is no warning.
    ''' </summary>
    Friend Function UpdateTable(ByVal SchemaTableName As String, ByRef sErr As String) As CompAndSync.ProcessStatus
        'We only do alterations here - dropping and adding handled by diff code in main class
        'EX. If a column changes in datatype other than what we offer in the direct alter syntax (please type) we pick this up in the diff code of main class 

        Dim mvarAlterTableSQL As String
        Dim sTableName As String = String.Empty
        Dim sOwner As String = String.Empty
        ' The same message is used whether the source or the target properties fail to load.
        Dim WhatFailed As String = "Failed to retrieve the table properties for " & SchemaTableName
        Dim oSourceTable As CompAndSync.TableProperties
        Dim collAlterTSQL As New List(Of String)
        Dim sWarning As String = String.Empty
        Dim oTargetTable As CompAndSync.TableProperties

        Try

            'Table ext props are handled in Columns update code

            'Table Options
            SeperateOwnerNameFromString(SchemaTableName, sOwner, sTableName)
            oSourceTable = g_oCompareDBs.GetSourceTableProperties(sOwner, sTableName)
            If oSourceTable.property_retrieve_failed Then
                Throw New Exception(WhatFailed)
            End If

            oTargetTable = g_oCompareDBs.GetTargetTableProperties(sOwner, sTableName)
            If oTargetTable.property_retrieve_failed Then
                Throw New Exception(WhatFailed)
            End If

            ' Each sp_tableoption call takes the value from the source; boolean options are passed
            ' as 1 or 0.
            If Not oSourceTable.large_value_types_out_of_row = oTargetTable.large_value_types_out_of_row Then
                collAlterTSQL.Add("EXEC sp_tableoption '[" & oTargetTable.schema & "].[" & oTargetTable.name & "]', 'large value types out of row', " & IIf(oSourceTable.large_value_types_out_of_row = True, "1", "0"))
            End If
            If Not oSourceTable.lock_on_bulk_load = oTargetTable.lock_on_bulk_load Then
                collAlterTSQL.Add("EXEC sp_tableoption '[" & oTargetTable.schema & "].[" & oTargetTable.name & "]', 'table lock on bulk load', " & IIf(oSourceTable.lock_on_bulk_load = True, "1", "0"))
            End If
            If Not oSourceTable.text_in_row_limit = oTargetTable.text_in_row_limit Then
                ' text in row takes the source's numeric limit as written, e.g. a limit of 256
                ' produces ", 256".
                collAlterTSQL.Add("EXEC sp_tableoption '[" & oTargetTable.schema & "].[" & oTargetTable.name & "]', 'text in row', " & CStr(oSourceTable.text_in_row_limit))
            End If

            'Change Tracking
            If mvarServerSourceMajorVersion >= 10 And mvarServerTargetMajorVersion >= 10 Then
                If Not oSourceTable.change_tracking_enabled = oTargetTable.change_tracking_enabled Then
                    If oSourceTable.change_tracking_enabled Then
                        ' ChangeTrackingEnable is called right away, before the queued ALTER and
                        ' outside the transaction below.
                        ChangeTrackingEnable()
                        collAlterTSQL.Add("ALTER TABLE [" & oTargetTable.schema & "].[" & oTargetTable.name & "] ENABLE CHANGE_TRACKING WITH(TRACK_COLUMNS_UPDATED = " & IIf(oSourceTable.is_track_columns_updated_on = True, "ON", "OFF") & ")")
                    Else
                        collAlterTSQL.Add("ALTER TABLE [" & oTargetTable.schema & "].[" & oTargetTable.name & "] DISABLE CHANGE_TRACKING")
                    End If
                End If
            End If

            'System Versioning
            If mvarServerSourceMajorVersion >= 13 And mvarServerTargetMajorVersion >= 13 Then
                If oSourceTable.temporal_type = CompAndSync.TemporalType.SystemVersioned And oTargetTable.temporal_type = CompAndSync.TemporalType.SystemVersioned Then
                    ' A different history table cannot be switched in place, so versioning is
                    ' turned off and then back on pointing at the source's history table. The
                    ' target's old history table is left in place, which the warning reports.
                    If Not oSourceTable.history_table_name = oTargetTable.history_table_name Or Not oSourceTable.history_table_schema = oTargetTable.history_table_schema Then
                        collAlterTSQL.Add("ALTER TABLE [" & oTargetTable.schema & "].[" & oTargetTable.name & "] SET ( SYSTEM_VERSIONING = OFF )")
                        collAlterTSQL.Add("ALTER TABLE [" & oTargetTable.schema & "].[" & oTargetTable.name & "] SET ( SYSTEM_VERSIONING = ON (HISTORY_TABLE = [" & oSourceTable.history_table_schema & "].[" & oSourceTable.history_table_name & "] ) )")
                        sWarning = " NOTE the orphaned a history table [" & oTargetTable.history_table_schema & "].[" & oTargetTable.history_table_name & "]."
                    End If
                ElseIf oSourceTable.temporal_type = CompAndSync.TemporalType.SystemVersioned And Not oTargetTable.temporal_type = CompAndSync.TemporalType.SystemVersioned Then
                    collAlterTSQL.Add("ALTER TABLE [" & oTargetTable.schema & "].[" & oTargetTable.name & "] SET ( SYSTEM_VERSIONING = ON (HISTORY_TABLE = [" & oSourceTable.history_table_schema & "].[" & oSourceTable.history_table_name & "] ) )")
                ElseIf Not oSourceTable.temporal_type = CompAndSync.TemporalType.SystemVersioned And oTargetTable.temporal_type = CompAndSync.TemporalType.SystemVersioned Then
                    ' Turning versioning off keeps the target's history table as an ordinary
                    ' table, so the same orphan warning is set.
                    collAlterTSQL.Add("ALTER TABLE [" & oTargetTable.schema & "].[" & oTargetTable.name & "] SET ( SYSTEM_VERSIONING = OFF )")
                    sWarning = " NOTE the orphaned a history table [" & oTargetTable.history_table_schema & "].[" & oTargetTable.history_table_name & "]."
                ElseIf Not oSourceTable.temporal_type = CompAndSync.TemporalType.SystemVersioned And Not oTargetTable.temporal_type = CompAndSync.TemporalType.SystemVersioned Then
                End If
            End If


            ' The queued statements run on the target between this BEGIN and the COMMIT below. If
            ' the queue is empty, only the BEGIN and COMMIT run.
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "begin transaction", sErr) = False Then
                Throw New Exception(sErr)
            End If
            For Each mvarAlterTableSQL In collAlterTSQL

                ' The first failing statement throws, so later statements are not run and the
                ' method returns Failed.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, mvarAlterTableSQL, sErr) = False Then
                    Throw New Exception(sErr)
                End If
            Next
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "commit transaction", sErr) = False Then
                Throw New Exception(sErr)
            End If

            'Everything seemed to go well
            CaptureSQL("Altering Table " & SchemaTableName, String.Empty, False)
            For Each mvarAlterTableSQL In collAlterTSQL
                CaptureSQL(String.Empty, mvarAlterTableSQL, True)
            Next

            ' On success sErr holds only the orphaned-history-table note, or an empty string when
            ' versioning needed no such change.
            sErr = sWarning

            Return CompAndSync.ProcessStatus.Succeeded

        Catch ex As Exception
            sErr = ex.Message
            Return CompAndSync.ProcessStatus.Failed
        Finally
            ResetSetOptions()

        End Try

    End Function

End Class
