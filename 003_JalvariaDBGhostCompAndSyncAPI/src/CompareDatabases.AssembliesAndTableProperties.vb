' Reads CLR assembly definitions and table properties from the source or target database through
' mvarTSQL, and builds the SQL that selects a table's key columns. GetAssemblies puts assembly
' names in the temp table #a, or replaces them with the caller's filter names, then joins #a to
' the assembly files and groups the file rows into one AssemblyProperties per name. On the source
' side that dictionary is kept in g_dicAssembliesSource and returned by later calls.
' GetTableKeyColumnsSQL produces a batch that picks one unique index into @key and then lists its
' columns; Get_RowsKeyColumnsOnly runs that batch on the source and turns the columns into a
' select that renders dates and floating values as text. Source table properties load lazily into
' g_dicTablesSource on first access, while target properties are queried again through
' GetTableProperties on every call.
Partial Friend Class CompareDatabases

#Region " Hunt and Gather "
    ''' <summary>
    ''' Returns assemblies keyed by name, lowercased unless ComparisonIsCaseSensitive. An empty
    ''' Filter means every assembly the first query finds. Each step depends on #a staying visible
    ''' across separate ExecuteNoRs and ExecuteWithRs calls for the same Server. Any failed SQL step
    ''' throws with the server's error text.
    ''' </summary>
    Friend Function GetAssemblies(ByVal Server As TSQL.Server, ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.AssemblyProperties)
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim vsErrorMessage As String = String.Empty

        Try
            ' A cache with entries short-circuits all queries. An empty cache counts as not
            ' loaded, so a database with no assemblies is queried again on each call.
            If Server = TSQL.Server.Source Then
                If g_dicAssembliesSource.Count Then
                    Return g_dicAssembliesSource
                End If
            Else
                If g_dicAssembliesTarget.Count Then
                    Return g_dicAssembliesTarget
                End If
            End If

            Dim vsFileName As String
            Dim vbIsSameAssembly As Boolean
            Dim vsbObjectText As New System.Text.StringBuilder
            Dim vtAssembly As CompAndSync.AssemblyProperties = Nothing
            Dim vdAssemblies As New Dictionary(Of String, CompAndSync.AssemblyProperties)
            Dim vlFilterSize As Integer
            Dim vsSql As String

            vsbObjectText.Append("select name into #a from sys.assemblies")
            ' The is_user_defined predicate is only added when that server's version is at least
            ' SQL2008_VN. Older servers take every row of sys.assemblies.
            If (Server = TSQL.Server.Source And mvarTSQL.SourceServerVersion >= SQL2008_VN) _
            Or (Server = TSQL.Server.Target And mvarTSQL.TargetServerVersion >= SQL2008_VN) Then
                vsbObjectText.Append(" where is_user_defined=1")
            End If
            vsbObjectText.AppendLine()
            ' This count seeds vlFilterSize, which later decides whether the detail query runs.
            ' Zero names returns an empty dictionary.
            vsbObjectText.Append("select count(*) from #a")

            vsSql = vsbObjectText.ToString

            If Not mvarTSQL.ExecuteWithRs(Server, vsSql, vsErrorMessage, rs) Then
                Throw New Exception(vsErrorMessage)
            End If

            ' Read's result is not checked because count(*) without grouping always yields one
            ' row.
            rs.Read()
            vlFilterSize = CInt(rs(0))
            rs.Close()

            ' A non-empty Filter replaces the name list. Example: with 12 assemblies, a Filter
            ' of 3 names replaces the list.
            If Filter.Count Then
                ' #a is dropped and recreated empty, where 1=2 copying the column shape of
                ' sys.assemblies.name, so the filter names land in a column of the same type.
                If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", vsErrorMessage) Then
                    Throw New Exception(vsErrorMessage)
                End If
                vsSql = "select name into #a from sys.assemblies where 1=2"
                If Not mvarTSQL.ExecuteNoRs(Server, vsSql, vsErrorMessage) Then
                    Throw New Exception(vsErrorMessage)
                End If
                vlFilterSize = 0
                vsbObjectText.Length = 0
                ' Names go into insert statements of at most 1000 union all selects, with embedded
                ' quotes doubled. For example, 2500 names give inserts of 1000 and 1000 inside the
                ' loop and 500 flushed after it.
                For Each vsFileName In Filter
                    If vlFilterSize = 0 Then
                        vsbObjectText.Append("insert into #a([name])")
                    Else
                        vsbObjectText.Append(" union all")
                    End If
                    vsbObjectText.Append(" select N'" & vsFileName.Replace("'", "''") & "'")
                    vlFilterSize += 1
                    If vlFilterSize = 1000 Then
                        vsSql = vsbObjectText.ToString
                        If Not mvarTSQL.ExecuteNoRs(Server, vsSql, vsErrorMessage) Then
                            Throw New Exception(vsErrorMessage)
                        End If
                        vsbObjectText.Length = 0
                        vlFilterSize = 0
                    End If
                Next

                ' Sends the final partial batch. The builder is empty when Filter.Count is an
                ' exact multiple of 1000, so nothing is sent.
                If vsbObjectText.Length Then
                    vsSql = vsbObjectText.ToString
                    If Not mvarTSQL.ExecuteNoRs(Server, vsSql, vsErrorMessage) Then Throw New Exception(vsErrorMessage)
                End If
                ' Resets vlFilterSize to the total number of names rather than the last batch
                ' size, so the detail query runs whenever Filter is non-empty.
                vlFilterSize = Filter.Count
            End If

            If vlFilterSize Then
                ' Because the index is unique, duplicate names in Filter make this statement fail
                ' and the function throws.
                vsSql = "create unique clustered index ix on #a([name])"
                If Not mvarTSQL.ExecuteNoRs(Server, vsSql, vsErrorMessage) Then
                    Throw New Exception(vsErrorMessage)
                End If

                ' Returns one row per assembly file. Ordering by assembly name and then file_id
                ' keeps each assembly's files adjacent, which the grouping loop below depends on.
                vsSql = "select filename=saf.[name]" & _
                        ",sa.is_visible" & _
                        ",sa.[name]" & _
                        ",owner=user_name(sa.principal_id)" & _
                        ",sa.permission_set" & _
                        ",saf.[content]" & _
                        " from sys.assemblies sa" & _
                        " join sys.assembly_files saf" & _
                        " on saf.assembly_id=sa.assembly_id" & _
                        " join #a on #a.name=sa.name" & _
                        " order by sa.[name],saf.[file_id]"

                If Not mvarTSQL.ExecuteWithRs(Server, vsSql, vsErrorMessage, rs) Then
                    Throw New Exception(vsErrorMessage)
                End If


                ' With no matching rows the empty dictionary is returned before the cache
                ' assignment, so nothing is cached.
                If Not rs.HasRows Then
                    Return vdAssemblies
                End If

                'first iteration
                vtAssembly.FileNames = New String(0) {}
                vtAssembly.FileContents = New Collection

                ' vtAssembly gathers rows while the name repeats and is added to the dictionary
                ' when a new name arrives. vbIsSameAssembly is False only on the first row, so
                ' nothing is added then. Example: rows A/f1, A/f2, B/f1 give A the FileNames
                ' {f1,f2} when B arrives, and B is added after the loop.
                While rs.Read
                    vsFileName = CStr(rs("name"))
                    If vbIsSameAssembly Then
                        'avoid adding the same assemblies twice
                        If Not vsFileName = vtAssembly.Name Then
                            vdAssemblies.Add(CStr(IIf(ComparisonIsCaseSensitive, vtAssembly.Name, vtAssembly.Name.ToLowerInvariant)), vtAssembly)
                            vtAssembly.FileNames = New String(0) {}
                            vtAssembly.FileContents = New Collection
                        Else
                            ' For another file of the same assembly FileNames grows by one slot,
                            ' which receives the file name below.
                            ReDim Preserve vtAssembly.FileNames(UBound(vtAssembly.FileNames) + 1)
                        End If
                    End If
                    ' Assembly-level fields are rewritten on every row with the same joined
                    ' values. Only FileContents and FileNames build up per file, in the same index
                    ' order.
                    vtAssembly.Name = vsFileName
                    vtAssembly.AUTHORIZATION = CStr(rs("owner"))
                    vtAssembly.Visibility = CBool(rs("is_visible"))
                    vtAssembly.PermissionSet = CByte(rs("permission_set"))
                    vtAssembly.extended_properties = New List(Of String)
                    Dim arrcontents(UBound(CType(rs("content"), Byte()))) As Byte
                    arrcontents = CType(rs("content"), Byte())
                    vtAssembly.FileContents.Add(arrcontents)
                    vtAssembly.FileNames(UBound(vtAssembly.FileNames)) = CStr(rs("filename"))
                    vbIsSameAssembly = True
                End While
                rs.Close()
                ' Adds the last assembly, which HasRows guarantees was filled. A key already in
                ' the dictionary makes Add throw.
                vdAssemblies.Add(CStr(IIf(ComparisonIsCaseSensitive, vtAssembly.Name, vtAssembly.Name.ToLowerInvariant)), vtAssembly)

                ' Only the source side gets extended properties merged in and is stored in
                ' g_dicAssembliesSource. The target result is returned without being cached here.
                If Server = TSQL.Server.Source Then
                    If Not g_oUserSettings.ExcludeExtendedProperties Then
                        For Each vtKvp As KeyValuePair(Of String, List(Of String)) In Me.GetExtendedProperties(DatabaseObjectTypes.db_Assembly, String.Empty, String.Empty, String.Empty)
                            ' Extended-property names follow mvarDBIsCaseSensitive for
                            ' lowercasing, and entries with no matching assembly key are skipped.
                            vsFileName = CStr(IIf(mvarDBIsCaseSensitive, vtKvp.Key, vtKvp.Key.ToLowerInvariant))
                            If vdAssemblies.ContainsKey(vsFileName) Then vdAssemblies(vsFileName).extended_properties.AddRange(vtKvp.Value)
                        Next
                    End If
                    g_dicAssembliesSource = vdAssemblies
                End If
            End If

            Return vdAssemblies
        Finally
            ' Runs on every exit, including the early cache returns. There #a was never created
            ' and the object_id guard makes the drop a no-op. The drop's result is not checked.
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
            mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", vsErrorMessage)
        End Try
    End Function

    
    ''' <summary>
    ''' Returns "(CONTENT [schema].[collection]) " with a trailing space for a typed xml column. It
    ''' returns an empty string when no row matches or when the lookup query reports failure, and
    ''' does not throw in that case.
    ''' </summary>
    Friend Function GetXMLSchemaCollectionForColumn(ByVal sSchema As String, ByVal sTableName As String, ByVal sColumnName As String, ByRef RunOnServer As TSQL.Server) As String
        '(CONTENT [schema].[collection])
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim vsErrorMessage As String = String.Empty

        Try
            GetXMLSchemaCollectionForColumn = String.Empty
            Dim vsSQL As String

            vsSQL = "select schema_name(xsc.[schema_id]),xsc.[name]"
            vsSQL = vsSQL & " from sys.columns sc"
            vsSQL = vsSQL & " join sys.xml_schema_collections xsc on xsc.xml_collection_id = sc.xml_collection_id"
            ' The inner join yields a row only when the column's xml_collection_id matches a
            ' schema collection. Quotes are doubled inside the literals, and object_id resolves
            ' the bracketed two-part name.
            vsSQL = vsSQL & " where sc.[name] = '" & Replace(sColumnName, "'", "''") & "' and sc.[object_id] = object_id('[" & Replace(sSchema, "'", "''") & "].[" & Replace(sTableName, "'", "''") & "]')"

            If mvarTSQL.ExecuteWithRs(RunOnServer, vsSQL, vsErrorMessage, rs) Then
                If rs.HasRows Then
                    rs.Read()
                    'Return with these simple quotes to support DBGhost normalization routine for procs, views and functions
                    GetXMLSchemaCollectionForColumn = "(CONTENT [" & rs.Item(0) & "].[" & rs.Item(1) & "]) "
                End If
                rs.Close()
            End If
        Finally
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with CalledFromAddKeyToAidDataInsert False, so the identity column is unioned in
    ''' unless the table's rules ignore identity.
    ''' </summary>
    Private Function GetTableKeyColumnsSQL(ByVal TableSchema As String, ByVal TableName As String, ByVal DBVersion As Integer) As String
        GetTableKeyColumnsSQL = GetTableKeyColumnsSQL(TableSchema, TableName, DBVersion, False)
    End Function

    Friend Function GetTableKeyColumnsSQL(ByVal TableSchema As String, ByVal TableName As String, _
                                            ByVal DBVersion As Integer, ByVal CalledFromAddKeyToAidDataInsert As Boolean) As String
        'Returns TSQL statements to select key columns from the database.

        'read the keyname first to make it simpler to parse the result set
        Dim vsbKeySQL As New System.Text.StringBuilder
        Dim vbIgnoreIdentityColumn As Boolean

        vbIgnoreIdentityColumn = False
        ' This is True only when both the global setting and the table's own rule ask to ignore
        ' identity. It drops identity from the index ranking and skips the identity union.
        vbIgnoreIdentityColumn = IgnoreIdentityColumnSettingForTable(TableSchema, TableName)

        With vsbKeySQL
            .Append("declare @key sysname,@table_id int")
            .Append(" set @table_id=object_id('[" & Replace(TableSchema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')")

            ' At or below SQL2000_VN the batch uses the compatibility views sysindexes, syscolumns
            ' and systypes; newer servers use the sys catalog views.
            If DBVersion <= SQL2000_VN Then
                .Append("select top 1")
                .Append(" @key=name")
                .Append(" from")
                .Append("(")
                .Append("select")
                .Append(" si.[name]")
                .Append(",IsIdentity=columnproperty(sc.[id],sc.[name],'IsIdentity')")
                .Append(",IsClustered=indexproperty(si.id,si.name,'IsClustered')")
                ' IsPkUq ranks a primary key 2, a unique constraint 1 and a plain unique index 0.
                ' Rows are per index column, so ordering by IsIdentity desc first favours any
                ' index containing an identity column over a primary key without one.
                .Append(",IsPkUq=case so.xtype when 'PK' then 2 when 'UQ' then 1 else 0 end")
                .Append(" from")
                .Append(" sysindexes si")
                .Append(" left join sysobjects so on si.[id]=so.parent_obj and so.name=si.name")
                .Append(" join sysindexkeys ik on ik.[id]=si.[id] and ik.indid=si.indid")
                .Append(" join syscolumns sc on sc.[id]=ik.[id] and sc.colid=ik.colid")
                .Append(" where")
                .Append(" indexproperty(si.id,si.name,'IsUnique')=1")
                .Append(" and si.id=@table_id")
                .Append(")r")

                ' The insert-aid call and the default case share one ordering. They differ only in
                ' whether the identity union is appended below.
                If CalledFromAddKeyToAidDataInsert Then
                    .Append(" order by IsIdentity desc,IsPkUq desc,IsClustered desc")
                ElseIf vbIgnoreIdentityColumn Then
                    .Append(" order by IsPkUq desc,IsClustered desc")
                Else
                    .Append(" order by IsIdentity desc,IsPkUq desc,IsClustered desc")
                End If

                .Append(" select")
                .Append(" c_name = sc.[name]")
                .Append(",physical_data_type=st.[name]")

                If DBVersion = SQL2000_VN Then
                    .Append(",collation=isnull(sc.collation,'')")
                End If

                .Append(",is_computed=sc.iscomputed")
                .Append(" from")
                .Append(" sysindexes si")
                .Append(" join sysindexkeys ik on si.[id]=ik.[id] and ik.indid=si.indid")
                .Append(" join syscolumns sc on sc.[id]=ik.[id] and sc.colid=ik.colid")
                .Append(" join systypes st on st.xtype=sc.xtype and st.xusertype=sc.xusertype")
                .Append(" where")
                .Append(" si.[id]=@table_id")
                .Append(" and si.[name]=@key")

                ' The insert-aid call gets key columns only, and ignore-identity also skips the
                ' union. Otherwise UNION adds the identity column, and because UNION removes
                ' duplicates an identity column already in the key appears once.
                If CalledFromAddKeyToAidDataInsert Then
                    'do not add the column set just yet
                ElseIf vbIgnoreIdentityColumn Then
                    GoTo after_add_key
                Else
                    .Append(" union")
                    .Append(" select")
                    .Append(" c_name = sc.[name]")
                    .Append(",physical_data_type=st.[name]")
                    If DBVersion = SQL2000_VN Then
                        .Append(",collation=isnull(sc.collation,'')")
                    End If
                    .Append(",is_computed=sc.iscomputed")
                    .Append(" from")
                    .Append(" syscolumns sc")
                    .Append(" join systypes st on st.xtype=sc.xtype and st.xusertype=sc.xusertype")
                    .Append(" where")
                    .Append(" sc.[id]=@table_id")
                    .Append(" and columnproperty(sc.[id],sc.[name],'IsIdentity')=1")
                End If

after_add_key:

            Else
                ' Same ranking with catalog-view flags. Ordering si.[type] ascending puts a
                ' clustered index (type 1) before a nonclustered one (type 2).
                .Append("select top 1")
                .Append(" @key=si.[name]")
                .Append(" from")
                .Append(" sys.indexes si")
                .Append(" join sys.index_columns ic on ic.[object_id]=si.[object_id] and si.index_id=ic.index_id")
                .Append(" join sys.columns sc on sc.[object_id]=ic.[object_id] and sc.column_id=ic.column_id")
                .Append(" where")
                .Append(" si.is_unique = 1")
                .Append(" and si.[object_id]=@table_id")

                If CalledFromAddKeyToAidDataInsert Then
                    .Append(" order by sc.is_identity desc,si.is_primary_key desc,si.is_unique_constraint desc,si.[type]")
                ElseIf vbIgnoreIdentityColumn Then
                    .Append(" order by si.is_primary_key desc,si.is_unique_constraint desc,si.[type]")
                Else
                    .Append(" order by sc.is_identity desc,si.is_primary_key desc,si.is_unique_constraint desc,si.[type]")
                End If


                .Append(" select")
                .Append(" c_name = sc.[name]")
                .Append(",physical_data_type=st.[name]")
                ' isnull turns the null collation of non-character columns into an empty string.
                .Append(",collation=isnull(sc.collation_name,'')")
                .Append(",sc.is_computed")
                .Append(" from")
                .Append(" sys.indexes kc")
                .Append(" join sys.index_columns ic on ic.[object_id]=kc.[object_id] and kc.index_id=ic.index_id")
                .Append(" join sys.columns sc on sc.[object_id]=ic.[object_id] and sc.column_id=ic.column_id")
                .Append(" join sys.types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id")
                .Append(" where")
                .Append(" kc.[object_id]=@table_id")
                .Append(" and kc.[name]=@key")

                ' Both branches jump past the union, so these callers receive only the chosen
                ' index's columns.
                If CalledFromAddKeyToAidDataInsert Then
                    'do not add the column set just yet
                    GoTo after_add_key_300
                ElseIf vbIgnoreIdentityColumn Then
                    GoTo after_add_key_300
                Else
                    .Append(" union")
                    .Append(" select")
                    .Append(" c_name=sc.[name]")
                    .Append(",physical_data_type=st.[name]")
                    .Append(",collation=isnull(sc.collation_name,'')")
                    .Append(",sc.is_computed")
                    .Append(" from")
                    .Append(" sys.columns sc")
                    .Append(" join sys.types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id")
                    .Append(" where")
                    .Append(" sc.object_id=@table_id")
                    .Append(" and sc.is_identity=1")
                End If
after_add_key_300:
            End If

            ' The text is only built here; Get_RowsKeyColumnsOnly and other callers execute it.
            Return .ToString
        End With
    End Function

    ''' <summary>
    ''' Returns False when GetDataTableRules finds no rule for the table; otherwise both the global
    ''' and the per-table flag must be True.
    ''' </summary>
    Private Function IgnoreIdentityColumnSettingForTable(ByVal TableSchema As String, ByVal TableName As String) As Boolean
        'Get the IgnoreIdentityColumn setting for the passed Table
        Dim vtDTRule As CompAndSync.DataComparisonOptionsForTables = Nothing

        If Not g_oUserSettings.GetDataTableRules(TableSchema, TableName, g_oCompareDatabases.ComparisonIsCaseSensitive, vtDTRule) Then
            Return False
        Else
            Return g_oUserSettings.IgnoreIdentityColumn And vtDTRule.IgnoreIdentityColumn
        End If
    End Function

    ''' <summary>
    ''' Runs the key-column batch on the source, using the source major version, and turns each
    ''' returned column into a select item. It then appends the table and an optional where clause.
    ''' Example: key columns Id int and Created datetime give "select
    ''' [Id],[Created]=convert(varchar(33),[Created],126) from [dbo].[T]".
    ''' </summary>
    Private Function Get_RowsKeyColumnsOnly(ByVal schema As String, ByVal TableName As String, ByVal InTarget As Boolean, ByVal filter As String) As String
        'this function returns a query that bring the table out "all keyed up"

        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim vsErrorMessage As String = String.Empty

        Try
            Dim vsTSQL As String
            Dim vsColumn As String
            Dim vsSql As New System.Text.StringBuilder

            vsTSQL = GetTableKeyColumnsSQL(schema, TableName, mvarServerSourceMajorVersion)
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, vsTSQL, vsErrorMessage, rs) Then
                Throw New Exception(vsErrorMessage)
            End If

            With vsSql
                .Append("select ")

                Do While rs.Read
                    vsColumn = CStr(rs("c_name"))
                    If rs("physical_data_type") = "sql_variant" Then
                        'if this FK has a sql_variant datatype carefully 
                        'select the column to avoid ORDER BY disaster
                        'BUT make sure the column name is still the same
                        'BUT make sure the first column is a varbinary(8000)
                        .Append("[" & vsColumn & "]=convert(varbinary(8000),[" & vsColumn & "])" & ",")

                    ElseIf _
                    rs("physical_data_type") = "datetime" Or _
                    rs("physical_data_type") = "smalldatetime" Or _
                    rs("physical_data_type") = "date" Or _
                    rs("physical_data_type") = "datetime2" Or _
                    rs("physical_data_type") = "datetimeoffset" Then
                        'need to convert date values to a format that
                        'makes the order by consistant across servers
                        .Append("[" & vsColumn & "]=convert(varchar(33),[" & vsColumn & "],126)" & ",")

                    ElseIf rs("physical_data_type") = "real" Then
                        'need to convert float values to ensure that 
                        'precision is not lost, SQL Server takes extreme measures
                        'to prevent the display of float values in their 
                        'native scientific format.
                        'Damn lossy you useless bastards
                        .Append("[" & vsColumn & "]=ltrim(str([" & vsColumn & "],400,8))" & ",")

                    ElseIf rs("physical_data_type") = "float" Then
                        ' Float gets 16 decimals where real gets 8. str pads its result to the
                        ' left inside width 400 and ltrim removes the padding, so 0.1 becomes
                        ' "0.1000000000000000".
                        .Append("[" & vsColumn & "]=ltrim(str([" & vsColumn & "],400,16))" & ",")

                    Else
                        ' Other types are selected unchanged. Every branch ends with a comma,
                        ' which is trimmed after the loop.
                        .Append("[" & vsColumn & "]," & "")
                    End If
                Loop
                rs.Close()

                'if there is one 
                'chop off the last comma in the select list
                .Length = .Length - 1

                .Append(" from " & "[" & schema & "].[" & TableName & "]")

                ' filter is appended verbatim after "where", so it must be a valid T-SQL predicate
                ' for this table.
                If Not String.IsNullOrEmpty(filter) Then
                    .Append(" where " & filter)
                End If

                Get_RowsKeyColumnsOnly = .ToString

            End With
        Finally
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
        End Try
    End Function
#End Region

#Region " Table properties "
    ''' <summary>
    ''' Keys use the "[schema].[table]" form, lowercased unless mvarDBIsCaseSensitive. Reading
    ''' SourceTableProperties may trigger the full source load.
    ''' </summary>
    Friend Function SourceTablePropertiesExists(ByVal Schema As String, ByVal TableName As String) As Boolean
        Dim vsKey As String = CStr(IIf(mvarDBIsCaseSensitive, "[" & Schema & "].[" & TableName & "]", ("[" & Schema & "].[" & TableName & "]").ToLowerInvariant))
        Return SourceTableProperties.ContainsKey(vsKey)
    End Function

    ''' <summary>
    ''' A table that is not found yields a new TableProperties with property_retrieve_failed set
    ''' rather than Nothing, so callers test that flag.
    ''' </summary>
    Friend Function GetSourceTableProperties(ByVal Schema As String, ByVal TableName As String) As CompAndSync.TableProperties
        Dim vsKey As String = CStr(IIf(mvarDBIsCaseSensitive, "[" & Schema & "].[" & TableName & "]", ("[" & Schema & "].[" & TableName & "]").ToLowerInvariant))
        Dim vtProperty As New CompAndSync.TableProperties

        If SourceTablePropertiesExists(Schema, TableName) Then
            vtProperty = SourceTableProperties.Item(vsKey)
        Else
            vtProperty.property_retrieve_failed = True
        End If
        Return vtProperty
    End Function

    ''' <summary>
    ''' Nothing is cached on the target side. Each call queries GetTableProperties with a one-entry
    ''' list naming just this table.
    ''' </summary>
    Friend Function GetTargetTableProperties(ByVal Schema As String, ByVal TableName As String) As CompAndSync.TableProperties
        Dim vsKey As String = CStr(IIf(mvarDBIsCaseSensitive, "[" & Schema & "].[" & TableName & "]", ("[" & Schema & "].[" & TableName & "]").ToLowerInvariant))
        Dim vtProperty As New CompAndSync.TableProperties
        Dim vlObjects As New List(Of CreateObjectScripts.SchemaObjectNameType)
        Dim vtObject As CreateObjectScripts.SchemaObjectNameType
        Dim vdTarget As Dictionary(Of String, CompAndSync.TableProperties)

        vtObject.Schema = Schema
        vtObject.ObjectName = TableName
        vlObjects.Add(vtObject)
        vdTarget = GetTableProperties(vlObjects, TSQL.Server.Target)

        If vdTarget.ContainsKey(vsKey) Then
            vtProperty = vdTarget.Item(vsKey)
        Else
            vtProperty.property_retrieve_failed = True
        End If

        Return vtProperty
    End Function

    ''' <summary>
    ''' Loads g_dicTablesSource on first read. An empty result makes every later read query the
    ''' source again.
    ''' </summary>
    Friend ReadOnly Property SourceTableProperties() As Dictionary(Of String, CompAndSync.TableProperties)
        Get
            If g_dicTablesSource.Count = 0 Then
                Me.FillSourceTablesDictionary()
            End If
            Return g_dicTablesSource
        End Get
    End Property

    ''' <summary>
    ''' Every access runs GetTableProperties on the target with an empty list, as the parameterless
    ''' source fill also does, and returns a new dictionary.
    ''' </summary>
    Friend ReadOnly Property TargetTableProperties() As Dictionary(Of String, CompAndSync.TableProperties)
        Get
            Return GetTableProperties(New List(Of CreateObjectScripts.SchemaObjectNameType), TSQL.Server.Target)
        End Get
    End Property

    Private Sub FillSourceTablesDictionary()
        Me.FillSourceTablesDictionary(New List(Of CreateObjectScripts.SchemaObjectNameType))
    End Sub

    ''' <summary>
    ''' Replaces g_dicTablesSource entirely. After a filtered fill the lazy property will not reload
    ''' the other tables unless the dictionary is empty.
    ''' </summary>
    Friend Sub FillSourceTablesDictionary(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType))
        g_dicTablesSource = GetTableProperties(Filter, TSQL.Server.Source)
    End Sub
#End Region
End Class
