' Builds, for one kind of schema object, a keyed list of objects by querying the target and source
' databases and comparing the names. GetDatabaseObjects first picks a catalog query for each
' server, based on object type, server major version and whether the edition is SQLAzure. It reads
' the target rows into a lookup keyed by bracketed name, then streams the source rows against it.
' Which keys it returns depends on the requested mode: present in both databases, missing in the
' target, or extra in the target. Login queries on SQLAzure briefly move a connection to master,
' and the Finally block moves it back. GetObjectsThatExistsInBothDBs is a thin wrapper for the
' in-both mode.
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

Partial Friend Class CompareDatabases
    ''' <summary>
    ''' Major version numbers used to pick queries: 10 selects s2k8SQL and 12 selects s2k14SQL when
    ''' the query is chosen from the version ladder.
    ''' </summary>
    Private Const SQL2008_VN As Integer = 10
    Private Const SQL2014_VN As Integer = 12

    ''' <summary>
    ''' Returns a dictionary keyed by a bracketed object name, lowercased unless
    ''' mvarDBIsCaseSensitive is set. In InBothDBs mode the value holds the target display name and
    ''' then the source display name. In the other modes the value holds a single display name, and
    ''' the second slot stays Nothing because spBits(1) is only written in the InBothDBs branch. The
    ''' target is always queried before the source, because the source pass needs the finished
    ''' target lookup.
    ''' </summary>
    Private Function GetDatabaseObjects(ByVal ObjType As CompareDatabases.DatabaseObjectTypes, ByVal GetObjectsOptype As CompareDatabases.GetObjectsThatAre) As Dictionary(Of String, String())
        Dim GetSourceSQL As String
        Dim GetTargetSQL As String
        Dim rsTmp As SqlDataReader = Nothing
        Dim Col2Str2Col1 As String
        Dim Col3Str As String
        Dim ExecError As String
        ' Scratch array for a result value, reused for every row and copied with Clone before each
        ' insert.
        Dim spBits(1) As String
        Dim retVal As New Dictionary(Of String, String())
        ' Target objects: comparison key mapped to target display name, filled completely before
        ' any source row is read.
        Dim validTargetList As New Dictionary(Of String, String)
        ' In ExtraInTargetDb mode, collects the keys the source shares with the target, so that
        ' the remaining target keys can be reported afterwards.
        Dim extraTargetList As New Dictionary(Of String, String)
        Try
            '//Initialize variables
            GetTargetSQL = String.Empty
            GetSourceSQL = String.Empty
            ' Per-version query slots. A case can fill some of these instead of setting
            ' GetSourceSQL and GetTargetSQL directly; any empty slot later inherits from the next
            ' lower version.
            Dim s2kSQL As String = String.Empty
            Dim s2k5SQL As String = String.Empty
            Dim s2k8SQL As String = String.Empty
            Dim s2k12SQL As String = String.Empty
            Dim s2k14SQL As String = String.Empty
            Dim s2k16SQL As String = String.Empty

            ' Each case either writes GetSourceSQL and GetTargetSQL directly, when the two servers
            ' may need different catalog views, or fills only the s2k* slots and leaves the choice
            ' of version to the ladder below.
            Select Case ObjType
                Case CompareDatabases.DatabaseObjectTypes.db_Login
                    ' When looking for logins missing from the target, the source query keeps only
                    ' logins mapped to a user in the source database (a join on sid). The target
                    ' query lists every login on the target server, so a login that exists
                    ' anywhere on the target is not reported as missing.
                    If GetObjectsOptype = CompareDatabases.GetObjectsThatAre.MissingInTargetDB Then
                        '//Special handling for MissingInTargetDB type option for login(s)
                        If mvarServerSourceMajorVersion >= SQL2005_VN Then
                            If mvarServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
                                ' SQLAzure exposes logins through sys.sql_logins rather than
                                ' sys.server_principals. Both branches drop sa, repllinkproxy and
                                ' logins with the REPLCERTLOGIN_REPLCERT_ prefix.
                                GetSourceSQL = "select sp.[name] from sys.sql_logins sp join sys.database_principals dp on dp.[sid]=sp.[sid] where sp.name not in ('sa','repllinkproxy') and sp.name not like 'REPLCERTLOGIN_REPLCERT_%'"
                            Else
                                GetSourceSQL = "select sp.[name] from sys.server_principals sp join sys.database_principals dp on dp.[sid]=sp.[sid] where sp.name not in ('sa','repllinkproxy') and sp.name not like 'REPLCERTLOGIN_REPLCERT_%'"
                            End If
                        Else
                            '//050909 - Added "<> sa" as source login will not create a target sa.
                            GetSourceSQL = "select distinct sl.[name] from master.dbo.syslogins sl join sysusers su on su.sid=sl.sid where sl.name<>'sa'"
                        End If
                        If mvarServerTargetMajorVersion >= SQL2005_VN Then
                            If mvarServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                                ' This query is run after the target connection has switched to
                                ' master (see below), which is where SQLAzure lists its logins.
                                GetTargetSQL = "select name from sys.sql_logins"
                            Else
                                GetTargetSQL = "select sp.[name] from sys.server_principals sp"
                            End If
                        Else
                            GetTargetSQL = "select distinct sl.[name] from master.dbo.syslogins sl"
                        End If
                    Else
                        '//110523 - Need to look for users
                        If mvarServerSourceMajorVersion >= SQL2005_VN Then
                            If mvarServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
                                GetSourceSQL = "select sp.[name] from sys.sql_logins sp join sys.database_principals dp on dp.[sid]=sp.[sid] where sp.name<>'sa'"
                            Else
                                GetSourceSQL = "select sp.[name] from sys.server_principals sp join sys.database_principals dp on dp.[sid]=sp.[sid] where sp.name<>'sa'"
                            End If
                        Else
                            '//050909 - Added "<> sa" as source login will not create a target sa.
                            GetSourceSQL = "select distinct sl.[name] from master.dbo.syslogins sl join sysusers su on su.sid=sl.sid where sl.name<>'sa'"
                        End If
                        If mvarServerTargetMajorVersion >= SQL2005_VN Then
                            If mvarServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                                GetTargetSQL = "select sp.[name] from sys.sql_logins sp join sys.database_principals dp on dp.[sid]=sp.[sid] where sp.name<>'sa'"
                            Else
                                GetTargetSQL = "select sp.[name] from sys.server_principals sp join sys.database_principals dp on dp.[sid]=sp.[sid] where sp.name<>'sa'"
                            End If
                        Else
                            '//050909 - Added "<> sa" as source login will not create a target sa.
                            GetTargetSQL = "select distinct sl.[name] from master.dbo.syslogins sl join sysusers su on su.sid=sl.sid where sl.name<>'sa'"
                        End If
                    End If
                Case CompareDatabases.DatabaseObjectTypes.db_FullTextIndex
                    '//List all FTS catalogs and table the index is on.
                    If mvarServerSourceMajorVersion >= SQL2005_VN Then
                        ' Returns zero rows but keeps the three-column shape, so the key-building
                        ' step still treats the result as three-part.
                        If mvarServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
                            'source code hosted in Azure does not have FTI
                            GetSourceSQL = "select '','','' where 1=2"
                        Else
                            ' Returns catalog, schema and table, so the key becomes
                            ' [catalog].[schema].[table]. The vbTab only separates the two halves
                            ' of the statement text.
                            GetSourceSQL = "select ftc.name,schema_name(objectproperty(fti.[object_id],'SchemaId')),object_name(fti.[object_id]) from sys.fulltext_catalogs ftc" & vbTab & _
                                         "join sys.fulltext_indexes fti on fti.fulltext_catalog_id=ftc.fulltext_catalog_id"
                        End If
                    Else
                        ' Pre-2005 servers find the catalog through objectproperty
                        ' TableFullTextCatalogId on sysobjects, and use the owner name in place of
                        ' the schema.
                        GetSourceSQL = "select ftc.name,user_name(so.uid),so.name from sysobjects so " & _
                                     "join sysfulltextcatalogs ftc on ftc.ftcatid=objectproperty(so.id,'TableFullTextCatalogId')"
                    End If

                    If mvarServerTargetMajorVersion >= SQL2005_VN Then
                        If mvarServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                            'target code hosted in Azure does not have FTI
                            GetTargetSQL = "select '','','' where 1=2"
                        Else
                            GetTargetSQL = "select ftc.name,schema_name(objectproperty(fti.[object_id],'SchemaId')),object_name(fti.[object_id]) from sys.fulltext_catalogs ftc" & vbTab & _
                                         "join sys.fulltext_indexes fti on fti.fulltext_catalog_id=ftc.fulltext_catalog_id"
                        End If
                    Else
                        GetTargetSQL = "select ftc.name,user_name(so.uid),so.name from sysobjects so " & _
                                     "join sysfulltextcatalogs ftc on ftc.ftcatid=objectproperty(so.id,'TableFullTextCatalogId')"
                    End If
                Case CompareDatabases.DatabaseObjectTypes.db_FullTextCatalog
                    ' Only s2kSQL and s2k5SQL are set; the ladder gives s2k5SQL to every server
                    ' from SQL2005_VN up.
                    s2kSQL = "select [name] from sysfulltextcatalogs"
                    s2k5SQL = "select [name] from sys.fulltext_catalogs"
                Case CompareDatabases.DatabaseObjectTypes.db_TableIndex, CompareDatabases.DatabaseObjectTypes.db_ViewIndex
                    ' GetIndexSQL receives both query variables plus the column list. The ladder
                    ' fallback after the Select runs only if both strings are still empty
                    ' afterwards.
                    GetIndexSQL(GetTargetSQL, GetSourceSQL, ObjType, "", "[schema],obj_name,child_name")
                Case CompareDatabases.DatabaseObjectTypes.db_PartitionSchema
                    ' These object types exist only in the 2005+ catalog views, so the same text
                    ' is sent to both servers.
                    GetTargetSQL = "select [name] from sys.partition_schemes"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_PartitionFunction
                    GetTargetSQL = "select [name] from sys.partition_functions"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_Synonym
                    ' Two columns (schema, name) give a two-part key such as [dbo].[syn1].
                    GetTargetSQL = "select schema_name(schema_id),[name] from sys.synonyms where is_ms_shipped=0"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerRemoteSrvBinding
                    GetTargetSQL = "select [name] from sys.remote_service_bindings"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerRoute
                    GetTargetSQL = "select [name] from sys.routes"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerService
                    GetTargetSQL = "select [name] from sys.services"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerQ
                    GetTargetSQL = "select schema_name(schema_id),[name] from sys.service_queues where is_ms_shipped=0" '310507 - Added schema!
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerContract
                    GetTargetSQL = "select [name] from sys.service_contracts"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerMessageType
                    GetTargetSQL = "select [name] from sys.service_message_types"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_Schema
                    '170510 - Not wanting "repllinkproxy" schema or any MSmerge_ ones added or deleted.
                    GetTargetSQL = "select [name] from sys.schemas where name<>'repllinkproxy' and name not like 'MSmerge_%' and name not like 'MSReplPAL_%' and name <> 'MStran_PAL_role' order by [name]" '040610 - New. Not wanting MSmerge_conflict_%
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_XMLSchemaCollection
                    GetTargetSQL = "select schema_name([schema_id]),[name] from sys.xml_schema_collections where schema_name([schema_id])!='sys'"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_DatabaseRole
                    ' The 2000 query keeps application roles plus user-defined SQL roles (gid !=
                    ' 0). The 2005 query keeps types R and A, excluding fixed roles, public and
                    ' replication role names.
                    s2kSQL = "select [name] from sysusers where isapprole=1 or(issqlrole=1 and gid != 0)order by [name]"
                    s2k5SQL = "select [name] from sys.database_principals where [type] in ('R' ,'A') and is_fixed_role=0 and [name] != 'public' and name not like 'MSmerge_%' and name not like 'MSReplPAL_%' and name <> 'MStran_PAL_role' order by [name]" '040610 - Added name not like 'MSmerge_%'
                Case CompareDatabases.DatabaseObjectTypes.db_Default
                    s2kSQL = "select schema_name=user_name(uid),[name] from sysobjects where objectproperty([id],'IsDefault')=1 order by schema_name,[name]" '120212 - Remove is shipped filter.
                    ' parent_object_id=0 keeps standalone default objects and leaves out default
                    ' constraints bound to table columns.
                    s2k5SQL = "select schema_name=sch.name,so.[name] from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] where [type]='D' and parent_object_id=0 order by 1,2" '120212 - Add all defaults not just non-shipped; '291010 - Must not pick up column ones
                Case CompareDatabases.DatabaseObjectTypes.db_Rule
                    s2kSQL = "select schema_name=user_name(uid),[name]from sysobjects where [type]='R' order by schema_name,[name]" '120212 - Remove is shipped filter.
                    s2k5SQL = "select schema_name=sch.name,so.[name] from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] where [type]='R' order by 1,2" '120212 - Add all rules not just non-shipped.
                Case CompareDatabases.DatabaseObjectTypes.db_StoredProcedure
                    ' Procedures are chosen per server, so a 2000 source and a 2005+ target each
                    ' get a query their own catalog supports.
                    If mvarServerSourceMajorVersion >= SQL2005_VN Then
                        If mvarServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
                            'Stored Procedures in source does not ignore 'search properties' because SQL Azure does not handle CLR Procedures
                            'overall filter is_shipped excludes 'not for replication' and stuff like sp_upgraddiagrams etc.
                            GetSourceSQL = "select schema_name=schema_name(p.schema_id),p.[name] from sys.procedures p where is_ms_shipped=0 order by 1,2"
                        Else
                            '150212 - 2005/2008 need to remove 'search properties' using dtp_ (microsoft_database_tools_support), though add IsReplProc() check and exclude MSShipped (sp_upgraddiagrams).
                            GetSourceSQL = "select  schema_name=schema_name(p.schema_id),p.[name] from sys.procedures p " & _
                                         "left join (select distinct major_id from sys.extended_properties where minor_id=0 and [name]='microsoft_database_tools_support')e on e.major_id=p.[object_id] " & _
                                         "where e.major_id is null and is_ms_shipped=0 and objectproperty(p.[object_id],'IsReplProc')=0 and p.[name] not like 'sp_MSupd_%' and p.[name] not like 'sp_MSdel_%' and p.[name] not like 'sp_MSins_%' and p.[name] not like 'sp_MSsync_%' and p.[name] not like 'sp_MScft_%' order by 1,2"
                        End If
                    Else
                        ' The sysobjects form filters replication procedures with IsReplProc and
                        ' IsMSShipped, and has fewer name exclusions than the 2005+ form.
                        GetSourceSQL = "select schema_name=user_name(uid),[name] from sysobjects where [type]='P' and objectproperty([id],'IsReplProc')=0 and objectproperty([id],'IsMSShipped')=0 and [name] not like 'sp_MSupd_%' and [name] not like 'sp_MSdel_%' and [name] not like 'sp_MSins_%' order by 1,2"
                    End If
                    If mvarServerTargetMajorVersion >= SQL2005_VN Then
                        If mvarServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                            'Stored Procedures in target does not ignore 'search properties' because SQL Azure does not handle CLR Procedures
                            GetTargetSQL = "select schema_name=schema_name(p.schema_id),p.[name] from sys.procedures p where is_ms_shipped=0 order by 1,2"
                        Else
                            GetTargetSQL = "select  schema_name=schema_name(p.schema_id),p.[name] from sys.procedures p " & _
                                         "left join (select distinct major_id from sys.extended_properties where minor_id=0 and [name]='microsoft_database_tools_support')e on e.major_id=p.[object_id] " & _
                                         "where e.major_id is null and is_ms_shipped=0 and objectproperty(p.[object_id],'IsReplProc')=0 and p.[name] not like 'sp_MSupd_%' and p.[name] not like 'sp_MSdel_%' and p.[name] not like 'sp_MSins_%' and p.[name] not like 'sp_MSsync_%' and p.[name] not like 'sp_MScft_%' order by 1,2"
                        End If
                    Else
                        GetTargetSQL = "select schema_name=user_name(uid),[name] from sysobjects where [type]='P' and objectproperty([id],'IsReplProc')=0 and objectproperty([id],'IsMSShipped')=0 and [name] not like 'sp_MSupd_%' and [name] not like 'sp_MSdel_%' and [name] not like 'sp_MSins_%' order by 1,2"
                    End If
                Case CompareDatabases.DatabaseObjectTypes.db_Table
                    ' The union adds dbo.dtproperties back even though the first select excludes
                    ' shipped objects, so that table is compared whenever it exists.
                    s2kSQL = "select user_name(uid),[name] from sysobjects where objectproperty(id,'IsMSShipped')=0 and type='U' union select user_name(uid),[name] from sysobjects where id=object_id('[dbo].[dtproperties]') order by 1,2" '200507 - Actually want to ensure there are no other top level users for dtproperties

                    '221111 - Exclude MS Shipped but select "not tables" created by replication, i.e. *.nosync% *_RT *_CT etc
                    s2k5SQL = "select sch.name,so.[name] from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] where is_ms_shipped=0 and type='U'"

                    'Added "is_filetable=0" to these
                    s2k12SQL = "select sch.name,so.[name] from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] join sys.tables sta on so.object_id = sta.object_id where so.is_ms_shipped=0 and so.type='U' and is_filetable=0"
                    ' temporal_type only exists from the 2016 catalog onward, so this version
                    ' alone excludes temporal history tables (temporal_type 1). isnull keeps rows
                    ' where the column is null.
                    s2k16SQL = "select sch.name,so.[name] from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] join sys.tables sta on so.object_id = sta.object_id where so.is_ms_shipped=0 and so.type='U' and is_filetable=0 and isnull(temporal_type,0) <> 1"
                    ' Every configured prefix adds a "not like" filter to the 2005, 2012 and 2016
                    ' queries. Single quotes are doubled so the prefix stays inside the literal.
                    ' Example: prefix O'x becomes "and so.name not like 'O''x%'". The 2000 query
                    ' gets no prefix filters.
                    If ReplicationConflictTableNamePrefixes.Count <> 0 Then
                        For Each replicationConflictTableNamePrefix As String In ReplicationConflictTableNamePrefixes
                            'Exclude sys.objects so.[name] like '*MSmerge_conflict_%'
                            Dim replicationFilterString As String = " and so.name not like '" & Replace(replicationConflictTableNamePrefix, "'", "''") & "%'"
                            s2k5SQL &= replicationFilterString
                            s2k12SQL &= replicationFilterString
                            s2k16SQL &= replicationFilterString
                        Next
                    End If
                    ' Appended after the prefix filters, so those filters restrict only the first
                    ' select. The dtproperties row is added back and the combined result is
                    ' ordered.
                    Dim unionTdbStr As String = " union select sch.name,so.[name] from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] where so.[object_id]=object_id('[dbo].[dtproperties]') order by 1,2" '200507 - Actually want to ensure there are no other top level users for dtproperties
                    s2k5SQL &= unionTdbStr
                    s2k12SQL &= unionTdbStr
                    s2k16SQL &= unionTdbStr
                Case CompareDatabases.DatabaseObjectTypes.db_Trigger
                    ' Trigger rows carry a third column (the parent table), which the InBothDBs
                    ' key and value handling below does not support, so that mode is refused with
                    ' an error.
                    If GetObjectsOptype = CompareDatabases.GetObjectsThatAre.InBothDBs Then
                        Err.Raise(-2147220503, "GetDatabaseObjects", "Triggers InBothDBs are not handled in this function.")
                    End If
                    'Exclude these MS Shipped triggers: sp_MSsync_upd_trig_%
                    s2kSQL = "select user_name(uid),[name],object_name(parent_obj) from sysobjects where xtype='TR' and objectproperty(id,'IsMSShipped')=0 and [name] not like 'MSmerge_del_%'and [name] not like 'MSmerge_ins_%'and [name] not like 'MSmerge_upd_%' order by 1,2"
                    ' Columns are schema, trigger name and parent table. TR and TA cover both
                    ' T-SQL and CLR triggers, and the name filters drop replication-generated
                    ' triggers.
                    s2k5SQL = "select sch.name,so.[name],object_name(so.parent_object_id) from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] where so.is_ms_shipped=0 and so.type in ('TR','TA') and so.[name] not like 'sp_MSsync_upd_trig_%' and so.[name] not like 'MSmerge_del_%' and so.[name] not like 'MSmerge_ins_%' and so.[name] not like 'MSmerge_upd_%' and so.[name] not like 'trg_MSsync_del_%' and so.[name] not like 'trg_MSsync_ins_%' and so.[name] not like 'trg_MSsync_upd_%' and so.[name] not like 'MSmerge_disabledml_%' order by 1,2" '040610 - Added name not like 'MSmerge_disabledml_%'
                Case CompareDatabases.DatabaseObjectTypes.db_DDLTrigger
                    If GetObjectsOptype = CompareDatabases.GetObjectsThatAre.InBothDBs Then
                        Err.Raise(-2147220503, "GetDatabaseObjects", "DDL Triggers InBothDBs are not handled in this function.")
                    End If
                    ' parent_class = 0 limits the list to database-level DDL triggers. The single
                    ' name column makes a one-part key.
                    GetTargetSQL = "select [name] from sys.triggers where is_ms_shipped=0 and [name] not like 'MSmerge_del_%'and [name] not like 'MSmerge_ins_%'and [name] not like 'MSmerge_upd_%' and parent_class = 0 order by 1" '150507 - For classic code replication MSmerge_del_etc. need to be ignored.
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_User
                    ' Both versions drop built-in principals. The 2000 query keeps guest even
                    ' without database access, and the 2005 query also drops roles, application
                    ' roles and replication certificate users.
                    s2kSQL = "select [name] from sysusers where [name] not in ('dbo','INFORMATION_SCHEMA','sys','public')and issqlrole=0 and isapprole=0 and (hasdbaccess=1 or [name]='guest') order by 1" '110212 - Added exclusions
                    s2k5SQL = "select [name] from sys.database_principals where is_fixed_role=0 and [type] != 'R' and [name] not like 'REPLCERTUSR_REPLCERT_%' and [name] not in ('dbo','INFORMATION_SCHEMA','sys','repllinkproxy') and [type] != 'A' order by 1" '050812 - Added Assemblies; '110212 - Added exclusions
                Case CompareDatabases.DatabaseObjectTypes.db_UserDefinedDataType
                    ' INFORMATION_SCHEMA.DOMAINS is used so that one query works on every server
                    ' version.
                    GetTargetSQL = "select DOMAIN_SCHEMA,DOMAIN_NAME from INFORMATION_SCHEMA.DOMAINS order by DOMAIN_SCHEMA,DOMAIN_NAME" 'Incorporates types and table types
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_AggregateFunction
                    GetTargetSQL = "select schema_name(schema_id),[name] from sys.objects where type = N'AF' order by 1,2"
                    GetSourceSQL = GetTargetSQL
                Case CompareDatabases.DatabaseObjectTypes.db_SequenceObject
                    ' The version test reads only the source version, and the same text is then
                    ' sent to both servers. If the source is below SQL2012_VN, neither query
                    ' variable is set here.
                    If mvarServerSourceMajorVersion >= SQL2012_VN Then
                        GetTargetSQL = "select schema_name(schema_id),[name] from sys.sequences where type = N'SO' and  is_ms_shipped=0 order by 1,2"
                        GetSourceSQL = GetTargetSQL
                    End If
                Case CompareDatabases.DatabaseObjectTypes.db_UserDefinedFunction
                    '091112 - Was missing types FS and FT.
                    If mvarServerSourceMajorVersion >= SQL2005_VN Then
                        ' The SQLAzure form skips the extended-property anti-join. The other 2005+
                        ' form excludes functions tagged with microsoft_database_tools_support. FS
                        ' and FT add CLR scalar and table functions.
                        If mvarServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
                            'Functions in source does not ignore 'search properties' because SQL Azure does not handle CLR Functions
                            GetSourceSQL = "select schema_name(so.schema_id),so.[name] from sys.objects so where so.type in (N'FN', N'IF', N'TF', N'FS', N'FT') order by 1,2"
                        Else
                            GetSourceSQL = "select schema_name(so.schema_id),so.[name] from sys.objects so " & _
                                           "left join (select distinct major_id from sys.extended_properties where minor_id=0 and [name]='microsoft_database_tools_support')e on e.major_id=so.object_id " & _
                                           "where e.major_id is null and so.type in (N'FN', N'IF', N'TF', N'FS', N'FT') order by 1,2"
                        End If
                    Else
                        '20090523 - wasn't looking for table valued functions
                        GetSourceSQL = "select p.ROUTINE_SCHEMA,p.ROUTINE_NAME from INFORMATION_SCHEMA.ROUTINES p where p.ROUTINE_TYPE='FUNCTION' order by 1,2"
                    End If
                    If mvarServerTargetMajorVersion >= SQL2005_VN Then
                        If mvarServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                            'Functions in target does not ignore 'search properties' because SQL Azure does not handle CLR Functions
                            GetTargetSQL = "select schema_name(so.schema_id),so.[name] from sys.objects so where so.type in (N'FN', N'IF', N'TF', N'FS', N'FT') order by 1,2"
                        Else
                            GetTargetSQL = "select schema_name(so.schema_id),so.[name] from sys.objects so " & _
                                           "left join (select distinct major_id from sys.extended_properties where minor_id=0 and [name]='microsoft_database_tools_support')e on e.major_id=so.object_id " & _
                                           "where e.major_id is null and so.type in (N'FN', N'IF', N'TF', N'FS', N'FT') order by 1,2"
                        End If
                    Else
                        '20090523 - wasn't looking for table valued functions
                        GetTargetSQL = "select p.ROUTINE_SCHEMA,p.ROUTINE_NAME from INFORMATION_SCHEMA.ROUTINES p where p.ROUTINE_TYPE='FUNCTION' order by 1,2"
                    End If
                Case CompareDatabases.DatabaseObjectTypes.db_View
                    ' Views use only the ladder: s2kSQL for servers below SQL2005_VN and s2k5SQL
                    ' for all later versions.
                    s2kSQL = "select user_name(uid),[name] from sysobjects where [type]='V' and objectproperty([id],'IsMSShipped')=0 order by 1,2" '120212 - Remove is shipped.
                    s2k5SQL = "select schema_name(schema_id),[name] from sys.views where is_ms_shipped=0 order by 1,2" '120212 - Fix schema consideration.
                Case Else
                    ' Any object type without a case stops the compare here instead of running an
                    ' empty query.
                    Throw New Exception(ObjType.ToString & ": Object type not handled.")
            End Select

            ' Runs only when a case set neither query directly. It does not run if a case set just
            ' one side.
            If GetTargetSQL.Length = 0 And GetSourceSQL.Length = 0 Then
                '//If not overriden above use this general query
                If String.IsNullOrEmpty(s2k5SQL) Then s2k5SQL = s2kSQL
                If String.IsNullOrEmpty(s2k8SQL) Then s2k8SQL = s2k5SQL
                If String.IsNullOrEmpty(s2k12SQL) Then s2k12SQL = s2k8SQL
                If String.IsNullOrEmpty(s2k14SQL) Then s2k14SQL = s2k12SQL
                If String.IsNullOrEmpty(s2k16SQL) Then s2k16SQL = s2k14SQL

                ' The highest threshold the target reaches picks the slot. Example: major version
                ' 10 is below SQL2014_VN and the 2012 threshold but meets SQL2008_VN, so it gets
                ' s2k8SQL.
                If mvarServerTargetMajorVersion >= SQL2016_VN Then
                    GetTargetSQL = s2k16SQL
                ElseIf mvarServerTargetMajorVersion >= SQL2014_VN Then
                    GetTargetSQL = s2k14SQL
                ElseIf mvarServerTargetMajorVersion >= SQL2012_VN Then
                    GetTargetSQL = s2k12SQL
                ElseIf mvarServerTargetMajorVersion >= SQL2008_VN Then
                    GetTargetSQL = s2k8SQL
                ElseIf mvarServerTargetMajorVersion >= SQL2005_VN Then
                    GetTargetSQL = s2k5SQL
                Else
                    GetTargetSQL = s2kSQL
                End If
                ' If the two servers have the same major version, the target query is reused.
                ' Otherwise the source version goes through the same ladder on its own.
                If mvarServerSourceMajorVersion = mvarServerTargetMajorVersion Then
                    GetSourceSQL = GetTargetSQL
                Else
                    If mvarServerSourceMajorVersion >= SQL2016_VN Then
                        GetSourceSQL = s2k16SQL
                    ElseIf mvarServerSourceMajorVersion >= SQL2014_VN Then
                        GetSourceSQL = s2k14SQL
                    ElseIf mvarServerSourceMajorVersion >= SQL2012_VN Then
                        GetSourceSQL = s2k12SQL
                    ElseIf mvarServerSourceMajorVersion >= SQL2008_VN Then
                        GetSourceSQL = s2k8SQL
                    ElseIf mvarServerSourceMajorVersion >= SQL2005_VN Then
                        GetSourceSQL = s2k5SQL
                    Else
                        GetSourceSQL = s2kSQL
                    End If
                End If
            End If
            ExecError = String.Empty
            ' SQLAzure logins are read from master, so the target connection is allowed to change
            ' database and is pointed there. The Finally block points it back at the target
            ' database.
            If ObjType = CompareDatabases.DatabaseObjectTypes.db_Login And mvarServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                mvarTSQL.DatabaseCanChange = True
                mvarTSQL.ChangeDatabaseConnection(TSQL.Server.Target, "master")
            End If
            ' ExecuteWithRs reports failure through its return value and ExecError. The exception
            ' includes the failing SQL text to help diagnosis.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, GetTargetSQL, ExecError, rsTmp) Then
                Throw New Exception(ExecError & Environment.NewLine & "Error while executing SQL: " & vbCrLf & GetTargetSQL)
            End If
            Do While rsTmp.Read
                ' The user can cancel between rows. The reader is closed before the exception
                ' leaves, even though Finally would close it too.
                If g_oUserSettings.StopProcessing Then
                    rsTmp.Close()
                    Throw New Exception("Stopped by request.")
                End If
                ' The number of columns decides the key shape. One column gives [a], two give
                ' [a].[b], and three or more give [a].[b].[c] from the first three columns.
                Select Case rsTmp.FieldCount
                    Case 1
                        Col2Str2Col1 = "[" & rsTmp.GetValue(0) & "]"
                        Col3Str = Col2Str2Col1
                    Case 2
                        Col2Str2Col1 = "[" & rsTmp.GetValue(0) & "].[" & rsTmp.GetValue(1) & "]"
                        Col3Str = Col2Str2Col1
                    Case Else
                        Col2Str2Col1 = "[" & rsTmp.GetValue(0) & "].[" & rsTmp.GetValue(1) & "].[" & rsTmp.GetValue(2) & "]"
                        ' For triggers the key leaves out the parent table, so a trigger is
                        ' matched by schema and name only. The display value still carries the
                        ' table. Example: row (dbo, trg1, Orders) gets key [dbo].[trg1] and value
                        ' [dbo].[trg1].[Orders].
                        If ObjType = CompareDatabases.DatabaseObjectTypes.db_Trigger Then
                            'Because of a problem with moving triggers from one schema to another
                            ' Normally allow for schema changes on move commands but
                            ' 2Col comparison objects do not change schema because trigger is on table so table must be in same schema as trigger.
                            Col3Str = "[" & rsTmp.GetValue(0) & "].[" & rsTmp.GetValue(1) & "]"
                        Else
                            Col3Str = "[" & rsTmp.GetValue(0) & "].[" & rsTmp.GetValue(1) & "].[" & rsTmp.GetValue(2) & "]" 'allow for schema namechange
                        End If
                End Select
                ' When mvarDBIsCaseSensitive is False the key is lowercased. Two target rows whose
                ' keys differ only by case then collide, and Dictionary.Add throws on the
                ' duplicate.
                validTargetList.Add(CType(IIf(mvarDBIsCaseSensitive, Col3Str, Col3Str.ToLowerInvariant), String), Col2Str2Col1)
            Loop
            rsTmp.Close()

            ' With no target objects the intersection is empty, so the source query is skipped.
            ' The Finally block still restores any connection that was switched.
            If GetObjectsOptype = CompareDatabases.GetObjectsThatAre.InBothDBs AndAlso validTargetList.Count = 0 Then
                '//nothing can possibly match
                Return retVal
            End If

            ' Same master switch as for the target, applied to the source connection when the
            ' source is SQLAzure.
            If ObjType = CompareDatabases.DatabaseObjectTypes.db_Login And mvarServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
                mvarTSQL.DatabaseCanChange = True
                mvarTSQL.ChangeDatabaseConnection(TSQL.Server.Source, "master")
            End If

            ' ExecError was cleared before the target query and is only overwritten by a failing
            ' call, so the message refers to this statement.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, GetSourceSQL, ExecError, rsTmp) Then
                Throw New Exception(ExecError & Environment.NewLine & "Error while executing SQL: " & vbCrLf & GetSourceSQL)
            End If
            Do While rsTmp.Read
                If g_oUserSettings.StopProcessing Then
                    rsTmp.Close()
                    Throw New Exception("Stopped by request.")
                End If
                Select Case rsTmp.FieldCount
                    Case 1
                        Col3Str = "[" & rsTmp.GetValue(0) & "]"
                        Col2Str2Col1 = Col3Str
                    Case 2
                        Col3Str = "[" & rsTmp.GetValue(0) & "].[" & rsTmp.GetValue(1) & "]"
                        Col2Str2Col1 = Col3Str
                    Case Else
                        ' Source triggers use the same key shape as target triggers,
                        ' [schema].[name], so a trigger that moves to a different table still
                        ' matches. The display value appends the table.
                        If ObjType = CompareDatabases.DatabaseObjectTypes.db_Trigger Then
                            'To remove trigger name from being concatenated with trigger table
                            Col3Str = "[" & rsTmp.GetValue(0) & "].[" & rsTmp.GetValue(1) & "]"
                            Col2Str2Col1 = Col3Str & ".[" & rsTmp.GetValue(2) & "]"
                        Else
                            Col3Str = "[" & rsTmp.GetValue(0) & "].[" & rsTmp.GetValue(1) & "].[" & rsTmp.GetValue(2) & "]"
                            Col2Str2Col1 = Col3Str
                        End If
                End Select
                ' Lowercased the same way as the target keys, so lookups against validTargetList
                ' match regardless of case when the compare is case-insensitive.
                If Not mvarDBIsCaseSensitive Then
                    Col3Str = Col3Str.ToLowerInvariant
                End If
                ' In this mode a source row is reported only when its key is also in the target.
                ' The value pairs the target display name with the source display name.
                If GetObjectsOptype = CompareDatabases.GetObjectsThatAre.InBothDBs Then
                    'If the source DB check makes the column count zero we do nothing. We can not give a good reason to the user unless feed back has been solicited thru
                    'something like RunWhen = Compare
                    If validTargetList.ContainsKey(Col3Str) Then
                        spBits(0) = validTargetList.Item(Col3Str).ToString
                        spBits(1) = Col2Str2Col1
                        ' Clone is required because spBits is reused for every row. Without it,
                        ' every entry would share one array that ends up holding the last row's
                        ' names.
                        retVal.Add(Col3Str, CType(spBits.Clone, String()))
                    End If
                Else
                    ' Source objects are not returned in this mode. The shared keys are only
                    ' recorded, and the target-only objects are derived after the loop.
                    If GetObjectsOptype = CompareDatabases.GetObjectsThatAre.ExtraInTargetDb Then
                        If validTargetList.ContainsKey(Col3Str) Then
                            'Present in both, so not extra in target
                            extraTargetList.Add(Col3Str, Col2Str2Col1)
                        End If
                    Else
                        '//Not InBothDBs
                        '//Go through the source table quickly. Populate list of "deleted" items.
                        If ObjType = CompareDatabases.DatabaseObjectTypes.db_Login And mvarDoingDeltaForPackagerPlus Then
                            spBits(0) = Col2Str2Col1
                            retVal.Add(Col3Str, CType(spBits.Clone, String()))
                        Else
                            ' Default path: a source key absent from the target lookup is returned
                            ' with the source display name. A repeated source key would make Add
                            ' throw.
                            If Not validTargetList.ContainsKey(Col3Str) Then
                                'Missing from Target
                                spBits(0) = Col2Str2Col1
                                retVal.Add(Col3Str, CType(spBits.Clone, String()))
                            End If
                        End If
                    End If
                End If
            Loop
            rsTmp.Close()
            ' Each target key not recorded as shared is returned with its target display name.
            ' Example: target {[a],[b]} and source {[a]} yield [b].
            If GetObjectsOptype = CompareDatabases.GetObjectsThatAre.ExtraInTargetDb Then
                'Target objects not found in the source are extra in the target
                For Each reconObject As KeyValuePair(Of String, String) In validTargetList
                    If Not extraTargetList.ContainsKey(reconObject.Key) Then
                        spBits(0) = reconObject.Value
                        retVal.Add(reconObject.Key, CType(spBits.Clone, String()))
                    End If
                Next
            End If
        Finally
            ' Covers exits through exceptions, the cancel path and the early return, where a
            ' reader may still be open.
            If rsTmp IsNot Nothing AndAlso Not rsTmp.IsClosed Then
                rsTmp.Close()
            End If
            ' Undoes the switch to master by reconnecting to the configured target database and
            ' locking the database choice again. The test matches the one used for the switch.
            If ObjType = CompareDatabases.DatabaseObjectTypes.db_Login And mvarServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                mvarTSQL.ChangeDatabaseConnection(TSQL.Server.Target, g_oUserSettings.dbTarget)
                mvarTSQL.DatabaseCanChange = False
            End If
            ' Same restore for the source connection, back to the configured source database.
            If ObjType = CompareDatabases.DatabaseObjectTypes.db_Login And mvarServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
                mvarTSQL.ChangeDatabaseConnection(TSQL.Server.Source, g_oUserSettings.dbSource)
                mvarTSQL.DatabaseCanChange = False
            End If
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Returns objects found in both databases, keyed by comparison name, with each value holding
    ''' the target name and then the source name. Triggers and DDL triggers raise an error in this
    ''' mode.
    ''' </summary>
    Private Function GetObjectsThatExistsInBothDBs(ByVal ObjType As CompareDatabases.DatabaseObjectTypes) As Dictionary(Of String, String())
        Dim retVal As Dictionary(Of String, String())
        retVal = GetDatabaseObjects(ObjType, CompareDatabases.GetObjectsThatAre.InBothDBs)
        Return retVal
    End Function

End Class
