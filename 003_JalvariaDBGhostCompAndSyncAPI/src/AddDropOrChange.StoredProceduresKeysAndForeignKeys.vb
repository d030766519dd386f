' Rebuilds stored procedures, primary and unique keys and foreign keys on the target database from
' their source definitions, and re-creates views and user defined functions, then checks their
' output columns against the source. Each routine drops the existing object, runs the new SQL
' against the target through g_oTSQL, and passes the statements that succeeded to CaptureSQL so
' the generated script matches what was executed. Failures come back through the ByRef sErr text
' together with a status value. Procedure handling shares the class-level dicSP_Permissions cache
' and the AlreadyDroppedSP list across calls and retries, while the UDF and view checks read
' statements that AddUDF and AddView leave in _UDFStatements and _ViewStatements.
Imports System.Data.SqlClient
Imports System.Text
Imports Jalvaria.DBGhost.CompAndSyncAPI.GlobalsAndUtilsModule
Imports Jalvaria.DBGhost.Common

Partial Friend Class AddDropOrChange

	''' <summary>
	''' Result codes seen here: 2 means failure with sErr set, 3 means created or deliberately
	''' skipped, and 4 means an invalid constraint error that the caller can retry with IsRetry2
	''' True. On the encryption path the value returned by AddSPasEncryptedProcess stays as the
	''' result unless the method returns early.
	''' </summary>
	Friend Function AddSPDetail(ByVal SchemaObjectName As String, ByRef sErr As String, ByVal IsRetry2 As Boolean, ByVal PreserveExistingPermissions As Boolean, ByVal SPExists As Boolean) As Short
		Dim sObjectName As String = String.Empty
		Dim sOwnerName As String = String.Empty
		Dim sSQL As String
		Dim sExecErr As String = String.Empty
		Dim oRecSet As SqlDataReader = Nothing
		Dim perm_List As New List(Of String)
		Dim SQLStatements As New List(Of String)
		Dim spProps As New CompAndSync.SPProperties
		Dim sbd As New StringBuilder
		Dim bRunAsTransaction As Boolean = True
		Try

			Dim str_RecreateSchemaStmts As String

			SeperateOwnerNameFromString(SchemaObjectName, sOwnerName, sObjectName)

			spProps = g_oCompareDBs.GetSourceDatabaseStoredProcedureDefinition(sOwnerName, sObjectName)

			'punt if the sp is encrypted
			If g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase And g_oUserSettings.EncryptSPs Then
				If spProps.IsCLR Then Return 3
				If spProps.IsEncrypted Then Return 3 'operation cannot be performed twice.
			End If

			'If the Stored Procedure has permissions specified in the DB then be sure to preserve them when recreating the SP
			g_oTSQL.CommandTimeout = 120

			' Permissions are cached per name in dicSP_Permissions and read from the target only
			' the first time. A retry therefore reuses the grants read before the procedure was
			' dropped, because the dropped procedure no longer has them on the target.
			If PreserveExistingPermissions And Not g_oUserSettings.CheckForPermissions Then
				If dicSP_Permissions.ContainsKey(SchemaObjectName) Then
					perm_List = dicSP_Permissions(SchemaObjectName)
				ElseIf SPExists Then
					perm_List = GetPermissionsForObject(TSQL.Server.Target, sOwnerName, sObjectName, CompareDatabases.DatabaseObjectTypes.db_StoredProcedure)
					dicSP_Permissions.Add(SchemaObjectName, perm_List)
				End If
			End If

			' A case-insensitive match of any linked server name in the procedure text turns off
			' the transaction wrapper and forces IsRetry2 on. Later, an invalid constraint error
			' then keeps the body and carries on instead of exiting.
			If Not g_oUserSettings.EncryptSPs Then
				For Each LinkServer As String In LinkedServers
					If spProps.SQLText.ToString.ToLowerInvariant.Contains(LinkServer.ToLowerInvariant) Then
						bRunAsTransaction = False
						IsRetry2 = True
						Exit For
					End If
				Next
			End If

			' BEGIN TRANSACTION becomes element 0 of SQLStatements, so the RemoveAt(0) after the
			' commit leaves it out of the captured script.
			If bRunAsTransaction Then
				'begin a transaction to perform all of the sql for the current sp
				SQLStatements.Add("BEGIN TRANSACTION")
			End If

			' The guard drops the object only when OBJECT_ID resolves it as a procedure. Single
			' quotes in the name are doubled because the name sits inside a string literal.
			str_RecreateSchemaStmts = "IF ISNULL(OBJECTPROPERTY(OBJECT_ID('[" & sOwnerName & "].[" & sObjectName.Replace("'", "''") & "]'),'IsProcedure'),0)=1" & ControlChars.CrLf &
									  "DROP PROCEDURE [" & sOwnerName & "].[" & sObjectName & "]"
			' For the encryption task the drop is queued so that it runs inside the transaction.
			' Otherwise it runs immediately, outside any transaction, and is captured at once.
			If g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase Then
				SQLStatements.Add(str_RecreateSchemaStmts)
			Else
				If SPExists Then
					If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, str_RecreateSchemaStmts, sErr) Then Throw New Exception(sErr)
					CaptureSQL(String.Empty, str_RecreateSchemaStmts, True)
					If Not AlreadyDroppedSP.Contains(SchemaObjectName) Then AlreadyDroppedSP.Add(SchemaObjectName)
				Else
					' For a procedure that the existence check did not find, the guarded drop is
					' still issued, but at most once per name. AlreadyDroppedSP stops retries from
					' repeating it.
					If Not AlreadyDroppedSP.Contains(SchemaObjectName) Then
						If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, str_RecreateSchemaStmts, sErr) Then Throw New Exception(sErr)
						CaptureSQL(String.Empty, str_RecreateSchemaStmts, True)
						AlreadyDroppedSP.Add(SchemaObjectName)
					End If
				End If
			End If
			Dim bEncryptSP As Boolean
			' CLR text is cut at the last CRLF GO CRLF so the batch separator and anything after
			' it are not sent. No SET options statement is queued for CLR procedures.
			If spProps.IsCLR Then
				sSQL = spProps.SQLText.ToString
				sSQL = sSQL.Substring(0, sSQL.LastIndexOf(ControlChars.CrLf & "GO" & ControlChars.CrLf))
			Else
				' The body is created under the source procedure's own ANSI_NULLS and
				' QUOTED_IDENTIFIER settings, because SQL Server stores both with the procedure
				' when it is created.
				SQLStatements.Add("SET ANSI_NULLS " & IIf(spProps.ExecIsAnsiNullsOn, "ON", "OFF") & " SET QUOTED_IDENTIFIER " & IIf(spProps.ExecIsQuotedIdentOn, "ON", "OFF"))
				sSQL = spProps.SQLText.ToString
			End If

			If spProps.IsCLR Then
				bEncryptSP = False
			Else
				bEncryptSP = g_oUserSettings.EncryptSPs
			End If
			' Code 2 returns at once, and code 4 returns unless this is a retry. Any other value
			' falls through to the schema ownership and commit steps.
			If bEncryptSP Then
				AddSPDetail = CShort(AddSPasEncryptedProcess(sOwnerName, sObjectName, SQLStatements, sErr, sSQL, IsRetry2))
				Select Case AddSPDetail
					Case 2
						Return 2
					Case 4
						If Not IsRetry2 Then Return 4
				End Select
			Else
				' 3 is the default success value; the branches below may replace it with 4 or 2.
				AddSPDetail = 3

				' Queued statements (transaction start, an optional queued drop and the SET
				' options) must run before the body so that it executes under them.
				For Each sql As String In SQLStatements
					If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sql, sErr) Then Throw New Exception(sErr)
				Next
				Dim IsInvalidCnstrntErr As Boolean
				' On an invalid constraint error during a first attempt inside a transaction, the
				' method exits with 4 so the caller can retry. On a retry, or without a
				' transaction, the body is still recorded and the method continues with 4 as its
				' result.
				If Not ExecuteSQLWithMessages(sSQL, sErr, IsRetry2, sOwnerName, sObjectName, IsInvalidCnstrntErr) Then
					If IsInvalidCnstrntErr Then
						AddSPDetail = 4
						If IsRetry2 Or Not bRunAsTransaction Then
							SQLStatements.Add(sSQL)
						Else
							Exit Function
						End If
					Else
						AddSPDetail = 2
						Exit Function
					End If
				Else
					SQLStatements.Add(sSQL)
				End If
			End If

			' After creation the procedure is moved into the intended schema if it ended up
			' elsewhere; types P, PC and RF are matched.
			sSQL = AlterSchemaOwnerForObject(sOwnerName, sObjectName, "'P','PC','RF'")
			If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sExecErr) Then Throw New Exception(sExecErr)
			SQLStatements.Add(sSQL)
			If bRunAsTransaction Then
				sSQL = "COMMIT TRANSACTION"
				If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sExecErr) Then Throw New Exception(sExecErr)
				SQLStatements.RemoveAt(0)
			End If

			'Capture all the SQL
			CaptureSQL("Creating Stored Procedure " & SchemaObjectName, String.Empty, False)
			For Each sql As String In SQLStatements
				CaptureSQL(String.Empty, sql, True)
			Next
			' Permissions are first tried as one batch. If the batch fails, each grant is run on
			' its own and only those that succeed are captured.
			sbd.Length = 0
			For Each sPermStr As String In perm_List
				sbd.AppendLine(sPermStr)
			Next

			If sbd.Length <> 0 Then
				If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sbd.ToString, sExecErr) Then
					CaptureSQL(String.Empty, sbd.ToString, True)
				Else
					For Each sPermStr As String In perm_List
						If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sPermStr, sExecErr) Then
							CaptureSQL(String.Empty, sPermStr, True)
						End If
					Next
				End If
			End If

			' Extended properties are applied unless excluded, and always during the encryption
			' task. Their execution result is ignored, and they are captured regardless.
			If Not g_oUserSettings.ExcludeExtendedProperties Or g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase Then
				sbd.Length = 0
				For Each sPropStr As String In spProps.ExtendedProperties
					sbd.AppendLine(sPropStr)
				Next

				If sbd.Length <> 0 Then
					g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sbd.ToString, sExecErr)
					CaptureSQL(String.Empty, sbd.ToString, True)
				End If
			End If

		Catch ex As Exception
			' Any failure, including one thrown from the statement loops above, is reported as
			' code 2 with the exception message in sErr.
			sErr = ex.Message
			Return 2
		Finally
			g_oTSQL.CommandTimeout = 0
			If Not (oRecSet Is Nothing) Then
				If Not oRecSet.IsClosed Then
					oRecSet.Close()
				End If
			End If
			ResetSetOptions()
		End Try
	End Function

	''' <summary>
	''' Checks whether the procedure already exists on the target, then delegates with permission
	''' preservation always on.
	''' </summary>
	Friend Function AddSP(ByVal SchemaObjectName As String, ByRef sErr As String, ByVal IsRetry2 As Boolean) As Short
		Dim sObjectName As String = String.Empty
		Dim sOwnerName As String = String.Empty
		Try
			Dim SPExists As Boolean
			SeperateOwnerNameFromString(SchemaObjectName, sOwnerName, sObjectName)

			SPExists = ObjectExists(TSQL.Server.Target, sOwnerName, sObjectName, ObjectExistsType.StoredProcedure)

			Return AddSPDetail(SchemaObjectName, sErr, IsRetry2, True, SPExists)

		Catch ex As Exception
			sErr = ex.Message
			Return 2
		End Try
	End Function

	' ReSharper disable InconsistentNaming
	Private Function AlterSchemaOwnerForObject(ByVal Schema As String, ByVal ObjectName As String, ByVal InClause As String) As String
		'2000 and 2005 do not appear to support the alter schema statement.
		If g_oCompareDBs.ServerTargetMajorVersion < 9 Then
			' Servers before major version 9 use sp_changeobjectowner. If the object is not found
			' under the wanted owner, it is looked up under the current user's name and
			' reassigned.
			Return "IF NOT EXISTS(SELECT 1 FROM sysobjects WHERE [id]=OBJECT_ID('[" & Schema & "].[" & ObjectName.Replace("'", "''") & "]') AND [type] IN (" & InClause & ")) BEGIN" & Environment.NewLine &
				   ControlChars.Tab & "DECLARE @fullobjname nvarchar(517) SET @fullobjname = '['+ user_name() +'].[" & ObjectName & "]'" & Environment.NewLine &
				   ControlChars.Tab & "IF EXISTS(SELECT 1 FROM sysobjects WHERE [id]=OBJECT_ID(@fullobjname) AND [type] IN (" & InClause & "))" & Environment.NewLine &
				   ControlChars.Tab & ControlChars.Tab & "EXEC sp_changeobjectowner @objname = @fullobjname, @newowner = '" & Schema & "'" & Environment.NewLine &
				   "END"
		End If
		' From version 9, an object that is not yet under the schema but resolves through an
		' unqualified OBJECT_ID is moved with ALTER SCHEMA TRANSFER. InClause is inserted verbatim
		' as a SQL list of type codes such as 'P','PC','RF'.
		Return "IF NOT EXISTS(SELECT 1 FROM sys.objects WHERE [object_id]=OBJECT_ID('[" & Schema & "].[" & ObjectName.Replace("'", "''") & "]') AND [type] IN (" & InClause & ")) BEGIN" & Environment.NewLine &
			   ControlChars.Tab & "IF EXISTS(SELECT 1 FROM sys.objects WHERE [object_id]=OBJECT_ID('[" & ObjectName.Replace("'", "''") & "]') AND [type] IN (" & InClause & "))" & Environment.NewLine &
			   ControlChars.Tab & ControlChars.Tab & "ALTER SCHEMA [" & Schema & "] TRANSFER [" & ObjectName & "];" & Environment.NewLine &
			   "END"
	End Function

	''' <summary>
	''' sOwnerName carries schema, table and key name together. The key is dropped first, so a
	''' failed drop ends the call with False.
	''' </summary>
	Friend Function AddKey(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
		Dim sKeyName As String = String.Empty
		Dim sOwnerNameOnly As String = String.Empty
		Dim sTableName As String = String.Empty
		Dim sSQL As String
		Dim oRecSet As SqlDataReader = Nothing
		Dim SQLCommands As New List(Of String)

		Try

			'Preserve ANSI NULLS and QUOTED IDENTIFIER options when adding Primary Keys and Unique Constraints

			'Drop key if it exists
			If Not DropKey(sOwnerName, sErr) Then
				AddKey = False
				Exit Function
			End If

			' The first split yields the schema and a remainder, and splitting that remainder
			' yields the table name and the key name.
			SeperateOwnerNameFromString(sOwnerName, sOwnerNameOnly, sTableName)
			' ReSharper disable RedundantAssignment
			SeperateOwnerNameFromString(sTableName, sTableName, sKeyName)
			' ReSharper restore RedundantAssignment

			'---Pull in SET QUOTED_IDENTIFIER AND ANSI_NULLS Options 
			sSQL = "declare @id int set @id=object_id('[" & sOwnerNameOnly & "].[" & sTableName & "]') select objectproperty(@id,'IsAnsiNullsOn'),objectproperty(@id,'IsQuotedIdentOn')"
			' Reads the target table's ANSI_NULLS and QUOTED_IDENTIFIER settings. OBJECTPROPERTY
			' returns NULL when the table is missing, and that is reported as an error.
			If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, oRecSet) Then
				Throw New Exception(sErr)
			End If
			oRecSet.Read()
			If oRecSet(0) Is DBNull.Value Then
				sErr = "[" & sOwnerNameOnly & "].[" & sTableName & "] does not exist."
				Throw New Exception(sErr)
			Else
				SQLCommands.Add("SET ANSI_NULLS " & IIf(oRecSet(0) = 1, "ON", "OFF") & ControlChars.CrLf & "SET QUOTED_IDENTIFIER " & IIf(oRecSet(1) = 1, "ON", "OFF"))
			End If
			oRecSet.Close()

			' The key definition comes from the source, while the SET options above come from the
			' target table.
			Dim idxProps As CompAndSync.IndexProperties = g_oCompareDBs.GetIndexAsStructure(TSQL.Server.Source, sOwnerNameOnly, sTableName, True, True, sKeyName)

			' For an Azure target, the data space name and fill factor are blanked before the
			' definition is generated.
			If g_oTSQL.TargetServerEdition = TSQL.ServerEdition.SQLAzure Then
				'for 6.9 backwards compatibility over sql 2000 datafiles
				idxProps.data_space_name = String.Empty
				idxProps.fill_factor = 0
			End If


			SQLCommands.Add(g_oCompareDBs.GetPKandUQDefinition(idxProps, True))

			' The SET options statement runs first, so the key is created under the table's
			' settings. Any failure throws and AddKey returns False.
			For Each sSQL In SQLCommands
				If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
					Throw New Exception(sErr)
				End If
			Next

			'in case there are extended properties we need to capture, capture them here & make up the sql...
			Dim tmp_idxprops As CompAndSync.IndexProperties = g_oCompareDBs.GetIndexAsStructure(TSQL.Server.Source, sOwnerNameOnly, sTableName, True, True, sKeyName)

			' The source structure is fetched again for its extended properties. Each property
			' that runs successfully on the target is appended to the capture list, and failures
			' are skipped silently.
			If tmp_idxprops.extended_properties.Count <> 0 Then
				For Each sSQLExtProp As String In g_oCompareDBs.GetIndexAsStructure(TSQL.Server.Source, sOwnerNameOnly, sTableName, True, True, sKeyName).extended_properties
					'Create extended properties
					If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQLExtProp, sErr) Then
						SQLCommands.Add(sSQLExtProp)
					End If
				Next
			End If

			'Capture all the SQL
			CaptureSQL("Creating Key " & sOwnerName, String.Empty, False)
			For Each sSQL In SQLCommands
				CaptureSQL(String.Empty, sSQL, True)
			Next

			AddKey = True

		Catch ex As Exception
			sErr = ex.Message
			AddKey = False
		Finally
			If Not oRecSet Is Nothing AndAlso Not oRecSet.IsClosed() Then oRecSet.Close()
			ResetSetOptions()
		End Try

	End Function

	''' <summary>
	''' The name holds table schema, foreign key schema and foreign key name, split in two steps
	''' like AddKey. Returns True only when the key, or its untrusted fallback, was created.
	''' </summary>
	Public Function AddFK(ByVal SchemaTableNameFKName As String, ByRef sErr As String) As Boolean
		Try

			Dim fk_schema As String = String.Empty
			Dim fk_name As String = String.Empty
			Dim table_schema As String = String.Empty
			Dim return_bool As Boolean = True
			Dim bIsDeltaStatement As Boolean = True

			Dim sSQL As String

			'Drop constraint if it exists
			If Not DropFK(SchemaTableNameFKName, sErr) Then
				Return False
			End If

			SeperateOwnerNameFromString(SchemaTableNameFKName, table_schema, fk_schema)
			SeperateOwnerNameFromString(fk_schema, fk_schema, fk_name)

			Dim fk_Properties As CompAndSync.FKProperties = g_oCompareDBs.GetFKStructure(table_schema, fk_schema, fk_name, TSQL.Server.Source)

			sSQL = g_oCompareDBs.GetFKDefinition(fk_Properties)
			' If creation fails while building the delta target copy with rechecking on, a source
			' key that was trusted is retried as not trusted. On success its name goes into
			' g_ForeignKeysInDeltaDBCpyNonTrusted, sErr is cleared and True is returned, but that
			' retried statement is not passed to CaptureSQL.
			If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
				CaptureSQL("Creating Foreign Key " & SchemaTableNameFKName, sSQL, True)
			Else
				'Need to make a list of the constraints that are in the delta db copy that are not trusted for later on...
				return_bool = False
				bIsDeltaStatement = False
				If Not fk_Properties.is_not_trusted And g_bRecheckForMissingFKs And g_oUserSettings.CreatingTargetCopyForDelta Then
					'work with an error
					Dim error_mssg As String = String.Empty
					fk_Properties.is_not_trusted = True
					sSQL = g_oCompareDBs.GetFKDefinition(fk_Properties)
					If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, error_mssg) Then
						bIsDeltaStatement = True
						sErr = String.Empty
						return_bool = True
						g_ForeignKeysInDeltaDBCpyNonTrusted.Add("[" & fk_Properties.fk_schema & "].[" & fk_Properties.fk_name & "]")
					End If
				End If
			End If

			' Extended properties are added only when the key exists on the target; individual
			' property failures are ignored.
			If bIsDeltaStatement Then
				For Each sPropStr As String In fk_Properties.extended_properties
					If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sPropStr, sErr) Then
						CaptureSQL(String.Empty, sPropStr, True)
					End If
				Next
			End If
			Return return_bool

		Catch ex As Exception
			sErr = ex.Message
			Return False
		Finally
			ResetSetOptions()
		End Try
	End Function

	''' <summary>
	''' Delegates to AddAggregateFunction with its third argument set to True.
	''' </summary>
	Friend Function UpdateAggregatedFunction(ByVal sOwnerName As String, ByRef sErr As String) As CompAndSync.ProcessStatus
		Return AddAggregateFunction(sOwnerName, sErr, True)
	End Function

	''' <summary>
	''' Re-creates the function through AddUDF, then compares the target's output columns with the
	''' source. A mismatch gives Attention on a retry and Failed otherwise. The encryption task and
	''' the delta copy build return right after the add.
	''' </summary>
	Public Function UpdateUDF(ByVal sOwnerName As String, ByRef sErr As String, ByVal IsRetry2 As Boolean) As CompAndSync.ProcessStatus
		Dim sColSrc As String
		Dim strErrMessage As String = "Column output differs from the source user defined function."
		Dim ordinalPosnProblem As Integer
		Dim sObjectName As String
		Dim ps As CompAndSync.ProcessStatus = CompAndSync.ProcessStatus.Succeeded
		Dim sOwnerNameOnly As String = String.Empty
		Dim udf_Source, udf_Target As CompAndSync.SPProperties
		Dim sObjectOnly As String = String.Empty

		Try
			Dim bGenerateEncryptedViews As Boolean = (g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase)

			Dim bAdded As Boolean = AddUDF(sOwnerName, sErr, True, False, bGenerateEncryptedViews)
			If Not bAdded Then Return CompAndSync.ProcessStatus.Failed
			If g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase Then Return ps
			If mvarCreatingTargetCopyForDelta Then Return ps

			'This is the same code used in AddUDF.
			' I factored it out here to avoid unneeding db hits.

			SeperateOwnerNameFromString(sOwnerName, sOwnerNameOnly, sObjectOnly)

			' Source function keys are lowercased unless the comparison is case-sensitive,
			' matching how the lookup names are formed.
			sObjectName = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, sOwnerName, sOwnerName.ToLowerInvariant)
			udf_Target = g_oCompareDBs.GetUDFStructure(TSQL.Server.Target, sOwnerNameOnly, sObjectOnly)

			If g_dicFunctionsSource.ContainsKey(sObjectName) Then
				udf_Source = g_dicFunctionsSource(sObjectName)
			Else
				udf_Source = g_oCompareDBs.GetUDFStructure(TSQL.Server.Source, sOwnerNameOnly, sObjectOnly)
			End If

			'This code is a hard fail if the columns don't match...
			If udf_Source.Columns.Count <> udf_Target.Columns.Count Then
				If IsRetry2 Then
					ps = CompAndSync.ProcessStatus.Attention
				Else
					ps = CompAndSync.ProcessStatus.Failed
				End If
			Else

				'perform a case insensitive search for the column name in question
				ordinalPosnProblem = 0
				' Target columns are walked in order with a zero-based counter. With
				' CheckOrdinalPosition on, the third target column (counter 2) must map to 2 in
				' the source dictionary.
				For Each strColname As String In udf_Target.Columns.Keys
					sColSrc = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, strColname, strColname.ToLowerInvariant)
					If udf_Source.Columns.ContainsKey(sColSrc) Then
						If g_oUserSettings.CheckOrdinalPosition Then
							If udf_Source.Columns.Item(sColSrc) <> ordinalPosnProblem Then
								If IsRetry2 Then
									ps = CompAndSync.ProcessStatus.Attention
								Else
									ps = CompAndSync.ProcessStatus.Failed
								End If
							End If
						End If
					Else
						If IsRetry2 Then
							ps = CompAndSync.ProcessStatus.Attention
						Else
							ps = CompAndSync.ProcessStatus.Failed
						End If
					End If

					ordinalPosnProblem = ordinalPosnProblem + 1

				Next

			End If

			' On mismatch sErr receives the column message. For Failed, AddUDF is called again
			' with different flags, and its outcome does not change the status.
			If ps <> CompAndSync.ProcessStatus.Succeeded Then
				sErr = strErrMessage
				If ps = CompAndSync.ProcessStatus.Failed Then AddUDF(sOwnerName, sErr, True, True, _UDFStatements.Count = 0)
			End If

			' Captured statements come from _UDFStatements, which is cleared afterwards, and then
			' objects depending on the function are refreshed.
			If ps <> CompAndSync.ProcessStatus.Failed Then
				If (_UDFStatements.Count <> 0) Then
					'Capture all the SQL

					CaptureSQL("Creating User Defined Function " & sOwnerName, String.Empty, False)
					For Each str_stmt As String In _UDFStatements
						CaptureSQL(String.Empty, str_stmt, True)
					Next

					_UDFStatements.Clear()
				End If
				RefreshUDForViewDependentsRecursively(sOwnerName)
			End If

			UpdateUDF = ps

		Catch ex As Exception
			sErr = ex.Message
			Return CompAndSync.ProcessStatus.Failed
		Finally
			ResetSetOptions()
		End Try
	End Function

	''' <summary>
	''' Re-creates the view through AddView and then checks that the target's columns and referenced
	''' objects match the source. The encryption task returns right after the add.
	''' </summary>
	Friend Function UpdateView(ByVal sOwnerName As String, ByRef sErr As String, ByVal IsRetry2 As Boolean) As CompAndSync.ProcessStatus
		Dim strErrMessage As String = "Column output differs from the source view."
		Dim sSQL As String
		Dim sColumns As New Dictionary(Of String, Integer)
		Dim ordinalPosnProblem As Integer
		Dim sObjectName As String
		Dim ps As CompAndSync.ProcessStatus = CompAndSync.ProcessStatus.Succeeded
		Dim sOwnerNameOnly As String = String.Empty
		Dim sTargetColmns, colmns As List(Of String)
		Dim sViewOnly As String = String.Empty

		Try
			Dim bAdded As Boolean

			Dim bGenerateEncryptedViews As Boolean = (g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase)
			'This function now assumes that sOwnerName is in the source database
			bAdded = AddView(sOwnerName, sErr, True, False, False, bGenerateEncryptedViews)
			If Not bAdded Then Return CompAndSync.ProcessStatus.Failed
			If g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase Then
				Return ps
			End If

			SeperateOwnerNameFromString(sOwnerName, sOwnerNameOnly, sViewOnly)

			sObjectName = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, sOwnerName, sOwnerName.ToLowerInvariant)
			' Source columns come from g_dicViewsSource or are queried, numbered from 1. For
			' example, source columns A,B give {a:1, b:2} when case-insensitive.
			If g_dicViewsSource.ContainsKey(sObjectName) Then
				sColumns = g_dicViewsSource(sObjectName).Columns
			Else
				colmns = GetColumns(TSQL.Server.Source, sOwnerNameOnly, sViewOnly, sErr)
				ordinalPosnProblem = 0
				For Each strColname_source As String In colmns
					ordinalPosnProblem += 1
					sColumns.Add(IIf(g_oCompareDBs.ComparisonIsCaseSensitive, strColname_source, strColname_source.ToLowerInvariant), ordinalPosnProblem)
				Next
			End If

			sTargetColmns = GetColumns(TSQL.Server.Target, sOwnerNameOnly, sViewOnly, sErr)

			If sTargetColmns.Count <> sColumns.Count Then
				If IsRetry2 Then
					ps = CompAndSync.ProcessStatus.Attention
				Else
					ps = CompAndSync.ProcessStatus.Failed
				End If
			Else
				'perform a case insensitive search for the column name in question
				ordinalPosnProblem = 0
				' Target positions also count from 1. If the target returns B,A, then b sits at
				' position 1 against 2 in the source, which is a mismatch when ordinal checking is
				' on.
				For Each strColname_target As String In sTargetColmns
					ordinalPosnProblem += 1
					sObjectName = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, strColname_target, strColname_target.ToLowerInvariant)
					If sColumns.ContainsKey(sObjectName) Then
						If g_oUserSettings.CheckOrdinalPosition Then
							If sColumns(sObjectName) <> ordinalPosnProblem Then
								If IsRetry2 Then
									ps = CompAndSync.ProcessStatus.Attention
								Else
									ps = CompAndSync.ProcessStatus.Failed
								End If
							End If
						End If
					Else
						If IsRetry2 Then
							ps = CompAndSync.ProcessStatus.Attention
						Else
							ps = CompAndSync.ProcessStatus.Failed
						End If
					End If

				Next
			End If

			If ps = CompAndSync.ProcessStatus.Succeeded Then
				Dim stmnts As New List(Of CreateObjectScripts.SchemaObjectNameType)
				Dim bDefaultsMatch As Boolean = True

				sObjectName = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, sOwnerName, sOwnerName.ToLowerInvariant)

				' Reads g_dicViewsSource directly, so a missing entry throws and the catch block
				' returns Failed.
				Dim src As CompAndSync.ViewProperties = g_dicViewsSource(sObjectName)
				Dim SchObj As New CreateObjectScripts.SchemaObjectNameType With {.Schema = sOwnerNameOnly, .ObjectName = sViewOnly}

				' Target view definitions are fetched with an empty statement list and indexed by
				' the same normalised name.
				Dim trgt As CompAndSync.ViewProperties = g_oCompareDBs.GetViewDefinitions(TSQL.Server.Target, stmnts, False)(sObjectName)
				If bDefaultsMatch Then bDefaultsMatch = trgt.ObjectsThatTheViewReference.Count = src.ObjectsThatTheViewReference.Count
				' Referenced objects are compared pairwise in list order; the first difference
				' stops the loop.
				If bDefaultsMatch Then
					Dim iRef As Integer = 0
					For Each strobj As String In trgt.ObjectsThatTheViewReference
						sSQL = src.ObjectsThatTheViewReference(iRef)
						bDefaultsMatch = IIf(g_oCompareDBs.ComparisonIsCaseSensitive, strobj.Equals(sSQL), strobj.Equals(sSQL, StringComparison.InvariantCultureIgnoreCase))
						If Not bDefaultsMatch Then Exit For
						iRef += 1
					Next
				End If
				If Not bDefaultsMatch Then
					strErrMessage = "Object references are different."
					If IsRetry2 Then
						ps = CompAndSync.ProcessStatus.Attention
					Else
						ps = CompAndSync.ProcessStatus.Failed
					End If
				End If
			End If

			' With the override setting, the view is re-added with other flags and the status is
			' forced to Succeeded. Otherwise sErr gets the message, and for Failed AddView is
			' called again.
			If ps <> CompAndSync.ProcessStatus.Succeeded Then
				If g_oUserSettings.OverRideCheckViewsForDifferences Then
					AddView(sOwnerName, sErr, True, True, False, True)
					ps = CompAndSync.ProcessStatus.Succeeded
				Else
					sErr = strErrMessage
					If ps = CompAndSync.ProcessStatus.Failed Then AddView(sOwnerName, sErr, True, False, True, False)
				End If
			End If

			' The statements in _ViewStatements are captured and dependents refreshed unless the
			' view check failed.
			If ps <> CompAndSync.ProcessStatus.Failed Then
				If (_ViewStatements.Count <> 0) Then
					'Capture all the SQL
					CaptureSQL("Creating View " & sOwnerName, String.Empty, False)
					For Each str_stmt As String In _ViewStatements
						CaptureSQL(String.Empty, str_stmt, True)
					Next
				End If
				RefreshUDForViewDependentsRecursively(sOwnerName)
			End If

			Return ps

		Catch ex As Exception
			sErr = ex.Message
			Return CompAndSync.ProcessStatus.Failed
		Finally
			ResetSetOptions()
		End Try
	End Function
End Class
