' Reads schema metadata from the source or target SQL Server through mvarTSQL and turns the result
' rows into dictionaries keyed by bracketed "[schema].[name]" strings, which are lower-cased when
' comparisons ignore case. Table column metadata is rebuilt on every call, with the SQL text
' chosen by server version and edition, and for pre-2005 servers the computed-column and default
' text that arrives over several rows is joined. Sequences and source user-defined data types are
' cached in module-level dictionaries in GlobalsAndUtilsModule, filled on first use and returned
' as they are afterwards. Source-side extended properties are merged into those entries when the
' cache is filled. The single-object getters build the same bracketed key and index into these
' dictionaries, so they depend on the key format matching the loaders.
Imports System.Data.SqlClient


Partial Friend Class CompareDatabases

#Region "get table metadata, to get everything that is NOT identity, rowguidcol, def, check, or computed"

    ''' <summary>
    ''' Returns table key to column key to ColumnProperties for one server. Rows are grouped by
    ''' "[schema].[tblname]", and column keys are the column name; both are lower-cased when
    ''' mvarDBIsCaseSensitive is False. For example, dbo.Orders column Id on a case-insensitive
    ''' database is stored under "[dbo].[orders]" then "id". If the query fails, an exception
    ''' carrying the server's error text is thrown, and the Finally block still runs.
    ''' </summary>
    Private Function GetTableMetaData(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TableName As String, _
                                      ByVal Columns() As String, ByVal ExcludeColumns As Boolean, _
                                      ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) _
            As Dictionary(Of String, Dictionary(Of String, ColumnProperties)) 'dic key is tbl name, the other key is column names, and the object is column info
        'returns a dictionary, with the key being table name, and contains all columns for each table
        Dim srResults As SqlDataReader = Nothing
        Dim strSQL As String
        Dim strError As String = String.Empty
        ' Only the 2005+ and 2000 SQL builders receive this flag. When it comes back True, the
        ' Finally block drops temp table #a on the same server.
        Dim bTempTable As Boolean
        ' Ordinal counter per table: reset to 1 on a table's first row and incremented on each
        ' later row, so columns are numbered in the order the query returns them.
        Dim i As Integer
        Dim dColMetaDataAll As Dictionary(Of String, Dictionary(Of String, ColumnProperties)) 'this is the final dictionary
        Dim dColMetaData As Dictionary(Of String, ColumnProperties) 'this is the per table dictionary
        Dim colData As ColumnProperties
        ' On pre-2005 servers, holds the already-stored entry for a column whose text arrives
        ' split over more than one row.
        Dim colDataPrev As ColumnProperties
        ' Names the Azure filter accepts. It stays empty on other editions, and an empty map means
        ' every returned row is kept.
        Dim dCaseSensitiveMap As Dictionary(Of String, Integer)

        Try
            ' Both values are read from whichever side Server names, so version checks below apply
            ' to that server only.
            Dim version As Integer = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)
            Dim edition As TSQL.ServerEdition = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerEdition, mvarTSQL.TargetServerEdition)
            Dim flag As Boolean

            dColMetaDataAll = New Dictionary(Of String, Dictionary(Of String, ColumnProperties))

            ' The map's comparer follows ComparisonIsCaseSensitive, so on Azure "[DBO].[X]" in the
            ' filter matches a row for dbo.x when comparisons ignore case.
            If Me.ComparisonIsCaseSensitive Then
                dCaseSensitiveMap = New Dictionary(Of String, Integer)
            Else
                dCaseSensitiveMap = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If

            If version >= SQL2005_VN Then
                If edition = TSQL.ServerEdition.SQLAzure Then
                    strSQL = GetTableMetaDataSQL_Azure(version, Server, Schema, TableName, Columns, ExcludeColumns, Filter)
                    For Each x As CreateObjectScripts.SchemaObjectNameType In Filter
                        ' Builds a key in the same "[schema].[name]" form used at the row check. A
                        ' filter that lists the same table twice makes Add throw.
                        dCaseSensitiveMap.Add("[" & x.Schema & "].[" & x.ObjectName & "]", 1)
                    Next
                Else
                    strSQL = GetTableMetaDataSQL_2005Plus(version, Server, Schema, TableName, Columns, ExcludeColumns, Filter, bTempTable)
                End If

            Else '2000
                strSQL = GetTableMetaDataSQL_2000(Server, version, Schema, TableName, Columns, ExcludeColumns, Filter, bTempTable)
            End If

            ' Throws before any row is read, leaving dColMetaDataAll unreturned. The Finally block
            ' still drops the temp table if the builder reported one.
            If Not mvarTSQL.ExecuteWithRs(Server, strSQL, strError, srResults) Then
                Throw New Exception(strError)
            Else

                While srResults.Read()

                    flag = True
                    ' A row is rejected only when the Azure filter map has entries and its table
                    ' is not among them.
                    If dCaseSensitiveMap.Count <> 0 Then
                        flag = dCaseSensitiveMap.ContainsKey("[" & srResults("schema") & "].[" & srResults("tblname") & "]")
                    End If

                    If flag Then

                        'per table info
                        If IsDBNull(srResults("cc_def")) Then
                            colData.cc_def = String.Empty
                        Else
                            colData.cc_def = srResults("cc_def")
                        End If
                        If IsDBNull(srResults("collation_name")) Then
                            colData.collation_name = String.Empty
                        Else
                            colData.collation_name = srResults("collation_name")
                        End If
                        colData.data_type = srResults("data_type")
                        If IsDBNull(srResults("data_type_based_on")) Then
                            colData.data_type_based_on = String.Empty
                        Else
                            colData.data_type_based_on = srResults("data_type_based_on")
                        End If
                        colData.data_type_schema = srResults("data_type_schema")
                        If IsDBNull(srResults("default_def")) Then
                            colData.default_def = String.Empty
                        Else
                            colData.default_def = srResults("default_def")
                        End If
                        If IsDBNull(srResults("default_name")) Then
                            colData.default_name = String.Empty
                        Else
                            colData.default_name = srResults("default_name")
                        End If
                        If IsDBNull(srResults("default_schema")) Then
                            colData.default_schema = String.Empty
                        Else
                            colData.default_schema = srResults("default_schema")
                        End If
                        If IsDBNull(srResults("ident_incr")) Then
                            colData.ident_incr = 0
                        Else
                            colData.ident_incr = CLng(srResults("ident_incr"))
                        End If
                        If IsDBNull(srResults("ident_seed")) Then
                            colData.ident_seed = 0
                        Else
                            colData.ident_seed = CLng(srResults("ident_seed"))
                        End If
                        colData.is_computed = srResults("is_computed")
                        If IsDBNull(srResults("is_default_cnst")) Then
                            colData.is_default_cnst = False
                        Else
                            colData.is_default_cnst = srResults("is_default_cnst")
                        End If
                        colData.is_identity = srResults("is_identity")
                        colData.is_nullable = srResults("is_nullable")
                        If IsDBNull(srResults("is_persisted")) Then
                            colData.is_persisted = False
                        Else
                            colData.is_persisted = srResults("is_persisted")
                        End If
                        If IsDBNull(srResults("id_not_for_repl")) Then
                            colData.id_not_for_repl = False
                        Else
                            colData.id_not_for_repl = srResults("id_not_for_repl")
                        End If
                        colData.is_rowguidcol = srResults("is_rowguidcol")
                        colData.is_user_defined = srResults("is_user_defined")
                        colData.max_length = srResults("max_length")
                        colData.name = srResults("name")
                        If IsDBNull(srResults("precision")) Then
                            colData.precision = 0
                        Else
                            colData.precision = srResults("precision")
                        End If
                        If IsDBNull(srResults("rule_name")) Then
                            colData.rule_name = String.Empty
                        Else
                            colData.rule_name = srResults("rule_name")
                        End If
                        If IsDBNull(srResults("rule_schema")) Then
                            colData.rule_schema = String.Empty
                        Else
                            colData.rule_schema = srResults("rule_schema")
                        End If
                        If IsDBNull(srResults("scale")) Then
                            colData.scale = 0
                        Else
                            colData.scale = srResults("scale")
                        End If
                        colData.schema = srResults("schema")
                        colData.tblname = srResults("tblname")
                        If IsDBNull(srResults("xml_collection_name")) Then
                            colData.xml_collection_name = String.Empty
                        Else
                            colData.xml_collection_name = srResults("xml_collection_name")
                        End If
                        If IsDBNull(srResults("xml_collection_schema")) Then
                            colData.xml_collection_schema = String.Empty
                        Else
                            colData.xml_collection_schema = srResults("xml_collection_schema")
                        End If
                        ' uses_ansi_trim_is_null keeps "no value" apart from a real False, because
                        ' both leave uses_ansi_trim False.
                        If IsDBNull(srResults("uses_ansi_trim")) Then
                            colData.uses_ansi_trim = False
                            colData.uses_ansi_trim_is_null = True
                        Else
                            colData.uses_ansi_trim = srResults("uses_ansi_trim")
                            colData.uses_ansi_trim_is_null = False
                        End If
                        If IsDBNull(srResults("data_type_has_default")) Then
                            colData.data_type_has_default = False
                        Else
                            colData.data_type_has_default = srResults("data_type_has_default")
                        End If
                        ' Sparse, column-set and filestream fields are read only above the 2005
                        ' version number. On older servers they are left untouched and the query
                        ' need not return them.
                        If version > SQL2005_VN Then 'sparse cols start to appear on 10+ only
                            colData.is_sparse = srResults("is_sparse")
                            colData.is_column_set = srResults("is_column_set")
                            colData.is_filestream = srResults("is_filestream")
                        End If

                        ' generated_always_type and is_hidden are read only from the 2016 version
                        ' number upward, matching the columns the version-specific SQL returns.
                        If version >= SQL2016_VN Then
                            colData.generated_always_type = srResults("generated_always_type")
                            colData.is_hidden = srResults("is_hidden")
                        End If

                        'end of per table info

                        'for case insensitive comparisons these two will be dl'cased
                        'key for dic dColMetaDataAll is [tblname]
                        'key for dic dColMetaData is [columnname]
                        Dim strTable As String
                        Dim strColumn As String

                        ' Keys use mvarDBIsCaseSensitive, while the Azure filter map above uses
                        ' ComparisonIsCaseSensitive. A lower-cased table key collapses
                        ' "[dbo].[Orders]" and "[dbo].[orders]" into one entry.
                        If Me.mvarDBIsCaseSensitive Then
                            strTable = "[" & srResults("schema") & "].[" & srResults("tblname") & "]"
                            strColumn = srResults("name")
                        Else
                            strTable = ("[" & srResults("schema") & "].[" & srResults("tblname") & "]").ToString.ToLowerInvariant
                            strColumn = srResults("name").ToString.ToLowerInvariant
                        End If

                        ' A table already in the dictionary gets its next ordinal. The first row
                        ' of a new table falls through to the Else branch, which creates that
                        ' table's column dictionary.
                        If dColMetaDataAll.ContainsKey(strTable) Then
                            i += 1
                            colData.ordinal_position = i

                            ' On 2005+ servers each column arrives once, so Add is used directly.
                            ' A repeated column key there would make Add throw.
                            If version < SQL2005_VN Then
                                'if a computed col depends on previous computed cols, we can't necessaliry add it
                                'as the last col as the check is returning cols that are at different levels!!!!

                                'tricky thing here is, that we need to check if the current row being processed
                                'belongs to a col that has been processed already, in that case we need to add the strings
                                'to build the def/cc together

                                'it we take as an example the following 2000 table def
                                'CREATE TABLE [dbo].[tblX] (
                                '[col1] [int] NOT NULL ,
                                '[col2] [int] NULL ,
                                '[col3] [varchar] (100) NOT NULL ,
                                '[col5]  AS (`convert(int,[col1]+[col2])`) ,
                                '[col6] [int] NOT NULL,
                                '[col7]  AS (`convert(int,[col1]+[col2])`),
                                '[col4]  AS (`convert(int,col5+col6)`)
                                'CONSTRAINT [DF_tblX_col2] DEFAULT (10) FOR [col2],
                                'CONSTRAINT [DF_tblX_col3] DEFAULT (`'blahue'`) FOR [col3],
                                ')

                                'this will be the check results...

                                '------------------------------------------------------------------------------------
                                'ord_position name did_colid dri_id is_def_cnst is_computed    def      cc
                                '------------------------------------------------------------------------------------
                                '1            col1 0         (null   0            0              null   null
                                '2            col2 0         (null   0            0              null   null
                                '3            col3 0         (null   0            0              null   null
                                '4            col5 0         (null   0            1              null   `convert(int,[col1]+[col2])`
                                '5            col6 0         (null   0            0              null   null
                                '6            col7 0         (null   0            1              null   `convert(int,[col1]+[col2])`
                                '3            col3 1         1       1            0              `'blahue'` null
                                '2            col2 1         1       1            0              `10` null
                                '7            col4 1         (null   0            1              null   `convert(int,[col5]+[col6])`

                                If IsDBNull(srResults("def_colid")) Then
                                    colData.def_colid = 0
                                Else
                                    colData.def_colid = srResults("def_colid")
                                End If
                                If IsDBNull(srResults("cc_colid")) Then
                                    colData.cc_colid = 0
                                Else
                                    colData.cc_colid = srResults("cc_colid")
                                End If

                                ' Merge step: the fragment with the higher colid goes after the
                                ' stored text, otherwise it goes in front. For example, stored
                                ' cc_def "abc" with cc_colid 1 plus an incoming "def" with
                                ' cc_colid 2 gives "abcdef" and cc_colid 2, while an incoming
                                ' cc_colid 0 with empty text leaves "abc" unchanged.
                                If dColMetaDataAll(strTable).ContainsKey(strColumn) Then
                                    colDataPrev = dColMetaDataAll(strTable).Item(strColumn)
                                    ' Only the highest colid seen is kept, so fragments can be
                                    ' joined in order even when they arrive out of sequence.
                                    If colData.cc_colid > colDataPrev.cc_colid Then
                                        colDataPrev.cc_def = colDataPrev.cc_def + colData.cc_def
                                        colDataPrev.cc_colid = colData.cc_colid
                                    Else
                                        colDataPrev.cc_def = colData.cc_def + colDataPrev.cc_def
                                        'no change to column id var
                                    End If
                                    ' Default definitions are joined the same way as
                                    ' computed-column text, each tracked by its own colid.
                                    If colData.def_colid > colDataPrev.def_colid Then
                                        colDataPrev.default_def = colDataPrev.default_def + colData.default_def
                                        colDataPrev.def_colid = colData.def_colid
                                    Else
                                        colDataPrev.default_def = colData.default_def + colDataPrev.default_def
                                    End If
                                    ' The merged entry is written back under the same column key,
                                    ' so the change to colDataPrev reaches the stored entry.
                                    dColMetaDataAll(strTable)(strColumn) = colDataPrev
                                Else
                                    dColMetaDataAll(strTable).Add(strColumn, colData)
                                End If

                            Else
                                dColMetaDataAll(strTable).Add(strColumn, colData)
                            End If
                        Else
                            ' First row for this table: restarts numbering at 1 and registers a
                            ' new column dictionary before adding the column to it.
                            i = 1
                            colData.ordinal_position = i
                            dColMetaData = New Dictionary(Of String, ColumnProperties)
                            dColMetaDataAll.Add(strTable, dColMetaData)
                            dColMetaDataAll.Item(strTable).Add(strColumn, colData)
                        End If

                    End If

                End While

                ' Tables that returned no rows are absent from the result rather than present with
                ' an empty column dictionary.
                Return dColMetaDataAll

            End If

        Finally
            ' Closes the reader even when a read or conversion threw partway through the loop.
            If srResults IsNot Nothing Then
                If Not srResults.IsClosed Then
                    srResults.Close()
                End If
            End If
            If bTempTable Then
                ' The drop is guarded by object_id, so it does nothing if #a was never created.
                ' Any error text goes to strError and is not rethrown.
                Call mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", strError) 'drop temp table created specially for 2005
            End If
        End Try

    End Function

#End Region

#Region "sequences"

    ''' <summary>
    ''' Looks up one target sequence by its bracketed key, lower-cased when the database is
    ''' case-insensitive. A name that is not present makes the dictionary indexer throw
    ''' KeyNotFoundException.
    ''' </summary>
    Friend Function GetTargetSequenceStructure(ByVal Schema As String, ByVal Name As String) As SequenceProperties
        Dim strname As String
        Dim locked As Boolean = mvarDBIsCaseSensitive
        strname = IIf(locked, "[" & Schema & "].[" & Name & "]", ("[" & Schema & "].[" & Name & "]").ToLowerInvariant)
        Return Me.GetSequenceStructures(TSQL.Server.Target)(strname)
    End Function

    ''' <summary>
    ''' Same lookup as the target version but against the source cache. Call
    ''' SourceSequenceStructuresContain first when the sequence may not exist.
    ''' </summary>
    Friend Function GetSourceSequenceStructure(ByVal Schema As String, ByVal Name As String) As SequenceProperties
        Dim strname As String
        Dim locked As Boolean = mvarDBIsCaseSensitive
        strname = IIf(locked, "[" & Schema & "].[" & Name & "]", ("[" & Schema & "].[" & Name & "]").ToLowerInvariant)
        Return Me.GetSequenceStructures(TSQL.Server.Source)(strname)
    End Function

    ''' <summary>
    ''' Existence test using the same key form as GetSourceSequenceStructure, so it can guard that
    ''' call from KeyNotFoundException.
    ''' </summary>
    Friend Function SourceSequenceStructuresContain(ByVal Schema As String, ByVal Name As String) As Boolean
        Dim tmpName As String
        Dim locked As Boolean = mvarDBIsCaseSensitive
        tmpName = IIf(locked, "[" & Schema & "].[" & Name & "]", ("[" & Schema & "].[" & Name & "]").ToLowerInvariant)
        Return Me.GetSequenceStructures(TSQL.Server.Source).ContainsKey(tmpName)
    End Function

    ''' <summary>
    ''' Returns the cached sequence dictionary for the given server, loading it from sys.sequences
    ''' on first use. Keys are "[schema].[name]", lower-cased when ComparisonIsCaseSensitive is
    ''' False.
    ''' </summary>
    Friend Function GetSequenceStructures(ByVal Server As TSQL.Server) As Dictionary(Of String, SequenceProperties)

        Dim oResults As SqlClient.SqlDataReader = Nothing
        Dim strError As String = String.Empty
        Dim SQL As String
        Dim seq As SequenceProperties
        Dim edi As TSQL.ServerEdition

        Try
            ' The edition is needed only for the source-side extended-property step, which is
            ' skipped on Azure.
            edi = IIf(Server = TSQL.Server.Source, Me.ServerSourceEdition, Me.ServerTargetEdition)

            If Server = TSQL.Server.Target Then
                ' The cache counts as filled only when it has entries, so a database without user
                ' sequences runs the query again on every call.
                If GlobalsAndUtilsModule.g_dicSequencesTarget.Count <> 0 Then
                    Return GlobalsAndUtilsModule.g_dicSequencesTarget
                End If
            Else
                If GlobalsAndUtilsModule.g_dicSequencesSource.Count <> 0 Then
                    Return GlobalsAndUtilsModule.g_dicSequencesSource
                End If
            End If

            ' is_ms_shipped = 0 leaves out system-shipped sequences. Type and schema names are
            ' resolved in the query, so no extra lookups are needed per row.
            SQL = "select *, typeName=type_name(so.system_type_id), schemaName=schema_name(so.schema_id) from sys.sequences so where is_ms_shipped = 0"

            If Not mvarTSQL.ExecuteWithRs(Server, SQL, strError, oResults) Then
                Throw New Exception("Reading sequence object info " & strError)
            Else
                While oResults.Read()
                    seq.name = oResults("name")
                    seq.schemaName = oResults("schemaName")
                    seq.typeName = oResults("typeName")
                    seq.precision = oResults("precision")
                    seq.start_value = oResults("start_value")
                    seq.increment = oResults("increment")
                    seq.current_value = oResults("current_value")
                    seq.maximum_value = oResults("maximum_value")
                    seq.minimum_value = oResults("minimum_value")
                    seq.is_cached = oResults("is_cached")
                    ' cache_size is NULL when no explicit cache size is set, and it is stored as 0
                    ' in that case.
                    If IsDBNull(oResults("cache_size")) Then
                        seq.cache_size = 0
                    Else
                        seq.cache_size = oResults("cache_size")
                    End If
                    seq.is_cycling = oResults("is_cycling")

                    Dim seqFullName As String
                    seqFullName = "[" & seq.schemaName & "].[" & seq.name & "]"
                    ' The key's casing follows ComparisonIsCaseSensitive, and the lookup helpers
                    ' above must produce the same form to find entries.
                    If Me.ComparisonIsCaseSensitive Then
                    Else
                        seqFullName = seqFullName.ToLowerInvariant
                    End If

                    ' Each sequence gets its own new list, so extended properties added later for
                    ' one entry do not show up in another.
                    seq.extended_properties = New List(Of String)

                    If Server = TSQL.Server.Target Then
                        ' Add throws if two rows yield the same key, which is possible once keys
                        ' are lower-cased.
                        GlobalsAndUtilsModule.g_dicSequencesTarget.Add(seqFullName, seq)
                    Else
                        GlobalsAndUtilsModule.g_dicSequencesSource.Add(seqFullName, seq)
                    End If

                End While

                ' The reader is closed before GetExtendedProperties runs, so the connection is
                ' free for that next query. The Finally check then skips the already-closed
                ' reader.
                oResults.Close()

                If Server = TSQL.Server.Source Then
                    ' Extended properties are attached only to source entries, only when the user
                    ' settings include them, and never on Azure. Target entries keep empty lists.
                    If Not g_oUserSettings.ExcludeExtendedProperties And edi <> TSQL.ServerEdition.SQLAzure Then
                        For Each ext As KeyValuePair(Of String, List(Of String)) In _
                                      GetExtendedProperties(CompareDatabases.DatabaseObjectTypes.db_SequenceObject, String.Empty, String.Empty, String.Empty)
                            Dim key As String
                            ' Property keys are normalised the same way as sequence keys.
                            ' Properties for a sequence not in the cache are dropped.
                            key = IIf(Me.mvarDBIsCaseSensitive, ext.Key, ext.Key.ToLowerInvariant)
                            If GlobalsAndUtilsModule.g_dicSequencesSource.ContainsKey(key) Then
                                GlobalsAndUtilsModule.g_dicSequencesSource(key).extended_properties.AddRange(ext.Value)
                            End If
                        Next
                    End If
                End If

                If Server = TSQL.Server.Target Then
                    Return GlobalsAndUtilsModule.g_dicSequencesTarget
                Else
                    Return GlobalsAndUtilsModule.g_dicSequencesSource
                End If

            End If

        Finally
            If oResults IsNot Nothing Then
                If Not oResults.IsClosed Then
                    oResults.Close()
                End If
            End If

        End Try
    End Function

#End Region

#Region "user defined data types"

    ''' <summary>
    ''' Passes the schema and type name to the metadata loader and indexes the result by the
    ''' bracketed key. A type the result does not contain makes Item throw.
    ''' </summary>
    Friend ReadOnly Property GetTargetUserDefinedDataTypeAsStructure(ByVal Schema As String, ByVal DataTypeName As String) As UserDefinedDataTypeProperties
        Get
            Dim strname As String
            Dim locked As Boolean = mvarDBIsCaseSensitive
            strname = IIf(locked, "[" & Schema & "].[" & DataTypeName & "]", ("[" & Schema & "].[" & DataTypeName & "]").ToLowerInvariant)
            Return Me.GetUserDefinedDataTypeMetaData(TSQL.Server.Target, Schema, DataTypeName).Item(strname)
        End Get
    End Property

    ''' <summary>
    ''' Reads through the cached source dictionary instead of querying for one type, so repeated
    ''' lookups reuse the first load.
    ''' </summary>
    Friend ReadOnly Property GetSourceUserDefinedDataTypeAsStructure(ByVal Schema As String, ByVal DataTypeName As String) As UserDefinedDataTypeProperties
        Get
            Dim strname As String
            Dim locked As Boolean = mvarDBIsCaseSensitive
            strname = IIf(locked, "[" & Schema & "].[" & DataTypeName & "]", ("[" & Schema & "].[" & DataTypeName & "]").ToLowerInvariant)
            Return Me.GetSourceUserDefinedDataTypeMetaData.Item(strname)
        End Get
    End Property

    ''' <summary>
    ''' Loads all target types with empty schema and name. It does not go through the global cache
    ''' that the source side uses.
    ''' </summary>
    Private ReadOnly Property GetTargetUserDefinedDataTypeMetaData() As Dictionary(Of String, UserDefinedDataTypeProperties)
        Get
            Dim lstExcludeList As New List(Of String)
            Return Me.GetUserDefinedDataTypeMetaData(TSQL.Server.Target, String.Empty, String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Fills the global source cache on first use, then returns it unchanged. An empty result
    ''' leaves the cache empty, so the load runs again on the next call.
    ''' </summary>
    Private ReadOnly Property GetSourceUserDefinedDataTypeMetaData() As Dictionary(Of String, UserDefinedDataTypeProperties)
        Get
            Dim key As String
            If GlobalsAndUtilsModule.g_dicUserDefinedDataTypesSource.Count = 0 Then
                GlobalsAndUtilsModule.g_dicUserDefinedDataTypesSource = GetUserDefinedDataTypeMetaData(TSQL.Server.Source, String.Empty, String.Empty)
                ' Extended properties are merged only at fill time, only when settings allow it,
                ' and never for Azure sources. Keys are lower-cased when the database is
                ' case-insensitive.
                If Not g_oUserSettings.ExcludeExtendedProperties And Me.ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                    For Each ext As KeyValuePair(Of String, List(Of String)) In _
                                          GetExtendedProperties(CompareDatabases.DatabaseObjectTypes.db_UserDefinedDataType, String.Empty, String.Empty, String.Empty)
                        key = IIf(Me.mvarDBIsCaseSensitive, ext.Key, ext.Key.ToLowerInvariant)
                        If GlobalsAndUtilsModule.g_dicUserDefinedDataTypesSource.ContainsKey(key) Then
                            GlobalsAndUtilsModule.g_dicUserDefinedDataTypesSource(key).extended_properties.AddRange(ext.Value)
                        End If
                    Next
                End If
            End If
            Return GlobalsAndUtilsModule.g_dicUserDefinedDataTypesSource
        End Get
    End Property

    ''' <summary>
    ''' Returns only the source types named in Filter, keyed like the cache. An empty Filter gives
    ''' an empty dictionary, not every type.
    ''' </summary>
    Friend Function SourceDatabaseUserDefinedDataTypeDefinitions(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, UserDefinedDataTypeProperties)
        Dim dic As New Dictionary(Of String, UserDefinedDataTypeProperties)
        Dim dicFilter As Dictionary(Of String, UserDefinedDataTypeProperties)
        Dim key As String
        If Filter.Count <> 0 Then
            dicFilter = Me.GetSourceUserDefinedDataTypeMetaData
            For Each x As CreateObjectScripts.SchemaObjectNameType In Filter
                If Me.mvarDBIsCaseSensitive Then
                    key = "[" & x.Schema & "].[" & x.ObjectName & "]"
                Else
                    key = ("[" & x.Schema & "].[" & x.ObjectName & "]").ToString.ToLowerInvariant
                End If
                ' Filter entries that are not in the source cache are skipped silently. Listing
                ' the same type twice in Filter makes dic.Add throw.
                If dicFilter.ContainsKey(key) Then
                    dic.Add(key, dicFilter.Item(key))
                End If
            Next
        End If
        Return dic
    End Function

#End Region

End Class
