Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Integration.SQLServer
Imports System.Text


Partial Friend Class AddDropOrChange

    Private m_StaticValue As Integer

#Region "User Defined Function Drop and CreateQueue Collector"

    ''' <summary>
    ''' Any objects referencing the old version of the function will break so we need to identify any 
    ''' dependencies on the UDF and script the DROP so that the dependent objects will not fail to
    ''' be added or dropped in subsequent operations. The dependency might be on a column, check, default
    ''' or index.
    ''' </summary>
    ''' <param name="StatementsForDropping">A list of statements to drop recreated statements created.</param>
    ''' <param name="StatementsForReplacing">A list of recreate statements created.</param>
    Private Sub DropUDFDependantObjects(ByVal Schema As String, ByVal ObjectName As String, _
                                        ByRef StatementsForDropping As List(Of String), _
                                        ByRef StatementsForReplacing As List(Of String), _
                                        ByRef DependentsAreEnlisted As Boolean)

        Dim oDr As SqlDataReader = Nothing
        Dim SqlStatementBuilder As New Text.StringBuilder
        Dim strSQL As String = String.Empty
        Dim RetryCreator As CompAndSync.RetryRecord = Nothing
        Dim strFunctionName As String
        Dim strSchemaAndTable As String = String.Empty
        Dim strSchema As String = String.Empty
        Dim strColumn As String = String.Empty
        Dim r As String = String.Empty
        Dim g As KeyValuePair(Of String, List(Of String))
        Dim Recs As List(Of CompAndSync.RetryRecord) = New List(Of CompAndSync.RetryRecord)
        Dim NestedRecs As List(Of CompAndSync.RetryRecord) = New List(Of CompAndSync.RetryRecord)

        Try
            ' Get all the dependencies for the UDF 
            Select Case g_oCompareDBs.ServerTargetMajorVersion
                Case 7, 8
                    SqlStatementBuilder.Append("declare @function_name sysname, @function_schema sysname")
                    ' Names are embedded as string literals, so SqlQuoteEscape doubles quotes
                    ' first; for example a'b becomes 'a''b'.
                    SqlStatementBuilder.Append(" set @function_name = '" & SqlQuoteEscape(ObjectName) & "' set @function_schema = '" & SqlQuoteEscape(Schema) & "'")
                    SqlStatementBuilder.Append(" select")
                    SqlStatementBuilder.Append(" schema_name = user_name(objectproperty(sd.id,'OwnerId'))")
                    SqlStatementBuilder.Append(",[object_name] = object_name(sd.[id])")
                    SqlStatementBuilder.Append(",parent_name = isnull(object_name(so.parent_obj),'')")
                    SqlStatementBuilder.Append(",column_name = isnull(sc.[name],'')")
                    SqlStatementBuilder.Append(",is_computed = isnull(sc.iscomputed,0)")
                    SqlStatementBuilder.Append(",so.type")
                    SqlStatementBuilder.Append(",column_that_uses_default = isnull(scd.[name],'')")
                    SqlStatementBuilder.Append(" from")
                    SqlStatementBuilder.Append(" sysdepends sd")
                    SqlStatementBuilder.Append(" join sysobjects so on so.[id] = sd.[id]")
                    SqlStatementBuilder.Append(" left join syscolumns sc on sc.[id] = sd.[id]")
                    SqlStatementBuilder.Append(" left join syscolumns scd on scd.[cdefault] = so.[id]")
                    SqlStatementBuilder.Append(" where")
                    SqlStatementBuilder.Append(" object_name(depid) = @function_name")
                    SqlStatementBuilder.Append(" and user_name(objectproperty(depid,'OwnerId')) = @function_schema")
                    ' Table rows pass only when a computed column's text mentions the function by
                    ' name, or when a column default itself depends on the function. Rows of every
                    ' other type pass unconditionally.
                    SqlStatementBuilder.Append(" and 1 = case when so.type = 'U' then")
                    SqlStatementBuilder.Append(" case when sc.iscomputed = 1 and exists(select 1 from syscomments where [text] like '%' + @function_name + '%' and [id]=sd.[id]) then 1")
                    SqlStatementBuilder.Append(" when sc.cdefault != 0 and exists(select 1 from sysdepends where object_name(depid) = @function_name and user_name(objectproperty(depid,'OwnerId')) = @function_schema and [id] = sc.cdefault) then 1")
                    SqlStatementBuilder.Append(" else 0 end")
                    SqlStatementBuilder.Append(" else 1 end")
                Case 9
                    SqlStatementBuilder.Append("select")
                    SqlStatementBuilder.Append(" schema_name = schema_name(so.schema_id)")
                    SqlStatementBuilder.Append(",[object_name] = object_name(so.[object_id])")
                    SqlStatementBuilder.Append(",parent_name = isnull(object_name(so.parent_object_id),'')")
                    SqlStatementBuilder.Append(",column_name = isnull(sc.[name],'')")
                    SqlStatementBuilder.Append(",is_computed = isnull(sc.is_computed,0)")
                    SqlStatementBuilder.Append(",so.[type]")
                    SqlStatementBuilder.Append(",column_that_uses_default = isnull(scd.[name],'')")
                    SqlStatementBuilder.Append(" from")
                    SqlStatementBuilder.Append(" sys.sql_dependencies sd")
                    SqlStatementBuilder.Append(" join sys.objects so on so.[object_id] = sd.[object_id]")
                    ' Matching on column_id gives one row per referencing column, with no column
                    ' for non-table objects.
                    SqlStatementBuilder.Append(" left join sys.columns sc on sc.[object_id] = sd.[object_id] and sc.[column_id] = sd.[column_id]")
                    SqlStatementBuilder.Append(" left join sys.columns scd on scd.[default_object_id] = so.[object_id]")
                    SqlStatementBuilder.Append(" where")
                    SqlStatementBuilder.Append(" sd.referenced_major_id = object_id('[" & SqlQuoteEscape(Schema) & "].[" & SqlQuoteEscape(ObjectName) & "]')")
                    ' Classes 4 is XML Schema. Those object cannot be referenced in the conventional way
                    SqlStatementBuilder.Append(" and sd.class in (1,2,3,4)")
                Case Else
                    SqlStatementBuilder.Append("select")
                    SqlStatementBuilder.Append(" schema_name = schema_name(so.schema_id)")
                    SqlStatementBuilder.Append(",[object_name] = object_name(so.[object_id])")
                    SqlStatementBuilder.Append(",parent_name = isnull(object_name(so.parent_object_id),'')")
                    SqlStatementBuilder.Append(",column_name = isnull(sc.[name],'')")
                    SqlStatementBuilder.Append(",is_computed = isnull(sc.is_computed,0),so.[type]")
                    SqlStatementBuilder.Append(",column_that_uses_default = isnull(scd.[name],'') ")
                    SqlStatementBuilder.Append(" from")
                    SqlStatementBuilder.Append(" sys.sql_expression_dependencies sd ")
                    SqlStatementBuilder.Append(" join sys.objects so on so.[object_id] = sd.referencing_id ")
                    SqlStatementBuilder.Append(" left join sys.columns sc on sc.[object_id] = so.[object_id] and sc.[column_id] = sd.referencing_minor_id ")
                    SqlStatementBuilder.Append(" left join sys.columns scd on scd.[default_object_id] = so.[object_id] ")
                    SqlStatementBuilder.Append(" where ")
                    SqlStatementBuilder.Append(" sd.referenced_id = object_id('[" & SqlQuoteEscape(Schema) & "].[" & SqlQuoteEscape(ObjectName) & "]') ")
            End Select
            ' This name is built without escaping and is used only in messages, never in SQL.
            strFunctionName = "[" & Schema & "].[" & ObjectName & "]"
            ' ExecuteWithRs returns False with the error text in r, which is rethrown.
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SqlStatementBuilder.ToString, r, oDr) Then Throw New Exception(r)
            While oDr.Read
                ' The type column is a padded two-character code, so it is trimmed before it is
                ' matched against single letters.
                Select Case Trim(oDr("type"))
                    Case "D"
                        ' Constraint (objects of type 'D' are constraints) This can get complex, 
                        ' as we have to drop the constraint then recreate, drop the function, then
                        ' check and recreate the function and finally the constraint to be recreated.
                        RetryCreator.FullObjectName = "[" & oDr("schema_name") & "].[" & oDr("parent_name") & "].[" & oDr("column_that_uses_default") & "]"
                        RetryCreator.Message = oDr("object_name")
                        RetryCreator.ProcessType = CompAndSync.OperationType.ColumnsDiffer
                        RetryCreator.SQLtoExecute = "ALTER TABLE [" & oDr("schema_name") & "].[" & oDr("parent_name") & "] DROP CONSTRAINT [" & oDr("object_name") & "]"
                        Recs.Add(RetryCreator)
                    Case "C"
                        ' Constraints that already exist, have not changed and need to be re-created
                        RetryCreator.FullObjectName = "[" & oDr("schema_name") & "].[" & oDr("parent_name") & "].[" & oDr("object_name") & "]"
                        RetryCreator.Message = "Constraint requires adding as it has been dropped due to the dependence on the function " + strFunctionName + " where the function required a modification."
                        RetryCreator.ProcessType = CompAndSync.OperationType.CheckCreate
                        Recs.Add(RetryCreator)
                    Case "U"
                        ' is_computed is wrapped in isnull in every query, so this never sees
                        ' DBNull; any nonzero value counts as computed.
                        If oDr("is_computed") Then
                            SqlStatementBuilder.Length = 0
                            ' Information can be obtained differently for each version of SQL
                            Select Case g_oCompareDBs.ServerTargetMajorVersion
                                Case 7, 8
                                    ' Finds table-valued and inline functions that depend on the
                                    ' table. On version 7 and 8 there is no column filter, so a
                                    ' dependence on any column of the table matches.
                                    SqlStatementBuilder.Append("select distinct [schema_name]=user_name(objectproperty(sd.[id],'OwnerId')),[object_name]=object_name(sd.[id])")
                                    SqlStatementBuilder.Append(" from sysdepends sd join sysobjects so on so.[id] = sd.[id]")
                                    SqlStatementBuilder.Append(" where sd.depid = object_id('[" & SqlQuoteEscape(oDr("schema_name")) & "].[" & SqlQuoteEscape(oDr("object_name")) & "]') and so.[type] in ('TF','IF')")
                                Case 9
                                    SqlStatementBuilder.Append("select [schema_name]=schema_name(so.[schema_id]),[object_name]=object_name(sd.[object_id])")
                                    SqlStatementBuilder.Append(" from sys.sql_dependencies sd join sys.objects so on so.[object_id] = sd.[object_id] join sys.columns sc on sd.referenced_major_id = sc.[object_id] and sd.referenced_minor_id = sc.column_id")
                                    SqlStatementBuilder.Append(" where sd.referenced_major_id = object_id('[" & SqlQuoteEscape(oDr("schema_name")) & "].[" & SqlQuoteEscape(oDr("object_name")) & "]') and sc.[name] = '" & SqlQuoteEscape(oDr("column_name")) & "' and so.[type] in ('TF','FT','IF')")
                                Case Else
                                    SqlStatementBuilder.Append("select [schema_name]=schema_name(so.[schema_id]),[object_name]=object_name(so.[object_id])")
                                    SqlStatementBuilder.Append(" from sys.sql_expression_dependencies sd join sys.objects so on so.[object_id] = sd.referencing_id ")
                                    SqlStatementBuilder.Append(" join sys.columns sc on sd.referenced_id = sc.[object_id] and sd.referenced_minor_id = sc.column_id")
                                    SqlStatementBuilder.Append(" where sd.referenced_id = object_id('[" & SqlQuoteEscape(oDr("schema_name")) & "].[" & SqlQuoteEscape(oDr("object_name")) & "]') and sc.[name] = '" & SqlQuoteEscape(oDr("column_name")) & "'")
                                    SqlStatementBuilder.Append(" and so.[type] in ('TF','FT','IF')")
                            End Select
                            ' SQLtoExecute here holds the lookup query above, not DDL. It is run
                            ' in the next loop to find functions that depend on this computed
                            ' column.
                            RetryCreator.FullObjectName = "[" & oDr("schema_name") & "].[" & oDr("object_name") & "].[" & oDr("column_name") & "]"
                            RetryCreator.Message = "Column has to be created as it has been dropped due to the dependence on the function " + strFunctionName + " where the function required a modification."
                            RetryCreator.ProcessType = CompAndSync.OperationType.ColumnCreate
                            RetryCreator.SQLtoExecute = SqlStatementBuilder.ToString
                            Recs.Add(RetryCreator)
                        End If
                End Select
            End While
            ' We are now done with this query.
            oDr.Close()

            ' A circular reference can happen with users that creates an Index based on computed columns
            ' In order to avoid this confliction, the index should be built as one of the last operations
            ' otherwise recreating the index before the function will cause an error. 
            ' Many times we find computed columns have been used with indexes to preserve the quality of
            ' data and guaranteed to have 1 to 1 relationships.
            For Each RetryCreator In Recs
                If RetryCreator.ProcessType = CompAndSync.OperationType.ColumnCreate Then
                    ' The three-part name is split in two steps, schema first and then table and
                    ' column, so strSchemaAndTable ends up holding just the table name.
                    SeperateOwnerNameFromString(RetryCreator.FullObjectName, strSchema, strSchemaAndTable)
                    SeperateOwnerNameFromString(strSchemaAndTable, strSchemaAndTable, strColumn)
                    SqlStatementBuilder.Length = 0

                    ' Catalog views exist from version 9 on; older servers only offer sysindexes
                    ' and sysindexkeys.
                    If g_oTSQL.TargetServerVersion >= 9 Then
                        SqlStatementBuilder.Append("select id.name from sys.indexes id join sys.index_columns ic on ic.[object_id]=id.[object_id] and ic.index_id=id.index_id")

                        SqlStatementBuilder.Append(" join sys.columns sc on id.[object_id]=sc.[object_id] and sc.column_id=ic.column_id")

                        SqlStatementBuilder.Append(" where id.[object_id]=object_id('[" & SqlQuoteEscape(strSchema) & "].[" & SqlQuoteEscape(strSchemaAndTable) & "]') and sc.name = '" & SqlQuoteEscape(strColumn) & "'")
                    Else
                        SqlStatementBuilder.Append("select id.name from sysindexes id join sysindexkeys ik on ik.id=id.id and ik.indid=id.indid")
                        SqlStatementBuilder.Append(" join syscolumns sc on sc.id=id.id and ik.colid=sc.colid" & " where id.id=object_id('[" & SqlQuoteEscape(strSchema) & "].[" & SqlQuoteEscape(strSchemaAndTable) & "]')" & " and sc.name = '" & SqlQuoteEscape(strColumn) & "'")
                    End If

                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SqlStatementBuilder.ToString, r, oDr) Then Throw New Exception(r)
                    While oDr.Read
                        RetryCreator.FullObjectName = "[" & strSchema & "].[" & strSchemaAndTable & "].[" & oDr(0) & "]"
                        RetryCreator.Message = "Index has to be created as it has been dropped due to the nested dependence on the function " + strFunctionName + " where the function required a modification."
                        RetryCreator.ProcessType = CompAndSync.OperationType.IndexCreate
                        NestedRecs.Add(RetryCreator)
                    End While
                    ' The reader is closed before oDr is reused for the next query.
                    oDr.Close()
                    ' This runs the function lookup that was stored in SQLtoExecute when the
                    ' column record was built. The index loop above changes only the name, message
                    ' and type, so that query survives there and must stay untouched.
                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, RetryCreator.SQLtoExecute, r, oDr) Then Throw New Exception(r)
                    While oDr.Read
                        RetryCreator.FullObjectName = "[" & oDr("schema_name") & "].[" & oDr("object_name") & "]"
                        RetryCreator.Message = "Function has to be created as it has been dropped due to the nested dependence on the function " + strFunctionName + " where the function required a modification."
                        RetryCreator.ProcessType = CompAndSync.OperationType.UDFCreate
                        NestedRecs.Add(RetryCreator)
                    End While
                    oDr.Close()
                End If
            Next
            ' Nested indexes and functions go after the direct dependents, and the whole list is
            ' then reversed so that they are handled first. Example: direct [default, check,
            ' column] plus nested [index, function] becomes [function, index, column, check,
            ' default].
            Recs.AddRange(NestedRecs)
            Recs.Reverse()    ' Note this because of the complexity of the drops and recreation (especially of constraints defined on the function)
            ' we are now reversing the list and using these droppings and recreation as a second pass of the sync process

            If g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase And g_oUserSettings.EncryptFunctions Then
                ' Functions are encrypted in place (the source is the target), so dependents are
                ' enlisted: they are scripted from the target before they are dropped.
                DependentsAreEnlisted = True
            ElseIf g_oUserSettings.CheckSchemaForDifferencesWithinObjects And g_oUserSettings.CheckTables And g_oUserSettings.UpdateDBAutomatically Then
                ' We should not enlist the next pass items as they will be dealt with the 2nd round
                DependentsAreEnlisted = False
            Else
                ' Functions have changed and they are going to be recreated. We need to enlist so that it's dependent cousins
                ' can be altered accordingly, e.g. columns, checks and default constraints, indexes.
                DependentsAreEnlisted = True
            End If
            ' DependentsAreEnlisted decides every branch below. True writes drop and recreate
            ' statements into the two lists. False drops the objects directly on the target and
            ' queues them for retry.
            For Each RetryCreator In Recs
                Dim boolResult As Boolean = False
                SeperateOwnerNameFromString(RetryCreator.FullObjectName, strSchema, strSchemaAndTable)
                ' Function records carry a two-part name, so only the schema is split off and
                ' strSchemaAndTable holds the function name. The other records carry three parts,
                ' and the third part, in strColumn, differs by type: the column for column and
                ' default records, the index name for index records, and the constraint name for
                ' check records.
                If RetryCreator.ProcessType <> CompAndSync.OperationType.UDFCreate Then SeperateOwnerNameFromString(strSchemaAndTable, strSchemaAndTable, strColumn)

                Select Case RetryCreator.ProcessType
                    Case CompAndSync.OperationType.UDFCreate
                        ' When the database is not updated automatically, nothing is dropped here
                        ' and boolResult stays False, so the function is not queued.
                        If g_oUserSettings.UpdateDBAutomatically Then
                            ' Permissions are read from the target before the function is dropped,
                            ' since they cannot be read once it is gone. Only the first capture
                            ' per function name is kept.
                            If Not dicUDF_Permissions.ContainsKey(RetryCreator.FullObjectName) Then dicUDF_Permissions.Add(RetryCreator.FullObjectName, GetPermissionsForObject(TSQL.Server.Target, strSchema, strSchemaAndTable, CompareDatabases.DatabaseObjectTypes.db_UserDefinedFunction))
                            boolResult = DropUDF(RetryCreator.FullObjectName, r)
                            If Not boolResult Then Throw New Exception(r)
                        End If
                    Case CompAndSync.OperationType.IndexCreate
                        ' Drop the index from the database
                        If DependentsAreEnlisted Then

                            'ADD DROP STATEMENT TO REVERT DATABASE TO ITS PREVIOUS STATE
                            SqlStatementBuilder.Length = 0
                            ' This was previously a statistic that should not be dropped, the check
                            ' should be reverted back to a statistic after we drop this index 
                            SqlStatementBuilder.AppendLine("IF INDEXPROPERTY(OBJECT_ID('[" & SqlQuoteEscape(strSchema) & "].[" & SqlQuoteEscape(strSchemaAndTable) & "]'),'" & SqlQuoteEscape(strColumn) & "','IsStatistics')=0")

                            ' From version 9 on, DROP INDEX takes the ON table form; older servers
                            ' need the table-qualified index name.
                            If g_oTSQL.TargetServerVersion >= 9 Then
                                SqlStatementBuilder.AppendLine(vbTab & "DROP INDEX [" & strColumn & "] ON [" & strSchema & "].[" & strSchemaAndTable & "]")
                            Else
                                SqlStatementBuilder.AppendLine(vbTab & "DROP INDEX [" & strSchema & "].[" & strSchemaAndTable & "].[" & strColumn & "]")
                            End If
                            SqlStatementBuilder.AppendLine("ELSE")
                            SqlStatementBuilder.AppendLine(vbTab & "DROP STATISTICS [" & strSchema & "].[" & strSchemaAndTable & "].[" & strColumn & "]")

                            StatementsForDropping.Add(SqlStatementBuilder.ToString)

                            ' Do a direct recreate of the index
                            If Not AddIndex(TSQL.Server.Target, RetryCreator.FullObjectName, r, True, strSQL, False) Then Throw New Exception(r)
                            ' The index script is split into its GO batches. Reversing them and
                            ' then inserting each at position 0 keeps the batches in their
                            ' original order, ahead of anything already in the list. Example:
                            ' batches A, B, C become C, B, A and are inserted to give A, B, C
                            ' followed by the earlier entries. The loop reuses strSQL, so the full
                            ' script is overwritten here.
                            Dim ReplaceStatements() As String = strSQL.Split(New String() {vbCrLf & "GO"}, StringSplitOptions.RemoveEmptyEntries)
                            Array.Reverse(ReplaceStatements)
                            For Each strSQL In ReplaceStatements
                                StatementsForReplacing.Insert(0, strSQL)
                            Next

                            ' Grab the extended properties for the index

                            For Each g In g_oCompareDBs.GetExtendedProperties(CompareDatabases.DatabaseObjectTypes.db_TableIndex, strSchema, strSchemaAndTable, strColumn)
                                ' Length is nonzero only when the property set produced at least
                                ' one line, so an empty set adds nothing.
                                SqlStatementBuilder.Length = 0
                                For Each strSQL In g.Value
                                    SqlStatementBuilder.AppendLine(strSQL)
                                Next
                                If SqlStatementBuilder.Length Then StatementsForReplacing.Add(SqlStatementBuilder.ToString)
                            Next
                        Else

                            boolResult = DropIndex(RetryCreator.FullObjectName, r)
                            If Not boolResult Then
                                Throw New Exception(r)
                            End If
                        End If
                    Case CompAndSync.OperationType.ColumnCreate
                        If DependentsAreEnlisted Then
                            ' The object is a computed column that we need to add.
                            GetComputedColumnDropAndCreateStatementsFromTarget(StatementsForDropping, StatementsForReplacing, strSchema, strSchemaAndTable, strColumn)
                            'Recreate the extended properties.
                            If g_oCompareDBs.ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                                For Each g In g_oCompareDBs.GetExtendedProperties(CompareDatabases.DatabaseObjectTypes.db_TableColumn, strSchema, strSchemaAndTable, strColumn)
                                    SqlStatementBuilder.Length = 0
                                    For Each strSQL In g.Value
                                        SqlStatementBuilder.AppendLine(strSQL)
                                    Next
                                    If SqlStatementBuilder.Length Then StatementsForReplacing.Add(SqlStatementBuilder.ToString)
                                Next
                            End If

                        Else

                            boolResult = DropColumn(RetryCreator.FullObjectName, r)
                            If Not boolResult Then
                                Throw New Exception(r)
                            End If
                            ' The key must match how table names are stored in
                            ' ListOfTablesRecreated: lowercased when the comparison ignores case,
                            ' unchanged otherwise.
                            Dim strTableKey As String = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, "[" & strSchema & "].[" & strSchemaAndTable & "]", ("[" & strSchema & "].[" & strSchemaAndTable & "]").ToLowerInvariant)
                            If ListOfTablesRecreated.Contains(strTableKey) Then ListOfTablesRecreated.Remove(strTableKey)
                        End If

                    Case CompAndSync.OperationType.CheckCreate
                        If DependentsAreEnlisted Then
                            ' This is a column check. We are going to drop it and then recreate it when the next
                            ' statements are run. But we do need to drop it now to avoid a SQL error when
                            ' dropping the UDF

                            StatementsForDropping.Add("ALTER TABLE [" & strSchema & "].[" & strSchemaAndTable & "] DROP CONSTRAINT [" & strColumn & "]")

                            ' Recreate the VERSION 2 which is the same check to be recreated with the
                            ' function updates
                            strSQL = "GET"
                            If Not AddCheckConstraint(RetryCreator.FullObjectName, r, strSQL, TSQL.Server.Target) Then Throw New Exception(r)
                            StatementsForReplacing.Insert(0, strSQL)
                            'Recreate the extended properties.
                            If g_oCompareDBs.ServerSourceEdition <> TSQL.ServerEdition.SQLAzure AndAlso g_oCompareDBs.ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                                For Each g In g_oCompareDBs.GetExtendedProperties(CompareDatabases.DatabaseObjectTypes.db_CheckConstraint, strSchema, strSchemaAndTable, strColumn)
                                    SqlStatementBuilder.Length = 0
                                    For Each strSQL In g.Value
                                        SqlStatementBuilder.AppendLine(strSQL)
                                    Next
                                    If SqlStatementBuilder.Length Then StatementsForReplacing.Add(SqlStatementBuilder.ToString)
                                Next
                            End If

                        Else
                            boolResult = DropCheck(RetryCreator.FullObjectName, r)
                            If Not boolResult Then
                                Throw New Exception(r)
                            End If

                        End If

                    Case CompAndSync.OperationType.ColumnsDiffer
                        If DependentsAreEnlisted Then

                            ' SQLtoExecute holds the ALTER TABLE DROP CONSTRAINT built from the
                            ' dependency query, so the default goes before the function does.
                            StatementsForDropping.Add(RetryCreator.SQLtoExecute)


                            ' This is a column with a Default Constraint. We need to drop before the dropping of the UDF so we have already issued this command before,
                            ' now we need to recreate this column without the contraint, so we just return the column create statement for that column


                            GetColumnWithDRIDefaultDefinition(StatementsForReplacing, strSchema, strSchemaAndTable, RetryCreator.Message, strColumn)
                            'Recreate the extended properties.
                            If g_oCompareDBs.ServerSourceEdition <> TSQL.ServerEdition.SQLAzure AndAlso g_oCompareDBs.ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                                For Each g In g_oCompareDBs.GetExtendedProperties(CompareDatabases.DatabaseObjectTypes.db_DefaultConstraint, strSchema, strSchemaAndTable, RetryCreator.Message)
                                    SqlStatementBuilder.Length = 0
                                    For Each strSQL In g.Value
                                        SqlStatementBuilder.AppendLine(strSQL)
                                    Next
                                    If SqlStatementBuilder.Length Then StatementsForReplacing.Add(SqlStatementBuilder.ToString)
                                Next
                            End If

                        Else
                            ' This is a column that has to be altered.
                            ' We have already scripted it for instant processing so just issue a direct command

                            boolResult = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, RetryCreator.SQLtoExecute, r)

                            If Not boolResult Then
                                Throw New Exception(r)
                            Else
                                CaptureSQL("", RetryCreator.SQLtoExecute, True)
                                RetryCreator.Message = "Column has to be modified as it has been altered due to the nested dependence on the function " + strFunctionName + " where the function required a modification."
                            End If
                            Dim strTableKey As String = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, "[" & strSchema & "].[" & strSchemaAndTable & "]", ("[" & strSchema & "].[" & strSchemaAndTable & "]").ToLowerInvariant)
                            If ListOfTablesRecreated.Contains(strTableKey) Then ListOfTablesRecreated.Remove(strTableKey)
                        End If

                    Case Else
                        Throw New Exception("Unhandled process type.")
                End Select
                ' If the object has been dropped directly, add it to the retry queue for the next run
                ' so that it gets recreated later on
                If boolResult Then
                    If Not g_oDicRetryChangingObjects.ContainsKey(RetryCreator.FullObjectName) Then
                        RetryCreator.OperationResult = CompAndSync.ProcessStatus.Failed
                        g_oDicRetryChangingObjects.Add(RetryCreator.FullObjectName, RetryCreator)
                    End If
                End If

            Next
        Finally
            ' If an exception left a reader open, it is closed here; ResetSetOptions runs on every
            ' exit path.
            If oDr IsNot Nothing AndAlso Not oDr.IsClosed Then oDr.Close()
            ResetSetOptions()
        End Try

    End Sub

    ''' <summary>
    ''' Doubles single quotes so that a value can be placed inside a T-SQL string literal.
    ''' </summary>
    Private Shared Function SqlQuoteEscape(ByVal Value As Object) As String
        ' Convert.ToString turns Nothing or DBNull into an empty string, so reader values can be
        ' passed in directly.
        Return Convert.ToString(Value).Replace("'", "''")
    End Function

#End Region

    Private Property AlreadyDroppedUDF() As List(Of String)
        Get
            ' The list is created on first read, so the getter never returns Nothing, even after
            ' the setter was given Nothing.
            If mvarAlreadyDroppedUDF Is Nothing Then mvarAlreadyDroppedUDF = New List(Of String)
            Return mvarAlreadyDroppedUDF
        End Get
        Set(ByVal value As List(Of String))
            mvarAlreadyDroppedUDF = value
        End Set
    End Property


End Class
