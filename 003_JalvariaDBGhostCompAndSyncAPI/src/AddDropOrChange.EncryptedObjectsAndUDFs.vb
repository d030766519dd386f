' Copies user-defined functions and CLR aggregate functions from the source database to the
' target, and tries to create functions and procedures WITH ENCRYPTION by splicing the clause in
' at a keyword found by regex. For each object the code looks up its definition in a source
' dictionary, filled the first time it is needed, or queries the source directly. It saves the
' target's existing permissions, drops the object, creates it again, and then replays the
' permissions and extended properties. Every step goes to the target through g_oTSQL and is
' recorded through CaptureSQL, or buffered in _UDFStatements. State is shared across calls:
' AlreadyDroppedUDF makes sure a name is dropped once, and permission dictionaries keyed by the
' full name keep the permissions from the first call. LinkedServers is a lazily cached list that
' is built the first time it is read.
Partial Class AddDropOrChange

    ''' <summary>
    ''' Tries every combination of encryption clause and insertion pattern, with both clauses
    ''' against all the patterns in array order, and stops at the first combination that
    ''' AddObjectasEncrypted reports as successful. If all six combinations fail, it throws with
    ''' whatever is in sErrMsg. Otherwise it appends ObjectDefinition, exactly as passed in, to
    ''' Statements.
    ''' </summary>
    Private Sub AddObjectasEncryptedProcess(ByVal Schema As String, ByVal ObjectName As String, ByRef Statements As Generic.List(Of String), ByVal ObjectDefinition As String, ByVal IsUDF As Boolean)
        Dim bolSuccess As Boolean
        Dim strEncryptionClause As String, strPattern As String
        Dim sErrMsg As String = String.Empty
        ' Clause order matters: the standalone " with encryption " form is tried with every
        ' pattern before the ",encryption " form, which suits a header that already has a WITH
        ' option list.
        Dim strEncrypClause() As String = {" with encryption ", ",encryption "}
        Dim strPatterns() As String
        If IsUDF Then
            ' Functions get three whitespace-bounded keywords as candidate split points, because a
            ' function body can be introduced by AS, BEGIN or RETURN.
            strPatterns = {"\sas\s", "\sbegin\s", "\sreturn\s"}
        Else
            ' Other objects get progressively looser matches for "as": whitespace on both sides,
            ' then whitespace only after, then any "as" substring at all.
            strPatterns = {"\sas\s", "as\s", "as"}
        End If
        For Each strEncryptionClause In strEncrypClause
            For Each strPattern In strPatterns
                bolSuccess = AddObjectasEncrypted(strEncryptionClause, Schema, ObjectName, Statements, ObjectDefinition, sErrMsg, strPattern)
                If bolSuccess Then Exit For
            Next
            ' Leaves the outer loop as well, so that the first successful combination wins and
            ' later clauses are never tried.
            If bolSuccess Then Exit For
        Next
        If Not bolSuccess Then
            Throw New Exception(sErrMsg)
        End If
        Statements.Add(ObjectDefinition)
    End Sub
    ''' <summary>
    ''' Returns True when the aggregate is recreated, and also when the name is missing from the
    ''' source dictionary, in which case there is nothing to do. Any failure is caught and returned
    ''' as False, with the message left in sErr.
    ''' </summary>
    Friend Function AddAggregateFunction(ByVal sOwnerName As String, ByRef sErr As String, ByVal PreserveExistingPermissions As Boolean) As Boolean
        Dim strDropSQL As String, strDefnSQL As String, strObjectKey As String
        Dim strSchema As String = String.Empty
        Dim strName As String = String.Empty
        Dim sdrSQLRS As Data.SqlClient.SqlDataReader = Nothing
        Dim AggFunctionPermStatements As New Generic.List(Of String)
        Dim sb As New Text.StringBuilder
        Dim g_AggFunctionProps As New CompAndSync.SPProperties
        Dim bolAggFunctionExistsAtTarget As Boolean
        Try
            SeperateOwnerNameFromString(sOwnerName, strSchema, strName)
            ' An empty dictionary is taken to mean it was never loaded, so it is filled here. A
            ' source with no aggregates at all triggers a reload on each call.
            If g_dicAggregateFunctionsSource.Count = 0 Then
                g_oCompareDBs.FillSourceAggregateFunctionsDictionary()
            End If
            ' The dictionary key follows the comparison's case rule: for example, "dbo.MyAgg"
            ' becomes "dbo.myagg" when the comparison is case-insensitive. The permission cache
            ' below uses sOwnerName unchanged.
            strObjectKey = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, sOwnerName, sOwnerName.ToLowerInvariant)
            If g_dicAggregateFunctionsSource.ContainsKey(strObjectKey) Then
                g_AggFunctionProps = g_dicAggregateFunctionsSource(strObjectKey)
            Else
                AddAggregateFunction = True
                Exit Function
            End If
            bolAggFunctionExistsAtTarget = ObjectExists(TSQL.Server.Target, strSchema, strName, ObjectExistsType.UserDefinedFunction)
            ' Target permissions are collected only when preserving them and when permission
            ' checking is off. They are cached per name, so a later call for the same object
            ' reuses the first capture even though the object has since been dropped.
            If PreserveExistingPermissions And Not g_oUserSettings.CheckForPermissions Then
                If dicAggFunction_Permissions.ContainsKey(sOwnerName) Then
                    AggFunctionPermStatements = dicAggFunction_Permissions.Item(sOwnerName)
                ElseIf bolAggFunctionExistsAtTarget Then
                    AggFunctionPermStatements = GetPermissionsForObject(TSQL.Server.Target, strSchema, strName, CompareDatabases.DatabaseObjectTypes.db_AggregateFunction)
                    dicAggFunction_Permissions.Add(sOwnerName, AggFunctionPermStatements)
                End If
            End If
            ' Bracket-quotes each part and doubles any "]": schema "a]b" with name "x" gives
            ' "[a]]b].[x]". For the object_id literal, single quotes are then doubled as well.
            Dim strQuotedObject As String = "[" & Replace(strSchema, "]", "]]") & "].[" & Replace(strName, "]", "]]") & "]"
            ' The drop is guarded by type 'AF', so it does nothing when no aggregate of that name
            ' exists.
            strDropSQL = "IF EXISTS(SELECT 1 FROM sys.objects WHERE [object_id]=object_id('" & Replace(strQuotedObject, "'", "''") & "')AND [type] = N'AF')" & vbNewLine & _
                         "DROP AGGREGATE " & strQuotedObject
            ' When the aggregate exists on the target, it is always dropped and recorded.
            ' Otherwise the guarded drop is run and recorded only the first time this name is
            ' seen, tracked by the list that AddUDF shares.
            If bolAggFunctionExistsAtTarget Then
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strDropSQL, sErr) Then
                    Throw New Exception(sErr)
                End If
                CaptureSQL(String.Empty, strDropSQL, True)
                If Not AlreadyDroppedUDF.Contains(sOwnerName) Then AlreadyDroppedUDF.Add(sOwnerName)
            ElseIf Not AlreadyDroppedUDF.Contains(sOwnerName) Then
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strDropSQL, sErr) Then
                    Throw New Exception(sErr)
                End If
                CaptureSQL(String.Empty, strDropSQL, True)
                AlreadyDroppedUDF.Add(sOwnerName)
            End If
            strDefnSQL = g_AggFunctionProps.SQLText.ToString
            ' The stored definition ends in a GO batch separator, which the server cannot execute,
            ' so the text is cut at the last CRLF GO CRLF. If no separator is present, LastIndexOf
            ' returns -1, Substring throws, and the function returns False.
            strDefnSQL = strDefnSQL.Substring(0, strDefnSQL.LastIndexOf(vbNewLine & "GO" & vbNewLine))
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strDefnSQL, sErr) Then
                Throw New Exception(sErr)
            End If
            CaptureSQL("Creating Aggregate Function " & sOwnerName, String.Empty, False)
            CaptureSQL(String.Empty, strDefnSQL, True)
            sb.Length = 0

            For Each item As String In AggFunctionPermStatements
                sb.AppendLine(item)
            Next
            ' A non-zero length counts as True. All the permission statements are first tried as
            ' one batch; if that fails, each one is run on its own, and only those that succeed
            ' are recorded. Failures are neither reported nor fatal.
            If sb.Length Then
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sb.ToString, sErr) Then
                    CaptureSQL(String.Empty, sb.ToString, True)
                Else
                    For Each item As String In AggFunctionPermStatements
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, item, sErr) Then CaptureSQL(String.Empty, item, True)
                    Next
                End If
            End If

            ' Extended properties are applied unless they are excluded, but always for the
            ' EncryptDatabase task. A failed batch is ignored.
            If Not g_oUserSettings.ExcludeExtendedProperties Or g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase Then
                sb.Length = 0
                For Each item As String In g_AggFunctionProps.ExtendedProperties
                    sb.AppendLine(item)
                Next
                If sb.Length Then
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sb.ToString, sErr) Then
                        CaptureSQL(String.Empty, sb.ToString, True)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' ResetSetOptions runs on every exit path, whether the function succeeds, fails or
            ' returns early.
            If sdrSQLRS IsNot Nothing AndAlso Not sdrSQLRS.IsClosed Then sdrSQLRS.Close()
            ResetSetOptions()
        End Try
    End Function
    ''' <summary>
    ''' Drops and recreates one user-defined function inside a transaction. DropOnly returns right
    ''' after the drop. PersistSQL decides whether the generated script goes to CaptureSQL or is
    ''' kept in _UDFStatements for the caller. Returns False with sErr set on any exception.
    ''' </summary>
    Friend Function AddUDF(ByVal sOwnerName As String, ByRef sErr As String, ByVal PreserveExistingPermissions As Boolean, ByVal DropOnly As Boolean, ByVal PersistSQL As Boolean) As Boolean
        Dim bolUDFExistsAtTarget As Boolean, bolIsSQLCLR As Boolean, bolIsTargetEncrypted As Boolean, bolEncryptThisUDF As Boolean, bolDropAlterTrigger As Boolean
        Dim strDropSQL As String, strDefnSQL As String, strOtherSQL As String, strObjectKey As String
        Dim strSchema As String = String.Empty
        Dim strName As String = String.Empty
        Dim sdrSQLRS As Data.SqlClient.SqlDataReader = Nothing
        Dim UDFPermStatements As New Generic.List(Of String)
        Dim UDFStatements As New Generic.List(Of String)
        Dim DropRelatedStatements As New Generic.List(Of String)
        Dim sb As New Text.StringBuilder
        Dim sUDFText As String
        Dim g_UDFProps As New CompAndSync.SPProperties
        Dim bolSQL2005Format As Boolean
        Try

            SeperateOwnerNameFromString(sOwnerName, strSchema, strName)
            Dim strQuotedObject As String = "[" & Replace(strSchema, "]", "]]") & "].[" & Replace(strName, "]", "]]") & "]"
            Dim strQuotedLiteral As String = Replace(strQuotedObject, "'", "''")

            If g_dicFunctionsSource.Count = 0 Then
                g_oCompareDBs.FillSourceFunctionsDictionary()
            End If
            strObjectKey = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, sOwnerName, sOwnerName.ToLowerInvariant)
            If g_dicFunctionsSource.ContainsKey(strObjectKey) Then
                g_UDFProps = g_dicFunctionsSource(strObjectKey)
                ' bolSQL2005Format marks that the definition, SET options and extended properties
                ' come from the cached source properties instead of live queries against the
                ' source.
                bolSQL2005Format = True
                bolIsSQLCLR = g_UDFProps.IsCLR
            Else
                bolSQL2005Format = False
                ' The object was not found in the dictionary or on the source, so there is nothing
                ' to copy and the call counts as a success.
                If Not ObjectExists(TSQL.Server.Source, strSchema, strName, ObjectExistsType.UserDefinedFunction) Then
                    Return True
                End If
                bolIsSQLCLR = UDF_IsA_CLR_Type(strSchema, strName)
            End If

            ' In the encrypt-database task, functions that are already encrypted are skipped. In
            ' the dictionary path, the flag comes from the source properties, and the target
            ' existence check is made only when that flag is not set.
            If g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase And g_oUserSettings.EncryptFunctions Then
                If bolSQL2005Format Then
                    bolIsTargetEncrypted = g_UDFProps.IsEncrypted
                    If Not bolIsTargetEncrypted Then bolUDFExistsAtTarget = ObjectExists(TSQL.Server.Target, strSchema, strName, ObjectExistsType.UserDefinedFunction)
                Else
                    ' In the non-dictionary path, CLR functions are skipped entirely during
                    ' encryption.
                    If bolIsSQLCLR Then
                        Return True
                    End If
                    ' Both flags here come from the source: a NULL objectproperty means object_id
                    ' did not resolve the name, so the function is treated as not present;
                    ' otherwise IsEncrypted = 1 sets the encrypted flag.
                    strOtherSQL = "select objectproperty(object_id('" & strQuotedLiteral & "'),'IsEncrypted')"
                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, strOtherSQL, sErr, sdrSQLRS) Then Throw New Exception(sErr)
                    sdrSQLRS.Read()
                    If sdrSQLRS.IsDBNull(0) Then
                        bolIsTargetEncrypted = False
                        bolUDFExistsAtTarget = False
                    Else
                        bolIsTargetEncrypted = (sdrSQLRS.Item(0) = 1)
                        bolUDFExistsAtTarget = True
                    End If
                    sdrSQLRS.Close()
                End If
                If bolIsTargetEncrypted Then Return True
            Else
                bolUDFExistsAtTarget = ObjectExists(TSQL.Server.Target, strSchema, strName, ObjectExistsType.UserDefinedFunction)
            End If

            ' Same rule as for aggregates: permissions are captured once per name, and only when
            ' preserving them with permission checking off.
            If PreserveExistingPermissions And Not g_oUserSettings.CheckForPermissions Then
                If dicUDF_Permissions.ContainsKey(sOwnerName) Then
                    UDFPermStatements = dicUDF_Permissions.Item(sOwnerName)
                ElseIf bolUDFExistsAtTarget Then
                    UDFPermStatements = GetPermissionsForObject(TSQL.Server.Target, strSchema, strName, CompareDatabases.DatabaseObjectTypes.db_UserDefinedFunction)
                    dicUDF_Permissions.Add(sOwnerName, UDFPermStatements)
                End If
            End If

            ' BEGIN TRANSACTION is queued as the first statement. When not encrypting, it is
            ' executed as part of the loop below, and it is removed again before the script is
            ' captured.
            UDFStatements.Add("BEGIN TRANSACTION")

            If bolUDFExistsAtTarget And Not DropOnly Then
                ' Dependants are dropped only when the function exists on the target and is being
                ' recreated. bolDropAlterTrigger is not assigned anywhere else in this method, and
                ' statements to recreate the dependants are replayed from DropRelatedStatements
                ' before the commit.
                DropUDFDependantObjects(strSchema, strName, UDFStatements, DropRelatedStatements, bolDropAlterTrigger)
                If g_oUserSettings.Task <> CompAndSync.ProcessTasks.EncryptDatabase Then
                    DropRelatedSchemaBoundObjects(strSchema, strName)
                End If
            End If

            ' The drop is guarded by the function type codes FS, FT, AF, FN, IF and TF, so it does
            ' nothing when no function of that name exists.
            strDropSQL = "IF EXISTS(SELECT 1 FROM sysobjects WHERE [id]=object_id('" & strQuotedLiteral & "')AND [type] IN ('FS','FT','AF','FN','IF','TF'))" & _
                         vbNewLine & "DROP FUNCTION " & strQuotedObject
            ' With bolDropAlterTrigger set, the drop is queued so that it runs inside the
            ' transaction. Otherwise it runs at once whenever the function exists, DropOnly is
            ' set, or this name has not been dropped before.
            If bolDropAlterTrigger Then
                UDFStatements.Add(strDropSQL)
            ElseIf bolUDFExistsAtTarget Or DropOnly Or Not AlreadyDroppedUDF.Contains(sOwnerName) Then
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strDropSQL, sErr) Then
                    Throw New Exception(sErr)
                End If
                If PersistSQL Or bolUDFExistsAtTarget Or Not AlreadyDroppedUDF.Contains(sOwnerName) Then
                    CaptureSQL(String.Empty, strDropSQL, True)
                End If
                If Not AlreadyDroppedUDF.Contains(sOwnerName) Then AlreadyDroppedUDF.Add(sOwnerName)
                ' DropOnly stops here. The queued BEGIN TRANSACTION was never executed, so no
                ' transaction is left open.
                If DropOnly Then Return True
            End If

            If bolIsSQLCLR Then
                If bolSQL2005Format Then
                    sUDFText = g_UDFProps.SQLText.ToString
                Else
                    sUDFText = Get2005UDFCLRDefinition(strSchema, strName)
                End If
                ' A CLR definition is trimmed at its last GO separator, just as for aggregates.
                sUDFText = sUDFText.Substring(0, sUDFText.LastIndexOf(vbNewLine & "GO" & vbNewLine))
            Else
                If bolSQL2005Format Then
                    ' Queues the source's ANSI_NULLS and QUOTED_IDENTIFIER settings ahead of the
                    ' definition, because SQL Server stores both settings with a module when it is
                    ' created.
                    UDFStatements.Add("SET ANSI_NULLS " & IIf(g_UDFProps.ExecIsAnsiNullsOn, "ON", "OFF"))
                    UDFStatements.Add("SET QUOTED_IDENTIFIER " & IIf(g_UDFProps.ExecIsQuotedIdentOn, "ON", "OFF"))
                    sUDFText = g_UDFProps.SQLText.ToString
                Else
                    UDFStatements.Add(GetAnsiNullsQuotedIdentifier(TSQL.Server.Source, strSchema, strName))
                    ' From server version 9 on, object_definition returns the whole text in a
                    ' single value. Older servers use sp_helptext, whose rows are appended in
                    ' order with no separator added.
                    If g_oTSQL.SourceServerVersion >= 9 Then
                        strOtherSQL = "select object_definition(object_id('" & strQuotedLiteral & "'))"
                        If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, strOtherSQL, sErr, sdrSQLRS) Then
                            Throw New Exception(sErr)
                        End If
                        If sdrSQLRS.HasRows Then
                            sdrSQLRS.Read()
                            sUDFText = CType(sdrSQLRS.Item(0), String)
                        Else
                            Throw New Exception(strOtherSQL & " failed to return the definition of the function.")
                        End If
                    Else
                        strOtherSQL = "sp_helptext '" & strQuotedLiteral & "'"
                        If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, strOtherSQL, sErr, sdrSQLRS) Then
                            Throw New Exception(sErr)
                        End If
                        If sdrSQLRS.HasRows Then
                            sb.Length = 0
                            While sdrSQLRS.Read
                                sb.Append(sdrSQLRS.Item(0))
                            End While
                            sUDFText = sb.ToString
                        Else
                            Throw New Exception(strOtherSQL & " failed to return the definition of the function.")
                        End If
                    End If
                    sdrSQLRS.Close()
                End If
            End If
            If bolIsSQLCLR Then
                ' CLR functions are never encrypted. Other functions follow the EncryptFunctions
                ' setting.
                bolEncryptThisUDF = False
            Else
                bolEncryptThisUDF = g_oUserSettings.EncryptFunctions
            End If
            _UDFStatements.Clear()
            ' Encryption, or a drop inside the transaction, forces PersistSQL on. If the function
            ' existed and the drop was not queued, the drop executed earlier is recorded first, so
            ' that the captured script stays complete.
            If Not PersistSQL AndAlso (bolDropAlterTrigger Or bolEncryptThisUDF) Then
                If bolUDFExistsAtTarget And Not bolDropAlterTrigger Then
                    CaptureSQL(String.Empty, strDropSQL, True)
                End If
                PersistSQL = True
            End If
            If bolEncryptThisUDF Then
                ' In the encryption path, the queued BEGIN TRANSACTION, drop and SET statements
                ' are handed to AddObjectasEncryptedProcess together with the text. In the plain
                ' path they are all executed here, in queue order, followed by the definition.
                AddObjectasEncryptedProcess(strSchema, strName, UDFStatements, sUDFText, True)
            Else
                UDFStatements.Add(sUDFText)
                For Each strDefnSQL In UDFStatements
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strDefnSQL, sErr) Then Throw New Exception(sErr)
                Next
            End If
            ' The schema owner step, the recreation of dependants and the commit all run inside
            ' the same transaction and are appended to the statement list.
            strDefnSQL = AlterSchemaOwnerForObject(strSchema, strName, "'FS','FT','AF','FN','IF','TF'")
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strDefnSQL, sErr) Then Throw New Exception(sErr)
            UDFStatements.Add(strDefnSQL)
            For Each strOtherSQL In DropRelatedStatements
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strOtherSQL, sErr) Then Throw New Exception(sErr)
                UDFStatements.Add(strOtherSQL)
            Next
            strOtherSQL = "COMMIT TRANSACTION"
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strOtherSQL, sErr) Then Throw New Exception(sErr)
            UDFStatements.Add(strOtherSQL)
            ' Removes the first and last entries, BEGIN and COMMIT. For example, [BEGIN, SET, SET,
            ' def, owner, COMMIT] becomes [SET, SET, def, owner].
            UDFStatements.RemoveAt(0)
            UDFStatements.RemoveAt(UDFStatements.Count - 1)
            If PersistSQL Then
                CaptureSQL("Creating User Defined Function " & sOwnerName, String.Empty, False)
                For Each strOtherSQL In UDFStatements
                    CaptureSQL(String.Empty, strOtherSQL, True)
                Next
            Else
                _UDFStatements.AddRange(UDFStatements)
            End If

            ' Permissions are replayed after the commit, outside the transaction: first as one
            ' batch, then one by one if the batch fails. Only statements that succeed are recorded
            ' or buffered.
            sb.Length = 0
            For Each item As String In UDFPermStatements
                sb.AppendLine(item)
            Next
            If sb.Length Then
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sb.ToString, sErr) Then
                    If PersistSQL Then
                        CaptureSQL(String.Empty, sb.ToString, True)
                    Else
                        _UDFStatements.Add(sb.ToString)
                    End If
                Else
                    For Each item As String In UDFPermStatements
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, item, sErr) Then
                            If PersistSQL Then
                                CaptureSQL(String.Empty, item, True)
                            Else
                                _UDFStatements.Add(item)
                            End If
                        End If
                    Next
                End If
            End If

            ' Extended properties are applied only in the dictionary path, because only the cached
            ' properties carry them.
            If bolSQL2005Format And (Not g_oUserSettings.ExcludeExtendedProperties Or g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase) Then
                sb.Length = 0
                For Each item As String In g_UDFProps.ExtendedProperties
                    sb.AppendLine(item)
                Next
                If sb.Length Then
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sb.ToString, sErr) Then
                        If PersistSQL Then
                            CaptureSQL(String.Empty, sb.ToString, True)
                        Else
                            _UDFStatements.Add(sb.ToString)
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            If sdrSQLRS IsNot Nothing AndAlso Not sdrSQLRS.IsClosed Then sdrSQLRS.Close()
            ResetSetOptions()
        End Try
    End Function
    ''' <summary>
    ''' Same search as for functions, using the three looser "as" patterns. It stops at the first
    ''' status other than Failed, so Attention also ends the search, and it returns Failed when all
    ''' six attempts fail.
    ''' </summary>
    Private Function AddSPasEncryptedProcess(ByVal sSchema As String, ByVal sProcName As String, ByRef Statements As Generic.List(Of String), ByRef sErr As String, ByVal SQL As String, ByVal IsRetry As Boolean) As CompAndSync.ProcessStatus
        Dim strEncryptionClause As String, strPattern As String
        Dim strEncrypClause() As String = {" with encryption ", ",encryption "}
        Dim strPatterns() As String = {"\sas\s", "as\s", "as"}
        Dim psStatus As CompAndSync.ProcessStatus = CompAndSync.ProcessStatus.Succeeded
        For Each strEncryptionClause In strEncrypClause
            For Each strPattern In strPatterns
                psStatus = AddSPasEncrypted(strEncryptionClause, sSchema, sProcName, Statements, sErr, SQL, IsRetry, strPattern)
                If psStatus <> CompAndSync.ProcessStatus.Failed Then Exit For
            Next
            If psStatus <> CompAndSync.ProcessStatus.Failed Then Exit For
        Next
        Return psStatus
    End Function
    ''' <summary>
    ''' For each regex match in text order, this replays Statements, inserts the encryption clause
    ''' just before the match, and executes the result. It then checks IsEncrypted on the target.
    ''' The first attempt that produces an encrypted object is appended to Statements and returned;
    ''' an unencrypted result is rolled back and the next match is tried.
    ''' </summary>
    Private Function AddSPasEncrypted(ByVal sEncryptionClause As String, ByVal sSchema As String, ByVal sProcName As String, ByRef Statements As Generic.List(Of String), ByRef sErr As String, ByVal SQL As String, ByVal IsRetry As Boolean, ByVal Pattern As String) As CompAndSync.ProcessStatus
        Dim myRegex As New Text.RegularExpressions.Regex(Pattern, System.Text.RegularExpressions.RegexOptions.Compiled Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim psStatus As CompAndSync.ProcessStatus = CompAndSync.ProcessStatus.Failed
        Dim sdrSQLRS As Data.SqlClient.SqlDataReader = Nothing
        Dim sOtherSQL As String, strStatement As String, bolThisIsTheLastStatement As Boolean, bolResetSetOptions As Boolean
        Dim sErrMsg As String = String.Empty
        Dim TrySQLFormat As System.Text.StringBuilder
        Dim matchFound As Text.RegularExpressions.Match
        bolResetSetOptions = True
        Try
            Dim strQuotedObject As String = "[" & Replace(sSchema, "]", "]]") & "].[" & Replace(sProcName, "]", "]]") & "]"
            sOtherSQL = "select objectproperty(object_id('" & Replace(strQuotedObject, "'", "''") & "'),'IsEncrypted')"
            TrySQLFormat = New Text.StringBuilder

            ' This default message is what the caller sees when the pattern matches nothing and
            ' the loop never runs.
            sErr = "Unable to encrypt."
            For Each matchFound In myRegex.Matches(SQL)
                '' Execute each statement

                For Each strStatement In Statements
                    ' Statements are replayed before every attempt, because a rejected attempt has
                    ' been rolled back.
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strStatement, sErr) Then
                        Throw New Exception(sErr)
                    End If
                Next

                '' Try this version of SQL
                TrySQLFormat.Length = 0
                ' Example: "CREATE PROC p AS SELECT 1" with "\sas\s" matches at index 13. Left
                ' gives "CREATE PROC p", then the upper-cased clause follows on its own line, then
                ' " AS SELECT 1".
                TrySQLFormat.AppendLine(Left(SQL, matchFound.Index))
                TrySQLFormat.AppendLine(sEncryptionClause.ToUpperInvariant)
                TrySQLFormat.Append(Right(SQL, Len(SQL) - (matchFound.Index)))

                ' Status mapping: success gives Succeeded. A failure with
                ' bolThisIsTheLastStatement set gives Attention; without a retry it returns
                ' straight away and skips the encryption check. Any other failure gives Failed and
                ' moves on to the next match.
                If ExecuteSQLWithMessages(TrySQLFormat.ToString, sErr, IsRetry, sSchema, sProcName, bolThisIsTheLastStatement) Then
                    psStatus = CompAndSync.ProcessStatus.Succeeded
                Else
                    If (bolThisIsTheLastStatement And IsRetry) Then
                        psStatus = CompAndSync.ProcessStatus.Attention
                    Else
                        If bolThisIsTheLastStatement Then
                            psStatus = CompAndSync.ProcessStatus.Attention
                            Return psStatus
                        Else
                            psStatus = CompAndSync.ProcessStatus.Failed
                        End If
                    End If
                End If

                If psStatus = CompAndSync.ProcessStatus.Attention Or psStatus = CompAndSync.ProcessStatus.Succeeded Then

                    '' Let's see if it is encrypted.
                    If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sOtherSQL, sErrMsg, sdrSQLRS) Then
                        sdrSQLRS.Read()
                        ' A NULL property counts as 0, that is, not encrypted.
                        If IIf(IsDBNull(sdrSQLRS(0)), 0, sdrSQLRS(0)) = 1 Then
                            Statements.Add(TrySQLFormat.ToString)
                            sdrSQLRS.Close()
                            ' On this successful return, ResetSetOptions is deliberately skipped
                            ' by the Finally block.
                            bolResetSetOptions = False
                            Return psStatus
                        End If
                        sErr = "Procedure failed to encrypt."
                        psStatus = CompAndSync.ProcessStatus.Failed
                        sdrSQLRS.Close()
                        ' An attempt that did not encrypt is rolled back before the next match is
                        ' tried. A failed rollback aborts the whole search with an exception.
                        If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "rollback transaction", sErrMsg) Then
                            Throw New Exception(sErrMsg)
                        End If
                    Else
                        Throw New Exception(sErrMsg)
                    End If
                End If
            Next matchFound
        Finally
            If sdrSQLRS IsNot Nothing AndAlso Not sdrSQLRS.IsClosed Then
                sdrSQLRS.Close()
            End If
            If bolResetSetOptions Then ResetSetOptions()
        End Try
        Return psStatus
    End Function
    Private Property AlreadyDroppedSP() As Generic.List(Of String)
        Get
            ' Created lazily, so the getter never returns Nothing unless a caller has set it to
            ' Nothing, and even then the next read creates a new list.
            If mvarAlreadyDroppedSP Is Nothing Then mvarAlreadyDroppedSP = New Generic.List(Of String)
            Return mvarAlreadyDroppedSP
        End Get
        Set(ByVal value As Generic.List(Of String))
            mvarAlreadyDroppedSP = value
        End Set
    End Property

#Region "SysLinkedServer mgmt"
    Public ReadOnly Property Target_OS_Version() As String
        Get
            Dim drSQL As Data.SqlClient.SqlDataReader = Nothing
            Dim strProduct As String = String.Empty, strVer As String = String.Empty, sErrMsg As String = String.Empty
            Try
                If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, "select @@version", sErrMsg, drSQL) Then Throw New Exception(sErrMsg)
                drSQL.Read()
                strProduct = drSQL.Item(0)
                strProduct = strProduct.Substring(strProduct.IndexOf("on Windows NT "))
                strVer = strProduct.Substring("on Windows NT ".Length, 3).Trim
            Finally
                If drSQL IsNot Nothing AndAlso Not drSQL.IsClosed Then
                    drSQL.Close()
                End If
            End Try
            Return strVer
        End Get
    End Property
    ''' <summary>
    ''' Built once and cached in mvarLinkedServers. Only a target at version 8 is queried; any other
    ''' target gets a cached empty list. Because the list is assigned before the queries run, a
    ''' query that throws leaves a partly filled list cached.
    ''' </summary>
    Private ReadOnly Property LinkedServers() As Generic.List(Of String)
        Get
            Dim strErrMsg As String = String.Empty
            Dim sdrSQL As Data.SqlClient.SqlDataReader = Nothing
            If mvarLinkedServers Is Nothing Then
                mvarLinkedServers = New Generic.List(Of String)
                If g_oTSQL.TargetServerVersion = 8 Then
                    ' On OS version 5.0, local SQL Server data sources (isremote=0) are added
                    ' first.
                    If Me.Target_OS_Version = "5.0" Then

                        Try
                            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, "select datasource from master..sysservers where isremote=0 and srvproduct like '%SQL Server%'", strErrMsg, sdrSQL) Then
                                Throw New Exception(strErrMsg)
                            End If
                            While sdrSQL.Read()
                                mvarLinkedServers.Add(sdrSQL.Item(0))
                            End While
                        Finally
                            If sdrSQL IsNot Nothing AndAlso Not sdrSQL.IsClosed Then
                                sdrSQL.Close()
                            End If
                        End Try

                    End If
                    Try
                        ' Then adds every sysservers entry whose network name differs from this
                        ' server's name, counting a NULL network name as an empty string. Names
                        ' already in the list are skipped.
                        If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, "select srvname from master..sysservers where isnull(srvnetname,'')<>serverproperty('servername')", strErrMsg, sdrSQL) Then
                            Throw New Exception(strErrMsg)
                        End If
                        While sdrSQL.Read()
                            If Not mvarLinkedServers.Contains(sdrSQL.Item(0)) Then mvarLinkedServers.Add(sdrSQL.Item(0))
                        End While
                    Finally
                        If sdrSQL IsNot Nothing AndAlso Not sdrSQL.IsClosed Then
                            sdrSQL.Close()
                        End If
                    End Try
                End If
            End If
            Return mvarLinkedServers
        End Get
    End Property

#End Region
End Class
