' Copies source rows into the target table when foreign keys link them: either the row's own
' foreign-key values appear in the source data, or rows in tables that reference it point at it.
' AddRelatedData chooses match columns in this order: the chosen index, else the usable
' foreign-key columns, else every comparable column. It collects the matching keys from a union of
' joins into temp table #a, reduces them to distinct keys in #b, and then selects the full source
' rows joined to #b. Those rows are inserted with one INSERT…SELECT when both databases share a
' server, through bulk copy otherwise, and row by row through AddData_UsingDataReader if that
' insert did not succeed. IDENTITY_INSERT and the SET options from GetSetOptions are applied
' before inserting, and the Finally block undoes them together with ResetSetOptions.
#Region " Imports "

Imports System.Text

#End Region

Partial Class AddDropOrChange

#Region " AddRelatedData "

    ''' <summary>
    ''' SchemaTableName is split into owner and table by SeperateOwnerNameFromString, and sErr
    ''' receives any error message. Returns True with nothing done when the source table is empty,
    ''' has no insertable columns or has no foreign-key links. Otherwise returns whether the rows
    ''' were inserted, or False when processing is stopped or a step throws.
    ''' </summary>
    Public Function AddRelatedData(ByVal SchemaTableName As String, ByRef sErr As String) As Boolean

        'senario;
        'in source and target, two tables have parent-child relationship on column: fk_id in target, fk_id in source table references a record's id which does not exist in the source data at a source child record with this combination of fk_id. Only one source record has this fk_id value.
        RaiseEvent DataStatementExecuting(DataOperation.Inserting)
        ' StopProcessing is checked again after each statement sent to the server; returning early
        ' still runs the Finally block.
        If g_oUserSettings.StopProcessing Then Return False

        ' Set when any copied column is an identity column. It also tells the Finally block that
        ' IDENTITY_INSERT may need switching OFF, so it is cleared wherever that cleanup must not
        ' happen.
        Dim bIdentityVaries As Boolean
        Dim sIdentityOff As String = ""
        ' True once IDENTITY_INSERT has been turned on in the target session instead.
        Dim bIdentityOnTarget As Boolean
        ' Server whose session runs the temp-table statements; #a and #b exist only in that
        ' session, so every statement that reads them must go to this same server.
        Dim oTSQLServerForData As TSQL.Server = TSQL.Server.Target
        ' Filled by GetSetOptions; while non-empty, the Finally block executes it on
        ' oTSQLServerForData.
        Dim sSetNoCountOff As String = ""
        Dim oDataReader As System.Data.DataTableReader = Nothing
        Dim oDataSet As System.Data.DataSet = Nothing

        Try

            Dim sOwner As String = String.Empty, sTableName As String = String.Empty
            Dim sIndexName, sSourceColumnList, sMatchColumnList, ExecSql, sTemp, sCorrectlyOrderedIdentityList As String
            Dim i As Integer, iMatchIndexColumnCount As Integer
            Dim oSelect, oInsert As New StringBuilder
            Dim bFoundData As Boolean, bDataInserted As Boolean
            ' Columns that identify a row: they form the select list into #a, the keys of the
            ' indexes on #a and #b, and the join back to the source table.
            Dim aMatchColumns As New List(Of String)
            ' For the current foreign key, the chosen index's columns that are not part of that
            ' key; each one gets a MIN() level in the nested derived table.
            Dim aNotNullInputerIndexColumns As New List(Of String)
            ' Columns accumulated for the current foreign key's derived table; the final join back
            ' to alias a uses all of them.
            Dim aNullableMatchColumns As New List(Of String)
            Dim oColumnList As Collection
            ' Insertable columns keyed by name. Its keys become the INSERT column list and its
            ' values the row-by-row select list, both added in the same order as ExecSql.
            Dim the_column As String, dConvertColumns As New Dictionary(Of String, CompAndSync.ColumnProperties)
            Dim the_match_column As String
            Dim bNullableFound As Boolean, oIndexPair As KeyValuePair(Of String, CompAndSync.IndexProperties)
            Dim sMatchKey As String = String.Empty
            Dim bIsPK As Boolean
            Dim sSetIdentityOn As String
            Dim oColInf As CompAndSync.ColumnProperties
            Dim sChildTable As String, sCDSchema As String, sCDTable As String
            Dim oFK As CompAndSync.FKProperties
            ' True once at least one union branch exists; the first branch is the one that carries
            ' "into #a".
            Dim bFoundLinks As Boolean

            sCorrectlyOrderedIdentityList = String.Empty

            sSetIdentityOn = String.Empty : sMatchKey = String.Empty

            sCDSchema = String.Empty : sCDTable = String.Empty

            GlobalsAndUtilsModule.SeperateOwnerNameFromString(SchemaTableName, sOwner, sTableName)

            ' An empty source table leaves nothing to relate, which counts as success.
            If Not TableHasData(sOwner, sTableName, TSQL.Server.Source) Then
                Return True
            End If

            ' Fills sCorrectlyOrderedIdentityList with a SQL batch that is executed before
            ' inserting, and sSetNoCountOff with the statement the Finally block runs afterwards.
            GetSetOptions(sCorrectlyOrderedIdentityList, sSetNoCountOff, sOwner, sTableName)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Get column list from source table.
            ' Get the list minus timestamp and computed columns.
            ' For xml data types, we'll be applying CONVERT() so have to build the select accordingly.
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


            oSelect.Length = 0

            oColumnList = New Collection
            g_oCompareDBs.GetTableColumnProperties(sOwner, sTableName, _
                                                   TSQL.Server.Source, _
                                                   oColumnList, _
                                                   True)

            For Each oColInf In oColumnList

                ' Timestamp, computed and generated-always columns cannot take explicit values on
                ' insert, so they are left out of every select and insert list.
                If oColInf.data_type <> "timestamp" And Not oColInf.is_computed _
                    And oColInf.generated_always_type = 0 Then
                    ' The alias keeps the xml column's own name after CONVERT, so the outer
                    ' selects can still refer to it by name.
                    If oColInf.data_type = "xml" Then
                        oSelect.Append("[" & oColInf.name & "]=convert(xml,y.[" & oColInf.name & "]),")
                    Else
                        oSelect.Append("y.[" & oColInf.name & "],")
                    End If
                    dConvertColumns.Add(oColInf.name, oColInf)

                    If oColInf.is_identity Then bIdentityVaries = True
                End If
            Next

            ' No insertable column means there is nothing to copy.
            If oSelect.Length = 0 Then Return True

            ' Drops the trailing comma; every list built in this method ends the same way.
            oSelect.Length -= 1
            ' ExecSql keeps the y-prefixed column list for the final source query.
            ExecSql = oSelect.ToString : oSelect.Length = 0

            ' i holds the column count of the chosen index; zero means none has been chosen yet.
            i = 0 : sIndexName = String.Empty


            ' The entry flagged as primary key is taken first.
            For Each oIndexPair In g_oCompareDBs.GetTableViewIndexMetaData(TSQL.Server.Source, sOwner, sTableName, True, True)
                If oIndexPair.Value.is_primary_key Then
                    sIndexName = oIndexPair.Key
                    i = oIndexPair.Value.column_list.Count
                    bIsPK = True
                    Exit For
                End If
            Next

            ' Any other entry in the same set replaces the current choice if none is chosen yet or
            ' if it has fewer columns. For example, a 3-column primary key gives way to a 1-column
            ' entry.
            For Each oIndexPair In g_oCompareDBs.GetTableViewIndexMetaData(TSQL.Server.Source, sOwner, sTableName, True, True)
                If Not oIndexPair.Value.is_primary_key Then
                    If i = 0 Then sIndexName = oIndexPair.Key : i = oIndexPair.Value.column_list.Count : bIsPK = True
                    If oIndexPair.Value.column_list.Count < i Then sIndexName = oIndexPair.Key : i = oIndexPair.Value.column_list.Count : bIsPK = True
                End If
            Next


            ' Only when the first set yields nothing is the set requested with False searched,
            ' preferring a unique entry with the fewest columns.
            If i = 0 AndAlso g_oCompareDBs.GetTableViewIndexMetaData(TSQL.Server.Source, sOwner, sTableName, True, False).Count <> 0 Then

                ' ...use the index with the lest number of columns.
                For Each oIndexPair In g_oCompareDBs.GetTableViewIndexMetaData(TSQL.Server.Source, sOwner, sTableName, True, False)
                    If oIndexPair.Value.is_unique Then
                        If i = 0 Then
                            sIndexName = oIndexPair.Key
                            i = oIndexPair.Value.column_list.Count
                        End If
                        If oIndexPair.Value.column_list.Count < i Then
                            sIndexName = oIndexPair.Key
                            i = oIndexPair.Value.column_list.Count
                        End If
                    End If
                Next
                ' With no unique entry, the narrowest non-unique index is used, skipping
                ' statistics and xml indexes.
                If i = 0 Then
                    ' ...use the index with the lest number of columns.
                    For Each oIndexPair In g_oCompareDBs.GetTableViewIndexMetaData(TSQL.Server.Source, sOwner, sTableName, True, False)
                        If Not oIndexPair.Value.is_unique Then
                            If Not oIndexPair.Value.is_statistics Then
                                If Not oIndexPair.Value.is_xml Then
                                    If i = 0 Then
                                        sIndexName = oIndexPair.Key
                                        i = oIndexPair.Value.column_list.Count
                                    End If
                                    If oIndexPair.Value.column_list.Count < i Then
                                        sIndexName = oIndexPair.Key
                                        i = oIndexPair.Value.column_list.Count
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

            End If


            If sIndexName.Length <> 0 Then

                ' bIsPK selects the metadata set the index was found in, so the lookup by
                ' sIndexName reads from the same set.
                For Each the_column In g_oCompareDBs.GetTableViewIndexMetaData(TSQL.Server.Source, sOwner, sTableName, True, bIsPK)(sIndexName).column_list
                    oSelect.Append("a.[" & the_column & "],")
                    aMatchColumns.Add(the_column)
                Next

            Else

                ' Without an index, the foreign-key columns of all this table's keys are used,
                ' each once. Types that cannot be compared with "=" or used as index keys are
                ' skipped, as are columns that are not insertable.
                For Each oFK In g_oCompareDBs.GetFKDefinitionsForTable(sOwner, sTableName)
                    For Each the_column In oFK.fk_column_list
                        If Not aMatchColumns.Contains(the_column) Then

                            If dConvertColumns.ContainsKey(the_column) Then

                                oColInf = dConvertColumns.Item(the_column)
                                With oColInf
                                    Select Case .data_type
                                        Case "timestamp", "xml", "text", "ntext", "image" ' Don't use data types which's values must be converted. 
                                        Case Else
                                            oSelect.Append("a.[" & the_column & "],")
                                            aMatchColumns.Add(the_column)
                                    End Select
                                End With
                            End If

                        End If
                    Next
                Next

                ' Still nothing: every non-computed, non-generated column of a comparable type
                ' becomes a match column.
                If aMatchColumns.Count = 0 Then
                    For Each oColInf In oColumnList
                        If Not oColInf.is_computed Then
                            If oColInf.generated_always_type = 0 Then
                                Select Case oColInf.data_type
                                    Case "timestamp", "xml", "text", "ntext", "image" ' Don't use data types which's values must be converted. 
                                    Case Else
                                        oSelect.Append("a.[" & oColInf.name & "],")
                                        aMatchColumns.Add(oColInf.name)
                                End Select
                            End If
                        End If
                    Next
                End If

            End If

            oSelect.Length -= 1
            ' Select list shared by every union branch that feeds #a.
            sMatchColumnList = oSelect.ToString()
            oSelect.Length = 0

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Build up FK join.
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            For Each oFK In g_oCompareDBs.GetFKDefinitionsForTable(sOwner, sTableName)

                ' Each foreign key of this table adds one branch. The branch selects the rows
                ' whose foreign-key values occur in the table itself; rows with NULL in those
                ' columns drop out, because the join uses "=".
                bFoundLinks = True

                ' Only the first branch holds "into #a", so SELECT INTO creates #a from the whole
                ' UNION ALL.
                If oSelect.Length <> 0 Then oSelect.Append(" union all ")

                aNullableMatchColumns.Clear() : aNotNullInputerIndexColumns.Clear()

                ' The inner select with the group by clause setting up the table to join
                ' to gain access to related data in the source database.
                If sIndexName.Length <> 0 Then

                    ' Index columns that are already in the foreign key are removed, leaving only
                    ' those that must pick one row per foreign-key value.
                    aNotNullInputerIndexColumns.AddRange( _
                        g_oCompareDBs.GetTableViewIndexMetaData(TSQL.Server.Source, sOwner, sTableName, True, bIsPK)(sIndexName).column_list)

                    For Each the_column In oFK.fk_column_list
                        If aNotNullInputerIndexColumns.Contains(the_column) Then
                            aNotNullInputerIndexColumns.Remove(the_column)
                        End If
                    Next

                    iMatchIndexColumnCount = aNotNullInputerIndexColumns.Count

                End If

                If oSelect.Length = 0 Then
                    oSelect.Append("select " & sMatchColumnList & " into #a from [" & g_oUserSettings.dbSource & "]." & SchemaTableName & " a join (")
                Else
                    oSelect.Append("select " & sMatchColumnList & " from [" & g_oUserSettings.dbSource & "]." & SchemaTableName & " a join (")
                End If

                ' Builds nested MIN() levels so that each distinct foreign-key value yields
                ' exactly one row. Rows (k1=1,k2=9,fk=5), (1,3,5) and (2,1,5) with index (k1,k2)
                ' work out as follows. Level 0 gives k1=min=1 for fk=5. Level 1 joins the rows
                ' with fk=5 and k1=1 and takes k2=min(9,3)=3. The outer join then keeps only row
                ' (1,3,5).
                If iMatchIndexColumnCount <> 0 Then

                    i = 0 : oInsert.Length = 0

                    For Each the_column In aNotNullInputerIndexColumns
                        If i = 0 Then
                            oInsert.Append("select [" & the_column & "]=min(")
                            oColInf = dConvertColumns.Item(the_column)
                            ' A uniqueidentifier is taken through MIN as its 36-character text
                            ' form.
                            If oColInf.data_type = "uniqueidentifier" Then
                                oInsert.Append("convert(char(36),[" & the_column & "])")
                            Else
                                oInsert.Append("[" & the_column & "]")
                            End If
                            oInsert.Append("),")
                            ' fk_columns is used both as a select list and as the GROUP BY list,
                            ' grouping the table by distinct foreign-key values.
                            oInsert.Append(oFK.fk_columns.ToString & " from [" & g_oUserSettings.dbSource & "]." & _
                                           SchemaTableName & " group by " & oFK.fk_columns.ToString)
                            aNullableMatchColumns.AddRange(oFK.fk_column_list)
                            aNullableMatchColumns.Add(the_column)
                        Else
                            ' The previous level is saved so that it can be nested as derived
                            ' table b{i} inside the new level.
                            sTemp = oInsert.ToString
                            oInsert.Length = 0

                            oInsert.Append("select [" & the_column & "]=min(")
                            oColInf = dConvertColumns.Item(the_column)
                            If oColInf.data_type = "uniqueidentifier" Then
                                oInsert.Append("convert(char(36),[" & the_column & "])")
                            Else
                                oInsert.Append("[" & the_column & "]")
                            End If
                            oInsert.Append("),")
                            For Each the_match_column In aNullableMatchColumns
                                ' The numeric suffix gives each nesting level its own aliases,
                                ' a{i} and b{i}.
                                oInsert.Append("b" & i & ".[" & the_match_column & "],")
                            Next
                            oInsert.Length -= 1
                            oInsert.Append(" from [" & g_oUserSettings.dbSource & "]." & _
                                           SchemaTableName & " a" & i & " join (")

                            oInsert.Append(sTemp)
                            oInsert.Append(")b" & i & " on ")
                            bNullableFound = False
                            For Each the_match_column In aNullableMatchColumns
                                If bNullableFound Then
                                    oInsert.Append(" and ")
                                Else
                                    bNullableFound = True
                                End If
                                oInsert.Append("b" & i & ".[" & the_match_column & "]=a" & i & ".[" & the_match_column & "]")
                            Next
                            oInsert.Append(" group by ")
                            bNullableFound = False
                            For Each the_match_column In aNullableMatchColumns
                                If bNullableFound Then
                                    oInsert.Append(",")
                                Else
                                    bNullableFound = True
                                End If
                                oInsert.Append("b" & i & ".[" & the_match_column & "]")
                            Next

                            ' The column is added only after this level is written, so each level
                            ' joins and groups on the earlier columns alone.
                            aNullableMatchColumns.Add(the_column)

                        End If

                        i += 1
                    Next

                    oSelect.Append(oInsert)
                Else

                    ' Else just build this derived table vanilla style.

                    oSelect.Append("select " & oFK.fk_columns.ToString & _
                                   " from [" & g_oUserSettings.dbSource & "]." & _
                                   SchemaTableName)

                    oSelect.Append(" group by " & oFK.fk_columns.ToString)

                    ' With no extra index columns, the derived table is just the distinct
                    ' foreign-key values, so every row with non-null key values matches.
                    aNullableMatchColumns.AddRange(oFK.fk_column_list)

                End If

                ' Joins the derived table back to the source table on every accumulated column,
                ' one "=" term per column joined by "and".
                oSelect.Append(")b on ")

                i = 0
                For Each the_column In aNullableMatchColumns

                    If i <> 0 Then oSelect.Append(" and ")

                    oSelect.Append("b." & "[" & the_column & "]=" & "a." & "[" & the_column & "]")
                    i += 1
                Next

            Next

            ' A second kind of link: the names listed under this table in g_oCompareDBs(True) are
            ' read as tables. Each of their foreign keys that references this table adds a branch
            ' selecting the rows any child row points to.
            If g_oCompareDBs(True).ContainsKey(SchemaTableName) Then

                For Each sChildTable In g_oCompareDBs(True).Item(SchemaTableName)

                    GlobalsAndUtilsModule.SeperateOwnerNameFromString(sChildTable, sCDSchema, sCDTable)

                    For Each oFK In g_oCompareDBs.GetFKDefinitionsForTable(sCDSchema, sCDTable)

                        If oFK.rk_schema = sOwner And oFK.rk_table = sTableName Then

                            ' If no branch from this table's own keys was written, this branch is
                            ' the first and creates #a.
                            If bFoundLinks Then
                                oSelect.Append(" union all select " & sMatchColumnList & " from [" & g_oUserSettings.dbSource & "]." & SchemaTableName & _
                                               " a join (select ")
                            Else
                                bFoundLinks = True
                                oSelect.Append("select " & sMatchColumnList & " into #a from [" & g_oUserSettings.dbSource & "]." & SchemaTableName & _
                                               " a join (select ")
                            End If

                            oSelect.Append(oFK.fk_columns.ToString)
                            oSelect.Append(" from [" & g_oUserSettings.dbSource & "]." & sChildTable & _
                                           " group by ")
                            oSelect.Append(oFK.fk_columns.ToString)
                            oSelect.Append(")b on ")

                            i = 0
                            For Each the_column In oFK.fk_column_list
                                If i <> 0 Then
                                    oSelect.Append(" and ")
                                End If
                                ' Referencing and referenced columns pair up by position; a child
                                ' key (parent_id) referencing (id) gives b.[parent_id]=a.[id].
                                oSelect.Append("b.[" & the_column & "]=a.[" & oFK.rk_column_list(i) & "]")

                                i += 1
                            Next

                        End If

                    Next

                Next

            End If

            ' The target session is used only when the UseTarget scenario is chosen and both
            ' databases are on one server; otherwise all temp-table work runs on the source.
            If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseTarget And g_oUserSettings.ServersAreTheSame Then
                oTSQLServerForData = TSQL.Server.Target
            Else
                oTSQLServerForData = TSQL.Server.Source
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Before executing any sql statements which may use temporary tables, 
            ' make sure temporary tables don't exist.
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            If Not bFoundLinks Then Return True

            ' Reached only when some branch exists. A leftover #a is dropped first, because SELECT
            ' INTO fails if the table already exists; the result of the drop is not checked.
            sTemp = "if object_id('tempdb..#a')is not null drop table #a"

            g_oTSQL.ExecuteNoRs(oTSQLServerForData, sTemp, sErr)

            If g_oUserSettings.StopProcessing Then Return False

            sTemp = oSelect.ToString

            ' Any failure from here on is thrown, and the Catch block copies the message into
            ' sErr.
            If g_oTSQL.ExecuteNoRs(oTSQLServerForData, sTemp, sErr) = False Then Throw New Exception(sErr)
            If g_oUserSettings.StopProcessing Then Return False

            oSelect.Length = 0
            ' The same row can be picked by several branches, so #a may hold repeated keys. This
            ' index covers the match columns for the DISTINCT step.
            oSelect.Append("create clustered index ix on #a(")
            For Each the_column In aMatchColumns
                oSelect.Append("[" & the_column & "],")
            Next

            oSelect.Length -= 1
            oSelect.Append(")")
            sTemp = oSelect.ToString

            If g_oTSQL.ExecuteNoRs(oTSQLServerForData, sTemp, sErr) = False Then Throw New Exception(sErr)
            If g_oUserSettings.StopProcessing Then Return False

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Remove duplicate keys: for more than one child record, this prevents
            ' duplicate keys from being selected and inserted as data later. without
            ' this step, the debacle of duplicate keys select and data being inserted
            ' with rowcount1 messages is seen
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            sTemp = "if object_id('tempdb..#b')is not null drop table #b"

            g_oTSQL.ExecuteNoRs(oTSQLServerForData, sTemp, sErr)

            If g_oUserSettings.StopProcessing Then Return False

            oSelect.Length = 0
            ' #b keeps each key once, so the join back to the source cannot produce the same row
            ' twice and then insert it twice.
            oSelect.Append("select distinct ")

            For Each the_column In aMatchColumns
                oSelect.Append("[" & the_column & "],")
            Next

            oSelect.Length -= 1

            oSelect.Append(" into #b from #a")
            sTemp = oSelect.ToString

            If g_oTSQL.ExecuteNoRs(oTSQLServerForData, sTemp, sErr) = False Then Throw New Exception(sErr)
            If g_oUserSettings.StopProcessing Then Return False

            oSelect.Length = 0
            ' The unique index holds because #b was filled with DISTINCT over exactly these
            ' columns.
            oSelect.Append("create unique clustered index ix on #b(")
            For Each the_column In aMatchColumns
                oSelect.Append("[" & the_column & "],")
            Next
            oSelect.Length -= 1
            oSelect.Append(")")
            sTemp = oSelect.ToString
            If g_oTSQL.ExecuteNoRs(oTSQLServerForData, sTemp, sErr) = False Then Throw New Exception(sErr)
            If g_oUserSettings.StopProcessing Then Return False

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Build up insert source SQL.
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            oSelect.Length = 0
            ' sMatchKey is the full source query: every insertable column of each source row whose
            ' match columns equal a row of #b.
            oSelect.Append("select " & ExecSql & " from [" & g_oUserSettings.dbSource & "]." & _
                           SchemaTableName & " y join #b on ")
            bFoundData = False
            For Each the_column In aMatchColumns
                If bFoundData Then
                    oSelect.Append(" and ")
                Else
                    bFoundData = True
                End If
                oSelect.Append("y.[" & the_column & "]=#b.[" & the_column & "]")
            Next
            sMatchKey = oSelect.ToString

            ' Set options.

            If sCorrectlyOrderedIdentityList.Length <> 0 Then
                ' On failure sSetNoCountOff is cleared, so the Finally block does not run it.
                If g_oTSQL.ExecuteNoRs(oTSQLServerForData, sCorrectlyOrderedIdentityList, sErr) = False Then
                    sSetNoCountOff = String.Empty
                    Throw New Exception(sErr)
                End If
            End If

            ' Build the identity_insert statements for the target table.

            If bIdentityVaries Then
                ' The statements name the target database explicitly, so they can be run from
                ' either session.
                sSetIdentityOn = "SET IDENTITY_INSERT [" & g_oUserSettings.dbTarget & "].[" & sOwner & "].[" & sTableName & "] ON"
                sIdentityOff = "SET IDENTITY_INSERT [" & g_oUserSettings.dbTarget & "].[" & sOwner & "].[" & sTableName & "] OFF"
            End If

            ' If the data is on the same server just...
            If g_oUserSettings.ServersAreTheSame Then

                If bIdentityVaries Then

                    ' If switching it ON fails, the flag is cleared so the Finally block does not
                    ' send OFF.
                    If Not g_oTSQL.ExecuteNoRs(oTSQLServerForData, sSetIdentityOn, sErr) Then
                        bIdentityVaries = False : Throw New Exception(sErr)
                    End If
                End If

                ' ...insert using the source SQL as the insertion source SQL.
                oSelect.Length = 0
                ' The column list comes from the dictionary keys, which were added in the same
                ' order as ExecSql, so the INSERT and SELECT columns line up by position.
                For Each the_column In dConvertColumns.Keys
                    oSelect.Append("[" & the_column & "],")
                Next

                oSelect.Length -= 1
                sSourceColumnList = oSelect.ToString
                oSelect.Length = 0
                ' A single INSERT…SELECT on the shared server, both databases named explicitly.
                oSelect.Append("insert into [" & g_oUserSettings.dbTarget & "]." & SchemaTableName & "(")
                oSelect.Append(sSourceColumnList)
                oSelect.Append(")")


                oSelect.Append(sMatchKey)

                sTemp = oSelect.ToString

                bDataInserted = g_oTSQL.ExecuteNoRs(oTSQLServerForData, sTemp, sErr)

            Else
                ' ...insert using the table matching to source table via bulk copy.

                bDataInserted = g_oTSQL.ExecuteBulkCopy(sErr, sMatchKey, _
                                                        "[" & sOwner & "].[" & sTableName & "]", _
                                                        False, TSQL.Server.Source)

                ' In this branch IDENTITY_INSERT was never switched on, so after a successful bulk
                ' copy the flag is cleared and the Finally block sends no OFF.
                If bDataInserted Then
                    bIdentityVaries = False
                End If

            End If

            ' Whether the INSERT…SELECT or the bulk copy failed, rows are then read and written
            ' one at a time.
            If bDataInserted = False Then

                ' Ordinary processing, apply data by the row...
                ' Use datareader to iterate rows of data.

                ' Build up data extract SQL.

                Dim oSourceEndWChars As New List(Of String)
                ' Any text, ntext or image column switches the key list source to
                ' AddKeyToAidDataInsert instead of GetKeyColListFromSource.
                Dim bTextFound As Boolean
                oSelect.Length = 0
                oSelect.Append("select ")
                For Each oColInf In dConvertColumns.Values
                    If oColInf.data_type <> "timestamp" And Not oColInf.is_computed _
                       And oColInf.generated_always_type = 0 Then
                        Select Case oColInf.data_type
                            ' Date and time values are read as ISO 8601 text (style 126).
                            Case "datetime", "datetime2", "smalldatetime", "date", "time", "datetimeoffset"
                                oSelect.Append("[" & oColInf.name & "]=convert(varchar,[" & _
                                               oColInf.name & "],126),")
                            Case "sql_variant"
                                ' A sql_variant is read as six columns: its value as varbinary,
                                ' then its base type, precision, scale, collation and max length.
                                ' oSourceEndWChars records its name so the reader's extra columns
                                ' can be matched back to the column.
                                oSelect.Append("[" & oColInf.name & "]=convert(varbinary(8000),[" & _
                                               oColInf.name & "]),")
                                oSelect.Append("convert(sysname,SQL_VARIANT_PROPERTY([" & oColInf.name & "],'BaseType')),")
                                oSelect.Append("convert(int,SQL_VARIANT_PROPERTY([" & oColInf.name & "],'Precision')),")
                                oSelect.Append("convert(int,SQL_VARIANT_PROPERTY([" & oColInf.name & "],'Scale')),")
                                oSelect.Append("convert(sysname,SQL_VARIANT_PROPERTY([" & oColInf.name & "],'Collation')),")
                                oSelect.Append("convert(int,SQL_VARIANT_PROPERTY([" & oColInf.name & "],'MaxLength')),")
                                oSourceEndWChars.Add(oColInf.name)

                            Case Else
                                oSelect.Append("[" & oColInf.name & "],")

                        End Select
                        If bTextFound = False Then
                            Select Case oColInf.data_type
                                Case "text", "ntext", "image"
                                    bTextFound = True
                            End Select
                        End If
                    End If
                Next

                oSelect.Length -= 1
                ' sMatchKey becomes derived table r, so the outer list can refer to the column
                ' names without prefixes.
                oSelect.Append(" from (")
                oSelect.Append(sMatchKey)
                oSelect.Append(")r")

                ' Use DataReader to cycle values per column.

                Dim aKeyColumnList As New List(Of String)
                If bTextFound Then
                    AddKeyToAidDataInsert(sOwner, sTableName, aKeyColumnList)
                Else
                    aKeyColumnList = GetKeyColListFromSource(sOwner, sTableName)
                End If

                ' When rows are read on the source, they are written on the target.
                ' IDENTITY_INSERT is therefore switched OFF on the source and ON on the target;
                ' the OFF result is not checked.
                If oTSQLServerForData = TSQL.Server.Source Then

                    ' Get rid of identity_insert statement if we're to
                    ' process data via the source server.
                    If bIdentityVaries Then
                        g_oTSQL.ExecuteNoRs(oTSQLServerForData, sIdentityOff, sErr)
                        If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSetIdentityOn, sErr) Then
                            bIdentityVaries = False : Throw New Exception(sErr)
                        End If
                        ' Tells the Finally block to send OFF to the target instead of the data
                        ' server.
                        bIdentityOnTarget = True
                    End If

                    ' Move the set options to the target server
                    If sCorrectlyOrderedIdentityList.Length <> 0 Then
                        ' sSetNoCountOff is run on the data server before the option batch is
                        ' applied on the target.
                        If sSetNoCountOff.Length <> 0 Then
                            g_oTSQL.ExecuteNoRs(oTSQLServerForData, sSetNoCountOff, sErr)
                        End If
                        If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sCorrectlyOrderedIdentityList, sErr) Then
                            sSetNoCountOff = String.Empty : Throw New Exception(sErr)
                        End If
                    End If
                End If

                sTemp = oSelect.ToString

                If oTSQLServerForData = TSQL.Server.Target Then
                    ' Reads from the target go through g_oTSQL2, which is created on first use.
                    If g_oTSQL2 Is Nothing Then g_oTSQL2 = New TSQL
                    If g_oTSQL2.ExecuteWithDataSet(oTSQLServerForData, sTemp, sErr, oDataSet) = False Then Throw New Exception(sErr)
                Else
                    If g_oTSQL.ExecuteWithDataSet(oTSQLServerForData, sTemp, sErr, oDataSet) = False Then Throw New Exception(sErr)
                End If

                ' The reader runs over the DataSet in memory; both are closed or disposed in the
                ' Finally block.
                oDataReader = oDataSet.CreateDataReader

                bDataInserted = AddData_UsingDataReader( _
                    oDataReader, sOwner, sTableName, _
                    oSourceEndWChars, _
                    False, aKeyColumnList, _
                    False, sErr, bIdentityVaries, _
                    sCorrectlyOrderedIdentityList, True, _
                    sSetNoCountOff)

                ' Both are cleared after the call, so on this path the Finally block sends neither
                ' IDENTITY_INSERT OFF nor sSetNoCountOff.
                bIdentityVaries = False : sSetNoCountOff = String.Empty

            End If

            Return bDataInserted

        Catch exErr As Exception
            ' The message is returned through sErr; the Finally block still runs afterwards.
            sErr = exErr.Message
            Return False
        Finally
            If oDataReader IsNot Nothing Then If oDataReader.IsClosed = False Then oDataReader.Close()
            If oDataSet IsNot Nothing Then oDataSet.Dispose()
            ' OFF goes to the session where IDENTITY_INSERT was last switched ON: the target if it
            ' was moved there, otherwise the data server.
            If bIdentityVaries Then g_oTSQL.ExecuteNoRs(If(bIdentityOnTarget, TSQL.Server.Target, oTSQLServerForData), sIdentityOff, sErr)
            If sSetNoCountOff.Length <> 0 Then g_oTSQL.ExecuteNoRs(oTSQLServerForData, sSetNoCountOff, sErr)
            ' ResetSetOptions runs on every exit path, including the early returns.
            ResetSetOptions()
        End Try

    End Function

#End Region

End Class
