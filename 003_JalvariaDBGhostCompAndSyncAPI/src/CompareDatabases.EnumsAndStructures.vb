' Declares the enums, structures and progress delegate used by the database comparison, and builds
' the list of objects found in one database. GetAllObjects runs a fixed sequence of catalog
' queries through mvarTSQL against the source or target server. It uses the legacy system tables
' when the version is at or below SQL2000_VN and the sys catalog views otherwise. It skips logins,
' full-text catalogs, Service Broker and partitioning when the chosen server's edition is SQL
' Azure. Each row becomes a DBObject appended in query order, and the Finally block closes any
' open reader and disconnects. TableHasData calls TableExists before it probes a table for a row.
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

Partial Class CompareDatabases

	''' <summary>
	''' Signature for progress callbacks: a message plus current and total counts. GetAllObjects
	''' passes 0 for both counts when it reports a warning.
	''' </summary>
	Public Delegate Sub CompareStatusEventHandler(Message As String, CurrentCount As Integer, TotalCount As Integer)

	Public Enum ExtendedPropertySQLObject As Integer
		exDATABASE = 0
		exTABLE = 1
		exVIEW = 2
		exPROCEDURE = 3
		exFUNCTION = 4
		exDEFAULT = 5
		exRULE = 6
		exUDDT = 7
		exAGGREGATE = 8
		exSEQUENCE = 9
	End Enum

	''' <summary>
	''' Members start at 1, so an uninitialised variable of this type holds 0, which matches no
	''' member.
	''' </summary>
	Public Enum CompareExtPropLevel As Integer
		CompareLevel0 = 1
		Comparelevel1 = 2
		Comparelevel2 = 3
	End Enum

	''' <summary>
	''' Zero is NotApplicable, so a default Integer maps to it. GetAllObjects classifies objects
	''' with ScriptingObjectType, not with this enum.
	''' </summary>
	Public Enum DatabaseObjectTypes As Integer
		NotApplicable = 0
		db_DatabaseRole = 1
		db_Default = 2
		db_Rule = 3
		db_StoredProcedure = 4
		db_Table = 5
		db_Trigger = 6
		db_UserDefinedDataType = 7
		db_User = 8
		db_View = 9
		db_UserDefinedFunction = 10
		db_Schema = 11
		db_TableIndex = 12
		db_ViewIndex = 13
		db_XMLSchemaCollection = 14
		db_DDLTrigger = 15
		db_ServiceBrokerMessageType = 16
		db_ServiceBrokerContract = 17
		db_ServiceBrokerQ = 18
		db_ServiceBrokerService = 19
		db_ServiceBrokerRoute = 20
		db_ServiceBrokerRemoteSrvBinding = 21
		db_Synonym = 22
		db_PartitionSchema = 23
		db_PartitionFunction = 24
		db_TableColumn = 25
		db_CheckConstraint = 26
		db_DefaultConstraint = 27
		db_ForeignKeyConstraint = 28
		db_Login = 29
		db_FullTextCatalog = 30
		db_FullTextIndex = 31
		db_Assembly = 32
		db_AggregateFunction = 33
		db_SequenceObject = 34
	End Enum

	''' <summary>
	''' NotApplicable is 4, not 0, so a default value of 0 is not one of the members.
	''' </summary>
	Public Enum KeyTypes As Integer
		PrimaryKey = 1
		ForeignKey = 2
		UniqueKey = 3
		NotApplicable = 4
	End Enum

	Public Enum ObjectWithPermissions As Integer
		Tables = 1
		Views = 2
		StoredProcedures = 3
		UserDefinedFunctions = 4
	End Enum

	Private Enum GetObjectsThatAre As Integer
		MissingInTargetDB = 1
		ExtraInTargetDb = 2
		InBothDBs = 3
	End Enum

	''' <summary>
	''' Returns every scriptable object of one database as a flat array. The version argument picks
	''' the SQL dialect, and the server argument picks both the connection and which stored edition
	''' applies.
	''' </summary>
	Private Function GetAllObjects(server As TSQL.Server, version As Integer) As DBObject()
		' IIf evaluates both editions and returns an Object. Any server value other than Source
		' takes the target edition.
		Dim mvarSQLAzure As Boolean = (TSQL.ServerEdition.SQLAzure = IIf(server = TSQL.Server.Source, mvarServerSourceEdition, mvarServerTargetEdition))

		Dim mvarError As String = String.Empty
		Dim ObjectList As New List(Of DBObject)
		Dim mvarObjType As ScriptingObjectType
		Dim cn As String
		Dim dr As System.Data.SqlClient.SqlDataReader = Nothing

		Try

			If mvarSQLAzure = False Then
				' For a database copy, the logins come from NoLoginsMissing rather than from a
				' query. The loop iterates whatever collection that call leaves in
				' loginsCollection.
				If g_oUserSettings.Task = CompAndSync.ProcessTasks.CopyDatabase Then
					Dim loginsCollection As Collection = Nothing
					NoLoginsMissing(loginsCollection, True)
					For Each itm As String In loginsCollection
						ObjectList.Add(New DBObject(ScriptingObjectType.Login, itm))
					Next

				Else
					If version <= SQL2000_VN Then
						' The join to sysusers keeps only logins mapped to a user in this
						' database, and sa is always left out.
						cn = "select distinct sl.[name] from master.dbo.syslogins sl join sysusers su on su.sid=sl.sid where sl.name<>'sa' order by 1"
					Else
						cn = "select sp.[name] from sys.server_principals sp join sys.database_principals dp on dp.[sid]=sp.[sid] where sp.name not in ('sa','repllinkproxy') and sp.name not like 'REPLCERTLOGIN_REPLCERT_%' order by 1"
					End If
					' ExecuteWithRs reports failure by returning False and filling mvarError.
					' Throwing here sends control through Finally, so the reader and connection
					' are released before the error reaches the caller.
					If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
						Throw New Exception(mvarError)
					End If
					While dr.Read
						ObjectList.Add(New DBObject(ScriptingObjectType.Login, CStr(dr(0))))
					End While
					dr.Close()
				End If
			End If

			If version <= SQL2000_VN Then
				' Roles and application roles are excluded here because later queries list them
				' separately. guest is kept even when hasdbaccess is 0.
				cn = "select [name] from sysusers where isapprole=0 and issqlrole=0 and [name] not in('dbo','INFORMATION_SCHEMA','sys')and (hasdbaccess=1 or name='guest') order by 1"
			Else
				' Types R and A are left out because roles and application roles are collected by
				' their own queries below.
				cn = "select [name] from sys.database_principals where [type] not in('R','A') and name not like 'REPLCERTUSR_REPLCERT_%' and [name] not in('dbo','INFORMATION_SCHEMA','sys') order by 1"
			End If

			If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
				Throw New Exception(mvarError)
			End If
			While dr.Read
				ObjectList.Add(New DBObject(ScriptingObjectType.User, CStr(dr(0))))
			End While
			dr.Close()

			If version <= SQL2000_VN Then
				cn = "select [name] from sysusers where isapprole=1 order by 1"
			Else
				cn = "select [name] from sys.database_principals where [type] = 'A' order by 1"
			End If
			If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
				Throw New Exception(mvarError)
			End If
			While dr.Read
				ObjectList.Add(New DBObject(ScriptingObjectType.ApplicationRole, CStr(dr(0))))
			End While
			dr.Close()

			If version <= SQL2000_VN Then
				' gid!=0 drops public, and the fixed database roles are excluded by name because
				' this old catalog has no fixed-role flag.
				cn = "select [name] from sysusers where issqlrole=1 and gid!=0 and [name] not in('db_owner','db_accessadmin','db_securityadmin','db_ddladmin','db_backupoperator','db_datareader','db_datawriter','db_denydatareader','db_denydatawriter') order by 1"
			Else
				cn = "select [name] from sys.database_principals where [type] = 'R' and is_fixed_role=0 and [name]!='public' and name not like 'MSmerge_%' and name not like 'MSReplPAL_%' and name <> 'MStran_PAL_role' order by 1"
			End If
			If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
				Throw New Exception(mvarError)
			End If
			While dr.Read
				ObjectList.Add(New DBObject(ScriptingObjectType.DatabaseRole, CStr(dr(0))))
			End While
			dr.Close()

			If version <= SQL2000_VN Then
				' On the old catalog, the owner's user name stands in for the schema.
				' xtype<>xusertype keeps only user-defined types.
				cn = "select user_name(uid),[name] from systypes where xtype<>xusertype and xusertype=usertype order by 1,2"
			Else
				cn = "select schema_name([schema_id]),[name] from sys.types where is_user_defined=1 and is_assembly_type=0 order by 1,2"
			End If
			If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
				Throw New Exception(mvarError)
			End If
			While dr.Read
				ObjectList.Add(New DBObject(ScriptingObjectType.UserDefinedDatatype, CStr(dr(0)), CStr(dr(1))))
			End While
			dr.Close()
			' CLR types are listed apart from alias types so they get their own
			' ScriptingObjectType.
			If version >= SQL2005_VN Then
				cn = "select schema_name([schema_id]),[name] from sys.types where is_user_defined=1 and is_assembly_type=1 order by 1,2"
				If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
					Throw New Exception(mvarError)
				End If
				While dr.Read
					ObjectList.Add(New DBObject(ScriptingObjectType.UserDefinedDatatypeCLR, CStr(dr(0)), CStr(dr(1))))
				End While
				dr.Close()
			End If
			' we need to ignore replication conflict tables
			If version <= SQL2000_VN Then
				' The CASE folds the type codes so the Select below sees fewer cases: IF and TF
				' become FN, and X becomes P. dtproperties is kept even though it is shipped.
				cn = "select user_name(uid),name,case when type in ('IF','TF') then 'FN' when type='X' then 'P' else type end from sysobjects where [type] not in ('S','L','RF') and objectproperty(id,'IsConstraint')=0 and (objectproperty(id,'IsMSShipped')=0 or (user_name(uid)='dbo' and name='dtproperties')) order by 3,1,2"
			Else
				If mvarSQLAzure = True Then
					' Include all tables, views, stored procedures, and functions in the SQL Azure Database
					cn = "select sch.name,so.name,case when so.[type]='TA' then 'TR' when so.[type] in ('IF','TF','FS','FT','IF') then 'FN' " & _
										 "when so.[type] in ('X','PC') then 'P' else so.[type] end " & _
							 "from sys.objects so " & _
							 "join sys.schemas sch on sch.[schema_id]=so.[schema_id] "
					' sys.tables is joined only so the temporal filter below can read
					' temporal_type.
					If version >= SQL2016_VN Then cn &= " left join sys.tables st on so.object_id = st.object_id"
					' parent_object_id=0 keeps only top-level objects, apart from triggers.
					' Constraint types are excluded, and the name patterns drop
					' replication-generated procedures and triggers.
					cn &= " where (so.parent_object_id=0 or so.type in ('TA','TR')) and so.[type] not in ('S','L','RF','IT','PG','C','F','PK','UQ') " & _
									 " and so.is_ms_shipped=0 and so.[name] not like 'sp_MSupd_%' and so.[name] not like 'sp_MSdel_%' and so.[name] not like 'sp_MSins_%' and so.[name] not like 'sp_MSsync_%' and so.[name] not like 'sp_MScft_%' " & _
									 "and so.[name] not like 'sp_MSsync_upd_trig_%' and so.[name] not like 'MSmerge_del_%' and so.[name] not like 'MSmerge_ins_%' and so.[name] not like 'MSmerge_upd_%' " & _
									 "and so.[name] not like 'trg_MSsync_del_%' and so.[name] not like 'trg_MSsync_ins_%' and so.[name] not like 'trg_MSsync_upd_%'"
					' isnull lets non-table objects pass. Rows with temporal_type 1 (history
					' tables) are dropped.
					If version >= SQL2016_VN Then cn &= " and isnull(st.temporal_type,0) <> 1"
				Else
					' include all objects in folders: tables,views,stored procs, functions, triggers ,ds_diagrams
					' omit triggers which are child tables
					cn = "select sch.name,so.name,case when so.[type]='TA' then 'TR' when so.[type] in ('IF','TF','FS','FT','IF') then 'FN' " & _
									 "when so.[type] in ('X','PC') then 'P' else so.[type] end " & _
							 "from sys.objects so " & _
							 "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
							 "left join sys.extended_properties ep on ep.major_id=so.object_id and ep.minor_id=0 and ep.class=1 and ep.name=N'microsoft_database_tools_support'"
					' The sys.tables join exists for the is_filetable filter added further down.
					If version >= SQL2012_VN Then cn &= " left join sys.tables st on so.object_id = st.object_id"
					' Objects tagged with the tool-support extended property are dropped, except
					' sysdiagrams.
					cn &= " where (so.parent_object_id=0 or so.type in ('TA','TR')) and so.[type] not in ('S','L','RF','IT','PG','C','F','PK','UQ') " & _
									 "and (ep.major_id is null or so.name='sysdiagrams')"
					' we use the shipped flag instead of checking names
					cn &= " and so.is_ms_shipped=0"
					If version >= SQL2012_VN Then cn &= " and isnull(st.is_filetable,0) = 0"
					If version >= SQL2016_VN Then cn &= " and isnull(st.temporal_type,0) <> 1"
					cn &= " and so.[name] not like 'sp_MSupd_%' and so.[name] not like 'sp_MSdel_%' and so.[name] not like 'sp_MSins_%' and so.[name] not like 'sp_MSsync_%' and so.[name] not like 'sp_MScft_%'" &
									 " and so.[name] not like 'sp_MSsync_upd_trig_%' and so.[name] not like 'MSmerge_del_%' and so.[name] not like 'MSmerge_ins_%' and so.[name] not like 'MSmerge_upd_%'" &
									 " and so.[name] not like 'trg_MSsync_del_%' and so.[name] not like 'trg_MSsync_ins_%' and so.[name] not like 'trg_MSsync_upd_%'"
				End If

				' Each configured prefix adds a NOT LIKE clause, with quotes doubled. For example,
				' the prefix o'x becomes 'o''x%'.
				If ReplicationConflictTableNamePrefixes.Count <> 0 Then
					For Each item As String In ReplicationConflictTableNamePrefixes
						cn &= " and so.name not like '" & Replace(item, "'", "''") & "%'"
					Next
				Else
					' doing it this way to avoid the 60-char limit
					cn &= " and 0=case when so.name like 'conflict_%_%' and so.[type]='U' then 1 else 0 end"
				End If

				' Rows come back ordered by folded type, then schema, then name.
				cn &= " order by 3,1,2"
			End If

			If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
				Throw New Exception(mvarError)
			End If


			' Reset for every row, so one unknown type does not cause the rows after it to be
			' skipped.
			Dim bSkipObject As Boolean = False

			While dr.Read

				bSkipObject = False
				' Type codes are trimmed and upper-cased before matching. A code with no case is
				' reported through CompareStatus and skipped, not raised as an error.
				Select Case dr(2).ToString.Trim.ToUpperInvariant

					Case "D" ' Default
						mvarObjType = ScriptingObjectType.db_Default
					Case "FN" ' Function (various types)
						mvarObjType = ScriptingObjectType.db_UserDefinedFunction
					Case "P" ' Stored Procedure
						mvarObjType = ScriptingObjectType.db_StoredProcedure
					Case "R" ' Rule
						mvarObjType = ScriptingObjectType.db_Rule
					Case "TR" ' Trigger
						mvarObjType = ScriptingObjectType.db_Trigger
					Case "U" ' Table
						mvarObjType = ScriptingObjectType.db_Table
					Case "V" ' View
						mvarObjType = ScriptingObjectType.db_View
					Case "AF" 'Aggregate Function
						mvarObjType = ScriptingObjectType.db_AggregateFunction
					Case "SN" 'Synonym
						mvarObjType = ScriptingObjectType.db_Synonym
					Case "SQ" 'Service Broker Queue
						mvarObjType = ScriptingObjectType.db_ServiceBrokerQueue
					Case "SO" 'Sequence Object
						mvarObjType = ScriptingObjectType.db_SequenceObject
					Case Else
						RaiseEvent CompareStatus("WARNING: Object type not handled: " & dr(2), 0, 0)
						bSkipObject = True
				End Select
				If Not bSkipObject Then
					' Column 0 is the schema (or owner) and column 1 is the name, as selected by
					' every branch above.
					ObjectList.Add(New DBObject(mvarObjType, CStr(dr(0)), CStr(dr(1))))
				End If

			End While

			dr.Close()

			' Full Text Catalogs
			If mvarSQLAzure = False Then
				' Full-text catalogs are queried only off SQL Azure.
				If version <= SQL2000_VN Then
					cn = "select name from sysfulltextcatalogs order by 1"
				Else
					cn = "select [name] from sys.fulltext_catalogs order by 1"
				End If
				If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
					Throw New Exception(mvarError)
				End If
				While dr.Read
					ObjectList.Add(New DBObject(ScriptingObjectType.db_FullTextCatalog, CStr(dr(0))))
				End While
				dr.Close()
			End If

			' DDL triggers (SQL2005)
			If version >= SQL2005_VN Then
				' parent_class=0 selects database-level DDL triggers, which the sys.objects query
				' above does not return.
				cn = "select name from sys.triggers where parent_class=0 and is_ms_shipped=0 order by 1"
				If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
					Throw New Exception(mvarError)
				End If
				While dr.Read
					ObjectList.Add(New DBObject(ScriptingObjectType.db_DDLTrigger, CStr(dr(0))))
				End While
				dr.Close()

				'Schema objects (SQL2005+) - excludes app roles in sys.schema (these are in a different context to pre schema 2005 db's)
				'logins are not supposed to be identified as users in 2005, but we still must check for both 
				cn = "select sc.[name] from sys.schemas sc left join sys.database_principals dp on dp.principal_id=sc.[schema_id] where isnull(dp.is_fixed_role,0)=0 " & _
					  "and sc.name not in ('dbo','guest','INFORMATION_SCHEMA','sys') and sc.name not like 'MSmerge_%' and sc.name not like 'MSReplPAL_%' and sc.name <> 'MStran_PAL_role'  order by 1"
				If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
					Throw New Exception(mvarError)
				End If
				While dr.Read
					ObjectList.Add(New DBObject(ScriptingObjectType.db_Schema, CStr(dr(0))))
				End While
				dr.Close()

				'XML Schema Collection (mainly used by xml indexes)
				cn = "select schema_name([schema_id]),name from sys.xml_schema_collections where name<>'sys' order by 1,2"
				' Collections in schema 'sys' are excluded by name, and the rest are keyed by
				' schema and name.
				If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
					Throw New Exception(mvarError)
				End If
				While dr.Read
					ObjectList.Add(New DBObject(ScriptingObjectType.db_XMLSchemaCollection, CStr(dr(0)), CStr(dr(1))))
				End While
				dr.Close()

				'Assemblies (Managed Objects)
				If version >= SQL2008_VN Then
					cn = "select name from sys.assemblies where is_user_defined=1 order by 1"
				Else
					cn = "select name from sys.assemblies order by 1"
				End If
				If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
					Throw New Exception(mvarError)
				End If
				While dr.Read
					ObjectList.Add(New DBObject(ScriptingObjectType.db_Assembly, CStr(dr(0))))
				End While
				dr.Close()

				'Service Broker (Service Broker for Shiloh is not supported in these objects)
				If mvarSQLAzure = False Then
					' Note that User Defined Types (is_user_defined=1) map to the built in types
					' that you get when you create a new service contract object
					cn = "select name from sys.service_message_types where name not like 'http://schemas.microsoft.com/SQL/%' and name<>'DEFAULT' order by 1"
					' System message types under the Microsoft namespace prefix and DEFAULT are
					' excluded. The same pattern is applied to services and contracts below.
					If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
						Throw New Exception(mvarError)
					End If
					While dr.Read
						ObjectList.Add(New DBObject(ScriptingObjectType.db_ServiceBrokerMessageType, CStr(dr(0))))
					End While
					dr.Close()

					cn = "select name from sys.services where name not like 'http://schemas.microsoft.com/SQL/%' order by 1"
					If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
						Throw New Exception(mvarError)
					End If
					While dr.Read
						ObjectList.Add(New DBObject(ScriptingObjectType.db_ServiceBrokerService, CStr(dr(0))))
					End While
					dr.Close()

					cn = "select name from sys.service_contracts where name not like 'http://schemas.microsoft.com/SQL/%' and name<>'DEFAULT' order by 1"
					If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
						Throw New Exception(mvarError)
					End If
					While dr.Read
						ObjectList.Add(New DBObject(ScriptingObjectType.db_ServiceBrokerContract, CStr(dr(0))))
					End While
					dr.Close()

					' The route named AutoCreatedLocal is excluded, so only routes defined by the
					' user are listed.
					cn = "select name from sys.routes where name<>'AutoCreatedLocal' order by 1"
					If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
						Throw New Exception(mvarError)
					End If
					While dr.Read
						ObjectList.Add(New DBObject(ScriptingObjectType.db_ServiceBrokerRoute, CStr(dr(0))))
					End While
					dr.Close()

					cn = "select name from sys.remote_service_bindings order by 1"
					If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
						Throw New Exception(mvarError)
					End If
					While dr.Read
						ObjectList.Add(New DBObject(ScriptingObjectType.db_ServiceBrokerRemoteSrvBinding, CStr(dr(0))))
					End While
					dr.Close()

					'partition schemes
					cn = "select name from sys.partition_schemes order by 1"
					' Partition schemes and functions sit inside the non-Azure block, so they are
					' never listed for SQL Azure.
					If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
						Throw New Exception(mvarError)
					End If
					While dr.Read
						ObjectList.Add(New DBObject(ScriptingObjectType.db_PartitionSchema, CStr(dr(0))))
					End While
					dr.Close()

					'partition functions
					cn = "select name from sys.partition_functions order by 1"
					If mvarTSQL.ExecuteWithRs(server, cn, mvarError, dr) = False Then
						Throw New Exception(mvarError)
					End If
					While dr.Read
						ObjectList.Add(New DBObject(ScriptingObjectType.db_PartitionFunction, CStr(dr(0))))
					End While
					dr.Close()
				End If
			End If

			' The array keeps the order in which the queries ran: logins, users, application
			' roles, roles, types, objects, then the remaining groups.
			GetAllObjects = ObjectList.ToArray

		Finally
			' The reader is closed here only if an exception left it open. Disconnect runs on
			' every exit, so each call ends with the connection closed.
			If dr IsNot Nothing AndAlso dr.IsClosed = False Then dr.Close()
			mvarTSQL.Disconnect()
		End Try

	End Function

	''' <summary>
	''' Value type: a copy taken from a list or array is independent, so changing one of its fields
	''' leaves the stored element unchanged.
	''' </summary>
	Friend Structure PermissionRecord
		Dim key As String
		Dim state As String
		Dim old_state As String
		Dim permission_name As String
		Dim class_desc As String
		Dim schema As String
		Dim objectName As String
		Dim column As String
		Dim grantee As String
		Dim grantor As String
		Dim is_object_ms_shipped As Boolean
	End Structure

	''' <summary>
	''' The values follow SQL Server's permission class codes, so a class column read from the
	''' catalog can be converted directly. The gaps are codes that have no member.
	''' </summary>
	Friend Enum PermissionClass As Integer
		DATABASE = 0
		OBJECT_OR_COLUMN = 1
		SCHEMA = 3
		DATABASE_PRINCIPAL = 4
		ASSEMBLY = 5
		TYPE = 6
		XML_SCHEMA_COLLECTION = 10
		MESSAGE_TYPE = 15
		SERVICE_CONTRACT = 16
		SERVICE = 17
		REMOTE_SERVICE_BINDING = 18
		ROUTE = 19
		FULLTEXT_CATALOG = 23
		SYMMETRIC_KEY = 24
		CERTIFICATE = 25
		ASYMMETRIC_KEY = 26
	End Enum

	''' <summary>
	''' Checks whether the table exists and holds at least one row
	''' </summary>
	''' <param name="Schema">The schema.</param>
	''' <param name="TableName">Name of the table.</param>
	''' <param name="Server">The server.</param>
	''' <returns>bool</returns>
	Friend Function TableHasData(Schema As String, TableName As String, Server As TSQL.Server) As Boolean
		Dim mvarError As String
		Dim cn As String
		Dim dr As SqlDataReader = Nothing
		Try
			' The existence check comes first, so a missing table yields False instead of a query
			' error.
			If TableExists(Schema, TableName, Server) Then

				mvarError = String.Empty
				' Closing brackets are doubled inside the brackets. For example, schema a]b
				' becomes [a]]b]. The if/else makes the batch return exactly one row holding 1 or
				' 0.
				cn = "if exists(select 1 from [" & Replace(Schema, "]", "]]") & "].[" & Replace(TableName, "]", "]]") & "])select 1 else select 0"
				If mvarTSQL.ExecuteWithRs(Server, cn, mvarError, dr) = False Then
					Throw New Exception(mvarError)
				End If
				dr.Read()
				' The single value is compared with 1, so the result is True only when at least
				' one row exists.
				Return (dr(0) = 1)
			Else
				Return False
			End If
		Finally
			' Unlike GetAllObjects, this only closes the reader and leaves the connection open.
			If dr IsNot Nothing AndAlso dr.IsClosed = False Then dr.Close()
		End Try
	End Function

	''' <summary>
	''' NotExist (-1) marks a side where the table is absent. The other members follow SQL Server's
	''' temporal_type values 0, 1 and 2, and the object query above drops type 1 tables.
	''' </summary>
	Friend Enum TemporalType As Integer
		NotExist = -1
		Normal = 0
		History = 1
		Versioned = 2
	End Enum

	''' <summary>
	''' Holds the temporal type of one table on each side, so a pair such as Versioned against
	''' NotExist can be examined together.
	''' </summary>
	Friend Structure TableTypeInSourceAndTarget
		Public Source As TemporalType
		Public Target As TemporalType
	End Structure


End Class
