' Compares a source and a target database for row differences, missing or extra objects, CLR-based
' routines and object permissions. Results come back as message collections, booleans and counters
' in g_oUserSettings. NoDataMissing walks the user's table list in one direction and checks column
' compatibility first. It then uses one of three methods: a quick rowcount and checksum
' validation, key-based counting through TableHasRowsMissing, or whole-table row counts. The CLR
' helpers all pass a list of object type codes to Object_IsA_CLR_Type. The keyed GetPermissions
' overload reads from the dictionary the full loader returns, and the loader reuses a stored
' dictionary for a type and server when that dictionary is non-empty.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Jalvaria.DBGhost.Common

Imports Jalvaria.DBGhost.Features

Partial Class CompareDatabases


    ''' <summary>
    ''' Returns True when no table in the chosen direction needs reporting. InTarget True looks for
    ''' source rows absent from the target, and False looks for target rows absent from the source.
    ''' MissingRows is replaced with a new collection and receives one line per problem table,
    ''' either a "[schema].[table] (n missing rows)" count or a "; reason" message. If
    ''' StopProcessing is set between tables, the function returns False early with the partial
    ''' collection.
    ''' </summary>
    Friend Function NoDataMissing(ByRef MissingRows As Collection, ByVal InTarget As Boolean) As Boolean
        Dim oTableDTS As System.Collections.Generic.List(Of CompAndSync.DataComparisonOptionsForTables)
        Dim nTableCount As Integer
        Dim nTablesToCheck As Integer
        Dim lRowcount1 As Long
        Dim lRowcount2 As Long

        ' Checksums are held as Double and compared for exact equality with the other server's
        ' value.
        Dim nSourceChecksum As Double
        Dim nTargetChecksum As Double
        Dim lSourceRowcount As Long
        Dim lTargetRowcount As Long

        Dim sSchema As String = String.Empty
        Dim sTable As String = String.Empty
        Dim sTableCaption As String
        Dim sSQL As String
        Dim sErrorMsg As String

        Dim sourceColumnsExistinTarget As Boolean
        Dim targetCols As Boolean

        Dim sql_funcs As SQL_Functions
        Dim drValidation As SqlDataReader = Nothing

        Try

            sql_funcs = New SQL_Functions
            sErrorMsg = String.Empty

            ' The same collection is passed to both NoColumnsMissing calls for every table in this
            ' run.
            Dim colSourceColumnCollOutOfOrder As Collection
            colSourceColumnCollOutOfOrder = New Collection

            oTableDTS = New System.Collections.Generic.List(Of CompAndSync.DataComparisonOptionsForTables)

            MissingRows = New Collection

            'reset global count of missing row and inserted /deleted rows
            If InTarget Then
                ' Only the counters for the current direction are cleared, so the counters of the
                ' other direction keep whatever an earlier pass left in them.
                g_oUserSettings.RowsToInsert = 0
                g_oUserSettings.RowsInserted = 0
            Else
                g_oUserSettings.RowsToDelete = 0
                g_oUserSettings.RowsDeleted = 0
            End If

            'get collection of tables to check
            Dim o As CompAndSync.DataComparisonOptions = g_oUserSettings.DataCompareOptions
            ' A table is picked when its checkforMissingRows flag is set for the missing-rows
            ' pass, or its checkforAdditionalRows flag for the extra-rows pass. If no table is
            ' picked, the loop is skipped and the function returns True.
            For Each t As CompAndSync.DataComparisonOptionsForTables In o.CheckFor.UserSuppliedTableList
                If InTarget Then
                    If t.checkforMissingRows = True Then oTableDTS.Add(t)
                Else
                    If t.checkforAdditionalRows = True Then oTableDTS.Add(t)
                End If
            Next
            nTablesToCheck = oTableDTS.Count

            If nTablesToCheck > 0 Then

                nTableCount = 0

                For Each oTable As CompAndSync.DataComparisonOptionsForTables In oTableDTS


                    nTableCount += 1

                    ' Progress is reported before the stop flag is checked, so the last event
                    ' raised may name a table that is then not analysed.
                    RaiseEvent CompareStatus("Analyzing " & nTableCount & " of " & nTablesToCheck & " tables for " & IIf(InTarget, "missing rows", "extra rows"), nTableCount, nTablesToCheck)

                    If g_oUserSettings.StopProcessing = True Then Return False

                    sSchema = oTable.schema
                    sTable = oTable.name
                    ' The bracketed caption begins every line added to MissingRows for this table.
                    sTableCaption = "[" & sSchema & "].[" & sTable & "]"
                    Dim sNotMissing As New System.Collections.Generic.List(Of String)
                    Dim sMissing As New System.Collections.Generic.List(Of String)

                    Dim bColumnsOk As Boolean = False

                    ' With no supplied column list, the whole column set is compared both ways;
                    ' with one, only the listed columns are checked on each server.
                    ' CheckThatColumnsExist returns the names it could not find, so an empty list
                    ' means all are present. The source result sets targetCols and the target
                    ' result sets sourceColumnsExistinTarget.
                    If oTable.SuppliedColumnList.Count = 0 Then
                        sourceColumnsExistinTarget = NoColumnsMissing(colSourceColumnCollOutOfOrder, True, sTableCaption)
                        targetCols = NoColumnsMissing(colSourceColumnCollOutOfOrder, False, sTableCaption)
                    Else
                        sNotMissing = CheckThatColumnsExist(oTable.schema, oTable.name, oTable.SuppliedColumnList, TSQL.Server.Source)
                        targetCols = (sNotMissing.Count = 0)
                        sMissing = CheckThatColumnsExist(oTable.schema, oTable.name, oTable.SuppliedColumnList, TSQL.Server.Target)
                        sourceColumnsExistinTarget = (sMissing.Count = 0)
                    End If

                    ' Both sides must pass. If either fails, the table gets a schema message and
                    ' no row comparison is attempted for it.
                    If sourceColumnsExistinTarget And targetCols Then
                        bColumnsOk = True
                    Else
                        bColumnsOk = False
                        'missing columns in target - will sync schema but will not sync data
                        'note - the schema engine will sync this
                        If oTable.SuppliedColumnList.Count = 0 Then
                            MissingRows.Add(sTableCaption & " ; Table schema differs, tables must have the same schema to make data comparison possible.")
                        Else
                            ' GetColumnsMissingErrorMessageForDataValidation builds the text from
                            ' the two lists of absent column names, worded for the current
                            ' direction.
                            MissingRows.Add(sTableCaption & GetColumnsMissingErrorMessageForDataValidation(IIf(InTarget, "missing", "extra"), sNotMissing, sMissing))
                        End If
                    End If


                    If bColumnsOk Then
                        ' When looking for missing rows in an empty target table, every source row
                        ' that passes the filter counts as missing, with no key comparison. For
                        ' example, 250 matching source rows give RowsToInsert += 250 and the line
                        ' "[dbo].[T] (250 missing rows)"; a source count of zero adds nothing.
                        ' InTarget is True throughout this branch, so the IIf picks the missing
                        ' wording.
                        If (InTarget = True) And (TableHasData(sSchema, sTable, TSQL.Server.Target) = False) Then

                            lRowcount1 = GetTableRowCount(sSchema, sTable, TSQL.Server.Source, oTable.FilterWhereClause)
                            If lRowcount1 <> 0 Then
                                g_oUserSettings.RowsToInsert += lRowcount1
                                MissingRows.Add(sTableCaption & " (" & lRowcount1 & IIf(InTarget, " missing rows)", " extra rows)"))
                            End If
                        Else
                            'does source table have different rowcount or checksum from target table?
                            lSourceRowcount = 0
                            ' The source pair starts at 0 and the target pair at -1. If the
                            ' validation queries are skipped or fail, the two pairs never match
                            ' and the per-row check below runs.
                            nSourceChecksum = 0
                            lTargetRowcount = -1
                            nTargetChecksum = -1
                            ' Quick validation is used only when the table has no filter, because
                            ' GetTableValidationResults takes only schema and table. A filtered
                            ' table therefore always falls through to the per-row check.
                            If String.IsNullOrEmpty(oTable.FilterWhereClause) Then

                                ' The same validation query runs on both servers, and each
                                ' server's first row supplies one expected_rowcount and
                                ' expected_checksum pair.
                                sSQL = sql_funcs.GetTableValidationResults(sSchema, sTable)
                                If (mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErrorMsg, drValidation)) Then
                                    drValidation.Read()
                                    lSourceRowcount = CType(drValidation.Item("expected_rowcount"), Long)
                                    nSourceChecksum = CType(drValidation.Item("expected_checksum"), Double)
                                    drValidation.Close()
                                End If

                                If (mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sErrorMsg, drValidation)) Then
                                    drValidation.Read()
                                    lTargetRowcount = CType(drValidation.Item("expected_rowcount"), Long)
                                    nTargetChecksum = CType(drValidation.Item("expected_checksum"), Double)
                                    drValidation.Close()
                                End If

                            End If

                            ' The per-row work is skipped only when both counts and both checksums
                            ' agree and the table holds at least 1000 rows. For example, 5000 rows
                            ' with equal checksums is accepted as is. By contrast, 500 rows with
                            ' equal checksums, or 5000 rows with different checksums, still go to
                            ' the key or rowcount checks.
                            If ((lSourceRowcount = lTargetRowcount) And _
                                (nSourceChecksum = nTargetChecksum) And _
                                lTargetRowcount >= 1000) = False Then
                                'rowcount/checksums do not match or table is less than 1k rows, need to check each row (primary key) and run SSC calculations
                                If (TableHasPrimaryKeyOrUniqueConstraintOrUniqueIndex(sSchema, sTable, False) = True) Then
                                    ' With primary key or unique index or constraint, use it to verify rows and if rows missing use it to add them.
                                    If TableHasRowsMissing(lRowcount1, InTarget, sErrorMsg, oTable) Then
                                        ' TableHasRowsMissing leaves its count in lRowcount1 and
                                        ' any query error text in sErrorMsg. It returns True on a
                                        ' failed query too, so a non-empty error text here
                                        ' produces a "; message" line instead of a count.
                                        If String.IsNullOrEmpty(sErrorMsg) Then
                                            If InTarget Then
                                                g_oUserSettings.RowsToInsert += lRowcount1
                                            Else
                                                g_oUserSettings.RowsToDelete += lRowcount1
                                            End If
                                            MissingRows.Add(sTableCaption & " (" & lRowcount1 & IIf(InTarget, " missing rows)", " extra rows)"))
                                        Else
                                            MissingRows.Add(sTableCaption & " ;" & sErrorMsg)
                                        End If
                                    End If
                                Else 'without primary key or unique index or non-null unique constraint
                                    ' Without a usable key, rows cannot be matched one by one, so
                                    ' only whole-table counts are used, and only when the settings
                                    ' ask for changes to be made. In the missing-rows pass, every
                                    ' filtered source row counts as missing.
                                    If g_oUserSettings.ChangeSetting = clsUserSettings.Changes.MakeChanges Then
                                        ' Checks for missing rows are "on" so we can do something here
                                        ' adding rows to synchronise the table.  We will simply add all
                                        ' rows from the source to the target for synchronisation.
                                        ' However, this still isnt possible if the table contains an identity column
                                        If InTarget Then
                                            lRowcount1 = GetTableRowCount(sSchema, sTable, TSQL.Server.Source, oTable.FilterWhereClause)
                                            ' A nonzero Long converts to True, so any nonzero
                                            ' source count is reported.
                                            If lRowcount1 Then
                                                g_oUserSettings.RowsToInsert += lRowcount1
                                                MissingRows.Add(sTableCaption & " (" & lRowcount1 & IIf(InTarget, " missing rows)", " extra rows)"))
                                            End If
                                        Else
                                            ' The target table may have data in but the source table has none
                                            ' which means that any existing target data must be deleted.
                                            ' However, if checking for missing rows we should not change
                                            ' this tables data if the source has none.
                                            If g_oUserSettings.CheckDataForMissingRows And oTable.checkforMissingRows Then
                                                'do nothing as this violates the setting.
                                            Else
                                                ' This is reached only in the extra-rows pass, when
                                                ' the table is not also covered by the missing-rows
                                                ' check. Both sides are counted with the same
                                                ' filter. An empty source with, say, 40 target rows
                                                ' gives RowsToDelete += 40 and "(40 extra rows)".
                                                ' Both sides empty adds nothing, and both non-empty
                                                ' adds the no-key message because rows cannot be
                                                ' matched.
                                                lRowcount1 = GetTableRowCount(sSchema, sTable, TSQL.Server.Source, oTable.FilterWhereClause)
                                                lRowcount2 = GetTableRowCount(sSchema, sTable, TSQL.Server.Target, oTable.FilterWhereClause)
                                                If lRowcount1 = 0 Then
                                                    ' Delete all data in target
                                                    If lRowcount2 = 0 Then
                                                    Else
                                                        g_oUserSettings.RowsToDelete += lRowcount2
                                                        MissingRows.Add(sTableCaption & " (" & lRowcount2 & IIf(InTarget, " missing rows)", " extra rows)"))
                                                    End If
                                                Else
                                                    If lRowcount2 <> 0 Then ' If source and target both have no rows then do nothing.
                                                        ' The source data has some rows so we cannot reset the data if it contains
                                                        ' identity columns. and we cannot calcualte if rowes are missing or additoinal without a Primary or Unique key
                                                        ' so we may as well report this table as not usable for row-wise update
                                                        MissingRows.Add(sTableCaption & " ; No Primary or Unique Key found in source table, therefore row-wise data comparison for deletes to perform is not possible." & Environment.NewLine & _
                                                                        "Note: If you set the option to check for MISSING rows to INSERT in the target, then data in this table would be refreshed by deleting all target data and inserting all the data from the source.")
                                                    End If
                                                End If
                                            End If ' end of checking if we are checking for missing rows in source
                                        End If ' End of InTarget boolean condition
                                    Else
                                        'we will report this to the user as an informatino message for them that it wont be possible to refresh this table's data
                                        'using row-wise methods
                                        If InTarget Then
                                            ' Outside MakeChanges mode, nothing is counted for
                                            ' keyless tables. The table is only listed with an
                                            ' explanatory message, which still makes the function
                                            ' return False.
                                            MissingRows.Add(sTableCaption & " ; No Primary or Unique Key found in source table, therefore row-wise data comparison is not possible." & Environment.NewLine & _
                                                "Note: An update process would refresh data in this table by deleting all target data and inserting all the data from the source.")
                                        Else
                                            ' This is the same exclusion as in the MakeChanges
                                            ' branch: a table also checked for missing rows under
                                            ' the global setting is left out of the extra-rows
                                            ' report.
                                            If g_oUserSettings.CheckDataForMissingRows And oTable.checkforMissingRows Then
                                                'do nothing as this violates the setting.
                                            Else
                                                'this table deals with extra rows in target that are not in source
                                                ' we may as well report this table as not usable for row-wise update
                                                MissingRows.Add(sTableCaption & " ; No Primary or Unique Key found in source table, therefore row-wise data comparison is not possible." & Environment.NewLine & _
                                                                "Note: If you set the option to check for MISSING rows to INSERT in the target, then an update process would refresh data in this table by deleting all target data and inserting all the data from the source." & Environment.NewLine & _
                                                                "Note: The only other situation where synchronisation can be achieved with out a key is when the source table has no rows so the target data can simply be deleted.")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Finally
            ' The reader variable holds whichever reader was opened last, and closing it here
            ' covers an exception or an early Return while it is open.
            If Not drValidation Is Nothing Then
                If Not drValidation.IsClosed Then drValidation.Close()
            End If
        End Try

        ' The result depends only on whether any line was added, so schema messages and key
        ' warnings count as differences just as row counts do.
        Return MissingRows.Count = 0
    End Function
    ''' <summary>
    ''' Counts the rows of one table that have no match on the other side, leaves that count in
    ''' lMissingRowCount and returns whether it is nonzero. DataComparisonScenario chooses between
    ''' two strategies: a single counting query, or an in-memory comparison of key column values. A
    ''' failed query returns True with the reason in sErrorMsg, leaving the count as the caller
    ''' passed it.
    ''' </summary>
    Private Function TableHasRowsMissing(ByRef lMissingRowCount As Long, ByVal InTarget As Boolean, ByRef sErrorMsg As String, ByVal tbl As CompAndSync.DataComparisonOptionsForTables) As Boolean
        Dim drMissingRows As SqlDataReader = Nothing
        Dim bRowsMissing As Boolean
        Try
            Dim sSQL As String

            bRowsMissing = False

            ' Any scenario other than UseDBG builds one query with GetMissingRowsSQL and sends it
            ' to a server chosen by the scenario: UseSource goes to the source and anything else
            ' to the target. The count is read from the first column of the first row.
            If g_oUserSettings.DataComparisonScenario <> clsUserSettings.DataComparisonScenarios.UseDBG Then
                sSQL = GetMissingRowsSQL(tbl, InTarget, True, True, False)

                Dim bRet As Boolean
                If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource Then
                    bRet = mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sErrorMsg, drMissingRows)
                Else
                    bRet = mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErrorMsg, drMissingRows)
                End If

                If bRet Then
                    drMissingRows.Read()
                    lMissingRowCount = CType(drMissingRows.Item(0), Long)
                    ' A nonzero count converts to True.
                    If lMissingRowCount Then
                        bRowsMissing = True
                    End If
                    drMissingRows.Close()
                Else
                    'problem
                    Return True
                End If
            Else    ' default if the data rulelset is not specified - use in memory calculations
                ' UseDBG compares in memory: key values from one side are loaded into a dictionary
                ' and the other side is streamed against it. In the missing-rows pass, target keys
                ' are loaded and unmatched source rows are counted; in the extra-rows pass it is
                ' the other way round.
                Dim sSchema As String = tbl.schema
                Dim sTable As String = tbl.name
                sSQL = Get_RowsKeyColumnsOnly(sSchema, sTable, InTarget, tbl.FilterWhereClause)
                Dim sColValue As String
                Dim nColCounter As Integer
                Dim bRet As Boolean
                If InTarget Then
                    bRet = mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErrorMsg, drMissingRows)
                Else
                    bRet = mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sErrorMsg, drMissingRows)
                End If
                Dim SourceTableRows As Dictionary(Of String, Integer)

                If bRet Then
                    ' The dictionary serves as a set of key texts, and every stored value is 0.
                    SourceTableRows = New Dictionary(Of String, Integer)
                    Dim RowBuilder As Text.StringBuilder
                    RowBuilder = New Text.StringBuilder
                    Do While drMissingRows.Read
                        ' The key text is each column's string value, prefixed by its length and
                        ' followed by a comma, so a row (1, "a") becomes "1:1,1:a,". A NULL column
                        ' adds nothing before its comma, so it differs from an empty string.
                        RowBuilder.Length = 0

                        'col names and values
                        For nColCounter = 0 To drMissingRows.FieldCount - 1
                            sColValue = ""
                            If drMissingRows.IsDBNull(nColCounter) = False Then
                                sColValue = drMissingRows.Item(nColCounter).ToString
                                sColValue = sColValue.Length & ":" & sColValue
                            End If
                            RowBuilder.Append(sColValue)
                            RowBuilder.Append(",")
                        Next
                        ' Checking first avoids the exception Dictionary.Add throws on a repeated
                        ' key, so rows with identical key text collapse into one entry.
                        If (SourceTableRows.ContainsKey(RowBuilder.ToString) = False) Then
                            SourceTableRows.Add(RowBuilder.ToString, 0)
                        End If
                    Loop
                    drMissingRows.Close()
                Else
                    'problem
                    Return True
                End If

                Dim nTotalRows As Long

                ' The second query reads the opposite side, with the direction flag negated to
                ' match.
                sSQL = Get_RowsKeyColumnsOnly(sSchema, sTable, Not InTarget, tbl.FilterWhereClause)
                If InTarget Then
                    bRet = mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sErrorMsg, drMissingRows)
                Else
                    bRet = mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErrorMsg, drMissingRows)
                End If

                If bRet Then
                    nTotalRows = 0
                    Dim RowBuilder2 As Text.StringBuilder
                    RowBuilder2 = New Text.StringBuilder
                    ' Each streamed row is encoded the same way as the loaded rows, so equal key
                    ' values yield identical text. For example, with target keys 1 and 2 loaded
                    ' and source keys 1, 2 and 3 streamed, only "1:3," is absent and the count is
                    ' 1. Streamed rows are not de-duplicated, so two unmatched rows with the same
                    ' key text are both counted.
                    Do While drMissingRows.Read
                        RowBuilder2.Length = 0
                        'col names and values
                        For nColCounter = 0 To drMissingRows.FieldCount - 1
                            sColValue = ""
                            If drMissingRows.IsDBNull(nColCounter) = False Then
                                sColValue = drMissingRows.Item(nColCounter).ToString
                                sColValue = sColValue.Length & ":" & sColValue
                            End If
                            RowBuilder2.Append(sColValue)
                            RowBuilder2.Append(",")
                        Next
                        If SourceTableRows.ContainsKey(RowBuilder2.ToString) = False Then
                            'this row is missing, add it to list of missing rows - row in target with out a matching row in source
                            nTotalRows = nTotalRows + 1
                        End If
                    Loop
                    drMissingRows.Close()
                    lMissingRowCount = nTotalRows
                Else
                    'problem
                    Return True
                End If
                ' A failure of either query returns before lMissingRowCount is set, so the count
                ' changes only once both sides have been read.
                bRowsMissing = Not (lMissingRowCount = 0)
            End If
            Return (bRowsMissing)

        Finally
            ' Closes the reader if an exception or a Return left it open.
            If Not drMissingRows Is Nothing Then
                If Not drMissingRows.IsClosed Then drMissingRows.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Fills MissingObjects with the first string of each entry GetDatabaseObjects returns and
    ''' returns True when there are none. It asks for objects missing in the target when InTarget is
    ''' True, and for extra target objects otherwise. The collection is replaced, so earlier
    ''' contents are dropped, and SortOutCollection is applied before the count is taken.
    ''' </summary>
    Friend Function NoneMissing(ByRef MissingObjects As Collection, ByVal ObjType As DatabaseObjectTypes, ByVal InTarget As Boolean) As Boolean

        Dim dbo_coll_source_objs As System.Collections.Generic.Dictionary(Of String, String())
        Dim kpObj As KeyValuePair(Of String, String())

        MissingObjects = New Collection

        If InTarget Then
            dbo_coll_source_objs = GetDatabaseObjects(ObjType, GetObjectsThatAre.MissingInTargetDB)
        Else
            dbo_coll_source_objs = GetDatabaseObjects(ObjType, GetObjectsThatAre.ExtraInTargetDb)
        End If

        For Each kpObj In dbo_coll_source_objs
            MissingObjects.Add(kpObj.Value(0))
        Next
        SortOutCollection(MissingObjects)
        Return MissingObjects.Count = 0
    End Function

    ''' <summary>
    ''' In sys.objects, FS and FT are the type codes of CLR scalar and table-valued functions, and
    ''' AF of a CLR aggregate.
    ''' </summary>
    Friend Function UDF_IsA_CLR_Type(ByVal sSchema As String, ByVal sName As String, ByVal ExecuteOn As TSQL.Server) As Boolean

        Return Object_IsA_CLR_Type(sSchema, sName, ExecuteOn, "'FS','FT','AF'")

    End Function
    ''' <summary>
    ''' PC is the sys.objects type code of a CLR stored procedure.
    ''' </summary>
    Friend Function SP_IsA_CLR_Type(ByVal sSchema As String, ByVal sName As String, ByVal ExecuteOn As TSQL.Server) As Boolean

        Return Object_IsA_CLR_Type(sSchema, sName, ExecuteOn, "'PC'")

    End Function
    ''' <summary>
    ''' TA is the sys.objects type code of a CLR trigger.
    ''' </summary>
    Friend Function Trigger_IsA_CLR_Type(ByVal sSchema As String, ByVal sName As String, ByVal ExecuteOn As TSQL.Server) As Boolean

        Return Object_IsA_CLR_Type(sSchema, sName, ExecuteOn, "'TA'")

    End Function
    ''' <summary>
    ''' Returns True when the named object exists on the given server with one of the type codes in
    ''' sObjectType. That argument is placed into an IN list verbatim, so it must already be quoted
    ''' and comma separated.
    ''' </summary>
    Friend Function Object_IsA_CLR_Type(ByVal sSchema As String, ByVal sName As String, ByVal ExecuteOn As TSQL.Server, ByVal sObjectType As String) As Boolean

        Dim drClr As SqlDataReader = Nothing
        Dim sErrorMsg As String = String.Empty

        Try

            ' Servers whose major version is below SQL2005_VN skip the query and report False.
            If IIf(ExecuteOn = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion) < SQL2005_VN Then
                Return False
            End If

            Dim sSQL As String
            ' Single quotes in the schema and name are doubled for the string literals. The isnull
            ' around the subquery makes the query return exactly one row: 1 when a matching object
            ' exists and 0 otherwise.
            sSQL = "select isnull((select 1 from sys.objects where schema_name([schema_id])='" + Replace(sSchema, "'", "''") + "' and [name]='" + Replace(sName, "'", "''") + "' and [type] in (" + sObjectType + ")),0)"

            ' A failed query is raised as an exception carrying the server's message rather than
            ' answered with False.
            If Not mvarTSQL.ExecuteWithRs(ExecuteOn, sSQL, sErrorMsg, drClr) Then
                Throw New Exception(sErrorMsg)
            End If

            drClr.Read()
            Return drClr(0) = 1

        Finally
            If Not drClr Is Nothing Then
                If Not drClr.IsClosed Then drClr.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Looks up the permission list for one object. The key must be built exactly as the loader
    ''' builds it: "[schema].[name]", lowercased with the invariant culture unless the database is
    ''' case sensitive. An object absent from the dictionary gets a new empty list.
    ''' </summary>
    Friend Function GetPermissions(ByVal ObjectType As ObjectWithPermissions, ByVal server As TSQL.Server, ByVal schema As String, ByVal object_name As String) As System.Collections.Generic.List(Of CompAndSync.ObjectPremissionProperties)
        Dim sKey As String
        Dim dicPermissions As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of CompAndSync.ObjectPremissionProperties))
        Dim ret As System.Collections.Generic.List(Of CompAndSync.ObjectPremissionProperties)

        sKey = "[" + schema + "].[" + object_name + "]"
        If Not mvarDBIsCaseSensitive Then
            sKey = sKey.ToLowerInvariant()
        End If

        dicPermissions = GetPermissions(ObjectType, server)
        If dicPermissions.ContainsKey(sKey) Then
            ret = dicPermissions.Item(sKey)
        Else
            ret = New System.Collections.Generic.List(Of CompAndSync.ObjectPremissionProperties)
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Loads a dictionary from "[owner].[name]" to the object's permission rows for one object type
    ''' and server. A stored dictionary for that pair is returned if it holds at least one entry; an
    ''' empty one is treated as not loaded and the queries run again. Otherwise every object of the
    ''' type first gets an empty list, and then permission rows from sp_helprotect are added to the
    ''' lists of known objects.
    ''' </summary>
    Friend Function GetPermissions(ByVal ObjectType As ObjectWithPermissions, ByVal server As TSQL.Server) As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of CompAndSync.ObjectPremissionProperties))
        Dim drPermissions As SqlDataReader = Nothing
        Dim dicPermissions As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of CompAndSync.ObjectPremissionProperties)) = Nothing
        Dim qkey As String
        Dim prop As CompAndSync.ObjectPremissionProperties
        Dim sSQL As String
        Dim sErrorMsg As String = String.Empty

        Try

            ' The early returns hand back the shared dictionary itself, so changes a caller makes
            ' to it are seen by later calls.
            If server = TSQL.Server.Source Then
                Select Case ObjectType
                    Case ObjectWithPermissions.StoredProcedures
                        If g_dicStoredProcedureSourcePermissions.Count <> 0 Then Return g_dicStoredProcedureSourcePermissions
                    Case ObjectWithPermissions.Tables
                        If g_dicTableSourcePermissions.Count <> 0 Then Return g_dicTableSourcePermissions
                    Case ObjectWithPermissions.UserDefinedFunctions
                        If g_dicFunctionSourcePermissions.Count <> 0 Then Return g_dicFunctionSourcePermissions
                    Case ObjectWithPermissions.Views
                        If g_dicViewSourcePermissions.Count <> 0 Then Return g_dicViewSourcePermissions
                End Select
            Else
                Select Case ObjectType
                    Case ObjectWithPermissions.StoredProcedures
                        If g_dicStoredProcedureTargetPermissions.Count <> 0 Then Return g_dicStoredProcedureTargetPermissions
                    Case ObjectWithPermissions.Tables
                        If g_dicTableTargetPermissions.Count <> 0 Then Return g_dicTableTargetPermissions
                    Case ObjectWithPermissions.UserDefinedFunctions
                        If g_dicFunctionTargetPermissions.Count <> 0 Then Return g_dicFunctionTargetPermissions
                    Case ObjectWithPermissions.Views
                        If g_dicViewTargetPermissions.Count <> 0 Then Return g_dicViewTargetPermissions
                End Select
            End If

            'else get the permissions
            sSQL = "select user_name(uid),name from sysobjects where type"
            ' In sysobjects, P and X are stored and extended procedures, U and S are user and
            ' system tables, IF, FN and TF are inline, scalar and table functions, and V is a
            ' view. Any other enum value throws.
            Select Case ObjectType
                Case ObjectWithPermissions.StoredProcedures
                    sSQL += " in ('P','X')"
                Case ObjectWithPermissions.Tables
                    sSQL += " in ('U','S')"
                Case ObjectWithPermissions.UserDefinedFunctions
                    sSQL += " in ('IF','FN','TF')"
                Case ObjectWithPermissions.Views
                    sSQL += "='V'"
                Case Else
                    Throw New Exception("Unhandled ObjectType of " + ObjectType.ToString + " in CompareDatabases.GetPermissions().")
            End Select

            dicPermissions = New System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of CompAndSync.ObjectPremissionProperties))
            If Not mvarTSQL.ExecuteWithRs(server, sSQL, sErrorMsg, drPermissions) Then
                Throw New Exception(sErrorMsg)
            End If
            ' Every object of the type is registered with an empty list, so objects with no grants
            ' still appear in the dictionary.
            Do While drPermissions.Read

                qkey = "[" & drPermissions.Item(0) & "].[" & drPermissions.Item(1) & "]"
                If Not mvarDBIsCaseSensitive Then
                    qkey = qkey.ToLowerInvariant()
                End If
                dicPermissions.Add(qkey, New System.Collections.Generic.List(Of CompAndSync.ObjectPremissionProperties))
            Loop
            drPermissions.Close()

            'set permissions
            sSQL = "if object_id('tempdb..#p')is not null drop table #p create table #p(owner sysname,object sysname,grantee nvarchar(1000),grantor nvarchar(1000),protecttype varchar(9),[action] varchar(30),[column] sysname null) if exists(select * from syspermissions) begin insert into #p(owner,object,grantee,grantor,protecttype,[action],[column]) exec sp_helprotect @permissionarea = 'o' end select owner,object,grantee,protecttype,[action],[column]=isnull([column],'') from #p where"
            ' The object permissions from sp_helprotect are captured into the temporary table #p,
            ' and the capture is skipped when syspermissions is empty. The WHERE clause keeps rows
            ' whose object has the property matching the requested type, and NULL column names
            ' become empty strings.
            Select Case ObjectType
                Case ObjectWithPermissions.StoredProcedures
                    sSQL += " objectproperty(object_id('[' + owner + '].[' + object + ']'),'IsProcedure')=1"
                Case ObjectWithPermissions.Tables
                    sSQL += " objectproperty(object_id('[' + owner + '].[' + object + ']'),'IsTable')=1"
                Case ObjectWithPermissions.UserDefinedFunctions
                    sSQL += " objectproperty(object_id('[' + owner + '].[' + object + ']'),'IsInlineFunction')=1 or objectproperty(object_id('[' + owner + '].[' + object + ']'),'IsScalarFunction')=1 or objectproperty(object_id('[' + owner + '].[' + object + ']'),'IsTableFunction')=1"
                Case ObjectWithPermissions.Views
                    sSQL += " objectproperty(object_id('[' + owner + '].[' + object + ']'),'IsView')=1"
                Case Else
                    Throw New Exception("Unhandled ObjectType of " + ObjectType.ToString + " in CompareDatabases.GetPermissions().")
            End Select

            ' Rows are ordered by owner, object, grantee, protect type descending, action and
            ' column, so each object's list keeps that order.
            sSQL += " order by 1,2,3,4 desc,5,6"

            ' If this query fails, the objects keep their empty lists and no error is raised.
            If mvarTSQL.ExecuteWithRs(server, sSQL, sErrorMsg, drPermissions) Then

                Do While drPermissions.Read
                    prop.schema = drPermissions.Item(0)
                    prop.object_name = drPermissions.Item(1)
                    prop.grantee = drPermissions.Item(2)
                    prop.protect_type = drPermissions.Item(3)
                    prop.action = drPermissions.Item(4)
                    prop.column = drPermissions.Item(5)

                    qkey = "[" + prop.schema + "].[" + prop.object_name + "]"
                    If Not mvarDBIsCaseSensitive Then
                        qkey = qkey.ToLowerInvariant()
                    End If
                    ' Rows for objects not registered by the first query are dropped.
                    If dicPermissions.ContainsKey(qkey) Then
                        dicPermissions.Item(qkey).Add(prop)
                    End If

                Loop
                drPermissions.Close()
            End If

            ' Results fetched from the source are stored in the matching shared dictionary, which
            ' the early returns above then reuse.
            If server = TSQL.Server.Source Then
                Select Case ObjectType
                    Case ObjectWithPermissions.StoredProcedures
                        g_dicStoredProcedureSourcePermissions = dicPermissions
                    Case ObjectWithPermissions.Tables
                        g_dicTableSourcePermissions = dicPermissions
                    Case ObjectWithPermissions.UserDefinedFunctions
                        g_dicFunctionSourcePermissions = dicPermissions
                    Case ObjectWithPermissions.Views
                        g_dicViewSourcePermissions = dicPermissions
                End Select
            End If

            Return dicPermissions
        Finally
            If Not drPermissions Is Nothing Then
                If Not drPermissions.IsClosed Then drPermissions.Close()
            End If
        End Try

    End Function

End Class
