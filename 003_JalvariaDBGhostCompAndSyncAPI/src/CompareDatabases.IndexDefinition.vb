' Generates T-SQL creation scripts for indexes and statistics. It also answers two catalogue
' questions during a comparison: whether the target database has user tables, and which
' replication conflict-table name prefixes exist. GetIndexDefinition chooses a branch by index
' type and then appends storage and option clauses, picking new or legacy syntax from the source
' and target server versions. TargetDatabaseHasTables chooses its query by the target major
' version and reads back a single 1/0 value. ReplicationConflictTableNamePrefixes runs
' sp_helppublication against source and target once, then caches the prefixes in a shared list
' guarded by a has-run flag.
#Region " Imports "

Imports System.Text

Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

#End Region

Partial Friend Class CompareDatabases

	''' <summary>
	''' The whole script is built in one StringBuilder. The two columnstore kinds are complete in
	''' their own branches. Everything else is split into statistics, regular and XML indexes, and
	''' all but statistics then share an options, filegroup and disable tail.
	''' </summary>
	Friend Function GetIndexDefinition(ByVal oIndex As CompAndSync.IndexProperties) As String
		' Purpose : Get index definition
		' Notes   : Obviously it's not just as simple as 'create index ...' :)
		Dim lstrName As String
		Dim lstrDefinition As String

		Dim lstrElements() As String
		Dim lblnLeadingCommaAdded As Boolean
		Dim intI As Integer

		Dim oStringBuilder As New StringBuilder

		' A clustered columnstore index names no columns, so only the name, table, optional
		' COMPRESSION_DELAY and storage clause are written.
		If oIndex.index_type = CompAndSync.IndexType.COLUMNSTORE_CLUSTERED Then
			'CLUSTERED COLUMNSTORE
			oStringBuilder.AppendLine("CREATE CLUSTERED COLUMNSTORE INDEX [" & oIndex.name & "]")
			oStringBuilder.AppendLine("ON [" & oIndex.schema & "].[" & oIndex.table_view_name & "]")
			If Not String.IsNullOrEmpty(oIndex.compression_delay) Then
				oStringBuilder.Append("WITH ( COMPRESSION_DELAY = " + oIndex.compression_delay)
				oStringBuilder.AppendLine(" )")
			End If
			' The integer Length is used as a condition, so any non-empty data space name counts
			' as True; partitioning columns follow it in parentheses.
			If oIndex.data_space_name.Length Then
				oStringBuilder.Append("ON [" & oIndex.data_space_name & "]")
				If oIndex.partitioning_columns.Length Then oStringBuilder.Append("(" & oIndex.partitioning_columns.ToString & ")")
				oStringBuilder.AppendLine()
			End If
			lstrDefinition = oStringBuilder.ToString()
		ElseIf oIndex.index_type = CompAndSync.IndexType.COLUMNSTORE_NONCLUSTERED Then
			'NONCLUSTERED COLUMNSTORE
			oStringBuilder.AppendLine("CREATE NONCLUSTERED COLUMNSTORE INDEX [" & oIndex.name & "]")
			oStringBuilder.AppendLine("ON [" & oIndex.schema & "].[" & oIndex.table_view_name & "]")
			oStringBuilder.AppendLine("(")
			' Each included column becomes a tab, "[name]," and a line break.
			For Each lstrName In oIndex.included_columns_list
				oStringBuilder.Append(vbTab)
				oStringBuilder.Append("[")
				oStringBuilder.Append(lstrName)
				oStringBuilder.AppendLine("],")
			Next
			' Removes the last entry's comma plus its CR LF line break, leaving "[name]" as the
			' final column.
			oStringBuilder.Length -= 3 'remove last crap
			oStringBuilder.AppendLine()
			oStringBuilder.AppendLine(")")
			If Not String.IsNullOrEmpty(oIndex.filter_definition) Then oStringBuilder.AppendLine("WHERE " & oIndex.filter_definition)
			If Not String.IsNullOrEmpty(oIndex.compression_delay) Then
				oStringBuilder.Append("WITH ( COMPRESSION_DELAY = " + oIndex.compression_delay)
				oStringBuilder.AppendLine(" )")
			End If
			If oIndex.data_space_name.Length Then
				oStringBuilder.Append("ON [" & oIndex.data_space_name & "]")
				If oIndex.partitioning_columns.Length Then oStringBuilder.Append("(" & oIndex.partitioning_columns.ToString & ")")
				oStringBuilder.AppendLine()
			End If
			lstrDefinition = oStringBuilder.ToString
		Else
			' Begin index specification
			If oIndex.is_statistics Then
				' CREATE STATISTICS ...
				oStringBuilder.Append("CREATE STATISTICS [" & oIndex.name & "] ON [" & oIndex.schema & "].[" & oIndex.table_view_name & "](" & oIndex.columns.ToString & ")")
				If Not String.IsNullOrEmpty(oIndex.filter_definition) Then
					oStringBuilder.AppendLine("")
					oStringBuilder.AppendLine("WHERE " & oIndex.filter_definition)
				End If
				If oIndex.no_recompute Then oStringBuilder.Append(" WITH NORECOMPUTE")
			ElseIf Not oIndex.is_xml Then
				' CREATE INDEX ...
				oStringBuilder.Append("CREATE ")

				' Unique?
				If oIndex.is_unique Then
					oStringBuilder.Append("UNIQUE ")
				End If

				' Clustered?
				If oIndex.index_type = CompAndSync.IndexType.CLUSTERED Then
					oStringBuilder.Append("CLUSTERED")
				Else
					oStringBuilder.Append("NONCLUSTERED")
				End If

				oStringBuilder.AppendLine(" INDEX [" & oIndex.name & "] ON [" & oIndex.schema & "].[" & oIndex.table_view_name & "]")
				oStringBuilder.AppendLine("(")

				lblnLeadingCommaAdded = False
				lstrElements = Split(oIndex.columns.ToString, ",[")
				For intI = 0 To lstrElements.Length - 1
					lstrName = lstrElements(intI)
					' A line break is written before every element except the first, so after the
					' loop only one trailing comma remains to trim.
					If lblnLeadingCommaAdded Then
						oStringBuilder.AppendLine()
					Else
						lblnLeadingCommaAdded = True
					End If
					oStringBuilder.Append(vbTab)
					If Not lstrName.StartsWith("[") Then oStringBuilder.Append("[")
					oStringBuilder.Append(lstrName)
					oStringBuilder.Append(",")  ' We've just got our later!
				Next
				' Remove trailing crap created within loop
				oStringBuilder.Length -= 1

				' The Length -= 1 above has removed that final comma, so the column list closes
				' cleanly.
				oStringBuilder.AppendLine()
				oStringBuilder.Append(")")

				' Include columns?
				' Note - do not attempt to reconstruct the primary index on an XML index
			Else
				' CREATE (PRIMARY) XML INDEX ...
				oStringBuilder.Append("CREATE ")
				If oIndex.xml_primary_index.Length = 0 Then
					oStringBuilder.Append("PRIMARY ")
				End If
				oStringBuilder.AppendLine("XML INDEX [" & oIndex.name & "] ON [" & oIndex.schema & "].[" & oIndex.table_view_name & "]")

				oStringBuilder.AppendLine("(")
				lblnLeadingCommaAdded = False
				For Each lstrName In oIndex.column_list
					' A bit clumsy, but lblnLeadingCommaAdded avoids trailing crap after enumeration.
					If lblnLeadingCommaAdded Then
						oStringBuilder.AppendLine()
					Else
						lblnLeadingCommaAdded = True
					End If
					oStringBuilder.Append(vbTab)
					oStringBuilder.Append("[")
					oStringBuilder.Append(lstrName)
					oStringBuilder.Append("],")  ' We've just got our later!
				Next
				' Remove trailing crap created within loop
				oStringBuilder.Length -= 1

				oStringBuilder.AppendLine()
				oStringBuilder.Append(") ")
				If oIndex.xml_primary_index.Length Then
					oStringBuilder.Append("USING XML INDEX [" & oIndex.xml_primary_index & "] FOR ")
					' Secondary type codes map as "P" to PATH and "V" to VALUE; any other value,
					' including an empty one, produces PROPERTY.
					Select Case oIndex.xml_secondary_type
						Case "P" ' PATH
							oStringBuilder.Append("PATH ")
						Case "V" ' VALUES
							oStringBuilder.Append("VALUE ")
						Case Else  ' PROPERTY  NOTE: SQL Server 9.0 SP1 issue
							oStringBuilder.Append("PROPERTY ")
					End Select
				End If
			End If

			If Not oIndex.is_statistics Then
				' And binds tighter than Or. New syntax is therefore used when both servers are at
				' least SQL2005_VN, or whenever partitioning columns exist. If neither holds, XML
				' indexes get no options or filegroup clause, because the ElseIf excludes them.
				If mvarTSQL.SourceServerVersion >= SQL2005_VN And mvarTSQL.TargetServerVersion >= SQL2005_VN _
					Or oIndex.partitioning_columns.Length <> 0 Then
					' Featuring partitions - new syntax!
					If oIndex.included_columns.Length Then
						oStringBuilder.AppendLine()
						oStringBuilder.AppendLine("INCLUDE")
						oStringBuilder.AppendLine("(")
						lblnLeadingCommaAdded = False
						For Each lstrName In Split(oIndex.included_columns.ToString, "],[")
							' A bit clumsy, but lblnLeadingCommaAdded avoids trailing crap after enumeration.
							If lblnLeadingCommaAdded Then
								oStringBuilder.AppendLine()
							Else
								lblnLeadingCommaAdded = True
							End If
							oStringBuilder.Append(vbTab)
							If Not lstrName.StartsWith("[") Then
								oStringBuilder.Append("[")
							End If
							oStringBuilder.Append(lstrName)
							If Not lstrName.EndsWith("]") Then
								oStringBuilder.Append("]")
							End If
							oStringBuilder.Append(",")  ' We've just got our later!
						Next
						' Remove trailing crap created within loop
						oStringBuilder.Length -= 1

						oStringBuilder.AppendLine()
						oStringBuilder.Append(")")
					End If

					' Filtered index
					If Not String.IsNullOrEmpty(oIndex.filter_definition) Then
						'WHERE (status=(1))
						oStringBuilder.AppendLine()
						oStringBuilder.Append("WHERE ")
						oStringBuilder.Append(oIndex.filter_definition)
						oStringBuilder.AppendLine()
					End If

					' Other index settings
					If oIndex.is_padded Or (oIndex.fill_factor <> 0 And Not g_oUserSettings.IgnoreIndexFillfactor) _
						Or oIndex.ignore_dup_key _
						Or oIndex.no_recompute _
						Or oIndex.allow_row_locks = False _
						Or oIndex.allow_page_locks = False _
						Or oIndex.data_compression_desc <> "NONE" Then
						' Ommitted - DBCC_TABLE_LOCK = OFF
						oStringBuilder.Append("WITH (")

						If oIndex.is_padded Then
							oStringBuilder.Append("PAD_INDEX=ON,")
						End If

						' IgnoreIndexFillfactor suppresses FILLFACTOR both here and in the
						' condition that decides whether a WITH clause is opened; a fill_factor of
						' zero is never written.
						If Not g_oUserSettings.IgnoreIndexFillfactor Then
							If oIndex.fill_factor <> 0 Then
								oStringBuilder.Append("FILLFACTOR=" & oIndex.fill_factor & ",")
							End If
						End If

						If oIndex.ignore_dup_key Then
							oStringBuilder.Append("IGNORE_DUP_KEY=ON,")
						End If

						If oIndex.no_recompute Then
							oStringBuilder.Append("STATISTICS_NORECOMPUTE=ON,")
						End If

						If oIndex.allow_row_locks = False Then
							oStringBuilder.Append("ALLOW_ROW_LOCKS=OFF,")
						End If

						If oIndex.allow_page_locks = False Then
							oStringBuilder.Append("ALLOW_PAGE_LOCKS=OFF,")
						End If

						If oIndex.data_compression_desc <> "NONE" Then
							oStringBuilder.Append("DATA_COMPRESSION=" & oIndex.data_compression_desc)
						End If

						If oStringBuilder.ToString.EndsWith(",") Then
							oStringBuilder.Length = oStringBuilder.Length - 1
						End If

						oStringBuilder.Append(")")
					End If

					' Remember that filegroup settings are not applicable to xml indexes
					If Not oIndex.is_xml And oIndex.data_space_name.Length <> 0 Then
						oStringBuilder.Append("ON [" & oIndex.data_space_name & "]")
						If oIndex.partitioning_columns.Length Then
							oStringBuilder.Append("(" & oIndex.partitioning_columns.ToString & ")")
						End If
					End If
				ElseIf Not oIndex.is_xml Then
					' Legacy syntax
					If oIndex.is_padded Or (oIndex.fill_factor <> 0 And Not g_oUserSettings.IgnoreIndexFillfactor) _
						Or oIndex.ignore_dup_key _
						Or oIndex.no_recompute _
						Or oIndex.data_compression_desc <> "NONE" Then
						' Legacy options are bare keywords after "WITH " with no parentheses. Row
						' and page lock settings are not emitted in this form.
						oStringBuilder.Append("WITH ")
						If oIndex.is_padded Then
							oStringBuilder.Append("PAD_INDEX,")
						End If
						If Not g_oUserSettings.IgnoreIndexFillfactor Then
							If oIndex.fill_factor <> 0 Then
								oStringBuilder.Append("FILLFACTOR = " & oIndex.fill_factor & ",")
							End If
						End If
						If oIndex.ignore_dup_key Then
							oStringBuilder.Append("IGNORE_DUP_KEY,")
						End If
						If oIndex.no_recompute Then
							oStringBuilder.Append("STATISTICS_NORECOMPUTE,")
						End If
						If oIndex.data_compression_desc <> "NONE" Then
							oStringBuilder.Append("DATA_COMPRESSION=" & oIndex.data_compression_desc)
						End If
						If oStringBuilder.ToString.EndsWith(",") Then
							oStringBuilder.Length -= 1
						End If
					End If
					' Unlike the new-syntax path, this ON clause is appended even when
					' data_space_name is empty.
					oStringBuilder.Append(" ON [" & oIndex.data_space_name & "]")
				End If

				' A disabled index is scripted as a create followed by a separate ALTER INDEX ...
				' DISABLE statement.
				If oIndex.is_disabled Then
					oStringBuilder.AppendLine()
					oStringBuilder.Append("ALTER INDEX [" & oIndex.name & "] ON [" & oIndex.schema & "].[" & oIndex.table_view_name & "] DISABLE")
				End If
			End If

			lstrDefinition = oStringBuilder.ToString
		End If

		Return lstrDefinition
	End Function

	''' <summary>
	''' Returns True when the target database holds at least one table not shipped by Microsoft. A
	''' reader failure surfaces as an exception carrying the error text, and the reader is closed in
	''' Finally on every path.
	''' </summary>
	Friend Function TargetDatabaseHasTables() As Boolean
		Dim lrdrReader As SqlClient.SqlDataReader = Nothing
		Dim strErr As String = String.Empty
		Dim strSQL As String

		' Catalogue columns differ by version: from SQL2012_VN FileTables are excluded, and from
		' SQL2016_VN tables with temporal_type 1 are also excluded. Before SQL2005_VN, sysobjects
		' is queried instead of sys.tables.
		If mvarServerTargetMajorVersion >= SQL2005_VN Then
			If mvarServerTargetMajorVersion >= SQL2016_VN Then 'support for new temporal_type column (2016_VN = 13)
				strSQL = "if exists(select 1 from sys.tables where is_ms_shipped=0 and is_filetable=0 and isnull(temporal_type,0) <> 1) select 1 else select 0"
			ElseIf mvarServerTargetMajorVersion >= SQL2012_VN Then 'support for FileTables (2012_VN = 11)
				strSQL = "if exists(select 1 from sys.tables where is_ms_shipped=0 and is_filetable=0) select 1 else select 0"
			Else
				strSQL = "if exists(select 1 from sys.tables where is_ms_shipped=0) select 1 else select 0"
			End If
		Else
			strSQL = "if exists(select 1 from sysobjects where [type]='U' and objectproperty([id],'IsMSShipped')=0) select 1 else select 0"
		End If

		Try
			If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, strSQL, strErr, lrdrReader) Then
				Throw New Exception(strErr)
			Else
				lrdrReader.Read()
				' The batch always selects exactly one row holding 1 or 0, which CBool turns into
				' the result.
				Return CBool(lrdrReader(0))
			End If
		Finally
			If Not (lrdrReader Is Nothing) Then
				If Not (lrdrReader.IsClosed) Then
					lrdrReader.Close()
				End If
			End If
		End Try

	End Function

	''' <summary>
	''' Returns a cached list that is filled on first access. The has-run flag is set only after
	''' both queries succeed. If an exception escapes, the next access queries again, and the
	''' Contains checks keep prefixes already added from being duplicated.
	''' </summary>
	Private ReadOnly Property ReplicationConflictTableNamePrefixes() As List(Of String)

		Get
			Dim lstrErr As String
			Dim lstrSQL As String
			Dim lstrReplicationConflictTablePrefix As String

			Dim lrdrReader As SqlClient.SqlDataReader = Nothing

			Try

				If Not mvarReplicationConflictTableNamePrefixesHasRun Then

					lstrSQL = "sp_helppublication"
					lstrErr = String.Empty

					' Source
					If Not String.IsNullOrEmpty(g_oUserSettings.dbSource) Then
						' Servers below SQL2005_VN and SQLAzure editions are skipped entirely, so
						' they contribute no prefixes.
						If ServerSourceMajorVersion >= SQL2005_VN And mvarServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then

							If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, lstrSQL, lstrErr, lrdrReader) Then
								Throw New Exception(lstrErr)
							Else
								If lrdrReader.HasRows Then
									While lrdrReader.Read
										' Each publication name yields a prefix such as
										' "conflict_Pub1_" for a publication named Pub1.
										lstrReplicationConflictTablePrefix = "conflict_" & lrdrReader("name") & "_"
										If Not mvarReplicationConflictTableNamePrefixesList.Contains(lstrReplicationConflictTablePrefix) Then
											mvarReplicationConflictTableNamePrefixesList.Add(lstrReplicationConflictTablePrefix)
										End If
									End While
								End If
							End If
							' The reader must be closed here because the target query below reuses
							' the same variable, and Finally only closes the last reader assigned.
							lrdrReader.Close()

						End If
					End If

					' Target
					If Not String.IsNullOrEmpty(g_oUserSettings.dbTarget) Then
						If ServerTargetMajorVersion >= SQL2005_VN And mvarServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then

							If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, lstrSQL, lstrErr, lrdrReader) Then
								Throw New Exception(lstrErr)
							Else
								If lrdrReader.HasRows Then
									While lrdrReader.Read
										lstrReplicationConflictTablePrefix = "conflict_" & lrdrReader("name") & "_"
										If Not mvarReplicationConflictTableNamePrefixesList.Contains(lstrReplicationConflictTablePrefix) Then
											mvarReplicationConflictTableNamePrefixesList.Add(lstrReplicationConflictTablePrefix)
										End If
									End While
								End If
							End If
							lrdrReader.Close()

						End If
					End If

					' The flag is set only when neither query threw, so a failed attempt is
					' retried on the next access.
					mvarReplicationConflictTableNamePrefixesHasRun = True

				End If

				Return mvarReplicationConflictTableNamePrefixesList

			Finally
				If Not (lrdrReader Is Nothing) Then
					If Not (lrdrReader.IsClosed) Then
						lrdrReader.Close()
					End If
				End If
			End Try

		End Get

	End Property

End Class
