' Builds and caches column metadata for SQL Server tables and user-defined table types. Each table
' is stored under a "[schema].[table]" key, and its value maps column names to
' CompAndSync.ColumnProperties. Source-side metadata lives in
' GlobalsAndUtilsModule.g_dicTablesColumnSource. FillSourceTableMetaData loads it for a filter,
' and GetSourceTableColumnMetaData loads every table on first use if it is still empty;
' GetSourceColumnMetaData then picks one table and can narrow its columns. The SQL builders first
' run batches through mvarTSQL.ExecuteNoRs that fill indexed # temp tables, then return one UNION
' ALL select over identity, computed and plain columns, so that text must run in the same session.
' Keys and column names are lowercased when mvarDBIsCaseSensitive is False.
Imports System.Data.SqlClient
Imports System.Text

Imports Jalvaria.DBGhost.Core
Imports Jalvaria.DBGhost.Common

Partial Friend Class CompareDatabases

#Region "Source Table meta data"
    ''' <summary>
    ''' Returns the cached source columns of one table: all of them, or a subset chosen by name.
    ''' When Columns has entries, ExcludeColumns False keeps only the listed names and True keeps
    ''' every other column. On a case-insensitive database both the table key and the column names
    ''' are lowercased before comparing. So "ID" in Columns matches a column named "Id", and the
    ''' result is keyed by "id".
    ''' </summary>
    Private ReadOnly Property GetSourceColumnMetaData( _
          ByVal Schema As String _
        , ByVal TableName As String _
        , ByVal Columns() As String _
        , ByVal ExcludeColumns As Boolean) _
        As Dictionary(Of String, CompAndSync.ColumnProperties)
        Get
            Dim dic As Dictionary(Of String, CompAndSync.ColumnProperties)
            Dim ky As String
            Dim lkyToFind As String

            ' The lookup key has the form "[schema].[table]". For example, dbo and Orders give
            ' "[dbo].[Orders]" on a case-sensitive database and "[dbo].[orders]" otherwise.
            If mvarDBIsCaseSensitive Then
                lkyToFind = "[" & Schema _
                            & "].[" & TableName _
                            & "]"
            Else
                lkyToFind = ("[" & Schema _
                            & "].[" & TableName _
                            & "]").ToLowerInvariant
            End If
            ' Reading GetSourceTableColumnMetaData may trigger the full lazy load. Item throws
            ' KeyNotFoundException when the table is not in the cache.
            dic = GetSourceTableColumnMetaData.Item(lkyToFind)

            ' A Columns array of Length 0 counts as False and means no filtering. In that case the
            ' cached dictionary object itself is returned, so changing it changes the cached
            ' metadata.
            If Columns.Length Then
                Dim rv As New Dictionary(Of String, CompAndSync.ColumnProperties)
                Dim p As CompAndSync.ColumnProperties
                Dim lst As New List(Of String)

                ' The requested names are lowercased once here, so each column in the loop below
                ' needs only one lowercase conversion.
                If mvarDBIsCaseSensitive Then
                    lst.AddRange(Columns)
                Else
                    For Each ky In Columns
                        lst.Add(ky.ToLowerInvariant)
                    Next
                End If

                ' The loop walks the cached columns rather than Columns, so requested names that
                ' do not exist are ignored. For example, Columns {"Name","Missing"} with
                ' ExcludeColumns False on a table with Id and Name returns just Name.
                For Each p In dic.Values
                    If mvarDBIsCaseSensitive Then
                        lkyToFind = p.name
                    Else
                        lkyToFind = p.name.ToLowerInvariant
                    End If
                    ' With ExcludeColumns True the same list drops names instead. For example,
                    ' {"Name"} on a table with Id and Name returns just Id.
                    If ExcludeColumns Then
                        If Not lst.Contains(lkyToFind) Then
                            rv.Add(lkyToFind, p)
                        End If
                    Else
                        If lst.Contains(lkyToFind) Then
                            rv.Add(lkyToFind, p)
                        End If
                    End If
                Next

                Return rv
            Else
                Return dic
            End If
        End Get
    End Property

    ''' <summary>
    ''' Provides meta data for the subject (source) database
    ''' </summary>
    Private ReadOnly Property GetSourceTableColumnMetaData() As Dictionary(Of String, Dictionary(Of String, CompAndSync.ColumnProperties))
        Get
            ' The only "not loaded" test is Count = 0. A source that yields no tables is therefore
            ' queried again on every access, while a filled cache is reused until
            ' FillSourceTableMetaData replaces it.
            If GlobalsAndUtilsModule.g_dicTablesColumnSource.Count = 0 Then
                ' Declaring the array with upper bound -1 makes it empty, which means no column
                ' filter.
                Dim noColumns(-1) As String

                ' Empty schema and table names, no columns and no filter request the columns of
                ' every table the query selects.
                GlobalsAndUtilsModule.g_dicTablesColumnSource = _
                    GetTableMetaData(TSQL.Server.Source, _
                                     String.Empty, _
                                     String.Empty, _
                                     noColumns, _
                                     False)
            End If
            Return GlobalsAndUtilsModule.g_dicTablesColumnSource
        End Get
    End Property

    ''' <summary>
    ''' Replaces the source cache with metadata for only the objects in Filter. Because
    ''' GetSourceTableColumnMetaData loads only when the cache is empty, calling this first keeps
    ''' that property from loading all tables, unless the filtered load comes back empty.
    ''' </summary>
    Friend Sub FillSourceTableMetaData(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType))
        Dim noColumns(-1) As String

        GlobalsAndUtilsModule.g_dicTablesColumnSource = _
            GetTableMetaData(TSQL.Server.Source, _
                             String.Empty, _
                             String.Empty, _
                             noColumns, _
                             False, _
                             Filter)
    End Sub
#End Region

    ''' <summary>
    ''' Get a dictionary of this table’s columns (the key is the column’s name)
    ''' </summary>
    ''' <param name="Server">The database server to read from</param>
    ''' <param name="Schema">The target table's schema</param>
    ''' <param name="TableName">The table’s name</param>
    Friend Function GetTableMetaData( _
          ByVal Server As TSQL.Server _
        , ByVal Schema As String _
        , ByVal TableName As String) _
        As Dictionary(Of String, CompAndSync.ColumnProperties)
        ' lst stays empty, so the column array passed below has no entries and no columns are
        ' filtered out.
        Dim lst As New List(Of String)
        Dim nm As String

        ' The key has the same "[schema].[table]" shape that GetSourceColumnMetaData uses for its
        ' lookups.
        nm = "[" & Schema & "].[" & TableName & "]"
        Dim fltr As New List(Of CreateObjectScripts.SchemaObjectNameType)
        Dim oName As CreateObjectScripts.SchemaObjectNameType

        ' The same schema and table are also passed as a one-item filter list.
        oName.Schema = Schema
        oName.ObjectName = TableName
        fltr.Add(oName)
        ' On a case-insensitive database the key is lowercased, which is the same rule
        ' GetSourceColumnMetaData applies.
        If Not mvarDBIsCaseSensitive Then
            nm = nm.ToLowerInvariant
        End If

        ' The returned dictionary is indexed by nm, so this throws KeyNotFoundException when the
        ' table is not in the result.
        Return GetTableMetaData( _
                  Server, _
                  Schema, _
                  TableName, _
                  lst.ToArray, _
                  False, _
                  fltr)(nm)
    End Function

    ''' <summary>
    ''' Get a dictionary of this table’s columns (the key is the table’s name)
    ''' </summary>
    ''' <param name="Server">The database server to read from</param>
    Private Function GetTableMetaData( _
          ByVal Server As TSQL.Server _
        , ByVal Schema As String _
        , ByVal TableName As String _
        , ByVal Columns() As String _
        , ByVal ExcludeColumns As Boolean) _
        As Dictionary(Of String, Dictionary(Of String, CompAndSync.ColumnProperties))
        ' An empty filter list is passed, which leaves table selection to Schema and TableName
        ' alone.
        Dim d As Dictionary(Of String, Dictionary(Of String, CompAndSync.ColumnProperties))

        d = GetTableMetaData( _
                  Server, _
                  Schema, _
                  TableName, _
                  Columns, _
                  ExcludeColumns, _
                  New List(Of CreateObjectScripts.SchemaObjectNameType))

        Return d
    End Function

    ''' <summary>
    ''' Builds the column metadata query for user-defined table types and returns its text. On
    ''' servers other than SQL Azure it also runs the setup batches right away. Those batches can
    ''' throw with the server's error text, or with "Stopped by request." when a stop was asked for.
    ''' </summary>
    Private Function GetTableTypeMetaDataSQL( _
          ByVal Server As TSQL.Server _
        , ByVal Schema As String _
        , ByVal DataTypeName As String) As String
        Dim sqlTemp As String = String.Empty
        Dim sql, v1, v2, v3 As String
        Dim s As New StringBuilder
        Dim level As TSQL.ServerEdition

        ' IIf returns Object, so CType converts the result back to an edition value. Server Source
        ' selects ServerSourceEdition; any other value selects ServerTargetEdition.
        level = CType(IIf(Server = TSQL.Server.Source, ServerSourceEdition, ServerTargetEdition), TSQL.ServerEdition)
        ' On SQL Azure the whole query is one statement: the CTE stb lists the table types, and
        ' types and defaults are joined as inline derived tables instead of temp tables. Schema
        ' and DataTypeName are not applied in this branch, and the XML collection columns come
        ' back null.
        If level = TSQL.ServerEdition.SQLAzure Then
            ' The leading semicolon ends any previous statement, which T-SQL requires before a
            ' WITH clause.
            s.Append(";with stb([schema],[name],[object_id])as(select [schema]=schema_name([schema_id]),[name],object_id=type_table_object_id from sys.table_types)")
            'Columns
            s.Append(" select stb.[schema],tblname=stb.name,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema,st.is_user_defined,sc.precision")
            s.Append(",sc.scale,sc.is_nullable,sc.is_identity,is_computed=0,df.default_def,df.is_default_cnst,sc.is_rowguidcol,sc.collation_name")
            s.Append(",[ident_incr]=convert(bigint,sc.increment_value),[ident_seed]=convert(bigint,sc.seed_value),xml_collection_schema=null,xml_collection_name=null")
            s.Append(",cc_def=null,is_persisted=null,uses_ansi_trim=sc.is_ansi_padded,sc.column_id ")
            ' The first branch reads identity columns, the only branch that supplies increment and
            ' seed, both converted to bigint.
            s.Append(" from sys.identity_columns sc ")
            s.Append(" join stb on stb.[object_id]=sc.[object_id] ")
            s.Append(" join (")
            s.Append(" select data_type=st.[name],data_type_based_on=st2.name,data_type_schema=sch.name,st.is_user_defined,st.system_type_id,st.user_type_id")
            s.Append(",data_type_has_default=convert(bit,isnull(st.default_object_id,0)) ")
            ' The self-join on st2.user_type_id = st2.system_type_id finds the built-in type that
            ' a type is based on. For a built-in type, that is the type itself.
            s.Append(" from sys.types st join sys.schemas sch on sch.[schema_id]=st.[schema_id] left join sys.types st2 on st2.system_type_id=st.system_type_id and st2.user_type_id=st2.system_type_id ")
            s.Append(") st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id ")
            s.Append(" left join (")
            s.Append(" select default_def=df.definition,is_default_cnst=convert(bit,1),df.[object_id] ")
            s.Append(" from sys.default_constraints df join sys.schemas sch on sch.[schema_id]=df.[schema_id] ")
            s.Append(") df on df.[object_id]=sc.default_object_id ")
            ' The second branch reads computed columns, which supply cc_def and is_persisted. All
            ' three branches must list the same columns in the same order for UNION ALL to work.
            s.Append(" union all ")
            s.Append(" select stb.[schema],tblname=stb.name,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema,st.is_user_defined,sc.precision")
            s.Append(",sc.scale,sc.is_nullable,sc.is_identity,is_computed=1,df.default_def,df.is_default_cnst,sc.is_rowguidcol,sc.collation_name")
            s.Append(",[ident_incr]=null,[ident_seed]=null,xml_collection_schema=null,xml_collection_name=null")
            s.Append(",cc_def=sc.definition,sc.is_persisted,uses_ansi_trim=sc.is_ansi_padded,sc.column_id ")
            s.Append(" from sys.computed_columns sc ")
            s.Append(" join stb on stb.[object_id]=sc.[object_id] ")
            s.Append(" join (")
            s.Append(" select data_type=st.[name],data_type_based_on=st2.name,data_type_schema=sch.name,st.is_user_defined,st.system_type_id,st.user_type_id")
            s.Append(",data_type_has_default=convert(bit,isnull(st.default_object_id,0)) ")
            s.Append(" from sys.types st join sys.schemas sch on sch.[schema_id]=st.[schema_id] ")
            s.Append(" left join sys.types st2 on st2.system_type_id=st.system_type_id and st2.user_type_id=st2.system_type_id ")
            s.Append(") st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id ")
            s.Append(" left join (")
            s.Append(" select default_def=df.definition,is_default_cnst=convert(bit,1),df.[object_id] ")
            s.Append(" from sys.default_constraints df join sys.schemas sch on sch.[schema_id]=df.[schema_id] ")
            s.Append(") df on df.[object_id]=sc.default_object_id ")
            ' The third branch reads sys.columns, which also holds identity and computed columns.
            ' The where clause below removes those so no column is listed twice.
            s.Append(" union all ")
            s.Append(" select stb.[schema],tblname=stb.name,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema,st.is_user_defined,sc.precision")
            s.Append(",sc.scale,sc.is_nullable,sc.is_identity,sc.is_computed,df.default_def,df.is_default_cnst,sc.is_rowguidcol,sc.collation_name")
            s.Append(",[ident_incr]=null,[ident_seed]=null,xml_collection_schema=null,xml_collection_name=null,cc_def=null,is_persisted=null,uses_ansi_trim=sc.is_ansi_padded,sc.column_id ")
            s.Append(" from sys.columns sc ")
            s.Append(" join stb on stb.[object_id]=sc.[object_id] ")
            s.Append(" join (")
            s.Append(" select data_type=st.[name],data_type_based_on=st2.name,data_type_schema=sch.name,st.is_user_defined,st.system_type_id,st.user_type_id")
            s.Append(",data_type_has_default=convert(bit,isnull(st.default_object_id,0)) ")
            s.Append(" from sys.types st join sys.schemas sch on sch.[schema_id]=st.[schema_id] ")
            s.Append(" left join sys.types st2 on st2.system_type_id=st.system_type_id and st2.user_type_id=st2.system_type_id ")
            s.Append(") st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id ")
            s.Append(" left join (")
            s.Append(" select default_def=df.definition,is_default_cnst=convert(bit,1),df.[object_id] ")
            s.Append(" from sys.default_constraints df join sys.schemas sch on sch.[schema_id]=df.[schema_id] ")
            s.Append(") df on df.[object_id]=sc.default_object_id ")
            s.Append(" where sc.is_computed=0 and sc.is_identity=0 ")
            ' Sorting by schema, type name and column_id returns each type's columns in definition
            ' order.
            s.Append(" order by 1,2,sc.column_id ")
        Else
            'Get a list of columns with extra information
            s.Length = 0
            ' Leftover temp tables from an earlier run in this session are dropped, so the SELECT
            ' ... INTO batches below don't fail on an existing table.
            s.Append("if object_id('tempdb..#tbl')is not null drop table #tbl")
            s.Append(" if object_id('tempdb..#types')is not null drop table #types")
            s.Append(" if object_id('tempdb..#defs')is not null drop table #defs")
            s.Append(" if object_id('tempdb..#xmlsc')is not null drop table #xmlsc")
            sql = s.ToString
            If Not mvarTSQL.ExecuteNoRs(Server, sql, sqlTemp) Then
                Throw New Exception(sqlTemp)
            End If
            ' StopProcessing is checked after each round trip, so a stop request ends the work
            ' with an exception between batches.
            If g_oUserSettings.StopProcessing Then
                Throw New Exception("Stopped by request.")
            End If

            s.Length = 0
            s.Append("select [schema]=schema_name([schema_id]),[name],object_id=type_table_object_id")
            s.Append(" into #tbl from sys.table_types")
            ' The filter applies only when both Schema and DataTypeName are given. Single quotes
            ' are doubled for the literal; for example, O'Brien becomes 'O''Brien'.
            If Not String.IsNullOrEmpty(Schema) And Not String.IsNullOrEmpty(DataTypeName) Then
                s.Append(" where schema_name([schema_id])='" & Replace(Schema, "'", "''") _
                         & "' and [name]='" & Replace(DataTypeName, "'", "''") _
                         & "'")
            End If
            ' Each temp table gets a unique clustered index on the key the final query joins on.
            s.Append(" create unique clustered index ix on #tbl([object_id])")
            v1 = s.ToString
            If Not mvarTSQL.ExecuteNoRs(Server, v1, sqlTemp) Then
                Throw New Exception(sqlTemp)
            End If
            If g_oUserSettings.StopProcessing Then
                Throw New Exception("Stopped by request.")
            End If

            s.Length = 0
            ' #types holds every type with its schema and base type. The conversion turns any
            ' non-zero default_object_id into 1 and NULL into 0.
            s.Append("select data_type=st.[name],data_type_based_on=st2.name,data_type_schema=sch.name,st.is_user_defined,st.system_type_id,st.user_type_id,data_type_has_default=convert(bit,isnull(st.default_object_id,0))")
            s.Append(" into #types from sys.types st join sys.schemas sch on sch.[schema_id]=st.[schema_id]")
            s.Append(" left join sys.types st2 on st2.system_type_id=st.system_type_id and st2.user_type_id=st2.system_type_id")
            s.Append(" create unique clustered index ix on #types(system_type_id,user_type_id)")
            v2 = s.ToString
            If Not mvarTSQL.ExecuteNoRs(Server, v2, sqlTemp) Then
                Throw New Exception(sqlTemp)
            End If
            If g_oUserSettings.StopProcessing Then
                Throw New Exception("Stopped by request.")
            End If

            s.Length = 0
            s.Append("select default_def=df.definition,is_default_cnst=convert(bit,1),df.[object_id]")
            s.Append(" into #defs from sys.default_constraints df join sys.schemas sch on sch.[schema_id]=df.[schema_id]")
            ' Only defaults belonging to table types in #tbl are kept.
            s.Append(" join #tbl tbl on tbl.[object_id]=df.parent_object_id")
            s.Append(" create unique clustered index ix on #defs([object_id])")
            v3 = s.ToString
            If Not mvarTSQL.ExecuteNoRs(Server, v3, sqlTemp) Then
                Throw New Exception(sqlTemp)
            End If
            If g_oUserSettings.StopProcessing Then
                Throw New Exception("Stopped by request.")
            End If

            s.Length = 0
            s.Append("select xml_collection_name=sxs.name,xml_collection_schema=sch.name,sxs.xml_collection_id")
            s.Append(" into #xmlsc from sys.xml_schema_collections sxs join sys.schemas sch on sch.[schema_id]=sxs.[schema_id]")
            s.Append(" create unique clustered index ix on #xmlsc(xml_collection_id)")
            ' v2 is reused here; its earlier value is not needed again.
            v2 = s.ToString
            If Not mvarTSQL.ExecuteNoRs(Server, v2, sqlTemp) Then
                Throw New Exception(sqlTemp)
            End If
            If g_oUserSettings.StopProcessing Then
                Throw New Exception("Stopped by request.")
            End If

            'Columns
            s.Length = 0
            ' This is the same three-branch union as the Azure query, joined to the temp tables
            ' instead. It adds XML collection schema and name from #xmlsc.
            s.Append("select stb.[schema],tblname=stb.name,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema")
            s.Append(",st.is_user_defined,sc.precision,sc.scale,sc.is_nullable,sc.is_identity,is_computed=0")
            s.Append(",df.default_def,df.is_default_cnst,sc.is_rowguidcol")
            s.Append(",sc.collation_name")
            s.Append(",[ident_incr]=convert(bigint,sc.increment_value),[ident_seed]=convert(bigint,sc.seed_value)")
            s.Append(",sxs.xml_collection_schema,sxs.xml_collection_name,cc_def=null,is_persisted=null,uses_ansi_trim=sc.is_ansi_padded")
            s.Append(",sc.column_id")
            s.Append(" from sys.identity_columns sc join #tbl stb on stb.[object_id]=sc.[object_id]")
            s.Append(" join #types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id left join #defs df on df.[object_id]=sc.default_object_id")
            s.Append(" left join #xmlsc sxs on sxs.xml_collection_id=sc.xml_collection_id")
            s.Append(" union all")
            s.Append(" select stb.[schema],tblname=stb.name,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema")
            s.Append(",st.is_user_defined,sc.precision,sc.scale,sc.is_nullable,sc.is_identity,is_computed=1")
            s.Append(",df.default_def,df.is_default_cnst,sc.is_rowguidcol")
            s.Append(",sc.collation_name,[ident_incr]=null,[ident_seed]=null")
            s.Append(",sxs.xml_collection_schema,sxs.xml_collection_name,cc_def=sc.definition,sc.is_persisted")
            s.Append(",uses_ansi_trim=sc.is_ansi_padded,sc.column_id")
            s.Append(" from sys.computed_columns sc join #tbl stb on stb.[object_id]=sc.[object_id]")
            s.Append(" join #types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id")
            s.Append(" left join #defs df on df.[object_id]=sc.default_object_id")
            s.Append(" left join #xmlsc sxs on sxs.xml_collection_id=sc.xml_collection_id")
            s.Append(" union all")
            s.Append(" select stb.[schema],tblname=stb.name,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema")
            s.Append(",st.is_user_defined,sc.precision,sc.scale,sc.is_nullable,sc.is_identity,sc.is_computed")
            s.Append(",df.default_def,df.is_default_cnst,sc.is_rowguidcol")
            s.Append(",sc.collation_name")
            s.Append(",[ident_incr]=null,[ident_seed]=null")
            s.Append(",sxs.xml_collection_schema,sxs.xml_collection_name,cc_def=null,is_persisted=null")
            s.Append(",uses_ansi_trim=sc.is_ansi_padded,sc.column_id")
            s.Append(" from sys.columns sc join #tbl stb on stb.[object_id]=sc.[object_id]")
            s.Append(" join #types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id")
            s.Append(" left join #defs df on df.[object_id]=sc.default_object_id")
            s.Append(" left join #xmlsc sxs on sxs.xml_collection_id=sc.xml_collection_id")
            s.Append(" where sc.is_computed=0 and sc.is_identity=0")
            s.Append(" order by 1,2,sc.column_id")
            ' The drop batch built at the start, still held in sql, is appended after a space. The
            ' temp tables are then removed right after the select, in the same command.
            s.Append(" ")
            s.Append(sql)
        End If
        sql = s.ToString

        Return sql
    End Function

    ''' <summary>
    ''' Builds the column metadata query for ordinary tables. Version decides which extra columns
    ''' are selected. Tables come from one named table, from the filter table #a, or from all
    ''' non-shipped tables plus dbo.dtproperties. Like the table-type builder, it runs the
    ''' temp-table batches first and returns the union select with the drop batch appended.
    ''' </summary>
    Private Function GetTableMetaDataSQL_2005Plus( _
          ByVal Version As Integer _
        , ByVal Server As TSQL.Server _
        , ByVal Schema As String _
        , ByVal TableName As String _
        , ByVal Columns() As String _
        , ByVal ExcludeColumns As Boolean _
        , ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType) _
        , ByRef DropTmpTable As Boolean) _
        As String
        Dim sqlTemp As String = String.Empty
        Dim sql, v1, v2 As String
        Dim s As New StringBuilder

        s.Length = 0
        ' This drop batch also covers #rules, but not #a.
        s.Append("if object_id('tempdb..#tbl')is not null drop table #tbl")
        s.Append(" if object_id('tempdb..#types')is not null drop table #types")
        s.Append(" if object_id('tempdb..#defs')is not null drop table #defs")
        s.Append(" if object_id('tempdb..#xmlsc')is not null drop table #xmlsc")
        s.Append(" if object_id('tempdb..#rules')is not null drop table #rules")
        sql = s.ToString
        If Not mvarTSQL.ExecuteNoRs(Server, sql, sqlTemp) Then
            Throw New Exception(sqlTemp)
        End If
        If g_oUserSettings.StopProcessing Then
            Throw New Exception("Stopped by request.")
        End If

        s.Length = 0
        s.Append("select tblname=stb.name,[schema]=sch.name,stb.[object_id]")
        s.Append(" into #tbl from sys.tables stb")
        s.Append(" join sys.schemas sch on sch.[schema_id]=stb.[schema_id]")
        ' A named table takes precedence over Filter. If the name does not exist, object_id
        ' returns NULL, so #tbl stays empty and the final query returns no rows.
        If (Schema.Length > 0) And (TableName.Length > 0) Then
            s.Append(" where stb.[object_id]=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')")
        ElseIf Filter.Count Then
            CreateTempTableForTableFilter(Server, Version, Filter)
            If g_oUserSettings.StopProcessing Then
                Throw New Exception("Stopped by request.")
            End If
            ' DropTmpTable is set True only on this path; on every other path it keeps the value
            ' the caller passed in.
            DropTmpTable = True
            s.Append(" join #a on #a.id=stb.[object_id]")
        Else
            ' Both version branches keep non-shipped tables plus dbo.dtproperties.
            If Version >= SQL2016_VN Then
                s.Append(" where (stb.is_ms_shipped=0) or stb.[object_id]=object_id('[dbo].[dtproperties]')")
            Else
                s.Append(" where stb.is_ms_shipped=0 or stb.[object_id]=object_id('[dbo].[dtproperties]')")
            End If
        End If
        s.Append(" create unique clustered index ix on #tbl([object_id])")
        v1 = s.ToString
        If Not mvarTSQL.ExecuteNoRs(Server, v1, sqlTemp) Then
            Throw New Exception(sqlTemp)
        End If
        If g_oUserSettings.StopProcessing Then
            Throw New Exception("Stopped by request.")
        End If

        s.Length = 0
        s.Append("select data_type=st.[name],data_type_based_on=st2.name,data_type_schema=sch.name,st.is_user_defined,st.system_type_id,st.user_type_id,data_type_has_default=convert(bit,isnull(st.default_object_id,0))")
        s.Append(" into #types from sys.types st join sys.schemas sch on sch.[schema_id]=st.[schema_id]")
        s.Append(" left join sys.types st2 on st2.system_type_id=st.system_type_id and st2.user_type_id=st2.system_type_id")
        s.Append(" create unique clustered index ix on #types(system_type_id,user_type_id)")
        v1 = s.ToString
        If Not mvarTSQL.ExecuteNoRs(Server, v1, sqlTemp) Then
            Throw New Exception(sqlTemp)
        End If
        If g_oUserSettings.StopProcessing Then
            Throw New Exception("Stopped by request.")
        End If

        s.Length = 0
        ' The first part of #defs holds default constraints on tables in #tbl, with their
        ' definition and flag 1. The second part holds stand-alone default objects (type 'D' with
        ' parent_object_id 0), with a null definition and flag 0. A column bound to either kind
        ' matches through sc.default_object_id.
        s.Append("select [default_schema]=sch.name,default_name=df.name,default_def=df.definition,is_default_cnst=convert(bit,1),df.[object_id]")
        s.Append(" into #defs from sys.default_constraints df join sys.schemas sch on sch.[schema_id]=df.[schema_id]")
        s.Append(" join #tbl tbl on tbl.[object_id]=df.parent_object_id")
        s.Append(" union all")
        s.Append(" select [default_schema]=sch.name,default_name=df.name,default_def=null,is_default_cnst=convert(bit,0),df.[object_id]")
        s.Append(" from sys.schemas sch join sys.objects df on sch.[schema_id]=df.[schema_id] and df.type='D' and df.parent_object_id=0")
        s.Append(" create unique clustered index ix on #defs([object_id])")
        v1 = s.ToString
        If Not mvarTSQL.ExecuteNoRs(Server, v1, sqlTemp) Then
            Throw New Exception(sqlTemp)
        End If
        If g_oUserSettings.StopProcessing Then
            Throw New Exception("Stopped by request.")
        End If

        s.Length = 0
        s.Append("select xml_collection_name=sxs.name,xml_collection_schema=sch.name,sxs.xml_collection_id")
        s.Append(" into #xmlsc from sys.xml_schema_collections sxs join sys.schemas sch on sch.[schema_id]=sxs.[schema_id]")
        s.Append(" create unique clustered index ix on #xmlsc(xml_collection_id)")
        v1 = s.ToString
        If Not mvarTSQL.ExecuteNoRs(Server, v1, sqlTemp) Then
            Throw New Exception(sqlTemp)
        End If
        If g_oUserSettings.StopProcessing Then
            Throw New Exception("Stopped by request.")
        End If

        s.Length = 0
        ' #rules lists rule objects (type 'R'), which are matched to columns through
        ' sc.rule_object_id.
        s.Append("select rule_schema=sch.name,rule_name=so.name,so.[object_id]")
        s.Append(" into #rules from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] where so.type='R'")
        s.Append(" create unique clustered index ix on #rules([object_id])")
        v1 = s.ToString
        If Not mvarTSQL.ExecuteNoRs(Server, v1, sqlTemp) Then
            Throw New Exception(sqlTemp)
        End If
        If g_oUserSettings.StopProcessing Then
            Throw New Exception("Stopped by request.")
        End If

        Dim v3 As String = String.Empty
        s.Length = 0
        ' A column-name fragment is built only when a single table is named and Columns has
        ' entries. For example, {"Id","O'Neil"} with ExcludeColumns False gives " and sc.name in
        ' ('Id','O''Neil')".
        If (Schema.Length > 0) And (TableName.Length > 0) Then
            If Columns.Length Then
                Dim blnIsFirst As Boolean = True

                For Each v2 In Columns
                    If ExcludeColumns Then
                        ' The first name opens the list with "in (" or "not in (", and each later
                        ' name is appended after a comma.
                        If blnIsFirst Then
                            s.Append(" and sc.name not in (")
                            blnIsFirst = False
                            s.Append("'" & Replace(v2, "'", "''") & "'")
                        Else
                            s.Append(",'" & Replace(v2, "'", "''") & "'")
                        End If
                    Else 'Only columns listed
                        If blnIsFirst Then
                            s.Append(" and sc.name in (")
                            blnIsFirst = False
                            s.Append("'" & Replace(v2, "'", "''") & "'")
                        Else
                            s.Append(",'" & Replace(v2, "'", "''") & "'")
                        End If
                    End If
                Next
                ' The closing parenthesis finishes the list, and v3 stays empty when no fragment
                ' applies.
                s.Append(")")
                v3 = s.ToString
            End If
        End If

        s.Length = 0
        'Columns
        s.Append("select stb.[schema],stb.tblname,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema")
        s.Append(",st.is_user_defined,sc.precision,sc.scale,sc.is_nullable,sc.is_identity,is_computed=0")
        s.Append(",df.[default_schema],df.default_name,df.default_def,df.is_default_cnst,sc.is_rowguidcol")
        ' Only the identity branch reads is_not_for_replication; the other two branches put 0 in
        ' that position.
        s.Append(",id_not_for_repl=sc.is_not_for_replication,rl.rule_schema,rl.rule_name,sc.collation_name")
        s.Append(",[ident_incr]=convert(bigint,sc.increment_value),[ident_seed]=convert(bigint,sc.seed_value)")
        ' UsesAnsiTrim is read through COLUMNPROPERTY for each column.
        s.Append(",sxs.xml_collection_schema,sxs.xml_collection_name,cc_def=null,is_persisted=null,uses_ansi_trim=columnproperty(sc.object_id, sc.name,'UsesAnsiTrim')")
        s.Append(",st.data_type_has_default,sc.column_id")
        ' Above SQL2005_VN three more columns are selected, and from SQL2016_VN two more. These
        ' must be added to all three branches under the same conditions, or the union's column
        ' counts will not match.
        If Version > SQL2005_VN Then
            s.Append(",sc.is_sparse,sc.is_column_set,sc.is_filestream")
        End If
        If Version >= SQL2016_VN Then
            s.Append(",sc.generated_always_type,sc.is_hidden")
        End If
        s.Append(" from sys.identity_columns sc join #tbl stb on stb.[object_id]=sc.[object_id]")
        s.Append(" join #types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id left join #defs df on df.[object_id]=sc.default_object_id")
        s.Append(" left join #rules rl on rl.[object_id]=sc.rule_object_id left join #xmlsc sxs on sxs.xml_collection_id=sc.xml_collection_id")
        ' The " where 1=1" prefix lets v3, which starts with " and", follow directly. The third
        ' branch already has a where clause, so it appends v3 alone.
        If v3.Length Then
            s.Append(" where 1=1")
            s.Append(v3)
        End If
        s.Append(" union all")
        s.Append(" select stb.[schema],stb.tblname,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema")
        s.Append(",st.is_user_defined,sc.precision,sc.scale,sc.is_nullable,sc.is_identity,is_computed=1,df.[default_schema]")
        s.Append(",df.default_name,df.default_def,df.is_default_cnst,sc.is_rowguidcol,id_not_for_repl=0,rl.rule_schema,rl.rule_name")
        s.Append(",sc.collation_name,[ident_incr]=null,[ident_seed]=null")
        s.Append(",sxs.xml_collection_schema,sxs.xml_collection_name,cc_def=sc.definition,sc.is_persisted")
        s.Append(",uses_ansi_trim=columnproperty(sc.object_id, sc.name,'UsesAnsiTrim'),st.data_type_has_default,sc.column_id")
        If Version > SQL2005_VN Then
            s.Append(",sc.is_sparse,sc.is_column_set,sc.is_filestream")
        End If
        If Version >= SQL2016_VN Then
            s.Append(",sc.generated_always_type,sc.is_hidden")
        End If
        s.Append(" from sys.computed_columns sc join #tbl stb on stb.[object_id]=sc.[object_id]")
        s.Append(" join #types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id")
        s.Append(" left join #defs df on df.[object_id]=sc.default_object_id left join #rules rl on rl.[object_id]=sc.rule_object_id")
        s.Append(" left join #xmlsc sxs on sxs.xml_collection_id=sc.xml_collection_id")
        If v3.Length Then
            s.Append(" where 1=1")
            s.Append(v3)
        End If
        s.Append(" union all")
        s.Append(" select stb.[schema],stb.tblname,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema")
        s.Append(",st.is_user_defined,sc.precision,sc.scale,sc.is_nullable,sc.is_identity,sc.is_computed,df.[default_schema]")
        ' rule_schema and rule_name are left unqualified here; among the joined tables only #rules
        ' has columns with those names.
        s.Append(",df.default_name,df.default_def,df.is_default_cnst,sc.is_rowguidcol,id_not_for_repl=0,rule_schema,rule_name")
        s.Append(",sc.collation_name")
        s.Append(",[ident_incr]=null,[ident_seed]=null")
        s.Append(",sxs.xml_collection_schema,sxs.xml_collection_name,cc_def=null,is_persisted=null")
        s.Append(",uses_ansi_trim=columnproperty(sc.object_id, sc.name,'UsesAnsiTrim'),st.data_type_has_default,sc.column_id")
        If Version > SQL2005_VN Then
            s.Append(",sc.is_sparse,sc.is_column_set,sc.is_filestream")
        End If
        If Version >= SQL2016_VN Then
            s.Append(",sc.generated_always_type,sc.is_hidden")
        End If
        s.Append(" from sys.columns sc join #tbl stb on stb.[object_id]=sc.[object_id]")
        s.Append(" join #types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id")
        s.Append(" left join #defs df on df.[object_id]=sc.default_object_id left join #rules rl on rl.[object_id]=sc.rule_object_id")
        s.Append(" left join #xmlsc sxs on sxs.xml_collection_id=sc.xml_collection_id")
        ' Identity and computed columns already came from the first two branches, so they are
        ' removed here to avoid duplicates.
        s.Append(" where sc.is_computed=0 and sc.is_identity=0")
        If v3.Length Then
            s.Append(v3)
        End If
        s.Append(" order by 1,2,sc.column_id")
        s.Append(" ")
        ' The order is schema, table and column_id. The drop batch from the start is appended, so
        ' #tbl, #types, #defs, #xmlsc and #rules are dropped after the select.
        s.Append(sql)
        sql = s.ToString

        Return sql
    End Function

End Class
