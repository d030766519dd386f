' Compares triggers and check constraints between the source and target databases, and builds
' T-SQL for check, primary key, unique and foreign key constraints. Source check constraint
' metadata is cached in g_dicCheckConstraintsSource, which FillSourceCheckConstraintDefinitions
' fills and also enriches with extended properties. Target metadata is queried again on each
' request. Table keys have the form "[schema].[table]" and are lowercased when the database is not
' case sensitive, so every lookup must normalize its key the same way. The comparison functions
' return True when nothing differs and pass the names of differing objects back through a ByRef
' Collection.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data
Imports System.Text


Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Returns True when no trigger differs and fills TriggersDiffer with "[schema].[name]" entries
    ''' otherwise. It loads the source triggers first and then reads the target list. That list
    ''' comes from GetTriggers when EncryptTriggers is set, and from GetTriggerDefinitions
    ''' otherwise. Only triggers present on both sides are examined, so a trigger that exists on one
    ''' side only is never reported here.
    ''' </summary>
    Friend Function NoTriggersDiffer(ByRef TriggersDiffer As Collection) As Boolean
        Dim Retval As Boolean

        Dim oCLRTrigs As Collection = Nothing
        ' The collection is reset before the early return, so the caller always gets a usable
        ' (possibly empty) collection.
        TriggersDiffer = New Collection
        FillSourceTriggersDictionary()
        With g_dicTriggersSource
            ' With no source triggers there is nothing to compare against, so the result is "no
            ' differences".
            If .Count = 0 Then
                Return True
            End If
            Dim iTargetTriggerList As Dictionary(Of String, TriggerProperties)
            If g_oUserSettings.EncryptTriggers Then
                iTargetTriggerList = GetTriggers()
            Else
                iTargetTriggerList = GetTriggerDefinitions(TSQL.Server.Target, String.Empty, String.Empty)
            End If
            Dim TargetTrigger As TriggerProperties
            Dim SourceTrigger As TriggerProperties
            Dim dicEntry As KeyValuePair(Of String, TriggerProperties)
            Dim s_text As String
            Dim t_text As String
            Dim TargettriggerName As String
            If g_oUserSettings.EncryptTriggers Then
                ' In this mode every name-matched trigger is listed as differing without comparing
                ' properties or text. The one exception is a parent table change where the source
                ' parent table does not exist on the target.
                For Each dicEntry In iTargetTriggerList
                    TargettriggerName = dicEntry.Key
                    If .ContainsKey(TargettriggerName) Then
                        SourceTrigger = .Item(TargettriggerName)
                        TargetTrigger = dicEntry.Value
                        ' IIf evaluates both branches, so ParentName is lowercased even on
                        ' case-sensitive databases and must not be Nothing here.
                        If IIf(mvarDBIsCaseSensitive, SourceTrigger.ParentName, SourceTrigger.ParentName.ToLowerInvariant) <> IIf(mvarDBIsCaseSensitive, TargetTrigger.ParentName, TargetTrigger.ParentName.ToLowerInvariant) Then
                            If TableExists(SourceTrigger.Schema, SourceTrigger.ParentName, TSQL.Server.Target) Then TriggersDiffer.Add("[" & SourceTrigger.Schema & "].[" & SourceTrigger.Name & "]")
                        Else
                            TriggersDiffer.Add("[" & SourceTrigger.Schema & "].[" & SourceTrigger.Name & "]")
                        End If
                    End If
                Next
                ' Clearing the list means the property comparison below sees only the CLR triggers
                ' added next when triggers are encrypted.
                iTargetTriggerList.Clear()
            End If
            If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
            ' CLR trigger metadata is read only from targets on SQL 2005 or later that are not
            ' Azure. Keys are built in the same "[schema].[name]" form and casing as the source
            ' dictionary, and only triggers that also exist in the source are kept.
            If mvarServerTargetMajorVersion >= SQL2005_VN And ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
                GetCLRTriggerDefinitions(String.Empty, String.Empty, TSQL.Server.Target, oCLRTrigs)
                For Each C As Object In oCLRTrigs
                    TargetTrigger = C
                    TargettriggerName = "[" & TargetTrigger.Schema & "].[" & TargetTrigger.Name & "]"
                    If Not mvarDBIsCaseSensitive Then TargettriggerName = TargettriggerName.ToLowerInvariant
                    If .ContainsKey(TargettriggerName) Then iTargetTriggerList.Add(TargettriggerName, TargetTrigger)
                Next
            End If

            For Each dicEntry In iTargetTriggerList
                If .ContainsKey(dicEntry.Key) Then
                    TargetTrigger = dicEntry.Value
                    SourceTrigger = .Item(dicEntry.Key)
                    ' Each check runs only while every earlier one matched, so the first
                    ' mismatching property decides the result and skips the rest, including the
                    ' costly text comparison.
                    Retval = True
                    If Retval Then Retval = SourceTrigger.ExecIsLastUpdateTrigger = TargetTrigger.ExecIsLastUpdateTrigger
                    If Retval Then Retval = SourceTrigger.ExecIsLastInsertTrigger = TargetTrigger.ExecIsLastInsertTrigger
                    If Retval Then Retval = SourceTrigger.ExecIsLastDeleteTrigger = TargetTrigger.ExecIsLastDeleteTrigger
                    If Retval Then Retval = SourceTrigger.ExecIsFirstUpdateTrigger = TargetTrigger.ExecIsFirstUpdateTrigger
                    If Retval Then Retval = SourceTrigger.ExecIsFirstInsertTrigger = TargetTrigger.ExecIsFirstInsertTrigger
                    If Retval Then Retval = SourceTrigger.ExecIsFirstDeleteTrigger = TargetTrigger.ExecIsFirstDeleteTrigger
                    If Retval Then Retval = SourceTrigger.IsExecuted = TargetTrigger.IsExecuted
                    If Retval Then Retval = SourceTrigger.ExecIsTriggerDisabled = TargetTrigger.ExecIsTriggerDisabled
                    If Retval Then Retval = SourceTrigger.IsExtendedProc = TargetTrigger.IsExtendedProc
                    If Retval Then Retval = SourceTrigger.ExecIsAnsiNullsOn = TargetTrigger.ExecIsAnsiNullsOn
                    If Retval Then Retval = SourceTrigger.ExecIsQuotedIdentOn = TargetTrigger.ExecIsQuotedIdentOn
                    If Retval Then Retval = SourceTrigger.IsCLR = TargetTrigger.IsCLR
                    If Retval Then
                        ' Both bodies are normalized by RemoveSpuriosCharactersFromString before
                        ' comparing. The length test is a cheap prefilter, and the binary StrComp
                        ' makes case differences in the body count as a difference.
                        s_text = RemoveSpuriosCharactersFromString(SourceTrigger.SQLText.ToString)
                        t_text = RemoveSpuriosCharactersFromString(TargetTrigger.SQLText.ToString)
                        Retval = t_text.Length = s_text.Length
                        If Retval Then Retval = StrComp(t_text, s_text, CompareMethod.Binary) = 0
                    End If
                    If Not Retval Then
                        ' When the parent table was changed, the trigger is reported only if the
                        ' source's parent table already exists on the target. When the parent is
                        ' the same, it is always reported.
                        If IIf(mvarDBIsCaseSensitive, SourceTrigger.ParentName, SourceTrigger.ParentName.ToLowerInvariant) <> IIf(mvarDBIsCaseSensitive, TargetTrigger.ParentName, TargetTrigger.ParentName.ToLowerInvariant) Then
                            If TableExists(SourceTrigger.Schema, SourceTrigger.ParentName, TSQL.Server.Target) Then TriggersDiffer.Add("[" & SourceTrigger.Schema & "].[" & SourceTrigger.Name & "]")
                        Else
                            TriggersDiffer.Add("[" & SourceTrigger.Schema & "].[" & SourceTrigger.Name & "]")
                        End If
                    End If
                End If
            Next
        End With
        If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
        ' The collection is replaced by the sorted result of SortOutCollection, and the function
        ' returns True only when that result is empty.
        TriggersDiffer = SortOutCollection(TriggersDiffer)
        Return TriggersDiffer.Count = 0
    End Function
    ''' <summary>
    ''' Convenience overload that passes an empty filter, so no #a temp table is created and no join
    ''' is added.
    ''' </summary>
    Private Function GetCheckConstraintMetaDataWorker(ByVal Server As TSQL.Server, _
                                                      ByVal Schema As String, _
                                                      ByVal TableName As String, _
                                                      ByVal ConstraintName As String) As Dictionary(Of String, Dictionary(Of String, CheckConstraintProperties))

        Return GetCheckConstraintMetaDataWorker(Server, Schema, TableName, ConstraintName, New List(Of CreateObjectScripts.SchemaObjectNameType))

    End Function
    ''' <summary>
    ''' Reads check constraints from one server into a two-level dictionary: the table key maps to a
    ''' dictionary from constraint name to its properties. The query varies by server version, by
    ''' whether one table (and optionally one constraint) is requested, and by whether a table
    ''' filter is supplied.
    ''' </summary>
    Private Function GetCheckConstraintMetaDataWorker(ByVal Server As TSQL.Server, _
                                                    ByVal Schema As String, _
                                                    ByVal TableName As String, _
                                                    ByVal ConstraintName As String, _
                                                    ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, Dictionary(Of String, CheckConstraintProperties))

        Dim itm As CheckConstraintProperties
        Dim cn_name As String
        Dim DropTempTable As Boolean
        Dim SQLText As String
        Dim sError As String
        Dim RetVal As Dictionary(Of String, Dictionary(Of String, CheckConstraintProperties))
        Dim rs As SqlDataReader = Nothing
        Dim tname As String
        Dim sb As New StringBuilder
        Dim VN As Integer
        ' VN selects the catalog. Servers at SQL 2005 or later use sys.check_constraints, while
        ' older servers use sysobjects joined to syscomments.
        VN = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)
        sError = String.Empty
        RetVal = New Dictionary(Of String, Dictionary(Of String, CheckConstraintProperties))
        Try
            ' The filter is materialized as temp table #a by CreateTempTableForTableFilter. The
            ' queries below join on #a.id, and the Finally block drops it.
            If Filter.Count <> 0 Then
                CreateTempTableForTableFilter(Server, VN, Filter)
                DropTempTable = True

            End If
            With sb
                .Length = 0
                If VN >= SQL2005_VN Then
                    .Append("select schema_name(s.schema_id),object_name(s.parent_object_id),s.name,is_not_trusted,is_disabled,is_not_for_replication,definition")
                    .Append(" from sys.check_constraints s")
                    If VN >= SQL2012_VN Then
                        .Append(" left join sys.tables st on st.object_id = s.parent_object_id")
                    End If
                    ' A single table is targeted only when both Schema and TableName are
                    ' non-empty. Single quotes are doubled so the names stay inside the string
                    ' literals.
                    If Not Schema.Length = 0 And Not TableName.Length = 0 Then
                        .Append(" where s.parent_object_id=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')")
                        If Not ConstraintName.Length = 0 Then .Append(" and s.name='" & ConstraintName.Replace("'", "''") & "'")
                    Else
                        If Filter.Count <> 0 Then
                            ' In listing mode, constraints whose names start with
                            ' repl_identity_range_ are excluded. The pre-2005 branch has no such
                            ' exclusion.
                            .Append(" join #a on #a.id=s.parent_object_id where s.name not like 'repl_identity_range_%'")
                        Else
                            .Append(" where s.name not like 'repl_identity_range_%'")
                        End If
                    End If
                    ' These conditions start with " and" and rely on a WHERE clause already being
                    ' present, which both branches above provide. The left join keeps constraints
                    ' whose parent is not in sys.tables, since isnull maps the missing columns to
                    ' 0.
                    If VN >= SQL2012_VN Then
                        .Append(" and isnull(st.is_filetable,0) = 0")
                    End If
                    If VN >= SQL2016_VN Then
                        .Append(" and isnull(st.temporal_type,0) <> 1")
                    End If
                    ' Ordering by schema, table and name gives a stable build order. The pre-2005
                    ' query also orders by colid, so definition fragments arrive in sequence.
                    .Append(" order by 1,2,3")
                Else
                    ' On old servers a long definition is split across several syscomments rows of
                    ' the same constraint, distinguished by colid.
                    .Append("select user_name(so.[uid]),object_name(so.parent_obj),so.[name],objectproperty(so.id,'CnstIsNotTrusted'),objectproperty(so.id,'CnstIsDisabled')")
                    .Append(",objectproperty(so.id,'CnstIsNotRepl'),sc.text,sc.colid from sysobjects so join syscomments sc on sc.id=so.id and so.[type]='C'")
                    If Not Schema.Length = 0 And Not TableName.Length = 0 Then
                        .Append(" where so.parent_obj=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')")
                        If Not ConstraintName.Length = 0 Then .Append(" and so.[name]='" & ConstraintName.Replace("'", "''") & "'")
                    Else
                        If Filter.Count <> 0 Then
                            .Append(" join #a on #a.id=so.parent_obj")
                        End If
                    End If
                    .Append(" order by 1,2,3,sc.colid")
                End If
                SQLText = .ToString
            End With
            ' A failed query raises an exception carrying the server's error text. The Finally
            ' block still runs cleanup.
            If Not mvarTSQL.ExecuteWithRs(Server, SQLText, sError, rs) Then
                Throw New Exception(sError)
            End If
            Do While rs.Read
                ' A new extended_properties list is created for each row, so constraints never
                ' share the list later filled by FillSourceCheckConstraintDefinitions.
                With itm
                    .schema = rs.Item(0)
                    .table_name = rs.Item(1)
                    .name = rs.Item(2)
                    .is_not_trusted = rs.Item(3)
                    .is_disabled = rs.Item(4)
                    .is_not_for_replication = rs.Item(5)
                    .definition = rs.Item(6)
                    .extended_properties = New List(Of String)
                    If VN <= SQL2000_VN Then .colid = rs.Item("colid")
                End With

                ' Table and constraint keys are lowercased on case-insensitive databases so that
                ' source, target and callers can match regardless of case.
                If mvarDBIsCaseSensitive Then
                    tname = "[" & itm.schema & "].[" & itm.table_name & "]"
                    cn_name = itm.name
                Else
                    tname = ("[" & itm.schema & "].[" & itm.table_name & "]").ToLowerInvariant
                    cn_name = itm.name.ToLowerInvariant
                End If
                If RetVal.ContainsKey(tname) Then
                    ' Pre-2005 rows for the same constraint are merged. A higher colid is appended
                    ' after the stored text, and a lower one is prepended and its colid kept. For
                    ' example, colid 1 "([a]>" stored and then colid 2 "(0))" gives "([a]>(0))".
                    If VN <= SQL2000_VN Then
                        If RetVal(tname).ContainsKey(cn_name) Then
                            If itm.colid > RetVal(tname)(cn_name).colid Then
                                itm.definition = RetVal(tname)(cn_name).definition & itm.definition
                            Else
                                itm.definition = itm.definition & RetVal(tname)(cn_name).definition
                                itm.colid = RetVal(tname)(cn_name).colid
                            End If
                            RetVal(tname)(cn_name) = itm
                        Else
                            RetVal(tname).Add(cn_name, itm)
                        End If
                    Else
                        ' On 2005 and later there is one row per constraint, so a repeated
                        ' normalized name under the same table makes Add throw.
                        RetVal(tname).Add(cn_name, itm)
                    End If
                Else
                    RetVal.Add(tname, New Dictionary(Of String, CheckConstraintProperties))
                    RetVal(tname).Add(cn_name, itm)
                End If
            Loop
            Return RetVal
        Finally
            ' Cleanup runs on both success and failure. The reader is closed first because the
            ' drop statement is sent through the same TSQL object.
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
            If DropTempTable Then
                mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError)
            End If
        End Try


    End Function

    ''' <summary>
    ''' Fetches the constraint's properties with GetCheckConstraintAsStructure and formats them with
    ''' the overload below.
    ''' </summary>
    Friend Function GetCheckDefinitionAsSQL(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TableName As String, ByVal CheckName As String) As String

        Dim tDef As CheckConstraintProperties

        tDef = GetCheckConstraintAsStructure(Server, Schema, TableName, CheckName)

        Return GetCheckDefinitionAsSQL(tDef)


    End Function

    ''' <summary>
    ''' Builds an ALTER TABLE ... ADD CONSTRAINT ... CHECK script with the definition on its own
    ''' line. For example, an untrusted, disabled CK on dbo.T with "([a]&gt;(0))" yields "ALTER
    ''' TABLE [dbo].[T] WITH NOCHECK ADD CONSTRAINT [CK] CHECK", then "([a]&gt;(0))", then "ALTER
    ''' TABLE [dbo].[T] NOCHECK CONSTRAINT [CK]".
    ''' </summary>
    Friend Function GetCheckDefinitionAsSQL(ByVal CheckConstraint As CheckConstraintProperties) As String

        Dim mySQL As String
        Dim sb As New StringBuilder

        sb.Append("ALTER TABLE [" & CheckConstraint.schema & "].[" & CheckConstraint.table_name & "]")
        If CheckConstraint.is_not_trusted Then
            sb.Append(" WITH NOCHECK")
        End If
        sb.Append(" ADD CONSTRAINT [" & CheckConstraint.name & "] CHECK")
        If CheckConstraint.is_not_for_replication Then
            sb.Append(" NOT FOR REPLICATION")
        End If
        sb.AppendLine(" ")
        sb.Append(CheckConstraint.definition)

        ' The second statement is emitted only when the constraint is both untrusted and disabled.
        ' A disabled constraint that is still trusted gets no disabling statement.
        If CheckConstraint.is_not_trusted AndAlso CheckConstraint.is_disabled Then
            sb.AppendLine()
            sb.Append("ALTER TABLE [" & CheckConstraint.schema & "].[" & CheckConstraint.table_name & "] NOCHECK CONSTRAINT [" & CheckConstraint.name & "]")
        End If
        mySQL = sb.ToString

        GetCheckDefinitionAsSQL = mySQL

    End Function
    ''' <summary>
    ''' Looks up one constraint using keys normalized like the metadata dictionaries. Source lookups
    ''' use the cached full set, while target lookups query just that table and constraint. A name
    ''' that is not found throws KeyNotFoundException from the indexer.
    ''' </summary>
    Friend ReadOnly Property GetCheckConstraintAsStructure(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TableName As String, ByVal ConstraintName As String) As CheckConstraintProperties
        Get
            Dim TName As String
            Dim CName As String
            TName = IIf(mvarDBIsCaseSensitive, "[" & Schema & "].[" & TableName & "]", ("[" & Schema & "].[" & TableName & "]").ToLowerInvariant)
            CName = IIf(mvarDBIsCaseSensitive, ConstraintName, ConstraintName.ToLowerInvariant)
            If Server = TSQL.Server.Source Then
                Return GetCheckConstraintMetaData(Server)(TName)(CName)
            Else
                Return GetCheckConstraintMetaDataWorker(TSQL.Server.Target, Schema, TableName, ConstraintName)(TName)(CName)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Replaces the source cache with the constraints of the filtered tables. Unless extended
    ''' properties are excluded or the source is Azure, it then appends each constraint's extended
    ''' property entries to its extended_properties list.
    ''' </summary>
    Friend Sub FillSourceCheckConstraintDefinitions(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType))


        g_dicCheckConstraintsSource = GetCheckConstraintMetaDataWorker(TSQL.Server.Source, String.Empty, String.Empty, String.Empty, Filter)

        Dim dicEntry As KeyValuePair(Of String, List(Of String))
        Dim EPObjectSchema As String
        Dim EPObjectName As String
        Dim EPObjectNameOriginal As String
        Dim EPSubObjectName As String
        If Not g_oUserSettings.ExcludeExtendedProperties And ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
            ' Collect constraint extended properties as well: this extra column filled at this stage...
            For Each dicEntry In GetExtendedProperties(DatabaseObjectTypes.db_CheckConstraint, String.Empty, String.Empty)
                EPObjectSchema = String.Empty
                EPObjectName = String.Empty
                EPSubObjectName = String.Empty
                ' The key is normalized for case and then split twice, first into schema and
                ' remainder, then the remainder into table and sub-object. The table key is
                ' rebuilt in the cache's "[schema].[table]" form so it can be looked up.
                EPObjectNameOriginal = IIf(mvarDBIsCaseSensitive, dicEntry.Key, dicEntry.Key.ToLowerInvariant)
                SeperateOwnerNameFromString(EPObjectNameOriginal, EPObjectSchema, EPObjectName)
                SeperateOwnerNameFromString(EPObjectName, EPObjectName, EPSubObjectName)
                EPObjectNameOriginal = "[" & EPObjectSchema & "].[" & EPObjectName & "]"
                ' Extended properties whose table or constraint is not in the cache are ignored,
                ' for example those of tables excluded by the filter.
                If g_dicCheckConstraintsSource.ContainsKey(EPObjectNameOriginal) AndAlso g_dicCheckConstraintsSource(EPObjectNameOriginal).ContainsKey(EPSubObjectName) Then
                    g_dicCheckConstraintsSource(EPObjectNameOriginal).Item(EPSubObjectName).extended_properties.AddRange(dicEntry.Value)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Source metadata is filled lazily, with no filter, only when the cache is empty, so a source
    ''' without check constraints is queried again on every call. Target metadata is always queried
    ''' afresh.
    ''' </summary>
    Private ReadOnly Property GetCheckConstraintMetaData(ByVal Server As TSQL.Server) As Dictionary(Of String, Dictionary(Of String, CheckConstraintProperties))
        Get
            Dim RetVal As Dictionary(Of String, Dictionary(Of String, CheckConstraintProperties))

            If Server = TSQL.Server.Source Then
                If g_dicCheckConstraintsSource.Count = 0 Then
                    FillSourceCheckConstraintDefinitions(New List(Of CreateObjectScripts.SchemaObjectNameType))
                End If
                RetVal = g_dicCheckConstraintsSource
            Else
                RetVal = GetCheckConstraintMetaDataWorker(TSQL.Server.Target, String.Empty, String.Empty, String.Empty)
            End If

            Return RetVal

        End Get

    End Property

    ''' <summary>
    ''' Walks the target constraints and compares each one that also exists in the source.
    ''' Constraints present on one side only are not reported. It returns False without touching
    ''' ChecksDiffer when processing was stopped, and True when either side has no constraints.
    ''' </summary>
    Public Function NoChecksDiffer(ByRef ChecksDiffer As Collection) As Boolean

        Dim tD As CheckConstraintProperties, sT As CheckConstraintProperties
        Dim Retval As Boolean
        Dim myTarget As Dictionary(Of String, Dictionary(Of String, CheckConstraintProperties))
        Dim mySource As Dictionary(Of String, Dictionary(Of String, CheckConstraintProperties))
        Dim tS As String, sS As String

        If g_oUserSettings.StopProcessing Then Return False
        ChecksDiffer = New Collection
        mySource = GetCheckConstraintMetaData(TSQL.Server.Source)

        If mySource.Count = 0 Then Return True

        myTarget = GetCheckConstraintMetaData(TSQL.Server.Target)

        If myTarget.Count = 0 Then Return True

        For Each dicEntryTable As KeyValuePair(Of String, Dictionary(Of String, CheckConstraintProperties)) In myTarget
            If mySource.ContainsKey(dicEntryTable.Key) Then
                For Each dicEntryC As KeyValuePair(Of String, CheckConstraintProperties) In dicEntryTable.Value
                    If mySource(dicEntryTable.Key).ContainsKey(dicEntryC.Key) Then
                        tD = dicEntryC.Value
                        sT = mySource(dicEntryTable.Key)(dicEntryC.Key)
                        Retval = True

                        ' The flags are compared in sequence, and any mismatch skips the
                        ' definition comparison.
                        If Retval Then Retval = tD.is_disabled = sT.is_disabled
                        If Retval Then Retval = tD.is_not_for_replication = sT.is_not_for_replication
                        If Retval Then Retval = tD.is_not_trusted = sT.is_not_trusted
                        'don't check the ExtenedPropertyValue for this check as this is the 1st column of this check constraint and does always differ from null to a value (is_ms_shipped or txtDesc property.
                        If Retval Then
                            ' Definitions are compared in three steps: exact text first, then text
                            ' after TrimOffCrapCharacters on both sides, and finally
                            ' FormulaIsTheSame when the trimmed texts still differ.
                            Retval = tD.definition = sT.definition
                            If Not Retval Then
                                tS = TrimOffCrapCharacters(sT.definition)
                                sS = TrimOffCrapCharacters(tD.definition)
                                If tS <> sS Then
                                    Retval = FormulaIsTheSame(tS, sS)
                                Else
                                    Retval = True
                                End If
                            End If
                        End If

                        ' Differences are reported as "[schema].[table].[constraint]", using the
                        ' target's names.
                        If Not Retval Then ChecksDiffer.Add("[" & tD.schema & "].[" & tD.table_name & "].[" & tD.name & "]")

                    End If
                Next
            End If
        Next
        Return ChecksDiffer.Count = 0
    End Function
    ''' <summary>
    ''' Fetches the named constraint's index properties from the given server with
    ''' GetIndexAsStructure and formats them as an ALTER TABLE script.
    ''' </summary>
    Friend Function GetPKandUQDefinition(ByVal TableSchema As String, ByVal TableName As String, ByVal ConstraintName As String, ByVal ExecuteOnServer As TSQL.Server) As String

        Dim tConstraint As IndexProperties

        tConstraint = GetIndexAsStructure(ExecuteOnServer, TableSchema, TableName, True, True, ConstraintName)

        Return GetPKandUQDefinition(tConstraint)


    End Function

    ''' <summary>
    ''' Builds an unnamed, tab-indented PRIMARY KEY or UNIQUE clause for a table type.
    ''' IGNORE_DUP_KEY is always stated explicitly.
    ''' </summary>
    Friend Function GetTableTypePKandUQDefinition(ByVal tConstraint As IndexProperties) As String

        Dim sb As New StringBuilder

        sb.Append(vbTab)
        If tConstraint.is_primary_key Then
            sb.Append("PRIMARY KEY")
        Else
            sb.Append("UNIQUE")
        End If
        If tConstraint.index_type = IndexType.CLUSTERED Then
            sb.AppendLine(" CLUSTERED")
        Else
            sb.AppendLine(" NONCLUSTERED")
        End If
        sb.AppendLine(vbTab & "(")
        ' Each column after the first goes on its own line with a leading comma. For example
        ' "[a],[b]" becomes "[a]", then a new line with two tabs and ",[b]".
        sb.AppendLine(vbTab & vbTab & tConstraint.columns.ToString.Replace(",[", vbNewLine & vbTab & vbTab & ",["))
        sb.Append(vbTab & ")")
        If tConstraint.ignore_dup_key Then
            sb.AppendLine(" WITH (IGNORE_DUP_KEY = ON)")
        Else
            sb.AppendLine(" WITH (IGNORE_DUP_KEY = OFF)")
        End If


        GetTableTypePKandUQDefinition = sb.ToString

    End Function
    ''' <summary>
    ''' Builds a named PRIMARY KEY or UNIQUE constraint, either as a full ALTER TABLE statement or
    ''' as a bare CONSTRAINT clause for use inside CREATE TABLE. Index options are emitted in the
    ''' modern WITH (...) form or the legacy WITH FILLFACTOR form.
    ''' </summary>
    Friend Function GetPKandUQDefinition(ByVal tConstraint As IndexProperties, Optional ByVal IncludeAlterTableSyntax As Boolean = True) As String

        Dim sb As New StringBuilder

        If IncludeAlterTableSyntax Then
            sb.Append("ALTER TABLE [" & tConstraint.schema & "].[" & tConstraint.table_view_name & "] ADD CONSTRAINT [" & tConstraint.name & "]")
        Else
            sb.Append("CONSTRAINT [" & tConstraint.name & "]")
        End If
        If tConstraint.is_primary_key Then
            sb.AppendLine(" PRIMARY KEY")
        Else
            sb.AppendLine(" UNIQUE")
        End If
        If tConstraint.index_type = IndexType.CLUSTERED Then
            sb.AppendLine(vbTab & "CLUSTERED")
        Else
            sb.AppendLine(vbTab & "NONCLUSTERED")
        End If
        sb.AppendLine(vbTab & "(")
        sb.AppendLine(vbTab & vbTab & tConstraint.columns.ToString.Replace(",[", vbNewLine & vbTab & vbTab & ",["))
        sb.Append(vbTab & ")")

        ' And binds tighter than Or, so the option block is used when both servers are SQL 2005 or
        ' later, or whenever the constraint has partitioning columns.
        If mvarTSQL.TargetServerVersion >= SQL2005_VN And mvarTSQL.SourceServerVersion >= SQL2005_VN Or tConstraint.partitioning_columns.Length <> 0 Then
            sb.AppendLine(vbTab & "WITH")
            sb.AppendLine(vbTab & "(")
            If mvarTSQL.TargetServerEdition <> TSQL.ServerEdition.SQLAzure Then
                If tConstraint.is_padded Then
                    sb.AppendLine(vbTab & vbTab & "PAD_INDEX = ON")
                Else
                    sb.AppendLine(vbTab & vbTab & "PAD_INDEX = OFF")
                End If
            End If
            ' On Azure, PAD_INDEX is omitted, so STATISTICS_NORECOMPUTE becomes the first option
            ' and must not carry a leading comma.
            sb.Append(ControlChars.Tab, 2)
            If mvarTSQL.TargetServerEdition <> TSQL.ServerEdition.SQLAzure Then

                sb.Append(",")
            End If
            If tConstraint.no_recompute Then
                sb.AppendLine("STATISTICS_NORECOMPUTE = ON")
            Else
                sb.AppendLine("STATISTICS_NORECOMPUTE = OFF")
            End If
            If tConstraint.ignore_dup_key Then
                sb.AppendLine(vbTab & vbTab & ",IGNORE_DUP_KEY = ON")
            Else
                sb.AppendLine(vbTab & vbTab & ",IGNORE_DUP_KEY = OFF")
            End If
            If mvarTSQL.TargetServerEdition <> TSQL.ServerEdition.SQLAzure Then
                If tConstraint.allow_row_locks Then
                    sb.AppendLine(vbTab & vbTab & ",ALLOW_ROW_LOCKS = ON")
                Else
                    sb.AppendLine(vbTab & vbTab & ",ALLOW_ROW_LOCKS = OFF")
                End If
                If tConstraint.allow_page_locks Then
                    sb.AppendLine(vbTab & vbTab & ",ALLOW_PAGE_LOCKS = ON")
                Else
                    sb.AppendLine(vbTab & vbTab & ",ALLOW_PAGE_LOCKS = OFF")
                End If
            End If

            ' A fill factor of 0 is treated as unset and omitted, as it is when the user chose to
            ' ignore index fill factors.
            If tConstraint.fill_factor > 0 And Not g_oUserSettings.IgnoreIndexFillfactor Then
                sb.AppendLine(vbTab & vbTab & ",FILLFACTOR = " & tConstraint.fill_factor)
            End If
            sb.Append(vbTab & ")")
        Else
            ' Older servers get only the legacy WITH FILLFACTOR = n form, and no other index
            ' options.
            If tConstraint.fill_factor > 0 And Not g_oUserSettings.IgnoreIndexFillfactor Then
                sb.Append(" WITH FILLFACTOR = " & tConstraint.fill_factor)
            End If
        End If

        ' The storage clause is skipped for Azure targets. Otherwise it names the data space,
        ' followed by the partitioning columns in parentheses when there are any.
        If mvarTSQL.TargetServerEdition <> TSQL.ServerEdition.SQLAzure Then
            sb.Append(" ON [" & tConstraint.data_space_name & "]")
            If tConstraint.partitioning_columns.Length <> 0 Then
                sb.Append(" (" & tConstraint.partitioning_columns.ToString & ")")
            End If
        End If


        GetPKandUQDefinition = sb.ToString

    End Function
    ''' <summary>
    ''' Looks up the foreign key's structure on the given server with GetFKStructure and formats it
    ''' with the GetFKDefinition overload that takes that structure.
    ''' </summary>
    Friend Function GetFKDefinition(ByVal fkSchema As String, ByVal FKTableName As String, ByVal fkname As String, ByVal ExecuteOnServer As TSQL.Server) As String
        Return GetFKDefinition(GetFKStructure(fkSchema, FKTableName, fkname, ExecuteOnServer))
    End Function
End Class
