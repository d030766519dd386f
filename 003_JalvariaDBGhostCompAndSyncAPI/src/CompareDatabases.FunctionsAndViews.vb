' Compares user-defined functions, CLR aggregate functions, stored procedures and views between a
' source and a target database. Source definitions are loaded once into the shared caches
' g_dicFunctionsSource and g_dicViewsSource and reused on later calls. The fill routines merge in
' CLR objects, extended properties and, for table-valued functions, output columns with their
' positions, which GetFunctionTableColumnOutput reads through a session temp table #a. NoSPsDiffer
' and NoAggregateFunctionsDiffer load the target side and compare each object found on both sides.
' They return a sorted collection of "[schema].[name]" strings, and they stop early with False
' when StopProcessing is set.
Imports System.Text
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common.Strings
Imports Jalvaria.DBGhost.Common.GeneralUtilsModule

Partial Friend Class CompareDatabases

#Region " private attributes"
#End Region

#Region " public methods"

    ''' <summary>
    ''' Does nothing once g_dicFunctionsSource holds entries, so a later call with a different
    ''' Filter or GetColumnOutputAndReferences gets the first result. Data is added in a fixed
    ''' order: T-SQL definitions first, then CLR functions on SQL 2005 and later (except for the
    ''' EncryptDatabase task), then extended properties, then table output columns.
    ''' </summary>
    Private Sub FillSourceFunctionsDictionary(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType), ByVal GetColumnOutputAndReferences As Boolean)
        If g_dicFunctionsSource.Count = 0 Then
            g_dicFunctionsSource = GetSPorUDFDefinitions(True, TSQL.Server.Source, Filter)
            If mvarServerSourceMajorVersion >= SQL2005_VN And g_oUserSettings.Task <> CompAndSync.ProcessTasks.EncryptDatabase Then
                ' With a filter, CLR functions are looked up only when the T-SQL lookup found
                ' fewer objects than the filter named. For example, a filter of 3 names with 2
                ' T-SQL hits fetches every CLR function and keeps only those whose key matches a
                ' filter entry.
                If Filter.Count <> 0 Then
                    'check if filter contained clr functions
                    If g_dicFunctionsSource.Count <> Filter.Count Then
                        Dim dicCLRFunc As New Dictionary(Of String, CompAndSync.SPProperties)
                        Dim sTmp As String
                        GetCLRFunctionDefinitions(String.Empty, String.Empty, TSQL.Server.Source, dicCLRFunc, False)
                        For Each schobj As CreateObjectScripts.SchemaObjectNameType In Filter
                            ' Keys have the form [schema].[name] and are lowercased when the
                            ' database is case-insensitive, matching the keys the other lookups
                            ' produce.
                            sTmp = "[" & schobj.Schema & "].[" & schobj.ObjectName & "]"
                            If Not mvarDBIsCaseSensitive Then sTmp = sTmp.ToLowerInvariant
                            If dicCLRFunc.ContainsKey(sTmp) Then
                                g_dicFunctionsSource.Add(sTmp, dicCLRFunc(sTmp))
                            End If
                        Next
                    End If
                ElseIf ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                    ' Without a filter, every CLR function is written straight into the source
                    ' dictionary; this branch is skipped on Azure.
                    GetCLRFunctionDefinitions(String.Empty, String.Empty, TSQL.Server.Source, g_dicFunctionsSource, False)
                End If
            End If
            ' Extended properties are fetched for all UDFs, but each one is attached only when its
            ' normalized key is already a source function.
            If g_dicFunctionsSource.Count <> 0 And ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                For Each kvp In GetExtendedProperties(DatabaseObjectTypes.db_UserDefinedFunction, String.Empty, String.Empty)
                    Dim key As String
                    key = IIf(mvarDBIsCaseSensitive, kvp.Key, kvp.Key.ToLowerInvariant)
                    For Each sEP As String In kvp.Value
                        If g_dicFunctionsSource.ContainsKey(key) Then
                            g_dicFunctionsSource(key).ExtendedProperties.Add(sEP)
                        End If
                    Next
                Next
            End If
            ' The same Filter is passed on, and the returned keys follow the same lowercasing
            ' rule, so ContainsKey matches.
            If GetColumnOutputAndReferences Then
                For Each kvp In GetFunctionTableColumnOutput(TSQL.Server.Source, Filter)
                    If g_dicFunctionsSource.ContainsKey(kvp.Key) Then
                        ' The record is read into a local, changed, and stored back under its key,
                        ' so the new Columns survive even when the dictionary hands out copies, as
                        ' it does for structures.
                        Dim rec As CompAndSync.SPProperties = g_dicFunctionsSource(kvp.Key)
                        rec.Columns = kvp.Value
                        g_dicFunctionsSource(kvp.Key) = rec
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty filter makes the full overload consider every table-valued function on the server.
    ''' </summary>
    Private Function GetFunctionTableColumnOutput(ByVal Server As TSQL.Server) As Dictionary(Of String, Dictionary(Of String, Integer))
        'source functions' properties are collected from sys tables in NativeObjectScript
        'this is used for CheckFunctions and destination functions
        Dim ReturnValue As Dictionary(Of String, Dictionary(Of String, Integer))
        ReturnValue = GetFunctionTableColumnOutput(Server, New List(Of CreateObjectScripts.SchemaObjectNameType))
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns, for each function key, a map from column name to its zero-based position in
    ''' column_id order. On non-Azure servers the object ids to scan are held in the temp table #a,
    ''' which is dropped before use and again in Finally. On Azure no temp table is used; filter
    ''' names go into Dic and rows are screened on the client.
    ''' </summary>
    Private Function GetFunctionTableColumnOutput(ByVal Server As TSQL.Server, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, Dictionary(Of String, Integer))
        Dim Dic As Dictionary(Of String, Integer)
        Dim ReturnValue As Dictionary(Of String, Dictionary(Of String, Integer))
        Dim Recset As SqlDataReader = Nothing
        Dim SQLError As String = String.Empty
        Dim TotalFilteredElements As Integer = 0
        ' IIf evaluates both arms and returns Object, hence the CType back to the edition type.
        Dim SrvEdition As TSQL.ServerEdition = CType(IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerEdition, mvarTSQL.TargetServerEdition), TSQL.ServerEdition)

        Try
            Dim nLen As Integer
            Dim ServerVersion As Integer = CType(IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion), Integer)
            Dim dicReturn As New Dictionary(Of String, Dictionary(Of String, Integer))
            Dim sbSQL As New StringBuilder
            Dim AddToDictionary As Boolean
            Dim SPName, prevSPName As String
            Dim SQL As String
            ' Dic holds the filter names used for client-side screening; its comparer follows
            ' ComparisonIsCaseSensitive.
            If Me.ComparisonIsCaseSensitive Then
                Dic = New Dictionary(Of String, Integer)
            Else
                Dic = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If
            ' Temp tables live for the whole session, so a #a left by an earlier call on the same
            ' connection has to be removed before select into can recreate it.
            If SrvEdition <> TSQL.ServerEdition.SQLAzure AndAlso Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", SQLError) Then
                Throw New System.Exception(SQLError)
            End If
            ' Unless exactly one name is filtered (zero counts here), this counts the candidate
            ' table-valued functions, types FT, IF and TF, or IF, TF and FN on pre-2005 servers.
            ' Off Azure, the same query also stores their ids in #a. On 2005 and later, objects
            ' carrying the object-level (minor_id=0) microsoft_database_tools_support property are
            ' excluded. A count of zero later skips the column query.
            If Filter.Count <> 1 Then
                If SrvEdition = TSQL.ServerEdition.SQLAzure Then
                    SQL = "select count(*) from sys.objects p " & _
                          "where p.is_ms_shipped=0 and p.[type] in ('FT','IF','TF')"
                Else
                    If ServerVersion >= SQL2005_VN Then
                        SQL = "select id=p.[object_id] into #a from sys.objects p " & _
                              "left join (select distinct major_id from sys.extended_properties where minor_id=0 and [name]='microsoft_database_tools_support')e on e.major_id=p.[object_id] " & _
                              "where e.major_id is null and p.is_ms_shipped=0 and p.[type] in ('FT','IF','TF')"
                    Else
                        SQL = "select id into #a from sysobjects " & _
                              "where objectproperty(id,'IsMSShipped')=0 and xtype in ('IF','TF','FN')"
                    End If
                    sbSQL.AppendLine(SQL)
                    sbSQL.Append("select count(*) from #a")
                    SQL = sbSQL.ToString
                End If
                If mvarTSQL.ExecuteWithRs(Server, SQL, SQLError, Recset) Then
                    ' count(*) yields exactly one row, so a single Read is enough.
                    Recset.Read()
                    TotalFilteredElements = CInt(Recset.Item(0))
                    Recset.Close()
                Else
                    Throw New System.Exception(SQLError)
                End If
            End If
            'if filter is empty get all elements
            If Filter.Count <> 0 Then
                If SrvEdition = TSQL.ServerEdition.SQLAzure Then
                    For Each schObj As CreateObjectScripts.SchemaObjectNameType In Filter
                        ' Each value is 1 and only the keys are used; a name repeated in Filter
                        ' makes Add throw.
                        Dic.Add("[" & schObj.Schema & "].[" & schObj.ObjectName & "]", 1)
                    Next
                Else
                    If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", SQLError) Then
                        Throw New System.Exception(SQLError)
                    Else
                        SQL = "create table #a(id int)"
                        If Not mvarTSQL.ExecuteNoRs(Server, SQL, SQLError) Then
                            Throw New System.Exception(SQLError)
                        Else
                            TotalFilteredElements = 0
                            sbSQL.Length = 0
                            ' Builds "insert into #a(id) select object_id(...) union all select
                            ' ..." in batches of 1000 names, doubling single quotes for the N''
                            ' literal. With 2500 names, two batches of 1000 run inside the loop
                            ' and the last 500 run below. Names that do not resolve insert NULL.
                            For Each schObj As CreateObjectScripts.SchemaObjectNameType In Filter
                                If TotalFilteredElements = 0 Then
                                    sbSQL.Append("insert into #a(id)")
                                Else
                                    sbSQL.Append(" union all")
                                End If
                                sbSQL.Append(" select object_id(N'[" & schObj.Schema.Replace("'", "''") & "].[" & schObj.ObjectName.Replace("'", "''") & "]')")
                                TotalFilteredElements += 1
                                If TotalFilteredElements = 1000 Then
                                    SQL = sbSQL.ToString
                                    If Not mvarTSQL.ExecuteNoRs(Server, SQL, SQLError) Then
                                        Throw New System.Exception(SQLError)
                                    End If
                                    sbSQL.Length = 0
                                    TotalFilteredElements = 0
                                End If
                            Next
                            ' A nonzero length converts to True, meaning a final partial batch is
                            ' still waiting to run.
                            If sbSQL.Length Then
                                SQL = sbSQL.ToString
                                If Not mvarTSQL.ExecuteNoRs(Server, SQL, SQLError) Then
                                    Throw New System.Exception(SQLError)
                                End If
                            End If
                        End If
                    End If
                End If
                ' Resets the counter from the batch count to the filter size so the test below
                ' means "the filter had names".
                TotalFilteredElements = Filter.Count
            End If
            ' When zero, the column query is skipped and an empty dictionary is returned.
            If (TotalFilteredElements <> 0) Then
                If SrvEdition <> TSQL.ServerEdition.SQLAzure Then
                    ' The NULL ids of filter names that do not resolve are removed first. A
                    ' duplicate id still makes this index creation throw.
                    SQL = "delete from #a where id is null" & vbCrLf & "create unique clustered index ix on #a(id)"
                    If Not mvarTSQL.ExecuteNoRs(Server, SQL, SQLError) Then
                        Throw New System.Exception(SQLError)
                    End If
                End If
                ' Three query forms are used: syscolumns with sysusers as owner on SQL 2000 and
                ' earlier, sys.columns without #a on Azure, and sys.columns joined to #a
                ' otherwise. Each sorts by schema, name and column position, so one function's
                ' rows are contiguous, which the prevSPName grouping below depends on.
                If ServerVersion <= SQL2000_VN Then
                    SQL = "select su.name,so.name,sc.name " & _
                           "from syscolumns sc " & _
                              "join sysobjects so on so.id=sc.id " & _
                              "join sysusers su on su.[uid]=so.[uid] " & _
                              "join #a on #a.id=so.id " & _
                           "where sc.number=0 " & _
                           "order by 1,2,sc.colid"
                ElseIf SrvEdition = TSQL.ServerEdition.SQLAzure Then
                    SQL = "select sch.name,so.name,sc.name " & _
                           "from sys.columns sc " & _
                              "join sys.objects so on so.[object_id]=sc.[object_id] " & _
                              "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
                           "order by 1,2,sc.column_id"
                Else
                    SQL = "select sch.name,so.name,sc.name " & _
                           "from sys.columns sc " & _
                              "join sys.objects so on so.[object_id]=sc.[object_id] " & _
                              "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
                              "join #a on #a.id=so.object_id " & _
                           "order by 1,2,sc.column_id"
                End If
                prevSPName = String.Empty
                If mvarTSQL.ExecuteWithRs(Server, SQL, SQLError, Recset) Then
                    Do While Recset.Read
                        ' The Dic check happens before lowercasing and applies only when Dic has
                        ' entries, which is only the Azure path with a filter.
                        SPName = "[" & Recset.Item(0) & "].[" & Recset.Item(1) & "]"
                        AddToDictionary = True
                        If Dic.Count Then
                            AddToDictionary = Dic.ContainsKey(SPName)
                        End If
                        If AddToDictionary Then
                            If Not mvarDBIsCaseSensitive Then
                                SPName = SPName.ToLowerInvariant
                            End If
                            ' nLen counts positions within one function. For example, [dbo].[f]
                            ' returning a, b, c yields {a:0, b:1, c:2}, and a new name restarts
                            ' the count at 0 and creates its inner dictionary.
                            If prevSPName.Equals(SPName) Then
                                nLen += 1
                            Else
                                prevSPName = SPName
                                nLen = 0
                                If mvarDBIsCaseSensitive Then
                                    dicReturn.Add(SPName, New Dictionary(Of String, Integer))
                                Else
                                    dicReturn.Add(SPName, New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase))
                                End If
                            End If
                            dicReturn(SPName).Add(CStr(Recset.Item(2)), nLen)
                        End If
                    Loop
                Else
                    Throw New System.Exception(SQLError)
                End If
            End If
            ' ReturnValue is set only on success; any exception propagates after Finally runs.
            ReturnValue = dicReturn
        Finally
            ' Cleanup closes an open reader and drops #a; the result of the drop is not checked,
            ' so a cleanup failure does not hide the original error.
            If Not (Recset Is Nothing) AndAlso Not Recset.IsClosed Then Recset.Close()
            If SrvEdition <> TSQL.ServerEdition.SQLAzure Then
                mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", SQLError)
            End If
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns True when no aggregate shared by both sides differs, and fills AggFunctionsDiffer
    ''' ByRef. It returns True with an empty collection when EncryptFunctions is set or either side
    ''' has no aggregates, and False as soon as StopProcessing is seen. Aggregates present on only
    ''' one side are never reported here.
    ''' </summary>
    Friend Function NoAggregateFunctionsDiffer(ByRef AggFunctionsDiffer As Collection) As Boolean
        If g_oUserSettings.StopProcessing Then
            NoAggregateFunctionsDiffer = False
            Exit Function
        End If
        Dim dicAggDefinitionsTarget As New Dictionary(Of String, CompAndSync.SPProperties)
        AggFunctionsDiffer = New Collection
        Dim sTarget, sSource As CompAndSync.SPProperties
        Dim FunctionsDiffer As Boolean
        If g_oUserSettings.EncryptFunctions Then
            NoAggregateFunctionsDiffer = True
            Exit Function
        End If
        FillSourceAggregateFunctionsDictionary()
        If g_dicAggregateFunctionsSource.Count = 0 Then
            NoAggregateFunctionsDiffer = True
            Exit Function
        End If
        If g_oUserSettings.StopProcessing Then
            NoAggregateFunctionsDiffer = False
            Exit Function
        End If
        ' Target aggregates are read with the final argument True; the function lookups in this
        ' class pass False.
        GetCLRFunctionDefinitions(String.Empty, String.Empty, TSQL.Server.Target, dicAggDefinitionsTarget, True)
        If g_oUserSettings.StopProcessing Then
            NoAggregateFunctionsDiffer = False
            Exit Function
        End If
        If dicAggDefinitionsTarget.Count = 0 Then
            NoAggregateFunctionsDiffer = True
            Exit Function
        End If
        If g_oUserSettings.StopProcessing Then
            NoAggregateFunctionsDiffer = False
            Exit Function
        End If
        'compare source to target
        For Each kvp In dicAggDefinitionsTarget
            If g_dicAggregateFunctionsSource.ContainsKey(kvp.Key) Then
                sTarget = kvp.Value
                sSource = g_dicAggregateFunctionsSource(kvp.Key)
                ' Checks run in order: encryption, CLR, extended proc, startup, ANSI_NULLS,
                ' QUOTED_IDENTIFIER, then text, and the first difference found settles the result.
                FunctionsDiffer = False
                If Not FunctionsDiffer Then FunctionsDiffer = sSource.IsEncrypted <> sTarget.IsEncrypted
                If Not FunctionsDiffer Then FunctionsDiffer = sSource.IsCLR <> sTarget.IsCLR
                If Not FunctionsDiffer Then FunctionsDiffer = sSource.IsExtendedProc <> sTarget.IsExtendedProc
                If Not FunctionsDiffer Then FunctionsDiffer = sSource.IsStartUp <> sTarget.IsStartUp
                If Not FunctionsDiffer Then FunctionsDiffer = sSource.ExecIsAnsiNullsOn <> sTarget.ExecIsAnsiNullsOn
                If Not FunctionsDiffer Then FunctionsDiffer = sSource.ExecIsQuotedIdentOn <> sTarget.ExecIsQuotedIdentOn
                If Not FunctionsDiffer Then
                    If sTarget.SQLText.Length <> sTarget.SQLText.Length Then
                        FunctionsDiffer = True
                    ElseIf StrComp(sTarget.SQLText.ToString, sSource.SQLText.ToString, CompareMethod.Binary) Then
                        FunctionsDiffer = True
                    End If
                End If
                If FunctionsDiffer Then AggFunctionsDiffer.Add("[" & sSource.Schema & "].[" & sSource.SPName & "]")
            End If
        Next
        ' Sorting gives the caller a stable alphabetical order.
        AggFunctionsDiffer = SortOutCollection(AggFunctionsDiffer)
        NoAggregateFunctionsDiffer = AggFunctionsDiffer.Count = 0
    End Function

    ''' <summary>
    ''' IsFunction only selects between functions and stored procedures; it is not changed here.
    ''' Source data comes from the shared cache, and the target side is loaded fresh on each call.
    ''' </summary>
    Friend Function NoSPsDiffer(ByRef SPsDiffer As Collection, ByRef IsFunction As Boolean) As Boolean
        If g_oUserSettings.StopProcessing Then
            NoSPsDiffer = False
            Exit Function
        End If
        Dim dicSpsSource As Dictionary(Of String, CompAndSync.SPProperties)
        Dim dicSpsTarget As Dictionary(Of String, CompAndSync.SPProperties)
        SPsDiffer = New Collection
        Dim sTarget, sSource As CompAndSync.SPProperties
        Dim sTrimTarget, sTrimSource As String
        Dim SPsDiffer3 As Boolean
        Dim EncryptSPs As Boolean
        If IsFunction Then
            FillSourceFunctionsDictionary()
            dicSpsSource = g_dicFunctionsSource
        Else
            FillSourceStoredProcsDictionary()
            dicSpsSource = g_dicStoredProcsSource
        End If
        If dicSpsSource.Count = 0 Then
            NoSPsDiffer = True
            Exit Function
        End If
        If g_oUserSettings.StopProcessing Then
            NoSPsDiffer = False
            Exit Function
        End If
        ' When encryption is requested for this kind of object, every object found on both sides
        ' is marked as different without comparing text. The target dictionary is then cleared so
        ' that only the CLR objects added next get a real comparison.
        If (g_oUserSettings.EncryptSPs And Not IsFunction) _
               Or (g_oUserSettings.EncryptFunctions And IsFunction) Then
            dicSpsTarget = GetSPsUDFs(IsFunction)
            EncryptSPs = True
        Else
            dicSpsTarget = GetSPorUDFDefinitions(IsFunction, TSQL.Server.Target)
            EncryptSPs = False
        End If
        If g_oUserSettings.StopProcessing Then
            NoSPsDiffer = False
            Exit Function
        End If
        If EncryptSPs Then
            For Each kvp In dicSpsTarget
                If dicSpsSource.ContainsKey(kvp.Key) Then
                    SPsDiffer.Add("[" & dicSpsSource(kvp.Key).Schema & "].[" & dicSpsSource(kvp.Key).SPName & "]")
                End If
            Next
            dicSpsTarget.Clear()
        End If
        ' CLR procedures or functions are added to the target on SQL 2005 and later, but not on
        ' Azure.
        If mvarServerTargetMajorVersion >= SQL2005_VN And ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
            If IsFunction Then
                GetCLRFunctionDefinitions(String.Empty, String.Empty, TSQL.Server.Target, dicSpsTarget, False)
            Else
                GetCLRSPDefinitions(String.Empty, String.Empty, TSQL.Server.Target, dicSpsTarget)
            End If
        End If
        ' With nothing left on the target, the result rests only on the names already collected in
        ' the encryption pass.
        If dicSpsTarget.Count = 0 Then
            'all encrypted sps are different
            SPsDiffer = SortOutCollection(SPsDiffer)
            NoSPsDiffer = SPsDiffer.Count = 0
            Exit Function
        End If
        If g_oUserSettings.StopProcessing Then
            NoSPsDiffer = False
            Exit Function
        End If
        If IsFunction Then
            ' Only target functions get output columns here; source columns come from the fill
            ' step when it was asked for them.
            For Each kvp In GetFunctionTableColumnOutput(TSQL.Server.Target)
                If dicSpsTarget.ContainsKey(kvp.Key) Then
                    Dim rec As CompAndSync.SPProperties = dicSpsTarget(kvp.Key)
                    rec.Columns = kvp.Value
                    dicSpsTarget(kvp.Key) = rec
                End If
            Next
        End If
        For Each kvp In dicSpsTarget
            If dicSpsSource.ContainsKey(kvp.Key) Then
                sTarget = kvp.Value
                sSource = dicSpsSource(kvp.Key)
                SPsDiffer3 = False
                If Not SPsDiffer3 Then SPsDiffer3 = sSource.IsEncrypted <> sTarget.IsEncrypted
                If Not SPsDiffer3 Then SPsDiffer3 = sSource.IsCLR <> sTarget.IsCLR
                If Not SPsDiffer3 Then SPsDiffer3 = sSource.IsExtendedProc <> sTarget.IsExtendedProc
                If Not SPsDiffer3 Then SPsDiffer3 = sSource.IsStartUp <> sTarget.IsStartUp
                If Not SPsDiffer3 Then SPsDiffer3 = sSource.ExecIsAnsiNullsOn <> sTarget.ExecIsAnsiNullsOn
                If Not SPsDiffer3 Then SPsDiffer3 = sSource.ExecIsQuotedIdentOn <> sTarget.ExecIsQuotedIdentOn
                ' Text is compared after normalization, with functions and procedures normalized
                ' by different helpers. The cheap length test runs before the full binary
                ' comparison.
                If Not SPsDiffer3 Then
                    'check definition only if executes are similar
                    If IsFunction Then
                        'in case of functions, preserve comments in code
                        sTrimTarget = RemoveSpuriosCharactersFromString(sTarget.SQLText.ToString)
                        sTrimSource = RemoveSpuriosCharactersFromString(sSource.SQLText.ToString)
                    Else
                        'trim up stored procedure template but leave comments
                        sTrimTarget = TrimUpSpDefinition(sTarget.SQLText.ToString)
                        sTrimSource = TrimUpSpDefinition(sSource.SQLText.ToString)
                    End If
                    If sTrimSource.Length <> sTrimTarget.Length Then
                        SPsDiffer3 = True
                    ElseIf StrComp(sTrimTarget, sTrimSource, CompareMethod.Binary) Then
                        SPsDiffer3 = True
                    End If
                End If
                ' Columns must match in count and names, and positions count only when
                ' mvarCheckOrdinalPosition is set. For example, source {a:0, b:1} against target
                ' {b:0, a:1} matches without that check but differs with it, because a is 0 versus
                ' 1.
                If Not SPsDiffer3 Then SPsDiffer3 = sSource.Columns.Count <> sTarget.Columns.Count
                If Not SPsDiffer3 Then
                    If sSource.Columns.Count Then
                        For Each Record2 In sSource.Columns
                            SPsDiffer3 = Not sTarget.Columns.ContainsKey(Record2.Key)
                            If Not SPsDiffer3 Then
                                If mvarCheckOrdinalPosition Then SPsDiffer3 = sTarget.Columns(Record2.Key) <> Record2.Value
                            End If
                            If SPsDiffer3 Then Exit For
                        Next
                    End If
                End If
                ' The reported name is built from the source record's schema and name.
                If SPsDiffer3 Then SPsDiffer.Add("[" & sSource.Schema & "].[" & sSource.SPName & "]")
            End If
        Next
        SPsDiffer = SortOutCollection(SPsDiffer)
        NoSPsDiffer = SPsDiffer.Count = 0
    End Function

    ''' <summary>
    ''' A collection with 0 or 1 elements is returned unchanged. Otherwise its elements are copied
    ''' as strings into a List, sorted with the default string comparer, and placed into a new
    ''' Collection without keys.
    ''' </summary>
    Friend Function SortOutCollection(ByVal ToSort As Collection) As Collection
        If ToSort.Count > 1 Then
            Dim List As New List(Of String)
            Dim Element As String
            For Each Element In ToSort
                List.Add(Element)
            Next
            List.Sort()
            ToSort = New Collection
            For Each Element In List
                ToSort.Add(Element)
            Next
        End If
        SortOutCollection = ToSort
    End Function

    ''' <summary>
    ''' The first access loads the cache with the given Filter and GetColumns, and later arguments
    ''' are ignored while it is non-empty. If loading finds no views, the next access tries again.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseViewDefinitions(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType), ByVal GetColumns As Boolean) As Dictionary(Of String, CompAndSync.ViewProperties)

        Get
            If g_dicViewsSource.Count = 0 Then FillSourceViewsDictionary(Filter, GetColumns)
            Return g_dicViewsSource
        End Get
    End Property

    Private Sub FillSourceViewsDictionary(ByVal GetColumns As Boolean)
        FillSourceViewsDictionary(New List(Of CreateObjectScripts.SchemaObjectNameType), GetColumns)
    End Sub
    ''' <summary>
    ''' Loads views only when the cache is empty, then attaches extended properties to views whose
    ''' normalized key is present, the same way the function fill does; this is skipped on Azure.
    ''' </summary>
    Private Sub FillSourceViewsDictionary(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType), ByVal GetColumns As Boolean)
        If g_dicViewsSource.Count = 0 Then
            g_dicViewsSource = GetViewDefinitions(TSQL.Server.Source, Filter, GetColumns)
            If g_dicViewsSource.Count <> 0 And ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                For Each kvp In GetExtendedProperties(DatabaseObjectTypes.db_View, String.Empty, String.Empty)
                    Dim key As String
                    key = IIf(mvarDBIsCaseSensitive, kvp.Key, kvp.Key.ToLowerInvariant)
                    For Each sEP As String In kvp.Value
                        If g_dicViewsSource.ContainsKey(key) Then
                            g_dicViewsSource(key).ExtendedProperties.Add(sEP)
                        End If
                    Next
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Loads every view on the given server, including its columns.
    ''' </summary>
    Private Function GetViewDefinitions(ByVal Server As TSQL.Server) As Dictionary(Of String, CompAndSync.ViewProperties)
        Return GetViewDefinitions(Server, New List(Of CreateObjectScripts.SchemaObjectNameType), True)
    End Function

#End Region

End Class
