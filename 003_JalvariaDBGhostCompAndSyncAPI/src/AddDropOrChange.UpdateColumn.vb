' Brings one column of a target table into line with the matching source column. It does this
' either with an ALTER COLUMN, surrounded by dropping and re-creating the objects that depend on
' the column, or by handing the whole table to ReCreateTableWithColumnChange when the change
' cannot be made in place. UpdateColumn first runs a chain of blocking checks, and the first one
' that needs a rebuild returns that call's result, or throws when the table cannot be rebuilt.
' Otherwise it queues drop statements, then the alter, then re-create statements, and runs them in
' that order against the target. The statements are also captured as script. Shared state lives in
' global comparison, connection and settings objects, in the list of tables already rebuilt, and
' in the flag that asks for a later foreign key recheck.
Imports System.Text

Partial Friend Class AddDropOrChange

#Region " Update Columns "
#Region " Routine used at upgrade. "
    ''' <summary>
    ''' Returns True when the column was updated, needed nothing, or was handled by a table rebuild.
    ''' Returns False with ErrorMessage set when a query fails or an exception is raised, because
    ''' every Throw below is caught and turned into the message. A non-empty BaseDataType makes the
    ''' ALTER use that type plus DataLength, Precision and Scale instead of the source column's own
    ''' type. Note that DataLength left at 0 produces (MAX) for the length-based types.
    ''' </summary>
    Public Function UpdateColumn( _
     ByVal OwnerTableNameColumnName As String, _
     ByRef ErrorMessage As String, _
     Optional ByVal BaseDataType As String = "", _
     Optional ByVal DataLength As Integer = 0, _
     Optional ByVal Precision As Integer = 0, _
     Optional ByVal Scale As Integer = 0) As Boolean

        ' One reader is shared by the null-row probe and the statistics query, and the Finally
        ' block closes it if an early exit leaves it open.
        Dim oRs_ As SqlClient.SqlDataReader = Nothing
        Try
            Dim sSQLStringBuilder As New Text.StringBuilder
            Dim alterColumnSql As New Text.StringBuilder
            ' lShiftedSQLArray collects drop statements first; indexCreation collects re-create
            ' statements, which are appended after the ALTER so dependants come back only once the
            ' column has its new definition.
            Dim lShiftedSQLArray As New List(Of String)
            Dim indexCreation As New List(Of String)
            Dim sIndex As String
            Dim sUQ As String
            Dim sOwner As String
            Dim sTBLName As String
            Dim sTargetTableName As String
            Dim sCol As String
            Dim sTempSQLString As String
            Dim oSql_Functions_ As SQL_Functions
            Dim sTmpString As String
            Dim sDataType As String
            Dim iSourceLength As Short
            Dim iSourceColumn As CompAndSync.ColumnProperties
            Dim iTargetLength As Short
            Dim iTargetColumn As CompAndSync.ColumnProperties
            Dim sCheckCon As String
            Dim bRecreateTable As Boolean
            Dim sRecreateMessage As String = String.Empty
            Dim bOutsideTransaction As Boolean
            ' Starts False by VB default and is switched on by the first attribute found to
            ' differ; the repeated "If bNeedToUpdate = False" guards stop later comparisons from
            ' switching it back off.
            Dim bNeedToUpdate As Boolean
            Dim bNeedToAddSafeDefault As Boolean
            Dim sStat As String
            Dim bTableHasKeys As Boolean
            Dim bHasComputedDependant As Boolean
            Dim sRebuildMessage As String

            sOwner = String.Empty : sTBLName = String.Empty
            sCol = String.Empty
            ' Single-element arrays are passed by reference to the ColumnUsedIn... helpers, which
            ' fill them with the names of dependent indexes and constraints.
            Dim sTArray(0) As String ' used for unique and index creation statements
            sTArray(0) = String.Empty
            Dim sT2Array(0) As String
            sT2Array(0) = String.Empty
            ErrorMessage = String.Empty
            ' The first call takes the owner off the combined name, and the second splits the
            ' remainder into table and column names.
            SeperateOwnerNameFromString(OwnerTableNameColumnName, sOwner, sTBLName)
            SeperateOwnerNameFromString(sTBLName, sTBLName, sCol)
            ' The bracketed name is the key format used in ListOfTablesRecreated. For example
            ' [dbo].[Orders] becomes [dbo].[orders] when the comparison is not case sensitive, so
            ' lookups match whatever casing the caller used.
            sTargetTableName = String.Concat("[", sOwner, "].[", sTBLName, "]")
            If g_oCompareDBs.ComparisonIsCaseSensitive = False Then
                sTargetTableName = sTargetTableName.ToLowerInvariant
            End If
            ' A table already rebuilt in this run was recreated from the source definition, so
            ' this column already matches and nothing more is done.
            If ListOfTablesRecreated.Contains(sTargetTableName) Then
                Return True
            End If
            ' Target is the current column and source is the desired one; every generated ALTER
            ' clause below is built from the source attributes and applied to the target.
            iTargetColumn = g_oCompareDBs.GetTargetTableColumnAsStructure(sOwner, sTBLName, sCol)
            iSourceColumn = g_oCompareDBs.GetSourceTableColumnAsStructure(sOwner, sTBLName, sCol)
            'Drop any full text indexes that rely on this column
            If iTargetColumn.is_computed = False _
            AndAlso g_oTSQL.TargetServerEdition <> TSQL.ServerEdition.SQLAzure Then
                DropRelatedFullTextIndex_ForColumn(sOwner, sTBLName, sCol)
            End If
            ' This flag decides, in each blocking check below, whether a difference leads to a
            ' rebuild, an exception, or in some checks simply falls through to the ALTER path.
            Dim ableToRecreateTable As Boolean = TableCanBeRebuilt(sOwner, sTBLName)
            ' The message is appended to the exceptions thrown below, and gains one extra line for
            ' each user setting that currently prevents a rebuild.
            sRebuildMessage = "To rebuild a table DB Ghost must be able to drop and re-create dependent objects."
            If Not g_oUserSettings.CheckSchemaForMissingObjects Then
                sRebuildMessage &= Environment.NewLine & "The process must be able to check for objects to create."
            End If
            If Not g_oUserSettings.UpdateDBAutomatically Then
                sRebuildMessage &= Environment.NewLine & "All columns that are different need to be selected."
            End If
            ' Legacy large-object and timestamp columns skip the ANSI_PADDING check here; they are
            ' dealt with by the second data type Select further down.
            Select Case iTargetColumn.data_type
                Case "text", "image", "ntext", "timestamp"

                Case Else
                    'Cannot do any thing with text, image, ntext and timestamp columns; 
                    'but they can be reordered (via recreate).
                    If Not iSourceColumn.uses_ansi_trim_is_null _
                    AndAlso iSourceColumn.uses_ansi_trim <> iTargetColumn.uses_ansi_trim Then
                        If ableToRecreateTable Then
                            sRecreateMessage = "To alter the column [" & sCol & "] a table rebuild is required as the ANSI_PADDING settings are different."
                            Return ReCreateTableWithColumnChange(sOwner, sTBLName, sRecreateMessage, String.Empty)
                        Else
                            Throw New Exception( _
                                "Columns with different ANSI_PADDING settings cannot be changed using an alter statement - the table must be re-created." _
                                & Environment.NewLine & sRebuildMessage)
                        End If
                    End If
            End Select
            ' Or is used, so a non-zero generated-always type on either side forces a rebuild even
            ' when both sides carry the same value.
            If (iTargetColumn.generated_always_type <> 0) _
            Or (iSourceColumn.generated_always_type <> 0) Then
                If ableToRecreateTable Then
                    sRecreateMessage = "To alter the column [" & sCol & "] The difference in the GENERATED_ALWAYS column for you system versioned table requires a table rebuild."
                    Return ReCreateTableWithColumnChange(sOwner, sTBLName, sRecreateMessage, String.Empty)
                Else
                    Throw New Exception( _
                        "The generated_always columns and system period settings must be changed together - DBG can only do this with a table rebuild." _
                        & Environment.NewLine & sRebuildMessage)
                End If
            End If

            ' The computed-dependant test is only made when a rebuild is possible; otherwise the
            ' ALTER path is tried.
            If ableToRecreateTable Then
                bHasComputedDependant = ColumnHasComputedColumnDependant(sOwner, sTBLName, sCol)
                If bHasComputedDependant Then
                    sRecreateMessage = "To alter the column [" & sCol & "] a table rebuild is required as there is a dependant computed column."
                    Return ReCreateTableWithColumnChange(sOwner, sTBLName, sRecreateMessage, String.Empty)
                End If
            End If

            ' When filestream differs but the table cannot be rebuilt, no exception is raised and
            ' processing continues to the ALTER statement.
            If (iSourceColumn.is_filestream <> iTargetColumn.is_filestream) Then
                If ableToRecreateTable Then
                    sRecreateMessage = "To alter the column [" & sCol & "] a table rebuild is required as the filestream attribute cannot be altered using alter table."
                    Return ReCreateTableWithColumnChange(sOwner, sTBLName, sRecreateMessage, String.Empty)
                End If
            End If

            ' Sparse is being removed (source not sparse, target sparse); a rebuild happens only
            ' when GetTableSparseColumnCount returns exactly 1.
            If (iSourceColumn.is_sparse = False) _
            And (iTargetColumn.is_sparse = True) Then
                If (GetTableSparseColumnCount(sOwner, sTBLName) = 1) Then
                    'then this is the last sparse column
                    If ableToRecreateTable Then
                        sRecreateMessage = "To alter the column [" & sCol & "] a table rebuild is required as the attribute 'is sparse' needs to be removed and there are other columns that are sparse on the table."
                        Return ReCreateTableWithColumnChange(sOwner, sTBLName, sRecreateMessage, String.Empty)
                    End If
                End If
            End If

            ' Sparse is being added; a rebuild happens only when GetTableSparseColumnCount returns
            ' 0.
            If (iSourceColumn.is_sparse = True) _
            And (iTargetColumn.is_sparse = False) Then
                If (GetTableSparseColumnCount(sOwner, sTBLName) = 0) Then
                    'then there are no other sparse columns
                    If ableToRecreateTable Then
                        sRecreateMessage = "To alter the column [" & sCol & "] a table rebuild is required as the attribute 'is sparse' needs to be added and there are no other columns that are sparse on the table."
                        Return ReCreateTableWithColumnChange(sOwner, sTBLName, sRecreateMessage, String.Empty)
                    End If
                End If
            End If

            ' True when column set membership differs in either direction; the message below is
            ' chosen by whether the source column is the one in the set.
            If (iSourceColumn.is_column_set = False _
            And iTargetColumn.is_column_set = True) _
            Or (iSourceColumn.is_column_set = True _
            And iTargetColumn.is_column_set = False) Then
                If ableToRecreateTable Then
                    Dim columnSetMessage As String
                    If iSourceColumn.is_column_set Then
                        columnSetMessage = "To alter the column [" & sCol & "] a table rebuild is required as the column needs to become part of a column set."
                    Else
                        columnSetMessage = "To alter the column [" & sCol & "] a table rebuild is required as the column needs to be removed from a column set."
                    End If
                    Return ReCreateTableWithColumnChange(sOwner, sTBLName, columnSetMessage, String.Empty)
                End If
            End If

            ' Both computed with definitions equal after RemoveSpuriosCharactersFromString, so the
            ' column difference must come from something else and a rebuild is used. Definitions
            ' that differ fall through to the DROP COLUMN / ADD path further down.
            If iSourceColumn.is_computed = True _
            And iTargetColumn.is_computed = True _
            AndAlso (RemoveSpuriosCharactersFromString(iSourceColumn.cc_def) _
            = RemoveSpuriosCharactersFromString(iTargetColumn.cc_def)) Then
                If ableToRecreateTable Then
                    Return ReCreateTableWithColumnChange(sOwner, sTBLName, _
                    "To alter the column [" & sCol & "] a table rebuild is required as the column is computed and the difference is due to a difference in a dependant column.", String.Empty)
                End If
            End If
            ' A computed target column cannot be altered into a plain one, so a rebuild is used
            ' when allowed.
            If (iSourceColumn.is_computed = False) _
            And (iTargetColumn.is_computed = True) Then
                If ableToRecreateTable Then
                    Return ReCreateTableWithColumnChange(sOwner, sTBLName, _
                    "To alter the column [" & sCol & "] a table rebuild is required as the column cannot be altered to become a non computed column.", String.Empty)
                End If
            End If
            ' same check as ordinal position check, but this gets called on upgrade.
            If mvarCheckOrdinalPosition Then
                ' The source ordinal is compared as a string with the target position from
                ' GetColumnOrdinalPosition (False flag). A computed-state mismatch also triggers
                ' this branch, because swapping between computed and plain moves the column.
                If (iSourceColumn.ordinal_position.ToString _
                <> g_oCompareDBs.GetColumnOrdinalPosition(sOwner, sTBLName, sCol, False)) _
                Or (iSourceColumn.is_computed <> iTargetColumn.is_computed) Then
                    If ableToRecreateTable Then
                        Return ReCreateTableWithColumnChange(sOwner, sTBLName, _
                        "To alter the column [" & sCol & "] a table rebuild is required as the columns ordinal position cannot be altered using the alter table syntax.", String.Empty)
                    Else
                        ' Both branches throw; the computed mismatch only picks the more specific
                        ' message.
                        If iSourceColumn.is_computed <> iTargetColumn.is_computed Then
                            Throw New Exception( _
                                "Columns with different computed properties cannot be changed using an alter statement and preserve ordinal positions - the table must be re-created." _
                                & Environment.NewLine & sRebuildMessage)
                        End If

                        Throw New Exception( _
                            "Columns with different ordinal positions cannot be changed using an alter statement - the table must be re-created." _
                            & Environment.NewLine & sRebuildMessage)
                    End If
                End If
            End If

            ' Second pass over the legacy types, now deciding whether the ALTER can proceed or a
            ' rebuild is needed.
            Select Case iTargetColumn.data_type
                Case "text", "image", "ntext", "timestamp"
                    'Cannot do any thing with text, image, ntext and timestamp columns but they can be reordered.
                    Dim bThrowException As Boolean = True
                    Dim sErrorMessage As String = "To alter the column [" & sCol & "] a table rebuild is required as the column data type " & iTargetColumn.data_type & " cannot be altered using the alter table syntax."
                    ' On major version 9 or later some large-object to MAX conversions can be done
                    ' in place; earlier versions always need a rebuild for these types.
                    If mvarServerTargetMajorVersion >= 9 Then
                        ' > sql 2000:
                        '  -sql 2005+ can handle change from CLOB to MAX types:
                        Select Case iTargetColumn.data_type
                            Case "text", "ntext"
                                ' Contains("varchar") matches both varchar and nvarchar, and a
                                ' max_length of 0 or less means MAX. For example, text to
                                ' nvarchar(max) (max_length -1) clears the flag and continues to
                                ' the ALTER.
                                If iSourceColumn.data_type.Contains("varchar") And iSourceColumn.max_length <= 0 Then
                                    bThrowException = False
                                Else
                                    If iSourceColumn.data_type.Contains("xml") Then
                                        bThrowException = False
                                    Else
                                        ' The message is replaced only when no rebuild is
                                        ' possible; when rebuilding, the default message from
                                        ' above is passed to the rebuild.
                                        If Not ableToRecreateTable Then
                                            sErrorMessage = "Columns with datatypes text, ntext cannot be altered unless they are changing to varchar max, nvarchar max or xml, a table rebuild is required."
                                        End If
                                    End If
                                End If
                            Case "image"
                                ' Only varbinary(MAX) can replace image without a rebuild.
                                If (iSourceColumn.data_type.Equals("varbinary") And iSourceColumn.max_length <= 0) Then
                                    bThrowException = False
                                Else
                                    If Not ableToRecreateTable Then
                                        sErrorMessage = "Columns of datatypes image cannot be altered unless they are changing to varbinary max, a table rebuild is required."
                                    End If
                                End If
                            ' Timestamp columns never clear the flag, so they always rebuild or
                            ' throw.
                            Case "timestamp"
                                If Not ableToRecreateTable Then
                                    sErrorMessage = "Columns with datatypes timestamp cannot be altered, a table rebuild is required."
                                End If
                        End Select
                    Else
                        ' sql 2000, throw exception.
                        If Not ableToRecreateTable Then
                            sErrorMessage = "Columns with datatypes text, image, ntext or timestamp cannot be altered, a table rebuild is required."
                        End If
                    End If
                    ' Any case that did not clear the flag ends here in a rebuild or an exception.
                    If bThrowException Then
                        If ableToRecreateTable Then
                            Return ReCreateTableWithColumnChange(sOwner, sTBLName, sErrorMessage, String.Empty)
                        Else
                            Throw New Exception( _
                                sErrorMessage & Environment.NewLine & sRebuildMessage)
                        End If
                    End If
            End Select

            ' Identity cannot be added or removed by ALTER COLUMN.
            If iSourceColumn.is_identity <> iTargetColumn.is_identity Then
                If ableToRecreateTable Then
                    Return ReCreateTableWithColumnChange(sOwner, sTBLName, _
                    "To alter the column [" & sCol & "] a table rebuild is required as the column attribute 'is_identity' cannot be altered using the alter table syntax.", String.Empty)
                Else
                    Throw New Exception( _
                        "The column is an identity column, a table rebuild is required." _
                        & Environment.NewLine & sRebuildMessage)
                End If
            End If
            ' Seed or increment changes on an identity column likewise need a rebuild.
            If iSourceColumn.is_identity = True Then
                If (iSourceColumn.ident_incr <> iTargetColumn.ident_incr) _
                Or (iSourceColumn.ident_seed <> iTargetColumn.ident_seed) Then
                    If ableToRecreateTable Then
                        Return ReCreateTableWithColumnChange(sOwner, sTBLName, _
                        "To alter the column [" & sCol & "] a table rebuild is required as the column attribute 'is_identity' cannot be altered using the alter table syntax.", String.Empty)
                    Else
                        Throw New Exception( _
                            "Column has a different identity seed and or increment, a table rebuild is required." _
                            & Environment.NewLine & sRebuildMessage)
                    End If
                End If
            End If

            ' The not-for-replication flag cannot be altered in place.
            If iSourceColumn.id_not_for_repl <> iTargetColumn.id_not_for_repl Then
                If ableToRecreateTable Then
                    Return ReCreateTableWithColumnChange(sOwner, sTBLName, _
                    "To alter the column [" & sCol & "] a table rebuild is required as the column attribute 'id_not_for_repl' cannot be altered using the alter table syntax.", String.Empty)
                Else
                    Throw New Exception( _
                        "Not for replication property of column cannot be altered, a table rebuild is required." _
                        & Environment.NewLine & sRebuildMessage)
                End If
            End If

            ' The column becomes NOT NULL while the target currently allows nulls; the aim is to
            ' rebuild when existing null rows would need the source default filled in.
            If (ableToRecreateTable _
            And iSourceColumn.is_nullable = False _
            And iTargetColumn.is_nullable = True) Then
                ' the column is not null in source, and nullable in target DB.
                bNeedToAddSafeDefault = True
                ' A target default already exists, so the rebuild would not insert nulls and no
                ' forced rebuild is needed.
                If iTargetColumn.default_name.Length <> 0 Then
                    ' the column has a default - the table rebuild will use the default value, 
                    ' as it will not insert any null values.
                    bNeedToAddSafeDefault = False
                Else
                    If iSourceColumn.default_name.Length <> 0 Then
                        ' Probes the target for at least one null row. If the query itself fails,
                        ' the flag stays True from above and the table is rebuilt.
                        sTempSQLString = "select top 1 * from [" & sOwner & "].[" & sTBLName & "] where [" & sCol & "] is null"
                        If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, _
                        sTempSQLString, ErrorMessage, oRs_) Then
                            If oRs_.HasRows Then
                                bNeedToAddSafeDefault = True
                            Else
                                bNeedToAddSafeDefault = False
                            End If
                            oRs_.Close()
                        End If
                    Else
                        ' No default on either side, so the ALTER to NOT NULL is attempted
                        ' directly.
                        bNeedToAddSafeDefault = False
                    End If
                End If

                ' Returns the rebuild result; the default is applied during the rebuild to the
                ' existing null values.
                If bNeedToAddSafeDefault Then
                    ' check the target table for data that would fail this operation:
                    Return ReCreateTableWithColumnChange(sOwner, sTBLName, _
                    "To alter the column [" & sCol & "] a table rebuild is required for the column constraint to change to NOT NULL and the default " _
                    & iSourceColumn.default_name & " applied to existing target data null values.", String.Empty)
                End If
            End If

            ' ROWGUIDCOL is removed before the ALTER and re-added later only if the source column
            ' has it.
            If iTargetColumn.is_rowguidcol Then
                lShiftedSQLArray.Add( _
                    "IF COLUMNPROPERTY(OBJECT_ID('[" & sOwner & "].[" _
                        & sTBLName _
                        & "]'),'" & iTargetColumn.name _
                        & "','IsRowGuidCol')=1 ALTER TABLE [" _
                        & sOwner & "].[" & sTBLName _
                        & "] ALTER COLUMN [" & iTargetColumn.name _
                        & "] DROP ROWGUIDCOL" _
                )
            End If

            '' - Get column statistics:
            oSql_Functions_ = New SQL_Functions()
            ' The statistics query is built for the source server, using the source column name
            ' and the source major version.
            sTempSQLString = oSql_Functions_.GetTableStatisticsForColumn( _
                sOwner, sTBLName, iSourceColumn.name, mvarServerSourceMajorVersion)

            If Not g_oTSQL.ExecuteWithRs( _
            TSQL.Server.Source, sTempSQLString, ErrorMessage, oRs_) Then
                ' ErrorMessage has already been filled by ExecuteWithRs.
                Return False
            End If

            Dim oStat As List(Of String) = New List(Of String)

            ' Collects every statistic name before the reader is closed, so the shared reader is
            ' free for later calls.
            While oRs_.Read
                oStat.Add(CType(oRs_("stat_name"), String))
            End While
            oRs_.Close()

            ' For Each statistic create drop statement:
            If oStat.Count <> 0 Then
                ' Each statistic is dropped on the target and re-created from the source
                ' definition when the source has it, otherwise from the target's own definition,
                ' so no statistic is lost.
                For Each sStat In oStat
                    lShiftedSQLArray.Add( _
                   "IF INDEXPROPERTY(OBJECT_ID('[" & sOwner & "].[" _
                       & sTBLName _
                       & "]'),'" & sStat _
                       & "','IsStatistics')=1 DROP STATISTICS [" _
                       & sOwner & "].[" & sTBLName _
                       & "].[" & sStat _
                       & "]" _
                   )
                    If g_oCompareDBs.IndexExistsInSourceDatabase( _
                    sOwner, sTBLName, True, False, sStat) Then
                        indexCreation.Add( _
                            g_oCompareDBs.GetIndexDefinition( _
                            TSQL.Server.Source, _
                            sOwner, sTBLName, sStat, True))
                    Else
                        indexCreation.Add( _
                            g_oCompareDBs.GetIndexDefinition( _
                            TSQL.Server.Target, _
                            sOwner, sTBLName, sStat, True))
                    End If
                Next
            End If

            '' - get check constraints:
            Dim oCheckConstraint As List(Of String)
            oCheckConstraint = New List(Of String)
            ' Each check constraint using the column is dropped, and its definition, returned
            ' through sTmpString by AddCheckConstraint, is queued for re-creation.
            If ColumnUsedInCheckConstraint(True, sTBLName, sOwner, sCol, oCheckConstraint) Then
                sTmpString = "GET"
                For Each sCheckCon In oCheckConstraint
                    ' --- Drop constraint:
                    lShiftedSQLArray.Add( _
                        "IF OBJECTPROPERTY(OBJECT_ID('[" & sOwner & "].[" _
                            & sCheckCon _
                            & "]'),'IsCheckCnst')=1 ALTER TABLE [" _
                            & sOwner & "].[" & sTBLName _
                            & "] DROP CONSTRAINT [" & sCheckCon & "]" _
                    )
                    ' --- Re-create constraint:

                    ' ----- Get SQL:
                    If Not AddCheckConstraint( _
                    "[" & sOwner & "].[" & sTBLName & "].[" & sCheckCon & "]", _
                    ErrorMessage, sTmpString, TSQL.Server.Target) Then
                        ' Raised so the outer Catch turns it into ErrorMessage and a False result.
                        Throw New Exception( _
                            "UpdateColumn() failed when calling AddCheckConstraint()." & vbCrLf _
                            & ErrorMessage)
                    Else
                        indexCreation.Add(sTmpString)
                    End If
                Next
            End If

            '' - Drop and then re-create default:

            If iTargetColumn.is_default_cnst = False _
            And iTargetColumn.default_name.Length <> 0 Then

                ' The target has a bound default rather than a constraint, so it is unbound with
                ' sp_unbindefault behind existence checks that confirm the default is bound to
                ' this very column.
                sSQLStringBuilder.Length = 0
                sSQLStringBuilder.AppendLine( _
                    "IF OBJECTPROPERTY(OBJECT_ID('[" & iTargetColumn.default_schema & "].[" _
                    & iTargetColumn.default_name _
                    & "]'),'IsDefault')=1")

                ' Major version 9 or later uses sys.columns.default_object_id; older servers use
                ' syscolumns.cdefault.
                If mvarServerTargetMajorVersion >= 9 Then
                    sSQLStringBuilder.AppendLine( _
                        vbTab & "AND EXISTS(SELECT 1 FROM sys.columns" _
                        & " WHERE default_object_id=OBJECT_ID('[" & iTargetColumn.default_schema & "].[" _
                        & iTargetColumn.default_name _
                        & "]')")
                    sSQLStringBuilder.AppendLine( _
                        vbTab & "AND object_id=OBJECT_ID('[" & sOwner & "].[" _
                        & sTBLName _
                        & "]')AND name='" _
                        & iTargetColumn.name _
                        & "')")
                Else
                    sSQLStringBuilder.AppendLine( _
                        vbTab & "AND EXISTS(SELECT 1 FROM syscolumns" _
                        & " WHERE cdefault=OBJECT_ID('[" & iTargetColumn.default_schema & "].[" _
                        & iTargetColumn.default_name _
                        & "]')")
                    sSQLStringBuilder.AppendLine( _
                        vbTab & "AND id=OBJECT_ID('[" & sOwner & "].[" _
                        & sTBLName _
                        & "]')AND name='" _
                        & iTargetColumn.name _
                        & "')")
                End If

                sSQLStringBuilder.AppendLine( _
                    "EXEC sp_unbindefault N'[" & sOwner & "].[" _
                    & sTBLName _
                    & "].[" & iTargetColumn.name & "]'")

                lShiftedSQLArray.Add(sSQLStringBuilder.ToString)
            Else
                ' A default constraint is dropped outright; the source default is added back after
                ' the ALTER.
                If iTargetColumn.is_default_cnst Then
                    lShiftedSQLArray.Add( _
                        "IF OBJECTPROPERTY(OBJECT_ID('[" & sOwner & "].[" _
                            & iTargetColumn.default_name _
                            & "]'),'IsDefaultCnst')=1 ALTER TABLE [" _
                            & sOwner & "].[" & sTBLName _
                            & "] DROP CONSTRAINT [" & iTargetColumn.default_name & "]" _
                    )
                End If
            End If

            '' - Drop and then re-create rule:

            ' both types need to go straight in after the alter column.

            If iSourceColumn.is_computed = False Then
                '' - Alter column:
                alterColumnSql.Append("ALTER TABLE [" & sOwner & "].[" & sTBLName & "] ")
                ' The ALTER is only built when the source column is not computed; computed columns
                ' are dropped and re-added further down instead.
                alterColumnSql.Append("ALTER COLUMN [" & iTargetColumn.name & "] ")

                ' Empty BaseDataType means the source column's own type and sizes are used;
                ' otherwise the caller's type and sizes override them.
                If BaseDataType.Length = 0 Then
                    ' sys_types do not have user types with is_computed = True, 
                    '  +so only do this check for the standard types:
                    If bNeedToUpdate = False Then
                        bNeedToUpdate = (iSourceColumn.data_type <> iTargetColumn.data_type)
                    End If
                    sDataType = iSourceColumn.data_type
                    alterColumnSql.Append("[" & sDataType & "] ")

                    If iSourceColumn.is_user_defined = False Then
                        'sys_types do not have user types with is_computed = True, so only do this check for the standard types:

                        Select Case sDataType
                            Case "char", "nchar", "nvarchar", "varchar", "binary", "varbinary"
                                'sys_types do not have user types with is_computed = True, 
                                'so only do this check for the standard types:
                                If iSourceColumn.max_length <= 0 Then
                                    ' max_length of 0 or less is normalised to -1 and means MAX,
                                    ' while bNeedToUpdate compares the raw values.
                                    iSourceLength = (-1)
                                Else
                                    iSourceLength = iSourceColumn.max_length
                                End If
                                If iTargetColumn.max_length <= 0 Then
                                    iTargetLength = (-1)
                                Else
                                    iTargetLength = iTargetColumn.max_length
                                End If
                                If bNeedToUpdate = False Then
                                    bNeedToUpdate = (iSourceColumn.max_length <> iTargetColumn.max_length)
                                End If
                                If iSourceLength = (-1) Then
                                    alterColumnSql.Append("(MAX) ")
                                Else
                                    If sDataType.StartsWith("n") Then
                                        ' is a unicode type:
                                        alterColumnSql.Append("(" & (iSourceColumn.max_length * 0.5).ToString & ") ")
                                    Else
                                        alterColumnSql.Append("(" & iSourceColumn.max_length & ") ")
                                    End If
                                End If
                            Case "decimal", "numeric"
                                If bNeedToUpdate = False Then
                                    bNeedToUpdate = (iSourceColumn.precision <> iTargetColumn.precision)
                                End If
                                If bNeedToUpdate = False Then
                                    bNeedToUpdate = (iSourceColumn.scale <> iTargetColumn.scale)
                                End If
                                ' Writes both values, e.g. precision 18 and scale 2 give (18,2).
                                alterColumnSql.Append("(" & iSourceColumn.precision & "," & iSourceColumn.scale & ") ")
                            Case "float"
                                If bNeedToUpdate = False Then
                                    bNeedToUpdate = (iSourceColumn.precision <> iTargetColumn.precision)
                                End If
                                alterColumnSql.Append("(" & iSourceColumn.precision & ") ")
                            Case "xml"
                                If bNeedToUpdate = False Then
                                    bNeedToUpdate = (iSourceColumn.xml_collection_schema <> iTargetColumn.xml_collection_schema)
                                End If
                                If bNeedToUpdate = False Then
                                    bNeedToUpdate = (iSourceColumn.xml_collection_name <> iTargetColumn.xml_collection_name)
                                End If
                                If bNeedToUpdate = False Then
                                    bNeedToUpdate = (iSourceColumn.is_column_set <> iTargetColumn.is_column_set)
                                End If
                                ' A typed xml column names its schema collection; an untyped one
                                ' only gets the column set clause when the source column is the
                                ' table's column set.
                                If iSourceColumn.xml_collection_schema.Length <> 0 Then
                                    alterColumnSql.Append("(CONTENT [" & iSourceColumn.xml_collection_schema _
                                        & "].[" & iSourceColumn.xml_collection_name & "]) ")
                                Else
                                    If iSourceColumn.is_column_set Then
                                        alterColumnSql.Append("COLUMN_SET FOR ALL_SPARSE_COLUMNS ")
                                    End If
                                End If
                            Case "datetime2", "datetimeoffset", "time"
                                If bNeedToUpdate = False Then
                                    bNeedToUpdate = (iSourceColumn.scale <> iTargetColumn.scale)
                                End If
                                ' For time types scale is the fractional seconds precision, e.g.
                                ' datetime2 with scale 7 gives (7).
                                alterColumnSql.Append("(" & iSourceColumn.scale & ") ")
                        End Select
                    End If
                Else
                    ' With an explicit type, differences are measured against the target column,
                    ' using the caller's sizes.
                    If bNeedToUpdate = False Then
                        bNeedToUpdate = (iTargetColumn.data_type <> BaseDataType)
                    End If
                    sDataType = BaseDataType
                    alterColumnSql.Append("[" & sDataType & "] ")

                    Select Case sDataType
                        Case "char", "nchar", "nvarchar", "varchar", "binary", "varbinary"

                            If bNeedToUpdate = False Then
                                bNeedToUpdate = (DataLength <> iTargetColumn.max_length)
                            End If
                            ' Same rules as the source branch: DataLength 0 or less gives (MAX),
                            ' and n types are halved, e.g. DataLength 200 becomes (100).
                            If DataLength <= 0 Then
                                alterColumnSql.Append("(MAX) ")
                            ElseIf sDataType.StartsWith("n") Then
                                alterColumnSql.Append("(" & (DataLength * 0.5).ToString & ") ")
                            Else
                                alterColumnSql.Append("(" & DataLength & ") ")
                            End If
                        Case "decimal", "numeric"
                            If bNeedToUpdate = False Then
                                bNeedToUpdate = (Precision <> iTargetColumn.precision)
                            End If
                            If bNeedToUpdate = False Then
                                bNeedToUpdate = (Scale <> iTargetColumn.scale)
                            End If
                            alterColumnSql.Append("(" & Precision & "," & Scale & ") ")
                        Case "float"
                            If bNeedToUpdate = False Then
                                bNeedToUpdate = (Precision <> iTargetColumn.precision)
                            End If
                            alterColumnSql.Append("(" & Precision & ") ")
                        Case "xml"
                            If bNeedToUpdate = False Then
                                bNeedToUpdate = (iSourceColumn.xml_collection_schema <> iTargetColumn.xml_collection_schema)
                            End If
                            If bNeedToUpdate = False Then
                                bNeedToUpdate = (iSourceColumn.xml_collection_name <> iTargetColumn.xml_collection_name)
                            End If
                            If bNeedToUpdate = False Then
                                bNeedToUpdate = (iSourceColumn.is_column_set <> iTargetColumn.is_column_set)
                            End If
                            If iSourceColumn.xml_collection_schema.Length <> 0 Then
                                alterColumnSql.Append("(CONTENT [" & iSourceColumn.xml_collection_schema _
                                    & "].[" & iSourceColumn.xml_collection_name & "]) ")
                            Else
                                If iSourceColumn.is_column_set Then
                                    alterColumnSql.Append("COLUMN_SET FOR ALL_SPARSE_COLUMNS ")
                                End If
                            End If
                        Case "datetime2", "datetimeoffset", "time"
                            If bNeedToUpdate = False Then
                                bNeedToUpdate = (Scale <> iTargetColumn.scale)
                            End If
                            alterColumnSql.Append("(" & Scale & ") ")
                    End Select
                End If
                ' Collation is written only for system types and only when collations are not
                ' ignored; an empty source collation omits the clause.
                If iSourceColumn.is_user_defined = False Then
                    '  sysTypes have collation in the collations for all types - so dont include:
                    If mvarIgnoreCollations = False Then
                        If bNeedToUpdate = False Then
                            bNeedToUpdate = (iTargetColumn.collation_name <> iSourceColumn.collation_name)
                        End If
                        If iSourceColumn.collation_name.Length <> 0 Then
                            alterColumnSql.Append("COLLATE " & iSourceColumn.collation_name & " ")
                        End If
                    End If
                End If
                If iSourceColumn.is_filestream Then
                    alterColumnSql.Append("FILESTREAM ")
                End If

                If bNeedToUpdate = False Then
                    bNeedToUpdate = (iSourceColumn.is_nullable <> iTargetColumn.is_nullable)
                End If
                ' SPARSE is only written together with NULL, since only nullable columns can be
                ' sparse here.
                If iSourceColumn.is_nullable Then
                    'is_nullable:
                    If iSourceColumn.is_sparse Then
                        alterColumnSql.Append("SPARSE ")
                    End If
                    alterColumnSql.Append("NULL ")
                Else
                    alterColumnSql.Append("NOT NULL ")
                End If

                If bNeedToUpdate = False Then
                    bNeedToUpdate = (iSourceColumn.is_sparse <> iTargetColumn.is_sparse)
                End If
            End If

            ' Re-added after the ALTER, pairing with the drop queued earlier.
            If iSourceColumn.is_rowguidcol Then
                indexCreation.Add( _
                "ALTER TABLE [" & sOwner & "].[" & sTBLName & "] ALTER COLUMN [" _
                & iTargetColumn.name & "] ADD ROWGUIDCOL")
            End If

            ' A bound default is rebound with sp_bindefault when the source names a default
            ' schema; otherwise a source default constraint is added with its own definition.
            If iSourceColumn.is_default_cnst = False _
            And iSourceColumn.default_schema.Length <> 0 Then
                indexCreation.Add( _
                    "IF OBJECTPROPERTY(OBJECT_ID('[" & iSourceColumn.default_schema & "].[" _
                    & iSourceColumn.default_name _
                    & "]'),'IsDefault')=1 EXEC sp_bindefault N'[" & iSourceColumn.default_schema _
                    & "].[" & iSourceColumn.default_name _
                    & "]', N'[" & sOwner & "].[" & sTBLName & "].[" & iTargetColumn.name & "]'" _
                )
            Else
                If iSourceColumn.is_default_cnst Then
                    indexCreation.Add( _
                        "ALTER TABLE [" & sOwner & "].[" & sTBLName & "] ADD CONSTRAINT [" _
                            & iSourceColumn.default_name _
                            & "] DEFAULT " & iSourceColumn.default_def & " FOR [" & iTargetColumn.name & "]" _
                    )
                End If
            End If

            ' Drop existing rule if present and have new one if required.
            ' ONLY rebind - cannot create / drop rules without a table re-creation.
            If iTargetColumn.rule_name <> iSourceColumn.rule_name _
            Or iTargetColumn.rule_schema <> iSourceColumn.rule_schema Then
                ' Rules are only rebound, never created or dropped: the old rule is unbound when
                ' present and the source rule is bound when named.
                If iTargetColumn.rule_name.Length <> 0 Then
                    sSQLStringBuilder.Length = 0
                    sSQLStringBuilder.AppendLine( _
                        "IF OBJECTPROPERTY(OBJECT_ID('[" & iTargetColumn.rule_schema & "].[" _
                        & iTargetColumn.rule_name _
                        & "]'),'IsRule')=1")
                    sSQLStringBuilder.AppendLine( _
                        vbTab & "AND EXISTS(SELECT * FROM syscolumns" _
                        & " WHERE domain=OBJECT_ID('[" & iTargetColumn.rule_schema _
                        & "].[" & iTargetColumn.rule_name & "]')")
                    sSQLStringBuilder.AppendLine( _
                        vbTab & "AND id=OBJECT_ID('[" & sOwner & "].[" & sTBLName _
                        & "]')" & "and name='" & iTargetColumn.name & "')")

                    sSQLStringBuilder.AppendLine( _
                        "EXEC sp_unbindrule '[" & sOwner & "].[" & sTBLName _
                        & "].[" & iTargetColumn.name & "]'")

                    lShiftedSQLArray.Add(sSQLStringBuilder.ToString)

                End If

                If iSourceColumn.rule_name.Length <> 0 Then
                    indexCreation.Add( _
                        "IF OBJECTPROPERTY(object_id('[" & iSourceColumn.rule_schema & "].[" _
                        & iSourceColumn.rule_name _
                        & "]'),'IsRule')=1 EXEC sp_bindrule '[" & iSourceColumn.rule_schema _
                        & "].[" & iSourceColumn.rule_name _
                        & "]', '[" & sOwner & "].[" & sTBLName & "].[" & iTargetColumn.name & "]'" _
                    )
                End If

            End If

            Dim arrFK_ As List(Of String())

            ' Each entry holds schema, table and constraint name at positions 0, 1 and 2.
            arrFK_ = GetForeignKeysThatUseColumn(sOwner, sTBLName, iTargetColumn.name)
            If g_oUserSettings.CheckSchemaForMissingObjects Then
                ' we can drop and re-create FKs.
                For Each sFK As String() In arrFK_
                    ' Foreign keys are only dropped here; bTableHasKeys then sets the global
                    ' recheck flag so they are recreated by the later missing-object pass.
                    lShiftedSQLArray.Add( _
                        "IF OBJECTPROPERTY(OBJECT_ID('[" & sFK(0) & "].[" _
                            & sFK(1) _
                            & "]'),'IsTable')=1 AND OBJECTPROPERTY(OBJECT_ID('[" & sFK(0) & "].[" & sFK(2) _
                            & "]'),'IsForeignKey')=1 ALTER TABLE [" _
                            & sFK(0) & "].[" & sFK(1) _
                            & "] DROP CONSTRAINT [" & sFK(2) & "]" _
                    )
                    bTableHasKeys = True
                Next
            Else
                ' Without the missing-object check the keys could not be restored, so the change
                ' is refused with a list of the blocking keys.
                sSQLStringBuilder.Length = 0
                If arrFK_.Count <> 0 Then
                    sSQLStringBuilder.AppendLine( _
                        "Column cannot be changed as foreign key(s) rely on it.")
                    For Each sFK As String() In arrFK_
                        sSQLStringBuilder.AppendLine( _
                            "[" & sFK(0) & "].[" & sFK(1) _
                            & "].[" & sFK(2) & "]")
                    Next
                    sSQLStringBuilder.AppendLine( _
                        "Selecting DB Ghost to check for missing objects," _
                        & " will allow the process to drop and re-create the key(s).")
                    Throw New Exception(sSQLStringBuilder.ToString)
                End If
            End If

            ' Column dependants on index:
            ' is bNeedToUpdate=true then we may not be able to alter the column directly
            ' In this case we drop the related indexes and foreign keys and create them again.
            If ColumnUsedInIndex(True, sTBLName, sOwner, sCol, sTArray) Then
                ' if the index has more than one column, but the column we are changing, we can't touch:
                For Each sIndex In sTArray
                    Dim iCol As CompAndSync.IndexProperties
                    iCol = g_oCompareDBs.GetIndexAsStructure( _
                        TSQL.Server.Target, sOwner, sTBLName, True, False, sIndex)
                    ' An index covering more than one column forces every related index to be
                    ' dropped and re-created.
                    If iCol.column_list.Count > 1 Then
                        ' throw the exception that means we have a dependant index that cannot
                        ' go straight onto the alter column statement directly:
                        bRecreateTable = True
                        Exit For
                    End If
                Next
                'in all of the following if, the index has 1 column only...
                If Not bRecreateTable Then
                    ' iTargetColumn is column we are intending to change to iSourceColumn attributes.
                    ' bNeedToUpdate refers to the index column
                    Select Case iTargetColumn.data_type
                        ' A single-column index is kept only when the type is unchanged and the
                        ' new length is not shorter; MAX in the source is treated as the target
                        ' length. For example varchar(50) to varchar(100) keeps the index, while
                        ' varchar(100) to varchar(20) recreates it.
                        Case "varchar", "nvarchar", "varbinary"
                            ' these are the ones that can be 8000 or 4000 in size:

                            If (iSourceColumn.data_type = iTargetColumn.data_type) _
                            And (IIf(iSourceColumn.max_length <= 0, _
                                iTargetColumn.max_length, iSourceColumn.max_length) >= _
                                 iTargetColumn.max_length) _
                            And (iTargetColumn.data_type <> "sysname") Then
                                ' if the source is shorter than the target AND is string and 
                                ' the index is unique: cant guarantee uniqueness and so would 
                                ' either need to create index or unique cons.. wont do that
                            Else
                                ' primary keys cannot contain these types anyway
                                ' so will be unique constraints and if they contain these
                                ' types we cant decide if the unique constraint will still be
                                ' valid... safe condition.
                                bRecreateTable = True
                            End If
                        ' Any other data type always has its indexes dropped and re-created.
                        Case Else
                            bRecreateTable = True
                    End Select
                    If bRecreateTable = False Then
                        ' the column attributes have been checked and found ok.
                        ' now check collation and nullability:
                        ' (unique keys cannot be on nullable columns.
                        If iSourceColumn.collation_name <> iTargetColumn.collation_name Then
                            ' collation has been altered.
                            bRecreateTable = True
                        Else
                            If iSourceColumn.is_nullable <> iTargetColumn.is_nullable Then
                                ' nullable property of column has been altered.
                                bRecreateTable = True
                            End If
                        End If
                    End If
                End If
                If bRecreateTable Then
                    ' drop them and re-create them.
                    For Each sIndex In sTArray

                        ' A full text index that uses this index as its key must go first, or the
                        ' drop fails.
                        DropRelatedFullTextIndex_WhenIsFulltextKey(sOwner, sTBLName, sIndex)

                        ' Major version 9 or later uses DROP INDEX name ON table; older servers
                        ' use the table.index form. A non-null IsClustered result serves as the
                        ' existence test.
                        If g_oTSQL.TargetServerVersion >= 9 Then
                            lShiftedSQLArray.Add( _
                                "IF INDEXPROPERTY(OBJECT_ID('[" & sOwner & "].[" _
                                    & sTBLName _
                                    & "]'),'" & sIndex _
                                    & "','IsClustered') IS NOT NULL DROP INDEX [" _
                                    & sIndex & "] ON [" & sOwner & "].[" & sTBLName & "]" _
                            )
                        Else
                            lShiftedSQLArray.Add( _
                                "IF INDEXPROPERTY(OBJECT_ID('[" & sOwner & "].[" _
                                    & sTBLName _
                                    & "]'),'" & sIndex _
                                    & "','IsClustered') IS NOT NULL DROP INDEX [" _
                                    & sOwner & "].[" & sTBLName & "].[" & sIndex & "]" _
                            )
                        End If

                        ' Re-created from the source definition when the source has the index,
                        ' otherwise from the target definition.
                        If g_oCompareDBs.IndexExistsInSourceDatabase( _
                        sOwner, sTBLName, True, False, sIndex) Then
                            indexCreation.Add( _
                                g_oCompareDBs.GetIndexDefinition( _
                                    TSQL.Server.Source, _
                                    sOwner, sTBLName, sIndex, True))
                        Else
                            indexCreation.Add( _
                                g_oCompareDBs.GetIndexDefinition( _
                                    TSQL.Server.Target, _
                                    sOwner, sTBLName, sIndex, True))
                        End If

                    Next
                End If
            End If

            '- The unique constraints:
            If ColumnUsedInUniqueConstraint(True, sTBLName, sOwner, sCol, sT2Array) Then
                ' Unique constraints using the column are always dropped and re-created, with no
                ' single-column exemption.
                For Each sUQ In sT2Array
                    '- drop:

                    DropRelatedFullTextIndex_WhenIsFulltextKey(sOwner, sTBLName, sUQ)

                    lShiftedSQLArray.Add( _
                        "IF INDEXPROPERTY(OBJECT_ID('[" & sOwner & "].[" _
                            & sTBLName _
                            & "]'),'" & sUQ _
                            & "','IsUnique')=1 ALTER TABLE [" _
                            & sOwner & "].[" & sTBLName _
                            & "] DROP CONSTRAINT [" & sUQ & "]" _
                    )
                    '- create:

                    If g_oCompareDBs.IndexExistsInSourceDatabase( _
                    sOwner, sTBLName, True, True, sUQ) Then
                        indexCreation.Add( _
                            g_oCompareDBs.GetPKandUQDefinition( _
                            sOwner, sTBLName, sUQ, TSQL.Server.Source))
                    Else
                        indexCreation.Add( _
                            g_oCompareDBs.GetPKandUQDefinition( _
                            sOwner, sTBLName, sUQ, TSQL.Server.Target))
                    End If
                Next
            End If

            '- The pk:
            If ColumnUsedInPrimaryKeyConstraint(True, sTBLName, sOwner, _
                sCol, sT2Array) Then
                ' The primary key is handled like the unique constraints, and also sets
                ' bTableHasKeys because referencing foreign keys may have been lost.
                For Each sUQ In sT2Array
                    '- drop:

                    DropRelatedFullTextIndex_WhenIsFulltextKey(sOwner, sTBLName, sUQ)

                    lShiftedSQLArray.Add( _
                        "IF INDEXPROPERTY(OBJECT_ID('[" & sOwner & "].[" _
                            & sTBLName _
                            & "]'),'" & sUQ _
                            & "','IsUnique')=1 ALTER TABLE [" _
                            & sOwner & "].[" & sTBLName _
                            & "] DROP CONSTRAINT [" & sUQ & "]" _
                    )
                    '- create:

                    If g_oCompareDBs.IndexExistsInSourceDatabase( _
                    sOwner, sTBLName, True, True, sUQ) Then
                        indexCreation.Add( _
                            g_oCompareDBs.GetPKandUQDefinition( _
                            sOwner, sTBLName, sUQ, TSQL.Server.Source))
                    Else
                        indexCreation.Add( _
                            g_oCompareDBs.GetPKandUQDefinition( _
                            sOwner, sTBLName, sUQ, TSQL.Server.Target))
                    End If
                    bTableHasKeys = True
                Next
            End If

            'Are there dependents(views/udfs) on this column being updated, if so drop:
            Dim lstRetry As New List(Of CompAndSync.RetryRecord)
            ' Drop statements for dependent views and functions are appended, and lstRetry records
            ' them so they can be re-created after success.
            GetRelatedViewsAndUDFsToDrop(sOwner, sTBLName, lShiftedSQLArray, lstRetry)

            ' A column that is or becomes computed is dropped rather than altered.
            If iTargetColumn.is_computed _
            Or iSourceColumn.is_computed Then
                '- if a column is/will be computed, then a check constraint dependent may cause a problem.
                lShiftedSQLArray.Add( _
                    "ALTER TABLE [" & sOwner & "].[" & sTBLName _
                        & "] DROP COLUMN [" & iTargetColumn.name & "]")
            End If

            ' Inserted at the head of the re-create list so the new computed column exists before
            ' indexes or constraints that reference it come back.
            If iSourceColumn.is_computed Then
                '- if the source is computed:
                indexCreation.Insert(0, _
                    "ALTER TABLE [" & sOwner & "].[" & sTBLName _
                        & "] ADD " & GetColumnAsSQL(iSourceColumn, iSourceColumn.is_nullable))
            End If

            ' When no attribute differed, only the drops and re-creates run, which still rebuilds
            ' the dependants.
            If bNeedToUpdate Then
                lShiftedSQLArray.Add(alterColumnSql.ToString)
            End If

            ' Final order: drops, then the ALTER, then re-creates.
            lShiftedSQLArray.AddRange(indexCreation)

            If lShiftedSQLArray.Count = 0 Then
                Return True
            End If

            ' Several statements are wrapped in BEGIN and COMMIT so the change applies as one
            ' unit; a single statement runs alone.
            If lShiftedSQLArray.Count > 1 Then
                lShiftedSQLArray.Insert(0, "BEGIN TRANSACTION")
                lShiftedSQLArray.Add("COMMIT TRANSACTION")
                bOutsideTransaction = True
            End If

            '  try to create everything.
            For Each sTempSQLString In lShiftedSQLArray
                If Not g_oTSQL.ExecuteNoRs( _
                TSQL.Server.Target, sTempSQLString, ErrorMessage) Then
                    ' Stops at the first failing statement, with ErrorMessage set by ExecuteNoRs.
                    Return False
                End If
            Next

            ' The transaction wrappers are removed so the captured script holds only the change
            ' statements.
            If bOutsideTransaction Then
                lShiftedSQLArray.RemoveAt(0)
                lShiftedSQLArray.RemoveAt(lShiftedSQLArray.Count - 1)
            End If

            '- capture SQL:
            CaptureSQL("Updating column " & OwnerTableNameColumnName, String.Empty, False)
            For Each sTempSQLString In lShiftedSQLArray
                CaptureSQL(String.Empty, sTempSQLString, True)
            Next

            ' Re-creates the views and functions dropped above, using the retry list.
            AddDroppedRelatedObjects(lstRetry)

            If bTableHasKeys AndAlso Not g_bRecheckForMissingFKs Then
                g_bRecheckForMissingFKs = True
            End If

            ' The position is checked again after the change (True flag). If it still differs and
            ' a rebuild is allowed, the table is rebuilt anyway.
            If (ableToRecreateTable _
                AndAlso mvarCheckOrdinalPosition _
            AndAlso (iSourceColumn.ordinal_position.ToString _
                <> g_oCompareDBs.GetColumnOrdinalPosition( _
                    sOwner, sTBLName, sCol, True))) Then

                Return ReCreateTableWithColumnChange(sOwner, sTBLName, _
                "To alter the column a table rebuild is required as the columns ordinal position cannot be altered using the alter table syntax.", String.Empty)

            End If

            RefreshTableColumnDependents(sOwner, sTBLName, sCol)

            Return True
        Catch ex As Exception
            ' Collects every exception thrown above, including the rebuild-not-possible and
            ' foreign key messages, into the caller's ErrorMessage.
            ErrorMessage = ex.Message
            Return False
        Finally
            ' Runs on every exit, including the early Returns: it closes a reader left open and
            ' restores session options through ResetSetOptions.
            If oRs_ IsNot Nothing AndAlso Not oRs_.IsClosed Then oRs_.Close()
            ResetSetOptions()
        End Try
    End Function

#End Region ' this is the routine used at upgrade.
#End Region

End Class
