' Loads database role, rule, default, aggregate function and single user-defined function
' definitions from a source or target database into dictionaries. The keys are object names,
' lowercased when the database is not case sensitive. The role, rule and default readers share one
' pattern: count the candidate objects, optionally replace the candidate set with the caller's
' filter, then read the definitions. A Finally block closes the reader and drops the session temp
' table #a. Azure databases skip #a and filter in memory instead. Source-side rule, default and
' aggregate dictionaries are filled on first access, gain extended properties matched by the same
' keys, and are reused while they hold entries.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Text
Imports Jalvaria.DBGhost
Imports Jalvaria.DBGhost.Common.Extensions
Imports Jalvaria.DBGhost.CreateObjectScripts

Imports Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync
Imports Jalvaria.DBGhost.CompAndSyncAPI.Common

Partial Friend Class CompareDatabases

#Region " Declarations "

#End Region ' Declarations

#Region " Fill rule/default dictionaries "

	''' <summary>
	''' Returns non-fixed database roles and application roles, excluding public, keyed by role
	''' name. Each entry holds its default schema, its owner and the roles it is a member of. An
	''' empty filter means all such roles; otherwise only the named roles are returned. With no
	''' filter and a count of zero, an empty dictionary is returned.
	''' </summary>
	Private Function GetRoleDefinitions(ByVal Server As TSQL.Server, ByVal Filter As System.Collections.Generic.List(Of String)) As Dictionary(Of String, DbRoleProperties)

		Dim sOut As String = String.Empty
		Dim dr As SqlDataReader = Nothing
		Dim ServerVersion As Integer = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)
		Dim ServerEdition As TSQL.ServerEdition = IIf(Server = TSQL.Server.Source, ServerSourceEdition, ServerTargetEdition)
		Dim key As String
		Dim include As Boolean
		Dim col As Dictionary(Of String, DbRoleProperties) = New Dictionary(Of String, DbRoleProperties)
		Dim sp As DbRoleProperties = New DbRoleProperties

		Try

			Dim hsFilter As Dictionary(Of String, Integer)

			' Filter lookups follow the comparison's case setting, while the dictionary keys built
			' below follow the database's case setting; the two flags are read separately.
			If Me.ComparisonIsCaseSensitive = True Then
				hsFilter = New Dictionary(Of String, Integer)
			Else
				hsFilter = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
			End If

			Dim Sql As New StringBuilder
			Dim cnt As Integer

			' Azure runs a plain count with no temp table. Other editions first store the
			' candidate role names in #a and then count them in the same batch.
			If ServerEdition = TSQL.ServerEdition.SQLAzure Then

				Sql.Append("select count(*) from sys.database_principals where [type] in('R','A')and is_fixed_role=0 and [name]!='public'")

			Else

				' Use temp. table
				If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sOut) Then
					Throw New Exception(sOut)
				End If

				' Version 9 and later read sys.database_principals rows of type R or A. Earlier
				' versions read sysusers, excluding rows with gid 0 and the nine fixed roles
				' listed by name.
				If ServerVersion >= SQL2005_VN Then
					Sql.Append("select [name] into #a from sys.database_principals where [type] in('R','A')and is_fixed_role=0 and [name]!='public'")
				Else
					Sql.Append("select [name] into #a from sysusers where isapprole=1 or(issqlrole=1 and gid!=0)and [name] not in('db_owner','db_accessadmin','db_securityadmin','db_ddladmin','db_backupoperator','db_datareader','db_datawriter','db_denydatareader','db_denydatawriter')")
				End If

				Sql.AppendLine()
				Sql.Append("select count(*) from #a")

			End If

			Dim unformattedSql As String = Sql.ToString()

			If Not mvarTSQL.ExecuteWithRs(Server, unformattedSql, sOut, dr) Then
				Throw New Exception(sOut)
			End If

			' A count(*) query without grouping returns exactly one row, so the result of Read is
			' not checked; cnt decides below whether definitions are fetched at all.
			dr.Read()
			cnt = dr(0)
			dr.Close()

			' When the filter is empty, #a keeps every role and hsFilter stays empty, so no
			' filtering is applied.
			If Filter.Count <> 0 Then

				If ServerEdition = TSQL.ServerEdition.SQLAzure Then

					' Use hash
					For Each f As String In Filter
						' Add throws on a name already present under hsFilter's comparer, so
						' repeated filter entries make the method throw on Azure.
						hsFilter.Add(f, 0)
					Next

				Else

					' Use temp. table
					If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sOut) Then
						Throw New Exception(sOut)
					End If

					' SELECT INTO with the never-true 1=2 condition creates an empty #a whose
					' [name] column takes the catalog column's type. This replaces the candidate
					' list that was built for the count.
					If ServerVersion >= SQL2005_VN Then
						unformattedSql = "select [name] into #a from sys.database_principals where 1=2"
					Else
						unformattedSql = "select [name] into #a from sysusers where 1=2"
					End If

					If Not mvarTSQL.ExecuteNoRs(Server, unformattedSql, sOut) Then
						Throw New Exception(sOut)
					End If

					cnt = 0
					Sql.Length = 0

					' Filter names are inserted as literal rows joined by UNION ALL, at most 1000
					' rows per statement. For 2500 names this sends three statements of 1000, 1000
					' and 500 rows. Single quotes are doubled so each name stays a valid N''
					' literal.
					For Each t As String In Filter
						If cnt = 0 Then
							Sql.Append("insert into #a([name])")
						Else
							Sql.Append(" union all")
						End If
						Sql.Append(" select N'" + t.Replace("'", "''") + "'")
						cnt += 1

						If cnt = 1000 Then
							unformattedSql = Sql.ToString()
							If Not mvarTSQL.ExecuteNoRs(Server, unformattedSql, sOut) Then
								Throw New Exception(sOut)
							End If
							Sql.Length = 0
							cnt = 0
						End If
					Next

					' A non-zero Length converts to True and sends the final partial batch. When
					' the filter size is an exact multiple of 1000, nothing is left over and no
					' statement is sent.
					If Sql.Length Then
						unformattedSql = Sql.ToString()
						If Not mvarTSQL.ExecuteNoRs(Server, unformattedSql, sOut) Then
							Throw New Exception(sOut)
						End If
					End If

				End If

				' The filter size replaces the count, so definitions are fetched whenever a filter
				' is given, even if the earlier count was zero.
				cnt = Filter.Count

			End If ' If Filter.Count <> 0 Then

			If cnt <> 0 Then

				If ServerEdition = TSQL.ServerEdition.SQLAzure Then
					' Azure reads every role and relies on hsFilter in the loop. Other editions
					' first index #a and then join to it; a duplicate name in #a makes the unique
					' index fail and the method throw.
					unformattedSql = "select [name],case when [type]='A' then 1 else 0 end,default_schema_name,user_name(owning_principal_id) from sys.database_principals where [type] in('R','A')and is_fixed_role=0 and [name]!='public'"
				Else

					unformattedSql = "create unique clustered index ix on #a([name])"

					If Not mvarTSQL.ExecuteNoRs(Server, unformattedSql, sOut) Then
						Throw New Exception(sOut)
					End If

					If ServerVersion >= SQL2005_VN Then
						unformattedSql = "select s.[name],case when [type]='A' then 1 else 0 end,default_schema_name,user_name(owning_principal_id) from sys.database_principals s join #a on #a.[name]=s.[name]"
					Else
						' Before version 9 there is no default schema or owning principal, so
						' those columns come back as NULL and become empty strings below.
						unformattedSql = "select s.[name],s.isapprole,null,null from sysusers s join #a on #a.[name]=s.[name]"
					End If

				End If

				If Not mvarTSQL.ExecuteWithRs(Server, unformattedSql, sOut, dr) Then
					Throw New Exception(sOut)
				End If

				Do While dr.Read

					sp.name = dr(0)

					include = True

					' A non-zero Count converts to True. hsFilter is only filled on Azure, so
					' other editions include every row that the #a join returns.
					If hsFilter.Count Then
						include = hsFilter.ContainsKey(sp.name)
					End If

					If include Then

						If mvarDBIsCaseSensitive Then
							key = sp.name
						Else
							key = sp.name.ToLowerInvariant
						End If

						' Column 1 is 1 for an application role and 0 for a role, taken from the
						' CASE expression or from isapprole.
						sp.is_application_role = dr(1)

						If dr.IsDBNull(2) Then
							sp.default_schema = String.Empty
						Else
							sp.default_schema = dr(2)
						End If
						If dr.IsDBNull(3) Then
							sp.owner = String.Empty
						Else
							sp.owner = dr(3)
						End If
						sp.extended_properties = New List(Of String)
						sp.role_membership = New List(Of String)

						col.Add(key, sp)

					End If ' If include then

				Loop
				dr.Close()

				' Memberships are read as (member, role) pairs ordered by member, then role. Azure
				' lists every member that is itself a non-fixed role or application role; other
				' editions join the members to #a. Each role name is appended to that member's
				' role_membership list.
				If ServerEdition = TSQL.ServerEdition.SQLAzure Then
					unformattedSql = "select user_name(r.member_principal_id),user_name(r.role_principal_id) from sys.database_role_members r join sys.database_principals p on r.member_principal_id = p.principal_id where p.[type] in('R','A')and p.is_fixed_role=0 and p.[name]!='public' order by 1,2"
				Else
					' Get members
					If ServerVersion >= SQL2005_VN Then
						unformattedSql = "select user_name(r.member_principal_id),user_name(r.role_principal_id) from sys.database_role_members r join #a on #a.[name]=user_name(r.member_principal_id)order by 1,2"
					Else
						unformattedSql = "select user_name(r.memberuid),user_name(r.groupuid) from sysmembers r join #a on #a.[name]=user_name(r.memberuid)order by 1,2"
					End If
				End If

				If Not mvarTSQL.ExecuteWithRs(Server, unformattedSql, sOut, dr) Then
					Throw New Exception(sOut)
				End If

				Do While dr.Read
					If mvarDBIsCaseSensitive Then
						key = dr(0)
					Else
						key = dr(0).ToString.ToLowerInvariant
					End If
					' The member name is keyed with the same case rule as the role keys, so it
					' finds the entry added above when that role was included.
					If col.ContainsKey(key) Then
						col(key).role_membership.Add(dr(1))
					End If
				Loop
				dr.Close()

				' The stop request is checked only after all queries finish. It becomes an
				' exception, which still runs the Finally cleanup.
				If g_oUserSettings.StopProcessing() = True Then
					Throw New Exception("Stopped by request.")
				End If

			End If ' If cnt then

			Return col

		Finally
			' Runs on success and on any exception. It closes a reader left open mid-read and
			' drops #a on non-Azure editions, ignoring the result of the drop.
			If dr IsNot Nothing AndAlso dr.IsClosed = False Then
				dr.Close()
			End If
			If ServerEdition <> TSQL.ServerEdition.SQLAzure Then
				mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sOut)
			End If
		End Try

	End Function

	''' <summary>
	''' Get a single Rule definition, based on schema and name
	''' </summary>
	''' <param name="Schema">The schema of the Rule to get</param>
	''' <param name="RuleName">The name of the Rule to get</param>
	''' <returns>The Rule definition</returns>
	Friend ReadOnly Property SourceDatabaseRuleDefinition(ByVal Schema As String, ByVal RuleName As String) As DefaultRuleProperties
		Get

			' The key uses the dictionary's bracketed form and case rule; for example, schema dbo
			' and rule R1 give [dbo].[r1] when the database is case insensitive. A missing key
			' makes the dictionary indexer throw KeyNotFoundException.
			Dim key As String = "[" & Schema & "].[" & RuleName & "]"

			If mvarDBIsCaseSensitive = False Then
				key = key.ToLowerInvariant
			End If

			' The empty filter loads every rule if the cache is still empty. If the cache was
			' filled earlier with a filter, only those rules can be found.
			Return Me.SourceDatabaseRuleDefinitions(New List(Of SchemaObjectNameType))(key)

		End Get
	End Property

	''' <summary>
	''' Get Rule definitions
	''' </summary>
	''' <param name="Filter">Optional filter</param>
	Friend ReadOnly Property SourceDatabaseRuleDefinitions(ByVal Filter As List(Of SchemaObjectNameType)) As Dictionary(Of String, DefaultRuleProperties)
		Get

			' The filter applies only to the first fill; once the cache holds entries, later calls
			' return it unchanged whatever filter they pass. An empty result leaves Count at zero,
			' so the next access queries the database again.
			If g_dicRulesSource.Count = 0 Then
				FillSourceRuleDefinitions(Filter)
			End If

			Return g_dicRulesSource

		End Get
	End Property

	Private Sub FillSourceRuleDefinitions(ByVal Filter As List(Of SchemaObjectNameType))

		' Fill the dictionary with the Rule definitions from the source database
		If g_dicRulesSource.Count = 0 Then

			' The returned dictionary replaces the cached one. Extended properties are then added
			' to matching entries, and those for rules not in the dictionary are skipped.
			g_dicRulesSource = GetDefaultRuleDefinitions(TSQL.Server.Source, Filter, DatabaseObjectTypes.db_Rule)

			If g_dicRulesSource.Count Then

				Dim key As String
				Dim val As String

				For Each kvp As KeyValuePair(Of String, List(Of String)) In GetExtendedProperties(DatabaseObjectTypes.db_Rule, String.Empty, String.Empty)

					' Extended-property keys are lowercased under the same rule as the dictionary
					' keys so that the lookup below can match them.
					key = CType(IIf(mvarDBIsCaseSensitive, kvp.Key, kvp.Key.ToLowerInvariant), String)

					For Each val In kvp.Value
						If g_dicRulesSource.ContainsKey(key) Then
							g_dicRulesSource(key).extended_properties.Add(val)
						End If
					Next

				Next

			End If
		End If

	End Sub

	''' <summary>
	''' Get a single Default definition, based on schema and name
	''' </summary>
	''' <param name="Schema">The schema of the Default to get</param>
	''' <param name="DefaultName">The name of the Default to get</param>
	''' <returns>The Default definition</returns>
	Friend ReadOnly Property SourceDatabaseDefaultDefinition(ByVal Schema As String, ByVal DefaultName As String) As DefaultRuleProperties
		Get

			Dim key As String = "[" & Schema & "].[" & DefaultName & "]"

			If mvarDBIsCaseSensitive = False Then
				key = key.ToLowerInvariant
			End If

			Return Me.SourceDatabaseDefaultDefinitions(New List(Of SchemaObjectNameType))(key)

		End Get
	End Property

	''' <summary>
	''' Get Default definitions
	''' </summary>
	''' <param name="Filter">Optional filter</param>
	Friend ReadOnly Property SourceDatabaseDefaultDefinitions(ByVal Filter As List(Of SchemaObjectNameType)) As Dictionary(Of String, DefaultRuleProperties)
		Get

			' Uses the same first-fill caching as the rule cache: the filter only affects a fill
			' that finds entries.
			If g_dicDefaultsSource.Count = 0 Then
				FillSourceDefaultDefinitions(Filter)
			End If

			Return g_dicDefaultsSource

		End Get
	End Property

	Private Sub FillSourceDefaultDefinitions(ByVal Filter As List(Of SchemaObjectNameType))

		' Fill the dictionary with the Default definitions from the source database
		If g_dicDefaultsSource.Count = 0 Then

			' Loads defaults the same way rules are loaded, then attaches extended properties by
			' matching key.
			g_dicDefaultsSource = GetDefaultRuleDefinitions(TSQL.Server.Source, Filter, DatabaseObjectTypes.db_Default)

			If g_dicDefaultsSource.Count Then

				Dim key As String
				Dim val As String

				For Each kvp As KeyValuePair(Of String, List(Of String)) In GetExtendedProperties(DatabaseObjectTypes.db_Default, String.Empty, String.Empty)

					key = CType(IIf(mvarDBIsCaseSensitive, kvp.Key, kvp.Key.ToLowerInvariant()), String)

					For Each val In kvp.Value
						If g_dicDefaultsSource.ContainsKey(key) Then
							g_dicDefaultsSource(key).extended_properties.Add(val)
						End If
					Next

				Next

			End If
		End If

	End Sub

	''' <summary>
	''' Returns standalone defaults or rules keyed by [schema].[name], with their full definition
	''' text. Any other object type throws before the server is touched. The filter path resolves
	''' names with object_id into a temp table of ids rather than names.
	''' </summary>
	Private Function GetDefaultRuleDefinitions(ByVal Server As TSQL.Server, ByVal Filter As System.Collections.Generic.List(Of SchemaObjectNameType), ByVal ObjectType As DatabaseObjectTypes) As Dictionary(Of String, DefaultRuleProperties)

		Select Case ObjectType
			Case DatabaseObjectTypes.db_Default, DatabaseObjectTypes.db_Rule
				' fine, continue!
			Case Else
				Throw New Exception("Invalid object type: " & ObjectType.ToString())
		End Select

		Dim sOut As String = String.Empty
		Dim dr As SqlDataReader = Nothing
		Dim ServerVersion As Integer = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)
		' Unlike the role reader, the edition here is read from mvarTSQL for the chosen server.
		Dim ServerEdition As TSQL.ServerEdition = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerEdition, mvarTSQL.TargetServerEdition)
		Dim key As String
		Dim include As Boolean
		Dim col As Dictionary(Of String, DefaultRuleProperties) = New Dictionary(Of String, DefaultRuleProperties)
		Dim sp As DefaultRuleProperties = New DefaultRuleProperties

		Try

			Dim hsFilter As Dictionary(Of String, Integer)

			If Me.ComparisonIsCaseSensitive = True Then
				hsFilter = New Dictionary(Of String, Integer)
			Else
				hsFilter = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
			End If

			Dim Sql As New StringBuilder
			Dim cnt As Integer

			If ServerEdition <> TSQL.ServerEdition.SQLAzure Then
				' Use temp. table
				If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sOut) Then
					Throw New Exception(sOut)
				End If
			End If

			Dim type As String
			If ObjectType = DatabaseObjectTypes.db_Default Then
				type = "D"
			Else
				type = "R"
			End If

			' parent_object_id=0, or parent_obj=0 on older versions, keeps only objects with no
			' parent object, so defaults attached to table columns are excluded.
			If ServerEdition = TSQL.ServerEdition.SQLAzure Then
				Sql.Append("SELECT count(*) FROM sys.objects WHERE [type]=N'" & type & "' and parent_object_id=0")
			Else
				If ServerVersion >= SQL2005_VN Then
					Sql.Append("SELECT id=[object_id]into #a FROM sys.objects WHERE [type]=N'" & type & "' and parent_object_id=0")
				Else
					Sql.Append("SELECT id into #a FROM sysobjects WHERE [type]=N'" & type & "' and parent_obj=0")
				End If
				Sql.AppendLine()
				Sql.Append("select count(*) from #a")
			End If
			Dim unformattedSql As String = Sql.ToString

			If Not mvarTSQL.ExecuteWithRs(Server, unformattedSql, sOut, dr) Then
				Throw New Exception(sOut)
			End If

			dr.Read()
			cnt = dr(0)
			dr.Close()

			' When the filter is empty, #a keeps every object and hsFilter stays empty, so no
			' filtering is applied.
			If Filter.Count <> 0 Then

				If ServerEdition = TSQL.ServerEdition.SQLAzure Then

					For Each f As SchemaObjectNameType In Filter
						' Keys are built as [schema].[name] without escaping and matched against
						' the same form built from each row. Add throws on a duplicate entry.
						hsFilter.Add("[" & f.Schema & "].[" & f.ObjectName & "]", 1)
					Next

				Else

					' Use temp. table
					If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sOut) Then
						Throw New Exception(sOut)
					End If

					' #a is recreated as a plain id table, replacing the candidate ids collected
					' for the count.
					unformattedSql = "create table #a(id int)"

					If Not mvarTSQL.ExecuteNoRs(Server, unformattedSql, sOut) Then
						Throw New Exception(sOut)
					End If

					cnt = 0
					Sql.Length = 0

					For Each t As SchemaObjectNameType In Filter
						If cnt = 0 Then
							Sql.Append("insert into #a(id)")
						Else
							Sql.Append(" union all")
						End If
						' object_id yields NULL for a name that does not resolve, and such
						' rows are deleted after the inserts. Duplicate filter entries make
						' the unique index below fail, and the method throws.
						Sql.Append(" select object_id(N'[" + t.Schema.Replace("'", "''") + "].[" + t.ObjectName.Replace("'", "''") + "]')")
						cnt += 1

						If cnt = 1000 Then
							unformattedSql = Sql.ToString()
							If Not mvarTSQL.ExecuteNoRs(Server, unformattedSql, sOut) Then
								Throw New Exception(sOut)
							End If
							Sql.Length = 0
							cnt = 0
						End If
					Next

					If Sql.Length Then
						unformattedSql = Sql.ToString()
						If Not mvarTSQL.ExecuteNoRs(Server, unformattedSql, sOut) Then
							Throw New Exception(sOut)
						End If
					End If

					If Not mvarTSQL.ExecuteNoRs(Server, "delete from #a where id is null", sOut) Then
						Throw New Exception(sOut)
					End If

				End If

				' Names that failed to resolve were deleted, so #a may end up empty. The query
				' then returns no rows and the result is an empty dictionary.
				cnt = Filter.Count

			End If ' If Filter.Count <> 0 Then

			If cnt <> 0 Then

				If ServerEdition <> TSQL.ServerEdition.SQLAzure Then

					' The index is only built on non-Azure editions, where #a exists.
					unformattedSql = "create unique clustered index ix on #a(id)"
					If Not mvarTSQL.ExecuteNoRs(Server, unformattedSql, sOut) Then
						Throw New Exception(sOut)
					End If

				End If

				' Version 9 and later read the full text from sys.sql_modules, and Azure filters
				' by type and parent instead of joining #a. Earlier versions read syscomments
				' chunks ordered by object and colid, and also return colid as a fourth column.
				If ServerVersion >= SQL2005_VN Then
					unformattedSql = "SELECT SCHEMA_NAME(obj.[schema_id]),obj.name,smobj.[definition]FROM sys.objects obj JOIN sys.sql_modules smobj ON smobj.[object_id]=obj.[object_id]"
					If ServerEdition <> TSQL.ServerEdition.SQLAzure Then
						unformattedSql += " join #a on #a.id=obj.[object_id]"
					Else
						unformattedSql += " WHERE obj.[type]=N'" & type & "' and obj.parent_object_id=0"
					End If
				Else
					unformattedSql = "select user_name(so.[uid]),so.name,sc.[text],sc.colid from sysobjects so join syscomments sc on sc.id=so.id join #a on #a.id=so.id order by so.id,sc.colid"
				End If

				If Not mvarTSQL.ExecuteWithRs(Server, unformattedSql, sOut, dr) Then
					Throw New Exception(sOut)
				End If

				Do While dr.Read

					sp.schema = dr(0)
					sp.name = dr(1)
					' The row key is built before lowercasing, so the filter match uses the raw
					' name under hsFilter's own case rule.
					key = "[" & sp.schema & "].[" & sp.name & "]"

					include = True

					If hsFilter.Count Then
						include = hsFilter.ContainsKey(key)
					End If

					If include Then

						If mvarDBIsCaseSensitive = False Then
							key = key.ToLowerInvariant()
						End If

						' An existing key means another chunk of a pre-version-9 definition. On
						' later versions sys.sql_modules yields one row per object.
						If col.ContainsKey(key) Then

							sp = col(key)

							' Before version 9, syscomments splits a definition into chunks
							' numbered by colid, and the query returns them in colid order. A chunk
							' with a higher colid than the highest seen so far is appended;
							' otherwise it is prepended. For example, colid 2 "B" and then
							' colid 1 "A" give "AB".
							If dr("colid") > sp.colid Then
								sp.definition = sp.definition & dr(2)
								sp.colid = dr("colid")
							Else
								sp.definition = dr(2) & sp.definition
							End If

							col(key) = sp

						Else

							' The colid column exists only in the pre-version-9 query, so it is
							' read only there.
							If ServerVersion < SQL2005_VN Then
								sp.colid = dr("colid")
							End If

							' The first chunk seen starts the definition; later chunks for the
							' same key join it in the branch above.
							sp.definition = dr(2)
							sp.extended_properties = New List(Of String)

							col.Add(key, sp)

						End If
					End If ' If include then

				Loop
				dr.Close()

				If g_oUserSettings.StopProcessing() = True Then
					Throw New Exception("Stopped by request.")
				End If

			End If ' If cnt then

			Return col

		Finally
			' Performs the same cleanup as the role reader: closes an open reader and drops #a
			' except on Azure.
			If dr IsNot Nothing AndAlso dr.IsClosed = False Then
				dr.Close()
			End If
			If ServerEdition <> TSQL.ServerEdition.SQLAzure Then
				mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sOut)
			End If
		End Try

	End Function

#End Region ' Fill rule/default dictionaries

#Region " Fill Aggregate function/User Defined Functions dictionary "

	''' <summary>
	''' Get aggregate functions from source database.
	''' </summary>
	Friend ReadOnly Property SourceDatabaseAggregateFunctionDefinitions(ByVal Filter As List(Of SchemaObjectNameType)) As Dictionary(Of String, SPProperties)
		Get

			' Uses the same first-fill caching as rules and defaults: the filter affects only a
			' fill that finds entries.
			If g_dicAggregateFunctionsSource.Count = 0 Then
				FillSourceAggregateFunctionsDictionary(Filter)
			End If

			Return g_dicAggregateFunctionsSource

		End Get
	End Property

	''' <summary>
	''' Get User Defined Function definitions from source database.
	''' </summary>
	''' <param name="Filter">Filter User Defined Functions to only include those in the filter.</param>
	Friend ReadOnly Property SourceDatabaseFunctionDefinitions(ByVal Filter As List(Of SchemaObjectNameType), _
														ByVal GetColumnOutputAndReferences As Boolean) As Dictionary(Of String, SPProperties)
		Get

			' Both arguments reach the fill only while the cache is empty, so
			' GetColumnOutputAndReferences has no effect once entries exist.
			If g_dicFunctionsSource.Count = 0 Then
				FillSourceFunctionsDictionary(Filter, GetColumnOutputAndReferences)
			End If

			Return g_dicFunctionsSource

		End Get
	End Property

	''' <summary>
	''' Fills the User Defined Functions definitions dictionary.
	''' </summary>
	Friend Sub FillSourceFunctionsDictionary()
		' Passes an empty filter so every function is loaded, and requests column output and
		' references.
		FillSourceFunctionsDictionary(New List(Of SchemaObjectNameType), True)
	End Sub

	''' <summary>
	''' Gets a single user-defined functions's structure as a SPProperties object
	''' </summary>
	''' <param name="server">The server to get the definition from</param>
	''' <param name="Schema">The schema name of the UDF</param>
	''' <param name="UDFName">The name of the UDF</param>
	Friend Function GetUDFStructure(ByVal server As TSQL.Server, _
									 ByVal Schema As String, _
									 ByVal UDFName As String) As SPProperties

		' Wraps the one requested name in a single-entry filter so the bulk loaders can be reused
		' for a single function.
		Dim Filter As New List(Of SchemaObjectNameType)
		Dim Dependencies As Dictionary(Of String, Dictionary(Of String, Integer))
		Dim UdfInfo As SPProperties
		Dim key As String = "[" & Schema & "].[" & UDFName & "]"
		Dim fake As SchemaObjectNameType
		Dim udf As New Dictionary(Of String, SPProperties)

		fake.Schema = Schema
		fake.ObjectName = UDFName
		Filter.Add(fake)

		' T-SQL functions are tried first. When none matches, the CLR function loader is asked for
		' the same schema and name and writes into the same dictionary.
		udf = GetSPorUDFDefinitions(True, server, Filter)

		If udf.Count = 0 Then
			GetCLRFunctionDefinitions(Schema, UDFName, server, udf, False)
		End If

		' The key is lowercased by the comparison's case flag here, not by the database flag used
		' elsewhere. If no definition was found under this key, the indexer throws
		' KeyNotFoundException.
		If Me.ComparisonIsCaseSensitive = False Then
			key = key.ToLowerInvariant()
		End If

		UdfInfo = udf(key)

		' Extended properties are skipped when the source edition is Azure, regardless of which
		' server was requested.
		If Me.ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
			' Get extended properties
			For Each kvp As KeyValuePair(Of String, List(Of String)) In GetExtendedProperties(DatabaseObjectTypes.db_UserDefinedFunction, Schema, UDFName)
				For Each val As String In kvp.Value
					UdfInfo.ExtendedProperties.Add(val)
				Next
			Next
		End If

		' Get columns
		Dependencies = GetFunctionTableColumnOutput(server, Filter)
		' Column output is read for the same single-entry filter. When anything comes back, the
		' entry under this function's key is copied column by column, and a missing entry throws.
		If Dependencies.Count Then
			For Each col As KeyValuePair(Of String, Integer) In Dependencies(key)
				UdfInfo.Columns.Add(col.Key, col.Value)
			Next
		End If

		Return UdfInfo

	End Function

	''' <summary>
	''' <para>Fills the global dictionary object containing the aggregate functions cache for the source database.</para>
	''' </summary>
	Friend Sub FillSourceAggregateFunctionsDictionary()
		' Passes an empty filter so every CLR aggregate is loaded.
		FillSourceAggregateFunctionsDictionary(New List(Of SchemaObjectNameType))
	End Sub

	''' <summary>
	''' Fills the aggregate cache from CLR aggregate definitions, but only when the source is
	''' version 9 or later and the task is not EncryptDatabase; otherwise the cache stays empty.
	''' </summary>
	Private Sub FillSourceAggregateFunctionsDictionary(ByVal Filter As List(Of SchemaObjectNameType))

		If g_dicAggregateFunctionsSource.Count = 0 Then

			' SQL 2005 and higher only! Collect CLR's first!
			If mvarServerSourceMajorVersion >= SQL2005_VN And Not g_oUserSettings.Task = ProcessTasks.EncryptDatabase Then

				' With a filter, all aggregates are loaded into a scratch dictionary and only the
				' keys matching a filter entry are copied. Names absent from the database are
				' skipped silently, and a duplicate filter entry makes Add throw.
				If Filter.Count Then

					Dim fullColl As New Dictionary(Of String, SPProperties)
					Dim key As String

					' We have a filter - use it
					GetCLRFunctionDefinitions(String.Empty, String.Empty, TSQL.Server.Source, fullColl, True)

					For Each sObject As SchemaObjectNameType In Filter
						key = "[" & sObject.Schema & "].[" & sObject.ObjectName & "]"
						If mvarDBIsCaseSensitive = False Then key = key.ToLowerInvariant
						' Check against full collection
						If fullColl.ContainsKey(key) Then g_dicAggregateFunctionsSource.Add(key, fullColl(key))
					Next

				Else
					' No filter, just get all
					GetCLRFunctionDefinitions(String.Empty, String.Empty, TSQL.Server.Source, g_dicAggregateFunctionsSource, True)
				End If

			End If

			' Extended properties are attached only when some aggregate was loaded, matched by key
			' as for rules and defaults.
			If g_dicAggregateFunctionsSource.Count Then

				Dim key As String
				Dim val As String

				For Each kvp As KeyValuePair(Of String, List(Of String)) In GetExtendedProperties(DatabaseObjectTypes.db_AggregateFunction, String.Empty, String.Empty)

					key = CType(IIf(mvarDBIsCaseSensitive, kvp.Key, kvp.Key.ToLowerInvariant), String)

					For Each val In kvp.Value
						If g_dicAggregateFunctionsSource.ContainsKey(key) Then
							g_dicAggregateFunctionsSource(key).ExtendedProperties.Add(val)
						End If
					Next

				Next

			End If ' If g_dicAggregateFunctionsSource.Count Then
		End If ' If g_dicAggregateFunctionsSource.Count = 0 Then

	End Sub

#End Region ' Fill Aggregate function/User Defined Functions dictionary

End Class
