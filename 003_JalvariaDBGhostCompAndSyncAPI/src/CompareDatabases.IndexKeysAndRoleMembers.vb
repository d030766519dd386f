' Reads index, primary-key and unique-constraint and user-created statistics metadata from the
' source or target database, and compares database role membership between the two databases. The
' index reader picks one of three catalog queries by server version and edition. It narrows the
' query by an optional object filter, either through a temp table joined on the server or through
' a set of names checked in client code on Azure. It then folds the one-row-per-column results
' into one IndexProperties entry per index. The role check reads role/member pairs from one side
' into a list and reports the other side's pairs that the list lacks. Both methods run SQL through
' mvarTSQL and lowercase their keys when mvarDBIsCaseSensitive is False.
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.TSQL

Partial Friend Class CompareDatabases

#Region " Constants "

#End Region

#Region " Private members "

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Prepares a name for the form object_id('[schema].[name]'): the name sits inside a bracketed
    ''' identifier that is itself inside a string literal. Both escapes are needed, so a name such
    ''' as a]b'c becomes a]]b''c.
    ''' </summary>
    Private Shared Function EscapeSqlName(ByVal Value As String) As String
        Return Value.Replace("]", "]]").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can be placed between quotes in a T-SQL string literal, for
    ''' example O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal Value As String) As String
        Return Value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Get indexes and statistics
    ''' </summary>
    Private Function GetIndexKeyMetaDataWorker(ByVal Server As Server, ByVal Schema As String, ByVal TableViewName As String, ByVal IndexName As String, _
ByVal IsTable As Boolean, ByVal IsConstraint As Boolean, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, Dictionary(Of String, CompAndSync.IndexProperties))

        ' Builds one query, runs it, and returns a dictionary keyed by "[schema].[table]" whose
        ' values map index or statistics names to their properties. Schema and TableViewName
        ' restrict the query to one object only when both are non-empty, and IndexName is applied
        ' only inside that case. IsConstraint selects primary keys and unique constraints instead
        ' of ordinary indexes and statistics. IsTable chooses user tables ('U') or views ('V').
        Dim bCleanUpTempTab As Boolean
        Dim sError As String
        Dim rs As SqlClient.SqlDataReader
        Dim nVN As Integer
        Dim ServerEdit As ServerEdition

        rs = Nothing
        sError = String.Empty

        Try
            ' The version and edition of whichever server is being read decide which query text is
            ' built below.
            nVN = IIf(Server = Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)
            ServerEdit = IIf(Server = Server.Source, mvarTSQL.SourceServerEdition, mvarTSQL.TargetServerEdition)

            Dim colIndID As New Generic.Dictionary(Of String, Dictionary(Of String, CompAndSync.IndexProperties))
            Dim oo As New CompAndSync.IndexProperties
            Dim sFullQualTable As String
            Dim sIndex As String
            Dim bAddItem As Boolean
            Dim sIDX As New System.Text.StringBuilder
            Dim dicTableList As New Generic.Dictionary(Of String, Integer)

            ' A non-zero Filter count means only the listed objects are wanted. With an empty
            ' filter, nothing is restricted and every returned row is kept.
            If Filter.Count Then
                ' On Azure the filter stays in memory and is applied while reading rows, so none
                ' of the Azure query text joins #a.
                If ServerEdit = ServerEdition.SQLAzure Then
                    For Each robj As CreateObjectScripts.SchemaObjectNameType In Filter
                        Dim fullObjName As String

                        ' The key must be built the same way as sFullQualTable in the read loop,
                        ' including lowercasing, or no rows would match. Dictionary.Add throws if
                        ' two filter entries give the same key.
                        If mvarDBIsCaseSensitive Then
                            fullObjName = "[" & robj.Schema & "].[" & robj.ObjectName & "]"
                        Else
                            fullObjName = ("[" & robj.Schema & "].[" & robj.ObjectName & "]").ToLowerInvariant
                        End If

                        dicTableList.Add(fullObjName, 1)
                    Next

                Else
                    'Create temp table to hold our object list
                    bCleanUpTempTab = True
                    ' Creates the #a table that the non-Azure queries join on #a.id. Setting
                    ' bCleanUpTempTab first makes the Finally block drop #a even if this call or a
                    ' later step fails.
                    CreateTempTableForTableFilter(Server, nVN, Filter)
                End If
            End If

            sIDX.Length = 0
            With sIDX
                ' The column order of every branch must stay the same, because the ORDER BY
                ' clauses below use column positions. In the 2005+ branches, 1 is schema, 2 is
                ' table, 3 is name, 5 is is_clustered, 9 is col_name, 10 is key_ordinal and 15 is
                ' partition_ordinal.
                If nVN >= SQL2005_VN Then

                    If ServerEdit = ServerEdition.SQLAzure Then

                        ' The Azure query returns fixed empty values for data space and the XML
                        ' index fields, so those properties are always blank on Azure.
                        .Append("select [schema]=schema_name(so.[schema_id]),table_view_name=so.name,si.[name]")
                        .Append(",index_type=si.[type], is_clustered=case when si.[type] = 1 then 1 else 0 end")
                        .Append(",si.is_unique,is_statistics=0,si.fill_factor,[col_name]=sc.name,ic.key_ordinal,ic.is_descending_key")
                        .Append(",data_space_name='',si.is_primary_key,no_recompute=isnull(ss.no_recompute,0),ic.partition_ordinal,ic.is_included_column")
                        .Append(",is_xml=case when si.[type]=3 then 1 else 0 end,si.ignore_dup_key,si.is_padded,si.is_disabled,si.allow_row_locks,si.allow_page_locks")
                        .Append(",xml_secondary_type='',xml_primary_index='',filter_definition=isnull(si.filter_definition,''), compression_delay=isnull(compression_delay,'')")
                        .Append(",data_compression_desc=isnull(data_compression_desc,'NONE')")
                        .Append(" from sys.indexes si join sys.objects so on so.[object_id]=si.[object_id]")
                        .Append(" join sys.index_columns ic on ic.[object_id] = si.[object_id] and ic.index_id = si.index_id")
                        .Append(" join sys.columns sc on sc.[object_id]=ic.[object_id] and sc.column_id=ic.column_id")
                        ' The join takes no_recompute only from the statistics object behind an
                        ' index (user_created=0); isnull makes the value 0 when there is none.
                        .Append(" left join sys.stats ss on ss.stats_id = si.index_id and ss.[object_id] = si.[object_id] and ss.user_created=0")
                        ' Only partition 1 is joined, so each index column gives one row and
                        ' carries that partition's compression setting.
                        .Append(" left join sys.partitions p on p.object_id = si.object_id and p.index_id = si.index_id and p.partition_number = 1")
                        .Append(" where si.is_hypothetical=0 and si.[type]!=0 and so.is_ms_shipped=0")
                        If IsConstraint Then
                            .Append(" and (si.is_primary_key=1 or si.is_unique_constraint=1)")
                        Else
                            .Append(" and si.is_primary_key=0 and si.is_unique_constraint=0")
                        End If
                        If Schema.Length <> 0 And TableViewName.Length <> 0 Then
                            sIDX.Append(" and si.[object_id]=object_id('[" & EscapeSqlName(Schema) & "].[" & EscapeSqlName(TableViewName) & "]')")
                            If IndexName.Length Then
                                sIDX.Append(" and si.[name]='" & EscapeSqlLiteral(IndexName) & "'")
                            End If
                        End If
                        If IsTable Then
                            .Append(" and so.[type]='U'")
                        Else
                            .Append(" and so.[type]='V'")
                        End If
                        ' The second half of the UNION ALL lists user-created statistics, one row
                        ' per column. Statistics never belong to constraints, so this half is
                        ' added only for ordinary indexes.
                        If IsConstraint Then
                            ' leave constraints out
                        Else
                            .Append(" union all")
                            ' The positional values line up with the first half, for example
                            ' is_statistics=1 in column 7 and stats_column_id standing in for
                            ' key_ordinal in column 10.
                            .Append(" select schema_name(st.schema_id),st.[name],ss.[name],0,0,0,1,0,col_name(ic.[object_id],ic.column_id),ic.stats_column_id,0,'',0,ss.no_recompute,0,0,0,0,0,0,0,0,XMLSecondaryType='',XMLPrimaryIndex='',filter_definition=isnull(ss.filter_definition,''), compression_delay=''")
                            .Append(", data_compression_desc='NONE'")
                            .Append(" from sys.stats ss join sys.objects st on st.[object_id] = ss.[object_id]")
                            .Append(" join sys.stats_columns ic on ic.[object_id]=ss.[object_id] and ic.stats_id=ss.stats_id")
                            .Append(" where ss.auto_created=0 and ss.user_created=1 and st.is_ms_shipped=0")
                            If Schema.Length <> 0 And TableViewName.Length <> 0 Then
                                sIDX.Append(" and st.[object_id]=object_id('[" & EscapeSqlName(Schema) & "].[" & EscapeSqlName(TableViewName) & "]')")
                                If IndexName.Length Then
                                    sIDX.Append(" and ss.[name]='" & EscapeSqlLiteral(IndexName) & "'")
                                End If
                            End If
                            If IsTable Then
                                .Append(" and st.[type]='U'")
                            Else
                                .Append(" and st.[type]='V'")
                            End If
                        End If
                        ' Sorts by schema, table, clustered first, then name, key ordinal,
                        ' partition ordinal and column name. This keeps all rows of one index next
                        ' to each other and in key order, which the read loop depends on.
                        .Append(" order by 1,2,5 desc,3,10,15,9")

                    Else

                        ' Drops any leftover #tbl1 to #tbl5 in a separate batch before the SELECT
                        ' ... INTO statements, which would fail if the tables already existed.
                        .Append("if object_id('tempdb..#tbl1')is not null drop table #tbl1")
                        .Append(" if object_id('tempdb..#tbl2')is not null drop table #tbl2")
                        .Append(" if object_id('tempdb..#tbl3')is not null drop table #tbl3")
                        .Append(" if object_id('tempdb..#tbl4')is not null drop table #tbl4")
                        .Append(" if object_id('tempdb..#tbl5')is not null drop table #tbl5")
                        If mvarTSQL.ExecuteNoRs(Server, .ToString, sError) = False Then
                            Throw New Exception(sError)
                        End If

                        ' Resets the builder so the drop statements already executed are not sent
                        ' again.
                        .Length = 0
                        ' Narrows the catalog step by step into #tbl1 to #tbl5. Each step adds one
                        ' join, and each table gets a clustered index on the key the next join
                        ' uses.
                        .Append("select si.* into #tbl1 from sys.indexes si ")
                        If Filter.Count Then
                            ' Appends through sIDX, which is the same builder as the With target,
                            ' so the join lands between FROM and WHERE.
                            sIDX.Append(" join #a on #a.id=si.object_id")
                        End If
                        .Append(" where si.is_hypothetical=0 and si.[type]!=0")
                        If IsConstraint Then
                            .Append(" and (si.is_primary_key=1 or si.is_unique_constraint=1)")
                        Else
                            .Append(" and si.is_primary_key=0 and si.is_unique_constraint=0")
                        End If
                        If Schema.Length <> 0 And TableViewName.Length <> 0 Then
                            sIDX.Append(" and si.[object_id]=object_id('[" & EscapeSqlName(Schema) & "].[" & EscapeSqlName(TableViewName) & "]')")
                            If IndexName.Length Then
                                sIDX.Append(" and si.[name]='" & EscapeSqlLiteral(IndexName) & "'")
                            End If
                        End If
                        ' Excludes indexes named MSmerge_index_ followed by a numeric suffix. For
                        ' example, MSmerge_index_123 is dropped, while MSmerge_index_abc is kept
                        ' because isnumeric returns 0 for it.
                        .Append(" and 0=case when left(si.[name],len('MSmerge_index_'))='MSmerge_index_' then isnumeric(substring(si.[name],len('MSmerge_index_')+1,len(si.[name]))) else 0 end")

                        .Append(" create clustered index idx on #tbl1([object_id]) with fillfactor=100")
                        .Append(" select si.*,[schema]=schema_name(so.[schema_id]),table_view_name=so.name into #tbl2 from #tbl1 si join sys.objects so on so.[object_id]=si.[object_id]where so.[type]=")
                        If IsTable Then
                            .Append("'U'")
                        Else
                            .Append("'V'")
                        End If
                        .Append(" create clustered index idx on #tbl2([object_id],index_id) with fillfactor=100")
                        .Append(" select i.*,ic.key_ordinal,ic.is_descending_key,ic.partition_ordinal,ic.is_included_column,ic.column_id into #tbl3 from #tbl2 i join sys.index_columns ic on ic.[object_id] = i.[object_id] and ic.index_id = i.index_id ")
                        .Append(" create clustered index idx on #tbl3([object_id],column_id) with fillfactor=100")
                        .Append(" select i.*,[col_name]=sc.name into #tbl4 from #tbl3 i join sys.columns sc on sc.[object_id]=i.[object_id] and sc.column_id=i.column_id")
                        .Append(" create clustered index idx on #tbl4(data_space_id) with fillfactor=100")
                        .Append(" select i.*,data_space_name=ds.[name] into #tbl5 from #tbl4 i join sys.data_spaces ds on ds.data_space_id = i.data_space_id")
                        .Append(" create clustered index idx on #tbl5([object_id],index_id) with fillfactor=100")
                        .Append(" select si.[schema],si.table_view_name,si.[name],index_type=si.[type],is_clustered=case when si.[type] = 1 then 1 else 0 end,si.is_unique,is_statistics=0")
                        .Append(",si.fill_factor,[col_name],si.key_ordinal,si.is_descending_key,si.data_space_name,si.is_primary_key,no_recompute=isnull(ss.no_recompute,0)")
                        .Append(",si.partition_ordinal,si.is_included_column,is_xml=case when si.[type]=3 then 1 else 0 end,si.ignore_dup_key,si.is_padded,si.is_disabled")
                        .Append(",si.allow_row_locks,si.allow_page_locks")
                        ' Constraints skip the XML joins, so they get fixed empty values. Ordinary
                        ' indexes take the secondary XML type and the name of the primary XML
                        ' index they use.
                        If IsConstraint Then
                            .Append(",xml_secondary_type='',xml_primary_index=''")
                        Else
                            .Append(",xml_secondary_type=isnull(xi.secondary_type,''),xml_primary_index=isnull(pxi.[name],'')")
                        End If
                        ' filter_definition is added only from SQL2008_VN, and compression_delay
                        ' only from SQL2016_VN. Older servers get empty strings so the result has
                        ' the same columns.
                        If nVN >= SQL2008_VN Then
                            .Append(",filter_definition=isnull(si.filter_definition,'')")
                        Else
                            .Append(",filter_definition=''")
                        End If
                        If nVN >= SQL2016_VN Then
                            .Append(",compression_delay=isnull(compression_delay,'')")
                        Else
                            .Append(",compression_delay=''")
                        End If
                        .Append(",data_compression_desc=isnull(data_compression_desc,'NONE')")
                        .Append(" from #tbl5 si left join sys.stats ss on ss.stats_id = si.index_id and ss.[object_id] = si.[object_id] and ss.user_created=0")
                        .Append(" left join sys.partitions p on p.object_id = si.object_id and p.index_id = si.index_id and p.partition_number = 1")
                        If IsConstraint Then
                            ' leave constraints out
                        Else
                            ' xi matches the index itself; pxi follows xi.using_xml_index_id to
                            ' the primary XML index. Both joins are left joins, so non-XML indexes
                            ' still return rows.
                            .Append(" left join sys.xml_indexes xi on xi.[object_id] = si.[object_id] and xi.index_id = si.index_id")
                            .Append(" left join sys.xml_indexes pxi on pxi.[object_id] = xi.[object_id] and xi.using_xml_index_id = pxi.index_id")
                            .Append(" union all")
                            .Append(" select schema_name(st.schema_id),st.[name],ss.[name],0,0,0,1,0,col_name(ic.[object_id],ic.column_id),ic.stats_column_id,0,'',0,ss.no_recompute,0,0,0,0,0,0,0,0,XMLSecondaryType='',XMLPrimaryIndex=''")
                            If nVN >= SQL2008_VN Then
                                .Append(",filter_definition=isnull(ss.filter_definition,'')")
                            Else
                                .Append(",filter_definition=''")
                            End If
                            .Append(",compression_delay=''") 'don't have compression delay for stats
                            .Append(",data_compression_desc='NONE'")
                            .Append(" from sys.stats ss join sys.objects st on st.[object_id] = ss.[object_id] join sys.stats_columns ic on ic.[object_id]=ss.[object_id] and ic.stats_id=ss.stats_id")
                            ' The statistics half needs its own join to #a, because the filter on
                            ' the first half does not apply across UNION ALL.
                            If Filter.Count Then
                                sIDX.Append(" join #a on #a.id=st.object_id")
                            End If
                            .Append(" where ss.auto_created=0 and ss.user_created=1 and st.[type]=")
                            If IsTable Then
                                .Append("'U'")
                            Else
                                .Append("'V'")
                            End If
                            If Schema.Length <> 0 And TableViewName.Length <> 0 Then
                                sIDX.Append(" and st.[object_id]=object_id('[" & EscapeSqlName(Schema) & "].[" & EscapeSqlName(TableViewName) & "]')")
                                If IndexName.Length Then
                                    sIDX.Append(" and ss.[name]='" & EscapeSqlLiteral(IndexName) & "'")
                                End If
                            End If
                        End If
                        ' This is the same ordering as the Azure query, with the same positions.
                        .Append(" order by 1,2,5 desc,3,10,15,9")

                        ' These drops are part of the same batch as the SELECT, so the temp tables
                        ' are removed after the result is produced.
                        .Append(" if object_id('tempdb..#tbl1')is not null drop table #tbl1")
                        .Append(" if object_id('tempdb..#tbl2')is not null drop table #tbl2")
                        .Append(" if object_id('tempdb..#tbl3')is not null drop table #tbl3")
                        .Append(" if object_id('tempdb..#tbl4')is not null drop table #tbl4")
                        .Append(" if object_id('tempdb..#tbl5')is not null drop table #tbl5")

                    End If

                Else ' sql2000
                    ' On servers older than SQL2005_VN, this query reads the legacy sysindexes
                    ' tables and fills every column that has no equivalent there with a constant,
                    ' so the read loop can use one set of column names.
                    .Append("select [schema]=user_name(objectproperty(si.id,'OwnerId'))")
                    .Append(",table_view_name = object_name(si.id)")
                    .Append(",si.[name]")
                    ' index_type holds the IsClustered flag (1 or 0) here, which is why this
                    ' branch sorts by column 4 instead of 5.
                    .Append(",index_type=indexproperty(si.id,si.[name],'IsClustered')")
                    .Append(",is_unique=indexproperty(si.id,si.[name],'IsUnique')")
                    .Append(",is_statistics=indexproperty(si.id,si.[name],'IsStatistics')")
                    .Append(",fill_factor=si.OrigFillFactor")
                    .Append(",col_name=sc.[name]")
                    .Append(",key_ordinal=keyno")
                    .Append(",is_descending_key=isnull(indexkey_property(si.id,sik.indid,keyno,'IsDescending'),0)")
                    .Append(",data_space_name=sf.groupname")
                    ' Whether an index is a primary key is found by looking up an object with the
                    ' index's name in the owner's schema. isnull turns a missing object into 0.
                    .Append(",is_primary_key=isnull(objectproperty(object_id('[' + user_name(objectproperty(si.id,'OwnerId')) + ']" & _
  ".[' + si.[name] + ']'),'IsPrimaryKey'),0)")
                    .Append(",no_recompute=si.status & 16777216")
                    .Append(",partition_ordinal=0") ' cater for sql2000
                    .Append(",is_included_column=0") ' cater for sql2000
                    .Append(",is_xml=0") ' cater for sql2000
                    .Append(",ignore_dup_key=0")
                    .Append(",is_padded=0")
                    .Append(",is_disabled=0")
                    .Append(",allow_row_locks=0")
                    .Append(",allow_page_locks=0")
                    .Append(",xml_secondary_type=''") ' cater for sql2000
                    .Append(",xml_primary_index=''") ' cater for sql2000
                    .Append(",filter_definition=''") 'cater for sql2000
                    .Append(",compression_delay=''")
                    .Append(",data_compression_desc='NONE'")
                    .Append(" from sysindexes si join sysindexkeys sik on sik.id=si.id and sik.indid=si.indid join syscolumns sc" &
           " on sc.id=si.id and sc.colid=sik.colid")
                    ' As in the other branches, the #a join must go before the next join and the
                    ' WHERE clause.
                    If Filter.Count Then
                        sIDX.Append(" join #a on #a.id=si.id")
                    End If
                    .Append(" join sysfilegroups sf on sf.groupid=si.groupid where")
                    If IsTable Then
                        .Append(" objectproperty(si.id,'IsUserTable')=1")
                    Else
                        .Append(" objectproperty(si.id,'IsView')=1")
                    End If
                    ' dtproperties is kept even though it is a shipped object. Auto-created and
                    ' hypothetical statistics are excluded.
                    .Append(" and (objectproperty(si.id,'IsMSShipped')=0 or si.id=object_id('[dbo].[dtproperties]')) and" &
       " indexproperty(si.id,si.[name],'IsAutoStatistics')=0 and indexproperty(si.id,si.[name],'IsHypothetica" &
       "l')=0")
                    ' indid 0 (heap) and 255 have no index keys to compare, so they are excluded.
                    .Append(" and si.indid not in (0,255)")
                    If IsConstraint Then
                        .Append(" and (objectproperty(object_id('[' + user_name(objectproperty(si.id,'OwnerId')) + ']" &
      ".[' + si.[name] + ']'),'IsPrimaryKey')=1")
                        .Append(" or objectproperty(object_id('[' + user_name(objectproperty(si.id,'OwnerId')) + ']" &
      ".[' + si.[name] + ']'),'IsUniqueCnst')=1)")
                    Else
                        .Append(" and isnull(objectproperty(object_id('[' + user_name(objectproperty(si.id,'OwnerId')" &
      ") + '].[' + si.[name] + ']'),'IsPrimaryKey'),0)=0")
                        .Append(" and isnull(objectproperty(object_id('[' + user_name(objectproperty(si.id,'OwnerId')" &
      ") + '].[' + si.[name] + ']'),'IsUniqueCnst'),0)=0")
                    End If
                    If Schema.Length <> 0 And TableViewName.Length <> 0 Then
                        sIDX.Append(" and si.id=object_id('[" & EscapeSqlName(Schema) & "].[" & EscapeSqlName(TableViewName) & "]')")
                        If IndexName.Length Then
                            sIDX.Append(" and si.[name]='" & EscapeSqlLiteral(IndexName) & "'")
                        End If
                    End If
                    ' Sorts by schema, table, clustered first, name, then key ordinal (column 9 in
                    ' this branch).
                    .Append(" order by 1,2,4 desc,3,9")
                End If
            End With

            ' The loop below turns many rows per index into one entry. Index names are lowercased
            ' like table names when the database is case-insensitive.
            If mvarTSQL.ExecuteWithRs(Server, sIDX.ToString, sError, rs) = False Then
                Throw New Exception(sError)
            Else
                Do While rs.Read
                    If mvarDBIsCaseSensitive Then
                        sFullQualTable = "[" & rs("schema") & "].[" & rs("table_view_name") & "]"
                        sIndex = rs("name")
                    Else
                        sFullQualTable = ("[" & rs("schema") & "].[" & rs("table_view_name") & "]").ToLowerInvariant
                        sIndex = rs("name").ToLowerInvariant
                    End If
                    bAddItem = True
                    ' dicTableList holds entries only in the Azure filter case. Otherwise, every
                    ' row is kept because the server has already filtered.
                    If dicTableList.Count Then
                        bAddItem = dicTableList.ContainsKey(sFullQualTable)
                    End If
                    If bAddItem Then
                        ' oo is created once, before the loop, and reused for every row. The
                        ' scalar fields are overwritten on each row, so they take the values of
                        ' that index's last row.
                        With oo
                            .allow_page_locks = rs("allow_page_locks")
                            .allow_row_locks = rs("allow_row_locks")
                            .data_space_name = rs("data_space_name")
                            .fill_factor = rs("fill_factor")
                            .ignore_dup_key = rs("ignore_dup_key")
                            .index_type = rs("index_type")
                            .is_disabled = rs("is_disabled")
                            .is_padded = rs("is_padded")
                            .is_primary_key = rs("is_primary_key")
                            .is_statistics = rs("is_statistics")
                            .is_unique = rs("is_unique")
                            .is_xml = rs("is_xml")
                            .name = rs("name")
                            .no_recompute = rs("no_recompute")
                            .schema = rs("schema")
                            .table_view_name = rs("table_view_name")
                            .xml_primary_index = rs("xml_primary_index")
                            .xml_secondary_type = rs("xml_secondary_type")
                            .filter_definition = rs("filter_definition")
                            .compression_delay = rs("compression_delay")
                            .data_compression_desc = rs("data_compression_desc")

                            ' A second or later column of an index already stored keeps adding to
                            ' the builders oo already holds instead of starting new ones. This
                            ' only joins the right columns because the ORDER BY returns each
                            ' index's rows consecutively.
                            If colIndID.ContainsKey(sFullQualTable) Then
                                If colIndID(sFullQualTable).ContainsKey(sIndex) Then
                                    bAddItem = False
                                End If
                            End If

                            If bAddItem Then
                                .columns = New System.Text.StringBuilder
                                .partitioning_columns = New System.Text.StringBuilder
                                .included_columns = New System.Text.StringBuilder
                                .included_columns_list = New List(Of String)
                                .column_list = New List(Of String)
                                .extended_properties = New List(Of String)
                            End If

                            ' Each row's column goes to one list: included columns go to the
                            ' included list, and key columns (or any column of an XML index) go to
                            ' the key list. A column with key_ordinal 0 that is not included, such
                            ' as a partitioning column outside the key, is added to neither.
                            If rs("is_included_column") Then ' cater for sql2000
                                If .included_columns.Length Then
                                    .included_columns.Append(",")
                                End If
                                .included_columns.Append("[" & rs("col_name") & "]")

                                .included_columns_list.Add(rs("col_name"))
                            ElseIf (rs("key_ordinal") <> 0 Or .is_xml) Then
                                If .columns.Length Then
                                    .columns.Append(",")
                                End If
                                .columns.Append("[" & rs("col_name") & "]")
                                ' Statistics columns have no sort direction, so ASC or DESC is
                                ' added only to index key columns. For example, a two-column index
                                ' gives "[a] ASC,[b] DESC".
                                If .is_statistics = False Then
                                    If rs("is_descending_key") Then
                                        .columns.Append(" DESC")
                                    Else
                                        .columns.Append(" ASC")
                                    End If
                                End If

                                .column_list.Add(rs("col_name"))
                            End If

                            ' Partitioning columns are gathered separately and can also appear in
                            ' the key list. Example: key (a), partitioned on b, gives columns "[a]
                            ' ASC" and partitioning_columns "[b]".
                            If rs("partition_ordinal") <> 0 Then
                                If .partitioning_columns.Length Then
                                    .partitioning_columns.Append(",")
                                End If
                                .partitioning_columns.Append("[" & rs("col_name") & "]")
                            End If

                            ' The first row of an index stores oo under its table, creating the
                            ' inner dictionary if needed. Later rows write oo back under the same
                            ' key, so the entry reflects the fields set from the latest row.
                            If bAddItem Then
                                If colIndID.ContainsKey(sFullQualTable) = False Then
                                    colIndID.Add(sFullQualTable, New Generic.Dictionary(Of String, CompAndSync.IndexProperties))
                                End If
                                colIndID(sFullQualTable).Add(sIndex, oo)
                            Else
                                colIndID(sFullQualTable)(sIndex) = oo
                            End If
                        End With
                    End If
                Loop
            End If

            Return colIndID

        Finally
            ' The reader is closed here so it is released even on failure; on success it is still
            ' open after the loop.
            If rs Is Nothing = False AndAlso rs.IsClosed = False Then
                rs.Close()
            End If
            ' #a exists only when the non-Azure filter path created it.
            If bCleanUpTempTab Then
                mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns True when every role/member pair on one side also exists on the other; each missing
    ''' pair is added to MissingUsersFromRoles as "Role [r] User [u]". With InTarget True, the
    ''' target is the reference, so source pairs absent from the target are reported; with False,
    ''' the roles are reversed.
    ''' </summary>
    Public Function NoUsersMissingFromRoles(ByRef MissingUsersFromRoles As Collection, ByVal InTarget As Boolean) As Boolean

        Dim rs As SqlClient.SqlDataReader
        Dim sRoleUser As String
        Dim sError As String

        rs = Nothing
        sError = String.Empty

        ' Holds the reference side's pairs as "[role].[member]", lowercased when the database is
        ' case-insensitive.
        Dim colExistingRoleUsers As New List(Of String)

        ' A stop request before starting returns False without replacing the caller's collection.
        If g_oUserSettings.StopProcessing Then Return False

        Try
            ' Replaced on each run that gets past the stop check, so earlier results do not carry
            ' over.
            MissingUsersFromRoles = New Collection

            Dim sSQL80 As String = _
"select su.[name],user_name(sm.memberuid)from sysusers su join sysmembers sm on sm.groupuid = su.uid where su.issqlrol" & _
"e=1 order by 1,2"
            ' The SQL2005+ query leaves out replication-related roles and the repllinkproxy
            ' member; the legacy sysusers query has no such exclusions.
            Dim sSQL2005 As String = _
 "select dp.[name],user_name(drm.member_principal_id)from sys.database_principals dp join sys.database_role_mem" & _
 "bers drm on drm.role_principal_id = dp.principal_id where dp.[type]='R' and user_name(drm.member_principal_id)<>'repllinkpro" & _
 "xy' and dp.[name] not like 'MSmerge_%' and dp.name not like 'MSReplPAL_%' and dp.name <> 'MStran_PAL_role' order by 1,2"

            ' Each server gets the query that matches its own major version. When source and
            ' target share a version, the source simply reuses the target's text.
            Dim sSQLTarget As String = IIf(mvarServerTargetMajorVersion >= SQL2005_VN, sSQL2005, sSQL80)
            Dim sSQLSource As String = IIf(mvarServerSourceMajorVersion = mvarServerTargetMajorVersion, sSQLTarget, IIf(mvarServerSourceMajorVersion >= SQL2005_VN, sSQL2005, sSQL80))

            ' The first pass reads the reference side, which is the target when InTarget is True
            ' and the source otherwise.
            If mvarTSQL.ExecuteWithRs(IIf(InTarget, Server.Target, Server.Source), IIf(InTarget, sSQLTarget, sSQLSource), sError, rs) = False Then
                Throw New Exception(sError)
            Else
                Do While rs.Read
                    If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
                    ' rs(0) is the role name and rs(1) the member name. The key is lowercased only
                    ' for case-insensitive databases, so Role1/UserA and role1/usera count as the
                    ' same pair there.
                    sRoleUser = "[" & rs(0) & "].[" & rs(1) & "]"
                    colExistingRoleUsers.Add(IIf(mvarDBIsCaseSensitive, sRoleUser, sRoleUser.ToLowerInvariant))
                Loop
                ' Closed explicitly because rs is reused for the second query; the Finally block
                ' closes only the last reader.
                rs.Close()
            End If

            ' The second pass reads the other side, and each of its pairs is looked up in the
            ' reference list.
            If mvarTSQL.ExecuteWithRs(IIf(InTarget, Server.Source, Server.Target), IIf(InTarget, sSQLSource, sSQLTarget), sError, rs) = False Then
                Throw New Exception(sError)
            Else
                Do While rs.Read
                    If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
                    sRoleUser = "[" & rs(0) & "].[" & rs(1) & "]"
                    If mvarDBIsCaseSensitive = False Then sRoleUser = sRoleUser.ToLowerInvariant
                    ' The message keeps the original casing even when the comparison used
                    ' lowercase keys.
                    If colExistingRoleUsers.Contains(sRoleUser) = False Then
                        MissingUsersFromRoles.Add("Role [" & rs(0) & "] User [" & rs(1) & "]")
                    End If
                Loop
            End If

            ' An empty collection means nothing is missing; any entries make the result False.
            Return (MissingUsersFromRoles.Count = 0)

        Finally
            ' Closes the second reader, or the first one if the second query failed or a stop
            ' request threw while reading.
            If rs Is Nothing = False AndAlso rs.IsClosed = False Then
                rs.Close()
            End If
        End Try

    End Function

#End Region

End Class
