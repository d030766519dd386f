' Creates tables and adds columns on the target database from source-side definitions, and brings
' a user's or role's permissions and role membership in line with the source. Each public method
' reads metadata through g_oCompareDBs, builds T-SQL text, runs it on the target through
' g_oTSQL.ExecuteNoRs and, only after success, records it through CaptureSQL for the generated
' script. When a plain ALTER cannot reproduce the source column, AddColumn hands the work to
' ReCreateTableWithColumnChange instead. Failures come back as False with the message in the ByRef
' error string. ResetSetOptions is called in the Finally of every add, permission and role method.
Imports System.Text
Partial Friend Class AddDropOrChange

#Region " Add statements "

    ''' <summary>
    ''' Builds up to two batches: SET options plus CreateTableSQL, then an existence-guarded create
    ''' with table options and extended properties. Batches run in order on the target and are
    ''' captured only after all of them succeed. Any exception, including a failed batch, ends up as
    ''' False with its message in sErr.
    ''' </summary>
    Friend Function AddTable(ByVal SchemaTableName As String, ByRef sErr As String) As Boolean

        Try
            Dim UseTransaction As Boolean
            Dim sOwner As String = String.Empty
            Dim sName As String = String.Empty
            Dim sCreate As String
            Dim sSQLStmt As String
            Dim arrSQL As New Generic.List(Of String)
            Dim sb As New StringBuilder
            Dim sb2 As New StringBuilder
            Dim sExtProp As String
            Dim NewColl As New Collection
            Dim RollbackStmt As String = String.Empty
            Dim CreateTableSQL As String = String.Empty

            ' Splits the incoming schema-qualified name into owner and table so each part can be
            ' quoted separately below.
            SeperateOwnerNameFromString(SchemaTableName, sOwner, sName)

            Dim TableProperties As CompAndSync.TableProperties = Me.g_oCompareDBs.GetSourceTableProperties(sOwner, sName)

            Me.g_oCompareDBs.GetTableColumnProperties(sOwner, sName, TSQL.Server.Source, NewColl, False)

            ' Produces two forms of the create: the returned text goes inside the guarded second
            ' batch, while CreateTableSQL, filled ByRef, goes into the first batch after the SET
            ' options.
            sCreate = GetCreateTableSQL(NewColl, sOwner, sName, UseTransaction, 2, CreateTableSQL)

            'If table relies on these settings then script out before table create.
            If TableProperties.uses_ansi_nulls Then
                sb2.AppendLine("SET ANSI_NULLS ON")
            Else
                sb2.AppendLine("SET ANSI_NULLS OFF")
            End If
            If TableProperties.is_quoted_ident_on Then
                sb2.AppendLine("SET QUOTED_IDENTIFIER ON")
            Else
                sb2.AppendLine("SET QUOTED_IDENTIFIER OFF")
            End If

            'This setting is required when creating computed columns as indexes etc are being created.
            If TableProperties.has_index_or_stat_on_computed_column Then
                sb2.AppendLine("SET ARITHABORT ON")
            End If

            ' The SET options and CreateTableSQL form the first batch; setting Length to 0 empties
            ' sb2 so it can be reused for the second batch.
            sb2.AppendLine(CreateTableSQL)

            arrSQL.Add(sb2.ToString)
            sb2.Length = 0

            ' The guard makes the second batch do nothing when a base table with this schema and
            ' name already exists; single quotes are doubled because the names sit inside string
            ' literals.
            sb2.AppendLine("IF NOT EXISTS(SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='" & sOwner.Replace("'", "''") & "' AND TABLE_NAME='" & sName.Replace("'", "''") & "' AND TABLE_TYPE='BASE TABLE')")
            sb2.AppendLine("BEGIN")
            sb2.AppendLine(sCreate)

            ' Each table option or extended property sets UseTransaction, so the create and its
            ' follow-up statements commit or fail as one unit.
            If TableProperties.large_value_types_out_of_row = True Then
                sb2.AppendLine()
                sb2.AppendLine("    EXEC sp_tableoption '[" & Replace(TableProperties.schema, "'", "''") & "].[" & Replace(TableProperties.name, "'", "''") & "]', 'large value types out of row', 1")
                UseTransaction = True
            End If

            If TableProperties.lock_on_bulk_load = True Then
                sb2.AppendLine()
                sb2.AppendLine("    EXEC sp_tableoption '[" & Replace(TableProperties.schema, "'", "''") & "].[" & Replace(TableProperties.name, "'", "''") & "]', 'table lock on bulk load', 1")
                UseTransaction = True
            End If

            If TableProperties.text_in_row_limit <> 0 Then
                sb2.AppendLine()
                ' The limit is appended as a number, e.g. a text_in_row_limit of 256 gives "'text
                ' in row', 256".
                sb2.AppendLine("    EXEC sp_tableoption '[" & Replace(TableProperties.schema, "'", "''") & "].[" & Replace(TableProperties.name, "'", "''") & "]', 'text in row', " & CStr(TableProperties.text_in_row_limit))
                UseTransaction = True
            End If

            'If there are extended properties then create them also;
            If TableProperties.extended_properties.Count Then
                ' Extended properties arrive as ready-made statements and are appended verbatim,
                ' indented inside the BEGIN/END block.
                For Each sExtProp In TableProperties.extended_properties
                    sb2.AppendLine()
                    sb2.AppendLine("    " & sExtProp)

                    UseTransaction = True
                Next
            End If

            sb2.Append("END")

            If UseTransaction = True Then

                ' Snapshot taken before the transaction wrapper is added, so RollbackStmt holds
                ' the plain BEGIN...END batch.
                RollbackStmt = sb2.ToString

                sb2.Insert(0, "BEGIN TRANSACTION" & vbNewLine)
                sb2.AppendLine()
                sb2.AppendLine("COMMIT TRANSACTION")
            End If

            arrSQL.Add(sb2.ToString)

            ' Runs the batches in list order; the first failure throws, later batches are skipped,
            ' and the Catch returns False.
            For Each sSQLStmt In arrSQL
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQLStmt, sErr) = False Then
                    Throw New Exception(sErr)
                End If
            Next

            'If necessary remove the create statement and just leave the add extended property statement(s).
            If UseTransaction = True Then
                ' Swaps the transaction-wrapped last batch for the unwrapped snapshot, so the
                ' captured script holds the batch without BEGIN/COMMIT TRANSACTION.
                arrSQL.RemoveAt(arrSQL.Count - 1)
                arrSQL.Add(RollbackStmt)
            End If

            CaptureSQL("Creating Table " & SchemaTableName, String.Empty, False)
            For Each sSQLStmt In arrSQL
                CaptureSQL(String.Empty, sSQLStmt, True)
            Next

            'Sql2005 sysdiagrams requires extended properties for the diagramming tool to work correctly.
            If TableProperties.extended_properties.Count = 0 AndAlso sOwner = "dbo" And sName = "sysdiagrams" Then
                ' Runs after capture and only for dbo.sysdiagrams when the source supplied no
                ' extended properties; AddExtProp reports its own errors through sErr.
                AddExtProp("[" & sOwner & "].[" & sName & "].[microsoft_database_tools_support]", sErr, ExtPropLevel.level1, CompareDatabases.ExtendedPropertySQLObject.exTABLE)
            End If

            Return True

        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally

            ' Runs on success and failure alike, after whatever SET options the batches issued.
            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' MakeColNullable lets AddColumn's retry emit the column definition as nullable.
    ''' </summary>
    Private Function GetColumnAsSQL(ByVal Column As CompAndSync.ColumnProperties, ByVal MakeColNullable As Boolean) As String
        Return Me.g_oCompareDBs.GetColumnAsSQL(Column, MakeColNullable)
    End Function


    ''' <summary>
    ''' Has no Catch, so query errors propagate to the caller; AddColumn's own Catch turns them into
    ''' a False result.
    ''' </summary>
    Private Function TableHasSparseColumn(ByVal Schema As String, ByVal TableName As String) As Boolean

        Dim Reader As SqlClient.SqlDataReader = Nothing
        Try

            ' Targets below version 10 are treated as having no sparse columns without running a
            ' query.
            If g_oTSQL.TargetServerVersion < 10 Then Return False

            ' The IF/ELSE form always yields exactly one row holding 1 or 0, so a single Read is
            ' enough.
            Dim Sql As String = "if exists(select 1 from sys.columns where object_id=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]') and is_sparse=1)select 1 else select 0"
            Dim ErrorMessage As String = String.Empty
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, Sql, ErrorMessage, Reader) Then Throw New Exception(ErrorMessage)
            Reader.Read()
            Return CBool(Reader(0))

        Finally
            ' The reader is closed on every path, including an early return or a thrown error.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as TableHasSparseColumn but returns the number of sparse columns; targets below
    ''' version 10 report 0.
    ''' </summary>
    Private Function GetTableSparseColumnCount(ByVal Schema As String, ByVal TableName As String) As Integer

        Dim Reader As SqlClient.SqlDataReader = Nothing
        Try

            If g_oTSQL.TargetServerVersion < 10 Then Return 0

            Dim Sql As String = "select count(*) from sys.columns where object_id=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]') and is_sparse=1"
            Dim ErrorMessage As String = String.Empty
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, Sql, ErrorMessage, Reader) Then Throw New Exception(ErrorMessage)
            Reader.Read()
            Return CInt(Reader(0))

        Finally
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
        End Try

    End Function

    ''' <summary>
    ''' Adds one source column to an existing target table, or delegates to
    ''' ReCreateTableWithColumnChange when ALTER TABLE cannot give the same result. A failed add of
    ''' a NOT NULL column can be retried once as nullable. A successful add may still trigger a
    ''' rebuild when the ordinal position differs.
    ''' </summary>
    Public Function AddColumn(ByVal SchemaTableNameColumnName As String, ByRef sErr As String, Optional ByVal bMakeColNullable As Boolean = False) As Boolean

        Dim sCol As CompAndSync.ColumnProperties
        Dim sb As StringBuilder
        Dim sSql As String
        Dim sc1 As String = String.Empty
        Dim sc2 As String = String.Empty
        Dim sOwner As String = String.Empty
        Dim sTableSchema As String
        Dim bAddDefaultCnst As Boolean
        Dim bColNotNullable As Boolean

        Try

            ' The first call yields the owner and a table-plus-column remainder; the second call
            ' splits that remainder into table (sc1) and column (sc2).
            SeperateOwnerNameFromString(SchemaTableNameColumnName, sOwner, sc1)
            SeperateOwnerNameFromString(sc1, sc1, sc2)

            Dim bCaseSensitive As Boolean = g_oCompareDBs.ComparisonIsCaseSensitive

            ' Lowercases the key when comparison is case-insensitive, so "[dbo].[Orders]" is
            ' looked up as "[dbo].[orders]" to match entries in ListOfTablesRecreated.
            sTableSchema = IIf(bCaseSensitive, "[" & sOwner & "].[" & sc1 & "]", ("[" & sOwner & "].[" & sc1 & "]").ToLowerInvariant)

            ' A table already in ListOfTablesRecreated is left untouched and counted as success.
            If ListOfTablesRecreated.Contains(sTableSchema) Then Return True

            sCol = g_oCompareDBs.GetSourceTableColumnAsStructure(sOwner, sc1, sc2)

            ' GENERATED ALWAYS columns are never added by ALTER here; any type other than
            ' NOT_APPLICABLE forces a rebuild.
            If sCol.generated_always_type <> CompAndSync.GeneratedAlwaysType.NOT_APPLICABLE Then
                Dim Reason As String = "Adding the GENERATED ALWAYS column [" & sCol.name & "] requires a table rebuild."
                Return ReCreateTableWithColumnChange(sOwner, sc1, Reason, String.Empty)
            End If

            If sCol.is_sparse AndAlso Not TableHasSparseColumn(sOwner, sc1) Then
                Return ReCreateTableWithColumnChange(sOwner, sc1, "A table rebuild is required to add the column as the column is the first sparse column for the table.", String.Empty)
            End If

            'If the new column is not sparse an it is last column of a column set then the table must be re-created to add the column.
            If sCol.is_column_set AndAlso TableHasSparseColumn(sOwner, sc1) Then
                Return ReCreateTableWithColumnChange(sOwner, sc1, "A table rebuild is required to add the column for the column to be added to the column set.", String.Empty)
            End If

            ' A bound default (default_schema set, not a constraint) on a NOT NULL column forces a
            ' rebuild under automatic update; otherwise it is marked for sp_bindefault below.
            If sCol.default_schema.Length AndAlso Not sCol.is_default_cnst Then
                If sCol.is_nullable = False And g_oUserSettings.UpdateDBAutomatically Then
                    Return ReCreateTableWithColumnChange(sOwner, sc1, "A table rebuild is required to add the column as the alter table syntax will not apply the default to the new not nullable column.", String.Empty)
                Else
                    bAddDefaultCnst = True
                End If
            End If

            sb = New StringBuilder

            ' ANSI_PADDING is emitted only when the source recorded a setting; when it is null the
            ' session setting is left alone.
            If sCol.uses_ansi_trim_is_null = False Then
                If sCol.uses_ansi_trim = True Then
                    sb.AppendLine("SET ANSI_PADDING ON")
                Else
                    sb.AppendLine("SET ANSI_PADDING OFF")
                End If
            End If

            ' The guard makes the batch a no-op unless the table exists and the column does not,
            ' so running it again changes nothing.
            sb.AppendLine("IF EXISTS(SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='" & sOwner.Replace("'", "''") & "' AND TABLE_NAME='" & sc1.Replace("'", "''") & "') AND " & _
                "NOT EXISTS(SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='" & sOwner.Replace("'", "''") & "' AND TABLE_NAME='" & sc1.Replace("'", "''") & "' AND COLUMN_NAME='" & sc2.Replace("'", "''") & "')")

            sb.AppendLine("BEGIN")
            sb.Append("	ALTER TABLE [" & sOwner & "].[" & sc1 & "] ADD " & GetColumnAsSQL(sCol, bMakeColNullable))

            Dim bUpdate As Boolean

            'If the column is not nullable then additional steps are required when adding the column.
            If sCol.is_computed = False Then

                ' Decided only for non-computed columns; for computed columns bColNotNullable
                ' stays False, so the nullable retry below never applies to them.
                If sCol.is_nullable = True Or bMakeColNullable = True Then
                    bColNotNullable = False
                Else
                    bColNotNullable = True
                End If

                If bAddDefaultCnst = True Then

                    'bindefault is used if backwards compatibility is turned on.
                    'If the default is already there then continue.
                    Dim sCol2 As Collection = Nothing
                    Dim sName2 As String
                    Dim sTmp As String

                    ' When NoDefaultsMissing returns False it fills sCol2 with names; if
                    ' "[schema].[name]" of this default is among them, no sp_bindefault is
                    ' emitted.
                    If g_oCompareDBs.NoDefaultsMissing(sCol2, True) = False Then
                        sName2 = "[" & sCol.default_schema & "].[" & sCol.default_name & "]"
                        For Each sTmp In sCol2
                            If sName2 = sTmp Then
                                bAddDefaultCnst = False
                                Exit For
                            End If
                        Next
                    End If

                    If bAddDefaultCnst = True Then
                        sb.AppendLine()
                        sb.Append("	EXEC sp_bindefault '[" & Replace(sCol.default_schema, "'", "''") & "].[" & Replace(sCol.default_name, "'", "''") & "]','[" & Replace(sOwner, "'", "''") & "].[" & Replace(sc1, "'", "''") & "].[" & Replace(sc2, "'", "''") & "]'")
                        bUpdate = True
                    End If
                End If
            End If

            ' A type with its own bound default is unbound from the column first, then the
            ' source's named DEFAULT constraint is added in the same batch.
            If sCol.is_default_cnst = True AndAlso sCol.data_type_has_default Then
                sb.AppendLine()
                sb.Append("	")
                sb.AppendLine("EXEC sp_unbindefault '[" & Replace(sOwner, "'", "''") & "].[" & Replace(sc1, "'", "''") & "].[" & Replace(sc2, "'", "''") & "]'")
                sb.Append("	")
                sb.Append("ALTER TABLE [" & sOwner & "].[" & sc1 & "] ADD CONSTRAINT [" & sCol.default_name & "] DEFAULT " & sCol.default_def & " FOR [" & sc2 & "]")
                bUpdate = True
            End If

            If sCol.rule_schema.Length Then
                Dim bAdd As Boolean = True
                Dim sCol2 As Collection = Nothing
                Dim sName2 As String
                Dim sTmp As String

                ' Same lookup as for defaults: a rule whose "[schema].[name]" appears in the
                ' collection from NoRulesMissing is not bound.
                If g_oCompareDBs.NoRulesMissing(sCol2, True) = False Then
                    sName2 = "[" & sCol.rule_schema & "].[" & sCol.rule_name & "]"
                    For Each sTmp In sCol2
                        If sName2 = sTmp Then
                            bAdd = False
                            Exit For
                        End If
                    Next
                End If

                If bAdd = True Then
                    sb.AppendLine()
                    sb.Append("	EXEC sp_bindrule '[" & Replace(sCol.rule_schema, "'", "''") & "].[" & Replace(sCol.rule_name, "'", "''") & "]', '[" & Replace(sOwner, "'", "''") & "].[" & Replace(sc1, "'", "''") & "].[" & Replace(sc2, "'", "''") & "]'")
                    bUpdate = True
                End If
            End If

            sb.AppendLine()
            sb.AppendLine("END")

            ' The captured text is taken here, before any transaction wrapper is inserted.
            sSql = sb.ToString

            ' Only batches with extra statements after the ALTER are wrapped in a transaction, so
            ' the column and its default, constraint or rule land together.
            If bUpdate Then
                sb.Insert(0, "BEGIN TRANSACTION" & vbNewLine)
                sb.AppendLine("COMMIT TRANSACTION")
            End If

            If Me.g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sb.ToString, sErr) = False Then
                ' Retries once with bMakeColNullable True; in that call bColNotNullable is
                ' computed as False, so a second failure returns False instead of recursing again.
                If bColNotNullable And g_oUserSettings.CheckSchemaForDifferencesWithinObjects Then
                    Return Me.AddColumn(SchemaTableNameColumnName, sErr, True)
                Else
                    Return False
                End If
            End If

            CaptureSQL("Creating Column " & SchemaTableNameColumnName, sSql, True)

            ' get here and need to check the ordinal positions
            If Not Me.mvarCheckOrdinalPosition OrElse Not sCol.ordinal_position.ToString <> g_oCompareDBs.GetColumnOrdinalPosition(sOwner, sc1, sCol.name, False) OrElse Not g_oUserSettings.UpdateDBAutomatically Then Return True

            ' rebuild table to get the ordinal positions right
            Return ReCreateTableWithColumnChange(sOwner, sc1, "A table rebuild is required to add the column and ensure the ordinal position is correct.", String.Empty)

        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally

            ResetSetOptions()

        End Try

    End Function

#End Region

    ''' <summary>
    ''' Compares the permission_name to state_desc maps of source and target for one principal and
    ''' issues GRANT/DENY for new or changed entries and REVOKE for target-only ones. The statements
    ''' run as a single batch guarded by USER_ID. The guest user on a target of version 8 or lower
    ''' is handled through sp_grantdbaccess and sp_dropuser, which run immediately.
    ''' </summary>
    Public Function UpdateUserAndRolePermissions(ByVal UserOrRoleName As String, ByRef ErrorMessage As String) As Boolean

        Dim sbSQL As System.Text.StringBuilder
        Dim arrPerm As New List(Of String)
        Dim vPerm_s As CompAndSync.UserAndRolePermissionProperties
        Dim vPerm_t As CompAndSync.UserAndRolePermissionProperties
        Dim sPerm As String
        Dim sSql As String
        Dim InsertAsNewPerm As Boolean
        Dim bUpdate As Boolean

        Dim Lst_s As New Dictionary(Of String, String), Lst_t As New Dictionary(Of String, String)

        Try

            ' Strips one pair of enclosing brackets, e.g. "[guest]" becomes "guest", so the name
            ' compares against "guest" and can be re-bracketed below.
            If Microsoft.VisualBasic.Left(UserOrRoleName, 1) = "[" And Microsoft.VisualBasic.Right(UserOrRoleName, 1) = "]" Then
                UserOrRoleName = Mid(UserOrRoleName, 2, Len(UserOrRoleName) - 2)
            End If

            'Retrieve user permissions in source table.
            For Each vPerm_s In g_oCompareDBs.GetUserAndRolePermissions(TSQL.Server.Source, UserOrRoleName)
                InsertAsNewPerm = True
                'guest user permissions are handled differently in SQL2000 and SQL2005.
                If g_oTSQL.TargetServerVersion <= 8 And g_oTSQL.SourceServerVersion > 8 AndAlso (Not UserOrRoleName = "guest") AndAlso (vPerm_s.permission_name = "CONNECT" Or vPerm_s.permission_name = "CONNECT REPLICATION") Then InsertAsNewPerm = False
                ' Dictionary.Add throws on a repeated permission name; the Catch then returns
                ' False with that message.
                If InsertAsNewPerm Then Lst_s.Add(vPerm_s.permission_name, vPerm_s.state_desc)
            Next

            'Retrieve user permissions in target table.
            For Each vPerm_t In g_oCompareDBs.GetUserAndRolePermissions(TSQL.Server.Target, UserOrRoleName)
                InsertAsNewPerm = True
                'guest user permissions are handled differently in SQL2000 and SQL2005.
                If g_oTSQL.TargetServerVersion <= 8 And g_oTSQL.SourceServerVersion > 8 AndAlso (Not UserOrRoleName = "guest") AndAlso (vPerm_t.permission_name = "CONNECT" Or vPerm_t.permission_name = "CONNECT REPLICATION") Then InsertAsNewPerm = False
                If InsertAsNewPerm Then Lst_t.Add(vPerm_t.permission_name, vPerm_t.state_desc)
            Next

            'Add or alter user permissions.
            For Each kvp In Lst_s
                bUpdate = False

                If Lst_t.ContainsKey(kvp.Key) Then
                    If Lst_t(kvp.Key) <> kvp.Value Then 'permission state has changed from source server.
                        bUpdate = True
                    End If
                    ' Matched keys are removed whether or not the state changed, so after this
                    ' loop Lst_t holds only permissions that exist on the target alone.
                    Lst_t.Remove(kvp.Key)   'key will be in list even if teh permission state has not changed.
                Else
                    bUpdate = True
                End If

                If bUpdate Then
                    ' GRANT_WITH_GRANT_OPTION is not a valid statement verb, so it is rewritten as
                    ' GRANT ... WITH GRANT OPTION.
                    If kvp.Value = "GRANT_WITH_GRANT_OPTION" Then
                        sSql = "GRANT " & kvp.Key.ToUpperInvariant.Trim & " TO [" & UserOrRoleName & "] WITH GRANT OPTION"
                    Else
                        If UserOrRoleName = "guest" And g_oTSQL.TargetServerVersion <= 8 Then
                            'Must handle guest user differently in sql 2000.  Cannot deny or revoke guest user connect permission.
                            If kvp.Key.ToUpperInvariant.Trim = "CONNECT" Then
                                ' Any state starting with "G" grants access; DENY or other states
                                ' drop the guest user, and that statement runs at once rather than
                                ' joining the batch.
                                If kvp.Value.StartsWith("G") Then
                                    sSql = "EXEC sp_grantdbaccess 'guest'"
                                Else
                                    'deny or remove guest user connect
                                    sSql = "EXEC sp_dropuser 'guest'"
                                End If
                                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSql, ErrorMessage) = False Then Return False
                                CaptureSQL("Altering permissions on " & UserOrRoleName.Replace("'", "''"), sSql, True)
                                ' After dropping guest no further permissions can apply, so the
                                ' method ends here and any statements already collected are not
                                ' run.
                                If sSql = "EXEC sp_dropuser 'guest'" Then Return True
                                sSql = ""
                            Else
                                'handle all other permissions for the guest user
                                sSql = kvp.Value & " " & kvp.Key.ToUpperInvariant.Trim & " TO [" & UserOrRoleName & "]"
                            End If
                        Else
                            ' The state is used as the verb, e.g. state "DENY" and permission
                            ' "select" give "DENY SELECT TO [reports]".
                            sSql = kvp.Value & " " & kvp.Key.ToUpperInvariant.Trim & " TO [" & UserOrRoleName & "]"
                        End If
                    End If
                    If sSql.Length Then arrPerm.Add(sSql)
                End If
            Next

            'Revoke any permissions on the target that are not on the source.
            If Lst_t.Count Then
                For Each sPerm In Lst_t.Keys
                    ' A leftover guest CONNECT on an older target can only be removed by dropping
                    ' the user, which ends the method immediately.
                    If UserOrRoleName = "guest" And g_oTSQL.TargetServerVersion <= 8 And sPerm.ToUpperInvariant.Trim = "CONNECT" Then
                        'Must handle guest user differently in sql 2000.  Cannot deny or revoke guest user connect permission.
                        'Because the only permission that can be assigned to the guest user is connect if we get here all
                        'permissions are being removed.
                        sSql = "EXEC sp_dropuser 'guest'"
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSql, ErrorMessage) = False Then Return False
                        CaptureSQL("Altering permissions on " & UserOrRoleName.Replace("'", "''"), sSql, True)
                        Return True
                    Else
                        sSql = "REVOKE " & sPerm.ToUpperInvariant.Trim & " TO [" & UserOrRoleName & "]"
                        arrPerm.Add(sSql)
                    End If
                Next
            End If

            sbSQL = New StringBuilder

            If arrPerm.Count Then
                ' The whole batch does nothing if the principal no longer exists on the target.
                sbSQL.AppendLine("IF USER_ID('" & UserOrRoleName.Replace("'", "''") & "') IS NOT NULL BEGIN")
                For Each sSql In arrPerm
                    sbSQL.AppendLine(vbTab & sSql)
                Next
                sbSQL.Append("END")
            End If

            sSql = sbSQL.ToString

            ' No differences means an empty batch; nothing is executed or captured, and True is
            ' returned.
            If sSql.Length = 0 Then Return True

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSql, ErrorMessage) = False Then Return False

            CaptureSQL("Altering permissions on " & UserOrRoleName.Replace("'", "''"), sSql, True)

            Return True

        Catch ex As Exception
            ErrorMessage = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Removes a user from a role on the target, skipping the drop when either principal is missing
    ''' there, and records the statement only after it succeeds.
    ''' </summary>
    Public Function DropUserFromRole(ByVal RoleName As String, ByVal UserName As String, ByRef sErr As String) As Boolean

        Try

            Dim sSql As String

            ' Brackets are stripped because both names go into quoted string arguments, not
            ' bracketed identifiers.
            If Microsoft.VisualBasic.Left(RoleName, 1) = "[" And Microsoft.VisualBasic.Right(RoleName, 1) = "]" Then
                RoleName = Mid(RoleName, 2, Len(RoleName) - 2)
            End If
            If Microsoft.VisualBasic.Left(UserName, 1) = "[" And Microsoft.VisualBasic.Right(UserName, 1) = "]" Then
                UserName = Mid(UserName, 2, Len(UserName) - 2)
            End If
            ' Quotes are doubled only when a single quote remains after removing already-doubled
            ' pairs, e.g. "O'Brien" becomes "O''Brien" while "O''Brien" is left unchanged.
            If InStr(1, Replace(RoleName, "''", ""), "'") <> 0 Then
                RoleName = Replace(RoleName, "'", "''")
            End If
            If InStr(1, Replace(UserName, "''", ""), "'") <> 0 Then
                UserName = Replace(UserName, "'", "''")
            End If

            sSql = ""
            ' The USER_ID checks let the drop be skipped quietly when the role or the user does
            ' not exist on the target.
            sSql &= "IF USER_ID('" & RoleName & "') IS NOT NULL AND USER_ID('" & UserName & "') IS NOT NULL" & vbNewLine
            sSql &= vbTab & "EXEC sp_droprolemember '" & RoleName & "', '" & UserName & "'"

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSql, sErr) = False Then Return False

            ' The label uses the escaped role name, so a name containing a quote shows it doubled
            ' in the captured script.
            CaptureSQL("Altering Role " & RoleName, sSql, True)

            Return True

        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try

    End Function


End Class
