' Brings sequences, user-defined data types, defaults, rules and DDL triggers on the target
' database in line with the source. Each routine reads the source definition through g_oCompareDBs
' and runs T-SQL against TSQL.Server.Target through g_oTSQL, in order. Each statement that
' succeeds is recorded with CaptureSQL so the applied script can be replayed. The UDDT and DDL
' trigger paths drop the target object first, so adding and updating share one route. Failures
' come back as False with the message in the ByRef sErr, and Finally blocks call ResetSetOptions
' after each attempt.
Imports Jalvaria.DBGhost.Common.Logging

Partial Friend Class AddDropOrChange


    ''' <summary>
    ''' Property differences that ALTER SEQUENCE can express are applied in place. A change of
    ''' precision or type name forces a drop and re-create, after which the sequence is restarted
    ''' and the permissions saved beforehand are applied again. Returns True on success; on failure
    ''' sErr holds the message.
    ''' </summary>
    Friend Function UpdateSequence(ByVal SchemaSequenceName As String, ByRef sErr As String) As Boolean

        Dim Owner As String = String.Empty
        Dim sSequenceName As String = String.Empty

        ' SchemaSequenceName keeps its schema-qualified form for the scripts, while Owner and
        ' sSequenceName are used only for lookups and the existence check.
        SeperateOwnerNameFromString(SchemaSequenceName, Owner, sSequenceName)

        Dim targetSequence As CompAndSync.SequenceProperties
        Dim sourceSequence As CompAndSync.SequenceProperties

        targetSequence = g_oCompareDBs.GetTargetSequenceStructure(Owner, sSequenceName)
        sourceSequence = g_oCompareDBs.GetSourceSequenceStructure(Owner, sSequenceName)

        Dim sScript As String
        Dim updateType As SequenceUpdateType = SequenceUpdateType.alter

        If sourceSequence.cache_size <> targetSequence.cache_size _
        Or sourceSequence.increment <> targetSequence.increment _
        Or sourceSequence.is_cached <> targetSequence.is_cached _
        Or sourceSequence.is_cycling <> targetSequence.is_cycling _
        Or sourceSequence.maximum_value <> targetSequence.maximum_value _
        Or sourceSequence.minimum_value <> targetSequence.minimum_value Then
            updateType = SequenceUpdateType.alter
        End If

        ' This check runs after the alter check, so a type or precision difference wins even when
        ' other properties also differ. For example, a change from int to bigint together with a
        ' new increment ends in drop and create, not ALTER.
        If sourceSequence.precision <> targetSequence.precision _
        Or sourceSequence.typeName <> targetSequence.typeName Then
            updateType = SequenceUpdateType.dropcreate
        End If

        If updateType = SequenceUpdateType.alter Then

            ' Only clauses whose values differ are appended, one per line, so the ALTER leaves
            ' every other property untouched.
            Dim sb As New System.Text.StringBuilder

            'Omission of START here due to the fact that Restart must be split into a second statement.
            If sourceSequence.maximum_value <> targetSequence.maximum_value Then
                sb.AppendLine("MAXVALUE " & sourceSequence.maximum_value.ToString)
            End If
            If sourceSequence.minimum_value <> targetSequence.minimum_value Then
                sb.AppendLine("MINVALUE " & sourceSequence.minimum_value.ToString)
            End If
            If sourceSequence.increment <> targetSequence.increment Then
                sb.AppendLine("INCREMENT BY " & sourceSequence.increment.ToString)
            End If
            If sourceSequence.cache_size <> targetSequence.cache_size _
            Or sourceSequence.is_cached <> targetSequence.is_cached Then
                ' The source setting decides the clause: cached with a nonzero size gives CACHE n,
                ' cached with size zero gives a bare CACHE, and not cached gives NO CACHE.
                If sourceSequence.is_cached Then
                    ' A numeric cache_size used as a condition is True for any nonzero value.
                    If sourceSequence.cache_size Then
                        sb.AppendLine("CACHE " & sourceSequence.cache_size.ToString)
                    Else
                        sb.AppendLine("CACHE")
                    End If
                Else
                    sb.AppendLine("NO CACHE")
                End If
            End If
            If sourceSequence.is_cycling <> targetSequence.is_cycling Then
                If sourceSequence.is_cycling Then
                    sb.AppendLine("CYCLE")
                Else
                    sb.AppendLine("NO CYCLE")
                End If
            End If

            Try


                sScript = "ALTER SEQUENCE " & SchemaSequenceName & Environment.NewLine & sb.ToString
                ' A failed execute is turned into an exception so the Catch below is the single
                ' place that sets the False result and keeps sErr.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sScript, sErr) Then
                    Throw New Exception(sErr)
                Else
                    'T-SQL success
                    'Add altered sequence.
                    CaptureSQL("Altering Sequence " & SchemaSequenceName, sScript, True)
                End If

                UpdateSequence = True

            Catch ex As Exception

                sErr = ex.Message
                UpdateSequence = False

            Finally

                ' Runs whether the ALTER succeeded or failed, so session options are reset after
                ' every attempt.
                ResetSetOptions()

            End Try

        Else

            'Drop necessary.

            Try
                ' Stays empty when permissions are not gathered here, and then the loop that
                ' applies them again does nothing.
                Dim coll_sPermissions As New List(Of String)

                'Get permissions before we drop it.
                If g_oUserSettings.CheckForPermissions = False Then
                    ' Checked before the drop, because once DropSequence runs the target has no
                    ' sequence left to read permissions from.
                    Dim bExistsInTarget As Boolean = ObjectExists(TSQL.Server.Target, Owner, sSequenceName, ObjectExistsType.Sequence)

                    ' dicSequence_Permissions is shared across calls and keyed by the
                    ' schema-qualified name. An entry already present is reused, which also keeps
                    ' the Add below from hitting a duplicate key.
                    If dicSequence_Permissions.ContainsKey(SchemaSequenceName) Then
                        'Added as a related object.
                        coll_sPermissions = dicSequence_Permissions(SchemaSequenceName)

                    ElseIf bExistsInTarget Then
                        coll_sPermissions = GetPermissionsForObject(TSQL.Server.Target, Owner, sSequenceName, CompareDatabases.DatabaseObjectTypes.db_SequenceObject)
                        dicSequence_Permissions.Add(SchemaSequenceName, coll_sPermissions)
                    End If
                End If


                ' Returning here still passes through the Finally, so ResetSetOptions runs, and
                ' sErr is left as DropSequence set it.
                If Not DropSequence(SchemaSequenceName, sErr) Then
                    Return False
                End If

                ' The create script is built from the source structure, so the new object carries
                ' the source type, precision and start value.
                sScript = g_oCompareDBs.GetCreateSequenceSQL(sourceSequence)
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sScript, sErr) Then
                    Throw New Exception(sErr)
                Else
                    'T-SQL success
                    'Add Created sequence.
                    CaptureSQL("Re-Creating Sequence to achieve data type change " & SchemaSequenceName, sScript, True)
                End If

                ' A new sequence begins at the source start value. When that differs from the
                ' value the target had reached, RESTART WITH moves it to the target's current
                ' value so numbering continues. Example: the source starts at 1 and the target was
                ' at 5000, so the sequence restarts at 5000.
                If sourceSequence.start_value <> targetSequence.current_value Then
                    sScript = "ALTER SEQUENCE " & SchemaSequenceName & " RESTART WITH " & targetSequence.current_value.ToString
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sScript, sErr) Then
                        Throw New Exception(sErr)
                    Else
                        'Add restart
                        CaptureSQL("Restarting Sequence to match its previous value " & SchemaSequenceName, sScript, True)
                    End If
                End If

                'Apply permissions.
                For Each s As String In coll_sPermissions
                    ' A failing permission statement is skipped without stopping the update. Only
                    ' successful ones are captured, though sErr keeps the text of the last
                    ' failure.
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, s, sErr) Then
                        CaptureSQL("Restoring original permission", s, True)
                    End If
                Next

                UpdateSequence = True

            Catch ex As Exception

                'Give back the error and note the failure.
                sErr = ex.Message
                UpdateSequence = False

            Finally

                ResetSetOptions()

            End Try

        End If


    End Function

    ''' <summary>
    ''' Creates, or re-creates, a user-defined data type or table type on the target from its source
    ''' definition. Returns False with sErr set if the drop or any statement fails.
    ''' </summary>
    Public Function AddUDDT(ByVal SchemaUDDTName As String, ByRef sErr As String) As Boolean

        Try

            Dim sUDDTName As String = String.Empty

            'This in case we're updating an existing UDDT.

            If DropUDDT(SchemaUDDTName, sErr) = False Then
                Return False
            End If

            Dim Owner As String = String.Empty
            Dim bUseBeginAndCommitTransaction As Boolean = False
            Dim coll_sTSQLStatements As New List(Of String)

            SeperateOwnerNameFromString(SchemaUDDTName, Owner, sUDDTName)

            Dim SourceUDDTProperties As CompAndSync.UserDefinedDataTypeProperties
            SourceUDDTProperties = g_oCompareDBs.GetSourceUserDefinedDataTypeAsStructure(Owner, sUDDTName)

            'Get script using the UDDT Properties.
            If SourceUDDTProperties.is_table_type Then
                ' Table types come with ready-made CREATE syntax. Other types are built as one or
                ' more statements by GetCreateUserDefinedDataTypeSQL.
                coll_sTSQLStatements.Add(SourceUDDTProperties.table_type_syntax)
            Else
                coll_sTSQLStatements = GetCreateUserDefinedDataTypeSQL(SourceUDDTProperties)
            End If


            'Add begin and commit transaction
            If coll_sTSQLStatements.Count > 1 Then
                coll_sTSQLStatements.Insert(0, "BEGIN TRANSACTION")
                coll_sTSQLStatements.Add("COMMIT TRANSACTION")
                bUseBeginAndCommitTransaction = True
            End If

            For Each coll_sTSQLStatement As String In coll_sTSQLStatements
                ' A failed statement returns at once with sErr from the executor, and nothing is
                ' captured for this type.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, coll_sTSQLStatement, sErr) Then
                    Return False
                End If
            Next


            If bUseBeginAndCommitTransaction Then
                ' The wrapper is removed before capture so the recorded script holds only the type
                ' statements: index 0 is BEGIN and the last entry is COMMIT.
                coll_sTSQLStatements.RemoveAt(0)
                coll_sTSQLStatements.RemoveAt(coll_sTSQLStatements.Count - 1)
            End If


            'Capture SQL
            CaptureSQL("Creating User Defined Data Type " & SchemaUDDTName, String.Empty, False)
            For Each coll_sTSQLStatement As String In coll_sTSQLStatements
                CaptureSQL(String.Empty, coll_sTSQLStatement, True)
            Next


            Return True

        Catch ex As Exception

            sErr = ex.Message
            Return False

        Finally

            ResetSetOptions()

        End Try

    End Function


    ''' <summary>
    ''' Creates a default on the target by running the source definition text unchanged, then its
    ''' extended properties. Unlike the type and trigger paths, no drop is issued first.
    ''' </summary>
    Public Function AddDefault(ByVal SchemaDefaultName As String, ByRef sErr As String) As Boolean

        Try

            Dim Owner As String = String.Empty
            Dim sDefaultName As String = String.Empty

            SeperateOwnerNameFromString(SchemaDefaultName, Owner, sDefaultName)

            Dim DefaultDefinition As CompAndSync.DefaultRuleProperties
            DefaultDefinition = g_oCompareDBs.SourceDatabaseDefaultDefinition(Owner, sDefaultName)

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, DefaultDefinition.definition, sErr) Then
                Return False
            End If

            CaptureSQL("Creating Default " & SchemaDefaultName, DefaultDefinition.definition, True)

            'Extended properties
            For Each sProperty As String In DefaultDefinition.extended_properties
                ' Each extended property is applied on its own. A failed one is neither captured
                ' nor fatal, and the method still returns True.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sProperty, sErr) Then
                    CaptureSQL(String.Empty, sProperty, True)
                End If
            Next


            Return True

        Catch ex As Exception

            sErr = ex.Message
            Return False

        Finally

            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' Works like AddDefault for rules: the source rule definition is executed unchanged on the
    ''' target and captured, then its extended properties are applied.
    ''' </summary>
    Public Function AddRule(ByVal SchemaRuleName As String, ByRef sErr As String) As Boolean

        Try

            Dim sRuleName As String = String.Empty
            Dim Owner As String = String.Empty

            SeperateOwnerNameFromString(SchemaRuleName, Owner, sRuleName)

            Dim RuleDefinition As CompAndSync.DefaultRuleProperties = g_oCompareDBs.SourceDatabaseRuleDefinition(Owner, sRuleName)

            ' A failed create returns False before anything is captured, with sErr as set by
            ' ExecuteNoRs.
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, RuleDefinition.definition, sErr) Then
                Return False
            End If

            CaptureSQL("Creating Rule " & SchemaRuleName, RuleDefinition.definition, True)

            'Extended properties
            For Each sProperty As String In RuleDefinition.extended_properties
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sProperty, sErr) Then
                    CaptureSQL(String.Empty, sProperty, True)
                End If
            Next

            Return True

        Catch ex As Exception

            sErr = ex.Message
            Return False

        Finally

            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' Updating a DDL trigger is the same as adding it, because AddDDLTrigger drops any existing
    ''' trigger of that name first.
    ''' </summary>
    Friend Function UpdateDDLTrigger(ByVal sTrigger As String, ByRef sErr As String) As Boolean
        Return AddDDLTrigger(sTrigger, sErr)
    End Function

    ''' <summary>
    ''' Re-creates a database-level DDL trigger on the target from its source definition, along with
    ''' its firing order and disabled state, then its extended properties.
    ''' </summary>
    Friend Function AddDDLTrigger(ByVal sTrigger As String, ByRef sErr As String) As Boolean

        Dim bUseBeginAndCommitTransaction As Boolean = False

        Try
            Dim generatedStatement As String
            Dim coll_sTSQLStatements As New List(Of String)

            'Remove brackets in case trying to remove a trigger of the same name.
            If sTrigger.StartsWith("[") And sTrigger.EndsWith("]") Then
                sTrigger = sTrigger.Substring(1, sTrigger.Length - 2)
            End If

            If Not DropDDLTrigger(sTrigger, sErr) Then
                Return False
            End If

            Dim SourceDDLTriggerProperties As CompAndSync.DDLTriggerProperties

            SourceDDLTriggerProperties = g_oCompareDBs.GetDDLTriggerDefinition(sTrigger, TSQL.Server.Source)

            coll_sTSQLStatements.Add(SourceDDLTriggerProperties.SQLText)

            ' A nonzero Length counts as True. The first-order definition takes precedence, and a
            ' last-order definition is added only when no first-order one exists.
            If SourceDDLTriggerProperties.FireFirstDef.Length Then
                coll_sTSQLStatements.Add(SourceDDLTriggerProperties.FireFirstDef)
            ElseIf SourceDDLTriggerProperties.FireLastDef.Length Then
                coll_sTSQLStatements.Add(SourceDDLTriggerProperties.FireLastDef)
            End If

            If SourceDDLTriggerProperties.ExecIsTriggerDisabled Then
                ' The create statement leaves the trigger enabled, so a disabled source trigger
                ' needs this extra statement to match.
                coll_sTSQLStatements.Add("DISABLE TRIGGER [" & SourceDDLTriggerProperties.Name & "] ON DATABASE")
            End If

            If coll_sTSQLStatements.Count > 1 Then
                coll_sTSQLStatements.Insert(0, "BEGIN TRANSACTION")
                coll_sTSQLStatements.Add("COMMIT TRANSACTION")
                bUseBeginAndCommitTransaction = True
            End If

            For Each generatedStatement In coll_sTSQLStatements
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, generatedStatement, sErr) Then
                    ' Throwing sends the failure to the Catch, which returns False with the
                    ' message.
                    Throw New Exception(sErr)
                End If
            Next

            ' Strips the BEGIN and COMMIT entries so the captured script lists just the trigger
            ' statements.
            If bUseBeginAndCommitTransaction Then
                coll_sTSQLStatements.RemoveAt(0)
                coll_sTSQLStatements.RemoveAt(coll_sTSQLStatements.Count - 1)
            End If

            CaptureSQL("Creating DDL Trigger " & sTrigger, String.Empty, False)
            For Each generatedStatement In coll_sTSQLStatements
                CaptureSQL(String.Empty, generatedStatement, True)
            Next

            'Extended properties
            For Each generatedStatement In SourceDDLTriggerProperties.extended_properties
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, generatedStatement, sErr) Then
                    CaptureSQL(String.Empty, generatedStatement, True)
                End If
            Next

            Return True

        Catch ex As Exception

            sErr = ex.Message
            Return False

        Finally

            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' Tries to make a trigger create statement encrypted by inserting sEncryptionClause right
    ''' after a regex match of sPattern in SQL. For each usable match it rolls back any open
    ''' transaction, replays Statements, runs the modified script and asks the target whether the
    ''' trigger is now encrypted. On the first success SQL is replaced with the encrypted script and
    ''' True is returned; otherwise the result is False.
    ''' </summary>
    Private Function AddTriggerAsEncrypted(ByVal sEncryptionClause As String, ByVal sSchema As String, ByVal sTriggerName As String, ByRef SQL As String, ByRef sErr As String, ByVal sPattern As String, ByVal Statements As List(Of String)) As Boolean

        Dim bRetVal As Boolean
        Dim sSQL As String
        Dim match As System.Text.RegularExpressions.Match
        ' sPattern is treated as a regular expression and matched without regard to case. Callers
        ' pass a name, a bracketed or double-quoted name, or an EXECUTE AS pattern.
        Dim expresion As New System.Text.RegularExpressions.Regex(sPattern, Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Compiled)
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim checkstmt As String
        Dim sErrCheck As String = String.Empty

        Try

            ' Single quotes in the schema and trigger names are doubled so they fit inside the
            ' quoted object_id literal. OBJECTPROPERTY returns NULL when no such object exists.
            checkstmt = "select objectproperty(object_id('[" & Replace(sSchema, "'", "''") & "].[" & Replace(sTriggerName, "'", "''") & "]'),'IsEncrypted')"
            ' The clause is upper-cased and placed on its own line so it stays separate from the
            ' text around the insertion point.
            sEncryptionClause = vbNewLine & sEncryptionClause.ToUpperInvariant() & vbNewLine
            For Each match In expresion.Matches(SQL)
                ' sAfterMatch is the text after the matched span. A match followed by ] or a
                ' double quote sits inside a delimited identifier, so that position is skipped.
                Dim sAfterMatch As String = Right(SQL, SQL.Length - (match.Index + match.Length))
                If Not sAfterMatch.StartsWith("]") And Not sAfterMatch.StartsWith("""") Then
                    sSQL = Left(SQL, match.Index + match.Length) & sEncryptionClause & sAfterMatch
                    ' Clearing any open transaction gives each attempt a fresh start, which is why
                    ' the preceding Statements are executed again before the create.
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "if @@trancount<>0 rollback transaction", sErr) Then
                        Throw New Exception(sErr)
                    End If
                    'execute the statements
                    For Each stmt As String In Statements
                        If Not (g_oTSQL.ExecuteNoRs(TSQL.Server.Target, stmt, sErr)) Then
                            Throw New Exception(sErr)
                        End If
                    Next
                    ' If this create fails, the loop moves on to the next match with sErr holding
                    ' the failure.
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                        'check the encrypted status
                        If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, checkstmt, sErr, rs) Then
                            rs.Read()
                            If rs.IsDBNull(0) Then
                                bRetVal = False
                            Else
                                ' Only a property value of 1 counts as encrypted; NULL, meaning no
                                ' such object, counts as a failure.
                                bRetVal = (rs.Item(0) = 1)
                            End If
                            rs.Close()
                            If bRetVal Then
                                SQL = sSQL
                                Exit Try
                            Else
                                sErr = "Trigger failed to encrypt."
                                ' Rolls back the unencrypted trigger and the replayed statements
                                ' before the next match is tried. sErrCheck keeps this rollback's
                                ' error apart from the message already in sErr.
                                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "rollback transaction", sErrCheck) Then
                                    Throw New Exception(sErrCheck)
                                End If
                            End If
                        Else
                            ' A failed status query ends the search at once with False, without
                            ' trying further matches.
                            bRetVal = False
                            Exit Try
                        End If
                    End If
                End If
            Next
        Finally
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
            ' ResetSetOptions runs only when no attempt succeeded.
            If Not bRetVal Then
                Call ResetSetOptions()
            End If
        End Try
        Return bRetVal

    End Function

    ''' <summary>
    ''' Produces an encrypted trigger create statement by trying insertion points in turn: after the
    ''' parent name as written, then bracketed, then double-quoted, and finally after an EXECUTE AS
    ''' clause read from the source. On success the encrypted script is appended to Statements; if
    ''' every attempt fails an exception is thrown.
    ''' </summary>
    Private Sub AddTriggerAsEncryptedProcess(ByVal Schema As String, ByVal sTrigger As String, ByRef sCreateStatement As String, ByVal sParentName As String, ByRef Statements As List(Of String))

        Dim Err As String = String.Empty

        Dim rs As SqlClient.SqlDataReader = Nothing

        Try

            If Not AddTriggerAsEncrypted(" with encryption ", Schema, sTrigger, sCreateStatement, Err, sParentName, Statements) Then
                If Not AddTriggerAsEncrypted(" with encryption ", Schema, sTrigger, sCreateStatement, Err, "\[" & sParentName & "\]", Statements) Then
                    If Not AddTriggerAsEncrypted(" with encryption ", Schema, sTrigger, sCreateStatement, Err, """" & sParentName & """", Statements) Then
                        ' The EXECUTE AS fallback is tried only when the source major version is 9
                        ' or higher; otherwise the last error is raised.
                        If mvarServerSourceMajorVersion >= 9 Then
                            Dim sExecClause As String
                            ' Reads the EXECUTE AS principal name, its id and the name of the
                            ' object's owner, so the exact clause can be rebuilt as a pattern.
                            Dim sSQL As String = "select dp.[name],sm.execute_as_principal_id,user_name(objectproperty(sm.[object_id],'OwnerId'))" & _
                                "from sys.sql_modules sm " & _
                                "left join sys.database_principals dp on dp.principal_id=sm.execute_as_principal_id " & _
                                "where sm.[object_id]=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(sTrigger, "'", "''") & "]')"
                            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, Err, rs) Then
                                Throw New Exception(Err)
                            End If
                            rs.Read()
                            If rs.IsDBNull(0) Then
                                ' With no principal name, an id of -2 selects the OWNER pattern,
                                ' and any other value, including NULL, selects CALLER.
                                If IIf(IsDBNull(rs.Item(1)), -1, rs.Item(1)) = -2 Then
                                    sExecClause = "with\sexecute\sas\sowner"
                                Else
                                    sExecClause = "with\sexecute\sas\scaller"
                                End If
                            Else
                                ' When the principal is the owner the clause is SELF; otherwise it
                                ' is the quoted principal name. Each space is \s in the pattern,
                                ' so it matches exactly one whitespace character.
                                If rs.Item(0) = IIf(IsDBNull(rs.Item(2)), -1, rs.Item(2)) Then
                                    sExecClause = "with\sexecute\sas\sself"
                                Else
                                    sExecClause = "with\sexecute\sas\s'" & rs.Item(0) & "'"
                                End If
                            End If
                            rs.Close()
                            ' The clause is inserted after an existing WITH clause, so encryption
                            ' is added as ",encryption" rather than as a new WITH.
                            If Not AddTriggerAsEncrypted(",encryption ", Schema, sTrigger, sCreateStatement, Err, sExecClause, Statements) Then
                                Throw New Exception(Err)
                            End If
                        Else
                            Throw New Exception(Err)
                        End If
                    End If
                End If
            End If
            ' Reached only when some attempt succeeded, so sCreateStatement now holds the
            ' encrypted form.
            Statements.Add(sCreateStatement)

        Finally

            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Creates the list on first read, so readers never get Nothing. Setting it to Nothing makes
    ''' the next read start a fresh empty list.
    ''' </summary>
    Private Property AlreadyDroppedTrigger() As List(Of String)
        Get
            If mvarAlreadyDroppedTrigger Is Nothing Then
                mvarAlreadyDroppedTrigger = New List(Of String)
            End If
            AlreadyDroppedTrigger = mvarAlreadyDroppedTrigger
        End Get
        Set(ByVal value As List(Of String))
            mvarAlreadyDroppedTrigger = value
        End Set
    End Property

End Class
