' Deletes target rows for one table during data synchronisation and manages the session SET
' options around those deletes. DropData drives the work: GetSetOptions uses
' TableHasIndexOnComputedColumn and GetCurrentSetOptions to build SET statements that run before
' and after the deletes, and the Finally block always calls ResetSetOptions. SetCurrentSetOptions
' replays the option pairs held in mvarConnectionSetOptions against the target. Statements run
' through the shared g_oTSQL object, and each executed statement is recorded through CaptureSQL.
' ShredString and GetAllPKsUQsForTable are standalone string and catalog helpers.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Text

Imports Microsoft.Win32

Partial Friend Class AddDropOrChange

    ''' <summary>
    ''' Returns the target session's SET options, keyed and valued in upper case. Boolean options
    ''' appear only when they are on, with the value "SET", so a missing key means the option is
    ''' off. Throws if the query fails.
    ''' </summary>
    Private Function GetCurrentSetOptions() As Dictionary(Of String, String)
        Dim rData As SqlDataReader = Nothing
        Dim retVal As New Dictionary(Of String, String)
        Dim sErr As String = String.Empty
        Dim key, value As String
        Try
            Dim sSQL As String
            ' sys.dm_exec_sessions is read for @@SPID, and a table variable is filled in the
            ' two-column "Set Option"/"Value" layout of DBCC USEROPTIONS. The reading loop below
            ' is then the same for both server kinds. The CASE maps the numeric isolation level to
            ' its name and treats unknown codes as READ COMMITTED.
            If g_oTSQL.TargetServerEdition = TSQL.ServerEdition.SQLAzure Then
                sSQL = "declare @textsize int,@language nvarchar(128),@dateformat nvarchar(3),@datefirst smallint,@lock_timeout int,@quoted_identifier bit,@ansi_defaults bit,@arithabort bit,@ansi_null_dflt_on bit,@ansi_warnings bit,@ansi_padding bit,@ansi_nulls bit,@concat_null_yields_null bit,@isolation_level varchar(16) " & _
                   "select @textsize=text_size,@language=[language],@dateformat=date_format,@datefirst=date_first,@lock_timeout=[lock_timeout],@quoted_identifier=[quoted_identifier],@arithabort=[arithabort],@ansi_null_dflt_on=[ansi_null_dflt_on],@ansi_warnings=[ansi_warnings],@ansi_padding=[ansi_padding],@ansi_nulls=[ansi_nulls],@concat_null_yields_null=[concat_null_yields_null],@isolation_level = CASE transaction_isolation_level WHEN 1 THEN 'READ UNCOMMITTED' WHEN 2 THEN 'READ COMMITTED' WHEN 3 THEN 'REPEATABLE READ' WHEN 4 THEN 'SERIALIZABLE' WHEN 5 THEN 'SNAPSHOT' ELSE 'READ COMMITTED' END,@ansi_defaults=[ansi_defaults] FROM sys.dm_exec_sessions where session_id = @@SPID " & _
                   "declare @setopts table([Set Option] nvarchar(128),Value nvarchar(128)) " & _
                   "insert into @setopts([Set Option],Value)select 'textsize',convert(nvarchar(128),@textsize) union all select 'language',@language union all select 'dateformat',@dateformat union all select 'datefirst',convert(nvarchar(128),@datefirst) union all select 'lock_timeout',convert(nvarchar(128),@lock_timeout) union all select 'isolation level',@isolation_level " & _
                   "if @quoted_identifier=1 insert into @setopts([Set Option],Value)values('quoted_identifier','set') " & _
                   "if @arithabort=1 insert into @setopts([Set Option],Value)values('arithabort','set') " & _
                   "if @ansi_null_dflt_on=1 insert into @setopts([Set Option],Value)values('ansi_null_dflt_on','set') " & _
                   "if @ansi_warnings=1 insert into @setopts([Set Option],Value)values('ansi_warnings','set') " & _
                   "if @ansi_padding=1 insert into @setopts([Set Option],Value)values('ansi_padding','set') " & _
                   "if @ansi_nulls=1 insert into @setopts([Set Option],Value)values('ansi_nulls','set') " & _
                   "if @concat_null_yields_null=1 insert into @setopts([Set Option],Value)values('concat_null_yields_null','set') " & _
                   "if @ansi_defaults=1 insert into @setopts([Set Option],Value)values('ansi_defaults','set') " & _
                   "select * from @setopts"
            Else
                sSQL = "DBCC USEROPTIONS"
            End If
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, rData) Then
                While rData.Read
                    ' Keys and values are upper-cased here, so callers such as GetSetOptions must
                    ' look up upper-case names like "ANSI_PADDING".
                    key = rData("Set Option").ToString.ToUpperInvariant
                    value = rData("Value").ToString.ToUpperInvariant
                    ' SET TRANSACTION ISOLATION LEVEL has no READ COMMITTED SNAPSHOT level, so
                    ' this value is stored as READ COMMITTED, which can be replayed as a valid
                    ' statement.
                    If key.Trim.Equals("ISOLATION LEVEL") And value.Trim.Equals("READ COMMITTED SNAPSHOT") Then
                        value = "READ COMMITTED"
                    End If
                    ' Dictionary.Add throws if the same option name is returned twice.
                    retVal.Add(key, value)
                End While
            Else
                Throw New Exception(sErr)
            End If
            Return retVal
        Finally
            ' The reader is closed on every path, including after a thrown exception, because an
            ' open SqlDataReader blocks further commands on its connection.
            If rData IsNot Nothing Then
                If Not rData.IsClosed Then
                    rData.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replays every stored option pair on the target, then calls ResetSetOptions. For example,
    ''' ("textsize", "2147483647") becomes "SET TEXTSIZE 2147483647", ("ansi_nulls", "set") becomes
    ''' "SET ANSI_NULLS ON", and ("isolation level", "read committed") becomes "SET TRANSACTION
    ''' ISOLATION LEVEL READ COMMITTED".
    ''' </summary>
    Friend Sub SetCurrentSetOptions()
        Dim sSQL As String = String.Empty
        Dim value As String = String.Empty
        Dim key As String = String.Empty
        Dim sErr As String = String.Empty
        For Each kvp As KeyValuePair(Of String, String) In mvarConnectionSetOptions
            value = kvp.Value
            key = kvp.Key
            If key.Trim.ToLowerInvariant = "isolation level" Then
                sSQL = "set transaction " & key & " " & value
            Else
                ' The value "SET" is how the option queries report a boolean option that is on. It
                ' is not valid syntax after the option name, so it becomes ON.
                If value.Trim.ToUpperInvariant = "SET" Then
                    value = "ON"
                End If
                sSQL = "set " & key & " " & value
            End If
            sSQL = sSQL.ToUpperInvariant
            ' If a statement fails, it is not recorded and the loop goes on to the next option. No
            ' error is raised.
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                CaptureSQL(String.Empty, sSQL, True)
            End If
        Next
        ResetSetOptions()
    End Sub

    ''' <summary>
    ''' Returns True when any index on the given table includes a computed column. The catalog query
    ''' is chosen by the major version of the server that ExecOnServer selects. Throws if the query
    ''' fails.
    ''' </summary>
    Private Function TableHasIndexOnComputedColumn(ByVal TableSchema As String, ByVal TableName As String, ByVal ExecOnServer As TSQL.Server) As Boolean
        Dim sErr As String = String.Empty
        Dim rData As SqlDataReader = Nothing
        Try
            Dim sSQL As String
            Dim ServerMajorVersion As Int16 = CShort(IIf(ExecOnServer = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion))
            ' Single quotes are doubled because the names are placed inside the string literal
            ' passed to object_id.
            Dim sSafeSchema As String = Replace(TableSchema, "'", "''")
            Dim sSafeTable As String = Replace(TableName, "'", "''")
            ' Major version 8 or lower uses the older sysindexes, sysindexkeys and syscolumns
            ' tables. The IsStatistics check drops statistics entries, which sysindexes lists
            ' together with real indexes.
            If ServerMajorVersion <= 8 Then
                sSQL = "if exists"
                sSQL += "("
                sSQL += " select 1"
                sSQL += " from sysindexes si join sysindexkeys ik on si.[id]=ik.[id] and ik.indid=si.indid join syscolumns sc on sc.[id]=ik.[id] and sc.colid=ik.colid"
                sSQL += " where indexproperty(si.[id],si.[name],'IsStatistics')=0 and sc.iscomputed=1 and si.[id]=object_id('[" & sSafeSchema & "].[" & sSafeTable & "]')"
                sSQL += ")"
                sSQL += " select 1"
                sSQL += " else"
                sSQL += " select 0"
            Else
                ' Newer servers use sys.indexes and sys.index_columns, which hold no statistics
                ' entries, so no extra filter is needed.
                sSQL = "if exists"
                sSQL += "("
                sSQL += " select 1"
                sSQL += " from sys.indexes kc join sys.index_columns ic on ic.[object_id]=kc.[object_id] and kc.index_id=ic.index_id join sys.columns sc on sc.[object_id]=ic.[object_id] and sc.column_id=ic.column_id"
                sSQL += " where sc.is_computed=1 and kc.[object_id]=object_id('[" & sSafeSchema & "].[" & sSafeTable & "]')"
                sSQL += ")"
                sSQL += " select 1"
                sSQL += " else"
                sSQL += " select 0"
            End If
            If g_oTSQL.ExecuteWithRs(ExecOnServer, sSQL, sErr, rData) Then
                ' The IF EXISTS batch always returns exactly one row holding 1 or 0, so a single
                ' Read is enough.
                rData.Read()
                Return CBool(rData(0))
            Else
                Throw New Exception(sErr)
            End If
        Finally
            If rData IsNot Nothing Then
                If Not rData.IsClosed Then
                    rData.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fills both ByRef strings only when the target table has an index on a computed column,
    ''' because DML on such tables needs the fixed option set in the start SQL. Otherwise both
    ''' strings stay empty and DropData skips the SET steps.
    ''' </summary>
    Private Sub GetSetOptions(ByRef SetOptionsStartSQL As String, ByRef SetOptionsEndSQL As String, ByVal TableSchema As String, ByVal TableName As String)
        SetOptionsStartSQL = String.Empty
        SetOptionsEndSQL = String.Empty
        If TableHasIndexOnComputedColumn(TableSchema, TableName, TSQL.Server.Target) Then
            ' ANSI_PADDING, ANSI_WARNINGS, CONCAT_NULL_YIELDS_NULL, ARITHABORT, QUOTED_IDENTIFIER
            ' and ANSI_NULLS must be ON, and NUMERIC_ROUNDABORT must be OFF, for data changes on
            ' tables with indexes on computed columns.
            SetOptionsStartSQL = "SET ANSI_PADDING,ANSI_WARNINGS,CONCAT_NULL_YIELDS_NULL,ARITHABORT,QUOTED_IDENTIFIER,ANSI_NULLS ON SET NUMERIC_ROUNDABORT OFF"
            ' The current options are read before the start SQL is executed, so the end SQL
            ' reflects the session as it was. Each option is turned back ON if its key is present
            ' and OFF if it is absent. For example, with ANSI_PADDING missing, the end SQL begins
            ' "SET ANSI_PADDING OFF ".
            Dim dSetOptions As Dictionary(Of String, String) = GetCurrentSetOptions()
            ' We need to reset these options after the table INSERT is completed.
            If Not dSetOptions.ContainsKey("ANSI_PADDING") Then
                SetOptionsEndSQL = SetOptionsEndSQL & "SET ANSI_PADDING OFF "
            Else
                SetOptionsEndSQL = SetOptionsEndSQL & "SET ANSI_PADDING ON "
            End If
            If Not dSetOptions.ContainsKey("ANSI_WARNINGS") Then
                SetOptionsEndSQL = SetOptionsEndSQL & "SET ANSI_WARNINGS OFF "
            Else
                SetOptionsEndSQL = SetOptionsEndSQL & "SET ANSI_WARNINGS ON "
            End If
            If Not dSetOptions.ContainsKey("CONCAT_NULL_YIELDS_NULL") Then
                SetOptionsEndSQL = SetOptionsEndSQL & "SET CONCAT_NULL_YIELDS_NULL OFF "
            Else
                SetOptionsEndSQL = SetOptionsEndSQL & "SET CONCAT_NULL_YIELDS_NULL ON "
            End If
            If Not dSetOptions.ContainsKey("ARITHABORT") Then
                SetOptionsEndSQL = SetOptionsEndSQL & "SET ARITHABORT OFF "
            Else
                SetOptionsEndSQL = SetOptionsEndSQL & "SET ARITHABORT ON "
            End If
            If Not dSetOptions.ContainsKey("QUOTED_IDENTIFIER") Then
                SetOptionsEndSQL = SetOptionsEndSQL & "SET QUOTED_IDENTIFIER OFF "
            Else
                SetOptionsEndSQL = SetOptionsEndSQL & "SET QUOTED_IDENTIFIER ON "
            End If
            If Not dSetOptions.ContainsKey("ANSI_NULLS") Then
                SetOptionsEndSQL = SetOptionsEndSQL & "SET ANSI_NULLS OFF "
            Else
                SetOptionsEndSQL = SetOptionsEndSQL & "SET ANSI_NULLS ON "
            End If
            ' NUMERIC_ROUNDABORT follows the same presence rule, written with the branches
            ' swapped. The start SQL forces it OFF, so it is set back ON only if it was reported.
            If dSetOptions.ContainsKey("NUMERIC_ROUNDABORT") Then
                SetOptionsEndSQL = SetOptionsEndSQL & "SET NUMERIC_ROUNDABORT ON "
            Else
                SetOptionsEndSQL = SetOptionsEndSQL & "SET NUMERIC_ROUNDABORT OFF "
            End If
        End If
    End Sub

    ' Pass the DoConstraints boolean through to the disabling of circular referencing FKs
    Public Function DropData(ByVal SchemaTableName As String, ByRef sErr As String, ByVal DoConstraints As Boolean) As Boolean
        ' Deletes target rows for the table. Rows are found by key columns from the source, or
        ' every row is deleted when there are none. The wrap is SET options, then trigger and FK
        ' disabling, then deletes, then option restore. Returns False with sErr set on failure;
        ' the Finally block closes the reader and calls ResetSetOptions on every path.
        Dim RS As SqlDataReader = Nothing
        Dim ReturnedDataOK As Boolean
        Dim ColKeyList As List(Of String)
        Dim Success As Boolean
        Dim X As Integer
        Dim sCurrentColumnName As String, sSQL As String
        Dim sPreSetOptionsSQL As String = String.Empty
        Dim sPostSetOptionsSQL As String = String.Empty
        Dim SQLVariantColList As List(Of String)
        Dim sTemp As String = Nothing
        Dim SB As StringBuilder
        Dim sOwner As String = String.Empty
        Dim S As String = String.Empty
        Dim InTran As Boolean
        Try
            SeperateOwnerNameFromString(SchemaTableName, sOwner, S)
            Dim oTableDef As CompAndSync.DataComparisonOptionsForTables = Nothing
            ' GetDataTableRules supplies oTableDef, the per-table rules used below for triggers,
            ' foreign keys and the missing-rows query. A table without rules stops the operation.
            ReturnedDataOK = g_oUserSettings.GetDataTableRules(sOwner, S, g_oCompareDatabases.ComparisonIsCaseSensitive, oTableDef)
            If Not ReturnedDataOK Then
                Throw New Exception("Table not found in the list of tables to compare data.")
            End If
            GetSetOptions(sPreSetOptionsSQL, sPostSetOptionsSQL, sOwner, S)

            ' Len returns zero for the empty string, so the pre-SET step runs only when
            ' GetSetOptions produced SQL.
            If Len(sPreSetOptionsSQL) Then
                Success = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sPreSetOptionsSQL, sErr)
                If Success = False Then
                    Return False
                End If
                CaptureSQL("", sPreSetOptionsSQL, True)
            End If

            ' Triggers stay enabled only when both the global setting and the table's own
            ' FireTriggers flag allow them. If either is off, they are disabled.
            If Not g_oUserSettings.FireTriggersOnDataActions Or Not oTableDef.FireTriggers Then
                'Disable triggers on table, before we disable FKs (see below)
                DisableTriggersForUpdate(sOwner, S)
            End If

            ' All foreign keys are disabled only when both the global and the table flags ask for
            ' it. Otherwise the call runs with True, and circular references are handled only when
            ' DoConstraints is set.
            If g_oUserSettings.DisableFKsOnDataActions And oTableDef.DisableForeignKeys Then
                'Disable ALL FKs on the table
                DisableFKsOnDataActions(sOwner, S, False)
            Else
                'Disable constraints on the table
                DisableFKsOnDataActions(sOwner, S, True)
                If DoConstraints Then
                    ' Disable circular reference FKs
                    '  Disable All CRFK's on other tables that relate to this table,
                    '  Shouldn't matter which DB we get theses from, the DRI will be the same on either side.
                    DisableCircularReferencingFKs(sOwner, S)
                End If
            End If

            'Because columns returned may differ from source and target...
            ColKeyList = GetKeyColListFromSource(sOwner, S)

            ' If the PK is a computed column we ignore this as a key, rather just delete all rows
            If ColKeyList.Count = 0 Then
                ' Include this count in the global deleted count, for GUI display
                '  Deletes ALL rows, ONLY when a table has no PK. ( SPECIAL CASE )
                Dim RowsCount As Long

                ' The row count is read before the unrestricted DELETE, because that statement's
                ' affected-row count is not returned here. The count is added to RowsDeleted for
                ' display.
                sSQL = "select count(*) from [" & sOwner & "].[" & S & "]"

                Success = g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, RS)
                If Success = False Then
                    Throw New Exception(sErr)
                End If
                RS.Read()
                RowsCount = CLng(RS(0))
                RS.Close()

                ' A stop request throws an exception with no message. The Catch turns it into a
                ' False return with the exception's default message in sErr.
                If g_oUserSettings.StopProcessing Then Throw New Exception()
                RaiseEvent DataStatementExecuting(DataOperation.Deleting)
                sSQL = "DELETE FROM [" & sOwner & "].[" & S & "]"
                Success = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr)
                If Success = False Then
                    Throw New Exception(sErr)
                End If
                CaptureSQL("Deleting data from Table " & SchemaTableName, sSQL, True)
                g_oUserSettings.RowsDeleted += RowsCount
                RaiseEvent DataStatementExecuting(DataOperation.Deleting)

            Else
                '  SQL_Variant columns are not allowed in a WHERE clause. 
                '  Additional SQL is required for these columns
                '  They are used in the insert and delete statements.

                SQLVariantColList = GetSQLVariantColumns(sOwner, S, TSQL.Server.Target)

                ' UseSource reads the rows to delete from the source server. Other non-DBG
                ' scenarios read them from the target through g_oTSQL2, which is created on first
                ' use. This keeps the open reader off g_oTSQL, which runs the DELETE statements
                ' below against the target.
                If g_oUserSettings.DataComparisonScenario <> clsUserSettings.DataComparisonScenarios.UseDBG Then
                    ' INSERT: Only matched rows from Target with rows in Source
                    ' UPDATE: Only rows between Source and Target where Target is newer
                    ' DELETE: Only those rows missing in Source, but that exist in Target

                    sSQL = g_oCompareDBs.GetMissingRowsSQL(oTableDef, False, False, True, False)

                    If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource Then
                        ReturnedDataOK = g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sErr, RS)
                    Else
                        If g_oTSQL2 Is Nothing Then g_oTSQL2 = New TSQL
                        ReturnedDataOK = g_oTSQL2.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, RS)
                    End If

                    If Not ReturnedDataOK Then Throw New Exception(sErr)
                Else
                    RS = GetDataViaDBG(False, oTableDef)
                End If

                RaiseEvent DataStatementExecuting(DataOperation.Deleting)

                ' The starting capacity allows about 256 characters per key column. The builder is
                ' cleared after each row and reused.
                SB = New StringBuilder(ColKeyList.Count * 128 * 2)
                Do While RS.Read
                    ' Columns returned may differ from source and target, only process those in the list
                    SB.Append("DELETE [" & sOwner & "].[" & S & "] WHERE ")
                    For X = 0 To RS.FieldCount - 1
                        sCurrentColumnName = RS.GetName(X)
                        ' Only key columns build the WHERE clause. List.Contains matches names
                        ' exactly, including case, against the names GetKeyColListFromSource
                        ' returned.
                        If ColKeyList.Contains(sCurrentColumnName) Then
                            ' Closing brackets in the name are doubled, so a column named a]b is
                            ' written as [a]]b].
                            SB.Append("[" & Replace(sCurrentColumnName, "]", "]]") & "]")
                            If RS.IsDBNull(X) Then
                                SB.Append(" IS NULL AND ")
                            Else
                                Select Case RS.GetDataTypeName(X)
                                    ' Text, date, GUID, XML and sql_variant values are written as
                                    ' quoted literals with single quotes doubled. Types whose name
                                    ' begins with "n" (nchar, nvarchar, ntext) get the N prefix,
                                    ' so "O'Neil" in an nvarchar column becomes =N'O''Neil' before
                                    ' ReplaceNonDisplayableChars runs.
                                    Case "nchar", "char", "nvarchar", "varchar", "sql_variant", "ntext", "text", _
                                    "uniqueidentifier", "date", "datetime", "smalldatetime", "timestamp", "xml", "datetime2", "time", "datetimeoffset"

                                        sTemp = RS(X).ToString

                                        sTemp = Replace(sTemp, "'", "''")
                                        sTemp = "=" & ReplaceNonDisplayableChars(If(RS.GetDataTypeName(X).StartsWith("n"), "N'", "'") & sTemp & "'") & " AND "

                                        SB.Append(sTemp)

                                    Case "bit"
                                        ' In Visual Basic, CInt(True) is -1, so Abs maps True to 1
                                        ' and False to 0, which are the literals T-SQL expects for
                                        ' bit.
                                        SB.Append("=" & System.Math.Abs(CInt(RS(X))) & " AND ")

                                    Case Else
                                        ' Binary values are written as hex. For a column listed in
                                        ' SQLVariantColList, the next five reader columns are read
                                        ' as base type, precision, scale, collation and maximum
                                        ' length, and the hex is cast back to that type.
                                        If IsArray(RS(X)) Then   ' varbinary, image ...
                                            sTemp = BinaryToHex(RS(X))
                                            ' There may also be other DBG engines, do NOT rely on this feature.
                                            If SQLVariantColList.Contains(sCurrentColumnName) Then
                                                Dim sUQColumns As String = CStr(IIf(IsDBNull(RS(X + 1)), String.Empty, RS(X + 1)))
                                                Dim sBCPPrecision As String = CStr(IIf(IsDBNull(RS(X + 2)), String.Empty, RS(X + 2)))
                                                Dim sBCPScale As String = CStr(IIf(IsDBNull(RS(X + 3)), String.Empty, RS(X + 3)))
                                                Dim sBCPCollation As String = CStr(IIf(IsDBNull(RS(X + 4)), String.Empty, RS(X + 4)))
                                                Dim iBCPMaxLength As Integer = CInt(IIf(IsDBNull(RS(X + 5)), String.Empty, RS(X + 5)))
                                                Dim sSQL_Variant_Casting As String = "CONVERT(" & sUQColumns.Trim
                                                Select Case sUQColumns.Trim
                                                    Case "decimal", "numeric"
                                                        sSQL_Variant_Casting += "(" & sBCPPrecision & "," & sBCPScale & ")"
                                                    Case "nvarchar", "nchar"
                                                        ' Maximum length is counted in bytes, and each nchar
                                                        ' or nvarchar character takes two bytes. A max
                                                        ' length of 20 gives the cast nvarchar(10).
                                                        sSQL_Variant_Casting += "(" & (iBCPMaxLength * 0.5).ToString & ")"
                                                    Case "varchar", "char", "varbinary", "binary"
                                                        sSQL_Variant_Casting += "(" & iBCPMaxLength.ToString & ")"
                                                End Select
                                                sSQL_Variant_Casting += ","
                                                ' With base type varchar and max length 5, the steps
                                                ' build "(CONVERT(varchar(5),<hex>)". Character
                                                ' types then append " COLLATE " and the collation
                                                ' value, and the closing parenthesis ends the
                                                ' expression.
                                                sTemp = "(" & sSQL_Variant_Casting & sTemp & ")"
                                                Select Case sUQColumns.Trim
                                                    Case "nvarchar", "nchar", "varchar", "char"
                                                        sTemp += " COLLATE " & sBCPCollation
                                                End Select
                                                sTemp += ")"
                                            End If
                                        Else
                                            sTemp = RS(X).ToString
                                            ' Culture-formatted numbers may use a comma as the
                                            ' decimal separator. T-SQL needs a dot, so 12,5
                                            ' becomes 12.5.
                                            If IsNumeric(RS(X)) Then
                                                If sTemp.Contains(",") Then
                                                    sTemp = sTemp.Replace(",", ".")
                                                End If
                                            End If
                                        End If
                                        SB.Append("=" & sTemp & " AND ")
                                End Select
                            End If
                        End If
                    Next

                    ' Removing the last four characters drops the trailing "AND ", and Trim
                    ' removes the remaining space. For example, "DELETE [dbo].[T] WHERE [Id]=5 AND
                    ' " becomes "DELETE [dbo].[T] WHERE [Id]=5".
                    sSQL = SB.ToString.Substring(0, SB.Length - 4).Trim
                    SB.Length = 0
                    Success = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr)
                    If Not Success Then
                        ' A failed row ends the operation at once. If rows were already recorded,
                        ' the open capture group is closed first, and already executed deletes are
                        ' not undone here.
                        If InTran Then CaptureSQL(String.Empty, String.Empty, True)
                        RS.Close()
                        Return False
                    End If
                    ' The header is recorded only before the first successful row. Later rows are
                    ' appended with the False flag, and the group is closed with True after the
                    ' loop.
                    If Not InTran Then
                        InTran = True
                        CaptureSQL("Deleting data from Table " & SchemaTableName, String.Empty, False)
                    End If
                    CaptureSQL(String.Empty, sSQL & vbNewLine, False)

                    g_oUserSettings.RowsDeleted += 1
                    ' A progress event is raised only when the running total of deleted rows is a
                    ' multiple of 9, not on every row.
                    If g_oUserSettings.RowsDeleted Mod 9 = 0 Then RaiseEvent DataStatementExecuting(DataOperation.Deleting)
                    If g_oUserSettings.StopProcessing Then Throw New Exception()
                Loop
                RS.Close()
                CaptureSQL(String.Empty, String.Empty, True)
            End If
            ' The post-SET SQL restores the options changed before the deletes. A failure here is
            ' reported as an error, even though the deletes have already run.
            If sPostSetOptionsSQL <> "" Then
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sPostSetOptionsSQL, sErr) Then
                    Throw New Exception(sErr)
                Else
                    CaptureSQL(String.Empty, sPostSetOptionsSQL, True)
                End If
            End If
            Return True
        Catch ex As Exception
            ' Every exception, including the one thrown for a stop request, becomes a False return
            ' with its message in sErr.
            sErr = ex.Message
            Return False
        Finally
            If RS IsNot Nothing AndAlso Not RS.IsClosed Then
                RS.Close()
            End If
            ' Restore the set options to the global values per server.
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Splits a literal at each "' + char(" joint and returns the pieces with their quotes and
    ''' "char(" put back. For example, "'ab' + char(13) + 'cd'" gives "'ab'" and "char(13) + 'cd'".
    ''' With a leading N, the first ") + '" in each later piece becomes ") + N'".
    ''' </summary>
    Private Function ShredString(ByVal sInput As String) As String()
        Dim sList As New List(Of String)
        Dim s As String()
        Dim sOut As String
        Dim i As Integer = 0

        s = Split(sInput, "' + char(")
        For Each sOut In s
            If sOut.Length > 0 Then
                ' i counts every piece, including empty pieces that are skipped, so the first and
                ' last tests match positions in the Split result. Split arrays here start at 0.
                If i <> LBound(s) Then
                    sOut = "char(" & sOut
                    ' Replace with start 1 and count 1 keeps the whole string and changes only the
                    ' first joint in the piece.
                    If sInput.StartsWith("N") Then sOut = Replace(sOut, ") + '", ") + N'", 1, 1)
                End If
                If i <> UBound(s) Then
                    sOut = sOut & "'"
                End If
                sList.Add(sOut)
            End If
            i += 1
        Next
        ShredString = sList.ToArray
    End Function

    ''' <summary>
    ''' Returns the names of all PRIMARY KEY and UNIQUE constraints on the table, or an empty list
    ''' if there are none. Single quotes in the names are doubled for the literals, and the method
    ''' throws if the query fails.
    ''' </summary>
    Private Function GetAllPKsUQsForTable(ByVal Schema As String, ByVal TableName As String, ByVal Server As TSQL.Server) As List(Of String)
        Dim sSQL As String = "select CONSTRAINT_NAME from INFORMATION_SCHEMA.TABLE_CONSTRAINTS where CONSTRAINT_TYPE in ('PRIMARY KEY','UNIQUE') and TABLE_SCHEMA='" & Replace(Schema, "'", "''") & "' and TABLE_NAME='" & Replace(TableName, "'", "''") & "'"
        Dim rData As SqlDataReader = Nothing
        Dim sErr As String = String.Empty
        Dim retVal As New List(Of String)
        Try
            If g_oTSQL.ExecuteWithRs(Server, sSQL, sErr, rData) Then
                While rData.Read
                    retVal.Add(CStr(rData(0)))
                End While
            Else
                Throw New Exception(sErr)
            End If
            Return retVal
        Finally
            ' The reader is closed in Finally, so the connection of the chosen server is freed
            ' even when the query fails.
            If rData IsNot Nothing Then
                If Not rData.IsClosed Then
                    rData.Close()
                End If
            End If
        End Try
    End Function

End Class
