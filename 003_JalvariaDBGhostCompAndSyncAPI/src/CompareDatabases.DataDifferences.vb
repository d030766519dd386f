' Decides, table by table, whether source and target data differ, and collects one readable
' message per problem table in a Collection; it also supplies helpers for foreign-key relations,
' table row counts and column existence. NoDataDiffers drives the comparison and uses the other
' methods in a fixed order: it checks for a key, then checks the columns, then compares row count
' and checksum from both servers, and only then counts differing rows through
' GetCountOfRowsThatDiffer. State is shared through g_oUserSettings, which holds RowsToUpdate and
' TablesInsertedInto. The relation map is cached in mvarTableRelations and the row counts in the
' global row-count dictionaries. NoDataRelated reads TablesInsertedInto and then clears it, so it
' must run after the inserted tables have been recorded.
Imports System.Text
Partial Class CompareDatabases


    ''' <summary>
    ''' Returns True only when RowsThatDiffer ends up empty; each message starts with the bracketed
    ''' table name. A stop request returns False straight away, whatever has been found so far.
    ''' </summary>
    Friend Function NoDataDiffers(ByRef RowsThatDiffer As Microsoft.VisualBasic.Collection) As Boolean
        'When we compare data tables that have identical schema, this function will tell us what rows differ.
        Dim sKeyName As String
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
        Try
            Dim itables As New List(Of CompAndSync.DataComparisonOptionsForTables)
            ' nTargetRows and nVersionNo receive the target's row count and checksum, while
            ' nRowCnt and nTargetVersionNo receive the source's.
            Dim iTblCount As Integer, nVersionNo As Double, nTargetVersionNo As Double, nRowCnt As Long, nTargetRows As Long
            Dim SQLParTypes As New SQL_Functions
            Dim TableSchema, TableName As String, sSQL As String, sErrorMessage As String = String.Empty
            Dim DiffersInsideRows As Boolean, RowCountDiffers As Boolean
            Dim nonExistantTargetColumns As List(Of String), NonExistantSourceColumns As List(Of String)
            Dim RowCountDiffersOrDataDoes As Boolean
            'Get list of tables to compare data for
            Dim ColumnCheckMessages As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
            ' The ByRef collection is replaced on every call, so anything the caller passed in is
            ' discarded.
            RowsThatDiffer = New Microsoft.VisualBasic.Collection

            ' RowsToUpdate is reset here and then grows only inside GetCountOfRowsThatDiffer, once
            ' per table that has differing rows.
            g_oUserSettings.RowsToUpdate = 0 : g_oUserSettings.RowsUpdated = 0
            With g_oUserSettings.DataCompareOptions
                ' Only tables flagged for within-row checks are looked at; every other supplied
                ' table gets no message at all from this function, not even the no-key notes.
                For Each tbl In .CheckFor.UserSuppliedTableList
                    If tbl.checkforDifferencesWithinRows Then
                        itables.Add(tbl)
                    End If
                Next
            End With
            iTblCount = 0
            For Each tbl In itables
                iTblCount = iTblCount + 1
                RaiseEvent CompareStatus("Analyzing " & iTblCount & " of " & itables.Count & " tables for data differences", iTblCount, itables.Count)
                ' Checked before each table; the Finally block still closes any open reader on
                ' this early exit.
                If g_oUserSettings.StopProcessing Then Return False '15-jul-2014
                ' sKeyName is only a label for messages and is not escaped, unlike the identifiers
                ' inside the SQL helpers.
                TableSchema = tbl.schema : TableName = tbl.name : sKeyName = "[" & TableSchema & "].[" & TableName & "]"
                'Only compare tables that have a primary or unique key defined.
                If TableHasPrimaryKeyOrUniqueConstraintOrUniqueIndex(TableSchema, TableName, False) Then
                    '09-jan-2014 check both source and target for non-existent columns; list those columns if they don't exist within the supplied column list
                    NonExistantSourceColumns = (New List(Of String)) : nonExistantTargetColumns = (New List(Of String))
                    ' An empty column list means the whole table is compared, so NoColumnsMissing
                    ' is asked twice, once with True and once with False, to gate the comparison.
                    If tbl.SuppliedColumnList.Count = 0 Then
                        RowCountDiffersOrDataDoes = NoColumnsMissing(ColumnCheckMessages, True, sKeyName)
                        DiffersInsideRows = NoColumnsMissing(ColumnCheckMessages, False, sKeyName)
                    Else
                        ' With a column list, every listed column must exist on both servers; the
                        ' source result sets DiffersInsideRows and the target result sets
                        ' RowCountDiffersOrDataDoes, and both lists are kept for the message built
                        ' further down.
                        NonExistantSourceColumns = CheckThatColumnsExist(tbl.schema, tbl.name, tbl.SuppliedColumnList, TSQL.Server.Source)
                        DiffersInsideRows = (NonExistantSourceColumns.Count = 0)
                        nonExistantTargetColumns = CheckThatColumnsExist(tbl.schema, tbl.name, tbl.SuppliedColumnList, TSQL.Server.Target)
                        RowCountDiffersOrDataDoes = (nonExistantTargetColumns.Count = 0)
                    End If
                    ' Both gates must pass; otherwise the Else branch reports either a schema
                    ' mismatch or the missing columns.
                    If RowCountDiffersOrDataDoes And DiffersInsideRows Then
                        ' The sentinels are unequal on purpose, so a failed query on either server
                        ' makes the counts or checksums differ below. For example, if the target
                        ' query fails, nTargetRows stays -1 against a real source count such as
                        ' 500, and the table goes on to the row count.
                        nTargetRows = -1 : nVersionNo = -1 : nRowCnt = -2 : nTargetVersionNo = -2
                        sSQL = SQLParTypes.GetTableValidationResults(TableSchema, TableName)
                        ' The same validation SQL runs on both servers and only the first result
                        ' row is read.
                        If mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErrorMessage, dr) Then
                            dr.Read() : nTargetRows = dr("expected_rowcount") : nVersionNo = dr("expected_checksum") : dr.Close()
                        End If
                        If mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sErrorMessage, dr) Then
                            dr.Read() : nRowCnt = dr("expected_rowcount") : nTargetVersionNo = dr("expected_checksum") : dr.Close()
                        End If
                        ' The table is examined further only when neither reported row count is
                        ' zero.
                        If Not nTargetRows = 0 And Not nRowCnt = 0 Then
                            ' A count mismatch or a checksum mismatch settles it at once; for
                            ' example, 1200 rows on each side with equal checksums falls through
                            ' to the stricter tests below.
                            RowCountDiffers = Not nTargetRows = nRowCnt Or Not nVersionNo = nTargetVersionNo
                            If Not RowCountDiffers Then
                                ' A text, ntext or image column on either server forces a
                                ' row-level count even when count and checksum agree.
                                RowCountDiffers = TableHasNtextTextOrImage(TableName, TableSchema)
                            End If
                            If Not RowCountDiffers Then
                                ' Small tables always get the row-level count: a 999-row source
                                ' table is counted even with matching checksums, but a 1000-row
                                ' table is not.
                                RowCountDiffers = nRowCnt < 1000
                            End If
                            If Not RowCountDiffers Then
                                Dim DataIsDifferent As Boolean
                                ' GetTableValidationResults2 returns a second checksum query and
                                ' sets DataIsDifferent by reference; when that flag is False,
                                ' RowCountDiffers stays False and the table is not counted.
                                sSQL = GetTableValidationResults2(TableSchema, TableName, TSQL.Server.Source, DataIsDifferent)
                                If DataIsDifferent Then
                                    ' These sentinels are again unequal, so a failed checksum
                                    ' query on either side counts as a difference.
                                    Dim nTargetChecksum As Decimal = -1, nSourceChecksum As Decimal = -2
                                    If mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErrorMessage, dr) Then
                                        dr.Read() : nTargetChecksum = dr("expected_checksum") : dr.Close()
                                    End If
                                    If mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sErrorMessage, dr) Then
                                        dr.Read() : nSourceChecksum = dr("expected_checksum") : dr.Close()
                                    End If
                                    RowCountDiffers = (Not nTargetChecksum = nSourceChecksum)
                                End If
                            End If
                            If RowCountDiffers Then
                                ' dr is passed ByRef, so the helper reuses this reader variable
                                ' and closes it in its own Finally block.
                                GetCountOfRowsThatDiffer(RowsThatDiffer, tbl, sKeyName, dr, mvarTSQL)
                            End If
                        End If
                    Else
                        ' With no column list the failure came from NoColumnsMissing, so a general
                        ' schema message is used; with a list, the exact missing columns are
                        ' named.
                        If tbl.SuppliedColumnList.Count = 0 Then '09-jan-2014 moved this up here for DRYness
                            RowsThatDiffer.Add(sKeyName & " ; Table schema differs, tables must have the same schema to make data comparison possible.")
                        Else
                            RowsThatDiffer.Add(sKeyName & GetColumnsMissingErrorMessageForDataValidation("differences within", NonExistantSourceColumns, nonExistantTargetColumns))
                        End If
                    End If
                Else
                    ' Without a key, rows cannot be matched. When missing-row checking is on, both
                    ' globally and for this table, and changes are being made, no message is
                    ' added, so such a table does not make the result False.
                    If g_oUserSettings.CheckDataForMissingRows And tbl.checkforMissingRows Then
                        If g_oUserSettings.ChangeSetting = clsUserSettings.Changes.MakeChanges Then
                            'We will refresh data in these tables and not delete the rows that are not found in the source table.
                        Else
                            RowsThatDiffer.Add(sKeyName & " ; No Primary or Unique Key found in source table, row-wise data comparison is not possible." & Environment.NewLine & _
                                               "Note: An update process would refresh data in this table by deleting all target data and inserting all the data from the source.")
                        End If
                    Else
                        If g_oUserSettings.ChangeSetting = clsUserSettings.Changes.MakeChanges Then
                            RowsThatDiffer.Add(sKeyName & " ; No Primary or Unique Key found in source table, row-wise data comparison is not possible." & Environment.NewLine & _
                                               "Note: If you set the option to check for MISSING rows to INSERT in the target, then this update process would refresh data in this table by deleting all target data and inserting all the data from the source.")
                        Else
                            RowsThatDiffer.Add(sKeyName & " ; No Primary or Unique Key found in source table, so row-wise data comparison is not possible." & Environment.NewLine & _
                                               "Note: If you set the option to check for MISSING rows to INSERT in the target, then an update process would refresh data in this table by deleting all target data and inserting all the data from the source.")
                        End If
                    End If
                End If
            Next
        Finally
            ' Runs on every exit, including the early stop-request return and any exception from
            ' the helpers.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try
        Return (RowsThatDiffer.Count = 0)
    End Function

    ''' <summary>
    ''' Asks one server whether the table holds text, ntext or image data. When the query returns no
    ''' row, for example because the table does not exist, control leaves the Try block without a
    ''' Return and the function yields False. A failed execution throws with the server's error
    ''' text.
    ''' </summary>
    Friend Function TableHasNtextTextOrImage(ByVal TableName As String, ByVal TableSchema As String, ByVal Server As TSQL.Server) As Boolean
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing, sSQL As String, sError As String = String.Empty
        Try
            ' The names sit inside a string literal in object_id, so ] is doubled for the bracket
            ' quoting and ' is doubled for the literal; for example, a name a]b' becomes a]]b''.
            sSQL = "declare @id int set @id=object_id('[" & Replace(Replace(TableSchema, "]", "]]"), "'", "''") & "].[" & Replace(Replace(TableName, "]", "]]"), "'", "''") & "]') "
            ' IIf evaluates both version fields, then chooses the one for the requested server;
            ' versions at or below SQL2000_VN use sysobjects, while later ones use sys.tables.
            If IIf(Server = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion) <= SQL2000_VN Then
                sSQL = sSQL & "select objectproperty(id,'TableHasTextImage') from sysobjects where [id]=@id"
            Else
                sSQL = sSQL & "select objectproperty([object_id],'TableHasTextImage') from sys.tables where [object_id]=@id"
            End If
            If mvarTSQL.ExecuteWithRs(Server, sSQL, sError, dr) Then
                If dr.HasRows Then
                    dr.Read() : Return CBool(dr(0))
                End If
            Else
                Throw New System.Exception(sError)
            End If
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses Or rather than OrElse, so both servers are always queried; the result is True when
    ''' either side has such columns.
    ''' </summary>
    Private Function TableHasNtextTextOrImage(ByVal TableName As String, ByVal TableOwner As String) As Boolean
        Return TableHasNtextTextOrImage(TableName, TableOwner, TSQL.Server.Source) Or _
            TableHasNtextTextOrImage(TableName, TableOwner, TSQL.Server.Target)
    End Function

    ''' <summary>
    ''' Adds one message and the row count for a table with differing rows; a count of zero adds
    ''' nothing. The UseDBG scenario counts key IDs returned as a dictionary. Any other scenario
    ''' runs the generated count SQL on the source when the scenario is UseSource, and on the target
    ''' otherwise.
    ''' </summary>
    Private Sub GetCountOfRowsThatDiffer(ByRef RowsThatDiffer As Microsoft.VisualBasic.Collection, _
                                         ByVal tbl As CompAndSync.DataComparisonOptionsForTables, _
                                         ByVal SchemaTableName As String, _
                                         ByRef rs As System.Data.SqlClient.SqlDataReader, _
                                         ByRef oTSQL As TSQL)
        Dim sErrorMessage As String = String.Empty, sSQL As String
        Dim ExecuteSucceeded As Boolean
        Try
            If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseDBG Then
                Dim RowsWithDifferentData As Dictionary(Of String, String)
                RowsWithDifferentData = GetKeyIDsOfRowsThatDifferViaDBG(tbl)
                ' Count is used as a Boolean here, so any non-zero count takes this branch.
                If RowsWithDifferentData.Count Then
                    g_oUserSettings.RowsToUpdate = g_oUserSettings.RowsToUpdate + RowsWithDifferentData.Count
                    RowsThatDiffer.Add(SchemaTableName & " (" & RowsWithDifferentData.Count & " different rows)")
                End If
            Else
                sSQL = GetCountOfRowsThatDifferSQL(tbl, True, True, False)
                If (g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource) Then
                    ExecuteSucceeded = oTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sErrorMessage, rs)
                Else
                    ExecuteSucceeded = oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErrorMessage, rs)
                End If
                If ExecuteSucceeded Then
                    If rs.HasRows Then
                        rs.Read()
                        ' Only the first column of the first row is read, and it is taken as the
                        ' number of differing rows.
                        If rs(0) > 0 Then
                            g_oUserSettings.RowsToUpdate = g_oUserSettings.RowsToUpdate + rs(0)
                            RowsThatDiffer.Add(SchemaTableName & " (" & rs(0).ToString & " different rows)")
                        End If
                    End If
                Else
                    ' A failed execution is reported as a table message, together with the SQL
                    ' text, rather than thrown.
                    RowsThatDiffer.Add(SchemaTableName & " ;" & sErrorMessage & vbNewLine & sSQL)
                End If
            End If
        Finally
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the foreign keys from the source server only and maps each referencing table to the
    ''' list of tables it references. With GetAllRelations, the union adds the reverse direction as
    ''' well, so each table also lists the tables that refer to it. For example, an FK from
    ''' [dbo].[Orders] to [dbo].[Customers] also yields [dbo].[Customers] mapped to [dbo].[Orders].
    ''' Distinct and union remove duplicate pairs.
    ''' </summary>
    Private Function GetTableRelations_Worker(ByVal GetAllRelations As Boolean) As Dictionary(Of String, List(Of String))
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
        Try
            Dim sError As String = String.Empty, sTableName As String, sRefTableName As String, sSQL As String
            Dim TblRelations As New Dictionary(Of String, List(Of String))
            'Establish relationship among tables
            If ServerSourceMajorVersion <= SQL2000_VN Then
                sSQL = "select distinct user_name(objectproperty(fkeyid,'OwnerId')),object_name(fkeyid),user_name(objectproperty(rkeyid,'OwnerId')),object_name(rkeyid) from sysforeignkeys"
                If GetAllRelations Then
                    sSQL = sSQL & " union select distinct user_name(objectproperty(rkeyid,'OwnerId')),object_name(rkeyid),user_name(objectproperty(fkeyid,'OwnerId')),object_name(fkeyid) from sysforeignkeys"
                End If
            Else
                sSQL = "select distinct schema_name([schema_id]),object_name(parent_object_id),schema_name(objectproperty(referenced_object_id,'SchemaId')),object_name(referenced_object_id) from sys.foreign_keys"
                If GetAllRelations Then
                    sSQL = sSQL & " union select distinct schema_name(objectproperty(referenced_object_id,'SchemaId')),object_name(referenced_object_id),schema_name([schema_id]),object_name(parent_object_id) from sys.foreign_keys"
                End If
            End If
            ' Any failure to read the relations is raised as an exception carrying the server's
            ' error text.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sError, dr) Then
                Throw New System.Exception(sError)
            End If
            While dr.Read
                ' Keys are built in the same [schema].[name] form as the table names used
                ' elsewhere, with no escaping.
                sTableName = "[" & dr(0) & "].[" & dr(1) & "]" : sRefTableName = "[" & dr(2) & "].[" & dr(3) & "]"
                If Not TblRelations.ContainsKey(sTableName) Then TblRelations.Add(sTableName, New List(Of String))
                TblRelations(sTableName).Add(sRefTableName)
            End While
            Return TblRelations
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try
    End Function

    ''' <summary>
    ''' The cache is filled only while it is empty, so once it holds data the GetAllRelations
    ''' argument is ignored; an empty result is fetched again on every call.
    ''' </summary>
    Default Friend ReadOnly Property GetTableRelations(ByVal GetAllRelations As Boolean) As Dictionary(Of String, List(Of String))
        Get
            If mvarTableRelations.Count = 0 Then mvarTableRelations = GetTableRelations_Worker(GetAllRelations)
            Return mvarTableRelations
        End Get
    End Property

    ''' <summary>
    ''' Starting from the tables that were inserted into, collects the tables linked to them through
    ''' the relation map, leaving out the inserted tables themselves and any duplicates. Returns
    ''' True when none are found. The early returns leave TablesInsertedInto as it is; the normal
    ''' path clears it.
    ''' </summary>
    Friend Function NoDataRelated(ByRef RelatedTables As Microsoft.VisualBasic.Collection, ByVal AddAllRelations As Boolean) As Boolean
        RelatedTables = New Microsoft.VisualBasic.Collection
        If g_oUserSettings.TablesInsertedInto.Count = 0 Then Return True 'There is no table that was inserted into
        If GetTableRelations(True).Count = 0 Then Return True 'There is no relationship to see data updates for
        'Cycle thru the relationships and collect what we need.
        Dim sRelatedToTables, sTableRelatedFrom As List(Of String), sTableMadeTo As String
        sRelatedToTables = New List(Of String) : sTableRelatedFrom = New List(Of String)
        For Each sTableMadeTo In g_oUserSettings.TablesInsertedInto
            If GetTableRelations(True).ContainsKey(sTableMadeTo) Then
                For Each sTableRelated In GetTableRelations(True)(sTableMadeTo)
                    ' The table name is used as the Collection key, so Contains by key stops a
                    ' table from being added twice.
                    If Not RelatedTables.Contains(sTableRelated) AndAlso Not g_oUserSettings.TablesInsertedInto.Contains(sTableRelated) Then
                        RelatedTables.Add(sTableRelated, sTableRelated)
                        sRelatedToTables.Add(sTableRelated)
                    End If
                Next
            End If
        Next
        ' With AddAllRelations, the search spreads level by level. If A was inserted into, A links
        ' to B and B links to C, the first pass adds B, this loop adds C, and it stops once no new
        ' table turns up. The RelatedTables check keeps cycles from looping forever.
        If AddAllRelations Then
            While sRelatedToTables.Count <> 0
                ' The tables found in the last pass become the ones to expand next, and the list
                ' is emptied to collect the next level.
                sTableRelatedFrom.Clear() : sTableRelatedFrom.AddRange(sRelatedToTables) : sRelatedToTables.Clear()
                For Each sTableMadeTo In sTableRelatedFrom
                    If GetTableRelations(True).ContainsKey(sTableMadeTo) Then
                        For Each sTableRelated In GetTableRelations(True).Item(sTableMadeTo)
                            If Not RelatedTables.Contains(sTableRelated) AndAlso Not g_oUserSettings.TablesInsertedInto.Contains(sTableRelated) Then
                                RelatedTables.Add(sTableRelated, sTableRelated)
                                sRelatedToTables.Add(sTableRelated)
                            End If
                        Next
                    End If
                Next
            End While
        End If
        ' Emptied so that the next call starts from fresh inserts; TrimExcess also releases the
        ' list's spare capacity.
        g_oUserSettings.TablesInsertedInto.Clear()
        g_oUserSettings.TablesInsertedInto.TrimExcess()
        Return RelatedTables.Count = 0
    End Function

    ''' <summary>
    ''' Without a filter, the count comes from the cached whole-database dictionary, and a table
    ''' missing from it counts as 0. With a filter, a live count(*) runs, and the filter text is
    ''' appended as the WHERE clause exactly as given.
    ''' </summary>
    Friend ReadOnly Property GetTableRowCount(ByVal Schema As String, ByVal TableName As String, ByVal server As TSQL.Server, ByVal filter As String) As Long
        Get
            Dim sKey As String = "[" & Schema & "].[" & TableName & "]", tableRowCounts As Dictionary(Of String, Long), nRowCnt As Long
            If String.IsNullOrEmpty(filter) Then
                'use cache
                tableRowCounts = If(server = TSQL.Server.Source, g_dicSourceTableRowCounts, g_dicTargetTableRowCounts)
                ' An empty cache triggers a full GetTableRowCounts query for that server.
                If tableRowCounts.Count = 0 Then tableRowCounts = GetTableRowCounts(server)
                nRowCnt = If(tableRowCounts.ContainsKey(sKey), tableRowCounts(sKey), 0)
            Else
                'don't use cache
                Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
                Try
                    Dim sError As String = String.Empty, sSQL As String
                    ' Only ] is doubled here because the names appear only inside bracket quoting;
                    ' the filter is not altered.
                    sSQL = "select count(*) from [" & Replace(Schema, "]", "]]") & "].[" & Replace(TableName, "]", "]]") & "] where " & filter
                    If Not mvarTSQL.ExecuteWithRs(server, sSQL, sError, dr) Then
                        Throw New System.Exception(sError)
                    End If
                    dr.Read() : nRowCnt = dr(0)
                    dr.Close()
                Finally
                    If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
                End Try
            End If
            Return nRowCnt
        End Get
    End Property

    ''' <summary>
    ''' Builds a "[schema].[name]" to row-count map for one server with a single query chosen by
    ''' version and edition. Key matching follows ComparisonIsCaseSensitive. An execution failure
    ''' throws with the server's error text.
    ''' </summary>
    Friend Function GetTableRowCounts(server As TSQL.Server) As Dictionary(Of String, Long)
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing, sError As String = String.Empty, sSQL As String, sKey As String
        Dim nServerMajorVersion As Integer = CType(IIf(server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion), Integer)
        Dim eServerEdition As TSQL.ServerEdition = CType(IIf(server = TSQL.Server.Source, mvarServerSourceEdition, mvarServerTargetEdition), TSQL.ServerEdition)
        Dim tableRowCounts As Dictionary(Of String, Long)

        Try
            If ComparisonIsCaseSensitive Then
                tableRowCounts = New Dictionary(Of String, Long)
            Else
                tableRowCounts = New Dictionary(Of String, Long)(StringComparer.InvariantCultureIgnoreCase)
            End If
            ' Servers at or below SQL2000_VN read rowcnt from sysindexes for the heap or clustered
            ' index entry (indid < 2), which gives one row per user table, and the dtproperties
            ' table is included explicitly. Azure counts each table with dynamic count(*) through
            ' a cursor and skips tables with temporal_type 1 on SQL2016_VN and later. Other
            ' servers sum sys.partitions.
            If nServerMajorVersion <= SQL2000_VN Then
                sSQL = "select schema_name=user_name(objectproperty(so.[id],'OwnerId')),so.[name],[rows]=isnull(rowcnt,0)" & _
                    " from sysindexes si join sysobjects so on so.[id]=si.[id]" & _
                    " where indid < 2 and so.[type] = 'U' and ((OBJECTPROPERTY(so.[id], N'IsMSShipped') = 0 and OBJECTPROPERTY(so.[id], N'IsSystemTable') = 0) or so.[id]=object_id('[dbo].[dtproperties]'))"
            ElseIf eServerEdition = TSQL.ServerEdition.SQLAzure Then
                'We go the enumerate-tables-and-count route vs partitions because of limited access to the partitions view in azure
                sSQL = "declare @utables table([schema_name] sysname, name sysname, rows bigint) " & _
                    "declare @SQLString nvarchar(500),@ParmDefinition nvarchar(500),@schema_name sysname, @name sysname, @count bigint " & _
                    "set @ParmDefinition = '@count bigint output' " & _
                    "declare utables cursor read_only " & _
                    "for select [schema_name]=schema_name([schema_id]),[name] from sys.tables where [type]='U' and is_ms_shipped = 0" & _
                        IIf(nServerMajorVersion >= SQL2016_VN, _
                    " and temporal_type <> 1", _
                        String.Empty) & _
                    " open utables fetch next from utables into @schema_name,@name" & _
                        " while (@@fetch_status <> -1)" & _
                        " begin" & _
                        " if (@@fetch_status <> -2)" & _
                        " begin" & _
                        " set @SQLString = 'select @count=count(*) from [' + @schema_name + '].[' + @name + ']'" & _
                        " exec sp_executesql @SQLString, @ParmDefinition , @count = @count OUTPUT" & _
                        " insert into @utables ([schema_name], name, rows)" & _
                        " values(@schema_name,@name,@count)" & _
                        " end" & _
                        " fetch next from utables into @schema_name,@name" & _
                        " end" & _
                        " close utables deallocate utables select * from @utables"
            Else 'non-SQL Azure, v. 9+
                'sys.partitions is used rather than sys.indexes because sys.indexes could report negative rowcounts when a table was created off-filegroup.
                sSQL = "select [schema_name]=schema_name(sta.[schema_id]),sta.[name],[rows]=isnull(sum(rows),0)" & _
                         " from sys.partitions spa join sys.tables sta on sta.[object_id]=spa.[object_id] where sta.[type]='U' and spa.index_id < 2 and sta.is_ms_shipped = 0"
                ' File tables are left out on SQL2012_VN and later.
                If nServerMajorVersion >= SQL2012_VN Then
                    sSQL = sSQL & " and is_filetable=0"
                End If
                ' Tables with temporal_type 1 are left out on SQL2016_VN and later.
                If nServerMajorVersion >= SQL2016_VN Then
                    sSQL = sSQL & " and isnull(temporal_type,0) <> 1" 'exclude history tables from here
                End If
                ' Each conflict-table prefix becomes its own "not like 'prefix%'" filter, inserted
                ' as given; with no prefixes, no such filter is added.
                If ReplicationConflictTableNamePrefixes.Count Then
                    For Each sPrefix In ReplicationConflictTableNamePrefixes
                        sSQL = sSQL & " and sta.name not like '" & sPrefix & "%'"
                    Next
                End If
                ' Grouping adds up rows across the partitions of a table: partitions holding 100,
                ' 200 and 50 rows give 350.
                sSQL = sSQL & " group by schema_name(sta.[schema_id]),sta.[name]"
            End If
            If Not mvarTSQL.ExecuteWithRs(server, sSQL, sError, dr) Then
                Throw New System.Exception(sError)
            End If
            While dr.Read
                sKey = "[" & dr(0) & "].[" & dr(1) & "]"
                tableRowCounts.Add(sKey, CLng(dr(2)))
            End While
            Return tableRowCounts
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the supplied column names that the table or view lacks on the given server, in input
    ''' order. Name matching follows ComparisonIsCaseSensitive, and a missing object makes the query
    ''' fail and throw.
    ''' </summary>
    Private Function CheckThatColumnsExist(ByVal schema As String, ByVal objectname As String, ByVal columns As List(Of String), ByVal server As TSQL.Server) As List(Of String)
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
        Try
            Dim Response As New List(Of String)
            Dim sError As String = String.Empty, sSQL As String, column As String
            Dim lookup As Dictionary(Of String, Int32)
            If ComparisonIsCaseSensitive Then
                lookup = New Dictionary(Of String, Int32)
            Else
                lookup = New Dictionary(Of String, Int32)(StringComparer.InvariantCultureIgnoreCase)
            End If
            'Read the column names of the object without fetching any rows
            sSQL = "select * from [" & Replace(schema, "]", "]]") & "].[" & Replace(objectname, "]", "]]") & "] where 1=2"
            If Not mvarTSQL.ExecuteWithRs(server, sSQL, sError, dr) Then
                Throw New System.Exception(sError)
            End If
            ' Read returns False because no rows come back; only FieldCount and GetName are
            ' needed.
            dr.Read()
            For i As Integer = 0 To dr.FieldCount - 1
                lookup.Add(dr.GetName(i), 0)
            Next
            dr.Close()
            'Now we will run through the columns supplied and return all that dont exist
            For Each column In columns
                If Not lookup.ContainsKey(column) Then
                    Response.Add(column)
                End If
            Next
            Return Response
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try
    End Function

    Private Function GetColumnsMissingErrorMessageForDataValidation(messageDifferentiator As String, _
                                                                   NonExistantSourceColumns As List(Of String), _
                                                                   NonExistantTargetColumns As List(Of String)) As String
        Dim errorMessage As New StringBuilder, column As String
        errorMessage.AppendLine(" ; A comparison for " & messageDifferentiator & " rows is not possible as columns are missing.")
        If NonExistantSourceColumns.Count Then
            errorMessage.Append("The following columns do not exist in your source database: ")
            For Each column In NonExistantSourceColumns
                errorMessage.Append("[" & column & "],")
            Next
            ' Shortening Length by one drops the trailing comma, so missing ColA and ColB give
            ' "[ColA],[ColB]".
            errorMessage.Length = errorMessage.Length - 1
            ' A line break separates the source and target lists only when both have entries.
            If NonExistantTargetColumns.Count Then
                errorMessage.AppendLine()
            End If
        End If
        If NonExistantTargetColumns.Count Then
            errorMessage.Append("The following columns do not exist in your target database: ")
            For Each column In NonExistantTargetColumns
                errorMessage.Append("[" & column & "],")
            Next
            errorMessage.Length = errorMessage.Length - 1
        End If
        Return errorMessage.ToString
    End Function

End Class
