' Copies a table's rows from the source database into the target during data synchronisation,
' choosing between one insert-into-select statement, a bulk copy, or a row-by-row path handed to
' AddData_UsingDataReader. AddData first applies the table's rules: it may disable triggers and
' foreign keys, runs the SET options from GetSetOptions, and turns IDENTITY_INSERT on at the
' target when the target table has an identity column. The set-based attempt runs only when
' SQLCreate is off. If that attempt is skipped or fails, bOk stays False and the method builds a
' DataSet of source or missing rows and passes its reader on. Once the Try block is entered, the
' Finally block turns identity insert off and sends the reset options unless a path already
' cleared them, then calls ResetSetOptions.
Partial Friend Class AddDropOrChange


    ''' <summary>
    ''' Returns True when rows were moved; on False, sErr holds the message from the failing step or
    ''' exception. DoConstraints only decides whether circular-referencing foreign keys are also
    ''' disabled when foreign keys are otherwise kept.
    ''' </summary>
    Friend Function AddData(ByVal SchemaTableName As String, ByRef sErr As String, ByVal DoConstraints As Boolean) As Boolean

        ' This exit sits before the Try block, so sErr is left as it was and none of the Finally
        ' cleanup runs.
        If g_oUserSettings.StopProcessing Then AddData = False : Exit Function

        Dim ssql As String
        Dim bOk As Boolean
        Dim bGotRows As Boolean
        Dim bTableHasUniqueIndex As Boolean
        Dim dbo As String = String.Empty
        Dim sTable As String = String.Empty
        Dim sSetIdentityInsertOnSQL As String = String.Empty
        Dim datard As System.Data.DataTableReader = Nothing
        Dim ds As System.Data.DataSet = Nothing
        Dim skeycolnames As New List(Of String)
        Dim RemoteDataTypeList As New List(Of String)
        Dim sSetOptions As String = String.Empty
        Dim sResetOptions As String = String.Empty
        Dim sTriggerOptions As String = String.Empty
        Dim oRow As CompAndSync.ColumnProperties
        Dim sDataType As String
        Dim bDoUpdates As Boolean
        Dim ColsToAdd As String
        Dim ColsToAidDataInsert As String
        Dim sb1 As New System.Text.StringBuilder
        Dim sb2 As New System.Text.StringBuilder
        Dim bTableHasDataAtTarget As Boolean
        Dim bCheckForTimestampColumns As Boolean = False
        Dim bUsingDataAccess As Boolean
        Dim bDoesTableHaveTimeStampCols As Boolean
        Dim skeycolumnlist As Dictionary(Of String, Integer)

        Try

            sErr = String.Empty

            SeperateOwnerNameFromString(SchemaTableName, dbo, sTable)

            ' The name is rebuilt only when it has neither a leading "[" nor a trailing "]". For
            ' example, dbo.Orders, if split into dbo and Orders, becomes [dbo].[Orders], while
            ' [dbo].Orders is kept as given. This form is what the Finally block records in
            ' TablesInsertedInto.
            If (SchemaTableName.StartsWith("[") = False) And (SchemaTableName.EndsWith("]") = False) Then
                SchemaTableName = "[" & dbo & "].[" & sTable & "]"
            End If

            '---------------------------------------------------------
            ' Get the rules as they apply to this specific table.
            '---------------------------------------------------------

            Dim ComparisonForTableOptions As New CompAndSync.DataComparisonOptionsForTables
            ' A table with no data rule raises an exception, which the Catch turns into a False
            ' result with the message in sErr.
            If g_oUserSettings.GetDataTableRules(dbo, sTable, g_oCompareDatabases.ComparisonIsCaseSensitive, ComparisonForTableOptions) = False Then
                Throw New System.Exception("Table not found in the list of tables to compare data.")
            End If

            ' Triggers are disabled if either the global setting or this table's rule says not to
            ' fire them.
            If g_oUserSettings.FireTriggersOnDataActions = False Or ComparisonForTableOptions.FireTriggers = False Then
                DisableTriggersForUpdate(dbo, sTable)
            End If

            '---------------------------------------------
            ' Disable or capture the FKs as per user instructions.
            '---------------------------------------------

            If g_oUserSettings.DisableFKsOnDataActions And ComparisonForTableOptions.DisableForeignKeys Then
                ' The call is made with False only when both the global setting and the table rule
                ' ask for it. Otherwise it is made with True and, when DoConstraints is set,
                ' circular-referencing foreign keys are disabled as well.
                DisableFKsOnDataActions(dbo, sTable, False)
            Else
                DisableFKsOnDataActions(dbo, sTable, True)
                If DoConstraints Then
                    DisableCircularReferencingFKs(dbo, sTable)
                End If
            End If

            '-------

            bTableHasUniqueIndex = g_oCompareDBs.TableHasProperty(dbo, sTable, TSQL.Server.Source, TableProperty.TableHasUniqueIndex)

            ' The SET options are applied to the target connection before any insert, and their
            ' reset counterpart is sent later on success or in the Finally block; a failure here
            ' aborts through the Catch.
            GetSetOptions(sSetOptions, sResetOptions, dbo, sTable)

            If sSetOptions.Length Then
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSetOptions, sErr) = False Then
                    Throw New System.Exception(sErr)
                Else
                    CaptureSQL(String.Empty, sSetOptions, True)
                End If
            End If

            ' This dictionary is filled in three places (identity check, insert column filter,
            ' reader column filter), so its key comparison follows the comparison's case
            ' sensitivity. Dictionary.Add throws on a duplicate name, which ends the method
            ' through the Catch with False.
            If g_oCompareDatabases.ComparisonIsCaseSensitive Then
                skeycolumnlist = New Dictionary(Of String, Integer)
            Else
                skeycolumnlist = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If

            ' The flag is set from TableHasIdentity on the target and from here on controls every
            ' IDENTITY_INSERT statement in the method.
            bDoesTableHaveTimeStampCols = g_oCompareDBs.TableHasProperty(dbo, sTable, TSQL.Server.Target, TableProperty.TableHasIdentity)

            If bDoesTableHaveTimeStampCols Then
                ' When a column list was supplied and missing columns are not filled from the
                ' source, identity insert is kept only if the identity column is in that list. For
                ' example, a list of Name and Price without Id clears the flag, so the target
                ' generates Id. The dictionary is cleared afterwards so it can be refilled below.
                If ComparisonForTableOptions.SuppliedColumnList.Count <> 0 And _
                    ComparisonForTableOptions.RuleForMissingColumnsOnInsert <> CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue Then
                    Dim sIdentityCol As String = GetIdentityColumnName(dbo, sTable, TSQL.Server.Target)
                    If String.IsNullOrEmpty(sIdentityCol) = False Then
                        ' Check that the user has selected to add values to explicit identity columns.
                        For Each sColName As String In ComparisonForTableOptions.SuppliedColumnList
                            skeycolumnlist.Add(sColName, 0)
                        Next
                        bDoesTableHaveTimeStampCols = skeycolumnlist.ContainsKey(sIdentityCol)
                        skeycolumnlist.Clear()
                    End If
                End If
            End If

            If bDoesTableHaveTimeStampCols Then
                ' Identity insert is turned on at the target connection before either insert path
                ' runs. The matching OFF is sent after a set-based success, is handed to the
                ' reader path, or is sent by the Finally block.
                sSetIdentityInsertOnSQL = "SET IDENTITY_INSERT [" & dbo & "].[" & sTable & "] ON" & vbNewLine
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSetIdentityInsertOnSQL, sErr) Then
                Else
                    Throw New System.Exception(sErr)
                End If
            End If

            '---------------------------------------------
            ' Run the insert-into scripts
            '---------------------------------------------
            bOk = False
            ' Whether the target already has rows decides below between a full copy, deleting
            ' first if needed, and inserting only the missing rows.
            bTableHasDataAtTarget = TableHasData(dbo, sTable, TSQL.Server.Target)

            ' With SQLCreate on, no set-based insert is tried and bOk stays False, so the rows go
            ' through the data reader path.
            If g_oUserSettings.SQLCreate = False Then

                Dim oCols As New Collection
                g_oCompareDBs.GetTableColumnProperties(dbo, sTable, TSQL.Server.Source, oCols, True)


                ' All source columns are eligible unless a column list was supplied and missing
                ' columns are not filled from the source; in that case only the listed names are
                ' used.
                If ComparisonForTableOptions.SuppliedColumnList.Count = 0 Or _
                    ComparisonForTableOptions.RuleForMissingColumnsOnInsert = CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue Then
                    For Each oRow In oCols
                        skeycolumnlist.Add(oRow.name, 0)
                    Next
                Else
                    For Each ColName As String In ComparisonForTableOptions.SuppliedColumnList
                        skeycolumnlist.Add(ColName, 0)
                    Next
                End If

                sb1.Length = 0
                sb2.Length = 0

                For Each oRow In oCols
                    If skeycolumnlist.ContainsKey(oRow.name) Then
                        ' Timestamp, computed, column-set and generated-always columns are never
                        ' written. Xml columns are converted explicitly in the select list, and a
                        ' sql_variant column blocks the bulk-copy path below.
                        If oRow.data_type <> "timestamp" And oRow.is_computed = False And oRow.is_column_set = False And oRow.generated_always_type = 0 Then
                            sb1.Append("[" & oRow.name & "],")
                            If oRow.data_type = "xml" Then
                                sb2.Append("[" & oRow.name & "]=convert(xml,[" & oRow.name & "]),")
                            Else
                                sb2.Append("[" & oRow.name & "],")
                            End If
                            If oRow.data_type = "sql_variant" Then
                                bUsingDataAccess = True
                            End If
                        End If
                    End If
                Next

                ' Drops the trailing comma from both lists. If no column qualified, setting a
                ' negative Length throws and the Catch returns False.
                sb1.Length -= 1
                sb2.Length -= 1

                ColsToAdd = sb1.ToString
                ColsToAidDataInsert = sb2.ToString

                sb1.Length = 0
                ' Builds, for example, insert into [TargetDb].[dbo].[Orders]([Id],[Name]) with the
                ' target database named explicitly, so the statement works from either connection
                ' when both databases share a server.
                sb1.Append("insert into [" & g_oUserSettings.dbTarget & "].[" & dbo & "].[" & sTable & "](")
                sb1.Append(ColsToAdd)
                sb1.Append(")")
                ColsToAdd = sb1.ToString

                ' A full copy is done when the target is empty or the table has no unique index;
                ' otherwise only missing rows are inserted in the Else branch.
                If bTableHasDataAtTarget = False Or bTableHasUniqueIndex = False Then

                    RaiseEvent DataStatementExecuting(DataOperation.Inserting)

                    ' The select reads from the source database by full name and applies the
                    ' table's filter, for example select [Id],[Doc]=convert(xml,[Doc]) from
                    ' [SourceDb].[dbo].[Orders] where Region=1.
                    sb1.Length = 0
                    sb1.Append("select ")
                    sb1.Append(ColsToAidDataInsert)
                    sb1.Append(" from [" & g_oUserSettings.dbSource & "].[" & dbo & "].[" & sTable & "]")

                    If String.IsNullOrEmpty(ComparisonForTableOptions.FilterWhereClause) = False Then
                        sb1.Append(" where " & ComparisonForTableOptions.FilterWhereClause)
                    End If

                    ColsToAidDataInsert = sb1.ToString

                    If g_oUserSettings.ServersAreTheSame Then

                        ' The servers are the same so we're moving data within the same actual server.
                        If bTableHasDataAtTarget Then
                            ' The delete opens BEGIN TRANSACTION, which is only committed by the
                            ' COMMIT appended to the insert in the next step, so both statements
                            ' must go to the same connection. The scenario checks here and below
                            ' pick Target or Source consistently. The delete reuses the filter, so
                            ' only rows in scope are replaced.
                            ssql = "BEGIN TRANSACTION " & _
                                    "DELETE [" & g_oUserSettings.dbTarget & "].[" & dbo & "].[" & sTable & "]" & _
                                    IIf(String.IsNullOrEmpty(ComparisonForTableOptions.FilterWhereClause), String.Empty, " WHERE " & ComparisonForTableOptions.FilterWhereClause)
                            If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseTarget Then
                                bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, ssql, sErr)
                            Else
                                bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Source, ssql, sErr)
                            End If
                            ssql = ColsToAdd & ColsToAidDataInsert & " COMMIT TRANSACTION"
                        Else
                            ' With an empty target nothing is deleted, so bOk is set True to let
                            ' the insert run.
                            bOk = True
                            ssql = ColsToAdd & ColsToAidDataInsert
                        End If

                        If bOk Then

                            If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseTarget Then
                                bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, ssql, sErr)
                            Else
                                ' On the source connection, the SET options and identity insert
                                ' applied earlier to the target session do not apply. They are
                                ' therefore sent again here for the database-qualified target
                                ' table and undone after the insert, whether it succeeded or not.
                                If sSetOptions.Length Then
                                    bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Source, sSetOptions, sErr)
                                End If
                                If bDoesTableHaveTimeStampCols And bOk Then bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Source, "SET IDENTITY_INSERT [" & g_oUserSettings.dbTarget & "].[" & dbo & "].[" & sTable & "] ON", sErr)
                                If bOk Then bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Source, ssql, sErr)
                                If bDoesTableHaveTimeStampCols Then g_oTSQL.ExecuteNoRs(TSQL.Server.Source, "SET IDENTITY_INSERT [" & g_oUserSettings.dbTarget & "].[" & dbo & "].[" & sTable & "] OFF", sErr)
                                If sResetOptions.Length Then g_oTSQL.ExecuteNoRs(TSQL.Server.Source, sResetOptions, sErr)
                            End If

                        End If

                    Else

                        ' The servers are different - this is the slow way.

                        If bUsingDataAccess = False Then
                            ' Across servers, a bulk copy is used only when no sql_variant column
                            ' was found and either there is no filter or the target is empty. In
                            ' every other case bOk stays False and the reader path takes over.
                            If String.IsNullOrEmpty(ComparisonForTableOptions.FilterWhereClause) Or bTableHasDataAtTarget = False Then
                                BCPExec = g_oTSQL
                                bOk = g_oTSQL.ExecuteBulkCopy(sErr, ColsToAidDataInsert, "[" & dbo & "].[" & sTable & "]", bTableHasDataAtTarget, TSQL.Server.Source)
                                mvarBCP_RowsCopied = 0
                            End If
                        End If

                    End If

                    ' RowsInserted grows by the source row count under the filter, not by a count
                    ' returned from the insert.
                    If bOk Then
                        ' added data
                        g_oUserSettings.RowsInserted += g_oCompareDBs.GetTableRowCount(dbo, sTable, TSQL.Server.Source, ComparisonForTableOptions.FilterWhereClause)

                        RaiseEvent DataStatementExecuting(DataOperation.Inserting)

                    End If

                Else
                    ' target table contains data
                    If bTableHasUniqueIndex And g_oUserSettings.DataComparisonScenario <> clsUserSettings.DataComparisonScenarios.UseDBG Then

                        ' Reached only when the target has data and a unique index. Under the DBG
                        ' scenario nothing is tried here, so bOk stays False and the reader path
                        ' handles the table.
                        RaiseEvent DataStatementExecuting(DataOperation.Inserting)

                        '---------------------------------------------
                        ' Work out what has NOT been inserted at the target.
                        '---------------------------------------------
                        ssql = g_oCompareDBs.GetMissingRowsSQL(ComparisonForTableOptions, True, True, False, False)
                        ' Only the first value of this query is read, and it is taken as the
                        ' number of missing rows. The query runs against the source or target
                        ' connection according to the scenario; if it fails, bOk stays False and
                        ' the reader path is used.
                        If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource Then
                            bGotRows = g_oTSQL.ExecuteWithDataSet(TSQL.Server.Source, ssql, sErr, ds)
                        Else
                            bGotRows = g_oTSQL.ExecuteWithDataSet(TSQL.Server.Target, ssql, sErr, ds)
                        End If
                        If bGotRows Then
                            ' get the count
                            datard = ds.CreateDataReader
                            datard.Read()
                            Dim rc As Long = datard(0)
                            datard.Close()
                            ' build the sql
                            sb1.Length = 0
                            sb1.Append("select ")
                            sb1.Append(ColsToAidDataInsert)
                            ' The missing-rows query becomes a derived table aliased Q, so the
                            ' same select list, xml conversion included, can be applied to it.
                            sb1.Append(" from (" & g_oCompareDBs.GetMissingRowsSQL(ComparisonForTableOptions, True, False, False, False) & ")Q")
                            ColsToAidDataInsert = sb1.ToString

                            If g_oUserSettings.ServersAreTheSame Then

                                ' The servers are the same so we're moving data within the same actual server.
                                ssql = ColsToAdd & ColsToAidDataInsert

                                If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseTarget Then
                                    bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, ssql, sErr)
                                Else
                                    ' bOk starts True so that an empty sSetOptions does not block
                                    ' the insert; the rest mirrors the full-copy branch on the
                                    ' source connection.
                                    bOk = True
                                    If sSetOptions.Length Then
                                        bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Source, sSetOptions, sErr)
                                    End If
                                    If bDoesTableHaveTimeStampCols And bOk Then bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Source, "SET IDENTITY_INSERT [" & g_oUserSettings.dbTarget & "].[" & dbo & "].[" & sTable & "] ON", sErr)
                                    If bOk Then bOk = g_oTSQL.ExecuteNoRs(TSQL.Server.Source, ssql, sErr)
                                    If bDoesTableHaveTimeStampCols Then g_oTSQL.ExecuteNoRs(TSQL.Server.Source, "SET IDENTITY_INSERT [" & g_oUserSettings.dbTarget & "].[" & dbo & "].[" & sTable & "] OFF", sErr)
                                    If sResetOptions.Length Then g_oTSQL.ExecuteNoRs(TSQL.Server.Source, sResetOptions, sErr)
                                End If

                            Else

                                ' The servers are different - this is the slow way.

                                If bUsingDataAccess = False Then
                                    ' The bulk copy reads the missing rows through the source or
                                    ' target connection by scenario, and passes False where the
                                    ' full-copy branch passes bTableHasDataAtTarget.
                                    BCPExec = g_oTSQL
                                    If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource Then
                                        bOk = g_oTSQL.ExecuteBulkCopy(sErr, ColsToAidDataInsert, "[" & dbo & "].[" & sTable & "]", False, TSQL.Server.Source)
                                    Else
                                        bOk = g_oTSQL.ExecuteBulkCopy(sErr, ColsToAidDataInsert, "[" & dbo & "].[" & sTable & "]", False, TSQL.Server.Target)
                                    End If
                                    mvarBCP_RowsCopied = 0
                                End If

                            End If

                            ' rc was read before the insert, so the counter assumes every missing
                            ' row was added.
                            If bOk Then
                                g_oUserSettings.RowsInserted += rc
                                RaiseEvent DataStatementExecuting(DataOperation.Inserting)
                            End If

                        End If

                    End If
                End If

            End If

            ' Error text from a set-based attempt that returned False is discarded here, because
            ' the reader path below makes another try. bDoUpdates starts True and is turned off
            ' only when the target rows are deleted first.
            sErr = String.Empty
            bDoUpdates = True

            If bOk = False Then

                ' From here the rows go through AddData_UsingDataReader. This path is reached when
                ' SQLCreate is on, the scenario is DBG, sql_variant columns or a filtered copy
                ' into a non-empty target block the cross-server bulk copy, or a set-based step
                ' failed.
                skeycolnames = GetKeyColListFromSource(dbo, sTable)

                ' With a unique index and existing target rows, only missing rows are fetched, via
                ' GetMissingRowsSQL or, for DBG, GetDataViaDBG_AsDS, and updates stay enabled; the
                ' sql_variant column names come from the source.
                If bTableHasUniqueIndex And bTableHasDataAtTarget Then
                    RemoteDataTypeList = GetSQLVariantColumns(dbo, sTable, TSQL.Server.Source)

                    If g_oUserSettings.DataComparisonScenario <> clsUserSettings.DataComparisonScenarios.UseDBG Then
                        ' We don't need to do this if DBG is the machinery handling the data comparison.

                        ssql = g_oCompareDBs.GetMissingRowsSQL(ComparisonForTableOptions, True, False, False, False)

                        If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource Then
                            bGotRows = g_oTSQL.ExecuteWithDataSet(TSQL.Server.Source, ssql, sErr, ds)
                        Else
                            ' Under the non-source scenarios, the query runs on g_oTSQL2, created
                            ' on first use, rather than on g_oTSQL.
                            If g_oTSQL2 Is Nothing Then g_oTSQL2 = New TSQL
                            bGotRows = g_oTSQL2.ExecuteWithDataSet(TSQL.Server.Target, ssql, sErr, ds)
                        End If

                        If bGotRows = False Then
                            Throw New System.Exception(sErr)
                        End If

                    Else
                        ' This is a little awkward here but is used for the DBGhost data comparison
                        ' system.
                        ds = GetDataViaDBG_AsDS(True, ComparisonForTableOptions)
                    End If

                    datard = ds.CreateDataReader
                Else
                    ' Without a unique index, or with an empty target, the target rows covered by
                    ' the filter are deleted and all selected source rows are inserted afresh, so
                    ' updates are switched off.
                    bDoUpdates = False
                    If bTableHasDataAtTarget Then
                        ' This delete uses a schema-qualified name only, runs on the target
                        ' connection, and is captured as script text once it succeeds.
                        ssql = "DELETE [" & dbo & "].[" & sTable & "]" & IIf(String.IsNullOrEmpty(ComparisonForTableOptions.FilterWhereClause), String.Empty, " WHERE " & ComparisonForTableOptions.FilterWhereClause)
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, ssql, sErr) = False Then
                            Throw New System.Exception(sErr)
                        Else
                            CaptureSQL("Deleting contents of " & SchemaTableName, ssql, True)
                        End If
                    End If

                    '--------------------------------------------------------
                    ' Need to get at the source columns to put together syntax
                    ' to select in to the datareader.
                    '--------------------------------------------------------
                    Dim oCols As New Collection
                    g_oCompareDBs.GetTableColumnProperties(dbo, sTable, TSQL.Server.Source, oCols, True)

                    sb1.Length = 0
                    sb1.Append("select ")
                    ' The dictionary is emptied and refilled using the same column rule as the
                    ' set-based path.
                    skeycolumnlist.Clear()

                    If (ComparisonForTableOptions.SuppliedColumnList.Count = 0) Or (ComparisonForTableOptions.RuleForMissingColumnsOnInsert = CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue) Then
                        For Each oRow In oCols
                            skeycolumnlist.Add(oRow.name, 0)
                        Next
                    Else
                        For Each ColName As String In ComparisonForTableOptions.SuppliedColumnList
                            skeycolumnlist.Add(ColName, 0)
                        Next
                    End If

                    For Each oRow In oCols
                        If skeycolumnlist.ContainsKey(oRow.name) Then

                            ' For a column whose type is based on another type, the base type
                            ' decides the date/time conversion and the skip test, while the second
                            ' Select below still looks at data_type.
                            If oRow.data_type_based_on.Length = 0 Then
                                sDataType = oRow.data_type
                            Else
                                sDataType = oRow.data_type_based_on
                            End If

                            If sDataType <> "timestamp" And oRow.is_computed = False And oRow.is_column_set = False And oRow.generated_always_type = 0 Then

                                Select Case sDataType
                                    ' Date and time values are sent as ISO 8601 text via style 126
                                    ' in a varchar(33). Continue For skips the remaining type
                                    ' handling and the text check for these columns.
                                    Case "date", "datetime", "smalldatetime", "datetime2", "datetimeoffset", "time"
                                        sb1.Append("[" & oRow.name & "]=convert(varchar(33),[" & oRow.name & "],126),")
                                        Continue For
                                End Select

                                Select Case oRow.data_type
                                    ' A sql_variant column expands to six values: the raw bytes as
                                    ' varbinary(8000), followed by its BaseType, Precision, Scale,
                                    ' Collation and MaxLength. Its name is also added to
                                    ' RemoteDataTypeList for the reader path.
                                    Case "sql_variant"
                                        sb1.Append("[" & oRow.name & "]=convert(varbinary(8000),[" & oRow.name & "]),")
                                        sb1.Append("convert(sysname,SQL_VARIANT_PROPERTY([" & oRow.name & "],'BaseType')),")
                                        sb1.Append("convert(int,SQL_VARIANT_PROPERTY([" & oRow.name & "],'Precision')),")
                                        sb1.Append("convert(int,SQL_VARIANT_PROPERTY([" & oRow.name & "],'Scale')),")
                                        sb1.Append("convert(sysname,SQL_VARIANT_PROPERTY([" & oRow.name & "],'Collation')),")
                                        sb1.Append("convert(int,SQL_VARIANT_PROPERTY([" & oRow.name & "],'MaxLength')),")
                                        RemoteDataTypeList.Add(oRow.name)
                                    ' Real and float values are sent as text with 8 and 16
                                    ' decimals. STR pads each value to 400 characters and ltrim
                                    ' strips the leading spaces, so 1.5 as real becomes
                                    ' 1.50000000.
                                    Case "real"
                                        sb1.Append("[" & oRow.name & "]=ltrim(str([" & oRow.name & "],400,8)),")
                                    Case "float"
                                        sb1.Append("[" & oRow.name & "]=ltrim(str([" & oRow.name & "],400,16)),")
                                    Case Else
                                        sb1.Append("[" & oRow.name & "],")
                                End Select

                                ' A text, ntext or image column sets bCheckForTimestampColumns
                                ' only when the table has a unique index, the table and
                                ' missing-object schema checks are on, and both row-level data
                                ' checks are off. Once set, the flag is not tested again.
                                If bCheckForTimestampColumns = False AndAlso (bTableHasUniqueIndex And g_oUserSettings.CheckTables And g_oUserSettings.CheckSchemaForMissingObjects And g_oUserSettings.CheckDataForAdditionalRows = False And g_oUserSettings.CheckDataForDifferencesWithinRows = False) Then

                                    Select Case oRow.data_type
                                        Case "text", "ntext", "image"
                                            bCheckForTimestampColumns = True
                                    End Select

                                End If

                            End If

                        End If
                    Next

                    ' Trims the last comma. The from clause omits the database name because the
                    ' query runs on the source connection.
                    sb1.Length -= 1
                    sb1.Append(" from [" & dbo & "].[" & sTable & "]")

                    If (String.IsNullOrEmpty(ComparisonForTableOptions.FilterWhereClause) = False) Then
                        sb1.Append(" where " & ComparisonForTableOptions.FilterWhereClause)
                    End If

                    ' AddKeyToAidDataInsert is called with the source key columns only when such a
                    ' column was seen; the select text in sb1 is read after this call.
                    If bCheckForTimestampColumns Then
                        AddKeyToAidDataInsert(dbo, sTable, skeycolnames)
                    End If

                    ssql = sb1.ToString

                    ' The filtered source rows are loaded into ds and its reader is passed on;
                    ' Finally closes the reader and disposes ds.
                    If g_oTSQL.ExecuteWithDataSet(TSQL.Server.Source, ssql, sErr, ds) = False Then
                        Throw New System.Exception(sErr)
                    Else
                        datard = ds.CreateDataReader
                    End If
                End If
            End If

            If bOk = True Then
                '---------------------------------------------------------
                ' The data was moved in one
                ' "insert into ... select ... from ..." statement.
                '
                ' Turn identity insert off, then bounce.
                '---------------------------------------------------------

                If bDoesTableHaveTimeStampCols Then
                    ' After a successful set-based insert, identity insert and the reset options
                    ' are undone at the target and captured. A failure returns False with sErr set
                    ' and leaves the flag set, so Finally tries OFF again.
                    ssql = "SET IDENTITY_INSERT [" & dbo & "].[" & sTable & "] OFF"
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, ssql, sErr) = False Then
                        AddData = False
                        Exit Function
                    Else
                        CaptureSQL(String.Empty, ssql, True)
                    End If
                    ' Clearing this flag, and sResetOptions below, stops the Finally block from
                    ' sending them a second time.
                    bDoesTableHaveTimeStampCols = False
                End If

                If sResetOptions.Length Then
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sResetOptions, sErr) = False Then
                        AddData = False
                        Exit Function
                    Else
                        CaptureSQL(String.Empty, sResetOptions, True)
                    End If
                    sResetOptions = String.Empty
                End If

            Else

                ' The reader path receives the set and reset options and the identity flag.
                ' Clearing them after the call means the Finally block will not issue
                ' identity-insert OFF or the reset options for this path.
                bOk = AddData_UsingDataReader(datard, dbo, sTable, RemoteDataTypeList, bTableHasUniqueIndex, skeycolnames, bDoUpdates, sErr, bDoesTableHaveTimeStampCols, sSetOptions, False, sResetOptions)
                bDoesTableHaveTimeStampCols = False
                sResetOptions = String.Empty

            End If

            AddData = bOk

            Exit Function

        Catch ex As System.Exception
            ' Every thrown step ends here: the message goes to sErr, the result is False, and
            ' Finally still runs.
            sErr = ex.Message
            AddData = False
            Exit Function
        Finally

            ' Cleanup runs for every exit from the Try block, including the early returns after a
            ' failed OFF or reset.
            If datard IsNot Nothing Then
                If datard.IsClosed = False Then
                    datard.Close()
                End If
            End If

            If ds IsNot Nothing Then
                ds.Dispose()
            End If

            ' AddData holds the value already assigned, so only successful calls record the
            ' bracketed table name, and each name is recorded at most once.
            If AddData Then
                If g_oUserSettings.TablesInsertedInto.Contains(SchemaTableName) = False Then g_oUserSettings.TablesInsertedInto.Add(SchemaTableName)
            End If

            ' A separate error string keeps cleanup failures from overwriting the sErr the caller
            ' receives.
            Dim sFinallyErr As String = String.Empty

            If bDoesTableHaveTimeStampCols Then
                g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "SET IDENTITY_INSERT [" & dbo & "].[" & sTable & "] OFF", sFinallyErr)
            End If

            If sResetOptions.Length Then
                g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sResetOptions, sFinallyErr)
            End If

            ' ResetSetOptions is called on every exit from the Try block, whatever path was taken.
            ResetSetOptions()

        End Try

    End Function

End Class
