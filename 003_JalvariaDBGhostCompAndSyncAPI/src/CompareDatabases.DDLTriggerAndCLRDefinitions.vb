' Reads trigger definitions from the SQL Server catalog views and turns them into script text that
' the comparison can work with. GetDDLTriggerDefinitions loads database-level triggers into a
' dictionary keyed by name. It applies an optional name filter, fills in the event lists of CLR
' triggers, records trigger-order statements and, for the source, adds extended properties and
' caches the result. GetCLRTriggerDefinitions rebuilds CREATE scripts for table-level CLR triggers
' into a Collection. GetCLRSPDefinition looks up one CLR stored procedure's text through
' GetCLRSPDefinitions.
#Region " Imports "

Imports System.Data.SqlClient
Imports System.Text
Imports Jalvaria.DBGhost.Common
Imports Microsoft.VisualBasic.Strings
Imports Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync

#End Region

Partial Friend Class CompareDatabases

#Region " Member variables "

#End Region

#Region " Additional Functions "

    ''' <summary>
    ''' Get DDL Trigger definitions
    ''' </summary>
    ''' <param name="Server">Server of the database to be connected to</param>
    ''' <param name="Filter">DDL Trigger names filter</param>
    ''' <returns>A dictionary of trigger definitions</returns>
    Friend Function GetDDLTriggerDefinitions(ByVal Server As TSQL.Server, ByVal Filter As List(Of String)) As Dictionary(Of String, DDLTriggerProperties)

        Dim oRs As SqlDataReader = Nothing
        Dim sError As String = String.Empty
        Dim sSQL As String
        Dim dType As String
        Dim dName As String

        Dim tmpStr As New StringBuilder
        ' A single properties value is reused for every trigger read below, so each branch sets
        ' every member before the value is stored.
        Dim o As New DDLTriggerProperties

        Dim dic As Dictionary(Of String, DDLTriggerProperties)
        Dim WantLoad As Boolean

        Dim dicDDLNeedsSettingFirst As Dictionary(Of String, String)
        Dim dicFilter As Dictionary(Of String, Integer)
        Dim ServerEdition As TSQL.ServerEdition

        ' The edition decides the whole strategy. Azure filters rows in memory through dicFilter,
        ' while other editions filter on the server through the temp table #a.
        ServerEdition = IIf(Server = TSQL.Server.Source, mvarServerSourceEdition, mvarServerTargetEdition)

        Try

            'Get from cache if possible
            If Server = TSQL.Server.Source Then
                ' A cache counts as usable only when it has entries, so a database with no DDL
                ' triggers is queried again on every call.
                If g_dicDDLTriggerSource.Count Then
                    GetDDLTriggerDefinitions = g_dicDDLTriggerSource
                    Exit Function
                End If
            Else
                If g_dicDDLTriggerTarget.Count Then
                    GetDDLTriggerDefinitions = g_dicDDLTriggerTarget
                    Exit Function
                End If
            End If

            dic = New Dictionary(Of String, DDLTriggerProperties)

            ' Filter names are matched case-insensitively unless the comparison is case-sensitive.
            ' The keys of the result dictionary follow the same rule.
            If ComparisonIsCaseSensitive Then
                dicFilter = New Dictionary(Of String, Integer)
            Else
                dicFilter = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If

            ' Counts database-level triggers (parent_class 0). Outside Azure, the names are also
            ' copied into #a, which the later joins use when no filter is given.
            If ServerEdition = TSQL.ServerEdition.SQLAzure Then
                sSQL = "select count(*) from sys.triggers where parent_class=0"
            Else
                tmpStr.Append("select name into #a from sys.triggers where parent_class=0")
                tmpStr.AppendLine()
                tmpStr.Append("select count(*) from #a")
                sSQL = tmpStr.ToString
            End If
            If Not mvarTSQL.ExecuteWithRs(Server, sSQL, sError, oRs) Then
                Throw New Exception(sError)
            End If
            ' count(*) always returns one row, so Read is not checked here.
            oRs.Read()
            Dim c As Integer = CInt(oRs(0))
            oRs.Close()

            ' The filter is applied whenever it is non-empty. On Azure the filter is
            ' checked per row through dicFilter. Elsewhere #a is refilled with the filter
            ' names and the queries join on it.
            If Filter.Count Then
                ' On Azure the filter goes into dicFilter. Duplicate names in Filter make Add
                ' throw an ArgumentException.
                If ServerEdition = TSQL.ServerEdition.SQLAzure Then
                    For Each n As String In Filter
                        dicFilter.Add(n, 1)
                    Next
                Else
                    ' #a still holds every trigger name from the count step, so it is dropped and
                    ' rebuilt to hold only the filter names.
                    If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError) Then
                        Throw New Exception(sError)
                    End If
                    ' The false predicate creates #a with the same name column as sys.triggers but
                    ' no rows.
                    sSQL = "select name into #a from sys.triggers where 1=2"
                    If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                        Throw New Exception(sError)
                    End If
                    c = 0
                    tmpStr.Length = 0
                    For Each n As String In Filter
                        If c = 0 Then
                            tmpStr.Append("insert into #a([name])")
                        Else
                            tmpStr.Append(" union all")
                        End If
                        ' Each name becomes a Unicode literal with its quotes doubled, so O'Brien
                        ' is written as N'O''Brien'.
                        tmpStr.Append(" select N'" & n.Replace("'", "''") & "'")
                        c += 1
                        ' Names are sent as one INSERT ... SELECT ... UNION ALL statement per 1000
                        ' names. With 2500 names, two full batches run here and the remaining 500
                        ' run after the loop.
                        If c = 1000 Then
                            sSQL = tmpStr.ToString
                            If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                                Throw New Exception(sError)
                            End If
                            tmpStr.Length = 0
                            c = 0
                        End If
                    Next
                    If tmpStr.Length Then
                        sSQL = tmpStr.ToString
                        If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                            Throw New Exception(sError)
                        End If
                    End If
                End If
                ' Once a filter is given, the load below runs even if the count above found no
                ' triggers.
                c = Filter.Count
            End If

            ' c is zero only when no filter was given and the database has no DDL triggers. In
            ' that case an empty dictionary is returned and nothing is cached.
            If c Then

                If ServerEdition <> TSQL.ServerEdition.SQLAzure Then
                    ' The unique index makes duplicate filter names fail here, and the failure is
                    ' raised as an exception.
                    sSQL = "create unique clustered index ix on #a([name])"
                    If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                        Throw New Exception(sError)
                    End If
                End If
                tmpStr.Length = 0
                tmpStr.Append("select")
                tmpStr.Append(" assembly_name = ass.[name]")
                tmpStr.Append(",asm.assembly_class")
                tmpStr.Append(",asm.assembly_method")
                tmpStr.Append(",execute_as_principal=isnull(user_name(asm.execute_as_principal_id),'')")
                tmpStr.Append(",tr.is_disabled")
                tmpStr.Append(",tr.is_not_for_replication")
                tmpStr.Append(",tr.[object_id]")
                tmpStr.Append(",tr.[name]")
                tmpStr.Append(",tr.[type]")
                tmpStr.Append(",sm.definition")
                tmpStr.Append(" from")
                tmpStr.Append(" sys.triggers tr")
                ' Joining on #a keeps only the names in #a: the filter names, or every trigger
                ' when no filter was given.
                If ServerEdition <> TSQL.ServerEdition.SQLAzure Then
                    tmpStr.Append(" join #a on #a.name=tr.name")
                End If
                ' Left joins keep both kinds of trigger. CLR triggers get assembly columns but no
                ' sql_modules definition, and Transact-SQL triggers get the reverse.
                tmpStr.Append(" left join sys.assembly_modules asm on asm.[object_id] = tr.[object_id]")
                tmpStr.Append(" left join sys.assemblies ass on ass.assembly_id = asm.assembly_id")
                tmpStr.Append(" left join sys.sql_modules sm on sm.[object_id] = tr.[object_id]")
                tmpStr.Append(" where tr.parent_class=0")

                sSQL = tmpStr.ToString
                If Not mvarTSQL.ExecuteWithRs(Server, sSQL, sError, oRs) Then
                    Throw New Exception(sError)
                End If
                While oRs.Read

                    WantLoad = True
                    ' dicFilter has entries only on Azure with a filter. Otherwise every row is
                    ' loaded, because any filtering was already done by the join.
                    If dicFilter.Count Then
                        WantLoad = dicFilter.ContainsKey(CStr(oRs("name")))
                    End If
                    If WantLoad Then

                        ' Type TA marks an assembly (CLR) trigger. Any other type has its full
                        ' CREATE text in sys.sql_modules.
                        If oRs("type") <> "TA" Then
                            ' Transact-SQL trigger

                            ' Save old trigger as well-formed CREATE trigger definition from DB
                            o.Name = CStr(oRs("name"))
                            o.SQLText = CStr(oRs("definition"))
                            o.IsCLR = False

                        Else
                            ' CLR trigger
                            o.IsCLR = True
                            tmpStr.Length = 0

                            ' A CLR trigger has no stored text, so a CREATE statement is built
                            ' from catalog columns. Its events are left as the placeholder
                            ' <events/> and filled in after the event query.
                            tmpStr.Append("CREATE TRIGGER [" & oRs("name") & "] ON DATABASE")
                            If oRs("execute_as_principal") <> "" Then
                                tmpStr.Append(" WITH EXECUTE AS '" & oRs("execute_as_principal").ToString.Replace("'", "''") & "'")
                            End If
                            tmpStr.Append(vbCrLf & " FOR <events/>")
                            If oRs("is_not_for_replication") Then
                                tmpStr.Append(" NOT FOR REPLICATION")
                            End If
                            tmpStr.Append(" AS" & vbCrLf)

                            tmpStr.Append(" EXTERNAL NAME [" & oRs("assembly_name") & "].[" & oRs("assembly_class") & "].[" & oRs("assembly_method") & "]")

                            ' Set relevant members

                            o.Name = CStr(oRs("name"))
                            o.SQLText = tmpStr.ToString
                        End If

                        ' Order statements start empty and are filled only by the event query. A
                        ' fresh list is created for extended properties so they can be appended to
                        ' later.
                        If oRs("is_disabled") Then
                            o.ExecIsTriggerDisabled = True
                        Else
                            o.ExecIsTriggerDisabled = False
                        End If
                        o.FireFirstDef = String.Empty
                        o.FireLastDef = String.Empty
                        o.extended_properties = New List(Of String)

                        ' In case-insensitive mode the key is the lower-cased name, and every
                        ' later lookup lowers names the same way. Add throws if two names map to
                        ' the same key.
                        dic.Add(CStr(IIf(ComparisonIsCaseSensitive, o.Name, o.Name.ToLowerInvariant)), o)

                    End If

                End While
                oRs.Close()

                tmpStr.Length = 0
                tmpStr.Append("select")
                tmpStr.Append(" tr.[name]")
                tmpStr.Append(",tre.type_desc")
                tmpStr.Append(",tre.is_first")
                tmpStr.Append(",tre.is_last")
                tmpStr.Append(",tr.[type]")
                tmpStr.Append(" from")
                tmpStr.Append(" sys.triggers tr")
                If ServerEdition <> TSQL.ServerEdition.SQLAzure Then
                    tmpStr.Append(" join #a on #a.name=tr.name")
                End If
                tmpStr.Append(" join sys.trigger_events tre on tre.[object_id] = tr.[object_id]")
                tmpStr.Append(" where")
                tmpStr.Append(" tr.parent_class = 0")
                ' Transact-SQL triggers return only their first and last events. CLR triggers
                ' return every event, because their FOR list has to be rebuilt.
                tmpStr.Append(" and (tre.is_first = 1 or tre.is_last = 1 or tr.[type]='TA')")
                ' Sorting by name and then by event type keeps each CLR trigger's events in a
                ' fixed alphabetical order in the generated text.
                tmpStr.Append(" order by 1,2")

                If Not mvarTSQL.ExecuteWithRs(Server, tmpStr.ToString, sError, oRs) Then
                    Throw New Exception(sError)
                End If
                ' dicDDLNeedsSettingFirst is created only when rows exist. The loop after the
                ' reader uses it only inside this branch.
                If oRs.HasRows Then
                    dicDDLNeedsSettingFirst = New Dictionary(Of String, String)

                    While oRs.Read

                        dName = CStr(oRs("name"))

                        WantLoad = True
                        If dicFilter.Count Then
                            WantLoad = dicFilter.ContainsKey(CStr(oRs("name")))
                        End If
                        If WantLoad Then

                            If Not ComparisonIsCaseSensitive Then
                                dName = dName.ToLowerInvariant
                            End If

                            dType = oRs("type_desc")

                            ' Events of a CLR trigger are joined with commas. For example, rows
                            ' ALTER_TABLE and CREATE_TABLE for one trigger give "ALTER_TABLE,
                            ' CREATE_TABLE".
                            If oRs("type") = "TA" Then
                                If dicDDLNeedsSettingFirst.ContainsKey(dName) Then
                                    dType = dicDDLNeedsSettingFirst(dName) & ", " & dType
                                    dicDDLNeedsSettingFirst(dName) = dType
                                Else
                                    dicDDLNeedsSettingFirst.Add(dName, dType)
                                End If
                            End If

                            ' Each qualifying row overwrites the earlier statement. If a trigger
                            ' is first for several events, only the statement for its last event
                            ' in sort order is kept.
                            If oRs("is_first") Then
                                ' Save needed "sp_settriggerorder" statement for FIRST keyword
                                o = dic(dName)
                                o.FireFirstDef = "EXEC sp_settriggerorder @triggername = '" & oRs("name") & "', @order = 'First', @stmttype = '" & oRs("type_desc") & "', @namespace = 'DATABASE'"
                                dic(dName) = o

                            ElseIf oRs("is_last") Then
                                ' Save needed "sp_settriggerorder" statement for LAST keyword
                                o = dic(dName)
                                o.FireLastDef = "EXEC sp_settriggerorder @triggername = '" & oRs("name") & "', @order = 'Last', @stmttype = '" & oRs("type_desc") & "', @namespace = 'DATABASE'"
                                dic(dName) = o

                            End If
                        End If

                    End While
                    oRs.Close()

                    ' Only TA rows were added to this dictionary, so only CLR trigger text is
                    ' changed here. Keys are already lower-cased when that is needed.
                    For Each kvp As KeyValuePair(Of String, String) In dicDDLNeedsSettingFirst
                        dName = kvp.Key
                        If Not ComparisonIsCaseSensitive Then
                            dName = dName.ToLowerInvariant
                        End If
                        dType = kvp.Value
                        o = dic(dName)
                        ' Start 1 and count 1 replace only the first <events/>. The result is, for
                        ' example, "FOR ALTER_TABLE, CREATE_TABLE".
                        o.SQLText = Replace(o.SQLText, "<events/>", dType, 1, 1)
                        dic(dName) = o
                    Next

                Else
                    oRs.Close()
                End If

                ' Extended properties are added and the result is cached only for the source
                ' server. For the target, this call never sets g_dicDDLTriggerTarget.
                If Server = TSQL.Server.Source Then
                    If Not g_oUserSettings.ExcludeExtendedProperties Then
                        For Each kvp As KeyValuePair(Of String, List(Of String)) In GetExtendedProperties(DatabaseObjectTypes.db_DDLTrigger, String.Empty, String.Empty, String.Empty)
                            ' These keys are lowered according to mvarDBIsCaseSensitive, not
                            ' ComparisonIsCaseSensitive. Properties whose key has no matching
                            ' trigger are skipped without error.
                            dName = CStr(IIf(mvarDBIsCaseSensitive, kvp.Key, kvp.Key.ToLowerInvariant))
                            If dic.ContainsKey(dName) Then
                                dic(dName).extended_properties.AddRange(kvp.Value)
                            End If
                        Next
                    End If
                    g_dicDDLTriggerSource = dic
                End If

            End If
            ' Reached after a full load or when c was zero. A cache hit has already left through
            ' Exit Function.
            GetDDLTriggerDefinitions = dic

        Finally

            ' The reader may still be open if an exception was thrown partway through a read loop.
            If Not oRs Is Nothing Then
                If Not oRs.IsClosed Then
                    oRs.Close()
                End If
            End If

            ' Runs on every exit outside Azure, including cache hits and errors. Any error from
            ' this drop is ignored.
            If ServerEdition <> TSQL.ServerEdition.SQLAzure Then
                Call mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Get CLR trigger definition
    ''' </summary>
    ''' <param name="sSchema">The schema name for the target trigger</param>
    ''' <param name="sName">The name of the target trigger</param>
    ''' <param name="ExecuteOnServer">Server of the database to be connected to</param>
    Friend Sub GetCLRTriggerDefinitions(ByVal sSchema As String, ByVal sName As String, ByVal ExecuteOnServer As TSQL.Server, ByRef colTriggerDefinitions As Collection)

        Dim oRs As SqlDataReader = Nothing
        Dim sError As String = String.Empty
        Dim sSQL As New StringBuilder
        Dim o As New TriggerProperties

        Try
            ' The caller's collection is always replaced, so it ends up empty when nothing
            ' matches.
            colTriggerDefinitions = New Collection

            ' Get Table-level DDL triggers
            sSQL.Append("select")
            sSQL.Append(" parent_name = object_name(tr.parent_id)")
            sSQL.Append(",tr.is_instead_of_trigger")
            sSQL.Append(",assembly_name = ass.[name]")
            sSQL.Append(",asm.assembly_class")
            sSQL.Append(",asm.assembly_method")
            sSQL.Append(",execute_as_principal=isnull(user_name(asm.execute_as_principal_id),'')")
            sSQL.Append(",tr.is_disabled")
            sSQL.Append(",tr.is_not_for_replication")
            sSQL.Append(",tr.[object_id]")
            sSQL.Append(",tr.[name]")

            sSQL.Append(",schema_name=schema_name(convert(int,objectpropertyex(tr.[object_id],'SchemaId')))")
            sSQL.Append(",ExecIsDeleteTrigger=objectproperty(tr.[object_id],'ExecIsDeleteTrigger')")
            sSQL.Append(",ExecIsUpdateTrigger=objectproperty(tr.[object_id],'ExecIsUpdateTrigger')")
            sSQL.Append(",ExecIsInsertTrigger=objectproperty(tr.[object_id],'ExecIsInsertTrigger')")
            sSQL.Append(",ExecIsFirstDeleteTrigger=objectproperty(tr.[object_id],'ExecIsFirstDeleteTrigger')")
            sSQL.Append(",ExecIsFirstUpdateTrigger=objectproperty(tr.[object_id],'ExecIsFirstUpdateTrigger')")
            sSQL.Append(",ExecIsFirstInsertTrigger=objectproperty(tr.[object_id],'ExecIsFirstInsertTrigger')")
            sSQL.Append(",ExecIsLastDeleteTrigger=objectproperty(tr.[object_id],'ExecIsLastDeleteTrigger')")
            sSQL.Append(",ExecIsLastUpdateTrigger=objectproperty(tr.[object_id],'ExecIsLastUpdateTrigger')")
            sSQL.Append(",ExecIsLastInsertTrigger=objectproperty(tr.[object_id],'ExecIsLastInsertTrigger')")

            sSQL.Append(" from")
            sSQL.Append(" sys.triggers tr")
            ' Inner joins to the assembly views limit the result to CLR triggers. parent_class 1
            ' limits it to triggers on tables or views.
            sSQL.Append(" join sys.assembly_modules asm on asm.[object_id] = tr.[object_id]")
            sSQL.Append(" join sys.assemblies ass on ass.assembly_id = asm.assembly_id")

            sSQL.Append(" where tr.parent_class=1")
            ' An empty schema or name adds no condition. Giving both narrows the query to at most
            ' one trigger. Quotes are doubled before the values go into the literal.
            If Len(sName) <> 0 Or Len(sSchema) <> 0 Then
                If Len(sSchema) <> 0 Then
                    sSQL.Append(" and schema_name(convert(int,objectpropertyex(tr.[object_id],'SchemaId')))='" & sSchema.Replace("'", "''") & "'")
                End If

                If Len(sName) <> 0 Then
                    sSQL.Append(" and tr.[name]='" & sName.Replace("'", "''") & "'")
                End If
            End If

            If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, sSQL.ToString, sError, oRs) Then
                Throw New Exception(sError)
            End If

            While oRs.Read()

                ' The same builder that held the query is cleared and reused for each trigger's
                ' script.
                sSQL.Length = 0

                ' The ByVal parameters are overwritten with each row's values. The caller's
                ' variables do not change.
                sSchema = CStr(oRs("schema_name"))
                sName = CStr(oRs("name"))

                ' The parent object is qualified with the trigger's own schema, since a DML
                ' trigger lives in the schema of its table.
                sSQL.Append("CREATE TRIGGER [" & sSchema & "].[" & sName & "] ON [" & sSchema & "].[" & oRs("parent_name") & "]")
                If oRs("execute_as_principal") <> "" Then
                    sSQL.Append(" WITH EXECUTE AS '" & oRs("execute_as_principal").ToString.Replace("'", "''") & "'")
                End If
                If oRs("is_instead_of_trigger") Then
                    sSQL.Append(" INSTEAD OF")
                Else
                    sSQL.Append(" AFTER")
                End If
                ' Actions are written in the order INSERT, DELETE, UPDATE, with a comma before
                ' each action after the first. A trigger on insert and update gives "AFTER INSERT,
                ' UPDATE".
                If oRs("ExecIsInsertTrigger") = 1 Then
                    sSQL.Append(" INSERT")
                End If
                If oRs("ExecIsDeleteTrigger") = 1 Then
                    If oRs("ExecIsInsertTrigger") = 1 Then sSQL.Append(",")
                    sSQL.Append(" DELETE")
                End If
                If oRs("ExecIsUpdateTrigger") = 1 Then
                    If oRs("ExecIsDeleteTrigger") = 1 Or oRs("ExecIsInsertTrigger") = 1 Then
                        sSQL.Append(",")
                    End If
                    sSQL.Append(" UPDATE")
                End If
                If oRs("is_not_for_replication") Then
                    sSQL.Append(" NOT FOR REPLICATION")
                End If

                sSQL.Append(" AS" & vbCrLf)

                sSQL.Append("EXTERNAL NAME [" & oRs("assembly_name") & "].[" & oRs("assembly_class") & "].[" & oRs("assembly_method") & "]")
                ' GO lines split the script into batches, so the disable and order statements each
                ' run in their own batch after CREATE TRIGGER.
                sSQL.Append(vbCrLf & "GO" & vbCrLf)
                If oRs("is_disabled") Then
                    sSQL.Append("ALTER TABLE [" & sSchema & "].[" & oRs("parent_name") & "] DISABLE TRIGGER [" & sName & "]" & vbCrLf & "GO" & vbCrLf)
                End If

                ' For each action, First is checked before Last, so at most one order statement is
                ' written per action.
                If oRs("ExecIsFirstDeleteTrigger") = 1 Then
                    sSQL.Append("exec sp_settriggerorder @triggername = '[" & sSchema & "].[" & sName & "]', @order = 'First', @stmttype = 'DELETE'" & vbCrLf & "GO" & vbCrLf)
                ElseIf oRs("ExecIsLastDeleteTrigger") = 1 Then
                    sSQL.Append("exec sp_settriggerorder @triggername = '[" & sSchema & "].[" & sName & "]', @order = 'Last', @stmttype = 'DELETE'" & vbCrLf & "GO" & vbCrLf)
                End If

                If oRs("ExecIsFirstInsertTrigger") = 1 Then
                    sSQL.Append("exec sp_settriggerorder @triggername = '[" & sSchema & "].[" & sName & "]', @order = 'First', @stmttype = 'INSERT'" & vbCrLf & "GO" & vbCrLf)
                ElseIf oRs("ExecIsLastInsertTrigger") = 1 Then
                    sSQL.Append("exec sp_settriggerorder @triggername = '[" & sSchema & "].[" & sName & "]', @order = 'Last', @stmttype = 'INSERT'" & vbCrLf & "GO" & vbCrLf)
                End If

                If oRs("ExecIsFirstUpdateTrigger") = 1 Then
                    sSQL.Append("exec sp_settriggerorder @triggername = '[" & sSchema & "].[" & sName & "]', @order = 'First', @stmttype = 'UPDATE'" & vbCrLf & "GO" & vbCrLf)
                ElseIf oRs("ExecIsLastUpdateTrigger") = 1 Then
                    sSQL.Append("exec sp_settriggerorder @triggername = '[" & sSchema & "].[" & sName & "]', @order = 'Last', @stmttype = 'UPDATE'" & vbCrLf & "GO" & vbCrLf)
                End If

                ' Return properties
                o.ExecIsFirstDeleteTrigger = oRs("ExecIsFirstDeleteTrigger") = 1
                ' Order flags are stored as Booleans by comparing each objectproperty value with
                ' 1.
                o.ExecIsFirstInsertTrigger = oRs("ExecIsFirstInsertTrigger") = 1
                o.ExecIsFirstUpdateTrigger = oRs("ExecIsFirstUpdateTrigger") = 1
                o.ExecIsLastDeleteTrigger = oRs("ExecIsLastDeleteTrigger") = 1
                o.ExecIsLastInsertTrigger = oRs("ExecIsLastInsertTrigger") = 1
                o.ExecIsLastUpdateTrigger = oRs("ExecIsLastUpdateTrigger") = 1
                o.ExecIsTriggerDisabled = CBool(oRs("is_disabled"))
                o.IsExecuted = CBool(oRs("is_disabled"))
                o.IsExtendedProc = False
                o.Name = sName
                o.Schema = sSchema
                o.ParentName = CStr(oRs("parent_name"))
                ' A new builder receives a copy of the finished script, because sSQL is cleared
                ' for the next row.
                o.SQLText = New StringBuilder
                o.SQLText.Append(sSQL.ToString)
                o.IsEncrypted = False
                o.IsCLR = True
                o.ExtendedProperties = New List(Of String)
                ' Items are added without a key, so callers reach them by position, in the order
                ' the reader returned them.
                colTriggerDefinitions.Add(o, Nothing, Nothing, Nothing)

            End While
            oRs.Close()

        Finally

            If Not oRs Is Nothing Then
                If Not oRs.IsClosed Then
                    oRs.Close()
                End If
            End If

        End Try

    End Sub

    Friend Function GetCLRSPDefinition(ByVal sSchema As String, ByVal sSPName As String, ByVal ExecuteOnServer As TSQL.Server) As String

        Dim colTriggerDefinitions As New Dictionary(Of String, SPProperties)
        ' The key is built as [schema].[name] and lower-cased when the database is
        ' case-insensitive. It must match the keys that GetCLRSPDefinitions puts in the
        ' dictionary.
        Dim qCLRSPKey As String = "[" & sSchema & "].[" & sSPName & "]"
        Dim sCLRSPDefinition As String

        If Not mvarDBIsCaseSensitive Then
            qCLRSPKey = qCLRSPKey.ToLowerInvariant
        End If
        GetCLRSPDefinitions(sSchema, sSPName, ExecuteOnServer, colTriggerDefinitions)
        ' If no procedure was found under that key, the dictionary lookup throws
        ' KeyNotFoundException and no empty text is returned.
        sCLRSPDefinition = colTriggerDefinitions(qCLRSPKey).SQLText.ToString

        Return sCLRSPDefinition

    End Function
#End Region

End Class
