Imports System.Text
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.CompAndSync
Imports Jalvaria.DBGhost.Common.CompareDatabases
Imports Jalvaria.DBGhost.Common.CreateObjectScripts
Imports Jalvaria.DBGhost.Common.GlobalsAndUtilsModule
Imports Jalvaria.DBGhost.Common.TSQL

Partial Friend Class AddDropOrChange

#Region " ReCreateTableWithColumnChange "

    ''' <summary>
    ''' Drops a table and recreates it with all its data -- the scripts
    ''' all contain error checking code
    ''' </summary>
    Private Function ReCreateTableWithColumnChange(Schema As String _
    , TableName As String _
    , TableRebuildRequiredReason As String _
    , ColumnToDrop As String) As Boolean

        Dim strErrMsg As String = String.Empty
        Dim bHadIdentity As Boolean
        Dim colCols As Collection
        Dim colTargetCols As Collection
        Dim strSelectList As StringBuilder
        Dim strInsertList As StringBuilder
        Dim strCommand As String
        Dim dicSourceColDetails As New Dictionary(Of String, ColumnProperties)
        Dim lstColumnsToNotCopyOver As New List(Of String)
        Dim lstSQLCommands As New List(Of String)
        Dim oColProp As ColumnProperties
        Dim strDefaultVals As New System.Text.StringBuilder
        Dim bHasDefault As Boolean
        Dim bUsesTextInRowOptions As Boolean
        Dim strDefinition As String
        Dim strAddCheckCnstsSQL As String = String.Empty
        Dim strHoldingTable As String
        Dim lstRetryRecords As New List(Of RetryRecord)
        Dim oRetryRecord As New RetryRecord()
        Dim strCreateSQL As String = String.Empty
        Dim strRenameSQL As String = String.Empty
        Dim bTableHasData As Boolean = True
        Dim iCount As Integer
        Dim bFirst As Boolean
        Dim bIsColumnSet As Boolean
        Dim strSourceSysPeriodStart As String = String.Empty
        Dim strSourceSysPeriodENd As String = String.Empty
        Dim strTargerSysPeriodStart As String = String.Empty
        Dim strTargerSysPeriodEnd As String = String.Empty
        Dim i As Integer
        Dim objIndex As IndexProperties
        Dim oCol As ColumnProperties
        Dim bFound As Boolean
        Dim strTargetCol As String
        Dim oPKUQ As IndexProperties
        Dim bIsClustered As Boolean
        Dim dictPrimaryKeys As Dictionary(Of String, Dictionary(Of String, IndexProperties))
        Dim strKeyDefinition As String
        Dim strTempKeyName As String
        Dim bIsPrimaryKeyUsedForTemporalTable As Boolean
        Dim sTempTableName As String

        Try
            colTargetCols = New Collection
            colCols = New Collection
            strSelectList = New StringBuilder
            strInsertList = New StringBuilder
            '
            Dim oSourceRebuildTableProperties As TableProperties = g_oCompareDBs.GetSourceTableProperties(Schema, TableName)
            Dim oTargetRebuildTableProperties As TableProperties = g_oCompareDBs.GetTargetTableProperties(Schema, TableName)
            'Drop any relative FKs
            If Not (DropRelatedFKs(Schema, TableName, String.Empty, strErrMsg)) Then
                Throw New Exception(strErrMsg)
            End If
            g_oCompareDBs.GetTableColumnProperties(Schema, TableName, TSQL.Server.Source, colCols, True)
            'Don't think column list needs be case sensitive
            For Each oColProp In colCols
                ' Timestamp and computed columns cannot be inserted into, so they are kept out of
                ' the copy. Names are lower-cased when the comparison ignores case, so that
                ' lookups by target column names match.
                If (oColProp.data_type = "timestamp") Or (oColProp.is_computed = True) Then
                    If (g_oCompareDBs.ComparisonIsCaseSensitive) Then
                        lstColumnsToNotCopyOver.Add(oColProp.name)
                    Else
                        lstColumnsToNotCopyOver.Add(oColProp.name.ToLowerInvariant)
                    End If
                Else
                    'Use dictionary to hold Source DB properties
                    'Dictionary key is column name.
                    dicSourceColDetails.Add(IIf(g_oCompareDBs.ComparisonIsCaseSensitive, oColProp.name, oColProp.name.ToLowerInvariant), oColProp)
                End If

            Next
            '
            lstSQLCommands.Add("BEGIN TRANSACTION")
            GetRelatedViewsAndUDFsToDrop(Schema, TableName, lstSQLCommands, lstRetryRecords)
            'Check for get rid of related triggers. THey have to be added to the retry list in order to ensure that they are recreated.
            For Each strRelTrig As String() In GetRelatedTriggers(Schema, TableName)
                Dim strFullTrigName As String = "[" & strRelTrig(0) & "].[" & strRelTrig(1) & "]"
                lstSQLCommands.Add("DROP TRIGGER " & BracketIdentifier(strRelTrig(0)) & "." & BracketIdentifier(strRelTrig(1)))
                oRetryRecord.FullObjectName = strFullTrigName
                oRetryRecord.OperationResult = ProcessStatus.Failed
                oRetryRecord.Message = "The trigger " & strFullTrigName & " has to be re-created as it has been dropped due to the dependence on the table [" & Schema & "].[" & TableName & "] where the table required re-creating."
                oRetryRecord.ProcessType = OperationType.TriggerCreate
                lstRetryRecords.Add(oRetryRecord)
            Next
            'If we are on Azure 12 and the table is using file stream
            'then we need to rename all of its primary keys here to end up with a unique and traceable name.
            'So the main rebuild process doesn't come across the same PK name more than once in the source DB.
            'If it has the same PK name then KeyColumnPairsListsAreTheSame will be true (because the columns are the same) and we won't create the key.
            'So we have a unique name here that the command reader will back fill with the correct PK name when it creates the key.
            'We cannot rename the key on the target because Azure doesn't support the required sp_config stored proc. So we leave the key on the
            'target as is and create the key pointing at the renamed table (using the alternative random name)
            If (g_oTSQL.TargetServerVersion >= 10) AndAlso oSourceRebuildTableProperties.uses_filestream = True Then
                ' The key is built the same way the key constraint dictionary is keyed,
                ' lower-cased when the comparison ignores case.
                Dim strTableToUse As String = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, $"[{Schema}].[{TableName}]", $"[{Schema}].[{TableName}]".ToLowerInvariant())
                ' Source key definitions are loaded only if no earlier step has filled them.
                If g_dicTableKeyConstraintsSource.Count = 0 Then
                    'Fill it in so we have the DBGhost managed columnstore indexes - for a SQL Server 2012 CS source db
                    Dim lstNoFilterTables As New List(Of SchemaObjectNameType)
                    g_oCompareDBs.FillSourceTableKeyDefinitions(lstNoFilterTables)
                End If
                If g_dicTableKeyConstraintsSource.ContainsKey(strTableToUse) Then
                    'Go through each of the source keys for the tbale and rename them so they are unique and un-resolvable later on to the source DB key.
                    'The reader will replace the renamed key name with the actual key name when it hits it again. If it doesn;t hit it again for some reason
                    'then the key won't exist on the target and the key will be created off the renamed table at the end of the table rebuild process.
                    For Each oSourceKeyPropertyObj As IndexProperties In g_dicTableKeyConstraintsSource(strTableToUse).Values
                        ' Each key gets a fresh GUID name. The OBJECT_ID guard skips keys that do
                        ' not exist on the target.
                        lstSQLCommands.Add($"IF OBJECT_ID('[{oSourceKeyPropertyObj.schema}].[{oSourceKeyPropertyObj.name}]')IS NOT NULL EXEC sp_rename @objname = '[{oSourceKeyPropertyObj.schema}].[{oSourceKeyPropertyObj.name}]', @newname = '{Guid.NewGuid.ToString()}', @objtype = 'OBJECT'")
                    Next
                End If
            End If
            bFirst = True
            g_oCompareDBs.GetTableColumnProperties(Schema, TableName, TSQL.Server.Target, colTargetCols, True)
            For Each oColProp In colTargetCols
                If bFirst Then
                    ' From here on Schema and TableName take the target's stored spelling. A
                    ' case-insensitive compare may have passed them in a different case, and every
                    ' generated statement and the final rename use these values.
                    Schema = oColProp.schema
                    TableName = oColProp.tblname
                    bFirst = False
                End If
                ' Default constraints on the target table are dropped up front. Constraint names
                ' must be unique within a schema, and these drops are queued ahead of the holding
                ' table create.
                If (oColProp.default_name.Length <> 0) And (oColProp.is_default_cnst = True) Then
                    If (strDefaultVals.Length <> 0) Then
                        strDefaultVals.AppendLine()
                    End If
                    strDefaultVals.AppendLine("ALTER TABLE [" & Schema & "].[" & TableName & "]" _
                    & " DROP CONSTRAINT [" & oColProp.default_name & "]")
                End If
            Next

            If strDefaultVals.Length <> 0 Then
                lstSQLCommands.Add(strDefaultVals.ToString)
                strDefaultVals.Length = 0
            End If

            If oSourceRebuildTableProperties.temporal_type = TemporalType.SystemVersioned Then
                For Each oColProp In colCols
                    ' generated_always_type 1 marks the row start column and 2 the row end column.
                    ' The names stay empty unless the source is system-versioned.
                    If oColProp.generated_always_type = 1 Then
                        strSourceSysPeriodStart = oColProp.name
                    End If
                    If oColProp.generated_always_type = 2 Then
                        strSourceSysPeriodENd = oColProp.name
                    End If
                Next
                For Each oColProp In colTargetCols
                    If oColProp.generated_always_type = 1 Then
                        strTargerSysPeriodStart = oColProp.name
                    End If
                    If oColProp.generated_always_type = 2 Then
                        strTargerSysPeriodEnd = oColProp.name
                    End If
                Next
            End If

            If (ColumnToDrop.Length <> 0) Then
                ' Collection indexes start at 1. Exit For follows the Remove because the items
                ' after it shift down.
                For iCount = 1 To colTargetCols.Count
                    oColProp = colTargetCols.Item(iCount)
                    If IIf(g_oCompareDBs.ComparisonIsCaseSensitive, oColProp.name, oColProp.name.ToLowerInvariant) = _
                       IIf(g_oCompareDBs.ComparisonIsCaseSensitive, ColumnToDrop, ColumnToDrop.ToLowerInvariant) _
                    Then
                        colTargetCols.Remove(iCount)
                        Exit For
                    End If
                Next
            End If

            '  2  Create a holding table containing attributes of Source table

            'Obtain an unused 'holding table' name starting with "DBGhostTempTable"
            strHoldingTable = "DBGhostTempTable"
            ' Finds a holding table name free on the target at compare time. The counter is
            ' appended to the growing name rather than to the base, so the tries run
            ' "DBGhostTempTable", "DBGhostTempTable1", "DBGhostTempTable12",
            ' "DBGhostTempTable123".
            i = 0
            While g_oCompareDBs.TableExists(Schema, strHoldingTable, TSQL.Server.Target)
                i = i + 1
                strHoldingTable = strHoldingTable & CStr(i)
            End While

            sTempTableName = $"[{Schema}].[{strHoldingTable}]"
            ' Here we create the new table, insert the old data into it, then drop the old table and rename the new table to the original name.
            '------------------------------------------------------------------------------------------------------------------------------
            ' Here we start the section of sql code where the @error pattern begins because we need to be able to
            ' test for an error and exit with failure in case of any trappable error. Don't give up if there are any errors. Just skip
            ' the next section and effectively end the script. Any subsequent modifications of a table will fail if this table is not rebuilt
            ' correctly.
            '------------------------------------------------------------------------------------------------------------------------------
            strDefaultVals.AppendLine("-- Starting the critical section create/insert/drop/rename part of the table rebuild. ")
            strDefaultVals.AppendLine("-- We do it in a single batch of commands and check @@error. So a trappable error will ")
            strDefaultVals.AppendLine("-- effectively cause the rest of this section to be skipped over. ")
            strDefaultVals.AppendLine("-- Also non trappable error that immediately terminates the batch will skip the rest of the section.")
            strDefaultVals.AppendLine("-- ")
            strDefaultVals.AppendLine("-- If a table rebuild fails the user must fix the issue before rerunning.")
            strDefaultVals.AppendLine("-- If an error occurs on the final rename the temp table will contain the data for the table being rebuilt")
            strDefaultVals.AppendLine("-- so we don't drop it and all subsequent table rebuilds will fail because the temp table already exists.")
            ' Every later step in this batch is wrapped in IF @error = 0. The first trappable
            ' error therefore skips the rest while the original table stays in place.
            strDefaultVals.AppendLine("DECLARE @error int SET @error = 0")
            strDefaultVals.AppendLine()
            ' The history handling is generated when either side was versioned at compare time.
            ' The script still checks the live table, because the target may have changed since
            ' then.
            If oSourceRebuildTableProperties.temporal_type = TemporalType.SystemVersioned Or oTargetRebuildTableProperties.temporal_type = TemporalType.SystemVersioned Then
                strDefaultVals.AppendLine("-- This next section of the sql script is here because, at the time the compare was done,")
                strDefaultVals.AppendLine("-- this table was system versioned in the source or target or both dbs.")
                strDefaultVals.AppendLine()
                strDefaultVals.AppendLine("-- If the actual target table this script is rebuilding is infact system versioned then we ")
                strDefaultVals.AppendLine("-- switch off versioning. Also save the history data by renaming the history table. Further down this script,")
                strDefaultVals.AppendLine("-- after rebuilding the table to match the source schema, if the newly rebuilt table is still system")
                strDefaultVals.AppendLine("-- versioned then we can refill the history from the saved history table.")
                strDefaultVals.AppendLine()
                strDefaultVals.AppendLine("DECLARE @SavedHistorySchemaAndTableName sysname")
                strDefaultVals.AppendLine("DECLARE @OriginalHistoryTableName sysname")
                strDefaultVals.AppendLine("DECLARE @HadHistory bit = 'false' ")
                strDefaultVals.AppendLine()
                ' Only a table that actually has a history table at run time is decoupled and
                ' parked.
                strDefaultVals.AppendLine($"IF EXISTS(SELECT history_table_id FROM SYS.TABLES WHERE object_id = OBJECT_ID('[{Schema}].[{TableName}]', 'U') and history_table_id IS NOT NULL)")
                strDefaultVals.AppendLine("BEGIN")
                strDefaultVals.AppendLine(vbTab & vbTab & "-- Get the ID of the history table.")
                strDefaultVals.AppendLine(vbTab & vbTab & $"DECLARE @HistoryTabID integer = (SELECT history_table_id FROM SYS.TABLES WHERE object_id = OBJECT_ID('[{Schema}].[{TableName}]', 'U'))")
                strDefaultVals.AppendLine(vbTab & vbTab & "SET @OriginalHistoryTableName = OBJECT_NAME(@HistoryTabID)")
                strDefaultVals.AppendLine()
                strDefaultVals.AppendLine(vbTab & vbTab & "-- Decouple the table from its history table by switching versioning off, so we can rename the history table.")
                strDefaultVals.AppendLine(vbTab & vbTab & $"ALTER TABLE [{Schema}].[{TableName}] SET (SYSTEM_VERSIONING = OFF)")
                ' @@error is reset by every statement, so it is captured directly after the
                ' statement it checks.
                strDefaultVals.AppendLine(vbTab & vbTab & "SET @error = @@error")
                strDefaultVals.AppendLine()
                strDefaultVals.AppendLine("     -- Rename the original history table fopr safe keeping.")
                strDefaultVals.AppendLine(vbTab & vbTab & "IF @error = 0")
                strDefaultVals.AppendLine(vbTab & vbTab & "BEGIN")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "DECLARE @HistorySchemaAndTableName sysname = QUOTENAME(OBJECT_SCHEMA_NAME(@HistoryTabID)) + N'.' + QUOTENAME(OBJECT_NAME(@HistoryTabID))")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "DECLARE @i integer = 0")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "DECLARE @RenameTo sysname ")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "-- Find a new table name based on the history table name.")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "WHILE 1=1 ")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "BEGIN")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & vbTab & "SET @i = @i + 1")
                ' The history table is parked as <history name>Saved1, Saved2 and so on, taking
                ' the first suffix not in use.
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & vbTab & "SET @RenameTo = OBJECT_NAME(@HistoryTabID) + 'Saved' + CONVERT(nvarchar,@i)")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & vbTab & "SET @SavedHistorySchemaAndTableName = QUOTENAME(OBJECT_SCHEMA_NAME(@HistoryTabID)) + N'.' + QUOTENAME(@renameTo)")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & vbTab & "IF NOT EXISTS(SELECT name FROM sys.tables WHERE object_id = OBJECT_ID(@SavedHistorySchemaAndTableName))")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & vbTab & vbTab & "BREAK")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "END")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "EXEC sp_rename @objname = @HistorySchemaAndTableName, @newname = @RenameTo, @objtype = 'OBJECT'")
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "SET @error = @@error")
                strDefaultVals.AppendLine(vbTab & vbTab & "END")
                strDefaultVals.AppendLine(vbTab & vbTab & "IF @error = 0")
                ' @HadHistory is set only when versioning was switched off and the rename worked.
                ' The later restore steps key off it.
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "SET @HadHistory = 'true'")
                strDefaultVals.AppendLine("END")
            End If
            strDefaultVals.AppendLine("IF @error = 0")
            strDefaultVals.AppendLine("BEGIN")
            ' Here we create the new table.
            strDefaultVals.AppendLine(g_oCompareDBs.GetCreateTableSQLForRebuild(colCols, Schema, strHoldingTable, bUsesTextInRowOptions, 2, strCreateSQL, strAddCheckCnstsSQL))
            strDefaultVals.AppendLine(vbTab & "SET @error = @@error")
            strDefaultVals.AppendLine("END")
            strDefaultVals.AppendLine()
            lstSQLCommands.Add(strCreateSQL)
            For Each oColProp In colTargetCols
                strTargetCol = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, oColProp.name, oColProp.name.ToLowerInvariant)
                If dicSourceColDetails.ContainsKey(strTargetCol) Then
                    oCol = dicSourceColDetails.Item(strTargetCol)
                    ' Period (GENERATED ALWAYS) columns are left out of the live data copy, since
                    ' SQL Server fills them itself. They are used again only for the history copy
                    ' further down.
                    If oCol.generated_always_type <> 0 Then
                        Continue For
                    End If
                End If
                If lstColumnsToNotCopyOver.Contains(strTargetCol) Then
                    Continue For
                Else
                    'I think we don't need to use case sensitive test here - we either include
                    'or we exclude the column name from the select and insert lists.
                    ' Also bear in mind that sql server colation applies to the TSQL but not to data.
                    'The CreateDataLists method uses colation when comparing data.

                    If dicSourceColDetails.ContainsKey(strTargetCol) Then
                        oCol = dicSourceColDetails.Item(strTargetCol)
                        bIsColumnSet = oCol.is_column_set
                    Else
                        bIsColumnSet = False
                    End If
                    If Not oColProp.is_computed _
                        And (Not oColProp.is_column_set) _
                        And (Not bIsColumnSet) Then
                        bHasDefault = False
                        If dicSourceColDetails.ContainsKey(strTargetCol) Then
                            If (oColProp.is_nullable = True) Then
                                oCol = dicSourceColDetails.Item(strTargetCol)
                                If Not oCol.is_nullable Then
                                    oCol = dicSourceColDetails.Item(strTargetCol)
                                    If oCol.default_name.Length <> 0 Then
                                        oCol = dicSourceColDetails.Item(strTargetCol)
                                        If oCol.is_default_cnst Then
                                            bHasDefault = True
                                            ' strInsertList holds the SELECT expressions and
                                            ' strSelectList the INSERT column list. The target
                                            ' column allows nulls but the source column does not
                                            ' and has a default constraint, so nulls are replaced
                                            ' by the source default; otherwise the copy would fail
                                            ' on the NOT NULL column.
                                            strInsertList.Append("isnull([" & oColProp.name & "]," & dicSourceColDetails.Item(strTargetCol).default_def & "),")
                                        Else
                                            'Get the default if there is one and use it
                                            strDefinition = g_oCompareDBs.GetObjectDefinition(dicSourceColDetails.Item(strTargetCol).default_schema, dicSourceColDetails.Item(strTargetCol).default_name, TSQL.Server.Source).Trim
                                            ' A bound default's definition is cut down to its
                                            ' expression. For "CREATE DEFAULT [dbo].[MyDefault] AS
                                            ' 123" the steps give "DEFAULT [dbo].[MyDefault] AS
                                            ' 123", then "[dbo].[MyDefault] AS 123", then
                                            ' "[].[MyDefault] AS 123", then "[MyDefault] AS 123",
                                            ' then "[] AS 123", then "AS 123", and finally "123".
                                            ' That ends up as isnull([col],(123)).
                                            If strDefinition.Length <> 0 Then
                                                'Now clean it up - get rid of Create text and as everything else before as!
                                                'That gives us just the guts of the default function.
                                                strDefinition = Replace(strDefinition, "create", String.Empty, 1, 1, Microsoft.VisualBasic.CompareMethod.Text).Trim()
                                                ' Each Replace call removes only the first match,
                                                ' and Text compare ignores case. The keyword is
                                                ' therefore removed before a default name that
                                                ' contains "default" can be reached.
                                                strDefinition = Replace(strDefinition, "default", String.Empty, 1, 1, Microsoft.VisualBasic.CompareMethod.Text).Trim()
                                                'We call the default something like [dbo].[MyDefault] if not for the table rebuilding task
                                                If strDefinition.Contains(dicSourceColDetails.Item(strTargetCol).default_schema) Then
                                                    'Take schema out of the default. Default names are usually in the form [<schema name>].[<default name>].
                                                    strDefinition = Replace(strDefinition, dicSourceColDetails.Item(strTargetCol).default_schema, String.Empty, 1, 1, Microsoft.VisualBasic.CompareMethod.Text).Trim()
                                                    'Here we are left with something like [].[MyDefault] or "".[MyDefault] (or even just .[MyDefault])
                                                    'We assume that in all cases a schema name never contains ].[
                                                    If strDefinition.Contains("[].") Then
                                                        strDefinition = Replace(strDefinition, "[].", String.Empty, 1, 1, Microsoft.VisualBasic.CompareMethod.Binary).Trim()
                                                    ElseIf strDefinition.Contains(""""".") Then
                                                        'Remove any fixed identifier delimiters.
                                                        strDefinition = Replace(strDefinition, """"".", String.Empty, 1, 1, Microsoft.VisualBasic.CompareMethod.Binary).Trim()
                                                    ElseIf (strDefinition.StartsWith(".") And strDefinition.Length > 1) Then
                                                        'even if .x = .x[END] or .x() this should now give us x or x() etc.
                                                        strDefinition = strDefinition.Substring(1)
                                                    End If
                                                End If

                                                'Get rid of the object name from the definition to just leave the original source default function's definition - end result = () or as 123 etc
                                                strDefinition = Replace(strDefinition, dicSourceColDetails.Item(strTargetCol).default_name, String.Empty, 1, 1, Microsoft.VisualBasic.CompareMethod.Text).Trim()

                                                If strDefinition.Contains("[]") Then
                                                    'Remove any fixed identifier delimiters.
                                                    strDefinition = Replace(strDefinition, "[]", String.Empty, 1, 1, Microsoft.VisualBasic.CompareMethod.Binary).Trim()
                                                ElseIf strDefinition.Contains("""""") Then
                                                    'Remove any fixed identifier delimiters.
                                                    strDefinition = Replace(strDefinition, """""", String.Empty, 1, 1, Microsoft.VisualBasic.CompareMethod.Binary).Trim()
                                                End If
                                                'Here we assume that nobody is referencing
                                                'the default name inside the definition somewhere.
                                                'So we are left with something like = () or = as 345
                                                If strDefinition.ToLowerInvariant.StartsWith("as") Then
                                                    ' The definition starts with "as", so the first
                                                    ' match here is the leading keyword and not text
                                                    ' inside the expression.
                                                    strDefinition = Replace(strDefinition, "as", String.Empty, 1, 1, Microsoft.VisualBasic.CompareMethod.Text).Trim
                                                End If
                                                If strDefinition.Length <> 0 Then
                                                    bHasDefault = True
                                                    strInsertList.Append("isnull([" & oColProp.name & "],(" & strDefinition & ")),")
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If Not (bHasDefault) Then
                            strInsertList.Append("[" & oColProp.name & "],")
                        End If
                        strSelectList.Append("[" & oColProp.name & "],")
                        ' Set only when the source identity column is part of the copy. It switches
                        ' IDENTITY_INSERT on for the copy.
                        If dicSourceColDetails.ContainsKey(strTargetCol) AndAlso dicSourceColDetails.Item(strTargetCol).is_identity Then
                            bHadIdentity = True
                        End If

                        ' This column exists only in the target. It is added to the holding table
                        ' before the copy so that the INSERT column list resolves. ANSI_PADDING is
                        ' set to match the target column first, and is left unset when that
                        ' setting is unknown.
                        If Not (dicSourceColDetails.ContainsKey(strTargetCol)) Then
                            strDefaultVals.AppendLine()
                            strDefaultVals.AppendLine("IF @error = 0")
                            strDefaultVals.AppendLine("BEGIN")
                            If oColProp.uses_ansi_trim_is_null = False Then
                                'Allow ansi padding when creating the column.  Check not null
                                If oColProp.uses_ansi_trim = True Then
                                    strDefaultVals.AppendLine(vbTab & "SET ANSI_PADDING ON")
                                Else
                                    strDefaultVals.AppendLine(vbTab & "SET ANSI_PADDING OFF")
                                End If
                            End If
                            strCommand = vbTab & "ALTER TABLE "
                            strCommand = strCommand & sTempTableName & " ADD "
                            strCommand = strCommand & _
                                GetColumnAsSQL(oColProp, oColProp.is_nullable)

                            strDefaultVals.AppendLine(strCommand)
                            strDefaultVals.AppendLine(vbTab & "SET @error = @@error")
                            strDefaultVals.AppendLine("END")
                            strDefaultVals.AppendLine()
                        End If
                    End If
                End If
            Next

            'SQL Azure needs to rename its primary key to the clustered index name
            'if it has one or vice versa. If changing the PK to or from a clustered index it must be
            'renamed BEFORE inserting the data into the re-created table. This applies to all versions
            'of SQL Server but actual versions of SQL Server don't care which way the index is so we
            'won't deal with them. If you change a table from clustered to not clustered or vice versa
            'if should happen after we have rebuilt the table. Only Azure has this strange restriction
            'about renaming the PK.
            If g_oTSQL.TargetServerEdition = ServerEdition.SQLAzure Then
                Dim strIndexTableName As String = "[" & Schema & "].[" & TableName & "]"
                oPKUQ = Nothing
                If Not g_oCompareDBs.ComparisonIsCaseSensitive Then
                    strIndexTableName = strIndexTableName.ToLowerInvariant
                End If
                'PK trigger which needs clustered spec that must be fixed up here because Azure can't rename things. This is the source key
                dictPrimaryKeys = g_oCompareDBs.GetIndexKeyMetaData(TSQL.Server.Source, True, True)
                If dictPrimaryKeys.ContainsKey(strIndexTableName) Then
                    For Each objIndex In dictPrimaryKeys.Item(strIndexTableName).Values
                        If objIndex.index_type = IndexType.CLUSTERED Then
                            'Primary key = clustered index required and exists in source database.
                            oPKUQ = objIndex
                            bFound = True
                            bIsClustered = True
                            Exit For
                        End If
                    Next
                End If
                If Not bFound Then
                    dictPrimaryKeys = g_oCompareDBs.GetIndexKeyMetaData(TSQL.Server.Source, True, False)
                    If dictPrimaryKeys.ContainsKey(strIndexTableName) Then
                        For Each objIndex In dictPrimaryKeys.Item(strIndexTableName).Values
                            If objIndex.index_type = IndexType.CLUSTERED Then
                                'Check source DB for a clustered index
                                oPKUQ = objIndex
                                bFound = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                If bFound Then
                    ' When a system-versioned table uses this primary key, no clustered key is
                    ' pre-built on the holding table.
                    bIsPrimaryKeyUsedForTemporalTable = oPKUQ.is_primary_key And oSourceRebuildTableProperties.temporal_type = TemporalType.SystemVersioned
                    If Not bIsPrimaryKeyUsedForTemporalTable Then
                        strTempKeyName = String.Empty
                        If bIsClustered Then
                            strTempKeyName = oPKUQ.name
                            ' The clustered primary key is built on the holding table under
                            ' "<holding table>_DuringDBGTableRebuild", which avoids a clash with
                            ' the existing key name. It must exist before the data is inserted,
                            ' and it gets its real name back through strRenameSQL once the old
                            ' table is gone.
                            oPKUQ.name = strHoldingTable & "_DuringDBGTableRebuild"
                        End If
                        oPKUQ.table_view_name = strHoldingTable
                        If bIsClustered Then
                            strKeyDefinition = g_oCompareDBs.GetPKandUQDefinition(oPKUQ, True)
                        Else
                            strKeyDefinition = g_oCompareDBs.GetIndexDefinition(oPKUQ)
                        End If
                        strDefaultVals.AppendLine("IF @error = 0")
                        strDefaultVals.AppendLine("BEGIN")
                        strDefaultVals.AppendLine(vbTab & strKeyDefinition)
                        strDefaultVals.AppendLine(vbTab & "SET @error = @@error")
                        strDefaultVals.AppendLine("END")
                        strDefaultVals.AppendLine()
                        If bIsClustered Then
                            'Rename the PK on the target as it is going to clash with the index we just created.
                            strRenameSQL = "EXEC sp_rename @objname = '[" & oPKUQ.schema & "].[" & oPKUQ.name & "]', @newname = '" & strTempKeyName & "', @objtype = 'OBJECT'"
                        ElseIf strTempKeyName.Length <> 0 Then
                            strRenameSQL = "EXEC sp_rename @objname = '[" & oPKUQ.schema & "].[" & oPKUQ.table_view_name & "].[" & oPKUQ.name & "]', @newname = '" & strTempKeyName & "', @objtype = 'INDEX'"
                        End If
                    End If
                Else
                    ' Reached only on Azure when no clustered key is pre-built. An empty target
                    ' table then skips the data copy, and in every other case bTableHasData stays
                    ' True.
                    bTableHasData = TableHasData(Schema, TableName, TSQL.Server.Target)
                End If
            End If
            If (strSelectList.Length <> 0) And (bTableHasData) Then
                ' Both lists are built in step and each entry ends in a comma. Trimming one
                ' character from each removes the trailing comma.
                strSelectList.Length = strSelectList.Length - 1
                strInsertList.Length = strInsertList.Length - 1
                strDefaultVals.AppendLine("IF @error = 0")
                strDefaultVals.AppendLine("BEGIN")

                ' Keeps the original identity values. IDENTITY_INSERT can be on for only one table
                ' per session, so it is switched off again after a successful copy.
                If bHadIdentity Then
                    strDefaultVals.AppendLine(vbTab & "SET IDENTITY_INSERT " & sTempTableName & " ON")
                End If
                strCommand = vbTab & "INSERT INTO " & sTempTableName & "("
                strCommand = strCommand & strSelectList.ToString & ")"
                strDefaultVals.AppendLine(strCommand)
                strCommand = vbTab & "SELECT " & strInsertList.ToString
                strDefaultVals.AppendLine(strCommand)
                strDefaultVals.AppendLine(vbTab & "FROM [" & Schema & "].[" & TableName & "]")
                strDefaultVals.AppendLine(vbTab & "SET @error = @@error")
                strDefaultVals.AppendLine(vbTab & "IF @error <> 0")
                ' If the copy fails, the holding table is dropped and the original table is left
                ' intact.
                strDefaultVals.AppendLine(vbTab & vbTab & "DROP TABLE " & sTempTableName)
                If bHadIdentity Then
                    strDefaultVals.AppendLine(vbTab & "ELSE")
                    strDefaultVals.AppendLine(vbTab & vbTab & "SET IDENTITY_INSERT " & sTempTableName & " OFF")
                End If
                strDefaultVals.AppendLine("END")
                strDefaultVals.AppendLine()
            End If

            '  3  Drop the Source Table
            strDefaultVals.AppendLine("IF @error = 0")
            strDefaultVals.AppendLine("BEGIN")
            strDefaultVals.AppendLine(vbTab & "DROP TABLE [" & Schema & "].[" & TableName & "]")
            strDefaultVals.AppendLine(vbTab & "SET @error = @@error")
            strDefaultVals.AppendLine(vbTab & "IF @error <> 0")
            ' If dropping the original fails, the holding copy is discarded and the original table
            ' remains.
            strDefaultVals.AppendLine(vbTab & vbTab & "DROP TABLE " & sTempTableName)
            strDefaultVals.AppendLine("END")
            ' 4 Rename the holding/temp table.
            strDefaultVals.AppendLine()

            If Not strRenameSQL = String.Empty Then
                strDefaultVals.AppendLine("IF @error = 0")
                strDefaultVals.AppendLine("BEGIN")
                strDefaultVals.AppendLine(vbTab & strRenameSQL)
                strDefaultVals.AppendLine(vbTab & "SET @error = @@error")
                strDefaultVals.AppendLine("END")
                strDefaultVals.AppendLine()
            End If

            ' Check constraints from the create step are added after the data is copied and before
            ' the final rename.
            If Not strAddCheckCnstsSQL = String.Empty Then
                strDefaultVals.AppendLine("IF @error = 0")
                strDefaultVals.AppendLine("BEGIN")
                strDefaultVals.AppendLine(vbTab & strAddCheckCnstsSQL)
                strDefaultVals.AppendLine(vbTab & "SET @error = @@error")
                strDefaultVals.AppendLine("END")
                strDefaultVals.AppendLine()
            End If
            strDefaultVals.AppendLine("IF @error = 0")
            strDefaultVals.AppendLine("BEGIN")
            ' If this rename fails, the holding table is not dropped, because by now it holds the
            ' only copy of the data.
            strDefaultVals.AppendLine(vbTab & "EXEC sp_rename @objname = '" & sTempTableName & "', @newname = '" & TableName & "', @objtype = 'OBJECT'")
            strDefaultVals.AppendLine(vbTab & "SET @error = @@error")
            strDefaultVals.AppendLine("END")
            strDefaultVals.AppendLine()
            ' History is repopulated only when all four period column names were found. Without
            ' them the column lists could not line up, and the saved history table is left for
            ' manual handling.
            If (oSourceRebuildTableProperties.temporal_type = TemporalType.SystemVersioned) Then
                If (strSelectList.Length <> 0) And (Not String.IsNullOrEmpty(strSourceSysPeriodStart)) And (Not String.IsNullOrEmpty(strSourceSysPeriodENd)) _
                    And (Not String.IsNullOrEmpty(strTargerSysPeriodStart)) And (Not String.IsNullOrEmpty(strTargerSysPeriodEnd)) Then
                    If Not bTableHasData Then
                        strSelectList.Length = strSelectList.Length - 1
                        strInsertList.Length = strInsertList.Length - 1
                    End If
                    ' The lists are now trimmed, so the period columns go on with a leading
                    ' comma. Source period names go into the INSERT column list. Target period
                    ' names go into the SELECT list, because the saved history table still has the
                    ' target's column names.
                    strSelectList.Append(",[" & strSourceSysPeriodStart & "]")
                    strSelectList.Append(",[" & strSourceSysPeriodENd & "]")
                    strInsertList.Append(",[" & strTargerSysPeriodStart & "]")
                    strInsertList.Append(",[" & strTargerSysPeriodEnd & "]")
                    strDefaultVals.AppendLine("-- This section of SQL is here because the source table rebuilt was versioned so we might have some history to populate.")
                    strDefaultVals.AppendLine("IF @error = 0")
                    strDefaultVals.AppendLine("BEGIN")
                    strDefaultVals.AppendLine(vbTab & "-- If the rebuilt table had history.")
                    strDefaultVals.AppendLine(vbTab & "IF @HadHistory='true'")
                    strDefaultVals.AppendLine(vbTab & "BEGIN")
                    strDefaultVals.AppendLine(vbTab & vbTab & "-- Decouple the table from its history table so we can populate the history.")
                    strDefaultVals.AppendLine(vbTab & vbTab & $"ALTER TABLE [{Schema}].[{TableName}] SET (SYSTEM_VERSIONING = OFF)")
                    strDefaultVals.AppendLine(vbTab & vbTab & "SET @error = @@error")
                    strDefaultVals.AppendLine(vbTab & vbTab & "IF @error = 0")
                    strDefaultVals.AppendLine(vbTab & vbTab & "BEGIN")
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "-- copy data from saved history.")
                    ' The saved history table name is only known when the script runs, so the
                    ' INSERT is built and run as dynamic SQL.
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & $"DECLARE @stmt nvarchar(max) = CAST('INSERT INTO ' as nvarchar(MAX)) + '[{oSourceRebuildTableProperties.history_table_schema.Replace("'", "''")}].[{oSourceRebuildTableProperties.history_table_name.Replace("'", "''")}]'")
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & vbTab & "+ ' (" & strSelectList.ToString.Replace("'", "''") & ")'")
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & vbTab & $"+ ' SELECT {strInsertList.ToString.Replace("'", "''")}'")
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & vbTab & "+ ' FROM ' + @SavedHistorySchemaAndTableName")
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "EXEC (@stmt)")
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "SET @error = @@error")
                    strDefaultVals.AppendLine(vbTab & vbTab & "END")
                    strDefaultVals.AppendLine(vbTab & vbTab & "IF @error = 0")
                    strDefaultVals.AppendLine(vbTab & vbTab & "BEGIN")
                    ' Versioning is switched back on against the source's history table, after the
                    ' saved rows have been copied in.
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & $"ALTER TABLE [{Schema}].[{TableName}] SET (SYSTEM_VERSIONING = ON(HISTORY_TABLE = [{oSourceRebuildTableProperties.history_table_schema}].[{oSourceRebuildTableProperties.history_table_name}]))")
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "SET @error = @@error")
                    strDefaultVals.AppendLine(vbTab & vbTab & "END")
                    strDefaultVals.AppendLine(vbTab & vbTab & "IF @error = 0")
                    strDefaultVals.AppendLine(vbTab & vbTab & "BEGIN")
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "--drop the old history table")
                    ' The saved history table is dropped only after versioning is back on.
                    strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "EXEC('DROP TABLE ' + @SavedHistorySchemaAndTableName)")
                    strDefaultVals.AppendLine(vbTab & vbTab & "    SET @error = @@error")
                    strDefaultVals.AppendLine(vbTab & vbTab & "END")
                    strDefaultVals.AppendLine(vbTab & "END")
                    strDefaultVals.AppendLine("END")
                Else
                    strDefaultVals.AppendLine("-- The rebuilt table is system versioned but we can not repopulate its new history table with data from the old history table because the ")
                    strDefaultVals.AppendLine("-- ROW START/END column names have changed, cannot be matched or history did not previously exist.")
                    strDefaultVals.AppendLine($"-- If there was previously a history table for [{Schema}].[{TableName}] it has been renamed with a Saved# suffix.")
                End If
            ElseIf oTargetRebuildTableProperties.temporal_type = TemporalType.SystemVersioned Then
                strDefaultVals.AppendLine("-- This section of SQL is here because the target table may have been versioned so we might have renamed the history.")
                strDefaultVals.AppendLine("IF @error = 0")
                strDefaultVals.AppendLine("BEGIN")
                strDefaultVals.AppendLine(vbTab & "IF @HadHistory='true'")
                strDefaultVals.AppendLine(vbTab & "BEGIN")
                ' Only the target was versioned, so the parked history table gets its original
                ' name back. sp_rename takes a bare name for @newname.
                strDefaultVals.AppendLine(vbTab & vbTab & vbTab & "EXEC sp_rename @objname = @SavedHistorySchemaAndTableName, @newname = @OriginalHistoryTableName, @objtype = 'OBJECT'")
                strDefaultVals.AppendLine(" END")
                strDefaultVals.AppendLine("END")
            End If

            lstSQLCommands.Add(strDefaultVals.ToString)
            strDefaultVals.Length = 0

            'Add check constraints to the target table if there are any in the source table
            Dim sCheckAddSql As String
            For Each sConstraint As String In GetTableCheckConstraints(Schema, TableName)
                sCheckAddSql = "[" & Schema & "].[" & TableName & "].[" & sConstraint & "]"
                ' A failure here throws before any queued command has run on the target.
                If Not AddCheckConstraint(sCheckAddSql, strErrMsg, sCheckAddSql, TSQL.Server.Target) Then
                    Throw New Exception(strErrMsg)
                End If
                lstSQLCommands.Add(sCheckAddSql)
            Next
            strDefaultVals.Length = 0
            '  Now add permissions
            bFirst = False
            ' Permissions are read from the existing target table now. Nothing queued has run yet,
            ' and the DROP TABLE in the batch removes them along with the table.
            For Each strCommand In GetPermissionsForObject(TSQL.Server.Target, Schema, TableName, CompareDatabases.DatabaseObjectTypes.db_Table)
                If bFirst Then
                    strDefaultVals.AppendLine()
                Else
                    bFirst = True
                End If
                strDefaultVals.Append(strCommand)
            Next
            If strDefaultVals.Length <> 0 Then
                lstSQLCommands.Add(strDefaultVals.ToString())
            End If

            lstSQLCommands.Add("COMMIT TRANSACTION")
            ' Each entry is sent as its own batch on the target. BEGIN and COMMIT are separate
            ' entries, so the transaction spans them all. The first failure throws, and the
            ' remaining entries, COMMIT included, are never sent.
            For Each strSQL In lstSQLCommands
                'execute command on target
                If Not (g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strSQL, strErrMsg)) Then
                    'we throw a long Exception message but this error must be very unusual.
                    Throw New Exception(strErrMsg)
                End If
            Next
            ' Related foreign keys were dropped at the start, so they must be checked again.
            g_bRecheckForMissingFKs = True

            ' Drops BEGIN TRANSACTION and COMMIT TRANSACTION so that only the rebuild commands are
            ' captured.
            lstSQLCommands.RemoveAt(0)
            lstSQLCommands.RemoveAt(lstSQLCommands.Count - 1)

            CaptureSQL("Recreating table [" & Schema & "].[" & TableName _
            & "] with changes due to the following: " _
            & TableRebuildRequiredReason, String.Empty, False)
            For Each strSQL In lstSQLCommands
                CaptureSQL(String.Empty, strSQL, True)
            Next
            AddDroppedRelatedObjects(lstRetryRecords)
            'Keep track of which tables we have recreated - used by code which sets
            'default on newly created columns and for comparing non table rebuilt source
            'and target table columns which we can't do if the target table has been rebuilt
            'and is now different.
            Dim strFullTableName As String
            ' Normalised the same way as the other table keys, so the Contains check matches
            ' across case.
            strFullTableName = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, "[" & Schema & "].[" & TableName & "]", "[" & Schema & "].[" & TableName & "]".ToLowerInvariant)
            If Not ListOfTablesRecreated.Contains(strFullTableName) Then
                ListOfTablesRecreated.Add(strFullTableName)
            End If

            'Refresh things which contain column references to this table to avoid unbound column references.
            RefreshTableColumnDependents(Schema, TableName, String.Empty)
            Return True
        Catch ex As Exception
            'Maybe a memory problem if large source and target tables - bail out and let end user compare/sync instead
            Throw New Exception("Table recreation failed: " & TableRebuildRequiredReason & vbNewLine & ex.Message, ex)
        Finally
            ' Runs on both success and failure.
            ResetSetOptions()
        End Try

    End Function
#End Region

End Class
