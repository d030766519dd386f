' Reads Service Broker services and partition schemes from the source or target database and turns
' each into CREATE script text plus parsed parts, keyed by object name. It also returns partition
' function details from a per-server cache or by querying, and holds the query for those details.
' Each reader fills a session temp table #a with the names to keep, joins the catalog views
' against it, and folds the ordered rows into one entry per object. #a is dropped before use and
' again in Finally, so these methods must not run nested on the same connection.
' GetPartitionFunctionDefinitionsSQL also reads #a, so #a must be filled before its query runs.
#Region " Option Statements "

Option Explicit On 

#End Region

#Region " Imports "

Imports System
Imports System.Data.SqlClient
Imports System.Text
Imports Jalvaria.DBGhost.Common

#End Region

Partial Friend Class CompareDatabases

#Region " Member Variables "

#End Region

#Region " GetServiceBrokerServiceDefinitions "

    ''' <summary>
    ''' Returns one entry per Service Broker service whose name is in #a. An empty Filter keeps
    ''' every service.
    ''' </summary>
    Friend Function GetServiceBrokerServiceDefinitions( _
        ByVal ExecuteOnServer As TSQL.Server, _
        ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.ServiceBrokerService)

        Dim ms As SqlDataReader = Nothing
        Dim sql As String = String.Empty
        Dim script As String

        Dim SBS As CompAndSync.ServiceBrokerService
        Dim ObjectName As String
        Dim sb As New StringBuilder
        Dim nSchemas As Integer
        Dim hasPreviousContract As Boolean
        Dim dict As New Dictionary(Of String, CompAndSync.ServiceBrokerService)

        Try

            ' Drops any #a left in the session, because SELECT INTO fails if the table already
            ' exists.
            If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", sql) Then
                Throw New Exception(sql)
            End If

            sb.Append("select [name] into #a from sys.services")
            sb.AppendLine()
            sb.Append("select count(*) from #a")
            script = sb.ToString
            If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, script, sql, ms) Then
                Throw New Exception(sql)
            End If
            ' Reads the count row only to move the reader past it. The count is replaced once a
            ' filter is applied.
            ms.Read()
            nSchemas = CType(ms(0), Integer)
            ms.Close()

            ' When the filter is empty, #a keeps all
            ' names. Otherwise #a is rebuilt from the filter alone.
            If Filter.Count Then

                If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", sql) Then
                    Throw New Exception(sql)
                End If

                ' WHERE 1=2 creates an empty #a with the same name column type as the catalog
                ' view.
                script = "select name into #a from sys.services where 1=2"
                If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, script, sql) Then
                    Throw New Exception(sql)
                End If

                nSchemas = 0
                sb.Length = 0

                ' Each name is escaped by doubling quotes, so a'b becomes N'a''b'. Names are sent
                ' as one INSERT per 1000. For example, 2500 names give two full batches inside the
                ' loop and a last batch of 500 after it.
                For Each SchemaName As String In Filter
                    If nSchemas = 0 Then
                        sb.Append("insert into #a([name])")
                    Else
                        sb.Append(" union all")
                    End If

                    sb.Append(" select N'" & SchemaName.Replace("'", "''") & "'")

                    nSchemas += 1

                    If nSchemas = 1000 Then

                        script = sb.ToString
                        If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, script, sql) Then
                            Throw New Exception(sql)
                        End If

                        sb.Length = 0
                        nSchemas = 0

                    End If

                Next

                ' Sends the final partial batch. This is skipped when the name count is an exact
                ' multiple of 1000.
                If sb.Length Then

                    script = sb.ToString
                    If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, script, sql) Then
                        Throw New Exception(sql)
                    End If

                End If

            End If

            ' Inner joins to #a and the queue keep only listed services that have a queue. The
            ' left joins keep a service with no contracts as one row with a null c_name. Sorting
            ' by srv_name then c_name keeps each service's rows together.
            With sb
                .Length = 0
                .Append("select")
                .Append(" srv_name = srv.[name]")
                .Append(",auth=dp.[name]")
                .Append(",q_schema=schema_name(sq.[schema_id])")
                .Append(",q_name=sq.[name]")
                .Append(",c_name=sc.[name]")
                .Append(" from")
                .Append(" sys.services srv")
                .Append(" join #a on #a.name=srv.name")
                .Append(" left join sys.database_principals dp on dp.principal_id=srv.principal_id")
                .Append(" join sys.service_queues sq on sq.[object_id]=srv.service_queue_id")
                .Append(" left join sys.service_contract_usages scu on scu.service_id=srv.service_id")
                .Append(" left join sys.service_contracts sc on sc.service_contract_id=scu.service_contract_id")
                .Append(" order by srv_name,c_name")

                If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, .ToString, sql, ms) Then
                    Throw New Exception(sql)
                End If

                ' With no rows, Exit Try still runs Finally and returns an empty dictionary.
                If ms.HasRows = False Then Exit Try

                While ms.Read

                    ObjectName = CType(ms("srv_name"), String)

                    ' A change of srv_name closes the service being built (adding its closing
                    ' parenthesis if any contract was written), stores it, and starts the next
                    ' one. Later rows with the same name only add contracts.
                    If SBS.ObjectName <> ObjectName Then

                        If Len(SBS.ObjectName) Then
                            If hasPreviousContract Then .Append(vbTab & ")")
                            SBS.ObjectDefinition = .ToString
                            dict.Add(SBS.ObjectName, SBS)
                        End If

                        hasPreviousContract = False

                        SBS.ObjectName = ObjectName
                        .Length = 0
                        ' Builds the script line by line. For example: CREATE SERVICE [S], a tab
                        ' plus AUTHORIZATION [dbo], a tab plus ON QUEUE [dbo].[Q], then an open
                        ' parenthesis, [C1], ,[C2], and a final closing parenthesis.
                        .Append("CREATE SERVICE [" & SBS.ObjectName & "]" & vbCrLf)
                        If Not IsDBNull(ms("auth")) Then
                            .Append(vbTab & "AUTHORIZATION [" & ms("auth") & "]" & vbCrLf)
                            SBS.AUTHORIZATION = CType(ms("auth"), String)
                        Else
                            SBS.AUTHORIZATION = String.Empty
                        End If
                        .Append(vbTab & "ON QUEUE [" & ms("q_schema") & "].[" & ms("q_name") & "]" & vbCrLf)
                        SBS.Queue = "[" & ms("q_schema") & "].[" & ms("q_name") & "]"

                        ' Contracts restarts as a single slot. It holds the empty string when the
                        ' service has no contract.
                        ReDim SBS.Contracts(0)

                        If Not IsDBNull(ms("c_name")) Then

                            hasPreviousContract = True

                            SBS.HasContracts = True

                            .Append(vbTab & "(" & vbCrLf)
                            .Append(vbTab & vbTab & "[" & ms("c_name") & "]" & vbCrLf)
                            SBS.Contracts(0) = CType(ms("c_name"), String)

                        Else

                            SBS.HasContracts = False
                            SBS.Contracts(0) = String.Empty

                        End If

                    Else

                        ' Here the row is a further contract of the same service, so it gets a
                        ' leading comma and the array grows by one.
                        .Append(vbTab & vbTab & ",[" & ms("c_name") & "]" & vbCrLf)

                        ReDim Preserve SBS.Contracts(UBound(SBS.Contracts) + 1)
                        SBS.Contracts(UBound(SBS.Contracts)) = CType(ms("c_name"), String)

                    End If

                End While

                ms.Close()

                ' Stores the last service, which no name change follows.
                If hasPreviousContract Then .Append(vbTab & ")")
                SBS.ObjectDefinition = .ToString
                dict.Add(SBS.ObjectName, SBS)

            End With

        Finally
            ' Closes the reader and drops #a whether the method succeeded or failed. Errors from
            ' the drop are ignored here.
            If Not ms Is Nothing AndAlso Not ms.IsClosed Then ms.Close()
            mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", sql)
        End Try

        Return dict

    End Function

#End Region

#Region " GetPartitionSchemeDefinitions "

    ''' <summary>
    ''' Wraps the dictionary version in a new Collection keyed by scheme name. A name of [ps1] is
    ''' filtered as ps1, and an empty name gives an empty filter, which returns every scheme.
    ''' </summary>
    Friend Sub GetPartitionSchemeDefinitions( _
        ByVal PartitionSchemeName As String, _
        ByVal ExecuteOnServer As TSQL.Server, _
        ByRef colDefinitions As Collection)

        Dim filter As New List(Of String)
        colDefinitions = New Collection

        If Len(PartitionSchemeName) Then
            If PartitionSchemeName.StartsWith("["c) And PartitionSchemeName.EndsWith("]"c) Then
                PartitionSchemeName = PartitionSchemeName.Substring(1, PartitionSchemeName.Length - 2)
            End If
            filter.Add(PartitionSchemeName)
        End If

        Dim dict As Dictionary(Of String, CompAndSync.PartitionSchemeProperties) = GetPartitionSchemeDefinitions(ExecuteOnServer, filter)
        For Each kvp As KeyValuePair(Of String, CompAndSync.PartitionSchemeProperties) In dict
            colDefinitions.Add(kvp.Value, kvp.Key, Nothing, Nothing)
        Next

    End Sub

    ''' <summary>
    ''' Returns one entry per partition scheme in #a, with its function, its filegroups in order and
    ''' a CREATE PARTITION SCHEME script. #a is filled in the same way as for services.
    ''' </summary>
    Friend Function GetPartitionSchemeDefinitions( _
        ByVal ExecuteOnServer As TSQL.Server, _
        ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.PartitionSchemeProperties)

        Dim ms As SqlDataReader = Nothing
        Dim sql As String = String.Empty
        Dim script As String

        Dim PartitionSchemeProperties As CompAndSync.PartitionSchemeProperties
        Dim separator As String
        Dim sb As New StringBuilder
        Dim nSchemas As Integer
        Dim dict As New Dictionary(Of String, CompAndSync.PartitionSchemeProperties)

        Try

            If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", sql) Then
                Throw New Exception(sql)
            End If

            sb.Append("select [name] into #a from sys.partition_schemes")
            sb.AppendLine()
            sb.Append("select count(*) from #a")
            script = sb.ToString
            If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, script, sql, ms) Then
                Throw New Exception(sql)
            End If
            ms.Read()
            nSchemas = CType(ms(0), Integer)
            ms.Close()

            If Filter.Count Then

                If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", sql) Then
                    Throw New Exception(sql)
                End If

                script = "select name into #a from sys.partition_schemes where 1=2"
                If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, script, sql) Then
                    Throw New Exception(sql)
                End If

                nSchemas = 0
                sb.Length = 0

                For Each SchemaName As String In Filter
                    If nSchemas = 0 Then
                        sb.Append("insert into #a([name])")
                    Else
                        sb.Append(" union all")
                    End If

                    sb.Append(" select N'" & SchemaName.Replace("'", "''") & "'")

                    nSchemas += 1

                    If nSchemas = 1000 Then

                        script = sb.ToString
                        If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, script, sql) Then
                            Throw New Exception(sql)
                        End If

                        sb.Length = 0
                        nSchemas = 0

                    End If

                Next

                If sb.Length Then

                    script = sb.ToString
                    If Not mvarTSQL.ExecuteNoRs(ExecuteOnServer, script, sql) Then
                        Throw New Exception(sql)
                    End If

                End If

            End If

            ' Sorting by destination_id lists filegroups in partition order, which the TO list
            ' needs. The inner joins drop a scheme that has no destination rows.
            With sb

                .Length = 0
                .Append("select")
                .Append(" s_name=ps.[name],f_name=pf.[name],fg=ds.[name]")
                .Append(" from")
                .Append(" sys.partition_schemes ps")
                .Append(" join #a on #a.name = ps.name")
                .Append(" join sys.partition_functions pf on pf.function_id = ps.function_id")
                .Append(" join sys.destination_data_spaces dds on dds.partition_scheme_id=ps.data_space_id")
                .Append(" join sys.data_spaces ds on dds.data_space_id=ds.data_space_id")
                .Append(" order by s_name,dds.destination_id")

                If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, .ToString, sql, ms) Then
                    Throw New Exception(sql)
                End If

                If ms.HasRows = False Then
                    Exit Try
                End If

            End With

            While ms.Read

                ' A new scheme name closes the previous statement with a parenthesis and stores
                ' it. For example, scheme P on function F with FG1 and FG2 gives CREATE PARTITION
                ' SCHEME [P] AS PARTITION [F] TO, an open parenthesis, a tab plus [FG1], a tab
                ' plus ,[FG2], and a closing parenthesis.
                If PartitionSchemeProperties.PartitionSchemeName <> ms("s_name") Then

                    If Not String.IsNullOrEmpty(PartitionSchemeProperties.PartitionSchemeName) Then
                        PartitionSchemeProperties.CreateStatement &= ")"
                        dict.Add(PartitionSchemeProperties.PartitionSchemeName, PartitionSchemeProperties)
                    End If

                    PartitionSchemeProperties.PartitionSchemeName = CType(ms("s_name"), String)
                    PartitionSchemeProperties.PartitionFunctionName = CType(ms("f_name"), String)
                    PartitionSchemeProperties.FileGroups = New Collection

                    PartitionSchemeProperties.CreateStatement = _
                        "CREATE PARTITION SCHEME [" & PartitionSchemeProperties.PartitionSchemeName & _
                        "] AS PARTITION [" & PartitionSchemeProperties.PartitionFunctionName & "] TO" & vbCrLf & _
                        "(" & vbCrLf
                    ' The first filegroup of a scheme has no comma, and every later one is
                    ' prefixed with a comma.
                    separator = String.Empty

                Else

                    separator = ","

                End If

                PartitionSchemeProperties.CreateStatement &= vbTab & separator & "[" & ms("fg") & "]" & vbCrLf
                PartitionSchemeProperties.FileGroups.Add(ms("fg"))

            End While

            ' Closes and stores the last scheme, which no name change follows.
            PartitionSchemeProperties.CreateStatement &= ")"
            dict.Add(PartitionSchemeProperties.PartitionSchemeName, PartitionSchemeProperties)

        Finally
            If Not ms Is Nothing AndAlso Not ms.IsClosed Then ms.Close()
            mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", sql)
        End Try

        Return dict

    End Function

#End Region

#Region " GetPartitionFunctionDefinition "

    ''' <summary>
    ''' Strips one pair of outer brackets, then looks in the source cache when the server is Source
    ''' and in the target cache for any other server value. On a cache miss it queries that one name
    ''' and returns the first result. If nothing matches, the list is empty and indexing it throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Friend Function GetPartitionFunctionDefinition( _
        ByVal ExecuteOnServer As TSQL.Server, _
        ByVal PartitionFunctionName As String _
    ) As CompAndSync.PartitionFunctionProperties

        If PartitionFunctionName.StartsWith("["c) And PartitionFunctionName.EndsWith("]"c) Then
            PartitionFunctionName = PartitionFunctionName.Substring(1, PartitionFunctionName.Length - 2)
        End If

        If ExecuteOnServer = TSQL.Server.Source Then
            If Not g_colPartitionFunctionsSource Is Nothing AndAlso _
                g_colPartitionFunctionsSource.Contains(PartitionFunctionName) Then
                Return CType(g_colPartitionFunctionsSource(PartitionFunctionName), CompAndSync.PartitionFunctionProperties)
            End If
        Else
            If Not g_colPartitionFunctionsTarget Is Nothing AndAlso _
                g_colPartitionFunctionsTarget.Contains(PartitionFunctionName) Then
                Return CType(g_colPartitionFunctionsTarget(PartitionFunctionName), CompAndSync.PartitionFunctionProperties)
            End If
        End If

        Dim filter As New List(Of String)
        filter.Add(PartitionFunctionName)
        Dim lst As New List(Of CompAndSync.PartitionFunctionProperties)(GetPartitionFunctionDefinitions(ExecuteOnServer, filter).Values)
        Return lst(0)

    End Function

#End Region

#Region " GetPartitionFunctionDefinitionsSQL "

    ''' <summary>
    ''' Builds the query for partition function details, limited to the names in #a. Each boundary
    ''' value is converted to binary, Unicode, ANSI, ISO 8601 date text (style 126) and numeric
    ''' text, so the caller can pick the form that suits the parameter type.
    ''' </summary>
    Private Function GetPartitionFunctionDefinitionsSQL() As String

        Dim sql As String

        ' The collation is null when it matches the database default, so only a non-default
        ' collation is reported. Matching system_type_id to user_type_id picks the built-in type
        ' row. The left join keeps a function that has no boundary values, and the ordering groups
        ' rows by function, then by parameter and boundary.
        sql = "declare @collation_name sysname " & _
            "select @collation_name=collation_name from sys.databases where database_id=db_id() " & _
            "select pf.[name],pf.boundary_value_on_right,t_name=t.[name]" & _
            ",as_varbinary=convert(varbinary(8000),prv.[value])" & _
            ",as_nvarchar=convert(nvarchar(4000),prv.[value])" & _
            ",as_varchar=convert(varchar(8000),prv.[value])" & _
            ",as_datetime=convert(varchar(30),prv.[value],126)" & _
            ",as_numeric=convert(varchar(100),prv.[value],2)" & _
            ",pp.max_length,pp.precision,pp.scale" & _
            ",collation_name=case when pp.collation_name = @collation_name then null else pp.collation_name end " & _
            "from sys.partition_functions pf " & _
            "join #a on #a.name = pf.name " & _
            "join sys.partition_parameters pp on pp.function_id = pf.function_id " & _
            "join sys.types t on t.system_type_id = pp.system_type_id and pp.system_type_id = t.user_type_id " & _
            "left join sys.partition_range_values prv on prv.function_id = pp.function_id and pp.parameter_id = prv.parameter_id " & _
            "order by pf.function_id,pp.parameter_id,prv.boundary_id"

        Return sql

    End Function

#End Region

End Class
