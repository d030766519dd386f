' Reads trigger definitions from the source or target database into dictionaries keyed by
' "[schema].[name]", lowercased when the database is not case sensitive. GetTriggerDefinitions
' builds one catalog query that depends on server version and edition. On non-Azure servers it
' first stages the wanted trigger ids in the session temp table #a, and on older servers it joins
' trigger text that is split over several syscomments rows. GetTriggerDefinition wraps it for a
' single trigger, and GetTriggers lists only names and parents on the target.
' FillSourceTriggersDictionary fills the shared g_dicTriggersSource once from T-SQL triggers, then
' CLR triggers and extended properties, and SourceDatabaseTriggerDefinitions starts that fill on
' first read.
Imports Jalvaria.DBGhost.DBGCommon
Imports System.Text
Imports Jalvaria.DBGhost.CreateObjectScripts

Partial Friend Class CompareDatabases

#Region "Private constants"

#End Region

#Region "Private variables"

#End Region

#Region "Friend methods"

    ''' <summary>
    ''' Builds the same key that GetTriggerDefinitions stores and looks it up, so a trigger that
    ''' does not exist makes the dictionary indexer throw KeyNotFoundException. Both Schema and
    ''' TriggerName must be non-empty: the called method throws when only one is given and reads
    ''' every trigger when both are empty.
    ''' </summary>
    Friend Function GetTriggerDefinition(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TriggerName As String) As TriggerProperties
        Dim strKey As String

        strKey = IIf(mvarDBIsCaseSensitive, "[" & Schema & "].[" & TriggerName & "]", ("[" & Schema & "].[" & TriggerName & "]").ToLowerInvariant)
        Return GetTriggerDefinitions(Server, Schema, TriggerName)(strKey)
    End Function

    ''' <summary>
    ''' Passes an empty filter, so every row the query returns is kept.
    ''' </summary>
    Friend Function GetTriggerDefinitions(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TriggerName As String) As Dictionary(Of String, TriggerProperties)
        Return GetTriggerDefinitions(Server, Schema, TriggerName, New List(Of SchemaObjectNameType))
    End Function

    ''' <summary>
    ''' Runs one definition query and folds its rows into a dictionary keyed by [schema].[name].
    ''' Empty Schema and TriggerName mean all triggers, narrowed by Filter when it has names; both
    ''' non-empty mean that single trigger; exactly one non-empty throws. #a is created and read by
    ''' separate calls to mvarTSQL, and a local temp table exists only within its session, so those
    ''' calls must share one session.
    ''' </summary>
    Friend Function GetTriggerDefinitions(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TriggerName As String, ByVal Filter As List(Of SchemaObjectNameType)) As Dictionary(Of String, TriggerProperties)
        Dim dicFilter As Dictionary(Of String, Integer)
        Dim blnTempTableCreated As Boolean
        Dim intServerVersion As Integer = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)
        Dim edition As TSQL.ServerEdition = IIf(Server = TSQL.Server.Source, ServerSourceEdition, ServerTargetEdition)
        Dim blnInclude As Boolean
        Dim mvarStrSQL As String = String.Empty
        Dim mvarStrTSQL As String = String.Empty
        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim strKey As String
        Dim sb As New StringBuilder
        Dim intObjectCount As Integer
        Dim tmpDefinition As TriggerProperties
        Dim dic As New Dictionary(Of String, TriggerProperties)

        Try
            ' dicFilter only receives names on Azure, where filtering happens on the client; its
            ' comparer decides whether a row name matches a filter name regardless of case.
            If ComparisonIsCaseSensitive Then
                dicFilter = New Dictionary(Of String, Integer)
            Else
                dicFilter = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If

            If Schema.Length = 0 And TriggerName.Length = 0 Then
                'no single trigger was requested: collect the ids of the triggers to read into #a
                If edition = TSQL.ServerEdition.SQLAzure Then
                    ' Azure skips #a entirely: it only counts here, and the definition query later
                    ' reads all triggers without a join.
                    sb.Append("select count(*) from sys.triggers where parent_class=1")
                Else
                    ' Set before the first statement so the Finally block drops #a even when a
                    ' later step throws.
                    blnTempTableCreated = True
                    ' Dropping any #a left in this session lets the select into below create it
                    ' afresh.
                    If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", mvarStrTSQL) Then
                        Throw New Exception(mvarStrTSQL)
                    End If
                    If intServerVersion >= SQL2005_VN Then
                        ' The MSmerge name patterns keep merge replication triggers out; when
                        ' encrypting a database, triggers that are already encrypted are left out
                        ' too.
                        sb.Append("select id=[object_id] into #a from sys.triggers where parent_class=1 and name not like 'MSmerge_upd_%' and name not like 'MSmerge_del_%' and name not like 'MSmerge_ins_%'")
                        If g_oUserSettings.Task = ProcessTasks.EncryptDatabase Then
                            sb.Append(" and objectproperty([object_id],'IsEncrypted')=0")
                        End If
                    Else
                        sb.Append("select id into #a from sysobjects where xtype='TR' and objectproperty(id,'IsReplProc')=0 and objectproperty(id,'IsMSShipped')=0")
                        If g_oUserSettings.Task = ProcessTasks.EncryptDatabase Then
                            sb.Append(" and objectproperty(id,'IsEncrypted')=0")
                        End If
                    End If
                    sb.AppendLine()
                    sb.Append("select count(*) from #a")
                End If
                mvarStrSQL = sb.ToString
                If Not mvarTSQL.ExecuteWithRs(Server, mvarStrSQL, mvarStrTSQL, reader) Then
                    Throw New Exception(mvarStrTSQL)
                End If
                reader.Read()
                intObjectCount = reader(0)
                reader.Close()

                ' A non-empty filter rebuilds #a with the ids of its names. For example, 5 names
                ' over 40 triggers rebuild #a with those 5 ids.
                If Filter.Count <> 0 Then
                    If edition = TSQL.ServerEdition.SQLAzure Then
                        For Each tmpFilter As SchemaObjectNameType In Filter
                            ' Keys are not lowercased here because dicFilter's comparer handles
                            ' case; a name listed twice makes Add throw.
                            dicFilter.Add("[" & tmpFilter.Schema & "].[" & tmpFilter.ObjectName & "]", 1)
                        Next
                    Else
                        'replace the contents of #a with the filtered triggers only
                        If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", mvarStrTSQL) Then
                            Throw New Exception(mvarStrTSQL)
                        End If
                        ' On other editions the filter is applied on the server: #a is recreated
                        ' empty and refilled with the object ids of the filter names only,
                        ' replacing the ids selected above.
                        mvarStrSQL = "create table #a(id int)"
                        If Not mvarTSQL.ExecuteNoRs(Server, mvarStrSQL, mvarStrTSQL) Then
                            Throw New Exception(mvarStrTSQL)
                        End If
                        intObjectCount = 0
                        sb.Length = 0
                        For Each tmpFilter As SchemaObjectNameType In Filter
                            If intObjectCount = 0 Then
                                sb.Append("insert into #a(id)")
                            Else
                                sb.Append(" union all")
                            End If
                            ' Quotes in schema or name are doubled so the N'...' literal stays
                            ' intact; object_id returns NULL for a name that does not exist.
                            sb.Append(" select object_id(N'[" & tmpFilter.Schema.Replace("'", "''") & "].[" & tmpFilter.ObjectName.Replace("'", "''") & "]')")
                            intObjectCount += 1
                            ' Inserts are sent in batches of 1000 unioned selects; for example,
                            ' 2500 names run as 1000, then 1000, then the remaining 500 after the
                            ' loop.
                            If intObjectCount = 1000 Then
                                mvarStrSQL = sb.ToString
                                If Not mvarTSQL.ExecuteNoRs(Server, mvarStrSQL, mvarStrTSQL) Then
                                    Throw New Exception(mvarStrTSQL)
                                End If
                                sb.Length = 0
                                intObjectCount = 0
                            End If
                        Next
                        ' Sends the last partial batch, which is empty when the filter count is an
                        ' exact multiple of 1000.
                        If sb.Length <> 0 Then
                            mvarStrSQL = sb.ToString
                            If Not mvarTSQL.ExecuteNoRs(Server, mvarStrSQL, mvarStrTSQL) Then
                                Throw New Exception(mvarStrTSQL)
                            End If
                        End If
                    End If
                    intObjectCount = Filter.Count
                End If

                If edition <> TSQL.ServerEdition.SQLAzure Then
                    ' SQL Server treats two NULLs as duplicates in a unique index, so the NULL ids
                    ' of filter names that object_id could not resolve are removed first. The index
                    ' still fails, and the call throws, if #a holds the same id twice.
                    mvarStrSQL = "delete from #a where id is null" & vbCrLf & "create unique clustered index ix on #a(id)"
                    If Not mvarTSQL.ExecuteNoRs(Server, mvarStrSQL, mvarStrTSQL) Then
                        Throw New Exception(mvarStrTSQL)
                    End If
                End If
            Else
                ' A single-trigger read needs no #a and counts as one object.
                intObjectCount = 1
            End If

            'build the query that reads the trigger definitions
            sb.Length = 0
            If intServerVersion >= SQL2005_VN Then
                ' Column positions must match the reader indexes in the loop: column 2 is a
                ' literal 0 so both server versions line up, and tr.is_disabled fills the flag
                ' that older servers get from ExecIsTriggerDisabled.
                sb.Append("select sch.name,tr.[name],0,sm.definition,so.name,objectproperty(tr.[object_id],'IsExtendedProc')")
                sb.Append(",tr.is_disabled,objectproperty(tr.[object_id],'IsExecuted'),objectproperty(tr.[object_id],'ExecIsFirstDeleteTrigger'),objectproperty(tr.[object_id],'ExecIsFirstInsertTrigger')")
                sb.Append(",objectproperty(tr.[object_id],'ExecIsFirstUpdateTrigger'),objectproperty(tr.[object_id],'ExecIsLastDeleteTrigger'),objectproperty(tr.[object_id],'ExecIsLastInsertTrigger')")
                sb.Append(",objectproperty(tr.[object_id],'ExecIsLastUpdateTrigger'),objectproperty(tr.[object_id],'ExecIsAnsiNullsOn'),objectproperty(tr.[object_id],'ExecIsQuotedIdentOn')")
                sb.Append(",objectproperty(tr.[object_id],'IsEncrypted'),objectproperty(tr.parent_id,'IsTable')")
                sb.Append(" from sys.triggers tr")
                ' Joining sys.sql_modules keeps only triggers with T-SQL text, the inner join to
                ' sys.objects keeps only triggers with a parent object, and the schema returned is
                ' the parent's schema.
                sb.Append(" join sys.sql_modules sm on sm.[object_id]=tr.[object_id] join sys.objects so on so.[object_id]=tr.parent_id join sys.schemas sch on sch.[schema_id]=so.[schema_id]")
                If Not Schema.Length = 0 And Not TriggerName.Length = 0 Then
                    sb.Append(" where tr.[object_id]=object_id('[" & Schema.Replace("'", "''") & "].[" & TriggerName.Replace("'", "''") & "]')")
                ElseIf Not Schema.Length = 0 Or Not TriggerName.Length = 0 Then
                    ' Reached when exactly one of Schema and TriggerName is empty.
                    Throw New Exception("Both the schema name and the trigger name must be supplied.")
                Else
                    ' On Azure no join is added, so every trigger is read and dicFilter narrows
                    ' the rows in the loop.
                    If edition <> TSQL.ServerEdition.SQLAzure Then
                        sb.Append(" join #a on #a.id=tr.[object_id]")
                    End If
                End If
            Else
                ' Older servers store trigger text in syscomments as several rows per trigger;
                ' colid comes last so the loop can reassemble the pieces, and the order by
                ' delivers them in ascending colid per trigger.
                sb.Append("select su.name,so.name,sc.number,sc.text,object_name(so.parent_obj),objectproperty(so.id,'IsExtendedProc'),objectproperty(so.id,'ExecIsTriggerDisabled')")
                sb.Append(",objectproperty(so.id,'IsExecuted'),objectproperty(so.id,'ExecIsFirstDeleteTrigger'),objectproperty(so.id,'ExecIsFirstInsertTrigger'),objectproperty(so.id,'ExecIsFirstUpdateTrigger')")
                sb.Append(",objectproperty(so.id,'ExecIsLastDeleteTrigger'),objectproperty(so.id,'ExecIsLastInsertTrigger'),objectproperty(so.id,'ExecIsLastUpdateTrigger'),objectproperty(so.id,'ExecIsAnsiNullsOn')")
                sb.Append(",objectproperty(so.id,'ExecIsQuotedIdentOn'),objectproperty(so.id,'IsEncrypted'),objectproperty(so.parent_obj,'IsTable'),sc.colid")
                sb.Append(" from syscomments sc")
                sb.Append(" join sysobjects so on so.id=sc.id")
                sb.Append(" join sysusers su on su.uid=so.uid")
                If Not Schema.Length = 0 And Not TriggerName.Length = 0 Then
                    sb.Append(" where so.[id]=object_id('[" & Schema.Replace("'", "''") & "].[" & TriggerName.Replace("'", "''") & "]')")
                ElseIf Not Schema.Length = 0 Or Not TriggerName.Length = 0 Then
                    Throw New Exception("Both the schema name and the trigger name must be supplied.")
                Else
                    sb.Append(" join #a on #a.id=so.id")
                End If
                sb.Append(" order by sc.id,sc.colid")
            End If

            mvarStrSQL = sb.ToString
            If Not mvarTSQL.ExecuteWithRs(Server, mvarStrSQL, mvarStrTSQL, reader) Then
                Throw New Exception(mvarStrTSQL)
            End If
            Do While reader.Read
                ' Built from the names exactly as returned so it can be tested against dicFilter
                ' before being lowercased for storage.
                strKey = "[" & reader(0) & "].[" & reader(1) & "]"
                blnInclude = True
                If dicFilter.Count <> 0 Then
                    blnInclude = dicFilter.ContainsKey(strKey)
                End If
                If blnInclude Then
                    ' Lowercased keys make the stored dictionary ignore case on case-insensitive
                    ' databases; callers must build lookup keys the same way, as
                    ' GetTriggerDefinition does.
                    If Not mvarDBIsCaseSensitive Then
                        strKey = strKey.ToLowerInvariant
                    End If
                    If dic.ContainsKey(strKey) Then
                        'the trigger text is split over several rows: join the pieces in colid order
                        tmpDefinition = dic(strKey)
                        If reader("colid") > tmpDefinition.colid Then
                            tmpDefinition.SQLText.Append(reader(3))
                            tmpDefinition.colid = reader("colid")
                        Else
                            tmpDefinition.SQLText.Insert(0, reader(3))
                        End If
                        dic(strKey) = tmpDefinition
                    Else
                        ' Only the pre-2005 query returns a colid column; on newer servers each
                        ' trigger has a single sql_modules row.
                        If intServerVersion < SQL2005_VN Then
                            tmpDefinition.colid = reader("colid")
                        End If
                        tmpDefinition.Schema = reader(0)
                        tmpDefinition.Name = reader(1)
                        tmpDefinition.SQLText = New StringBuilder
                        ' The text column can be NULL, for example for an encrypted module on
                        ' newer servers, and is then stored as empty text.
                        tmpDefinition.SQLText.Append(IIf(reader.IsDBNull(3), String.Empty, reader(3)))
                        tmpDefinition.ParentName = reader(4)
                        tmpDefinition.IsExtendedProc = reader(5)
                        tmpDefinition.ExecIsTriggerDisabled = reader(6)
                        tmpDefinition.IsExecuted = reader(7)
                        tmpDefinition.ExecIsFirstDeleteTrigger = reader(8)
                        tmpDefinition.ExecIsFirstInsertTrigger = reader(9)
                        tmpDefinition.ExecIsFirstUpdateTrigger = reader(10)
                        tmpDefinition.ExecIsLastDeleteTrigger = reader(11)
                        tmpDefinition.ExecIsLastInsertTrigger = reader(12)
                        tmpDefinition.ExecIsLastUpdateTrigger = reader(13)
                        tmpDefinition.ExecIsAnsiNullsOn = reader(14)
                        tmpDefinition.ExecIsQuotedIdentOn = reader(15)
                        tmpDefinition.IsEncrypted = reader(16)
                        tmpDefinition.ParentIsTable = reader(17)
                        ' Rows come from sql_modules or syscomments, so each one is a T-SQL
                        ' trigger; CLR triggers are added by FillSourceTriggersDictionary.
                        tmpDefinition.IsCLR = False
                        ' Created empty so extended property names can be appended to the stored
                        ' item later.
                        tmpDefinition.ExtendedProperties = New List(Of String)
                        dic.Add(strKey, tmpDefinition)
                    End If
                End If
            Loop
            Return dic
        Finally
            ' Closes a reader left open when an exception leaves the loop early.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
            If blnTempTableCreated Then
                ' The result of this drop is ignored, so a cleanup failure does not replace an
                ' exception already thrown.
                mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", mvarStrTSQL)
            End If
        End Try
    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Lists triggers on the target server only, filling just Schema, Name and ParentName;
    ''' definition text and flags stay at their defaults. On newer servers type='TR' limits both
    ''' queries to T-SQL triggers and leaves out CLR triggers, whose type is TA.
    ''' </summary>
    Private Function GetTriggers() As Dictionary(Of String, TriggerProperties)
        Dim mvarStrTSQL As String = String.Empty
        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim strKey, mvarStrSQLCount, mvarStrSQLList As String
        Dim intObjectCount As Integer
        Dim tmpDefinition As TriggerProperties = Nothing
        Dim dic As New Dictionary(Of String, TriggerProperties)

        Try
            'get the list of object(s) in the database
            If mvarTSQL.TargetServerVersion >= SQL2005_VN Then
                mvarStrSQLCount = "select count(*) from sys.triggers tr where type='TR' and tr.parent_class=1"
                mvarStrSQLList = "select schema_name(convert(int,objectpropertyex(tr.[object_id],'SchemaId'))),tr.[name],object_name(tr.parent_id) from sys.triggers tr where tr.type='TR' and tr.parent_class=1"
            Else
                mvarStrSQLCount = "select count(*) from sysobjects where xtype='TR' and objectproperty(id,'IsReplProc')=0 and objectproperty(id,'IsMSShipped')=0"
                mvarStrSQLList = "select su.name,so.name,object_name(so.parent_obj) from sysobjects so join sysusers su on su.uid=so.uid where so.xtype='TR' and objectproperty(so.id,'IsReplProc')=0 and objectproperty(so.id,'IsMSShipped')=0"
            End If
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, mvarStrSQLCount, mvarStrTSQL, reader) Then
                Throw New Exception(mvarStrTSQL)
            End If
            ' Checked after the count query so a stop request aborts before the list is read; the
            ' Finally block still closes the reader.
            If g_oUserSettings.StopProcessing Then
                Throw New Exception("Stopped by request.")
            End If
            reader.Read()
            intObjectCount = reader(0) 'total number of objects in database

            'enumerate them
            reader.Close()
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, mvarStrSQLList, mvarStrTSQL, reader) Then
                Throw New Exception(mvarStrTSQL)
            End If
            Do While reader.Read
                'create a definition object for the current object
                tmpDefinition.Schema = reader(0)
                tmpDefinition.Name = reader(1)
                tmpDefinition.ParentName = reader(2)

                'and add it to the dictionary
                strKey = IIf(mvarDBIsCaseSensitive, "[" & tmpDefinition.Schema & "].[" & tmpDefinition.Name & "]", ("[" & tmpDefinition.Schema & "].[" & tmpDefinition.Name & "]").ToString.ToLowerInvariant)
                dic.Add(strKey, tmpDefinition)
            Loop
            Return dic
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
        End Try
    End Function

#End Region

#Region "Internal members"
    'This is the main source triggers dictionary. It contains the definitions for all the triggers found in the source database.
    '   Items are added to this dictionary immediately after reading of the source database triggers (FillSourceTriggersDictionary).
    Friend ReadOnly Property SourceDatabaseTriggerDefinitions(ByVal Filter As List(Of SchemaObjectNameType)) As Dictionary(Of String, TriggerProperties)
        Get
            ' The fill runs whenever the shared dictionary is empty, so Filter only takes effect
            ' on the first fill that finds triggers; later reads return the cached dictionary
            ' whatever filter they pass.
            If g_dicTriggersSource.Count = 0 Then FillSourceTriggersDictionary(Filter)
            Return g_dicTriggersSource
        End Get
    End Property
    Private Sub FillSourceTriggersDictionary()
        ' Passes an empty filter, so every trigger is read.
        FillSourceTriggersDictionary(New List(Of SchemaObjectNameType))
    End Sub
    Private Sub FillSourceTriggersDictionary(ByVal Filter As List(Of SchemaObjectNameType))
        Dim mvarColCLRTriggers As Collection = Nothing
        Dim mvarStrName, mvarStrKey As String
        Dim tmpDefinition As TriggerProperties
        Dim dicSource As Dictionary(Of String, TriggerProperties)
        Dim tmpFilter As SchemaObjectNameType


        'each item in the g_dicTriggersSource dictionary is an object of type TriggerProperties.
        '   The key is [schema].[triggername].

        If g_dicTriggersSource.Count <> 0 Then Exit Sub


        '1) Read the source T-SQL triggers.
        g_dicTriggersSource = GetTriggerDefinitions(TSQL.Server.Source, String.Empty, String.Empty, Filter)

        ' CLR triggers are only read from SQL Server 2005 on, and not at all when encrypting a
        ' database.
        If mvarServerSourceMajorVersion >= SQL2005_VN And g_oUserSettings.Task <> ProcessTasks.EncryptDatabase Then
            '2) The list of triggers read from the source database only contains
            '   T-SQL triggers, so we need to read CLR triggers as well.
            If Filter.Count <> 0 Then
                'If a filter was specified, create a new dictionary, fill it with all CLR triggers
                '   then add the filtered triggers to g_dicTriggersSource
                If g_dicTriggersSource.Count <> Filter.Count Then
                    ' Skipped when the T-SQL read already found as many triggers as the filter has
                    ' names. For example, a filter of 5 names with 3 T-SQL triggers found reads
                    ' every CLR trigger and then adds those whose keys match the filter.
                    dicSource = New Dictionary(Of String, TriggerProperties)
                    'get all CLR triggers
                    GetCLRTriggerDefinitions(String.Empty, String.Empty, TSQL.Server.Source, mvarColCLRTriggers)
                    For Each tmpDefinition In mvarColCLRTriggers
                        mvarStrKey = "[" & tmpDefinition.Schema & "].[" & tmpDefinition.Name & "]"
                        If Not ComparisonIsCaseSensitive Then mvarStrKey = mvarStrKey.ToLowerInvariant
                        ' This key and the filter key below are lowercased under the same
                        ' condition, so lookups with the default comparer match them.
                        dicSource.Add(mvarStrKey, tmpDefinition)
                    Next
                    'and add the filtered ones to g_dicTriggersSource:
                    For Each tmpFilter In Filter
                        mvarStrKey = "[" & tmpFilter.Schema & "].[" & tmpFilter.ObjectName & "]"
                        If Not ComparisonIsCaseSensitive Then mvarStrKey = mvarStrKey.ToLowerInvariant
                        If dicSource.ContainsKey(mvarStrKey) Then g_dicTriggersSource.Add(mvarStrKey, dicSource(mvarStrKey))
                    Next
                End If
            Else
                'no filter was specified. Add all the CLR triggers to g_dicTriggersSource:
                If ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                    GetCLRTriggerDefinitions(String.Empty, String.Empty, TSQL.Server.Source, mvarColCLRTriggers)
                    For Each tmpDefinition In mvarColCLRTriggers
                        mvarStrKey = "[" & tmpDefinition.Schema & "].[" & tmpDefinition.Name & "]"
                        If Not ComparisonIsCaseSensitive Then mvarStrKey = mvarStrKey.ToLowerInvariant
                        ' Add throws if a CLR trigger key is already among the T-SQL keys.
                        g_dicTriggersSource.Add(mvarStrKey, tmpDefinition)
                    Next
                End If
            End If
        End If

        ' Extended properties are read for all triggers at once and attached only to keys already
        ' in the dictionary; on Azure they are not read.
        If g_dicTriggersSource.Count <> 0 And ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
            '3) Read extended properties and add them
            For Each mvarKVP In GetExtendedProperties(DatabaseObjectTypes.db_Trigger, String.Empty, String.Empty)
                'lower case the key to make it case-insensitive like the source trigger dictionary
                mvarStrKey = IIf(ComparisonIsCaseSensitive, mvarKVP.Key, mvarKVP.Key.ToLowerInvariant)
                For Each mvarStrName In mvarKVP.Value
                    If g_dicTriggersSource.ContainsKey(mvarStrKey) Then
                        ' The indexer returns a copy of the stored value, but the copy holds the
                        ' same list reference, so the added name reaches the stored item.
                        g_dicTriggersSource(mvarStrKey).ExtendedProperties.Add(mvarStrName)
                    End If
                Next
            Next
        End If
    End Sub
#End Region

End Class
