' Builds T-SQL CREATE scripts for Service Broker message types, routes and contracts by reading
' catalog views on the chosen source or target server. It also offers single-name and
' Collection-based wrappers over these builders. Each list builder follows the same path. It drops
' the session temp table #a and fills it with every object name or, when a filter is given, with
' the filter names in batches. It then joins the catalog views to #a, formats one script per
' object and drops #a again in Finally. Message type results read from the source are kept in a
' shared field and reused on later calls.
Option Strict Off
Imports System.Text
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync

Partial Friend Class CompareDatabases

#Region "Schemas"
	''' <summary>
	''' Delegates to NoneMissing with the schema object type, passing MissingSchemas by reference so
	''' it can fill in whatever is missing on the side chosen by InTarget.
	''' </summary>
	Friend Function NoSchemasMissing(ByRef MissingSchemas As Collection, ByVal InTarget As Boolean) As Boolean
		Return NoneMissing(MissingSchemas, CompareDatabases.DatabaseObjectTypes.db_Schema, InTarget)
	End Function

	''' <summary>
	'''   Returns the T-SQL CREATE definition of the specified message type.
	''' </summary>
	Friend Function GetServiceBrokerMessageTypeDefinition( _
		ByVal MessageTypeName As String, _
		ByVal ExecuteOnServer As TSQL.Server _
	) As ServiceBrokerGenericType
		' Strips one enclosing pair of brackets, so "[mt]" and "mt" look up the same key.
		If MessageTypeName.StartsWith("[") And MessageTypeName.EndsWith("]") Then
			MessageTypeName = MessageTypeName.Substring(1, MessageTypeName.Length - 2)
		End If

		' Keys are stored lower-cased when the comparison is case-insensitive, so the name must be
		' folded the same way; the dictionary indexer throws if no key matches.
		If Not Me.ComparisonIsCaseSensitive Then
			MessageTypeName = MessageTypeName.ToLowerInvariant
		End If
		Return GetServiceBrokerMessageTypeDefinitions(ExecuteOnServer)(MessageTypeName)
	End Function

	''' <summary>
	'''   Returns collection of message type definitions
	''' </summary>
	Friend Function GetServiceBrokerMessageTypeDefinitions( _
		ByVal ExecuteOnServer As TSQL.Server _
	) As Dictionary(Of String, ServiceBrokerGenericType)
		' An empty filter means every user message type is read.
		Return GetServiceBrokerMessageTypeDefinitions(ExecuteOnServer, New List(Of String))
	End Function

	''' <summary>
	'''   Returns a collection of message type definitions.
	''' </summary>
	''' <param name="Filter">Only message types that are in this list will be returned.</param>
	Friend Function GetServiceBrokerMessageTypeDefinitions( _
		ByVal Server As TSQL.Server, _
		ByVal Filter As List(Of String) _
	) As Dictionary(Of String, ServiceBrokerGenericType)
		' known to be a bit slow where there are many MTs.
		Dim ors As SqlDataReader = Nothing
		Dim ErrMsg = String.Empty
		Try
			Dim colDefinitions As Dictionary(Of String, ServiceBrokerGenericType)
			' A populated cache for the chosen server is returned as is, before #a is built or
			' Filter is looked at.
			If Server = TSQL.Server.Source Then
				If g_colServiceBrokerMessageTypesSource.Count <> 0 Then
					Return g_colServiceBrokerMessageTypesSource
				End If
			Else
				If g_colServiceBrokerMessageTypesTarget.Count <> 0 Then
					Return g_colServiceBrokerMessageTypesTarget
				End If
			End If

			' collection returns to be populated
			colDefinitions = New Dictionary(Of String, ServiceBrokerGenericType)
			Dim ect As Integer
			Dim SQL As StringBuilder = Nothing
			Dim oMessageType As New ServiceBrokerGenericType
			SQL = New StringBuilder

			' copy records to a temp table, making it faster
			' at source, this brings the methods execution from 30 sec to 20 secs where there are
			' approx 2000 mts. The multiplication factor is non-linear so it is prudent
			' leave this optimisation in for moderately large servers.
			If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg) Then Throw New System.Exception(ErrMsg)
			' Built-in system message types and DEFAULT are left out, so #a holds only
			' user-defined names; the count from the second statement tells whether any exist.
			SQL.Append("select name into #a from sys.service_message_types where name not like 'http://schemas.microsoft.com/SQL/%' and name<>'DEFAULT'")
			SQL.AppendLine()
			SQL.Append("select count(*) from #a")
			If Not mvarTSQL.ExecuteWithRs(Server, SQL.ToString(), ErrMsg, ors) Then Throw New System.Exception(ErrMsg)
			ors.Read()
			ect = CType(ors(0), System.Int32)
			ors.Close()
			' A non-empty Filter always rebuilds #a from Filter alone.
			If Filter.Count <> 0 Then
				If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg) Then Throw New System.Exception(ErrMsg)
				' The impossible predicate creates an empty #a with the same name column type as
				' the catalog view, ready for the batched inserts.
				If Not mvarTSQL.ExecuteNoRs(Server, "select name into #a from sys.service_message_types where 1=2", ErrMsg) Then Throw New System.Exception(ErrMsg)
				ect = 0
				SQL.Length = 0
				' Names are sent as one INSERT with a chain of UNION ALL selects per batch, with
				' quotes doubled. The batch is flushed at 1000 rows: 2500 names go out as 1000,
				' 1000 and 500.
				For Each strname As String In Filter
					If ect = 0 Then
						SQL.Append("insert into #a([name])")
					Else
						SQL.Append(" union all")
					End If
					SQL.Append(" select N'" & strname.Replace("'", "''") & "'")
					ect += 1

					If ect = 1000 Then
						If Not mvarTSQL.ExecuteNoRs(Server, SQL.ToString(), ErrMsg) Then Throw New System.Exception(ErrMsg)
						SQL.Length = 0
						ect = 0
					End If
				Next
				If SQL.Length <> 0 Then
					If Not mvarTSQL.ExecuteNoRs(Server, SQL.ToString(), ErrMsg) Then Throw New System.Exception(ErrMsg)
				End If
				' Resetting ect to the filter size makes the lookup run even when the last batch
				' was flushed exactly at 1000 and ect had dropped back to zero.
				ect = Filter.Count
			End If

			If ect <> 0 Then
				' The unique index speeds the join; duplicate names in Filter make it fail, and
				' the failure is thrown.
				If Not mvarTSQL.ExecuteNoRs(Server, "create unique clustered index ix on #a([name])", ErrMsg) Then Throw New System.Exception(ErrMsg)
				' The left joins keep message types with no owner or no XML schema collection,
				' which then yield DBNull auth and xml_name.
				If Not mvarTSQL.ExecuteWithRs( _
					Server,
					"select smt.[name],auth=dp.[name],smt.validation,xml_schema=schema_name(xsc.[schema_id]),xml_name=xsc.[name] from sys.service_message_types smt " & _
					"left join sys.database_principals dp on dp.principal_id=smt.principal_id left join sys.xml_schema_collections xsc on xsc.xml_collection_id = smt.xml_collection_id " & _
					"join #a on #a.name=smt.name",
					ErrMsg, ors) Then _
						Throw New System.Exception(ErrMsg)
				' create the message types
				Do While ors.Read()
					SQL.Length = 0
					oMessageType.ObjectName = CType(ors("name"), System.String)
					SQL.Append("CREATE MESSAGE TYPE [" & oMessageType.ObjectName & "]")
					If Not IsDBNull(ors("auth")) Then SQL.Append(" AUTHORIZATION [" & ors("auth") & "]")
					SQL.Append(" VALIDATION = ")
					' Trim removes any padding from the validation code. N gives NONE; X gives
					' WELL_FORMED_XML without a schema collection or VALID_XML with the
					' schema-qualified collection; any other code gives EMPTY.
					Select Case Trim(CType(ors("validation"), System.String))
						Case "N" : SQL.Append("NONE")
						Case "X"
							If IsDBNull(ors("xml_name")) Then
								SQL.Append("WELL_FORMED_XML")
							Else
								SQL.Append("VALID_XML WITH SCHEMA COLLECTION [" & ors("xml_schema") & "].[" & ors("xml_name") & "]")
							End If
						Case Else
							SQL.Append("EMPTY")
					End Select
					oMessageType.ObjectDefinition = SQL.ToString()
					oMessageType.extended_properties = New List(Of String)
					' The key follows the same case rule as the single-name lookup above.
					colDefinitions.Add( _
					  IIf(ComparisonIsCaseSensitive, oMessageType.ObjectName, oMessageType.ObjectName.ToLowerInvariant), _
					  oMessageType _
					)
				Loop
				ors.Close()

				If Server = TSQL.Server.Source Then
					' Extended properties are attached only for the source and only when the user
					' settings allow them. Each property key is folded by mvarDBIsCaseSensitive,
					' and keys with no matching definition are skipped.
					If Not g_oUserSettings.ExcludeExtendedProperties Then
						' extended properties
						Dim strObjName As String
						For Each EP In Me.GetExtendedProperties(DatabaseObjectTypes.db_ServiceBrokerMessageType, String.Empty, String.Empty, String.Empty)
							strObjName = IIf(mvarDBIsCaseSensitive, EP.Key, EP.Key.ToLowerInvariant)
							If colDefinitions.ContainsKey(strObjName) Then
								colDefinitions(strObjName).extended_properties.AddRange(EP.Value)
							End If
						Next
					End If

					' Only a non-empty source result reaches the cache. A server with no user
					' message types skips this block, so the catalog is queried again on the next
					' call.
					g_colServiceBrokerMessageTypesSource = colDefinitions
				End If
			End If ' we have message types

			Return colDefinitions
		Finally
			' Runs on both success and exception. The reader must be closed before #a can be
			' dropped on the same connection, and the drop result is not checked.
			If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
			mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg)
		End Try
	End Function
#End Region

#Region "Service Broker"
	''' <summary>
	'''   Returns a T-SQL command to create a specific ROUTE object.
	''' </summary>
	Friend Function GetServiceBrokerRouteDefinition( _
		ByVal ExecuteOnServer As TSQL.Server, _
		ByVal RouteName As String _
	) As ServiceBrokerRoute
		' The single route is read through the filtered overload with a one-name filter. Item(0)
		' throws when no route of that name exists.
		Dim f As New List(Of String)

		If RouteName.StartsWith("[") And RouteName.EndsWith("]") Then
			RouteName = RouteName.Substring(1, RouteName.Length - 2)
		End If

		f.Add(RouteName)

		With New List(Of ServiceBrokerRoute)(Me.GetServiceBrokerRouteDefinitions(ExecuteOnServer, f).Values)
			Return .Item(0)
		End With
	End Function

	''' <summary>
	'''   Returns T-SQL to create all ROUTE objects.
	''' </summary>
	Friend Sub GetServiceBrokerRouteDefinitions( _
		ByVal ExecuteOnServer As TSQL.Server, _
		ByRef colDefinitions As Collection _
	)
		Dim rtr As ServiceBrokerRoute
		colDefinitions = New Collection
		' Passing an empty filter reads all routes. The Collection is keyed by route name, so a
		' duplicate key would raise from Collection.Add.
		For Each rtr In Me.GetServiceBrokerRouteDefinitions(ExecuteOnServer, New List(Of String)).Values
			colDefinitions.Add(rtr, rtr.ObjectName, Nothing, Nothing)
		Next
	End Sub

	''' <summary>
	'''   Returns a T-SQL creation command for the specified ROUTEs.
	''' </summary>
	Friend Function GetServiceBrokerRouteDefinitions( _
		ByVal ExecuteOnServer As TSQL.Server, _
		ByVal Filter As List(Of String) _
	) As Dictionary(Of String, ServiceBrokerRoute)
		Dim oRoute As New ServiceBrokerRoute
		Dim ors As SqlDataReader = Nothing
		Dim Msg As String
		Dim SQL As New System.Text.StringBuilder
		Dim ect As Integer
		Dim colDefinitions As New Dictionary(Of String, ServiceBrokerRoute)
		Dim strCommaSeperator As String
		Dim ErrMsg = String.Empty

		Try
			If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg) Then Throw New System.Exception(ErrMsg)
			' Unlike message types, no routes are excluded here, so system routes such as
			' AutoCreatedLocal are also scripted.
			SQL.Append("select [name] into #a from sys.routes")
			SQL.AppendLine()
			SQL.Append("select count(*) from #a")
			If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, SQL.ToString(), ErrMsg, ors) Then Throw New System.Exception(ErrMsg)
			ors.Read()
			ect = CType(ors(0), System.Int32)
			ors.Close()
			' A non-empty filter always rebuilds #a from Filter. The route query below runs whatever
			' count the batching leaves in ect.
			If Filter.Count <> 0 Then
				If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg) Then Throw New System.Exception(ErrMsg)
				If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "select name into #a from sys.routes where 1=2", ErrMsg) Then Throw New System.Exception(ErrMsg)
				ect = 0
				SQL.Length = 0
				For Each strname As String In Filter
					If ect = 0 Then
						SQL.Append("insert into #a([name])")
					Else
						SQL.Append(" union all")
					End If
					SQL.Append(" select N'" & strname.Replace("'", "''") & "'")
					ect += 1

					If ect = 1000 Then
						If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, SQL.ToString(), ErrMsg) Then Throw New System.Exception(ErrMsg)
						SQL.Length = 0
						ect = 0
					End If
				Next
				If SQL.Length <> 0 Then
					If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, SQL.ToString(), ErrMsg) Then Throw New System.Exception(ErrMsg)
				End If
			End If
			With SQL
				.Length = 0
				.Append("select")
				.Append(" r_name = sr.[name]")
				.Append(",auth=dp.[name]")
				.Append(",sr.remote_service_name")
				.Append(",sr.broker_instance")
				' Style 126 renders the expiry as ISO 8601 text with a T between date and time.
				' The smalldatetime conversion first rounds it to the minute.
				.Append(",lifetime=convert(varchar,convert(smalldatetime,sr.lifetime),126)")
				.Append(",sr.address")
				.Append(",sr.mirror_address")
				' The server decides expiry against its own UTC clock, so the flag does not depend
				' on the client clock.
				.Append(",HasExpired = case when sr.lifetime < getutcdate() then 1 else 0 end")
				.Append(" from")
				.Append(" sys.routes sr")
				.Append(" join #a on #a.name=sr.name")
				.Append(" left join sys.database_principals dp on dp.principal_id=sr.principal_id")
				If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, .ToString(), ErrMsg, ors) Then Throw New System.Exception(ErrMsg)
				' No matching routes leaves the Try early; Finally still drops #a and an empty
				' dictionary is returned.
				If Not ors.HasRows Then Exit Try
				Do While ors.Read()
					.Length = 0
					strCommaSeperator = String.Empty
					' Msg holds the WITH line until the first present option writes it, and
					' strCommaSeperator stays empty until then. A route with only an address thus
					' produces WITH followed by ADDRESS = '...' with no leading comma.
					Msg = vbTab & "WITH" & vbNewLine
					oRoute.ObjectName = CType(ors("r_name"), System.String)
					.Append("CREATE ROUTE [" & oRoute.ObjectName & "]" & vbNewLine)
					If Not IsDBNull(ors("auth")) Then
						.Append(vbTab & "AUTHORIZATION [" & ors("auth") & "]" & vbNewLine)
						oRoute.AUTHORIZATION = CType(ors("auth"), System.String)
					Else
						oRoute.AUTHORIZATION = String.Empty
					End If
					If Not IsDBNull(ors("remote_service_name")) Then
						If Msg.Length <> 0 Then .Append(Msg) : Msg = String.Empty
						.Append(vbTab & vbTab & "SERVICE_NAME = '" & ors("remote_service_name") & "'" & vbNewLine)
						strCommaSeperator = ","
						oRoute.SERVICE_NAME = ors("remote_service_name").ToString()
					Else
						oRoute.SERVICE_NAME = Nothing
					End If
					If Not IsDBNull(ors("broker_instance")) Then
						If Msg.Length <> 0 Then .Append(Msg) : Msg = String.Empty
						.Append(vbTab & vbTab & strCommaSeperator & "BROKER_INSTANCE = '" & ors("broker_instance") & "'" & vbNewLine)
						strCommaSeperator = ","
						oRoute.BROKER_INSTANCE = ors("broker_instance").ToString()
					Else
						oRoute.BROKER_INSTANCE = String.Empty
					End If
					If Not IsDBNull(ors("address")) Then
						If Msg.Length <> 0 Then .Append(Msg) : Msg = String.Empty
						.Append(vbTab & vbTab & strCommaSeperator & "ADDRESS = '" & ors("address") & "'" & vbNewLine)
						strCommaSeperator = ","
						oRoute.ADDRESS = CType(ors("address"), System.String)
					Else
						oRoute.ADDRESS = String.Empty
					End If
					If Not IsDBNull(ors("mirror_address")) Then
						If Msg.Length <> 0 Then .Append(Msg)
						.Append(vbTab & vbTab & strCommaSeperator & "MIRROR_ADDRESS = '" & ors("mirror_address") & "'" & vbNewLine)
						oRoute.MIRROR_ADDRESS = CType(ors("mirror_address"), System.String)
					Else
						oRoute.MIRROR_ADDRESS = String.Empty
					End If
					oRoute.HasExpired = CType(ors("HasExpired"), System.Boolean)
					' LIFETIME is scripted as a separate ALTER ROUTE because the catalog keeps an
					' expiry time while the statement takes seconds. The script computes the
					' remaining seconds when it runs and, if they are zero or negative, uses 1
					' second so the route expires at once.
					If Not IsDBNull(ors("lifetime")) Then
						.AppendLine()
						' Replacing T with a space only affects this readable comment; the
						' DATEDIFF below uses the raw ISO text.
						.Append("-- The ROUTE expires on the " & Replace(CType(ors("lifetime"), System.String), "T", " ") & vbNewLine)
						.Append("-- The LIFETIME value for the ROUTE must be set seperately as" & vbNewLine)
						.Append("-- it is set in seconds which is stored as an expiry date." & vbNewLine)
						.Append("-- Negative or zero values cannot be used so the logic below" & vbNewLine)
						.Append("-- determines whether or not the ROUTE has expired and sets it accordingly." & vbNewLine)
						.AppendLine()
						.Append("DECLARE @SQL NVARCHAR(300),@TTL INT" & vbNewLine)
						.AppendLine()
						.Append("SET @TTL = DATEDIFF(SECOND,GETUTCDATE(),'" & ors("lifetime") & "')" & vbNewLine)
						.AppendLine()
						.Append("IF @TTL > 0 BEGIN" & vbNewLine)
						.Append(vbTab & "SET @SQL = 'ALTER ROUTE [" & oRoute.ObjectName & "] WITH LIFETIME = ' + CONVERT(NVARCHAR(30),@TTL)" & vbNewLine)
						.Append("END" & vbNewLine)
						.Append("ELSE BEGIN" & vbNewLine)
						.Append(vbTab & "SET @SQL = 'ALTER ROUTE [" & oRoute.ObjectName & "] WITH LIFETIME = 1' -- expire immediately" & vbNewLine)
						.Append("END")
						.AppendLine()
						.AppendLine()
						.Append("EXEC(@SQL)")
						.AppendLine()
						oRoute.LIFETIME = ors("lifetime").ToString()
					Else
						oRoute.LIFETIME = String.Empty
					End If

					oRoute.ObjectDefinition = SQL.ToString()
					colDefinitions.Add(oRoute.ObjectName, oRoute)
				Loop
				ors.Close()
			End With
		Finally
			If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
			mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg)
		End Try
		Return colDefinitions
	End Function

	''' <summary>
	''' A null or empty ContractName yields an empty filter and therefore every contract; otherwise
	''' only that one is returned. Results are copied into a Collection keyed by contract name.
	''' </summary>
	Friend Sub GetServiceBrokerContractDefinitions( _
	  ByVal ContractName As String, _
	  ByVal ExecuteOnServer As TSQL.Server, _
	  ByRef colDefinitions As Collection _
	)
		' See the overloads for more information.
		Dim leFilter As New List(Of String)
		Dim dics As Dictionary(Of String, ServiceBrokerGenericType)
		colDefinitions = New Collection

		If Not String.IsNullOrEmpty(ContractName) Then
			leFilter.Add(ContractName)
		End If
		dics = Me.GetServiceBrokerContractDefinitions(ExecuteOnServer, leFilter)
		For Each sbg As KeyValuePair(Of String, ServiceBrokerGenericType) In dics
			colDefinitions.Add(sbg.Value, sbg.Key, Nothing, Nothing)
		Next
	End Sub

	Friend Function GetServiceBrokerContractDefinitions( _
	  ByVal ExecuteOnServer As TSQL.Server, _
	  ByVal Filter As List(Of String) _
	) As Dictionary(Of String, ServiceBrokerGenericType)
		Dim ors As SqlDataReader = Nothing
		Dim ErrMsg As String = String.Empty
		Dim ect As Integer
		Dim newval As String
		Dim colDefinitions As New Dictionary(Of String, ServiceBrokerGenericType)

		Try
			Dim oContract As New ServiceBrokerGenericType
			Dim SQL As New StringBuilder

			' copy records to a temp table making it faster
			' at source, this brings the method's execution from 1.5 sec to 0.3 secs where there are
			' 2000 contracts. The multiplication factor is non-linear so it is prudent
			' to leave this optimisation in for moderately large servers.
			If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg) Then Throw New System.Exception(ErrMsg)
			' All contracts are copied, system ones included. A non-empty Filter replaces #a with
			' the filter names, sent in the same 1000-row batches used for message types.
			SQL.Append("select [name] into #a from sys.service_contracts")
			SQL.AppendLine()
			SQL.Append("select count(*) from #a")
			If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, SQL.ToString(), ErrMsg, ors) Then Throw New System.Exception(ErrMsg)
			ors.Read()
			ect = CType(ors(0), System.Int32)
			ors.Close()
			If Filter.Count <> 0 Then
				If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg) Then Throw New System.Exception(ErrMsg)
				If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "select name into #a from sys.service_contracts where 1=2", ErrMsg) Then Throw New System.Exception(ErrMsg)
				ect = 0
				SQL.Length = 0
				For Each struid As String In Filter
					If ect = 0 Then
						SQL.Append("insert into #a([name])")
					Else
						SQL.Append(" union all")
					End If
					SQL.Append(" select N'" & struid.Replace("'", "''") & "'")
					ect += 1

					If ect = 1000 Then
						If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, SQL.ToString(), ErrMsg) Then Throw New System.Exception(ErrMsg)
						SQL.Length = 0
						ect = 0
					End If
				Next
				If SQL.Length <> 0 Then
					If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, SQL.ToString(), ErrMsg) Then Throw New System.Exception(ErrMsg)
				End If
			End If
			With SQL
				.Length = 0
				.Append("select")
				.Append(" contract=sc.[name]")
				.Append(",auth=dp.[name]")
				.Append(",msgtyp=smt.[name]")
				.Append(",scm.is_sent_by_initiator")
				.Append(",scm.is_sent_by_target")
				.Append(" from")
				.Append(" sys.service_contracts sc")
				.Append(" join #a on #a.name=sc.name")
				' The inner joins drop any contract that lacks a principal row or has no message
				' type usages.
				.Append(" join sys.database_principals dp on dp.principal_id=sc.principal_id")
				.Append(" join sys.service_contract_message_usages scm on scm.service_contract_id=sc.service_contract_id")
				.Append(" join sys.service_message_types smt on smt.message_type_id=scm.message_type_id")
				' Ordering by contract keeps each contract's rows together, so a change of name
				' marks the end of the previous definition.
				.Append(" order by contract,msgtyp")
				If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, .ToString(), ErrMsg, ors) Then Throw New System.Exception(ErrMsg)
				If Not ors.HasRows Then Exit Try
				Do While ors.Read()
					newval = CType(ors("contract"), System.String)
					If oContract.ObjectName <> newval Then
						' On a new contract name, the previous definition is closed with a
						' parenthesis and stored before the builder is reset. On the first row
						' ObjectName is empty, Len returns 0 and nothing is stored.
						If Len(oContract.ObjectName) <> 0 Then .Append(Environment.NewLine & ")") : oContract.ObjectDefinition = SQL.ToString() : colDefinitions.Add(oContract.ObjectName, oContract)
						oContract.ObjectName = newval : .Length = 0 : .Append("CREATE CONTRACT [" & oContract.ObjectName & "]")
						If Not IsDBNull(ors("auth")) Then .Append(" AUTHORIZATION [" & ors("auth") & "]")
						.Append(vbNewLine & "(" & vbNewLine & vbTab & "[" & ors("msgtyp") & "] SENT BY ")
						' Option Strict Off lets the bit columns be combined with And and tested
						' directly. Both flags give ANY, initiator only gives INITIATOR, and any
						' other case gives TARGET.
						If ors("is_sent_by_initiator") And ors("is_sent_by_target") Then
							.Append("ANY")
						ElseIf ors("is_sent_by_initiator") Then
							.Append("INITIATOR")
						Else
							.Append("TARGET")
						End If
					Else
						' Later rows for the same contract append a comma-separated line. A
						' contract C with message types A (initiator only) and B (both) produces
						' CREATE CONTRACT [C] ... ( [A] SENT BY INITIATOR, [B] SENT BY ANY ).
						.Append("," & Environment.NewLine & vbTab & "[" & ors("msgtyp") & "] SENT BY ")
						If ors("is_sent_by_initiator") And ors("is_sent_by_target") Then
							.Append("ANY")
						ElseIf ors("is_sent_by_initiator") Then
							.Append("INITIATOR")
						Else
							.Append("TARGET")
						End If
					End If
				Loop
				ors.Close()
				' The loop only stores a contract when the next one begins, so the last contract
				' is closed and stored here.
				.Append(Environment.NewLine & ")")
				oContract.ObjectDefinition = SQL.ToString()
				colDefinitions.Add(oContract.ObjectName, oContract)
			End With
		Finally
			If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
			mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg)
		End Try
		Return colDefinitions
	End Function

	''' <summary>
	'''   Returns a T-SQL command to create a specific SERVICE object.
	''' </summary>
	Friend Function GetServiceBrokerServiceDefinition( _
		ByVal ExecuteOnServer As TSQL.Server, _
		ByVal ServiceName As String _
	) As ServiceBrokerService
		' The service name is stripped of one bracket pair and used as a one-name filter. Item(0)
		' throws when nothing matches.
		Dim f As New List(Of String)

		If ServiceName.StartsWith("[") And ServiceName.EndsWith("]") Then
			ServiceName = ServiceName.Substring(1, ServiceName.Length - 2)
		End If

		f.Add(ServiceName)

		With New List(Of ServiceBrokerService)(Me.GetServiceBrokerServiceDefinitions(ExecuteOnServer, f).Values)
			Return .Item(0)
		End With
	End Function

	''' <summary>
	'''   Returns T-SQL to create all SERVICE objects.
	''' </summary>
	Friend Sub GetServiceBrokerServiceDefinitions( _
	  ByVal ExecuteOnServer As TSQL.Server, _
	  ByRef colDefinitions As Collection _
	)
		Dim srv As ServiceBrokerService
		colDefinitions = New Collection
		' An empty filter reads every service. Each one is added to the Collection keyed by its
		' ObjectName.
		For Each srv In Me.GetServiceBrokerServiceDefinitions(ExecuteOnServer, New List(Of String)).Values
			colDefinitions.Add(srv, srv.ObjectName, Nothing, Nothing)
		Next
	End Sub

#End Region
End Class
