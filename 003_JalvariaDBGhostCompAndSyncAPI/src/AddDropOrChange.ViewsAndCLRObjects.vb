' Views are rebuilt on the target database from their source definition, which is taken either
' from the cached g_dicViewsSource properties or queried from the source server. The same pass
' carries over the view's indexes, saved permissions and extended properties, and can encrypt the
' view. The creation statements run inside one transaction on the target: drop, SET options, view
' text, owner change, indexes, then commit. Permissions and extended properties run after the
' commit. The executed statements are either captured with CaptureSQL or kept in _ViewStatements.
' Helpers fetch CLR function and trigger definitions from the source, and AddObjectasEncrypted
' retries adding an encryption clause at each regex match until the target reports the object as
' encrypted.
Imports Jalvaria.DBGhost.Features
Imports System.Text
Imports System.Text.RegularExpressions

Partial Friend Class AddDropOrChange
#Region "Common Variables"
#End Region


    ''' <summary>
    ''' Returns True when the view was recreated, only dropped (DropViewOnly), or skipped because it
    ''' is already encrypted during the encrypt task. Returns False with the message in sErr on any
    ''' exception. State kept across calls in dicView_Permissions and AlreadyDroppedView lets a view
    ''' dropped by an earlier call still get its permissions back when it is recreated later.
    ''' </summary>
    Friend Function AddView(ByVal sSchemaObjectName As String, ByRef sErr As String, ByVal PreserveExistingPermissions As Boolean, ByVal AlterDefinition As Boolean, _
                            ByVal DropViewOnly As Boolean, ByVal PersistSQL As Boolean) As Boolean

        Dim lPermissions As New List(Of String)
        Dim drSource As SqlClient.SqlDataReader = Nothing
        Dim sDropViewStatement As String, lNewStatements As New List(Of String), lIndexNames As New List(Of String), lIndexCreate As New List(Of String)
        Dim sViewCodeText As String, sSchema As String = String.Empty, sName As String = String.Empty, lstrErr As String, sSQL As New StringBuilder
        Dim sIndexName As String, oObjectProperties As New CompAndSync.ViewProperties, sGetObjectProperties As String, bIsDbGhost As Boolean, sKey As String = String.Empty

        Try
            SeperateOwnerNameFromString(sSchemaObjectName, sSchema, sName)

            ' The lookup key is lowercased when the comparison is case insensitive, so a name such
            ' as MyView is looked up as myview.
            sKey = CType(IIf(g_oCompareDBs.ComparisonIsCaseSensitive, sSchemaObjectName, sSchemaObjectName.ToLowerInvariant), String)
            ' A cached entry makes bIsDbGhost True, which supplies the encryption flag, SQL text
            ' and ANSI settings without querying the source. Extended properties are applied only
            ' for cached views.
            If g_dicViewsSource.ContainsKey(sKey) Then
                bIsDbGhost = True
                oObjectProperties = g_dicViewsSource(sKey)
            Else
                bIsDbGhost = False
            End If

            ' For the encrypt task, a view the source already reports as encrypted is left alone
            ' and the call returns True at once.
            If g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase And g_oUserSettings.EncryptViews Then
                'get properties to see if already encrypted
                Dim bIsEncrypted As Boolean

                If bIsDbGhost Then
                    bIsEncrypted = oObjectProperties.IsEncrypted
                Else
                    sGetObjectProperties = "select objectproperty(object_id('[" & sSchema & "].[" & sName & "]'),'IsEncrypted')"
                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sGetObjectProperties, sErr, drSource) Then
                        Throw New Exception(sErr)
                    End If

                    drSource.Read()

                    ' OBJECTPROPERTY returns NULL when the object is not found, and that case is
                    ' treated as not encrypted.
                    If drSource.IsDBNull(0) Then
                        bIsEncrypted = False
                    Else
                        bIsEncrypted = (drSource(0) = 1)
                    End If

                    drSource.Close()
                End If

                If bIsEncrypted Then
                    Return True
                End If
            End If

            'get view defintion first and then drop
            Dim bViewAlreadyExists As Boolean = ObjectExists(TSQL.Server.Target, sSchema, sName, ObjectExistsType.View)

            'get view permissions to reapply
            If PreserveExistingPermissions And (Not (g_oUserSettings.CheckForPermissions)) Then
                ' Permissions are read from the target before the drop and remembered per name.
                ' When a later call finds the view already gone, the remembered list is reused so
                ' the grants can still be reapplied.
                If bViewAlreadyExists Then
                    lPermissions = GetPermissionsForObject(TSQL.Server.Target, sSchema, sName, CompareDatabases.DatabaseObjectTypes.db_View)
                    If dicView_Permissions.ContainsKey(sSchemaObjectName) Then
                        dicView_Permissions.Item(sSchemaObjectName) = lPermissions
                    Else
                        dicView_Permissions.Add(sSchemaObjectName, lPermissions)
                    End If
                Else
                    If dicView_Permissions.ContainsKey(sSchemaObjectName) Then lPermissions = dicView_Permissions.Item(sSchemaObjectName)
                End If

            End If

            ' Only a view that already exists on the target needs its related triggers and
            ' schema-bound dependents handled before it is dropped.
            If bViewAlreadyExists Then
                'if we are changing it then we need to get a list of all related triggers to this view and drop them 
                'we also need to get all schemabound related object to the view
                Me.FindTriggersRelatedToViewAndAddToRetry(sSchema, sName)


                If g_oUserSettings.Task <> CompAndSync.ProcessTasks.EncryptDatabase Then Me.DropRelatedSchemaBoundObjects(sSchema, sName)
            End If

            lNewStatements.Add("BEGIN TRANSACTION")
            ' The guard lets the DROP run only when an object of that name exists and is a view,
            ' so a missing view produces no error.
            sDropViewStatement = "IF OBJECTPROPERTY(OBJECT_ID('[" & sSchema & "].[" & sName & "]'),'IsView')=1" & vbCrLf
            sDropViewStatement &= "DROP VIEW [" & sSchema & "].[" & sName & "]"
            ' For the encrypt task the drop is only queued, so it runs inside the transaction
            ' together with the recreation.
            If g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase And g_oUserSettings.EncryptViews Then
                lNewStatements.Add(sDropViewStatement)
            ElseIf bViewAlreadyExists Or DropViewOnly Or (Not (Me.AlreadyDroppedView.Contains(sSchemaObjectName))) Then
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sDropViewStatement, sErr) Then
                    Throw New Exception(sErr)
                End If

                If PersistSQL Or bViewAlreadyExists Or (Not (Me.AlreadyDroppedView.Contains(sSchemaObjectName))) Then CaptureSQL(String.Empty, sDropViewStatement, True)
                If Not (Me.AlreadyDroppedView.Contains(sSchemaObjectName)) Then Me.AlreadyDroppedView.Add(sSchemaObjectName)

                ' A drop-only request stops here, and recreation is left to a later call.
                If DropViewOnly Then Return True
            End If

            'get the object code
            If bIsDbGhost Then
                sViewCodeText = oObjectProperties.SQLText.ToString
            Else
                ' Servers at version 9 or later return the whole text through OBJECT_DEFINITION.
                ' Older servers return sp_helptext rows, which are concatenated as they arrive.
                If g_oTSQL.SourceServerVersion >= 9 Then
                    sGetObjectProperties = "select object_definition(object_id('[" & sSchema & "].[" & sName & "]'))"

                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sGetObjectProperties, sErr, drSource) Then
                        Throw New Exception(sErr)
                    End If

                    drSource.Read()
                    sViewCodeText = CType(drSource(0), String)
                    drSource.Close()
                Else
                    sGetObjectProperties = "exec sp_helptext '[" & sSchema & "].[" & sName & "]'"

                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sGetObjectProperties, sErr, drSource) Then
                        Throw New Exception(sErr)
                    End If

                    sSQL.Length = 0
                    While drSource.Read
                        sSQL.Append(drSource(0))
                    End While

                    drSource.Close()

                    sViewCodeText = sSQL.ToString
                End If
            End If

            'determine if the view needs to be altered to ensure re-creation
            If AlterDefinition Then
                ' Prefixing a comment makes the text differ from the target's definition, which
                ' forces the view to be recreated.
                sSQL.Length = 0
                sSQL.AppendLine("/*comment added to make the view different as the column output or references are different which will force a re-creation of the view*/")
                sSQL.Append(sViewCodeText)
                sViewCodeText = sSQL.ToString
            End If

            'index information
            If g_oTSQL.SourceServerVersion < 9 Then
                ' In sysindexes, indid 0 is the heap row and 255 is the text/image row. Neither is
                ' a real index, so both are excluded.
                sGetObjectProperties = "select name from sysindexes where id=object_id('[" & sSchema & "].[" & sName & "]')and indid not in (0,255) order by indid"
            Else
                'sql 2005
                sGetObjectProperties = "select name from sys.indexes where object_id=object_id('[" & sSchema & "].[" & sName & "]') order by index_id"
            End If

            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sGetObjectProperties, sErr, drSource) Then
                Throw New Exception(sErr)
            End If

            While drSource.Read
                lIndexNames.Add(CType((drSource(0)), String))
            End While

            drSource.Close()

            ' Index scripts are built from the source now and run on the target only after the
            ' view exists.
            For Each sIndexName In lIndexNames
                lIndexCreate.Add(g_oCompareDBs.GetIndexDefinition(TSQL.Server.Source, sSchema, sName, sIndexName, False))
            Next

            'ansi nulls default off
            If bIsDbGhost Then
                ' SQL Server stores these settings with the view when it is created, so they must
                ' run before the view text. This produces a statement such as "SET ANSI_NULLS ON
                ' SET QUOTED_IDENTIFIER OFF".
                lNewStatements.Add("SET ANSI_NULLS " & CType(IIf(oObjectProperties.ExecIsAnsiNullsOn, "ON", "OFF"), String) & _
                    " SET QUOTED_IDENTIFIER " & CType(IIf(oObjectProperties.ExecIsQuotedIdentOn, "ON", "OFF"), String))
            Else
                lNewStatements.Add(GetAnsiNullsQuotedIdentifier(TSQL.Server.Source, sSchema, sName))
            End If

            'start build script for applying
            If g_oUserSettings.EncryptViews Then
                ' The encrypted path hands lNewStatements and the view text to
                ' AddObjectasEncryptedProcess. The plain path runs BEGIN TRANSACTION, the SET
                ' options and the view text in that order on the target.
                AddObjectasEncryptedProcess(sSchema, sName, lNewStatements, sViewCodeText, False)
            Else
                lNewStatements.Add(sViewCodeText)

                For Each lstrErr In lNewStatements
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, lstrErr, sErr) Then
                        Throw New Exception(sErr)
                    End If
                Next
            End If


            ' Update the Owner name
            sViewCodeText = AlterSchemaOwnerForObject(sSchema, sName, "'V'")
            ' The owner change runs after the view exists and is appended to the script.
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sViewCodeText, sErr) Then Throw New Exception(sErr)
            lNewStatements.Add(sViewCodeText)

            ' Count is used as a Boolean here, so any nonzero number of indexes enters the block.
            ' SQL Server requires ARITHABORT ON to create indexes on a view.
            If lIndexCreate.Count Then
                sViewCodeText = "SET ARITHABORT ON"
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sViewCodeText, sErr) Then
                    Throw New Exception(sErr)
                Else
                    lNewStatements.Add(sViewCodeText)
                End If

                For Each lstrErr In lIndexCreate
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, lstrErr, sErr) Then
                        Throw New Exception(sErr)
                    Else
                        lNewStatements.Add(lstrErr)
                    End If
                Next
            End If


            ' For example, [BEGIN, SET..., CREATE VIEW..., owner, COMMIT] becomes [SET..., CREATE
            ' VIEW..., owner] after the two removals.
            sViewCodeText = "COMMIT TRANSACTION"
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sViewCodeText, sErr) Then
                Throw New Exception(sErr)
            Else
                lNewStatements.Add(sViewCodeText)
                lNewStatements.RemoveAt(0) 'removing the begin transaction, as it is not needed
                lNewStatements.RemoveAt(lNewStatements.Count - 1) 'removing the commit
            End If

            ' _ViewStatements holds only the current view's statements, and only when PersistSQL
            ' is False.
            _ViewStatements.Clear()

            'create view
            If PersistSQL Then
                CaptureSQL("Creating View " & sSchemaObjectName, String.Empty, False)

                For Each lstrErr In lNewStatements
                    CaptureSQL(String.Empty, lstrErr, True)
                Next
            Else
                _ViewStatements.AddRange(lNewStatements)
            End If

            ' All permissions are first tried as one batch. If the batch fails, each grant is
            ' retried alone, and any that still fail are skipped without failing the call; sErr
            ' keeps the last error.
            sSQL.Length = 0
            For Each sViewCodeText In lPermissions
                sSQL.AppendLine(sViewCodeText)
            Next

            If sSQL.Length Then
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL.ToString(), sErr) Then
                    If PersistSQL Then
                        CaptureSQL(String.Empty, sSQL.ToString(), True)
                    Else
                        _ViewStatements.Add(sSQL.ToString())
                    End If
                Else
                    For Each sViewCodeText In lPermissions
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sViewCodeText, sErr) Then
                            If PersistSQL Then
                                CaptureSQL(String.Empty, sViewCodeText, True)
                            Else
                                _ViewStatements.Add(sViewCodeText)
                            End If
                        End If
                    Next
                End If
            End If

            'add extended properties
            If bIsDbGhost And ((Not g_oUserSettings.ExcludeExtendedProperties) Or g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase) Then
                ' Extended properties come only from cached views and are applied when not
                ' excluded, or always during the encrypt task. A failure here aborts with False.
                sSQL.Length = 0
                For Each sViewCodeText In oObjectProperties.ExtendedProperties
                    sSQL.AppendLine(sViewCodeText)
                Next

                If sSQL.Length Then
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL.ToString(), sErr) Then
                        Throw New Exception(sErr)
                    End If

                    If PersistSQL Then
                        CaptureSQL(String.Empty, sSQL.ToString(), True)
                    Else
                        _ViewStatements.Add(sSQL.ToString())
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            ' Any failed step lands here. The method returns False, and the message is placed in
            ' the ByRef sErr.
            sErr = ex.Message
            Return False
        Finally
            ' The reader is closed here because an exception can leave it open between
            ' ExecuteWithRs and Close. The SET options are reset on every exit path.
            If drSource IsNot Nothing AndAlso Not drSource.IsClosed Then
                drSource.Close()
            End If
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Checks the source server for whether the function is a CLR type.
    ''' </summary>
    Private Function UDF_IsA_CLR_Type(ByVal sSchema As String, ByVal sName As String) As Boolean
        Return g_oCompareDBs.UDF_IsA_CLR_Type(sSchema, sName, TSQL.Server.Source)
    End Function

    ''' <summary>
    ''' Checks the source server for whether the trigger is a CLR type.
    ''' </summary>
    Private Function Trigger_IsA_CLR_Type(ByVal sSchema As String, ByVal sName As String) As Boolean
        Return g_oCompareDBs.Trigger_IsA_CLR_Type(sSchema, sName, TSQL.Server.Source)
    End Function

    ''' <summary>
    ''' Keys have the form "[schema].[name];1", so schema dbo and name fn give "[dbo].[fn];1",
    ''' lowercased when the comparison is case insensitive. On a cache miss the definition is loaded
    ''' into a temporary dictionary and read back with the same key.
    ''' </summary>
    Private Function Get2005UDFCLRDefinition(ByVal sSchema As String, ByVal sName As String) As String
        Dim sKey As String = "[" & sSchema & "].[" & sName & "];1"
        Dim oCLRCode As Dictionary(Of String, CompAndSync.SPProperties)

        If Not g_oCompareDBs.ComparisonIsCaseSensitive Then sKey = sKey.ToLowerInvariant
        If g_dicFunctionsSource.ContainsKey(sKey) Then
            Return g_dicFunctionsSource(sKey).SQLText.ToString
        Else
            oCLRCode = New Dictionary(Of String, CompAndSync.SPProperties)
            g_oCompareDBs.GetCLRFunctionDefinitions(sSchema, sName, TSQL.Server.Source, oCLRCode, False)
            Return oCLRCode(sKey).SQLText.ToString
        End If

    End Function

    ''' <summary>
    ''' The first collection item is taken; Collection indexes start at 1.
    ''' </summary>
    Private Function Get2005TriggerCLRDefinition(ByVal sSchema As String, ByVal sName As String) As String
        'get trigger info
        Dim coCLRCode As Collection = Nothing
        g_oCompareDBs.GetCLRTriggerDefinitions(sSchema, sName, TSQL.Server.Source, coCLRCode)
        ' The first item is cast to TriggerProperties, and its SQL text is returned.
        Dim oTriggerProperties As CompAndSync.TriggerProperties = CType(coCLRCode.Item(1), CompAndSync.TriggerProperties)

        Return oTriggerProperties.SQLText.ToString
    End Function

    ''' <summary>
    ''' Each regex match in SQLDef is tried in turn as an insertion point for the encryption clause.
    ''' The first attempt that the target reports as encrypted replaces SQLDef and returns True. If
    ''' there are no matches or every attempt fails, the result stays False, with errors appended to
    ''' sErr.
    ''' </summary>
    Private Function AddObjectasEncrypted(ByVal sEncryptionClause As String, ByVal sSchema As String, ByVal sUDFName As String, _
                                          ByRef Statements As List(Of String), ByRef SQLDef As String, _
                                          ByRef sErr As String, ByVal sPattern As String) As Boolean

        Dim udfEncryptedSQL As String, lErr As String = String.Empty, lstrErr As String
        Dim bEncryptSuccessful As Boolean

        ' The pattern is matched ignoring case, so the insertion point is found however the
        ' definition's keywords are cased.
        Dim regexFindUDFClause As New Regex(sPattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Dim match As Match
        Dim srEncryption As SqlClient.SqlDataReader = Nothing
        Dim sIsUDFEncryptedSQL As String

        Try
            sIsUDFEncryptedSQL = "select objectproperty(object_id('[" & sSchema & "].[" & sUDFName & "]'),'IsEncrypted')"

            'get encryption clause into all uc
            sEncryptionClause = vbCrLf & sEncryptionClause.ToUpperInvariant & vbCrLf

            'Build the encrypted routine from the definition
            For Each match In regexFindUDFClause.Matches(SQLDef)

                'set ansi options default on
                For Each lstrErr In Statements
                    ' Statements are rerun before each attempt, so a rollback after a failed
                    ' attempt leaves the next attempt starting from the same setup.
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, lstrErr, lErr) Then Throw New Exception(lErr)
                Next

                'apply encryption onto the code in the rules
                udfEncryptedSQL = Left(SQLDef, match.Index) & sEncryptionClause & Right(SQLDef, Len(SQLDef) - match.Index)

                ' For example, with match.Index 10 the new text is the first 10 characters, then
                ' the uppercased clause between line breaks, then every character from position 10
                ' onward.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, udfEncryptedSQL, lErr) Then
                    ' The IsEncrypted check runs on the target right after the altered definition
                    ' executes, and it decides whether this attempt counts as a success.
                    If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sIsUDFEncryptedSQL, lErr, srEncryption) Then
                        sErr &= lErr & vbCrLf
                        bEncryptSuccessful = False
                        Return bEncryptSuccessful

                    Else
                        srEncryption.Read()

                        ' A NULL from OBJECTPROPERTY counts as not encrypted.
                        If srEncryption.IsDBNull(0) Then
                            bEncryptSuccessful = False
                        Else
                            bEncryptSuccessful = (srEncryption(0) = 1)
                        End If

                        srEncryption.Close()

                        If bEncryptSuccessful Then
                            SQLDef = udfEncryptedSQL
                            Return bEncryptSuccessful
                        Else
                            sErr &= "Function failed to encrypt."
                            ' An attempt that ran but did not encrypt is rolled back before the
                            ' next match is tried.
                            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "rollback transaction", lErr) Then Throw New Exception(lErr)
                        End If
                    End If
                Else
                    ' A definition that fails to execute is recorded in sErr, and the loop moves
                    ' on to the next match.
                    sErr &= lErr & vbCrLf
                    bEncryptSuccessful = False
                End If
            Next


        Finally
            If srEncryption IsNot Nothing Then
                If Not srEncryption.IsClosed Then srEncryption.Close()
            End If
            ' SET options are reset only when no attempt succeeded.
            If Not bEncryptSuccessful Then ResetSetOptions()
        End Try

        Return bEncryptSuccessful
    End Function


End Class
