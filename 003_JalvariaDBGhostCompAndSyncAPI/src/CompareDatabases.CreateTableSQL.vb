Option Explicit On

Imports System.Text
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features
Imports Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync


Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Builds one column definition without a trailing comma. A computed column gets only its
    ''' expression, PERSISTED and NOT NULL, never a type.
    ''' </summary>
    Friend Function GetColumnAsSQL(ByVal Column As ColumnProperties, ByVal MakeColNullable As Boolean) As String
    Dim sbReturn As New StringBuilder
    Dim nLen As Double
        sbReturn.Append("[" & Column.name & "] ")
        If Column.is_computed Then
            sbReturn.Append(" AS " & Column.cc_def)
            If Column.is_persisted Then
                sbReturn.Append(" PERSISTED ")
                If Column.is_uddt_column = False Then
                    ' A nullable persisted computed column writes nothing, since NULL is implied.
                    ' UDDT columns never get NOT NULL here.
                    If Column.is_nullable Or MakeColNullable = True Then
                    Else
                        sbReturn.Append("NOT NULL")
                    End If
                End If
            End If
        Else
            'Get the type
            If Column.is_user_defined And ServerTargetMajorVersion >= SQL2005_VN And ServerTargetMajorVersion >= SQL2005_VN Then
                ' User-defined types are schema-qualified.
                sbReturn.Append("[" & Column.data_type_schema & "].")
            End If
            sbReturn.Append("[" & Column.data_type & "] ")
            'See if the column is XML
            If Column.data_type.ToLowerInvariant = "xml" Then
                If Column.xml_collection_schema.Length <> 0 Then
                    ' A typed XML column names its schema collection. COLUMN_SET is written only
                    ' when there is no collection.
                    sbReturn.Append("(CONTENT [" & Column.xml_collection_schema & "].[" & Column.xml_collection_name & "]) ")
                ElseIf Column.is_column_set Then
                    sbReturn.Append("COLUMN_SET FOR ALL_SPARSE_COLUMNS ")
                End If
            End If
            'See if the data type accepts a length.
            If Column.is_user_defined = False Then
                Select Case Column.data_type
                    Case "varbinary"
                        ' A max_length of zero or below (sys.columns reports -1) is scripted as
                        ' (MAX). FILESTREAM is only possible on varbinary(MAX).
                        If Column.max_length <= 0 Then
                            sbReturn.Append("(MAX) ")
                            If Column.is_filestream Then
                                sbReturn.Append("FILESTREAM ")
                            End If
                        Else
                            sbReturn.Append("(" & Column.max_length.ToString & ") ")
                        End If
                    Case "char", "nchar", "nvarchar", "varchar", "binary"
                        If Column.max_length <= 0 Then
                            sbReturn.Append("(MAX) ")
                        Else
                            If Column.data_type.StartsWith("n") Then
                                ' For nchar and nvarchar, max_length is a byte count at two bytes
                                ' per character. For example, 100 becomes (50).
                                nLen = (Column.max_length / 2)
                                sbReturn.Append("(" & nLen.ToString & ") ")
                            Else
                                sbReturn.Append("(" & Column.max_length.ToString & ") ")
                            End If
                        End If
                    Case "decimal", "numeric"
                        ' A precision of 0 means no precision was recorded, so the type is written
                        ' without parameters.
                        If Column.precision = 0 Then
                        Else
                            sbReturn.Append("(" & Column.precision & "," & Column.scale & ") ")
                        End If
                    Case "float"
                        If Column.precision = 0 Then
                        Else
                            sbReturn.Append("(" & Column.precision & ") ")
                        End If
                    Case "datetime2", "datetimeoffset", "time"
                        ' These types always get their fractional-second scale.
                        sbReturn.Append("(" & Column.scale & ") ")
                End Select
                'collation
                Select Case Column.data_type
                    Case "char", "nchar", "nvarchar", "varchar", "ntext", "text"
                        ' Collation is written only for character types, and only when collations
                        ' are not ignored and one is recorded.
                        If mvarIgnoreCollations Then
                        ElseIf Column.collation_name.Length = 0 Then
                        Else
                            sbReturn.Append("COLLATE " & Column.collation_name & " ")
                        End If
                End Select
            End If
            'start and end of row
            If Column.generated_always_type = 1 Then
                sbReturn.Append("GENERATED ALWAYS AS ROW START ")
                If Column.is_hidden Then
                    sbReturn.Append("HIDDEN ")
                End If
            End If
            If Column.generated_always_type = 2 Then
                sbReturn.Append("GENERATED ALWAYS AS ROW END ")
                If Column.is_hidden Then
                    sbReturn.Append("HIDDEN ")
                End If
            End If
            'Null or not null.
            If Column.is_nullable Or MakeColNullable = True Then
                ' SPARSE is only written on a nullable column.
                If Column.is_sparse Then
                    sbReturn.Append("SPARSE ")
                End If
                sbReturn.Append("NULL ")
            Else
                sbReturn.Append("NOT NULL ")
            End If
            'default
            If Column.is_default_cnst Then
                ' When the data type carries its own bound default, no inline DEFAULT is written.
                ' GetCreateTableSQL instead unbinds it and adds the constraint with a separate
                ' ALTER TABLE.
                If Column.data_type_has_default = False Then
                    ' A default with a schema is a named constraint and keeps its name. Otherwise
                    ' it is written as an unnamed inline DEFAULT.
                    If Column.default_schema.Length <> 0 Then
                        sbReturn.Append("CONSTRAINT [" & Column.default_name & "] DEFAULT " & _
                                            Column.default_def & " ")
                    Else
                        sbReturn.Append("DEFAULT " & Column.default_def & " ")
                    End If
                End If
            End If
            'identity
            If Column.is_identity Then
                sbReturn.Append("IDENTITY (" & Column.ident_seed & "," & Column.ident_incr & ") ")
                If Column.id_not_for_repl Then
                    sbReturn.Append("NOT FOR REPLICATION ")
                End If
            End If
            'rowguidcol
            If Column.is_rowguidcol Then
                sbReturn.Append("ROWGUIDCOL ")
            End If

        End If
        ' Each fragment ends with a space, so TrimEnd removes the last one.
        GetColumnAsSQL = sbReturn.ToString.TrimEnd
        Return GetColumnAsSQL
    End Function

    Friend Function GetCreateTableSQLForRebuild( _
                        ByVal Columns As Collection, _
                        ByVal Schema As String, ByVal TableName As String, _
                        ByRef UseTransaction As Boolean, _
                        ByVal PrefixWithTabQty As Integer, _
                        ByRef initial_ansi_padding_setting As String, _
                        ByRef RenameStmtsForRebuild As String) As String
        ' Same as GetCreateTableSQL, except that it produces the primary key rename for a rebuild.
        GetCreateTableSQLForRebuild = GetCreateTableSQL( _
                        Columns, _
                        Schema, TableName, _
                        UseTransaction, _
                        PrefixWithTabQty, _
                        True, _
                        initial_ansi_padding_setting, _
                        True, _
                        RenameStmtsForRebuild)
    End Function
    Friend Function GetCreateTableSQL( _
                        ByVal Columns As Collection, _
                        ByVal Schema As String, ByVal TableName As String, _
                        ByRef UseTransaction As Boolean, _
                        ByVal PrefixWithTabQty As Integer, _
                        ByRef initial_ansi_padding_setting As String) As String
        GetCreateTableSQL = GetCreateTableSQL( _
                        Columns, _
                        Schema, TableName, _
                        UseTransaction, _
                        PrefixWithTabQty, _
                        True, _
                        initial_ansi_padding_setting, _
                        False, _
                        Nothing)
    End Function
    ''' <summary>
    ''' Table types skip the ANSI_PADDING handling and never get keys, storage placement or
    ''' versioning. The padding setting written into sJunk is discarded.
    ''' </summary>
    Friend Function GetCreateTableTypeSQL(ByVal Columns As Collection, _
                    ByVal Schema As String, ByVal TableTypeName As String) As String
    Dim sJunk As String = String.Empty
        GetCreateTableTypeSQL = GetCreateTableSQL(Columns, Schema, TableTypeName, _
                    Nothing, 1, False, sJunk, False, Nothing)
    End Function
    Private Function GetCreateTableSQL( _
                        ByVal Columns As Collection, _
                        ByVal Schema As String, ByVal TableName As String, _
                        ByRef UseTransaction As Boolean, _
                        ByVal PrefixWithTabQty As Integer, _
                        ByVal IsTable As Boolean, _
                        ByRef initial_ansi_padding_setting As String, _
                        ByVal IsForRebuild As Boolean, _
                        ByRef RenameStmtsForRebuild As String) As String
    Dim sFirstSchemaFound, sFirstTableNameFound As String
    Dim sbCreateTableSQL As New StringBuilder
    Dim sbCreateDefaultSQL As StringBuilder
    Dim sColDef As String
    Dim sPKDef As String
    Dim bStart As Boolean
    Dim colColumn As ColumnProperties
    Dim colIndex As IndexProperties
    Dim i As Integer
    Dim tbProp As TableProperties
    Dim bHasColumn As Boolean
    Dim bHasComputedColInPK, bCloseTable As Boolean
    Dim sPrefixPadding, sPKClusteredTempName As String
    Dim col As ColumnProperties
    Dim dctLocalIdxDefList As Generic.List(Of String)
    Dim sSQLToEnd As String
    Dim sColName As String
    Dim bUseAnsiPadding As Boolean

        sbCreateDefaultSQL = New StringBuilder
        sFirstSchemaFound = String.Empty
        sFirstTableNameFound = String.Empty
        dctLocalIdxDefList = New Generic.List(Of String)
        sPrefixPadding = String.Empty
        sColDef = String.Empty
        sPKClusteredTempName = String.Empty
        bHasComputedColInPK = False

        bUseAnsiPadding = True
        initial_ansi_padding_setting = "SET ANSI_PADDING ON"
        ' Only the first column with a known trim setting decides the starting padding. If it does
        ' not use ANSI trim, the caller gets "SET ANSI_PADDING OFF". If no column has a known
        ' setting, padding stays ON.
        If IsTable Then
            'If the user is using an SD to version the 
            'database (aka a SD database), we have two options.
            'If there is no evidence that ANSI_PADDING was
            'initially off, we want to write the create tables
            'with ANSI_PADDING off so that the script checks out
            'if everything uses PADDING.

            'But given that we are trying to replicate the full 
            'source table result, we are looking to find out have
            'any columns where trimmming went down as we create
            'the table. Once we find one, we start the 
            'trailing spaces padding and which columns use which
            'from that table on.
            For Each colColumn In Columns
                If colColumn.uses_ansi_trim_is_null = False Then
                    'Has TRIMMMING
                    If colColumn.uses_ansi_trim = False Then
                        initial_ansi_padding_setting = "SET ANSI_PADDING OFF"
                    End If
                    bUseAnsiPadding = colColumn.uses_ansi_trim
                    Exit For
                End If
            Next
        End If


        'Create the table
        For i = 1 To PrefixWithTabQty - 1
            ' sPrefixPadding matches the CREATE line's indentation so the trailing ALTER and SET
            ' statements line up with it.
            sPrefixPadding = sPrefixPadding & vbTab
        Next
        'Prefix the create table statement.
        sbCreateTableSQL.Append(vbTab, PrefixWithTabQty - 1) 'add vbtabs
        If IsTable Then
            sbCreateTableSQL.AppendLine _
                ("CREATE TABLE [" & Schema & "].[" & TableName & "](")
        Else
            sbCreateTableSQL.AppendLine _
                ("CREATE TYPE [" & Schema & "].[" & TableName & "] AS TABLE(")
        End If
        bStart = True
        'v1.8.2 Start - System versioning is finicky. By default, SQL Server doesn't care in which
        'order you set it up. But if the history and start/end columns are created and not flagged
        'for history, then flagging the table for system versioning causes SQL Server to toss a 
        'message under some circumstances. For that reason, we will look to see if any columns
        'have the start or end flags and if the source table uses system versioning before
        'we fill this.
        Dim sTemporalPeriodStartColumnName As String = Nothing
        Dim sTemporalPeriodEndColumnName As String = Nothing
        'v1.8.2 End
        For Each colColumn In Columns

            'v1.8.2
            If colColumn.generated_always_type = 1 Then
                sTemporalPeriodStartColumnName = colColumn.name
            End If
            If colColumn.generated_always_type = 2 Then
                sTemporalPeriodEndColumnName = colColumn.name
            End If
            '/v1.8.2


            col = colColumn

            ' Nullability comes solely from the column's own is_nullable flag here, never forced.
            sColDef = GetColumnAsSQL(col, col.is_nullable)
            'catch the one case where col doesn't use legacy trim 
            If IsTable Then
                If col.uses_ansi_trim_is_null = False Then
                    ' Once a column with a known trim setting differs from the current padding,
                    ' bStart stays False for the rest of the loop. Every later column, even one
                    ' that matches again, goes into a trailing ALTER TABLE ADD so the column order
                    ' is kept.
                    If bStart Then
                        If bUseAnsiPadding <> col.uses_ansi_trim Then
                            bStart = False
                        End If
                    End If
                End If
            End If
            If bStart Then
                ' A line break goes before every column except the first. Each column is followed
                ' by its comma at once.
                If bHasColumn Then
                    sbCreateTableSQL.AppendLine()
                Else
                    bHasColumn = True
                End If

                sbCreateTableSQL.Append(vbTab, PrefixWithTabQty)
                sbCreateTableSQL.Append(sColDef)
                sbCreateTableSQL.Append(",")
            Else
                'after we find the first one drop down to here
                'If we have to come back to here, we have to add
                'individual ALTER TABLE/ADD COLUMN statements after
                'the create table...
                If Not col.uses_ansi_trim_is_null Then
                    ' A SET ANSI_PADDING line is emitted only where the setting actually changes.
                    ' Columns whose trim setting is unknown inherit whatever padding is current.
                    If bUseAnsiPadding <> col.uses_ansi_trim Then
                        dctLocalIdxDefList.Add(sPrefixPadding & "SET ANSI_PADDING " & IIf(col.uses_ansi_trim, "ON", "OFF"))
                        bUseAnsiPadding = col.uses_ansi_trim
                    End If
                End If
                dctLocalIdxDefList.Add(sPrefixPadding & "ALTER TABLE [" & Schema & "].[" & TableName & _
                                "] ADD " & sColDef)
            End If

            'defaults
            If Not col.is_computed Then
                If col.is_default_cnst Then
                    If col.data_type_has_default Then
                        'UDDT have defaults assigned to them.
                        'When we have a UDDT and the user has
                        'also assigned a default to it that
                        'isn't the same, we may have a problem
                        'with collisions. Specifically with the
                        '[$default] constraint. If we get a collision
                        'on name, we unbind the default before we rebind it.
                        'Maybe the database wasn't built well with regard to
                        'this though and two columns of the same UDDT have 
                        'different defaults.
                        'Where we get a collision name on $default and where
                        'there is no $default in the UDDT, it isn't bound to
                        'the column in question so we still have to bind it.

                        If sbCreateDefaultSQL.Length <> 0 Then
                            sbCreateDefaultSQL.AppendLine()
                        End If
                        sbCreateDefaultSQL.Append(vbTab, PrefixWithTabQty - 1)
                        ' The column picks up the type's bound default when the table is created,
                        ' so it is unbound first. Otherwise adding the column's own constraint
                        ' would leave two defaults on the column.
                        sbCreateDefaultSQL.Append("EXEC sp_unbindefault '[" & Schema & "].[" & TableName & "].[" & col.name & "]'")
                        sbCreateDefaultSQL.AppendLine()
                        sbCreateDefaultSQL.Append(vbTab, PrefixWithTabQty - 1)
                        sbCreateDefaultSQL.Append( _
                            "ALTER TABLE [" & _
                            Schema & "].[" & _
                            TableName & "] ADD CONSTRAINT [" & _
                            col.default_name & "] DEFAULT " & _
                            col.default_def & " FOR [" & _
                            col.name & "]" _
                        )
                        'If this is the source table, then we are OK.
                        'If not then we need to run an ALTER TABLE statement.
                        'The purpose of the next line of code is to enforce
                        'that.
                        UseTransaction = True
                    End If
                Else
                    If col.default_name.Length <> 0 Then
                        'Bind the default to the column.

                        If sbCreateDefaultSQL.Length <> 0 Then
                            sbCreateDefaultSQL.AppendLine()
                        End If
                        sbCreateDefaultSQL.Append(vbTab, PrefixWithTabQty - 1)
                        sbCreateDefaultSQL.Append( _
                        "EXEC sp_bindefault '[" & _
                            col.default_schema & "].[" & _
                            col.default_name & "]','[" & _
                        Schema & "].[" & TableName & "].[" & col.name & "]'")
                        ' sp_bindefault and sp_bindrule run as separate statements after the
                        ' CREATE, so the caller is told to wrap the script in a transaction.
                        UseTransaction = True
                    End If
                End If
            End If


            If col.rule_schema.Length <> 0 Then
                If sbCreateDefaultSQL.Length <> 0 Then
                    sbCreateDefaultSQL.AppendLine()
                End If
                sbCreateDefaultSQL.Append(vbTab, PrefixWithTabQty - 1)
                sbCreateDefaultSQL.Append("EXEC sp_bindrule '[" & _
                                col.rule_schema & "].[" & col.rule_name & "]', '[" & _
                                Schema & "].[" & TableName & "].[" & col.name & "]'")
                UseTransaction = True
            End If


            ' The source table is looked up by the schema and table of the first column, not by
            ' the Schema and TableName arguments, which name the table being scripted.
            If sFirstSchemaFound.Length = 0 Then
                sFirstSchemaFound = col.schema
                sFirstTableNameFound = col.tblname
            End If
        Next

        If IsTable Then
            'Check the source table properties for filestream
            'and system versioning settings.
            If SourceTablePropertiesExists(sFirstSchemaFound, sFirstTableNameFound) = True Then
                tbProp = GetSourceTableProperties(sFirstSchemaFound, sFirstTableNameFound)
                If tbProp.uses_filestream Or tbProp.temporal_type = CompAndSync.TemporalType.SystemVersioned Then
                    'Filestream is defined at the table level
                    'for now. Repoint the target table 
                    'to the filestream source.
                    Dim strFullyQualTablename As String
                    ' The dictionary key is lower-cased unless the comparison is case-sensitive,
                    ' matching how the keys are stored.
                    If ComparisonIsCaseSensitive Then
                        strFullyQualTablename = "[" & tbProp.schema & "].[" & tbProp.name & "]"
                    Else
                        strFullyQualTablename = ("[" & tbProp.schema & "].[" & tbProp.name & "]").ToLowerInvariant
                    End If
                    ' An empty key dictionary means the source key definitions have not been
                    ' loaded yet, so they are filled before the lookup.
                    If g_dicTableKeyConstraintsSource.Count = 0 Then
                        'Means we haven't filled out all the definitions
                        'Fill what we can with the schema.tables list.
                        FillSourceTableKeyDefinitions(New Generic.List(Of CreateObjectScripts.SchemaObjectNameType))
                    End If
                    'make sure this table has indexes and/or stats
                    'objects.
                    If g_dicTableKeyConstraintsSource.ContainsKey(strFullyQualTablename) Then
                        'These tables have already been filled with the full 
                        'definitions of each thing. They contain all the primary
                        'and unique keys on the table.
                        'We need to create the primary key first and then
                        'the other keys.
                        For Each colIndex In g_dicTableKeyConstraintsSource(strFullyQualTablename).Values
                            If colIndex.is_primary_key Then
                                'This may have to be clustered.
                                sbCreateTableSQL.AppendLine()
                                sbCreateTableSQL.Append(vbTab, PrefixWithTabQty)
                                ' During a rebuild the primary key gets a temporary suffixed name
                                ' so it can coexist with the old table's key.
                                ' RenameStmtsForRebuild carries the sp_rename that restores the
                                ' original name afterwards.
                                If IsForRebuild Then
                                    sPKClusteredTempName = colIndex.name
                                    colIndex.name = colIndex.name & "_DuringDBGTableRebuild"
                                    RenameStmtsForRebuild = "EXEC sp_rename @objname = '[" & _
                                        colIndex.schema & "].[" & colIndex.name & "]', @newname = '" & _
                                        sPKClusteredTempName & "', @objtype = 'OBJECT'"
                                End If
                                sPKDef = GetPKandUQDefinition(colIndex, False)
                                ' Nested scripts are indented by PrefixWithTabQty tabs, so each
                                ' new line inside a multi-line key definition gets one extra tab.
                                If PrefixWithTabQty > 1 Then
                                    sPKDef = sPKDef.Replace(Environment.NewLine, Environment.NewLine & vbTab)
                                End If
                                sbCreateTableSQL.Append(sPKDef)
                                sbCreateTableSQL.Append(",")
                                ' A table has at most one primary key, so the search stops at the
                                ' first one. It is written before any unique key.
                                Exit For
                            End If
                        Next
                    End If
                    If g_dicTableKeyConstraintsSource.ContainsKey(strFullyQualTablename) Then
                        For Each colIndex In g_dicTableKeyConstraintsSource(strFullyQualTablename).Values
                            If colIndex.is_primary_key Then
                                'The primary key has already been written.

                            Else
                                If tbProp.has_index_or_stat_on_computed_column And bHasComputedColInPK = False Then
                                    'We need to know if the key is comprised of any computed columns.
                                    For Each sColName In colIndex.column_list
                                        If GetSourceTableColumnAsStructure(tbProp.schema, tbProp.name, sColName).is_computed Then
                                            bHasComputedColInPK = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                sbCreateTableSQL.AppendLine()
                                sbCreateTableSQL.Append(vbTab, PrefixWithTabQty)
                                If PrefixWithTabQty > 1 Then
                                    sbCreateTableSQL.Append(GetPKandUQDefinition(colIndex, False).Replace(Environment.NewLine, Environment.NewLine & vbTab))
                                Else
                                    sbCreateTableSQL.Append(GetPKandUQDefinition(colIndex, False))
                                End If

                                sbCreateTableSQL.Append(",")
                            End If
                        Next
                    End If
                End If
                ' PERIOD FOR SYSTEM_TIME is written only when both a row start and a row end
                ' column were found.
                If Not (sTemporalPeriodStartColumnName Is Nothing) And Not (sTemporalPeriodEndColumnName Is Nothing) Then
                    'Create the temporal period for system time segment.
                    sbCreateTableSQL.AppendLine()
                    sbCreateTableSQL.Append(vbTab, PrefixWithTabQty)
                    sbCreateTableSQL.Append("PERIOD FOR SYSTEM_TIME ([" & sTemporalPeriodStartColumnName & _
                        "], [" & sTemporalPeriodEndColumnName & "]),")
                End If
                ' Every column, key and PERIOD line is written with a trailing comma, so dropping
                ' the last character removes the comma after the final item before the closing
                ' parenthesis.
                sbCreateTableSQL.Length -= 1
                sbCreateTableSQL.AppendLine()
                sbCreateTableSQL.Append(vbTab, PrefixWithTabQty - 1)
                sbCreateTableSQL.Append(")")

                ' Filegroup, TEXTIMAGE_ON and FILESTREAM_ON placement is never scripted for Azure
                ' SQL targets.
                If ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
                    If tbProp.data_space_is_file_group Then
                        'CT is made with data space.
                        sbCreateTableSQL.Append(" ON [")
                        ' An empty data space name falls back to the PRIMARY filegroup.
                        sbCreateTableSQL.Append(IIf(String.IsNullOrEmpty(tbProp.data_space), "PRIMARY", tbProp.data_space))
                        sbCreateTableSQL.Append("]")
                    End If
                    If tbProp.lob_data_space.Length <> 0 Then
                        'lob stuff is in a different data space
                        sbCreateTableSQL.Append(" TEXTIMAGE_ON [")
                        sbCreateTableSQL.Append(tbProp.lob_data_space)
                        sbCreateTableSQL.Append("]")
                    End If
                    If tbProp.filestream_data_space_is_file_group Then
                        'filestream stuff is in a different data space
                        sbCreateTableSQL.Append(" FILESTREAM_ON [")
                        sbCreateTableSQL.Append(tbProp.filestream_file_group)
                        sbCreateTableSQL.Append("]")
                    End If
                End If

                ' SYSTEM_VERSIONING is switched on by a separate ALTER after the CREATE, once the
                ' period columns and PERIOD clause exist.
                If tbProp.temporal_type = CompAndSync.TemporalType.SystemVersioned Then
                    'Turn versioning on - save for after the create of the table and history table.
                    sbCreateTableSQL.AppendLine()
                    sbCreateTableSQL.Append(vbTab, PrefixWithTabQty - 1)
                    sbCreateTableSQL.Append("ALTER TABLE [" & Schema & "].[" & TableName & "]" _
                        & " SET (SYSTEM_VERSIONING = ON (HISTORY_TABLE = [" & tbProp.history_table_schema & _
                        "].[" & tbProp.history_table_name & "]))")
                End If
            Else
                'No source table properties, so just close the table definition.
                bCloseTable = True
            End If
        Else
            'A user defined table valued data type
            'cannot have table statistics and indexes
            'per Microsoft.
            bCloseTable = True
        End If
        If bCloseTable Then
            ' Same trim as on the source-properties path: the last item written still ends with a
            ' comma, which must go before ")" is appended.
            sbCreateTableSQL.Length -= 1
            sbCreateTableSQL.AppendLine()
            sbCreateTableSQL.Append(vbTab, PrefixWithTabQty - 1)
            sbCreateTableSQL.Append(")")
        End If
        ' The deferred ALTER TABLE ADD statements must follow the closing parenthesis. They must
        ' also come before the default and rule binds, since those binds can name columns added
        ' here.
        If dctLocalIdxDefList.Count Then
            'Attach ALTER TABLE statements.
            For Each sSQLToEnd In dctLocalIdxDefList
                sbCreateTableSQL.AppendLine()
                sbCreateTableSQL.Append(sSQLToEnd)
            Next
        End If
        If sbCreateDefaultSQL.Length Then
            'Attach Default creation stuff.
            sbCreateTableSQL.AppendLine()
            sbCreateTableSQL.Append(sbCreateDefaultSQL.ToString)
        End If
        Dim sCreateTableSQL As String = sbCreateTableSQL.ToString
        GetCreateTableSQL = sCreateTableSQL
        Return GetCreateTableSQL
    End Function

    Friend Function TableHasPrimaryOrUniqueKey(ByVal Schema As String, ByVal TableName As String, ByVal Server As TSQL.Server) As Boolean
    Dim rsWork As SqlClient.SqlDataReader = Nothing
    Dim bHasPK As Boolean
        Try
            Dim sErrText As String = String.Empty
            Dim SQLFuncs As New SQL_Functions
            Dim sSQL As String = SQLFuncs.TableHasPrimaryKey(Schema, TableName, Nothing)
            If mvarTSQL.ExecuteWithRs(Server, sSQL, sErrText, rsWork) = False Then
                Throw New Exception(sErrText)
            End If
            If rsWork.HasRows Then
                rsWork.Read()
                ' No row leaves the result False. Any non-zero count means a primary or unique key
                ' exists.
                bHasPK = (rsWork.Item(0) <> 0)
            End If
            TableHasPrimaryOrUniqueKey = bHasPK
        Finally
            If rsWork Is Nothing Then
            Else
                If rsWork.IsClosed Then
                Else
                    rsWork.Close()
                End If
            End If
        End Try
    End Function

    Friend Function GetAnsiNullsQuotedIdentifier(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal ObjectName As String) As String
    Dim rsWork As SqlClient.SqlDataReader = Nothing
    Dim sSQL As String
    Dim sQuotedName As String
        Try
            ' Closing brackets are doubled for the bracketed identifier, then single quotes are
            ' doubled for the string literal. For example, schema a]b and object O'x give
            ' [a]]b].[O''x].
            sQuotedName = Replace("[" & Replace(Schema, "]", "]]") & "].[" & Replace(ObjectName, "]", "]]") & "]", "'", "''")
            sSQL = "declare @id int " & _
                    "set @id=object_id('" & sQuotedName & "') " & _
                    "select isnull(objectproperty(@id,'IsAnsiNullsOn'),objectproperty(@id,'ExecIsAnsiNullsOn'))," & _
                    "isnull(objectproperty(@id,'IsQuotedIdentOn'),objectproperty(@id,'ExecIsQuotedIdentOn'))"
            Dim sErrText As String = String.Empty
            If mvarTSQL.ExecuteWithRs(Server, sSQL, sErrText, rsWork) = False Then
                Throw New Exception(sErrText)
            End If
            sSQL = String.Empty
            If rsWork.HasRows Then
                rsWork.Read()
                If rsWork.IsDBNull(0) Then
                Else
                    sSQL = "SET ANSI_NULLS " & IIf(rsWork.Item(0) = 1, "ON", "OFF")
                End If
                If rsWork.IsDBNull(1) Then
                Else
                    sSQL &= " SET QUOTED_IDENTIFIER " & IIf(rsWork.Item(1) = 1, "ON", "OFF")
                End If
            End If
            ' The result can be empty, one SET, or both, such as "SET ANSI_NULLS ON SET
            ' QUOTED_IDENTIFIER OFF". Trim drops the leading space when only QUOTED_IDENTIFIER is
            ' known.
            GetAnsiNullsQuotedIdentifier = sSQL.Trim
        Finally
            If rsWork Is Nothing Then
            Else
                If rsWork.IsClosed Then
                Else
                    rsWork.Close()
                End If
            End If
        End Try
    End Function

    Friend Function GetCLRFunctionDefinition(ByVal sSchema As String, ByVal sFunctionName As String, ByVal ExecuteOnServer As TSQL.Server) As String
    Dim dctObjName As New Generic.Dictionary(Of String, SPProperties)
    Dim sKey As String
        ' The key is built the same bracketed way as the dictionary keys, and lower-cased when the
        ' database is case-insensitive.
        sKey = "[" & sSchema & "].[" & sFunctionName & "]"
        If mvarDBIsCaseSensitive = False Then
            sKey = sKey.ToLowerInvariant
        End If
        GetCLRFunctionDefinitions(sSchema, sFunctionName, ExecuteOnServer, dctObjName, False)
        ' The dictionary indexer throws KeyNotFoundException if no definition was returned for
        ' this key.
        GetCLRFunctionDefinition = dctObjName(sKey).SQLText.ToString
        Return GetCLRFunctionDefinition
    End Function


End Class
