' Counts the database objects of each scripting type on the source or target server and returns
' one count record per type. GetAllObjectsTypesByCount reads the chosen server's version and
' edition, then picks a catalog query for each type: the older system tables for SQL 2000 and
' earlier, the sys catalog views for later versions, with extra filters that depend on version and
' edition. Each query goes through mvarTSQL, and each result is appended to a list in a fixed
' sequence. Every call ends by disconnecting mvarTSQL, whether it succeeds or throws. The three
' GetAll*Objects wrappers only choose which server and version to pass to the two-argument
' GetAllObjects.
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Returns entries in this order: logins, users, application roles, roles, data types, CLR
    ''' types (2005 and later), then the grouped sys.objects types, then full-text catalogs (not
    ''' Azure), then the 2005-and-later types. Older servers and Azure get fewer entries, so callers
    ''' must match entries by ObjectType rather than by position. Any failed query throws an
    ''' Exception carrying the message that ExecuteWithRs returned.
    ''' </summary>
    Friend Function GetAllObjectsTypesByCount(ByVal server As TSQL.Server) As CompAndSync.ObjectsTypeByCount()
        Dim rs As SqlDataReader = Nothing
        Dim oData As CompAndSync.ObjectsTypeByCount
        Dim mvarSQL As String
        Dim mvarMessage As String = String.Empty
        Dim list As New List(Of CompAndSync.ObjectsTypeByCount)()
        Dim objectType As String
        Dim serverVersion As Integer
        Dim serverEdition As TSQL.ServerEdition
        Dim noDefObjectTypesCol As List(Of String)
        Dim implemented As Boolean
        Dim coll As Collection

        Try
            ' IIf evaluates both branches before choosing one, so the source and target values are
            ' both read on every call. The chosen Object is then converted with CInt or CType.
            serverVersion = CInt(IIf(server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion))
            serverEdition = CType(IIf(server = TSQL.Server.Source, _
                                    mvarServerSourceEdition, mvarServerTargetEdition), TSQL.ServerEdition)

            coll = Nothing
            ' coll is set to Nothing first and is filled by NoLoginsMissing; the Boolean tells it
            ' which side is being read. Only the Count of the collection is used, and it becomes
            ' the login entry.
            NoLoginsMissing(coll, server = TSQL.Server.Source)

            oData.Count = coll.Count
            oData.ObjectType = ScriptingObjectType.Login
            list.Add(oData)

            ' Counts users only. Roles and application roles are excluded, and so are the built-in
            ' principals dbo, INFORMATION_SCHEMA and sys. On SQL 2000, guest is counted even when
            ' it has no database access.
            If serverVersion <= SQL2000_VN Then
                mvarSQL = "select count(*) from sysusers where isapprole=0 and issqlrole=0 " & _
                            "and [name] not in('dbo','INFORMATION_SCHEMA','sys')and (hasdbaccess=1 or name='guest')"
            Else
                'Only users, not roles, application roles or replication application roles
                mvarSQL = "select count(*) from sys.database_principals where [type] " & _
                            "not in('R','A')and [name] not in('dbo','INFORMATION_SCHEMA','sys','repllinkproxy') " & _
                            "and [name] not like 'REPLCERTUSR_REPLCERT_%'"
            End If
            ' Every single-value query follows the same pattern. On failure, ExecuteWithRs returns
            ' False and fills mvarMessage. On success a count(*) yields exactly one row, so a
            ' single Read before rs(0) is enough. The reader is closed before rs is reused.
            If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                Throw New Exception(mvarMessage)
            End If
            rs.Read()
            oData.Count = CInt(rs(0))
            oData.ObjectType = ScriptingObjectType.User
            list.Add(oData)
            rs.Close()

            ' Application roles: isapprole on SQL 2000, principal type 'A' on later versions.
            If serverVersion <= SQL2000_VN Then
                mvarSQL = "select count(*) from sysusers where isapprole=1"
            Else
                mvarSQL = "select count(*) from sys.database_principals where [type] = 'A'"
            End If
            If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                Throw New Exception(mvarMessage)
            End If
            rs.Read()
            oData.Count = CInt(rs(0))
            oData.ObjectType = ScriptingObjectType.ApplicationRole
            list.Add(oData)
            rs.Close()

            ' On SQL 2000 the fixed database roles are excluded by name. On later versions
            ' is_fixed_role does that job, and public and roles named MSmerge_ are removed as
            ' well.
            If serverVersion <= SQL2000_VN Then
                mvarSQL = "select count(*) from sysusers where issqlrole=1 and gid!=0 and [name] not in('db_owner','db_accessadmin'," & _
                                    "'db_securityadmin','db_ddladmin','db_backupoperator','db_datareader','db_datawriter'," & _
                                    "'db_denydatareader','db_denydatawriter')"
            Else
                'Only user-defined roles, not fixed roles or replication roles
                mvarSQL = "select count(*) from sys.database_principals where [type] = 'R' and is_fixed_role=0" & _
                            " and [name]!='public' and name not like 'MSmerge_%'"
            End If
            If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                Throw New Exception(mvarMessage)
            End If
            rs.Read()
            oData.Count = CInt(rs(0))
            oData.ObjectType = ScriptingObjectType.Role
            list.Add(oData)
            rs.Close()

            'User-defined data types
            If serverVersion <= SQL2000_VN Then
                ' Alias data types only. On later versions assembly (CLR) types are left out here
                ' because they are counted separately below.
                mvarSQL = "select count(*) from systypes where xtype<>xusertype and xusertype=usertype"
            Else
                'does not include CLR types
                mvarSQL = "select count(*) from sys.types where is_user_defined=1 and is_assembly_type=0"
            End If
            If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                Throw New Exception(mvarMessage)
            End If
            rs.Read()
            oData.Count = CInt(rs(0))
            oData.ObjectType = ScriptingObjectType.DataType
            list.Add(oData)
            rs.Close()

            'User-defined CLR data types
            If serverVersion >= SQL2005_VN Then
                ' CLR types exist only from SQL 2005, so older servers get no CLR entry at all,
                ' not even a zero.
                mvarSQL = "select count(*) from sys.types where is_user_defined=1 and is_assembly_type=1"
                If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                    Throw New Exception(mvarMessage)
                End If
                rs.Read()
                oData.Count = CInt(rs(0))
                oData.ObjectType = ScriptingObjectType.CLRDataType
                list.Add(oData)
                rs.Close()
            End If

            'Tables, functions, views and stored procedures
            If serverVersion <= SQL2000_VN Then
                'includes inline and table funcions!
                mvarSQL = "select count(*),type from (select type=case when type in ('IF','TF') then 'FN' " & _
                                    "when type='X' then 'P' else type end from sysobjects where [type] " & _
                                    "not in ('S','L','RF') and objectproperty(id,'IsConstraint')=0 and (objectproperty(id,'IsMSShipped')=0 " & _
                                    "or (user_name(uid)='dbo' and name='dtproperties')))r group by type"
            ElseIf (serverEdition = TSQL.ServerEdition.SQLAzure) Then
                ' Azure branch. The CASE folds several type codes into one before grouping: TA
                ' becomes TR; IF, TF, FS, FT and TT become FN; X and PC become P. Grouping on the
                ' folded code yields at most one row per code. For example, 4 TF plus 2 FS come
                ' back as a single FN row with a count of 6.
                mvarSQL = "select count(*),type from (select type = case when so.[type]='TA' then 'TR'" & _
                          " when so.[type] in ('IF','TF','FS','FT','IF','TT') then 'FN' when so.[type] in ('X','PC') then 'P' else so.[type] end" & _
                          " from sys.objects so"

                ' sys.tables is joined only on 2016 and later, because the temporal_type filter
                ' added below needs the alias st. The join must be appended before the WHERE
                ' clause.
                If serverVersion >= SQL2016_VN Then
                    'SQL Server 2016 introduces system-versioned tables
                    mvarSQL &= " left join sys.tables st on so.object_id = st.object_id"
                End If
                ' parent_object_id=0 keeps only top-level objects, but triggers are let through
                ' even though they have a parent table. Constraints, keys, system tables and
                ' internal or plan-guide types are excluded by code.
                mvarSQL &= " where (so.parent_object_id=0 or so.type in ('TA','TR')) and so.[type] not in ('S','L','RF','IT','PG','C','F','PK','UQ')" & _
                    " and so.is_ms_shipped=0"

                If serverVersion >= SQL2016_VN Then
                    'Exclude system-versioned history tables
                    mvarSQL &= " and isnull(st.temporal_type,0) <> 1"
                End If

                ' Closes the derived table r that the outer count(*)...group by reads from.
                mvarSQL &= ")r group by type"
            Else
                ' On-premises branch for 2005 and later. It uses the same type folding as Azure,
                ' and it also left joins the microsoft_database_tools_support extended property so
                ' that tool-created objects can be filtered out in the WHERE clause.
                mvarSQL = "select count(*),type from (select type=case when so.[type]='TA' then 'TR'" & _
                            " when so.[type] in ('IF','TF','FS','FT','IF','TT') then 'FN' when so.[type] in ('X','PC') then 'P' else so.[type] end" & _
                            " from sys.objects so" & _
                            " left join sys.extended_properties ep on ep.major_id=so.object_id" & _
                            " and ep.minor_id=0 and ep.class=1" & _
                            " and ep.name=N'microsoft_database_tools_support'"

                ' st is joined from 2012, which covers both the filetable filter and the 2016
                ' temporal filter below. This relies on SQL2016_VN being at least SQL2012_VN.
                If serverVersion >= SQL2012_VN Then
                    'filetables introduced in SQL Server 2012
                    mvarSQL &= " left join sys.tables st on so.object_id = st.object_id"
                End If


                ' ep.major_id is null drops any object carrying the tools-support property, except
                ' sysdiagrams, which is kept either way.
                mvarSQL &= " where (so.parent_object_id=0 or so.type in ('TA','TR')) and so.[type] not in ('S','L','RF','IT','PG','C','F','PK','UQ')" & _
                    " and (ep.major_id is null or so.name='sysdiagrams')"


                'filter out internal objects of types 'SQ', 'IT', 'S'...
                mvarSQL &= " and so.is_ms_shipped=0"

                If serverVersion >= SQL2012_VN Then
                    ' isnull lets objects that are not tables pass, since their st columns are
                    ' null after the left join.
                    mvarSQL &= " and isnull(st.is_filetable,0) = 0"
                End If

                If serverVersion >= SQL2016_VN Then
                    'Exclude system-versioned history tables
                    mvarSQL &= " and isnull(st.temporal_type,0) <> 1"
                End If

                ' Drops replication-generated procedures and triggers by name prefix, so that they
                ' are not counted as user objects.
                mvarSQL &= " and so.[name] not like 'sp_MSupd_%'" & _
                " and so.[name] not like 'sp_MSdel_%' and so.[name] not like 'sp_MSins_%' and so.[name] not like 'sp_MSsync_%'" & _
                " and so.[name] not like 'sp_MScft_%' and so.[name] not like 'sp_MSsync_upd_trig_%'" & _
                " and so.[name] not like 'MSmerge_del_%' and so.[name] not like 'MSmerge_ins_%'" & _
                " and so.[name] not like 'MSmerge_upd_%' and so.[name] not like 'trg_MSsync_del_%'" & _
                " and so.[name] not like 'trg_MSsync_ins_%' and so.[name] not like 'trg_MSsync_upd_%'" & _
                " and so.[name] not like 'MSmerge_disabledml_%'"

                'Exclude immediate-updating conflict tables and their associated procedure/trigger objects
                If ReplicationConflictTableNamePrefixes.Count <> 0 Then
                    ' Each prefix adds a further NOT LIKE clause, with single quotes doubled so
                    ' the literal stays well formed. For example, a prefix of O'x becomes and
                    ' so.name not like 'O''x%'.
                    For Each s As String In ReplicationConflictTableNamePrefixes
                        mvarSQL &= " and so.name not like '" & s.Replace("'", "''") & "%'"
                    Next
                End If

                ' Closes the derived table, as in the Azure branch.
                mvarSQL &= ")r group by type"
            End If

            ' The type codes the loop below expects. Each code that comes back in a row is
            ' removed, so whatever remains afterwards had no objects and is added with a count of
            ' zero.
            noDefObjectTypesCol = New List(Of String)(New String() {"D", "FN", "P", "R", "TR", "U", "V", "AF", "SN", "SQ", "SO"})

            'Execute the query to obtain the object counts by type
            implemented = False
            If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                Throw New Exception(mvarMessage)
            End If
            ' implemented is reset for each row. Setting it to True in the Case Else suppresses
            ' the add for an unknown code.
            While rs.Read()
                implemented = False
                oData.Count = CInt(rs(0))
                ' The type column is fixed-width and may carry a trailing space (for example "U
                ' "), so it is trimmed and upper-cased before matching.
                objectType = rs(1).ToString.Trim.ToUpperInvariant
                If noDefObjectTypesCol.Contains(objectType) Then
                    ' Example: if the rows are U=12 and P=3, then U and P are removed here. The
                    ' later loop then adds zero entries for D, FN, R, TR, V, AF, SN, SQ and SO.
                    noDefObjectTypesCol.Remove(objectType)
                End If
                Select Case objectType
                    Case "D"
                        oData.ObjectType = ScriptingObjectType.Default
                    Case "FN"
                        oData.ObjectType = ScriptingObjectType.Function
                        'case "PC" - combined with 'P' before adding
                    Case "P"
                        oData.ObjectType = ScriptingObjectType.StoredProcedure
                    Case "R"
                        oData.ObjectType = ScriptingObjectType.Rule
                    Case "TR"
                        oData.ObjectType = ScriptingObjectType.Trigger
                    Case "U"
                        oData.ObjectType = ScriptingObjectType.Table
                    Case "V"
                        oData.ObjectType = ScriptingObjectType.View
                    Case "AF"
                        oData.ObjectType = ScriptingObjectType.Aggregate
                    Case "SN"
                        oData.ObjectType = ScriptingObjectType.Synonym
                    Case "SQ"
                        oData.ObjectType = ScriptingObjectType.Queue
                    Case "SO"
                        oData.ObjectType = ScriptingObjectType.SequenceObject
                    Case Else
                        ' An unknown code is only reported through CompareStatus; it does not stop
                        ' the count. No entry is added for it.
                        RaiseEvent CompareStatus("WARNING: Object type not handled: " & objectType, 0, 0)
                        implemented = True
                End Select
                If implemented = False Then
                    list.Add(oData)
                End If
            End While
            rs.Close()

            'Deal with missing objects
            oData.Count = 0
            ' Every remaining code comes from the fixed list at 184, so each one matches a Case
            ' below and no branch is left without a type.
            For Each objectType In noDefObjectTypesCol
                Select Case objectType
                    Case "D"
                        oData.ObjectType = ScriptingObjectType.Default
                    Case "FN"
                        oData.ObjectType = ScriptingObjectType.Function
                        'case "PC" - combined with 'P' before adding
                    Case "P"
                        oData.ObjectType = ScriptingObjectType.StoredProcedure
                    Case "R"
                        oData.ObjectType = ScriptingObjectType.Rule
                    Case "TR"
                        oData.ObjectType = ScriptingObjectType.Trigger
                    Case "U"
                        oData.ObjectType = ScriptingObjectType.Table
                    Case "V"
                        oData.ObjectType = ScriptingObjectType.View
                    Case "AF"
                        oData.ObjectType = ScriptingObjectType.Aggregate
                    Case "SN"
                        oData.ObjectType = ScriptingObjectType.Synonym
                    Case "SQ"
                        oData.ObjectType = ScriptingObjectType.Queue
                    Case "SO"
                        oData.ObjectType = ScriptingObjectType.SequenceObject
                End Select
                list.Add(oData)
            Next

            'Full-text catalogs
            If Not serverEdition = TSQL.ServerEdition.SQLAzure Then
                'SQL Azure Edition does not support Full-text catalogs
                If serverVersion <= SQL2000_VN Then
                    mvarSQL = "select count(*) from sysfulltextcatalogs"
                Else
                    mvarSQL = "select count(*) from sys.fulltext_catalogs"
                End If
                If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                    Throw New Exception(mvarMessage)
                End If
                rs.Read()
                oData.Count = CInt(rs(0))
                oData.ObjectType = ScriptingObjectType.FullTextCatalog
                list.Add(oData)
                rs.Close()
            End If

            ' Everything from here on uses catalog views that exist only from SQL 2005.
            If serverVersion >= SQL2005_VN Then

                'Database triggers
                mvarSQL = "select count(*) from sys.triggers where parent_class=0 and is_ms_shipped=0"
                If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                    Throw New Exception(mvarMessage)
                End If
                rs.Read()
                oData.Count = CInt(rs(0))
                oData.ObjectType = ScriptingObjectType.DatabaseTrigger
                list.Add(oData)
                rs.Close()

                'Schemas
                mvarSQL = "select count(*) from sys.schemas sc" & _
                            " left join sys.database_principals dp" & _
                            " on dp.principal_id=sc.[schema_id]" & _
                            " where isnull(dp.is_fixed_role,0)=0 and sc.name" & _
                            " not in ('dbo','guest','INFORMATION_SCHEMA','sys')" & _
                            " and sc.name not like 'MSmerge_%'" & _
                            " and sc.name not like 'MSReplPAL_%' and sc.name <> 'MStran_PAL_role'"
                If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                    Throw New Exception(mvarMessage)
                End If
                rs.Read()
                oData.Count = CInt(rs(0))
                oData.ObjectType = ScriptingObjectType.Schema
                list.Add(oData)
                rs.Close()

                'XML schema collection
                mvarSQL = "select count(*) from sys.xml_schema_collections where name<>'sys'"
                If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                    Throw New Exception(mvarMessage)
                End If
                rs.Read()
                oData.Count = CInt(rs(0))
                oData.ObjectType = ScriptingObjectType.XMLSchemaCollection
                list.Add(oData)
                rs.Close()

                'Assembly
                If serverVersion >= SQL2008_VN Then
                    ' Only user-defined assemblies apply to SQL2008, where assemblies
                    ' may be included for user defined types. System-shipped assemblies
                    ' are provided by the installation of SQL2008 as well and should
                    ' not be affected. 
                    mvarSQL = "select count(*) from sys.assemblies where is_user_defined=1"
                Else
                    mvarSQL = "select count(*) from sys.assemblies"
                End If

                If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                    Throw New Exception(mvarMessage)
                End If
                rs.Read()
                oData.Count = CInt(rs(0))
                oData.ObjectType = ScriptingObjectType.Assembly
                list.Add(oData)
                rs.Close()

                ' On Azure, the Service Broker and partition counts below are skipped entirely, so
                ' no entries for those types are returned.
                If Not serverEdition = TSQL.ServerEdition.SQLAzure Then
                    'SQL Azure Edition does not support Service Broker objects
                    'Message types
                    mvarSQL = "select count(*) from sys.service_message_types" & _
                                " where name not like 'http://schemas.microsoft.com/SQL/%' and name<>'DEFAULT'" 'Exclude system generated folders
                    If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                        Throw New Exception(mvarMessage)
                    End If
                    rs.Read()
                    oData.Count = CInt(rs(0))
                    oData.ObjectType = ScriptingObjectType.ServiceBrokerMessageType
                    list.Add(oData)
                    rs.Close()

                    'Services
                    mvarSQL = "select count(*) from sys.services" & _
                                " where name not like 'http://schemas.microsoft.com/SQL/%'" 'Exclude system generated folders
                    If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                        Throw New Exception(mvarMessage)
                    End If
                    rs.Read()
                    oData.Count = CInt(rs(0))
                    oData.ObjectType = ScriptingObjectType.ServiceBrokerService
                    list.Add(oData)
                    rs.Close()

                    'Service contracts
                    mvarSQL = "select count(*) from sys.service_contracts" & _
                                " where name not like 'http://schemas.microsoft.com/SQL/%' and name<>'DEFAULT'" 'Exclude system generated folders
                    If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                        Throw New Exception(mvarMessage)
                    End If
                    rs.Read()
                    oData.Count = CInt(rs(0))
                    oData.ObjectType = ScriptingObjectType.ServiceBrokerContract
                    list.Add(oData)
                    rs.Close()

                    'Routes
                    mvarSQL = "select count(*) from sys.routes where name<>'AutoCreatedLocal'"
                    If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                        Throw New Exception(mvarMessage)
                    End If
                    rs.Read()
                    oData.Count = CInt(rs(0))
                    oData.ObjectType = ScriptingObjectType.ServiceBrokerRoute
                    list.Add(oData)
                    rs.Close()

                    'Remote service bindings
                    mvarSQL = "select count(*) from sys.remote_service_bindings"
                    If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                        Throw New Exception(mvarMessage)
                    End If
                    rs.Read()
                    oData.Count = CInt(rs(0))
                    oData.ObjectType = ScriptingObjectType.ServiceBrokerBinding
                    list.Add(oData)
                    rs.Close()

                    'Partition schemes
                    mvarSQL = "select count(*) from sys.partition_schemes"
                    If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                        Throw New Exception(mvarMessage)
                    End If
                    rs.Read()
                    oData.Count = CInt(rs(0))
                    oData.ObjectType = ScriptingObjectType.PartitionScheme
                    list.Add(oData)
                    rs.Close()

                    'Partition functions
                    mvarSQL = "select count(*) from sys.partition_functions"
                    If Not mvarTSQL.ExecuteWithRs(server, mvarSQL, mvarMessage, rs) Then
                        Throw New Exception(mvarMessage)
                    End If
                    rs.Read()
                    oData.Count = CInt(rs(0))
                    oData.ObjectType = ScriptingObjectType.PartitionFunction
                    list.Add(oData)
                    rs.Close()
                End If
            End If

            ' The array is built inside Try, so the Finally below still closes the reader and
            ' disconnects before the caller receives the result.
            Return (list.ToArray())


        Finally
            ' rs is Nothing if the first query was never reached. It is usually already closed by
            ' the last count, so Close runs only when an exception left it open.
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
            ' Disconnect runs on success and on failure alike, so every call leaves mvarTSQL
            ' disconnected.
            mvarTSQL.Disconnect()
        End Try
    End Function

    Friend Function GetAllSourceObjects() As DBObject()
        ' Passes the source side together with the source server's version.
        Return GetAllObjects(TSQL.Server.Source, mvarTSQL.SourceServerVersion)
    End Function

    Friend Function GetAllTargetObjects() As DBObject()
        ' Passes the target side together with the target server's version.
        Return GetAllObjects(TSQL.Server.Target, mvarTSQL.TargetServerVersion)
    End Function

    Friend Function GetAllObjects() As DBObject()
        ' With no argument this defaults to the source server, giving the same result as
        ' GetAllSourceObjects.
        Return GetAllObjects(TSQL.Server.Source, mvarTSQL.SourceServerVersion)
    End Function

End Class
