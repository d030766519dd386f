' Compares and caches index and key-constraint metadata for the source and target databases. On
' first use through GetIndexKeyMetaData, source table indexes and key constraints are loaded into
' shared dictionaries (g_dicTableIndexesSource, g_dicTableKeyConstraintsSource), with index
' extended properties attached, and source view indexes are loaded into g_dicViewIndexesSource.
' Target metadata is queried again on every call through GetIndexKeyMetaDataWorker. Both levels of
' the nested dictionaries are keyed by "[schema].[table]" and then by index name, lowered with
' ToLowerInvariant when the database is not case sensitive. NoIndexesDiffer walks both nested
' dictionaries to list indexes whose properties differ, and CreateTempTableForTableFilter fills a
' session temp table #a with the object ids of the selected tables.
Imports System
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common
Imports System.Text
Imports Jalvaria.DBGhost.Common.CompAndSync

Partial Friend Class CompareDatabases

#Region " Declarations "


#End Region

	''' <summary>
	''' Returns True when no index present on both sides differs, and fills IndexesDiffer with
	''' "[schema].[table].[index]" names of those that do. Only indexes found under the same table
	''' key and index key on both sides are compared, so an index or table that exists on one side
	''' only is never added. If either side has no entries at all, it returns True at once.
	''' </summary>
	Friend Function NoIndexesDiffer(ByRef IndexesDiffer As Collection, ByVal IsTable As Boolean, ByVal IsConstraint As Boolean) As Boolean

		'V5: NEW IMPLEMENTATION factored out rather than call CompareSubordinateNodes
		Dim blnReturn As Boolean

		Dim dicIndexesSource As Dictionary(Of String, Dictionary(Of String, IndexProperties))
		Dim dicIndexesTarget As Dictionary(Of String, Dictionary(Of String, IndexProperties))

		' Assigned before the early returns, so the caller's ByRef variable is always a new, empty
		' collection on those paths.
		IndexesDiffer = New Collection

		' The source is read first, and the target query is skipped entirely when the source has
		' no entries.
		dicIndexesSource = Me.GetIndexKeyMetaData(TSQL.Server.Source, IsTable, IsConstraint)

		If dicIndexesSource.Count = 0 Then
			Return True
		Else
			dicIndexesTarget = Me.GetIndexKeyMetaData(TSQL.Server.Target, IsTable, IsConstraint)

			If dicIndexesTarget.Count = 0 Then
				Return True
			Else

				For Each kvpTableItem As KeyValuePair(Of String, Dictionary(Of String, IndexProperties)) In dicIndexesTarget
					If dicIndexesSource.ContainsKey(kvpTableItem.Key) Then
						For Each kvpIndexItem As KeyValuePair(Of String, IndexProperties) In kvpTableItem.Value
							If dicIndexesSource(kvpTableItem.Key).ContainsKey(kvpIndexItem.Key) Then
								Dim iksSource As IndexProperties = dicIndexesSource(kvpTableItem.Key)(kvpIndexItem.Key)
								Dim iksTarget As IndexProperties = kvpIndexItem.Value
								' Reset for each index pair. Every later check runs only while it
								' is still True, so the first mismatching property decides the
								' result and the remaining comparisons are skipped.
								blnReturn = True
								If blnReturn Then blnReturn = iksSource.index_type = iksTarget.index_type
								If blnReturn Then blnReturn = iksSource.is_unique = iksTarget.is_unique
								If blnReturn Then blnReturn = iksSource.is_statistics = iksTarget.is_statistics
								If blnReturn Then blnReturn = iksSource.data_compression_desc = iksTarget.data_compression_desc
								' Fill factor counts only when the user setting does not ignore
								' it, the source entry is not a statistics object, and the target
								' is not SQL Azure.
								If Not g_oUserSettings.IgnoreIndexFillfactor AndAlso Not iksSource.is_statistics Then
									If Not ServerTargetEdition = TSQL.ServerEdition.SQLAzure AndAlso blnReturn Then blnReturn = iksSource.fill_factor = iksTarget.fill_factor
								End If
								If blnReturn Then blnReturn = iksSource.is_primary_key = iksTarget.is_primary_key
								If blnReturn Then blnReturn = iksSource.no_recompute = iksTarget.no_recompute
								If blnReturn Then blnReturn = iksSource.is_xml = iksTarget.is_xml
								If blnReturn Then blnReturn = iksSource.ignore_dup_key = iksTarget.ignore_dup_key
								' Padding is not compared against an Azure target.
								If Not ServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
									If blnReturn Then blnReturn = iksSource.is_padded = iksTarget.is_padded
								End If
								If blnReturn Then blnReturn = iksSource.is_disabled = iksTarget.is_disabled
								' Row and page lock options are compared only when both servers
								' are at least SQL2005_VN and the target is not Azure.
								If ServerSourceMajorVersion >= SQL2005_VN And ServerTargetMajorVersion >= SQL2005_VN AndAlso Not ServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
									If blnReturn Then blnReturn = iksSource.allow_row_locks = iksTarget.allow_row_locks
									If blnReturn Then blnReturn = iksSource.allow_page_locks = iksTarget.allow_page_locks
								End If
								' The filter definition is compared only when both major versions
								' are 10 or higher.
								If ServerSourceMajorVersion >= 10 And ServerTargetMajorVersion >= 10 Then
									If blnReturn Then blnReturn = iksSource.filter_definition = iksTarget.filter_definition
								End If
								' Column lists are compared through their ToString text. In a
								' case-sensitive database the comparison is exact; otherwise both
								' sides are lowered first, so "[Id]" and "[ID]" match only in the
								' Else branch.
								If mvarDBIsCaseSensitive Then
									If blnReturn Then blnReturn = iksSource.columns.ToString = iksTarget.columns.ToString
									If blnReturn Then blnReturn = iksSource.partitioning_columns.ToString = iksTarget.partitioning_columns.ToString
									' Included columns are skipped when the source index is a
									' clustered columnstore.
									If Not iksSource.index_type = CompAndSync.IndexType.COLUMNSTORE_CLUSTERED Then
										If blnReturn Then blnReturn = iksSource.included_columns.ToString = iksTarget.included_columns.ToString
									End If
									' XML index types are compared only when both sides are XML
									' indexes.
									If iksSource.is_xml And iksTarget.is_xml Then
										If blnReturn Then blnReturn = iksSource.xml_secondary_type = iksTarget.xml_secondary_type
										If blnReturn Then blnReturn = iksSource.xml_primary_index = iksTarget.xml_primary_index
									End If
									' The data space is skipped for an Azure target and for
									' statistics objects.
									If Not ServerTargetEdition = TSQL.ServerEdition.SQLAzure AndAlso Not iksSource.is_statistics Then
										If blnReturn Then blnReturn = iksSource.data_space_name = iksTarget.data_space_name
									End If
								Else
									If blnReturn Then blnReturn = iksSource.columns.ToString.ToLowerInvariant = iksTarget.columns.ToString.ToLowerInvariant
									If blnReturn Then blnReturn = iksSource.partitioning_columns.ToString.ToLowerInvariant = iksTarget.partitioning_columns.ToString.ToLowerInvariant
									If Not iksSource.index_type = CompAndSync.IndexType.COLUMNSTORE_CLUSTERED Then
										If blnReturn Then blnReturn = iksSource.included_columns.ToString.ToLowerInvariant = iksTarget.included_columns.ToString.ToLowerInvariant
									End If
									If iksSource.is_xml And iksTarget.is_xml Then
										If blnReturn Then blnReturn = iksSource.xml_secondary_type.ToLowerInvariant = iksTarget.xml_secondary_type.ToLowerInvariant
										If blnReturn Then blnReturn = iksSource.xml_primary_index.ToLowerInvariant = iksTarget.xml_primary_index.ToLowerInvariant
									End If
									If Not ServerTargetEdition = TSQL.ServerEdition.SQLAzure AndAlso Not iksSource.is_statistics Then
										If blnReturn Then blnReturn = iksSource.data_space_name.ToLowerInvariant = iksTarget.data_space_name.ToLowerInvariant
									End If
								End If
								' The reported name comes from the target's schema, table and
								' index fields, so its casing follows the target.
								If Not blnReturn Then IndexesDiffer.Add("[" & iksTarget.schema & "].[" & iksTarget.table_view_name & "].[" & iksTarget.name & "]")
							End If
						Next
					End If
				Next

				Return IndexesDiffer.Count = 0
			End If
		End If

	End Function

	''' <summary>
	''' Returns one index's properties. Source lookups go through the cached per-table dictionary.
	''' Target lookups run a query narrowed to this schema, table and index, then select the table
	''' entry and the index entry. A missing key makes the dictionary indexer throw
	''' KeyNotFoundException.
	''' </summary>
	Friend ReadOnly Property GetIndexAsStructure(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TableViewName As String, ByVal IsTable As Boolean, ByVal IsConstraint As Boolean, ByVal IndexName As String) As IndexProperties
		Get

			' Lowered when the database is not case sensitive, matching the lowered keys used
			' throughout this file.
			Dim strIndexName As String = IIf(mvarDBIsCaseSensitive, IndexName, IndexName.ToLowerInvariant)

			If Server = TSQL.Server.Source Then
				Return Me.GetTableViewIndexMetaData(Server, Schema, TableViewName, IsTable, IsConstraint)(strIndexName)
			Else
				' The table key has the same "[Schema].[TableViewName]" form, lowered in the same
				' way, that GetTableViewIndexMetaData uses.
				Return GetIndexKeyMetaDataWorker(TSQL.Server.Target, Schema, TableViewName, IndexName, IsTable, IsConstraint)(IIf(mvarDBIsCaseSensitive, "[" & Schema & "].[" & TableViewName & "]", ("[" & Schema & "].[" & TableViewName & "]").ToLowerInvariant)).Item(strIndexName)
			End If

		End Get
	End Property

	''' <summary>
	''' Checks only the source. It reads the cached dictionary, so the server is not queried again
	''' once the cache has been filled.
	''' </summary>
	Friend ReadOnly Property IndexExistsInSourceDatabase(ByVal Schema As String, ByVal TableViewName As String, ByVal IsTable As Boolean, ByVal IsConstraint As Boolean, ByVal IndexName As String) As Boolean
		Get
			If Not mvarDBIsCaseSensitive Then IndexName = IndexName.ToLowerInvariant
			Return Me.GetTableViewIndexMetaData(TSQL.Server.Source, Schema, TableViewName, IsTable, IsConstraint).ContainsKey(IndexName)
		End Get
	End Property

	''' <summary>
	''' Returns the index dictionary of one table or view, or a new empty dictionary when it has
	''' none. This lets callers use ContainsKey or For Each without a null check.
	''' </summary>
	Friend ReadOnly Property GetTableViewIndexMetaData(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TableViewName As String, ByVal IsTable As Boolean, ByVal IsConstraint As Boolean) As Dictionary(Of String, IndexProperties)
		Get
			Dim td As String = IIf(mvarDBIsCaseSensitive, "[" & Schema & "].[" & TableViewName & "]", ("[" & Schema & "].[" & TableViewName & "]").ToLowerInvariant)
			' The source uses the whole-database cache, while the target runs a query narrowed to
			' this schema and table, with an empty index name.
			Dim dic = If(Server = TSQL.Server.Source, GetIndexKeyMetaData(Server, IsTable, IsConstraint), GetIndexKeyMetaDataWorker(TSQL.Server.Target, Schema, TableViewName, String.Empty, IsTable, IsConstraint))
			If dic.ContainsKey(td) Then
				Return dic(td)
			Else
				Return New Dictionary(Of String, IndexProperties)
			End If
		End Get
	End Property

	'only need the key definitions for the diff engine
	Friend Sub FillSourceTableKeyDefinitions(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType))

		' Replaces the shared cache with key-constraint entries (IsTable and IsConstraint both
		' True), limited by Filter.
		g_dicTableKeyConstraintsSource = Me.GetIndexKeyMetaDataWorker(TSQL.Server.Source, String.Empty, String.Empty, String.Empty, True, True, Filter)

		' Extended properties are attached unless the user excludes them or the source is SQL
		' Azure.
		If Not g_oUserSettings.ExcludeExtendedProperties And Not ServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
			For Each extprop In Me.GetExtendedProperties(DatabaseObjectTypes.db_TableIndex, String.Empty, String.Empty, String.Empty)
				Dim strOwner As String = String.Empty
				Dim strTableViewName As String = String.Empty
				Dim strIndexName As String = String.Empty

				' The key is lowered before it is split, so the rebuilt table key and the index
				' name match the dictionary keys in a case-insensitive database.
				Dim td As String = IIf(mvarDBIsCaseSensitive, extprop.Key, extprop.Key.ToLowerInvariant)

				' Splits twice: first the owner from the rest, then the table or view name from
				' the index name.
				SeperateOwnerNameFromString(td, strOwner, strTableViewName)
				SeperateOwnerNameFromString(strTableViewName, strTableViewName, strIndexName)
				td = "[" & strOwner & "].[" & strTableViewName & "]"
				' Properties whose table or index is not in the cache, for example an index that
				' is not a key constraint, are dropped.
				If g_dicTableKeyConstraintsSource.ContainsKey(td) Then
					If g_dicTableKeyConstraintsSource(td).ContainsKey(strIndexName) Then
						g_dicTableKeyConstraintsSource(td)(strIndexName).extended_properties.AddRange(extprop.Value)
					End If
				End If
			Next
		End If

	End Sub

	'and the index definitions to generate the index create scripts
	Friend Sub FillSourceTableIndexDefinitions(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType))

		' Same as FillSourceTableKeyDefinitions, but for indexes that are not key constraints
		' (IsConstraint False).
		g_dicTableIndexesSource = Me.GetIndexKeyMetaDataWorker(TSQL.Server.Source, String.Empty, String.Empty, String.Empty, True, False, Filter)

		If Not g_oUserSettings.ExcludeExtendedProperties And Not ServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
			Dim strOwner As String = String.Empty
			Dim strTableViewName As String = String.Empty
			Dim strIndexName As String = String.Empty


			For Each extprop In Me.GetExtendedProperties(DatabaseObjectTypes.db_TableIndex, String.Empty, String.Empty, String.Empty)
				' The key is lowered, split and rebuilt exactly as in
				' FillSourceTableKeyDefinitions, so both caches use matching keys.
				Dim td As String = IIf(mvarDBIsCaseSensitive, extprop.Key, extprop.Key.ToLowerInvariant)
				SeperateOwnerNameFromString(td, strOwner, strTableViewName)
				SeperateOwnerNameFromString(strTableViewName, strTableViewName, strIndexName)
				td = "[" & strOwner & "].[" & strTableViewName & "]"
				If g_dicTableIndexesSource.ContainsKey(td) Then
					If g_dicTableIndexesSource(td).ContainsKey(strIndexName) Then
						g_dicTableIndexesSource(td)(strIndexName).extended_properties.AddRange(extprop.Value)
					End If
				End If
			Next
		End If

	End Sub

	''' <summary>
	''' Source results are filled lazily into shared dictionaries. Because emptiness is tested with
	''' Count = 0, a source that has none of these objects is queried again on every call. Target
	''' results are never cached.
	''' </summary>
	Friend ReadOnly Property GetIndexKeyMetaData(ByVal Server As TSQL.Server, ByVal IsTable As Boolean, ByVal IsConstraint As Boolean) As Dictionary(Of String, Dictionary(Of String, IndexProperties))
		Get

			If Server = TSQL.Server.Source Then
				If IsTable Then ' Use prefilled collection only with tables
					If IsConstraint Then
						If g_dicTableKeyConstraintsSource.Count = 0 Then
							' Filled with an empty filter list; the fill method also attaches
							' extended properties.
							Me.FillSourceTableKeyDefinitions(New List(Of CreateObjectScripts.SchemaObjectNameType))
						End If
						Return g_dicTableKeyConstraintsSource
					Else
						If g_dicTableIndexesSource.Count = 0 Then
							Me.FillSourceTableIndexDefinitions(New List(Of CreateObjectScripts.SchemaObjectNameType))
						End If
						Return g_dicTableIndexesSource
					End If
				Else
					If g_dicViewIndexesSource.Count = 0 Then
						' The view cache is filled straight from the worker, without the
						' extended-property step used for tables.
						g_dicViewIndexesSource = Me.GetIndexKeyMetaDataWorker(TSQL.Server.Source, String.Empty, String.Empty, String.Empty, IsTable, IsConstraint)
					End If
					Return g_dicViewIndexesSource
				End If
			Else
				Return Me.GetIndexKeyMetaDataWorker(TSQL.Server.Target, String.Empty, String.Empty, String.Empty, IsTable, IsConstraint)
			End If

		End Get
	End Property

	Private Function GetIndexKeyMetaDataWorker(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TableViewName As String, ByVal IndexName As String, ByVal IsTable As Boolean, ByVal IsConstraint As Boolean) As Dictionary(Of String, Dictionary(Of String, IndexProperties))

		' Delegates to the overload that takes a filter, passing an empty filter list.
		Return Me.GetIndexKeyMetaDataWorker(Server, Schema, TableViewName, IndexName, IsTable, IsConstraint, New List(Of CreateObjectScripts.SchemaObjectNameType))

	End Function


	''' <summary>
	''' Builds the session temp table #a(id) with a unique clustered index. For a non-empty Filter
	''' it holds the object ids of the listed tables; for an empty Filter it holds every user table,
	''' with version-specific exclusions. #a exists only in the current SQL Server session, so only
	''' later statements in that session can see it.
	''' </summary>
	Private Sub CreateTempTableForTableFilter(ByVal Server As TSQL.Server, ByVal Version As Integer, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType))
		Dim intTables As Integer
		Dim strError As String = String.Empty
		Dim dtrQuery As SqlDataReader = Nothing
		Try
			' Drops any #a left from an earlier call in this session; without this the create or
			' select-into below would fail because #a already exists.
			If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", strError) Then _
				Throw New Exception(strError)

			If Filter.Count = 1 Then
				intTables = -1
			ElseIf Filter.Count <> 0 Then
				'Get total number of tables
				Dim strQuery As String
				If Version >= SQL2016_VN Then
					strQuery = "select count(*) from sys.objects so left join sys.tables st on so.object_id = st.object_id where so.is_ms_shipped=0 and so.type='U' and isnull(st.is_filetable,0) = 0 and isnull(st.temporal_type,0) <> 1"
				ElseIf Version >= SQL2012_VN Then
					strQuery = "select count(*) from sys.objects so left join sys.tables st on so.object_id = st.object_id where so.is_ms_shipped=0 and so.type='U' and isnull(st.is_filetable,0) = 0"
				ElseIf Version >= SQL2005_VN Then
					strQuery = "select count(*) from sys.objects where is_ms_shipped=0 and type='U'"
				Else
					strQuery = "select count(*) from sysobjects where (xtype='U' and objectproperty(id,'IsMSShipped')=0) or id=object_id('[dbo].[dtproperties]')"
				End If
				If Not mvarTSQL.ExecuteWithRs(Server, strQuery, strError, dtrQuery) Then _
					Throw New Exception(strError)
				dtrQuery.Read()
				intTables = dtrQuery(0)
				dtrQuery.Close()
			End If

			' A non-empty filter always goes through #a. An empty filter skips the count query
			' and falls to the branch that loads every user table.
			If Filter.Count <> 0 Then
				'If not all tables are getting filled then a temptable has to be used
				If Not mvarTSQL.ExecuteNoRs(Server, "create table #a(id int)", strError) Then Throw New Exception(strError)
				'Studio objects fail on object_id, meaning, we need to add them for Metadata
				'but not for the tables, all others work.
				'In the optimal case all objects are contained, so it is only a problem in debugging
				'and should only occur for builds not regularly run - change studio excludelists to exclude
				'only dtproperties table in order to prevent this. (has been done, changes impact V4 on SQLServer only however)
				Dim i As Integer = 0
				' Builds one insert statement from a chain of "union all select object_id(...)"
				' terms. Single quotes in schema and object names are doubled so they stay inside
				' the N'...' literal.
				Dim sb As New Text.StringBuilder
				For Each Filterline In Filter

					If i = 0 Then
						sb.Append("insert into #a(id) select object_id(N'[" & Filterline.Schema.Replace("'", "''") & "].[" & Filterline.ObjectName.Replace("'", "''") & "]')")
					Else
						sb.Append(" union all select object_id(N'[" & Filterline.Schema.Replace("'", "''") & "].[" & Filterline.ObjectName.Replace("'", "''") & "]')")
					End If


					i = i + 1
					' Sends the statement every 1000 names and resets the builder. With 2500
					' filter entries, for example, three statements run: 1000 names, then 1000,
					' then the remaining 500 flushed below.
					If i = 1000 Then
						' 1000 unions per call (SQL2000 max 65536 / 512 max packet size depended on protocol
						Dim strQuery = sb.ToString
						If Not mvarTSQL.ExecuteNoRs(Server, strQuery, strError) Then Throw New Exception(strError)
						i = 0
						sb.Length = 0
					End If

				Next

				If sb.Length <> 0 Then
					Dim strQuery = sb.ToString
					If Not mvarTSQL.ExecuteNoRs(Server, strQuery, strError) Then Throw New Exception(strError)
				End If
				' object_id returns NULL for names that do not resolve in this database, so filter
				' entries for missing tables are removed here.
				If Not mvarTSQL.ExecuteNoRs(Server, "delete from #a where id is null", strError) Then Throw New Exception(strError)

			Else
				'If an errant schema only contains tables, views, sprocs, functions and inline functions, than the following does not require TSQL Statements for SQL2005
				If Version <= SQL2000_VN Then 'SQL2000
					' The SQL2000 path selects user tables from sysobjects and also adds
					' dtproperties.
					Dim strQuery = "select id into #a from sysobjects where (xtype='U' and objectproperty(id,'IsMSShipped')=0) or id=object_id('[dbo].[dtproperties]')"
					If Not mvarTSQL.ExecuteNoRs(Server, strQuery, strError) Then Throw New Exception(strError)
				Else
					' This branch is chosen by the target server's edition, whatever Server is
					' passed. On Azure #a is created explicitly and then filled.
					If mvarServerTargetEdition = TSQL.ServerEdition.SQLAzure Then 'SQL Azure
						Dim strQuery As String
						If Version >= SQL2016_VN Then
							' SQL2016 but SQL Azure: account for system-versioned temporal tables by excluding history tables.
							' History tables always are is_ms_shipped=0 but we look for the "parent" table that then is not a history table
							' we could also avoid caring about history tables at all by looking for is_ms_shipped=0 and type = 'U' but that check
							' didn't exist before SQL2016 and would break the difference detection code.
							strQuery = "create table #a ( id sysname) " & _
										 "insert into #a " & _
										 "select id=so.object_id from sys.objects so left join sys.tables st on st.object_id = so.object_id " & _
										 "where so.is_ms_shipped=0 and so.type='U' and isnull(st.temporal_type,0) <> 1"
						Else
							strQuery = "create table #a ( id sysname) " & _
										 "insert into #a " & _
										 "select id=object_id from sys.objects " & _
										 "where is_ms_shipped=0 and type='U'"
						End If
						If Not mvarTSQL.ExecuteNoRs(Server, strQuery, strError) Then Throw New Exception(strError)
					Else 'SQL2005/2008/2012/2014/...
						Dim strQuery As String
						If Version >= SQL2016_VN Then
							' On 2016 and later, FileTables and system-versioned history tables
							' (temporal_type 1) are both excluded.
							strQuery = "select id=so.object_id into #a from sys.objects so left join sys.tables st on st.object_id = so.object_id " & _
										"where so.is_ms_shipped=0 and so.type='U' and isnull(st.is_filetable,0) = 0 and isnull(st.temporal_type,0) <> 1"
						ElseIf Version >= SQL2012_VN Then
							' On 2012 and 2014 only FileTables are excluded, because temporal_type
							' does not exist before 2016.
							strQuery = "select id=so.object_id into #a from sys.objects so left join sys.tables st on st.object_id = so.object_id " & _
										"where so.is_ms_shipped=0 and so.type='U' and isnull(st.is_filetable,0) = 0"
						Else
							strQuery = "select id=object_id into #a from sys.objects " & _
										"where is_ms_shipped=0 and type='U'"
						End If
						If Not mvarTSQL.ExecuteNoRs(Server, strQuery, strError) Then Throw New Exception(strError)
					End If
				End If
			End If

			' The index is unique, so a filter that names the same table twice gives duplicate
			' ids, and this statement then fails and throws.
			If Not mvarTSQL.ExecuteNoRs(Server, "create unique clustered index ix on #a(id)", strError) Then Throw New Exception(strError)

		Finally
			' Closes the reader when the count query throws between opening and closing it.
			If Not dtrQuery Is Nothing AndAlso Not dtrQuery.IsClosed Then dtrQuery.Close()
		End Try
	End Sub


End Class
