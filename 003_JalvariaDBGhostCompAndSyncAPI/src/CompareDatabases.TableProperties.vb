' Reads table-level storage and option settings for the source or target database and returns them
' keyed by bracketed schema and name. GetTableProperties picks the SQL text by server version and
' edition, applies the table filter in one of three ways (a where clause for a single table, a
' join to the #a temp table, or an in-memory name set on Azure SQL Database), and maps each row
' into a TableProperties entry. Extended properties are added to those entries afterwards.
' GetTableColumnProperties reloads column metadata for a table through the source or target column
' metadata methods.
Option Explicit On

Imports System.Text

Imports Jalvaria.DBGhost.Features

Partial Friend Class CompareDatabases

#Region "Database level"


#End Region

    Private Function GetTableProperties(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType), ByVal server As TSQL.Server) As Dictionary(Of String, CompAndSync.TableProperties)
        Dim rsTableProps As SqlClient.SqlDataReader = Nothing
        Dim rsError As String = String.Empty
        Dim strSQL As String
        Dim ret As New StringBuilder

        Dim objSchema As String = ""
        Dim objName As String = ""

        Dim tp As New CompAndSync.TableProperties
        Dim oTableProps As New Dictionary(Of String, CompAndSync.TableProperties)

        Dim key As String

        ' Edition and version come from the server being read, so the same method serves both
        ' sides; every later branch on SQL text and on which columns to read relies on these two
        ' values matching each other.
        Dim ServerEditionLocal As TSQL.ServerEdition = CType(IIf(server = TSQL.Server.Source, ServerSourceEdition, ServerTargetEdition), TSQL.ServerEdition)
        Dim ServerVersionLocal As Integer = CInt(IIf(server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion))

        Dim bGotTempTable As Boolean

        Try
            Dim DBAllowedTables As Dictionary(Of String, Integer)
            ' The comparer follows the comparison case setting, so on a case-insensitive run a
            ' filter entry [dbo].[Orders] also admits a row for [DBO].[orders].
            If ComparisonIsCaseSensitive Then
                DBAllowedTables = New Dictionary(Of String, Integer)
            Else
                DBAllowedTables = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If

            ' With one filter entry the table is matched by object_id in the where clause, so
            ' neither the temp table nor the name set is needed. An empty filter also takes the
            ' else branch.
            If Filter.Count = 1 Then
                'Do Nothing
            Else
                'This table filter can not be mapped to actual temp table in load balancer
                If ServerEditionLocal = TSQL.ServerEdition.SQLAzure Then
                    ' Azure SQL Database cannot join to #a here, so the query returns every table
                    ' and rows are filtered client-side against this set. Dictionary.Add throws if
                    ' two filter entries give the same key under the chosen comparer.
                    For Each tfi As CreateObjectScripts.SchemaObjectNameType In Filter
                        DBAllowedTables.Add("[" & tfi.Schema & "].[" & tfi.ObjectName & "]", 1)
                    Next tfi
                Else
                    CreateTempTableForTableFilter(server, ServerVersionLocal, Filter)
                    ' Set only after the temp table call returns, so the Finally block drops #a
                    ' only when it was created.
                    bGotTempTable = True
                End If
            End If

            ret.Length = 0
            ' For the older catalog, indid 0 or 1 gives the heap or clustered index row that holds
            ' the table's filegroup, and hypothetical clustered indexes are excluded so each table
            ' yields one row. The indid 255 row supplies the text/image filegroup.
            If ServerVersionLocal <= 8 Then '2000 and before
                ''** don't process temporal DB
                strSQL = "select [schema]=user_name(objectproperty(t.id,'OwnerId')),t.name," & _
                "lob_data_space=sl.groupname,lock_on_bulk_load=objectproperty(t.id,'TableIsLockedOnBulkLoad'),uses_ansi_nulls=objectproperty(t.id,'IsAnsiNullsOn'),text_in_row_limit=objectproperty(t.id,'TableTextInRowLimit'),large_value_types_out_of_row=0,is_quoted_ident_on=objectproperty(t.id,'IsQuotedIdentOn')," & _
                "data_space=f.groupname,data_space_is_file_group=1,has_index_on_computed_column=case when ic.id is null then 0 else 1 end " & _
                "from sysobjects t " & _
                "left join (select distinct fg.groupname,sl.id from sysindexes sl join sysfilegroups fg on sl.groupid=fg.groupid and sl.indid=255)sl on sl.id=t.id " & _
                "join sysindexes s on s.id=t.id and s.indid in (0,1) and 0=case when s.indid=1 and indexproperty(s.id,s.[name],'IsHypothetical')=1 then 1 else 0 end " & _
                "join sysfilegroups f on f.groupid=s.groupid " & _
                "left join(select distinct si.id from sysindexes si join sysindexkeys ik on si.[id]=ik.[id] and ik.indid=si.indid join syscolumns sc on sc.[id]=ik.[id] and sc.colid=ik.colid where sc.iscomputed=1)ic on ic.id=t.id"

                ret.Append(strSQL)
                If Filter.Count = 1 Then
                    objSchema = Filter(0).Schema
                    objName = Filter(0).ObjectName
                    ' Single quotes are doubled so a name such as O'Brien stays inside the
                    ' object_id string literal; the brackets let object_id resolve names that need
                    ' quoting.
                    ret.Append(" where t.id=object_id('" & _
                        "[" & objSchema.Replace("'", "''") & "].[" & objName.Replace("'", "''") & "]')")
                Else
                    ret.Append(" join #a on #a.id=t.id")
                End If
            Else
                ' Azure rows return null data spaces, a fixed file group flag of 1 and an empty
                ' filestream file group, because the data_spaces joins are left out. Change
                ' tracking columns are never selected for this edition.
                If ServerEditionLocal = TSQL.ServerEdition.SQLAzure Then
                    strSQL = "select [schema]=schema_name(t.[schema_id]),t.[name],lob_data_space=null,t.lock_on_bulk_load,t.uses_ansi_nulls,t.text_in_row_limit,t.large_value_types_out_of_row,is_quoted_ident_on=objectproperty(t.[object_id],'IsQuotedIdentOn'),data_space=null,data_space_is_file_group=1,has_index_on_computed_column=case when ic.[object_id] is null and st.[object_id] is null then 0 else 1 end,uses_filestream=ISNULL(r.uses_filestream,0),filestream_file_group='',filestream_data_space_is_file_group=0" & _
                            IIf(ServerVersionLocal >= SQL2016_VN, ", temporal_type, object_name(history_table_id) as history_table_name, object_schema_name(history_table_id) as history_table_schema", String.Empty) & _
                            " from sys.tables t" & _
                            " join sys.indexes s on s.[object_id]=t.[object_id] and s.type in (0,1,5) and s.is_hypothetical = 0 " & _
                            " left join(" & _
                            " select distinct kc.[object_id]" & _
                            " from sys.indexes kc" & _
                            " join sys.index_columns ic on ic.[object_id]=kc.[object_id] and kc.index_id=ic.index_id" & _
                            " join sys.columns sc on sc.[object_id]=ic.[object_id] and sc.column_id=ic.column_id where sc.is_computed=1" & _
                            ")ic on ic.[object_id]=t.[object_id]" & _
                            " left join (" & _
                            " select distinct kc.[object_id] from sys.stats kc join sys.stats_columns ic on ic.[object_id]=kc.[object_id] and kc.stats_id=ic.stats_id" & _
                            " join sys.columns sc on sc.[object_id]=ic.[object_id] and sc.column_id=ic.column_id where sc.is_computed=1" & _
                            ")st on st.[object_id]=t.[object_id]" & _
                            " left join (" & _
                            " select [object_id],uses_filestream=convert(bit,count(*))" & _
                            " from sys.columns where is_filestream=1 group by [object_id]" & _
                            ")r on r.[object_id]=t.[object_id]"
                Else
                    ' Index types 0, 1 and 5 (heap, clustered, clustered columnstore) locate the
                    ' table's data space. The computed-column flag is set when a computed column
                    ' appears in any index or in any statistics object. Change tracking and
                    ' temporal columns are appended only when the version reaches the matching
                    ' threshold, and the reading loop applies the same tests.
                    strSQL = "select [schema]=schema_name(t.[schema_id]),t.[name],lob_data_space=dl.[name],t.lock_on_bulk_load,t.uses_ansi_nulls,t.text_in_row_limit,t.large_value_types_out_of_row,is_quoted_ident_on=objectproperty(t.[object_id],'IsQuotedIdentOn'),data_space=d.[name],data_space_is_file_group=case when d.type='FG' then 1 else 0 end,has_index_on_computed_column=case when ic.[object_id] is null and st.[object_id] is null then 0 else 1 end,uses_filestream=ISNULL(r.uses_filestream,0),filestream_file_group=d2.name,filestream_data_space_is_file_group=case when d2.[type]='FD' then 1 else 0 end" & _
                            IIf(ServerVersionLocal >= SQL2008_VN, ",change_tracking_enabled=case when cht.[object_id] is not null then convert(bit,1)else convert(bit,0) end,cht.is_track_columns_updated_on", String.Empty) & _
                            IIf(ServerVersionLocal >= SQL2016_VN, ", temporal_type, object_name(history_table_id) as history_table_name, object_schema_name(history_table_id) as history_table_schema", String.Empty) & _
                            " from sys.tables t left join sys.data_spaces dl on dl.data_space_id=t.lob_data_space_id and objectproperty(t.[object_id],'TableHasTextImage')=1" & _
                            " join sys.indexes s on s.[object_id]=t.[object_id] and s.type in (0,1,5) and s.is_hypothetical = 0 " & _
                            " join sys.data_spaces d on d.data_space_id=s.data_space_id" & _
                            " left join(select distinct kc.[object_id]from sys.indexes kc join sys.index_columns ic on ic.[object_id]=kc.[object_id] and kc.index_id=ic.index_id" & _
                            " join sys.columns sc on sc.[object_id]=ic.[object_id] and sc.column_id=ic.column_id where sc.is_computed=1)ic on ic.[object_id]=t.[object_id]" & _
                            " left join (select distinct kc.[object_id] from sys.stats kc join sys.stats_columns ic on ic.[object_id]=kc.[object_id] and kc.stats_id=ic.stats_id" & _
                            " join sys.columns sc on sc.[object_id]=ic.[object_id] and sc.column_id=ic.column_id where sc.is_computed=1)st on st.[object_id]=t.[object_id]" & _
                            " left join (select [object_id],uses_filestream=convert(bit,count(*)) from sys.columns where is_filestream=1 group by [object_id])r on r.[object_id]=t.[object_id]" & _
                            " left join sys.data_spaces d2 on d2.data_space_id=t.filestream_data_space_id" & _
                        IIf(ServerVersionLocal >= SQL2008_VN, " left join sys.change_tracking_tables cht on cht.[object_id]=t.[object_id]", String.Empty)
                End If
                ret.Append(strSQL)
                If Filter.Count = 1 Then
                    objSchema = Filter(0).Schema
                    objName = Filter(0).ObjectName
                    ret.Append(" where t.object_id=object_id('" & _
                        "[" & objSchema.Replace("'", "''") & "].[" & objName.Replace("'", "''") & "]')")
                ElseIf ServerEditionLocal <> TSQL.ServerEdition.SQLAzure Then
                    ' On Azure with several filter entries no join is added; the name set checked
                    ' in the reading loop does the filtering instead.
                    ret.Append(" join #a on #a.id=t.object_id")
                End If
            End If
            ' Rows are sorted by schema and then table name.
            ret.Append(" order by 1,2")
            strSQL = ret.ToString
            ' A failed execution is turned into an exception carrying the server's error text; the
            ' Finally block still closes the reader and drops #a.
            If mvarTSQL.ExecuteWithRs(server, strSQL, rsError, rsTableProps) = False Then
                Throw New Exception(rsError)
            End If

            Dim CheckDBAllowedTables As Boolean
            Dim ExportTableProps As Boolean
            While rsTableProps.Read
                CheckDBAllowedTables = True

                ' An empty set means no client-side filtering, so every returned row is kept; this
                ' is the case for all non-Azure runs and for Azure runs with one filter entry or
                ' an empty filter.
                If DBAllowedTables.Count <> 0 Then
                    CheckDBAllowedTables = DBAllowedTables.ContainsKey("[" & rsTableProps("schema") & "].[" & rsTableProps("name") & "]")
                End If

                If CheckDBAllowedTables Then
                    With tp
                        .schema = CStr(rsTableProps("schema"))
                        .name = CStr(rsTableProps("name"))
                        If IsDBNull(rsTableProps("lob_data_space")) Then
                            .lob_data_space = String.Empty
                        Else
                            .lob_data_space = CStr(rsTableProps("lob_data_space"))
                        End If
                        .lock_on_bulk_load = CBool(rsTableProps("lock_on_bulk_load"))
                        .uses_ansi_nulls = CBool(rsTableProps("uses_ansi_nulls"))
                        .text_in_row_limit = CLng(rsTableProps("text_in_row_limit"))
                        .large_value_types_out_of_row = CBool(rsTableProps("large_value_types_out_of_row"))
                        .is_quoted_ident_on = CBool(rsTableProps("is_quoted_ident_on"))
                        If IsDBNull(rsTableProps("data_space")) Then
                            .data_space = String.Empty
                        Else
                            .data_space = CStr(rsTableProps("data_space"))
                        End If
                        .data_space_is_file_group = CBool(rsTableProps("data_space_is_file_group"))
                        .has_index_or_stat_on_computed_column = CBool(rsTableProps("has_index_on_computed_column"))
                        .extended_properties = New List(Of String)
                        ' uses_filestream is not assigned for these older servers, because their
                        ' query has no filestream columns.
                        If ServerVersionLocal <= 8 Then '2000 and before
                            .filestream_file_group = String.Empty
                        Else
                            .uses_filestream = CBool(rsTableProps("uses_filestream"))
                            If IsDBNull(rsTableProps("filestream_file_group")) Then
                                .filestream_file_group = String.Empty
                            Else
                                .filestream_file_group = CStr(rsTableProps("filestream_file_group"))
                            End If
                            .filestream_data_space_is_file_group = CBool(rsTableProps("filestream_data_space_is_file_group"))
                        End If

                        ' The guard mirrors the SQL: change tracking columns exist only when the
                        ' version test passed and the edition is not Azure, so reading them in any
                        ' other case would fail on a missing column.
                        If ServerVersionLocal >= SQL2008_VN And ServerEditionLocal <> TSQL.ServerEdition.SQLAzure Then
                            .change_tracking_enabled = CBool(rsTableProps("change_tracking_enabled"))
                            If IsDBNull(rsTableProps("is_track_columns_updated_on")) Then
                                .is_track_columns_updated_on = False
                            Else
                                .is_track_columns_updated_on = CBool(rsTableProps("is_track_columns_updated_on"))
                            End If
                        Else
                            .change_tracking_enabled = False 'CT feature is above SQL 2005 version so always set to false for SQL 2005 and below servers
                            .is_track_columns_updated_on = False
                        End If

                        ' Reading temporal_type and the history table columns depends on the same
                        ' version test that added them to the select list on both editions. A null
                        ' history name or schema becomes an empty string.
                        If ServerVersionLocal >= SQL2016_VN Then
                            .temporal_type = CType(rsTableProps("temporal_type"), CompAndSync.TemporalType)
                            If IsDBNull(rsTableProps("history_table_name")) Then
                                .history_table_name = String.Empty
                            Else
                                .history_table_name = CStr(rsTableProps("history_table_name"))
                            End If
                            If IsDBNull(rsTableProps("history_table_schema")) Then
                                .history_table_schema = String.Empty
                            Else
                                .history_table_schema = CStr(rsTableProps("history_table_schema"))
                            End If
                        Else
                            .temporal_type = CompAndSync.TemporalType.NotTemporal
                            .history_table_name = String.Empty
                            .history_table_schema = String.Empty
                        End If

                        ' Keys are lowercased when the database is not case-sensitive, so
                        ' [dbo].[Orders] is stored as [dbo].[orders]. Extended property keys get
                        ' the same treatment below so the lookups match.
                        key = CStr(IIf(mvarDBIsCaseSensitive, "[" & .schema & "].[" & .name & "]", ("[" & .schema & "].[" & .name & "]").ToLowerInvariant))

                        ' Add throws if two rows produce the same key, which can happen after
                        ' lowercasing when two table names differ only by case.
                        oTableProps.Add(key, tp)
                        ' Records that at least one table was kept, so the extended property query
                        ' below runs only when there is something to attach to.
                        ExportTableProps = True
                    End With
                End If

            End While
            ' The reader is closed before the extended properties are loaded, so those queries run
            ' without this result set still open.
            rsTableProps.Close()

            If ServerEditionLocal <> TSQL.ServerEdition.SQLAzure Then 'Azure SQL DB --> do not include extended properties
                If ExportTableProps = True And g_oUserSettings.ExcludeExtendedProperties = False Then
                    ' The call receives the single table's schema and name when the filter had one
                    ' entry; otherwise objSchema and objName still hold their initial values.
                    For Each kvp As KeyValuePair(Of String, List(Of String)) In GetExtendedProperties(DatabaseObjectTypes.db_Table, objSchema, objName)
                        key = CStr(IIf(mvarDBIsCaseSensitive, kvp.Key, kvp.Key.ToLowerInvariant))
                        For Each ep As String In kvp.Value
                            ' Properties whose table was filtered out or not returned have no
                            ' entry and are skipped.
                            If oTableProps.ContainsKey(key) Then
                                oTableProps(key).extended_properties.Add(ep)
                            End If
                        Next
                    Next
                End If
            End If

        Finally
            ' On the normal path the reader is already closed; this covers exceptions thrown while
            ' the rows were being read or mapped.
            If rsTableProps IsNot Nothing AndAlso rsTableProps.IsClosed = False Then
                rsTableProps.Close()
            End If

            If bGotTempTable Then
                ' #a belongs to the connection used for this server, so it is dropped there; the
                ' drop's result is not checked.
                mvarTSQL.ExecuteNoRs(server, "if object_id('tempdb..#a')is not null drop table #a", rsError)
            End If
        End Try

        Return oTableProps
    End Function

    ''' <summary>
    ''' Get column properties for the specific table.
    ''' </summary>
    ''' <param name="ExcludeColumns">This boolean indicates whether the ColumnNames array contains a list of column names that should be returned (ExcludeColumns=false) or should not be returned (ExcludeColumns=true)</param>
    Friend Sub GetTableColumnProperties(ByVal TableSchema As String, ByVal TableName As String, ByVal ExecOnServer As TSQL.Server, ByRef colCurrentColumns As Collection, ByVal ExcludeColumns As Boolean)

        ' Names of the columns already in the collection become the include or exclude list passed
        ' to the metadata query.
        Dim ColumnsList As New List(Of String)

        Dim tmp As CompAndSync.ColumnProperties

        ' Each item is cast to ColumnProperties, so a collection holding any other type throws
        ' here.
        For Each col As CompAndSync.ColumnProperties In colCurrentColumns
            tmp = col
            ColumnsList.Add(tmp.name)
        Next

        Dim Result As Dictionary(Of String, CompAndSync.ColumnProperties)
        ' The Source or Target metadata method is chosen by ExecOnServer.
        If ExecOnServer = TSQL.Server.Source Then
            Result = Me.GetSourceColumnMetaData(TableSchema, TableName, ColumnsList.ToArray, ExcludeColumns)
        Else
            Result = Me.GetTargetColumnMetaData(TableSchema, TableName, ColumnsList.ToArray, ExcludeColumns)
        End If

        'Replace current collection
        If ExcludeColumns = False Then
            ' In include mode the caller's collection is replaced, so it ends up with only the
            ' fresh metadata for the listed columns. Because the parameter is ByRef, the caller's
            ' variable points to the new collection.
            colCurrentColumns = New Collection
        End If
        ' In exclude mode the existing items stay and the other columns are appended. Items are
        ' keyed by column name, so Collection.Add throws if a returned name is already a key.
        For Each tcp As CompAndSync.ColumnProperties In Result.Values
            tmp = tcp
            colCurrentColumns.Add(CType(tmp, CompAndSync.ColumnProperties), tmp.name)
        Next

    End Sub

End Class
