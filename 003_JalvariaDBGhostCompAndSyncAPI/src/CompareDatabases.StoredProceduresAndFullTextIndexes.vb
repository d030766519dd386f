' Builds and serves cached lookups of source stored-procedure definitions, full-text index
' definitions per catalog and table, and each table's temporal type on both servers. Source caches
' fill lazily when a read finds them empty, so the first fill decides their contents and later
' reads return the same dictionary whatever filter they pass. Keys take the form
' "[schema].[name]", lower-cased with ToLowerInvariant when comparison is case-insensitive, and
' callers must build their keys the same way. Full-text definitions are read in two passes: one
' row per indexed table, then one per indexed column, both narrowed by the catalog names held in
' the temp table #a.
Imports Jalvaria.DBGhost.Common

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Returns the cached source definition for one procedure, filling the whole cache unfiltered
    ''' if it is still empty. The key is lower-cased when comparison is case-insensitive, e.g.
    ''' schema "dbo" and name "GetOrders" give "[dbo].[getorders]". A name missing from the cache
    ''' makes Item throw KeyNotFoundException.
    ''' </summary>
    Friend Function GetSourceDatabaseStoredProcedureDefinition(ByVal Schema As String, ByVal ObjectName As String) As CompAndSync.SPProperties
        Dim strSPFullName As String
        Dim spProperties As CompAndSync.SPProperties
        If ComparisonIsCaseSensitive Then
            strSPFullName = "[" & Schema & "].[" & ObjectName & "]"
        Else
            strSPFullName = ("[" & Schema & "].[" & ObjectName & "]").ToLowerInvariant
        End If
        spProperties = SourceDatabaseStoredProcedureDefinitions(New List(Of CreateObjectScripts.SchemaObjectNameType)).Item(strSPFullName)
        Return spProperties
    End Function


    ''' <summary>
    ''' Fills only while the cache is empty, so Filter takes effect only on the first read and later
    ''' reads get whatever that fill produced.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseStoredProcedureDefinitions(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, CompAndSync.SPProperties)
        Get
            If g_dicStoredProcsSource.Count = 0 Then FillSourceStoredProcsDictionary(Filter)
            Return g_dicStoredProcsSource
        End Get
    End Property

    ''' <summary>
    ''' Maps every user table on either server to its temporal type on the source and on the target,
    ''' with NotExist marking the side where the table is absent. Each server is queried only from
    ''' the 2016 version up, because sys.tables has the temporal_type column only from SQL Server
    ''' 2016. If neither server qualifies, the dictionary is left empty.
    ''' </summary>
    Friend Sub FillTablesTypesInSourceAndTargetDictionary()
        Dim rdr As SqlClient.SqlDataReader = Nothing
        Try
            Dim sql = "select sch.name, so.[name], isnull(temporal_type,0) from sys.objects so " & _
                        "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
                        "join sys.tables sta on so.object_id = sta.object_id " & _
                        "where so.type='U'"
            Dim errMsg = String.Empty
            Dim fullTableName As String
            ' The comparer fixes how keys match: the default comparer is ordinal and
            ' case-sensitive, while InvariantCultureIgnoreCase lets "[dbo].[T]" and "[DBO].[t]"
            ' find the same entry.
            If Me.ComparisonIsCaseSensitive Then
                TablesTypesInSourceAndTargetDictionary = New Dictionary(Of String, TableTypeInSourceAndTarget)
            Else
                TablesTypesInSourceAndTargetDictionary = New Dictionary(Of String, TableTypeInSourceAndTarget)(StringComparer.InvariantCultureIgnoreCase)
            End If

            If mvarServerSourceMajorVersion >= SQL2016_VN Then
                ' The error text carries the failing SQL as well as the server's message.
                If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sql, errMsg, rdr) Then Throw New Exception(errMsg & (Environment.NewLine & ("Error while executing SQL: " & vbCrLf & sql)))
                Do While rdr.Read
                    ' The reader is closed before the throw so the connection can take the next
                    ' command. The Finally block would also close it.
                    If g_oUserSettings.StopProcessing Then
                        rdr.Close()
                        Throw New Exception("Stopped by request.")
                    End If
                    fullTableName = "[" & rdr.Item(0) & "].[" & rdr.Item(1) & "]"
                    Dim tableprop As New TableTypeInSourceAndTarget
                    tableprop.Source = CType(rdr.Item(2), TemporalType)
                    tableprop.Target = CompareDatabases.TemporalType.NotExist
                    ' The source pass runs first and only adds entries. Any table it has not seen
                    ' yet can therefore exist only on the target.
                    TablesTypesInSourceAndTargetDictionary.add(fullTableName, tableprop)
                Loop
                rdr.Close()
            End If
            If mvarServerTargetMajorVersion >= SQL2016_VN Then
                If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sql, errMsg, rdr) Then Throw New Exception(errMsg & (Environment.NewLine & ("Error while executing SQL: " & vbCrLf & sql)))
                Do While rdr.Read
                    If g_oUserSettings.StopProcessing Then
                        rdr.Close()
                        Throw New Exception("Stopped by request.")
                    End If
                    fullTableName = "[" & rdr.Item(0) & "].[" & rdr.Item(1) & "]"
                    ' A table found on both servers keeps its source type and gains its target
                    ' type. For example, a table that is temporal only on the target ends with
                    ' Source set to 0 by isnull and Target set to the target's type.
                    If TablesTypesInSourceAndTargetDictionary.ContainsKey(fullTableName) Then
                        Dim tableprop = TablesTypesInSourceAndTargetDictionary.Item(fullTableName)
                        tableprop.Target = CType(rdr.Item(2), TemporalType)
                        ' Writing the entry back after changing Target keeps the update in the
                        ' dictionary whether TableTypeInSourceAndTarget is a structure or a class.
                        TablesTypesInSourceAndTargetDictionary.item(fullTableName) = tableprop
                    Else
                        Dim tableprop As New TableTypeInSourceAndTarget
                        tableprop.Source = CompareDatabases.TemporalType.NotExist
                        tableprop.Target = CType(rdr.Item(2), TemporalType)
                        TablesTypesInSourceAndTargetDictionary.add(fullTableName, tableprop)
                    End If
                Loop
                rdr.Close()
            End If
        Finally
            ' Closes the reader when an exception or a stop request ended a loop early.
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then rdr.Close()
            End If
        End Try
    End Sub

    Private Sub FillSourceStoredProcsDictionary()
        FillSourceStoredProcsDictionary(New List(Of CreateObjectScripts.SchemaObjectNameType))
    End Sub

    ''' <summary>
    ''' Loads T-SQL procedure definitions first, then adds CLR procedures from 2005 servers onward.
    ''' That step is skipped while the task is database encryption. Last, it attaches extended
    ''' properties to the loaded entries.
    ''' </summary>
    Private Sub FillSourceStoredProcsDictionary(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType))
        If g_dicStoredProcsSource.Count = 0 Then
            g_dicStoredProcsSource = GetSPorUDFDefinitions(False, TSQL.Server.Source, Filter)
            If mvarServerSourceMajorVersion >= SQL2005_VN And Not CBool(g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase) Then
                ' With a filter, CLR procedures are looked up only when the T-SQL load found fewer
                ' entries than the filter named. For example, with three names and two found as
                ' T-SQL, every CLR definition is read into dicAux, and only the filtered names
                ' present there are copied.
                If Filter.Count Then
                    If g_dicStoredProcsSource.Count <> Filter.Count Then
                        Dim dicAux As New Dictionary(Of String, CompAndSync.SPProperties)
                        GetCLRSPDefinitions(String.Empty, String.Empty, TSQL.Server.Source, dicAux)
                        For Each schemaAndObjectName In Filter
                            Dim objectKey = ("[" & schemaAndObjectName.Schema & "].[" & schemaAndObjectName.ObjectName & "]")
                            ' Keys are lower-cased here by database case sensitivity, matching the
                            ' form used for the cache.
                            If Not Me.mvarDBIsCaseSensitive Then objectKey = objectKey.ToLowerInvariant
                            If dicAux.ContainsKey(objectKey) Then g_dicStoredProcsSource.Add(objectKey, dicAux.Item(objectKey))
                        Next
                    End If
                Else
                    ' Without a filter, all CLR procedure definitions go straight into the cache,
                    ' except on Azure, where this step is skipped.
                    If Me.ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then GetCLRSPDefinitions(String.Empty, String.Empty, TSQL.Server.Source, g_dicStoredProcsSource)
                End If
            End If
            ' Extended properties are read for every procedure. Properties of a procedure that is
            ' not in the cache, such as one excluded by the filter, are dropped. This step is
            ' skipped on Azure and when the cache is empty.
            If Not g_dicStoredProcsSource.Count = 0 And Not Me.ServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
                Dim sProc As String
                For Each procAndList As KeyValuePair(Of String, List(Of String)) In GetExtendedProperties(CompareDatabases.DatabaseObjectTypes.db_StoredProcedure, String.Empty, String.Empty)
                    sProc = IIf(Me.mvarDBIsCaseSensitive, procAndList.Key, procAndList.Key.ToLowerInvariant)
                    For Each extendedProperty In procAndList.Value
                        If g_dicStoredProcsSource.ContainsKey(sProc) Then g_dicStoredProcsSource.Item(sProc).ExtendedProperties.Add(extendedProperty)
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up a target full-text index by catalog and table. It reads the target cache directly
    ''' and never fills it, so that cache must already hold the catalog. A missing catalog or table
    ''' makes Item throw KeyNotFoundException.
    ''' </summary>
    Friend ReadOnly Property TargetDatabaseFullTextIndexDefinition(ByVal FTCatalog As String, ByVal Schema As String, ByVal TableName As String) As CompAndSync.FullTextIndexProperties
        Get
            ' Lower-casing comes first and bracket stripping second; because brackets have no
            ' case, the order does not change the result.
            If Not mvarDBIsCaseSensitive Then
                FTCatalog = FTCatalog.ToLowerInvariant
                Schema = Schema.ToLowerInvariant
                TableName = TableName.ToLowerInvariant
            End If

            ' Strips one enclosing pair of brackets so that "[Main]" and "Main" reach the same
            ' key. For example, "[Sales]" and "[Orders]" on a case-insensitive database give the
            ' table key "[sales].[orders]".
            If FTCatalog.StartsWith("[") And FTCatalog.EndsWith("]") Then
                FTCatalog = FTCatalog.Substring(1, FTCatalog.Length - 2)
            End If
            If Schema.StartsWith("[") And Schema.EndsWith("]") Then
                Schema = Schema.Substring(1, Schema.Length - 2)
            End If
            If TableName.StartsWith("[") And TableName.EndsWith("]") Then
                TableName = TableName.Substring(1, TableName.Length - 2)
            End If

            Dim strTable As String = "[" & Schema & "].[" & TableName & "]"
            Return g_dicFullTextsIndexesTarget(FTCatalog).Item(strTable)
        End Get
    End Property

    ''' <summary>
    ''' Same normalisation as the target lookup. The difference is that this reads through
    ''' SourceDatabaseFullTextIndexDefinitions, so an empty cache is first filled for all catalogs.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseFullTextIndexDefinition(ByVal FTCatalog As String, ByVal Schema As String, ByVal TableName As String) As CompAndSync.FullTextIndexProperties
        Get
            If Not mvarDBIsCaseSensitive Then
                FTCatalog = FTCatalog.ToLowerInvariant
                Schema = Schema.ToLowerInvariant
                TableName = TableName.ToLowerInvariant
            End If

            If FTCatalog.StartsWith("[") And FTCatalog.EndsWith("]") Then
                FTCatalog = FTCatalog.Substring(1, FTCatalog.Length - 2)
            End If
            If Schema.StartsWith("[") And Schema.EndsWith("]") Then
                Schema = Schema.Substring(1, Schema.Length - 2)
            End If
            If TableName.StartsWith("[") And TableName.EndsWith("]") Then
                TableName = TableName.Substring(1, TableName.Length - 2)
            End If

            Dim strTable As String = "[" & Schema & "].[" & TableName & "]"
            Return SourceDatabaseFullTextIndexDefinitions(New List(Of String)).Item(FTCatalog).Item(strTable)
        End Get
    End Property

    Friend ReadOnly Property SourceDatabaseFullTextIndexDefinitions(ByVal Filter As List(Of String)) As Dictionary(Of String, Dictionary(Of String, CompAndSync.FullTextIndexProperties))
        Get
            If g_dicFullTextsIndexesSource.Count = 0 Then
                FillSourceFullTextIndexDefinitions(Filter)
            End If
            Return g_dicFullTextsIndexesSource
        End Get
    End Property

    ''' <summary>
    ''' The guard repeats the property's emptiness check, so a call on a filled cache leaves it
    ''' unchanged.
    ''' </summary>
    Private Sub FillSourceFullTextIndexDefinitions(ByVal Filter As List(Of String))
        If g_dicFullTextsIndexesSource.Count = 0 Then
            g_dicFullTextsIndexesSource = GetFullTextIndexDefinitions(TSQL.Server.Source, Filter)
        End If
    End Sub

    ''' <summary>
    ''' Returns catalog name mapped to table key mapped to index properties, with each table's
    ''' column list filled by a second query. The temp tables live in the server session, so these
    ''' separate calls only see one another's #a, #ftc_cats and #ftc_catcols while they run on the
    ''' same session. The Finally block drops all of them again.
    ''' </summary>
    Private Function GetFullTextIndexDefinitions(ByVal Server As TSQL.Server, ByVal Filter As List(Of String)) As Dictionary(Of String, Dictionary(Of String, CompAndSync.FullTextIndexProperties))
        Dim rdr As SqlClient.SqlDataReader = Nothing
        ' Picks the version of whichever server is being read; every version branch below depends
        ' on it.
        Dim intServerVersion As Integer = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)
        Dim rResult As New Dictionary(Of String, Dictionary(Of String, CompAndSync.FullTextIndexProperties))
        Dim ftInfo As CompAndSync.FullTextIndexColumnInfo
        Dim FTIndxProps As New CompAndSync.FullTextIndexProperties
        Dim errMsg As String = String.Empty
        Try
            If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
            Dim strSQL As String
            Dim strTable As String
            Dim strCat As String
            ' Servers at the 2000 version or older first check whether full-text is enabled for
            ' the database, and return an empty result when it is not.
            If intServerVersion <= SQL2000_VN Then
                strSQL = "select isnull(DATABASEPROPERTY(db_name(),'IsFulltextEnabled'),0)"
                If Not mvarTSQL.ExecuteWithRs(Server, strSQL, errMsg, rdr) Then Throw New Exception(errMsg)
                rdr.Read()
                Dim blnFTEnabled As Boolean = rdr(0)
                rdr.Close()
                If Not blnFTEnabled Then Return rResult
            End If
            ' Drops any #a left behind earlier in this session, so that the select into can create
            ' it again.
            If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", errMsg) Then Throw New Exception(errMsg)
            Dim sb As New Text.StringBuilder
            ' #a first receives every catalog name, and the count that follows decides whether any
            ' index query runs.
            If intServerVersion >= SQL2005_VN Then
                sb.Append("select [name] into #a from sys.fulltext_catalogs")
            Else
                sb.Append("select [name] into #a from sysfulltextcatalogs")
            End If
            sb.AppendLine()
            sb.Append("select count(*) from #a")
            strSQL = sb.ToString
            If Not mvarTSQL.ExecuteWithRs(Server, strSQL, errMsg, rdr) Then Throw New Exception(errMsg)
            rdr.Read()
            Dim FTcatCount As Integer = rdr(0)
            rdr.Close()
            ' A non-empty filter rebuilds #a from its names.
            If Filter.Count Then
                    ' select into with "where 1=2" copies the column definition of the catalog
                    ' name but no rows, giving an empty #a for the filter names.
                    If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", errMsg) Then Throw New Exception(errMsg)
                    If intServerVersion >= SQL2005_VN Then
                        strSQL = "select [name] into #a from sys.fulltext_catalogs where 1=2"
                    Else
                        strSQL = "select [name] into #a from sysfulltextcatalogs where 1=2"
                    End If
                    If Not mvarTSQL.ExecuteNoRs(Server, strSQL, errMsg) Then Throw New Exception(errMsg)
                    FTcatCount = 0
                    sb.Length = 0
                    ' Inserts the names as "union all" selects in batches of 1000. For example,
                    ' 2500 names run as two statements of 1000 each, and the remaining 500 run
                    ' after the loop.
                    For Each cat In Filter
                        If FTcatCount = 0 Then
                            sb.Append("insert into #a([name])")
                        Else
                            sb.Append(" union all")
                        End If
                        ' Doubling single quotes keeps a name such as O'Brien inside the N''
                        ' literal.
                        sb.Append(" select N'" & cat.Replace("'", "''") & "'")
                        FTcatCount += 1
                        If FTcatCount = 1000 Then
                            strSQL = sb.ToString
                            If Not mvarTSQL.ExecuteNoRs(Server, strSQL, errMsg) Then Throw New Exception(errMsg)
                            sb.Length = 0
                            FTcatCount = 0
                        End If
                    Next
                    If sb.Length Then
                        strSQL = sb.ToString
                        If Not mvarTSQL.ExecuteNoRs(Server, strSQL, errMsg) Then Throw New Exception(errMsg)
                    End If
                    ' The count becomes the number of filter names whether or not those catalogs
                    ' exist. Unknown names simply match nothing in the joins below.
                    FTcatCount = Filter.Count
            End If
            ' With no catalogs, no index query runs and the empty dictionary is returned.
            If FTcatCount Then
                ' The index is unique, so a filter that repeats a name makes this statement fail,
                ' and the method throws.
                strSQL = "create unique clustered index ix on #a([name])"
                If Not mvarTSQL.ExecuteNoRs(Server, strSQL, errMsg) Then Throw New Exception(errMsg)
                If intServerVersion >= SQL2005_VN Then
                    ' One row per full-text index on 2005 servers and later, ordered by catalog,
                    ' schema and table. It includes the name of the unique key index and is
                    ' limited to the catalogs in #a.
                    strSQL = "select full_text_catalog_name=ftc.name,table_schema=schema_name(so.[schema_id]),table_name=so.name,fti.is_enabled,fti.change_tracking_state,key_index_name=si.name from sys.fulltext_catalogs ftc " & _
                    "join sys.fulltext_indexes fti on fti.fulltext_catalog_id=ftc.fulltext_catalog_id" & vbTab & _
                    "join sys.objects so on so.[object_id]=fti.[object_id] " & _
                    "join sys.indexes si on si.index_id=fti.unique_index_id and si.[object_id]=fti.[object_id] " & _
                    "join #a on #a.name=ftc.name " & _
                    "order by 1,2,3"
                Else
                    ' Older servers get table-level data from sp_help_fulltext_tables into
                    ' #ftc_cats. Change tracking is derived from object properties: 'O' when
                    ' tracking is off, 'M' when tracking is on but background update is off, and
                    ' 'A' otherwise.
                    If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#ftc_cats')is not null drop table #ftc_cats", errMsg) Then Throw New Exception(errMsg)
                    strSQL = "create table #ftc_cats(" & _
                        "TABLE_OWNER sysname," & _
                        "TABLE_NAME sysname," & _
                        "FULLTEXT_KEY_INDEX_NAME sysname," & _
                        "FULLTEXT_KEY_COLID int," & _
                        "FULLTEXT_INDEX_ACTIVE int," & _
                        "FULLTEXT_CATALOG_NAME sysname) " & _
                        "insert into #ftc_cats " & _
                        "exec sp_help_fulltext_tables " & _
                        "create clustered index ix on #ftc_cats([FULLTEXT_CATALOG_NAME]) " & _
                        "select full_text_catalog_name=ftc.FULLTEXT_CATALOG_NAME," & _
                        "table_schema=TABLE_OWNER," & _
                        "table_name=TABLE_NAME," & _
                        "is_enabled=FULLTEXT_INDEX_ACTIVE," & _
                        "change_tracking_state= case when objectproperty(object_id('['+ TABLE_OWNER +'].['+ TABLE_NAME +']'),'TableFulltextChangeTrackingOn')=0 then 'O' else " & _
                        "case when objectproperty(object_id('['+ TABLE_OWNER +'].['+ TABLE_NAME +']'),'TableFullTextBackgroundUpdateIndexOn')=0 then 'M' else 'A' end end," & _
                        "key_index_name=FULLTEXT_KEY_INDEX_NAME " & _
                        "from #ftc_cats ftc join #a on #a.name=ftc.FULLTEXT_CATALOG_NAME " & _
                        "order by 1,2,3"
                End If
                ' First pass: one entry per table under its catalog, each with a fresh empty
                ' column list that the second pass fills in.
                If Not mvarTSQL.ExecuteWithRs(Server, strSQL, errMsg, rdr) Then Throw New Exception(errMsg)
                Do While rdr.Read()
                    FTIndxProps.full_text_catalog_name = rdr("full_text_catalog_name")
                    If Me.mvarDBIsCaseSensitive Then
                        strCat = FTIndxProps.full_text_catalog_name
                    Else
                        strCat = FTIndxProps.full_text_catalog_name.ToLowerInvariant
                    End If
                    FTIndxProps.table_schema = rdr("table_schema")
                    FTIndxProps.table_name = rdr("table_name")
                    FTIndxProps.is_enabled = rdr("is_enabled")
                    FTIndxProps.change_tracking_state = rdr("change_tracking_state")
                    FTIndxProps.key_index_name = rdr("key_index_name")
                    FTIndxProps.column_list = New List(Of CompAndSync.FullTextIndexColumnInfo)
                    If Not rResult.ContainsKey(strCat) Then rResult.Add(strCat, New Dictionary(Of String, CompAndSync.FullTextIndexProperties))
                    strTable = "[" & FTIndxProps.table_schema & "].[" & FTIndxProps.table_name & "]"
                    If Not Me.mvarDBIsCaseSensitive Then strTable = strTable.ToLowerInvariant
                    ' Add throws if the same table key appears twice under one catalog.
                    rResult.Item(strCat).Add(strTable, FTIndxProps)
                Loop
                rdr.Close()
                If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
                ' The column pass runs only when the first pass found at least one index.
                If rResult.Count Then
                    If intServerVersion >= SQL2005_VN Then
                        ' The left join on the type column leaves ctype_name null for columns that
                        ' have no type column, and the reader below turns that null into an empty
                        ' string.
                        strSQL = "select full_text_catalog_name=ftc.name,table_schema=schema_name(so.[schema_id]),table_name=so.name,c_name=sc.name,ctype_name=sc1.name,[language]=ftl.name,lcid=ftic.language_id from sys.fulltext_catalogs ftc " & _
                        "join sys.fulltext_indexes fti on fti.fulltext_catalog_id=ftc.fulltext_catalog_id " & _
                        "join sys.objects so on so.[object_id]=fti.[object_id] " & _
                        "join sys.indexes si on si.index_id=fti.unique_index_id and si.[object_id]=fti.[object_id] " & _
                        "join sys.fulltext_index_columns ftic on ftic.[object_id]=fti.[object_id] " & _
                        "join sys.columns sc on sc.[object_id]=ftic.[object_id] and ftic.column_id=sc.column_id " & _
                        "join sys.fulltext_languages ftl on ftl.lcid=ftic.language_id " & _
                        "left join sys.columns sc1 on sc1.[object_id]=ftic.[object_id] and ftic.type_column_id=sc1.column_id " & _
                        "join #a on #a.name=ftc.name " & _
                        "order by 1,2,3,sc.column_id"
                    Else
                        ' The older path joins sp_help_fulltext_columns output to the #ftc_cats
                        ' table built in the first pass, and adds a unique index on owner and
                        ' table there. Both language and lcid are taken from FULLTEXT_LANGUAGE.
                        If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#ftc_catcols')is not null drop table #ftc_catcols", errMsg) Then Throw New Exception(errMsg)
                        strSQL = "create table #ftc_catcols(" & _
                            "TABLE_OWNER sysname," & _
                            "TABLE_ID int," & _
                            "TABLE_NAME sysname," & _
                            "FULLTEXT_COLUMN_NAME sysname," & _
                            "FULLTEXT_COLID int," & _
                            "FULLTEXT_BLOBTP_COLNAME sysname null," & _
                            "FULLTEXT_BLOBTP_COLID int," & _
                            "FULLTEXT_LANGUAGE sysname) " & _
                            "insert into #ftc_catcols " & _
                            "exec sp_help_fulltext_columns " & _
                            "create clustered index ix on #ftc_catcols([TABLE_OWNER],[TABLE_NAME]) " & _
                            "create unique nonclustered index ix2 on #ftc_cats([TABLE_OWNER],[TABLE_NAME]) " & _
                            "select full_text_catalog_name=ftc.FULLTEXT_CATALOG_NAME," & _
                            "table_schema=ftcc.TABLE_OWNER," & _
                            "table_name=ftcc.TABLE_NAME," & _
                            "c_name=ftcc.FULLTEXT_COLUMN_NAME," & _
                            "ctype_name=ftcc.FULLTEXT_BLOBTP_COLNAME," & _
                            "[language]=ftcc.FULLTEXT_LANGUAGE," & _
                            "lcid=ftcc.FULLTEXT_LANGUAGE from #ftc_cats ftc " & _
                            "join #ftc_catcols ftcc on ftc.TABLE_OWNER=ftcc.TABLE_OWNER and ftc.TABLE_NAME=ftcc.TABLE_NAME " & _
                            "join #a on #a.name=ftc.FULLTEXT_CATALOG_NAME " & _
                            "order by 1,2,3,ftcc.FULLTEXT_COLID"
                    End If
                    If Not mvarTSQL.ExecuteWithRs(Server, strSQL, errMsg, rdr) Then Throw New Exception(errMsg)
                    Do While rdr.Read()
                        FTIndxProps.full_text_catalog_name = rdr("full_text_catalog_name")
                        If Me.mvarDBIsCaseSensitive Then
                            strCat = FTIndxProps.full_text_catalog_name
                        Else
                            strCat = FTIndxProps.full_text_catalog_name.ToLowerInvariant
                        End If
                        FTIndxProps.table_schema = rdr("table_schema")
                        FTIndxProps.table_name = rdr("table_name")
                        strTable = "[" & FTIndxProps.table_schema & "].[" & FTIndxProps.table_name & "]"
                        If Not Me.mvarDBIsCaseSensitive Then strTable = strTable.ToLowerInvariant
                        ftInfo = New CompAndSync.FullTextIndexColumnInfo
                        ftInfo.column_name = rdr("c_name")
                        If IsDBNull(rdr("ctype_name")) Then
                            ftInfo.column_type_name = String.Empty
                        Else
                            ftInfo.column_type_name = rdr("ctype_name")
                        End If
                        ftInfo.language = rdr("language")
                        ftInfo.lcid = rdr("lcid")
                        ' Each column is appended to the entry made in the first pass. Both passes
                        ' apply the same catalog joins and key forms, so the entry is found; a row
                        ' without one would make Item throw.
                        rResult.Item(strCat).Item(strTable).column_list.Add(ftInfo)
                    Loop
                    rdr.Close()
                    If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
                End If
            End If
            Return rResult
        Finally
            ' Cleanup runs on success, on error and on a stop request. The Boolean results of the
            ' drops are ignored, so a failed drop does not hide an exception that is already
            ' propagating.
            If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                rdr.Close()
            End If
            mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", errMsg)
            If intServerVersion < SQL2005_VN Then
                mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#ftc_cats')is not null drop table #ftc_cats", errMsg)
                mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#ftc_catcols')is not null drop table #ftc_catcols", errMsg)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fetches the index properties from the source or target cache, normalising names as those
    ''' lookups do. It then hands them to the overload that builds the statements from the
    ''' properties.
    ''' </summary>
    Friend Function GetFullTextIndexCreateStatements(ByVal ftCatalog As String, ByVal Schema As String, ByVal TableName As String, ByVal server As TSQL.Server) As String()
        Dim ftIndex As CompAndSync.FullTextIndexProperties
        If server = TSQL.Server.Source Then
            ftIndex = Me.SourceDatabaseFullTextIndexDefinition(ftCatalog, Schema, TableName)
        Else
            ftIndex = Me.TargetDatabaseFullTextIndexDefinition(ftCatalog, Schema, TableName)
        End If
        Return GetFullTextIndexCreateStatements(ftIndex)
    End Function


End Class
