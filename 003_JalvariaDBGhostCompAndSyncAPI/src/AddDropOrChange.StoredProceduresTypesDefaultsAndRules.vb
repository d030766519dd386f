' Synchronises stored procedures, user-defined data types, defaults and rules from the source
' database onto the target by running T-SQL through g_oTSQL, then records the statements it
' applied with CaptureSQL. UpdateSP chooses between AlterSP and AddSPDetail. UpdateUDDT drops what
' depends on a type, unbinds it, drops it and recreates it inside one transaction. UpdateDefault
' and UpdateRule drop the bindings, recreate the object from its source definition and rebind it.
' Each method reports failure through the ByRef sErr and its return value rather than by throwing,
' and calls ResetSetOptions in its Finally block. Capture happens after the target statements have
' run, so a method that fails before that point records nothing.
Option Explicit On

Imports System.Text
Imports System.Data
Imports System.Collections.Generic
Imports Jalvaria.DBGhost.Common

Partial Friend Class AddDropOrChange


#Region " Stored Procedures "

    ''' <summary>
    ''' Determines wether then specified stored procedure should be updated by altering, or dropped and recreated
    ''' </summary>
    ''' <param name="OwnerName">The owner and name</param>
    ''' <param name="sErr">Returns an error if this method fails</param>
    ''' <param name="IsRetry2"></param>
    ''' <returns>The result of AlterSP or AddSPDetail. 2 Failure.</returns>
    ''' <remarks></remarks>
    Friend Function UpdateSP(ByVal OwnerName As String, ByRef sErr As String, ByVal IsRetry2 As Boolean) As Short
        ' Splits the [owner].[name] string, checks the target and routes the work. An existing
        ' procedure is altered in place; otherwise AddSPDetail creates it. Any exception becomes
        ' sErr and the return value 2.
        Try
            Dim bExists As Boolean = False 'target exists
            Dim sOwner As String = String.Empty
            Dim sName As String = String.Empty
            Dim bStoredProcedureExists As Boolean = False

            Dim nRet As Short

            SeperateOwnerNameFromString(OwnerName, sOwner, sName)

            bStoredProcedureExists = ObjectExists(TSQL.Server.Target, sOwner, sName, ObjectExistsType.StoredProcedure)

            ' During the EncryptDatabase task an existing procedure is never altered. bExists
            ' stays False so AddSPDetail handles it, and bStoredProcedureExists is passed on so
            ' that call still knows the procedure is already on the target.
            If bStoredProcedureExists And g_oUserSettings.Task <> CompAndSync.ProcessTasks.EncryptDatabase Then
                bExists = True
            End If

            If bExists Then
                nRet = AlterSP(OwnerName, sErr, IsRetry2)
            Else
                nRet = AddSPDetail(OwnerName, sErr, IsRetry2, True, bStoredProcedureExists)
            End If

            Return nRet
        Catch ex As Exception
            sErr = ex.Message
            Return 2
        End Try
    End Function

    ''' <summary>
    ''' Updates a stored procedure by issuing ALTER statement, rolling back transactions if an error occurs.
    ''' </summary>
    ''' <param name="SchemaObjectName">The sp name</param>
    ''' <param name="sErr">sErr returns an error if this method fails.</param>
    ''' <param name="IsRetry2"></param>
    ''' <returns>The step reached (3 or 4), 2 if failure.</returns>
    ''' <remarks></remarks>
    Friend Function AlterSP(ByVal SchemaObjectName As String, ByRef sErr As String, ByVal IsRetry2 As Boolean) As Short
        Dim sOwner As String = String.Empty
        Dim sName As String = String.Empty
        Dim sError As String = String.Empty
        Dim sAlter As String
        Dim sSQL As String
        Dim oRS As SqlClient.SqlDataReader = Nothing
        Dim NextStepToExecute As Short
        Dim ErrorOrderRelatedPermissionProblem As Boolean
        Dim bUseTransaction As Boolean

        Dim sListOfSteps As New List(Of String)
        Dim oDBProps As New CompAndSync.SPProperties
        Dim sb As New StringBuilder


        ' bUseTransaction starts True, and only the linked-server scan below can clear it.
        bUseTransaction = True
        Try
            SeperateOwnerNameFromString(SchemaObjectName, sOwner, sName)

            oDBProps = g_oCompareDBs.GetSourceDatabaseStoredProcedureDefinition(sOwner, sName)

            ' The alter may run long, so the timeout is raised to 120 seconds here. The Finally
            ' block resets it to 0 on every exit path, including the early Return statements.
            g_oTSQL.CommandTimeout = 120

            ' Tests the lower-cased source definition for each linked server name as a substring.
            ' Example: with a linked server named REMOTE1 and a body that reads from
            ' remote1.sales.dbo.orders, the match turns off the transaction and forces IsRetry2 to
            ' True. A later permission or ordering failure is then handled as a retry. Only the
            ' first match matters because the loop exits.
            For Each sTargetName As String In LinkedServers

                Dim sLCTargetName As String = sTargetName.ToLowerInvariant

                Dim sDef As String = oDBProps.SQLText.ToString.ToLowerInvariant

                'only add transaction if not on a linked server
                If sDef.Contains(sLCTargetName) Then
                    bUseTransaction = False
                    IsRetry2 = True
                    Exit For
                End If

            Next

            ' When a transaction is used, "BEGIN TRANSACTION" is always element 0 of sListOfSteps.
            ' The RemoveAt(0) after the commit relies on that position.
            If bUseTransaction = True Then
                sListOfSteps.Add("BEGIN TRANSACTION")
            End If

            ' CLR procedure text is cut at the last CRLF GO CRLF separator, dropping whatever
            ' follows it, and gets no SET option step. If the text has no such separator,
            ' LastIndexOf gives -1, Substring throws, and the Catch returns 2.
            If oDBProps.IsCLR Then
                sAlter = oDBProps.SQLText.ToString

                sAlter = sAlter.Substring(0, sAlter.LastIndexOf(vbCrLf & "GO" & vbCrLf))
            Else
                ' Non-CLR procedures are altered under the ANSI_NULLS and QUOTED_IDENTIFIER
                ' settings recorded for the source definition. IIf picks "ON" or "OFF" from each
                ' flag; for example, True and False give "SET ANSI_NULLS ON SET QUOTED_IDENTIFIER
                ' OFF".
                sListOfSteps.Add("SET ANSI_NULLS " & IIf(oDBProps.ExecIsAnsiNullsOn, "ON", "OFF") & " SET QUOTED_IDENTIFIER " & IIf(oDBProps.ExecIsQuotedIdentOn, "ON", "OFF"))

                sAlter = oDBProps.SQLText.ToString
            End If

            ' The parser rewrites the source text for the target owner and name before it is
            ' executed.
            sAlter = DirectCast(SprocDefinitionParser.Instance, SQLDefinitionParser).Parse(sAlter, sOwner, sName, True)

            ' Return codes: 3 means the alter was applied, 4 means it hit a permission or ordering
            ' problem, and 2 means failure.
            NextStepToExecute = 3

            ' Runs the setup steps collected so far (transaction start and SET options) one by one
            ' on the target. The alter itself is not in the list yet.
            For Each sAlterObjectStep As String In sListOfSteps
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sAlterObjectStep, sErr) Then
                    Throw New Exception(sErr)
                End If
            Next

            ' ExecuteSQLWithMessages reports through ErrorOrderRelatedPermissionProblem whether a
            ' failure was of the permission or ordering kind, which is the only failure that does
            ' not end in 2.
            If Not ExecuteSQLWithMessages(sAlter, sErr, IsRetry2, sOwner, sName, ErrorOrderRelatedPermissionProblem) Then
                If ErrorOrderRelatedPermissionProblem Then

                    NextStepToExecute = 4

                    ' On a first attempt inside a transaction, 4 is returned at once, skipping the
                    ' commit and the capture. On a retry, or with no transaction, the alter is
                    ' recorded and the method goes on to commit and capture, still returning 4.
                    If IsRetry2 Or Not bUseTransaction Then

                        sListOfSteps.Add(sAlter)

                    Else
                        Return NextStepToExecute
                    End If
                Else
                    Return 2
                End If
            Else
                ' The alter statement is appended after the setup steps, so the captured script
                ' replays them in execution order.
                sListOfSteps.Add(sAlter)
            End If

            If bUseTransaction = True Then
                sSQL = "COMMIT TRANSACTION"

                ' The commit reports into its own sError, so a commit failure message reaches sErr
                ' only through the thrown exception's Message in the Catch.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sError) Then
                    Throw New Exception(sError)
                Else
                    sListOfSteps.RemoveAt(0) '"BEGIN TRANSACTION" will need to be added if dropped and recreated
                End If
            End If

            ' A header line without SQL is captured first, then each remaining step: the SET
            ' options (non-CLR only) followed by the alter.
            CaptureSQL("Altering Stored Procedure " & SchemaObjectName, String.Empty, False)

            For Each sAlterObjectStep As String In sListOfSteps
                CaptureSQL(String.Empty, sAlterObjectStep, True)
            Next

            Return NextStepToExecute
        Catch ex As Exception
            sErr = ex.Message

            Return 2
        Finally
            g_oTSQL.CommandTimeout = 0

            If oRS IsNot Nothing AndAlso oRS.IsClosed = False Then
                oRS.Close()
            End If

            ' ResetSetOptions runs on every exit, including failures after the SET step has
            ' already executed on the target.
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Builds a guarded drop for a user-defined type. Quotes are doubled only for the string
    ''' literals in the INFORMATION_SCHEMA.DOMAINS check; for example, the name O'Brien gives
    ''' DOMAIN_NAME='O''Brien'. The bracketed names in the drop use the values as passed.
    ''' </summary>
    Private Function GetDropUDDTSQL(ByVal Schema As String, ByVal UDDTName As String) As String
        Dim sScheman As String = Schema.Replace("'", "''")
        Dim sUDDT As String = UDDTName.Replace("'", "''")

        ' For TargetServerVersion 9 or above, the schema-qualified DROP TYPE form is used. Below
        ' that, sp_droptype receives only the type name.
        If g_oTSQL.TargetServerVersion >= 9 Then
            Return "IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.DOMAINS WHERE DOMAIN_SCHEMA='" & sScheman & "' AND DOMAIN_NAME='" & sUDDT & "')" & Environment.NewLine & _
                   "DROP TYPE [" & Schema & "].[" & UDDTName & "]"
        Else
            Return "IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.DOMAINS WHERE DOMAIN_SCHEMA='" & sScheman & "' AND DOMAIN_NAME='" & sUDDT & "')" & Environment.NewLine & _
                   "EXEC sp_droptype '" & sUDDT & "'"
        End If
    End Function

#End Region

#Region " User Defined Data Types "

    ''' <summary>
    ''' Updates the specified user defined data type
    ''' </summary>
    ''' <param name="SchemaUDDTName">Specifies the schema and the name of an UDDT (format must be [schema].[name])</param>
    ''' <param name="sErr">Returns an error if this sub fails</param>
    ''' <param name="IsRetry1">If Retry1 is TRUE then the database will not alter the UDDT if it is in use by other databases. If Retry1 is FALSE and the 
    ''' UDDT is in use, the update will fail with a message saying that the user should set the Retry flag and try upgrading the UDDT. This is because
    ''' if certain compatibility properties are disabled then the database will not let us alter a UDDT if it is in use, even though the UDDT structure 
    ''' does not change.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function UpdateUDDT(ByVal SchemaUDDTName As String, ByRef sErr As String, ByVal IsRetry2 As Boolean, ByVal IsRetry1 As Boolean) As Boolean
        Dim sSchemaName As String = String.Empty
        Dim sDataTypeName As String = String.Empty
        Dim TargetUDDTProp As CompAndSync.UserDefinedDataTypeProperties
        Dim SourceUDDTProp As CompAndSync.UserDefinedDataTypeProperties
        Dim ColumnList As List(Of String)
        Dim TargetColumn As String
        Dim sSQL As String
        Dim sErr2 As String
        Dim InsideTransaction As Boolean

        ' StepsList is a reusable two-slot buffer: slot 0 holds the description later passed to
        ' CaptureSQL, and slot 1 holds the SQL. Every Add stores a Clone, because adding the array
        ' itself would leave all entries pointing at one array holding the last values written.
        Dim StepsList(1) As String
        Dim StepsListCollection As New List(Of String())

        Dim sDropFunc, sFunc As String
        Dim FunctionList As List(Of String)
        Dim Function1 As String
        Dim sDropSP, sSP As String
        Dim ProceduresList As List(Of String)
        Dim Procedure As String
        Dim CreateSQL As String
        Dim ex As Exception

        Try
            sSchemaName = String.Empty
            sDataTypeName = String.Empty
            StepsListCollection = New List(Of String())
            StepsList = New String(1) {}

            SeperateOwnerNameFromString(SchemaUDDTName, sSchemaName, sDataTypeName)

            ' Target properties decide what is dropped and unbound; source properties supply the
            ' definition that is recreated.
            TargetUDDTProp = g_oCompareDBs.GetTargetUserDefinedDataTypeAsStructure(sSchemaName, sDataTypeName)
            SourceUDDTProp = g_oCompareDBs.GetSourceUserDefinedDataTypeAsStructure(sSchemaName, sDataTypeName)

            ' Applies only to plain scalar types (neither table nor assembly types) and only with
            ' CheckTables on. Each target column using the type is passed to UpdateColumn with the
            ' type's system type name, length, precision and scale. Any column failure returns
            ' False before a transaction has been started.
            If Not TargetUDDTProp.is_table_type AndAlso Not TargetUDDTProp.is_assembly_type Then
                If g_oUserSettings.CheckTables Then
                    ColumnList = GetColumnsThatUseUserDefinedDataType(TargetUDDTProp.schema, TargetUDDTProp.name)

                    For Each TargetColumn In ColumnList
                        If UpdateColumn(TargetColumn, sErr, TargetUDDTProp.system_name, TargetUDDTProp.max_length, TargetUDDTProp.precision, TargetUDDTProp.scale) = False Then
                            Return False
                        End If
                    Next
                End If
            End If

            ' From here on, InsideTransaction is True until the commit succeeds, and the Catch
            ' uses it to decide whether to issue a rollback.
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "BEGIN TRANSACTION", sErr) Then
                Throw New Exception(sErr)
            Else
                InsideTransaction = True
            End If

            'before we drop the UDDT, we must drop everything that depends on it and re-create it afterwards
            If Not IsRetry1 And Not IsRetry2 Then

                ' All three settings must be on for functions to be handled. The procedure block
                ' below pairs the same two schema settings with CheckStoredProcs.
                If g_oUserSettings.CheckSchemaForAdditionalObjects And _
                   g_oUserSettings.CheckSchemaForMissingObjects And _
                   g_oUserSettings.CheckUserDefinedFunctions Then

                    sDropFunc = String.Empty
                    sFunc = String.Empty

                    FunctionList = GetFunctionsThatUseUserDefinedDataType(TargetUDDTProp.schema, TargetUDDTProp.name)

                    For Each Function1 In FunctionList

                        ' The schema part goes into sFunc and the name part into sDropFunc, and
                        ' both calls below receive them in that order.
                        SeperateOwnerNameFromString(Function1, sFunc, sDropFunc)

                        ' With CheckForPermissions off, the function's current target permissions
                        ' are stored in dicUDF_Permissions before the drop. The ContainsKey test
                        ' keeps the first entry when the same name appears again, since
                        ' Dictionary.Add throws on a duplicate key.
                        If Not g_oUserSettings.CheckForPermissions Then

                            If Not dicUDF_Permissions.ContainsKey(Function1) Then

                                dicUDF_Permissions.Add(Function1, GetPermissionsForObject(TSQL.Server.Target, sFunc _
                                             , sDropFunc, CompareDatabases.DatabaseObjectTypes.db_UserDefinedFunction))

                            End If

                        End If

                        CreateSQL = GetDropFunctionSQL(sFunc, sDropFunc)

                        ' The drop runs immediately inside the open transaction and is also
                        ' recorded as a step with an explanatory description. A failed drop wraps
                        ' the server error in a message naming the function and ends in the Catch,
                        ' which rolls back.
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, CreateSQL, sErr) Then

                            StepsList(0) = "The Function " & Function1 & " is dropped due to the dependence on the UDDT " & _
                                            SchemaUDDTName & " where the UDDT required altering. It will be re-created in a later statement."

                            StepsList(1) = CreateSQL

                            StepsListCollection.Add(DirectCast(StepsList.Clone(), String()))
                        Else
                            sErr = "Updating UDDT " & SchemaUDDTName & " failed as the Function " & Function1 & " is dependant on it " & _
                                "and could not be dropped and re-created due to the following error:" & Environment.NewLine & sErr
                            Throw New Exception(sErr)
                        End If

                    Next

                End If

                If g_oUserSettings.CheckSchemaForAdditionalObjects And _
                   g_oUserSettings.CheckSchemaForMissingObjects And _
                   g_oUserSettings.CheckStoredProcs Then

                    sDropSP = String.Empty
                    sSP = String.Empty

                    ProceduresList = GetProceduresThatUseUserDefinedDataType(TargetUDDTProp.schema, TargetUDDTProp.name)

                    For Each Procedure In ProceduresList

                        SeperateOwnerNameFromString(Procedure, sSP, sDropSP)

                        If g_oUserSettings.CheckForPermissions = False Then

                            ' Uses the same once-per-name permission capture as the function case,
                            ' stored in dicSP_Permissions.
                            If Not dicSP_Permissions.ContainsKey(Procedure) Then

                                dicSP_Permissions.Add(Procedure, GetPermissionsForObject(TSQL.Server.Target, sSP _
                                             , sDropSP, CompareDatabases.DatabaseObjectTypes.db_StoredProcedure))

                            End If

                        End If

                        CreateSQL = GetDropStoredProcedureSQL(sSP, sDropSP)

                        ' Mirrors the function case: an immediate drop within the transaction, a
                        ' recorded step on success, and a descriptive exception with rollback on
                        ' failure.
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, CreateSQL, sErr) Then

                            StepsList(0) = "The Stored Proc " & Procedure & " is dropped due to the dependence on the UDDT " & _
                                            SchemaUDDTName & " where the UDDT required altering. It will be re-created in a later statement."

                            StepsList(1) = CreateSQL

                            StepsListCollection.Add(DirectCast(StepsList.Clone(), String()))

                        Else
                            sErr = "Updating UDDT " & SchemaUDDTName & " failed as the Stored Proc " & Procedure & " is dependant on it " & _
                                "and could not be dropped and re-created due to the following error:" & Environment.NewLine & sErr
                            Throw New Exception(sErr)
                        End If
                    Next

                End If

            End If

            ' Table types get no unbind steps. For other types, a non-empty default_name or
            ' rule_name adds an unbind step ahead of the drop; its Length is used as a Boolean, so
            ' any nonzero length counts.
            If Not TargetUDDTProp.is_table_type Then
                If TargetUDDTProp.default_name.Length Then

                    ' From version 9, the unbind target is the two-part [schema].[name]; older
                    ' servers get the bare [name]. Quotes are doubled because the name sits inside
                    ' an N'' literal. The empty description means the step is captured with no
                    ' comment text.
                    If g_oTSQL.TargetServerVersion >= 9 Then
                        StepsList(0) = ""
                        StepsList(1) = "EXEC sp_unbindefault N'[" & Replace(TargetUDDTProp.schema, "'", "''") & "].[" & Replace(TargetUDDTProp.name, "'", "''") & "]'"

                        StepsListCollection.Add(DirectCast(StepsList.Clone(), String()))
                    Else
                        StepsList(0) = ""
                        StepsList(1) = "EXEC sp_unbindefault N'[" & Replace(TargetUDDTProp.name, "'", "''") & "]'"

                        StepsListCollection.Add(DirectCast(StepsList.Clone(), String()))
                    End If
                End If

                If TargetUDDTProp.rule_name.Length Then

                    ' Rules are unbound the same way as defaults, with the same version split.
                    If g_oTSQL.TargetServerVersion >= 9 Then
                        StepsList(0) = ""
                        StepsList(1) = "EXEC sp_unbindrule N'[" & Replace(TargetUDDTProp.schema, "'", "''") & "].[" & Replace(TargetUDDTProp.name, "'", "''") & "]'"

                        StepsListCollection.Add(DirectCast(StepsList.Clone(), String()))
                    Else
                        StepsList(0) = ""
                        StepsList(1) = "EXEC sp_unbindrule N'[" & Replace(TargetUDDTProp.name, "'", "''") & "]'"

                        StepsListCollection.Add(DirectCast(StepsList.Clone(), String()))
                    End If
                End If
            End If

            ' The drop is queued after any unbind steps and before the recreate steps, so the
            ' order in StepsListCollection is the order of execution.
            StepsList(0) = "Drop the type"
            StepsList(1) = GetDropUDDTSQL(TargetUDDTProp.schema, TargetUDDTProp.name)

            StepsListCollection.Add(DirectCast(StepsList.Clone(), String()))

            ' A table type is recreated from the source's table_type_syntax as one step. Other
            ' types may need several statements from GetCreateUserDefinedDataTypeSQL, each queued
            ' as its own step.
            If TargetUDDTProp.is_table_type Then

                StepsList(0) = "Recreate the table type"
                StepsList(1) = SourceUDDTProp.table_type_syntax

                StepsListCollection.Add(DirectCast(StepsList.Clone(), String()))
            Else
                For Each CreateStatement As String In GetCreateUserDefinedDataTypeSQL(SourceUDDTProp)
                    StepsList(0) = "Recreate the type"
                    StepsList(1) = CreateStatement

                    StepsListCollection.Add(DirectCast(StepsList.Clone(), String()))
                Next
            End If

            ' The SQL in slot 1 of every queued step is executed in collection order. The first
            ' failure throws, and the Catch rolls back.
            For Each Step1 As String() In StepsListCollection
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, Step1(1), sErr) Then
                    Throw New Exception(sErr)
                End If
            Next

            sSQL = "COMMIT TRANSACTION"

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                Throw New Exception(sErr)
            Else
                InsideTransaction = False
            End If

            ' Capture happens only after a successful commit, so an update that was rolled back
            ' adds nothing to the captured script.
            CaptureSQL("Updating User Defined Data Type " & SchemaUDDTName, String.Empty, False)

            For Each UDDTStep As String() In StepsListCollection
                CaptureSQL(UDDTStep(0), UDDTStep(1), True)
            Next

            Return True 'return success
        Catch ex
            sErr = ex.Message

            ' The rollback reports into sErr2, so the original failure message in sErr is kept.
            If InsideTransaction Then 'rollback changes
                sErr2 = String.Empty
                g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "rollback", sErr2)
            End If

            Return False 'return failure
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region

#Region " Defaults"
    ''' <summary>
    ''' Updates a Default
    ''' </summary>
    ''' <param name="SchemaDefaultName">Specifies the schema and name of a default object (format must be [schema].[name])</param>
    ''' <param name="sErr"></param>
    '''<returns>A flag that indicates if the update was successful</returns>
    ''' <remarks></remarks>
    Public Function UpdateDefault(ByVal SchemaDefaultName As String, ByRef sErr As String) As Boolean
        Dim sSchema As String = String.Empty
        Dim sDefaultName As String = String.Empty
        Dim DropStatementsList() As String
        Dim ColumnsList As List(Of String())
        Dim ColumnItem As String()
        Dim UDDTColumnList As List(Of String())
        Dim UDDTColumnItem As String()
        Dim IsFirstItem As Boolean
        Dim SQLSteps As New List(Of String)
        Dim sSQLBlock As New StringBuilder
        Dim bRequiresTransaction As Boolean

        Try
            sSchema = String.Empty
            sDefaultName = String.Empty
            SeperateOwnerNameFromString(SchemaDefaultName, sSchema, sDefaultName)

            ' Bound columns come back as arrays of schema, table and column, and bound types as
            ' arrays of schema and name, as the indexing below shows. Each list is used twice:
            ' once for the drop statements and again for the rebinds.
            ColumnsList = GetColumnsBoundToDefault(sSchema, sDefaultName)

            UDDTColumnList = GetDataTypesBoundToDefault(sSchema, sDefaultName)

            ' The step list is bracketed by BEGIN and COMMIT TRANSACTION, each sent as its own
            ' batch. Both are removed again before capture.
            SQLSteps.Add("BEGIN TRANSACTION")

            'DROP COLUMN DEFAULTS
            sSQLBlock.Length = 0

            DropStatementsList = GetDropDefaultStatements(sSchema, sDefaultName, bRequiresTransaction, ColumnsList, UDDTColumnList, False)

            ' IsFirstItem becomes True once an item has been written, so a line break goes before
            ' every item except the first. Example: statements A, B and C become the block "A",
            ' newline, "B", newline, "C", added as one step. An empty list adds no step.
            IsFirstItem = False

            For Each tStep As String In DropStatementsList
                If IsFirstItem Then
                    sSQLBlock.AppendLine()
                Else
                    IsFirstItem = True
                End If

                sSQLBlock.Append(tStep)
            Next

            If Not sSQLBlock.Length = 0 Then
                SQLSteps.Add(sSQLBlock.ToString)
            End If

            'ADD DEFAULT
            SQLSteps.Add(g_oCompareDBs.GetObjectDefinition(sSchema, sDefaultName, TSQL.Server.Source))

            'ADD COLUMN DEFAULT BACK
            sSQLBlock.Length = 0
            ' The flag is reset here but not between the column loop and the type loop, so column
            ' and type rebinds join into one block separated by line breaks.
            IsFirstItem = False

            For Each ColumnItem In ColumnsList

                If IsFirstItem Then
                    sSQLBlock.AppendLine()
                Else
                    IsFirstItem = True
                End If


                ' Each column rebind is guarded by an existence check. AppendLine ends the IF
                ' line, so the EXEC on the next line is its body. Quotes are doubled because the
                ' names sit inside string literals.
                sSQLBlock.AppendLine("IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='" & _
                                                Replace(ColumnItem(0), "'", "''") & "' AND TABLE_NAME='" & _
                                                Replace(ColumnItem(1), "'", "''") & "' AND COLUMN_NAME='" & _
                                                Replace(ColumnItem(2), "'", "''") & "')")

                sSQLBlock.Append("EXEC sp_bindefault" & " @defname = '[" & _
                                 Replace(sSchema, "'", "''") & "].[" & _
                                 Replace(sDefaultName, "'", "''") & "]' , @objname =  '[" & _
                                 Replace(ColumnItem(0), "'", "''") & "].[" & _
                                 Replace(ColumnItem(1), "'", "''") & "].[" & _
                                 Replace(ColumnItem(2), "'", "''") & "]'")
            Next

            'ADD UDDT DEFAULT BACK 
            For Each UDDTColumnItem In UDDTColumnList

                If IsFirstItem Then
                    sSQLBlock.AppendLine()
                Else
                    IsFirstItem = True
                End If


                ' Type rebinds are guarded by a check against INFORMATION_SCHEMA.DOMAINS instead
                ' of COLUMNS.
                sSQLBlock.AppendLine("IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.DOMAINS WHERE DOMAIN_SCHEMA='" & _
                                                Replace(UDDTColumnItem(0), "'", "''") & "' and DOMAIN_NAME='" & _
                                                Replace(UDDTColumnItem(1), "'", "''") & "')")

                ' As with unbinding, version 9 and later get a [schema].[type] object name, while
                ' older servers get the bare [type].
                If g_oTSQL.TargetServerVersion >= 9 Then
                    sSQLBlock.Append("EXEC sp_bindefault" & " @defname = '[" & _
                                 Replace(sSchema, "'", "''") & "].[" & _
                                 Replace(sDefaultName, "'", "''") & "]' , @objname =  '[" & _
                                 Replace(UDDTColumnItem(0), "'", "''") & "].[" & _
                                 Replace(UDDTColumnItem(1), "'", "''") & "]'")
                Else
                    sSQLBlock.Append("EXEC sp_bindefault" & " @defname = '[" & _
                                 Replace(sSchema, "'", "''") & "].[" & _
                                 Replace(sDefaultName, "'", "''") & "]' , @objname =  '[" & _
                                 Replace(UDDTColumnItem(1), "'", "''") & "]'")
                End If
            Next

            If Not sSQLBlock.Length = 0 Then
                SQLSteps.Add(sSQLBlock.ToString)
            End If

            SQLSteps.Add("COMMIT TRANSACTION")

            ' Each step is sent as a separate batch. The first one that fails throws with the
            ' server message, and the method returns False.
            For Each s As String In SQLSteps
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, s, sErr) Then
                    Throw New Exception(sErr)
                End If
            Next

            ' BEGIN, the source definition and COMMIT are always in the list, so both removals
            ' find an element. What remains for capture is the drop block, the definition and the
            ' rebind block.
            SQLSteps.RemoveAt(0)
            SQLSteps.RemoveAt(SQLSteps.Count - 1)

            CaptureSQL("Updating Default " & SchemaDefaultName, String.Empty, False)

            For Each s As String In SQLSteps
                CaptureSQL(String.Empty, s, True)
            Next

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region

#Region " Rules"

    ''' <summary>
    ''' Applies the same sequence as UpdateDefault to a rule. It looks up the columns and types
    ''' bound to the rule, drops those bindings via GetDropRuleStatements, creates the rule from the
    ''' source definition and rebinds with sp_bindrule. Then it commits and captures the steps
    ''' without the transaction statements.
    ''' </summary>
    Public Function UpdateRule(ByVal SchemaRuleName As String, ByRef sErr As String) As Boolean
        Dim sSchema As String = String.Empty
        Dim sRuleName As String = String.Empty
        Dim ColumnsList As List(Of String())
        Dim ColumnItem As String()
        Dim UDDTColumnList As List(Of String())
        Dim UDDTColumnItem As String()
        Dim DropStatementsList() As String
        Dim IsFirstItem As Boolean
        Dim SQLSteps As New List(Of String)
        Dim sSQLBlock As New StringBuilder
        Dim bRequiresTransaction As Boolean

        Try
            sSchema = String.Empty
            sRuleName = String.Empty
            SeperateOwnerNameFromString(SchemaRuleName, sSchema, sRuleName)

            ColumnsList = GetColumnsBoundToRule(sSchema, sRuleName)

            UDDTColumnList = GetDataTypesBoundToRule(sSchema, sRuleName)

            SQLSteps.Add("BEGIN TRANSACTION")

            'DROP COLUMN RULES
            sSQLBlock.Length = 0

            DropStatementsList = GetDropRuleStatements(sSchema, sRuleName, bRequiresTransaction, ColumnsList, UDDTColumnList, False)

            IsFirstItem = False

            ' Drop statements are joined with line breaks into a single step, using the same
            ' IsFirstItem pattern as UpdateDefault.
            For Each tStep As String In DropStatementsList
                If IsFirstItem Then
                    sSQLBlock.AppendLine()
                Else
                    IsFirstItem = True
                End If

                sSQLBlock.Append(tStep)
            Next

            If Not sSQLBlock.Length = 0 Then
                SQLSteps.Add(sSQLBlock.ToString)
            End If

            'ADD RULE
            SQLSteps.Add(g_oCompareDBs.GetObjectDefinition(sSchema, sRuleName, TSQL.Server.Source))

            'ADD COLUMN RULE BACK
            sSQLBlock.Length = 0
            ' Not reset before the type loop, so column and type sp_bindrule statements share one
            ' block.
            IsFirstItem = False

            For Each ColumnItem In ColumnsList

                If IsFirstItem Then
                    sSQLBlock.AppendLine()
                Else
                    IsFirstItem = True
                End If


                ' The existence guard means a bind whose column no longer exists when the batch
                ' runs is skipped by the IF instead of failing.
                sSQLBlock.AppendLine("IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='" & _
                                                Replace(ColumnItem(0), "'", "''") & "' AND TABLE_NAME='" & _
                                                Replace(ColumnItem(1), "'", "''") & "' AND COLUMN_NAME='" & _
                                                Replace(ColumnItem(2), "'", "''") & "')")

                sSQLBlock.Append("EXEC sp_bindrule" & " @rulename = '[" & _
                                 Replace(sSchema, "'", "''") & "].[" & _
                                 Replace(sRuleName, "'", "''") & "]' , @objname =  '[" & _
                                 Replace(ColumnItem(0), "'", "''") & "].[" & _
                                 Replace(ColumnItem(1), "'", "''") & "].[" & _
                                 Replace(ColumnItem(2), "'", "''") & "]'")
            Next

            'ADD UDDT RULE BACK 
            For Each UDDTColumnItem In UDDTColumnList

                If IsFirstItem Then
                    sSQLBlock.AppendLine()
                Else
                    IsFirstItem = True
                End If

                sSQLBlock.AppendLine("IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.DOMAINS WHERE DOMAIN_SCHEMA='" & _
                                                Replace(UDDTColumnItem(0), "'", "''") & "' and DOMAIN_NAME='" & _
                                                Replace(UDDTColumnItem(1), "'", "''") & "')")

                ' Version-dependent object name, as in UpdateDefault: two-part from version 9,
                ' bare type name before that.
                If g_oTSQL.TargetServerVersion >= 9 Then
                    sSQLBlock.Append("EXEC sp_bindrule" & " @rulename = '[" & _
                                 Replace(sSchema, "'", "''") & "].[" & _
                                 Replace(sRuleName, "'", "''") & "]' , @objname =  '[" & _
                                 Replace(UDDTColumnItem(0), "'", "''") & "].[" & _
                                 Replace(UDDTColumnItem(1), "'", "''") & "]'")
                Else
                    sSQLBlock.Append("EXEC sp_bindrule" & " @rulename = '[" & _
                                 Replace(sSchema, "'", "''") & "].[" & _
                                 Replace(sRuleName, "'", "''") & "]' , @objname =  '[" & _
                                 Replace(UDDTColumnItem(1), "'", "''") & "]'")
                End If
            Next

            If Not sSQLBlock.Length = 0 Then
                SQLSteps.Add(sSQLBlock.ToString)
            End If

            SQLSteps.Add("COMMIT TRANSACTION")

            ' Executed one batch at a time. A failure throws, sets sErr and returns False.
            For Each s As String In SQLSteps
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, s, sErr) Then
                    Throw New Exception(sErr)
                End If
            Next

            ' Removes the transaction bracketing so that only the rule statements are captured.
            SQLSteps.RemoveAt(0)
            SQLSteps.RemoveAt(SQLSteps.Count - 1)

            CaptureSQL("Updating Rule " & SchemaRuleName, String.Empty, False)

            For Each s As String In SQLSteps
                CaptureSQL(String.Empty, s, True)
            Next

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function
#End Region

End Class
