' Finds constraints whose definitions match between the source and target databases but whose
' names differ. Each such pair is added to a caller-supplied collection as a string of the form
' <TargetName>[schema].[target name]<SourceName>[source name]. Default constraints are paired by
' schema, table and column, and check constraints by table plus definition text. Both routines
' read the source first and then the target through mvarTSQL, choosing catalog queries by each
' server's major version. Check constraint matches also fill mvarSourceConstraintsTheSameDic and
' mvarTargetConstraintsTheSameDic, and consult the target through CheckExists. The remaining
' functions normalise definition text by stripping redundant parentheses and operator spacing so
' two formulas can be compared.
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.DBEntities

Partial Friend Class CompareDatabases

	''' <summary>
	''' Collects non-system-named DEFAULT constraints on user tables from both servers into
	''' dictionaries keyed by [schema].[table].[column], lowercased when mvarDBIsCaseSensitive is
	''' False. It keeps only target keys also present in the source, and flags a rename when the
	''' names differ but the definitions compare equal after RemoveSpuriosCharactersFromString. It
	''' returns early, adding nothing, when either server has no such defaults.
	''' </summary>
	Private Sub DriDefaultsToRename(ByRef KeysNeedRenaming As Collection)
		Dim oRS As SqlDataReader = Nothing
		Dim sSQL As String
		Dim sError As String = String.Empty
		Dim DictSource As New Dictionary(Of String, CompAndSync.DRIConstraintProperties)
		Dim DictTarget As New Dictionary(Of String, CompAndSync.DRIConstraintProperties)
		Dim DRICNDef As CompAndSync.DRIConstraintProperties
		Dim DRICNDef2 As CompAndSync.DRIConstraintProperties
		Dim sKey As String
		Dim ConstraintPair As KeyValuePair(Of String, CompAndSync.DRIConstraintProperties)
		Try
			' Query choice follows the source server's version: 2016 and later also skip temporal
			' history tables (temporal_type 1), 2012 and later skip FileTables, and all
			' sys-catalog forms skip replication's MSrepl_tran_version_default_ constraints.
			If mvarServerSourceMajorVersion >= SQL2016_VN Then
				sSQL = "select sch.name,so.name,c.[name],d.[name],d.definition " & _
					   "from sys.default_constraints d " & _
					   "join sys.objects so on so.[object_id]=d.[parent_object_id] and so.type='U' " & _
					   "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
					   "join sys.columns c on c.[object_id]=so.[object_id] and c.column_id=d.parent_column_id " & _
					   "left join sys.tables st on st.object_id = d.parent_object_id " & _
					   "where d.is_system_named=0 " & _
					   "and d.is_ms_shipped=0 " & _
					   "and d.name not like 'MSrepl_tran_version_default_%' " & _
					   "and isnull(st.is_filetable,0) = 0 " & _
					   "and isnull(st.temporal_type,0) <> 1"
			ElseIf mvarServerSourceMajorVersion >= SQL2012_VN Then
				sSQL = "select sch.name,so.name,c.[name],d.[name],d.definition " & _
					   "from sys.default_constraints d " & _
					   "join sys.objects so on so.[object_id]=d.[parent_object_id] and so.type='U' " & _
					   "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
					   "join sys.columns c on c.[object_id]=so.[object_id] and c.column_id=d.parent_column_id " & _
					   "left join sys.tables st on st.object_id = d.parent_object_id " & _
					   "where d.is_system_named=0 " & _
					   "and d.is_ms_shipped=0 " & _
					   "and d.name not like 'MSrepl_tran_version_default_%' " & _
					   "and isnull(st.is_filetable,0) = 0"
			Else
				If mvarServerSourceMajorVersion >= SQL2005_VN Then
					sSQL = "select sch.name,so.name,c.[name],d.[name],d.definition " & _
						   "from sys.default_constraints d " & _
						   "join sys.objects so on so.[object_id]=d.[parent_object_id] and so.type='U' " & _
						   "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
						   "join sys.columns c on c.[object_id]=so.[object_id] and c.column_id=d.parent_column_id " & _
						   "where d.is_system_named=0 " & _
						   "and d.is_ms_shipped=0 " & _
						   "and d.name not like 'MSrepl_tran_version_default_%'"
				Else
					' Servers older than SQL2005_VN keep definition text in syscomments, possibly
					' split over several rows. Ordering by constid then colid lets the read loop
					' join the fragments in sequence, and only this query returns the extra colid
					' column.
					sSQL = "select user_name(objectproperty(sc.constid,'OwnerID')),object_name(sc.id),sco.name,object_name(constid),text,scm.colid" & " " & _
						   "from sysconstraints sc" & " " & _
						   "join syscomments scm on scm.id=sc.constid" & " " & _
						   "join syscolumns sco on sco.id=sc.id and sc.colid=sco.colid" & " " & _
						   "where objectproperty(sc.constid,'IsDefaultCnst')=1 order by sc.constid,scm.colid"
				End If
			End If

			' A failed query raises its reported error message; on success the open reader comes
			' back through oRS.
			If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sError, oRS) Then Throw New Exception(sError)

			If Not oRS.HasRows Then
				oRS.Close()
				Exit Sub
			End If
			' Each row's names overwrite the shared DRICNDef. When a key repeats (a further text
			' fragment in the legacy query), the stored entry is fetched, extended and written
			' back so the dictionary holds the joined text.
			While oRS.Read
				DRICNDef.Schema = CType(oRS(0), String)
				DRICNDef.TableName = CType(oRS(1), String)
				DRICNDef.ColumnName = CType(oRS(2), String)
				DRICNDef.ConstraintName = CType(oRS(3), String)
				sKey = "[" & DRICNDef.Schema & "].[" & DRICNDef.TableName & "].[" & DRICNDef.ColumnName & "]"

				If Not mvarDBIsCaseSensitive Then sKey = sKey.ToLowerInvariant

				If DictSource.ContainsKey(sKey) Then
					DRICNDef = DictSource(sKey)
					' A fragment with a higher colid than the last one stored goes at the end and
					' becomes the new high mark; a lower or equal one is put in front.
					If oRS.Item("colid") > DRICNDef.colid Then
						' need to append if the column is not the first one
						DRICNDef.SQLText = DRICNDef.SQLText & oRS(4)
						DRICNDef.colid = CType(oRS.Item("colid"), Integer)
					Else
						' need to prefix if the column is the first one to handle this situation:
						'	In destination:
						'	SaveInstanceId AS (case [BizCaptureCode] when COALESCE(@PackageSaveInstanceId, 0)) = (0) then ([PackageSaveInstanceId]) else [SaveInstanceId]
						' With simple Append will be:
						'	 SaveInstanceId DEFAULT collate SQL_Latin1_General_CP1_CI_AS
						' (CASE [BizCaptureCode] WHEN Coalesce (@PackageSaveInstanceId ,0 )=0 THEN ([PackageSaveInstanceId]) ELSE [SaveInstanceId])
						DRICNDef.SQLText = oRS(4) & DRICNDef.SQLText
					End If
					DictSource(sKey) = DRICNDef
				Else
					' colid is read only for legacy servers because only that query returns the
					' column; it seeds the fragment ordering above.
					If mvarServerSourceMajorVersion < SQL2005_VN Then
						DRICNDef.colid = CType(oRS.Item("colid"), Integer)
					End If
					DRICNDef.SQLText = oRS(4)
					DictSource.Add(sKey, DRICNDef)
				End If
			End While
			oRS.Close()

			' Same version selection as for the source, driven here by the target server's
			' version.
			If mvarServerTargetMajorVersion >= SQL2016_VN Then
				sSQL = "select sch.name,so.name,c.[name],d.[name],d.definition " & _
					   "from sys.default_constraints d " & _
					   "join sys.objects so on so.[object_id]=d.[parent_object_id] and so.type='U' " & _
					   "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
					   "join sys.columns c on c.[object_id]=so.[object_id] and c.column_id=d.parent_column_id " & _
					   "left join sys.tables st on st.object_id = d.parent_object_id " & _
					   "where d.is_system_named=0 " & _
					   "and d.is_ms_shipped=0 " & _
					   "and d.name not like 'MSrepl_tran_version_default_%' " & _
					   "and isnull(st.is_filetable,0) = 0 " & _
					   "and isnull(st.temporal_type,0) <> 1"
			ElseIf mvarServerTargetMajorVersion >= SQL2012_VN Then
				sSQL = "select sch.name,so.name,c.[name],d.[name],d.definition " & _
					   "from sys.default_constraints d " & _
					   "join sys.objects so on so.[object_id]=d.[parent_object_id] and so.type='U' " & _
					   "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
					   "join sys.columns c on c.[object_id]=so.[object_id] and c.column_id=d.parent_column_id " & _
					   "left join sys.tables st on st.object_id = d.parent_object_id " & _
					   "where d.is_system_named=0 " & _
					   "and d.is_ms_shipped=0 " & _
					   "and d.name not like 'MSrepl_tran_version_default_%' " & _
					   "and isnull(st.is_filetable,0) = 0"
			Else

				If mvarServerTargetMajorVersion >= SQL2005_VN Then
					sSQL = "select sch.name,so.name,c.[name],d.[name],d.definition " & _
						   "from sys.default_constraints d " & _
						   "join sys.objects so on so.[object_id]=d.[parent_object_id] and so.type='U' " & _
						   "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
						   "join sys.columns c on c.[object_id]=so.[object_id] and c.column_id=d.parent_column_id " & _
						   "where d.is_system_named=0 " & _
						   "and d.is_ms_shipped=0 " & _
						   "and d.name not like 'MSrepl_tran_version_default_%'"
				Else
					sSQL = "select user_name(objectproperty(sc.constid,'OwnerID')),object_name(sc.id),sco.name,object_name(constid),text,scm.colid" & " " & _
						   "from sysconstraints sc" & " " & _
						   "join syscomments scm on scm.id=sc.constid" & " " & _
						   "join syscolumns sco on sco.id=sc.id and sc.colid=sco.colid" & " " & _
						   "where objectproperty(sc.constid,'IsDefaultCnst')=1 order by sc.constid,scm.colid"
				End If
			End If

			If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sError, oRS) Then Throw New Exception(sError)
			If Not oRS.HasRows Then
				oRS.Close()
				Exit Sub
			End If
			' Target defaults on columns with no source default are ignored, so only columns
			' present in both databases can yield a rename; repeated keys append text fragments in
			' arrival order.
			While oRS.Read
				DRICNDef2.Schema = CType(oRS(0), String)
				DRICNDef2.TableName = CType(oRS(1), String)
				DRICNDef2.ColumnName = CType(oRS(2), String)
				DRICNDef2.ConstraintName = CType(oRS(3), String)
				sKey = "[" & DRICNDef2.Schema & "].[" & DRICNDef2.TableName & "].[" & DRICNDef2.ColumnName & "]"

				If Not mvarDBIsCaseSensitive Then sKey = sKey.ToLowerInvariant


				If DictSource.ContainsKey(sKey) Then
					If DictTarget.ContainsKey(sKey) Then
						DRICNDef2 = DictTarget(sKey)
						' need to append if the column is not the first one
						DRICNDef2.SQLText = DRICNDef2.SQLText & oRS(4)
						DictTarget(sKey) = DRICNDef2
					Else
						' first row for this key so there are not previous values
						DRICNDef2.SQLText = CType(oRS(4), String)
						DictTarget.Add(sKey, DRICNDef2)
					End If
				End If


			End While

			' Every DictTarget key was checked against DictSource while loading, so the source
			' lookup here always finds an entry. Setting StopProcessing in the user settings ends
			' the scan, leaving whatever renames were already added.
			For Each ConstraintPair In DictTarget
				If g_oUserSettings.StopProcessing Then Exit Sub

				DRICNDef2 = ConstraintPair.Value
				DRICNDef = DictSource.Item(ConstraintPair.Key)

				sKey = "[" & DRICNDef2.Schema & "].[" & DRICNDef2.TableName & "].[" & DRICNDef2.ColumnName & "]"
				' Name comparison honours the database's case sensitivity: with it off, names
				' differing only in case are not treated as a rename. Example: target DF_Qty and
				' source df_qty produce nothing on a case-insensitive database.
				If mvarDBIsCaseSensitive Then
					If DRICNDef2.ConstraintName <> DRICNDef.ConstraintName Then
						' Keys have different names. Check if formula is the same.
						'--------------------------------------------------------------
						If StrComp(RemoveSpuriosCharactersFromString(DRICNDef2.SQLText), RemoveSpuriosCharactersFromString(DRICNDef.SQLText)) = 0 Then
							KeysNeedRenaming.Add(Item:=String.Concat("<TargetName>[", DRICNDef2.Schema, "].[", DRICNDef2.ConstraintName, "]<SourceName>[", DRICNDef.ConstraintName, "]"))
						End If
					End If
				Else
					If LCase(DRICNDef2.ConstraintName) <> LCase(DRICNDef.ConstraintName) Then
						' Keys have different names. Check if formula is the same.
						'--------------------------------------------------------------
						If StrComp(RemoveSpuriosCharactersFromString(DRICNDef2.SQLText), RemoveSpuriosCharactersFromString(DRICNDef.SQLText)) = 0 Then
							KeysNeedRenaming.Add(Item:=String.Concat("<TargetName>[", DRICNDef2.Schema, "].[", DRICNDef2.ConstraintName, "]<SourceName>[", DRICNDef.ConstraintName, "]"))
						End If
					End If
				End If
			Next

		Finally
			' Closes the reader on any exit path, including an exception thrown mid-read.
			If Not oRS Is Nothing Then If Not oRS.IsClosed Then oRS.Close()
		End Try
	End Sub

	''' <summary>
	''' Pairs CHECK constraints by table plus definition rather than by name. A target constraint
	''' whose [schema].[table] = definition text matches exactly one source constraint is reported
	''' as a rename when that source constraint has a different name that is absent from the target
	''' table, unless either side is system-named. Matched pairs are also recorded in both
	''' directions in mvarSourceConstraintsTheSameDic and mvarTargetConstraintsTheSameDic.
	''' </summary>
	Private Sub CheckConstraintsToRename(ByRef KeysNeedRenaming As Collection)
		Dim objRS As SqlDataReader = Nothing
		Dim sSQL As String = String.Empty
		Dim sError As String = String.Empty
		Dim constraintKey As String = String.Empty
		Dim CkDef As New CompAndSync.DRIConstraintProperties
		Dim sTmpConstraintString As String
		Dim sTmpConstraintName As String
		Dim bTmpIsSystemName As Boolean
		Dim ActionThisConstraint As Boolean
		Dim sSchemaName As String
		Dim sRelativeTableName As String
		Dim sKey As String
		Dim sValue As String
		Dim csSource_Column_Text As New Dictionary(Of String, String)
		Dim csSource_Column_IsSystemNamed As New Dictionary(Of String, Boolean)
		Dim dictTemp As New Dictionary(Of String, CompAndSync.DRIConstraintProperties)
		Try
			' 2016 and later skip temporal history tables, and 2012 and later skip FileTables;
			' every form skips shipped objects and replication's repl_identity_range_tran_
			' constraints. The legacy query reads fragmented syscomments text ordered by object
			' and colid, with no is_system_named column.
			If mvarServerSourceMajorVersion >= SQL2016_VN Then
				sSQL = "select schema_name(cn.schema_id),object_name(cn.parent_object_id),cn.[name],cn.definition,cn.is_system_named " & _
						"from sys.check_constraints cn " & _
						"left join sys.tables st on st.object_id = cn.parent_object_id " & _
						"where cn.is_ms_shipped = 0 " & _
						"and cn.name not like 'repl_identity_range_tran_%' " & _
						"and isnull(st.is_filetable,0) = 0 " & _
						"and isnull(st.temporal_type,0) <> 1"
			ElseIf mvarServerSourceMajorVersion >= SQL2012_VN Then
				sSQL = "select schema_name(cn.schema_id),object_name(cn.parent_object_id),cn.[name],cn.definition,cn.is_system_named " & _
						"from sys.check_constraints cn " & _
						"left join sys.tables st on st.object_id = cn.parent_object_id " & _
						"where cn.is_ms_shipped = 0 " & _
						"and cn.name not like 'repl_identity_range_tran_%' " & _
						"and isnull(st.is_filetable,0) = 0"
			Else

				If mvarServerSourceMajorVersion >= SQL2005_VN Then
					sSQL = "select schema_name(schema_id),object_name(parent_object_id),[name],definition,is_system_named" & " " & _
						   "from sys.check_constraints" & " " & _
						   "where is_ms_shipped = 0" & " " & _
						   "and name not like 'repl_identity_range_tran_%'"
				Else
					sSQL = "select user_name(so.uid),object_name(parent_obj),name,sc.text,sc.colid" & " " & _
						   "from sysobjects so join syscomments sc on sc.id=so.id where xtype='C' order by so.id,sc.colid"
				End If
			End If

			constraintKey = String.Empty
			sTmpConstraintString = String.Empty
			bTmpIsSystemName = False
			If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sError, objRS) Then Throw New Exception(sError)
			If Not objRS.HasRows Then
				objRS.Close()
				Exit Sub
			Else
				' Save reader values
				While objRS.Read
					' Rows are grouped by [schema].[table].[constraint]. A repeated key means a
					' further text fragment, which is joined into the stored entry by colid the
					' same way as for defaults.
					CkDef.Schema = CType(objRS(0), String)
					CkDef.TableName = CType(objRS(1), String)
					CkDef.ConstraintName = CType(objRS(2), String)

					constraintKey = "[" & CkDef.Schema & "].[" & CkDef.TableName & "].[" & CkDef.ConstraintName & "]"
					If Not mvarDBIsCaseSensitive Then constraintKey = constraintKey.ToLowerInvariant
					If dictTemp.ContainsKey(constraintKey) Then
						CkDef = dictTemp.Item(constraintKey)
						If objRS.Item("colid") > CkDef.colid Then
							' need to append if the column is not the first one
							CkDef.SQLText = CkDef.SQLText & objRS(3)
							CkDef.colid = CType(objRS.Item("colid"), Integer)
						Else
							' need to prefix if the column is the first one
							CkDef.SQLText = objRS(3) & CkDef.SQLText
						End If
						dictTemp.Item(constraintKey) = CkDef
					Else
						CkDef.SQLText = CType(objRS(3), String)
						' is_system_named exists only in the 2005+ queries and colid only in the
						' legacy one, so each is read just for the matching version.
						If mvarServerSourceMajorVersion >= SQL2005_VN Then
							CkDef.is_system_named = CType(objRS.Item("is_system_named"), Boolean)
						Else
							CkDef.colid = CType(objRS.Item("colid"), Integer)
						End If
						dictTemp.Add(constraintKey, CkDef)
					End If

				End While
				objRS.Close()
			End If

			' Builds a lookup from "[schema].[table] = definition" to the source constraint name.
			' A second constraint with identical text on the same table removes the entry, because
			' the text no longer points at one name; a third would add it back, so a key is
			' present only after an odd count.
			For Each CkDef In dictTemp.Values
				sTmpConstraintString = "[" & CkDef.Schema & "].[" & CkDef.TableName & "] = " & CkDef.SQLText
				If csSource_Column_Text.ContainsKey(sTmpConstraintString) Then
					csSource_Column_Text.Remove(sTmpConstraintString)
					' The system-named flag is tracked only for servers newer than SQL2000_VN,
					' whose queries supply it.
					If mvarServerSourceMajorVersion > SQL2000_VN Then
						csSource_Column_IsSystemNamed.Remove(sTmpConstraintString)
					End If
				Else
					csSource_Column_Text.Add(sTmpConstraintString, CkDef.ConstraintName)
					If mvarServerSourceMajorVersion > SQL2000_VN Then
						csSource_Column_IsSystemNamed.Add(sTmpConstraintString, CkDef.is_system_named)
					End If
				End If
			Next
			' dictTemp is emptied so it can collect the target's constraints with the same
			' grouping.
			dictTemp.Clear()
			If mvarServerTargetMajorVersion >= SQL2016_VN Then
				sSQL = "select schema_name(cn.schema_id),object_name(cn.parent_object_id),cn.[name],cn.definition,cn.is_system_named " & _
						"from sys.check_constraints cn " & _
						"left join sys.tables st on st.object_id = cn.parent_object_id " & _
						"where cn.is_ms_shipped = 0 " & _
						"and cn.name not like 'repl_identity_range_tran_%' " & _
						"and isnull(st.is_filetable,0) = 0 " & _
						"and isnull(st.temporal_type,0) <> 1"
			ElseIf mvarServerTargetMajorVersion >= SQL2012_VN Then
				sSQL = "select schema_name(cn.schema_id),object_name(cn.parent_object_id),cn.[name],cn.definition,cn.is_system_named " & _
						"from sys.check_constraints cn " & _
						"left join sys.tables st on st.object_id = cn.parent_object_id " & _
						"where cn.is_ms_shipped = 0 " & _
						"and cn.name not like 'repl_identity_range_tran_%' " & _
						"and isnull(st.is_filetable,0) = 0"
			Else

				If mvarServerTargetMajorVersion >= SQL2005_VN Then
					sSQL = "select schema_name(schema_id),object_name(parent_object_id),[name],definition,is_system_named" & " " & _
						   "from sys.check_constraints" & " " & _
						   "where is_ms_shipped = 0" & " " & _
						   "and name not like 'repl_identity_range_tran_%'"
				Else
					sSQL = "select user_name(so.uid),object_name(parent_obj),name,sc.text,sc.colid" & " " & _
						   "from sysobjects so join syscomments sc on sc.id=so.id where xtype='C' order by so.id,sc.colid"
				End If
			End If


			constraintKey = String.Empty
			sTmpConstraintString = String.Empty
			bTmpIsSystemName = False
			' With no target check constraints there is nothing to pair, so the method returns
			' without adding anything.
			If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sError, objRS) Then Throw New Exception(sError)
			If Not objRS.HasRows Then
				objRS.Close()
				Exit Sub
			Else
				' Save reader values
				While objRS.Read
					CkDef.Schema = CType(objRS(0), String)
					CkDef.TableName = CType(objRS(1), String)
					CkDef.ConstraintName = CType(objRS(2), String)

					constraintKey = "[" & CkDef.Schema & "].[" & CkDef.TableName & "].[" & CkDef.ConstraintName & "]"
					If Not mvarDBIsCaseSensitive Then constraintKey = constraintKey.ToLowerInvariant

					If dictTemp.ContainsKey(constraintKey) Then
						CkDef = dictTemp.Item(constraintKey)
						If objRS.Item("colid") > CkDef.colid Then
							' need to append if the column is not the first one
							CkDef.SQLText = CkDef.SQLText & objRS(3)
							CkDef.colid = CType(objRS.Item("colid"), Integer)
						Else
							' need to prefix if the column is the first one
							CkDef.SQLText = objRS(3) & CkDef.SQLText
						End If
						dictTemp.Item(constraintKey) = CkDef
					Else
						CkDef.SQLText = CType(objRS(3), String)
						If mvarServerTargetMajorVersion >= SQL2005_VN Then
							CkDef.is_system_named = CType(objRS.Item("is_system_named"), Boolean)
						Else
							CkDef.colid = CType(objRS.Item("colid"), Integer)
						End If
						dictTemp.Add(constraintKey, CkDef)
					End If

				End While
				objRS.Close()
			End If

			For Each CkDef In dictTemp.Values

				' Builds the same table-plus-definition key as for the source, so an exact text
				' match finds the source constraint. The key is not lowercased, so case
				' differences in schema, table or definition prevent a match.
				sTmpConstraintString = "[" & CkDef.Schema & "].[" & CkDef.TableName & "] = " & CkDef.SQLText
				sTmpConstraintName = CkDef.ConstraintName
				bTmpIsSystemName = CkDef.is_system_named
				sSchemaName = CkDef.Schema
				sRelativeTableName = CkDef.TableName

				If csSource_Column_Text.ContainsKey(sTmpConstraintString) Then
					' The same name means there is nothing to rename. With different names,
					' CheckExists asks the target whether the source's name is already used on
					' this table; if so, the match is skipped.
					If sTmpConstraintName <> csSource_Column_Text.Item(sTmpConstraintString) Then
						' Keys have different names. Check if constraint still exists with the different name in target.
						'--------------------------------------------------------------
						If Not CheckExists(sSchemaName, sRelativeTableName, csSource_Column_Text.Item(sTmpConstraintString)) Then
							ActionThisConstraint = True
							' The system-named check needs the flag from both servers, so it
							' applies only when both are newer than SQL2000_VN. A generated name
							' on either side suppresses the rename entry, but the pair is still
							' recorded below.
							If mvarServerTargetMajorVersion > SQL2000_VN And mvarServerSourceMajorVersion > SQL2000_VN Then
								If bTmpIsSystemName Or csSource_Column_IsSystemNamed.Item(sTmpConstraintString) Then
									' If system-named, don't offer to rename
									ActionThisConstraint = False
								End If
							End If
							If ActionThisConstraint Then KeysNeedRenaming.Add(Item:=String.Concat("<TargetName>[", sSchemaName, "].[", sTmpConstraintName, "]", "<SourceName>[", csSource_Column_Text.Item(sTmpConstraintString), "]"))
							' Example: schema dbo, source name CK_A and target name CK_B give sKey
							' [dbo].[CK_A] and sValue [dbo].[CK_B], lowercased on a
							' case-insensitive database; the first mapping for a key wins in each
							' dictionary.
							sKey = String.Concat("[", sSchemaName, "].[", csSource_Column_Text.Item(sTmpConstraintString), "]")
							sValue = String.Concat("[", sSchemaName, "].[", sTmpConstraintName, "]")

							If Not mvarDBIsCaseSensitive Then
								sKey = sKey.ToLowerInvariant
								sValue = sValue.ToLowerInvariant
							End If
							If Not mvarSourceConstraintsTheSameDic.ContainsKey(sKey) Then
								mvarSourceConstraintsTheSameDic.Add(sKey, sValue)
							End If

							If Not mvarTargetConstraintsTheSameDic.ContainsKey(sValue) Then
								mvarTargetConstraintsTheSameDic.Add(sValue, sKey)
							End If

						End If
					End If

				End If

			Next
		Finally
			If Not objRS Is Nothing Then If Not objRS.IsClosed Then objRS.Close()
		End Try
	End Sub

	''' <summary>
	''' Returns True when INFORMATION_SCHEMA.CONSTRAINT_TABLE_USAGE on the target lists a constraint
	''' of that name on that schema and table. Single quotes in each name are doubled before being
	''' embedded in the literal, and the query yields one row holding 1 or 0.
	''' </summary>
	Private Function CheckExists(ByVal sOwner As String, ByVal sTable As String, ByVal sConstraint As String) As Boolean
		Dim objRS As SqlDataReader = Nothing
		Try
			Dim sError As String = String.Empty
			Dim sSQL As String = "if exists(select 1 from INFORMATION_SCHEMA.CONSTRAINT_TABLE_USAGE" & " " & _
							 "where TABLE_SCHEMA='" & Replace(sOwner, "'", "''") & "'" & " " & _
							 "and TABLE_NAME='" & Replace(sTable, "'", "''") & "'" & " " & _
							 "and CONSTRAINT_NAME='" & Replace(sConstraint, "'", "''") & "')" & " " & _
							  "select 1" & " " & _
							  "else" & " " & _
							  "select 0"
			' Uses its own TSQL instance, mvarTSQL2, rather than mvarTSQL; it is created on the
			' first call and reused afterwards.
			If mvarTSQL2 Is Nothing Then mvarTSQL2 = New TSQL
			If mvarTSQL2.ExecuteWithRs(TSQL.Server.Target, sSQL, sError, objRS) Then
				objRS.Read()
				CheckExists = CBool(objRS.Item(0))
				objRS.Close()
			Else
				' A failed query raises an exception carrying the reported error rather than
				' returning False.
				Throw New Exception("Error in CompareDatabases.CheckExists()" & vbCrLf & sError)
			End If
		Finally
			If Not objRS Is Nothing Then If Not objRS.IsClosed Then objRS.Close()
		End Try

	End Function

	''' <summary>
	''' Repeatedly drops the first and last characters while the text starts with ( and ends with )
	''' and is longer than two characters. Example: ((1)) becomes (1) and then 1; text of two
	''' characters or fewer, such as (), is returned unchanged.
	''' </summary>
	Private Function RemoveLeadingAndTrailingBrackets(ByVal sInput As String) As String
		If Len(sInput) <= 2 Then
			RemoveLeadingAndTrailingBrackets = sInput
		Else
			' parentheses scan
			Do Until Asc(sInput) <> Asc("("c) Or Not (Asc(Right$(sInput, 1)) = Asc(")"c)) Or Not (Len(sInput) > 2)
				sInput = Mid$(sInput, 2, Len(sInput) - 2)
			Loop
			RemoveLeadingAndTrailingBrackets = sInput
		End If
	End Function

	''' <summary>
	''' Normalises a definition by removing enclosing parentheses and unwrapping parenthesised
	''' numbers, leaving other groups in place. StripDef is a working copy from which non-numeric
	''' groups are deleted so the scan can reach outer ones; changes to the returned Def only ever
	''' unwrap numbers.
	''' </summary>
	Private Function FormulaIsTheSame_RemoveBrackets(ByVal Def As String) As String

		Def = Def.Trim

		' Only pairs that enclose the whole text are removed, so (a)+(b) stays as it is.
		While OuterBracketsEnclose(Def)
			Def = Def.Substring(1, Def.Length - 2).Trim
		End While

		If Not Def.Contains("(") Then Return Def
		If Not Def.Contains(")") Then Return Def

		Dim StripDef As String = Def
		Dim IsLoop As Boolean = True

		Do While IsLoop

			' Locates the last ( and the first ) after it, which is the innermost group at that
			' point. Example: [Qty]>(0) gives IdxStartCount 7 and IdxCount 1, so Key is 0.
			Dim IdxStartCount As Integer = StripDef.LastIndexOf("(") + 1
			Dim Key As String
			Dim IdxCount As Integer
			If IdxStartCount < StripDef.Length Then
				IdxCount = StripDef.Substring(IdxStartCount).IndexOf(")")
			Else
				IdxCount = 0
			End If
			If IdxCount > 0 Then
				Key = StripDef.Substring(IdxStartCount, IdxCount)
				' Numeric content is unwrapped in Def itself at every occurrence, e.g. [Qty]>(0)
				' becomes [Qty]>0, and StripDef restarts from the new Def. Other content is
				' removed only from StripDef, so later passes find the enclosing groups.
				If IsNumeric(Key) Then
					Def = Def.Replace("(" & Key & ")", Key).Trim
					StripDef = Def
				Else
					StripDef = StripDef.Replace("(" & Key & ")", String.Empty).Trim
				End If
			ElseIf IdxStartCount > 1 Then
				StripDef = StripDef.Substring(0, IdxStartCount - 1).Trim
			Else
				IsLoop = False
			End If

			If IsLoop Then
				While OuterBracketsEnclose(StripDef)
					StripDef = StripDef.Substring(1, StripDef.Length - 2).Trim
				End While
			End If

			' Stops once StripDef is empty or no longer holds both bracket kinds; each pass either
			' shortens StripDef or removes brackets from Def, so the loop ends.
			If IsLoop AndAlso StripDef.Length = 0 Then IsLoop = False

			If IsLoop AndAlso Not StripDef.Contains("(") Then IsLoop = False
			If IsLoop AndAlso Not StripDef.Contains(")") Then IsLoop = False

		Loop

		Return Def

	End Function

	''' <summary>
	''' Returns True when the text starts with ( and ends with ) and those two form one pair
	''' around the whole text.
	''' </summary>
	Private Function OuterBracketsEnclose(ByVal s As String) As Boolean
		If Not (s.StartsWith("(") AndAlso s.EndsWith(")")) Then Return False
		Dim Depth As Integer = 0
		' The last character is skipped: if the depth falls to zero earlier, the opening ( closed
		' before the end. Example: for (a)+(b) the depth reaches zero at index 2, so the result is
		' False; ((a)) stays above zero until the final character and returns True.
		For i As Integer = 0 To s.Length - 2
			If s(i) = "("c Then Depth += 1
			If s(i) = ")"c Then Depth -= 1
			If Depth = 0 Then Return False
		Next
		Return True
	End Function

	''' <summary>
	''' Compares two definitions in stages, stopping at the first stage that makes them equal. The
	''' target is first stripped of redundant brackets and compared with the raw source, then the
	''' source is stripped too, then spaces around the listed operators are removed and lowercase
	''' null is made uppercase on both sides. Comparison is ordinal and case-sensitive.
	''' </summary>
	Private Function FormulaIsTheSame(ByVal SourceDef As String, ByVal TargetDef As String) As Boolean
		TargetDef = FormulaIsTheSame_RemoveBrackets(TargetDef).Trim

		Dim bRet As Boolean = False
		bRet = TargetDef.Equals(SourceDef)
		If Not bRet Then
			SourceDef = FormulaIsTheSame_RemoveBrackets(SourceDef).Trim
		End If
		bRet = TargetDef.Equals(SourceDef)
		If Not bRet Then
			Dim sKey As String, sNew As String
			' Each operator's surrounding spaces are removed repeatedly until none remain.
			' Example: a  =  b becomes a = b on the first replace and a=b on the second.
			For Each sKey In New String() {" = ", " + ", " - ", " / ", " * ", " > ", " < ", " <> ", " <= ", " >= ", " != "}
				sNew = sKey.Trim
				While SourceDef.Contains(sKey)
					SourceDef = SourceDef.Replace(sKey, sNew)
				End While
				While TargetDef.Contains(sKey)
					TargetDef = TargetDef.Replace(sKey, sNew)
				End While
			Next
			' Only the exact lowercase text null is changed, on both sides alike, so the
			' replacement acts the same way inside any word that contains it.
			sKey = "null"
			sNew = "NULL"
			If SourceDef.Contains(sKey) Then
				SourceDef = SourceDef.Replace(sKey, sNew)
			End If
			If TargetDef.Contains(sKey) Then
				TargetDef = TargetDef.Replace(sKey, sNew)
			End If
			bRet = TargetDef.Equals(SourceDef)
		End If
		Return bRet
	End Function

End Class
