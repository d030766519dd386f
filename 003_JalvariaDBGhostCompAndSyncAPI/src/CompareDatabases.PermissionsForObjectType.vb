' Reads permission grants from the source or target database catalog for one permission class and
' turns each row of sys.database_permissions into a PermissionRecord keyed by a bracketed path
' string. Each class has its own pair of shared dictionaries, one per server, and database,
' principal and object permissions are further split by a sub-type. Those dictionaries act as a
' cache: a non-empty one is returned at once; otherwise the query for that class is built and its
' rows are added straight into that dictionary. Every branch selects the same nine columns, so one
' read loop can fill the records. Keys are lowercased for case-insensitive comparisons, and rows
' can be dropped by the user's grantee filter.
#Region " Imports "

Imports Jalvaria.DBGhost.Common

#End Region

Partial Friend Class CompareDatabases

#Region "GetPermissionsDictionaryForObjectType"

    ''' <summary>
    ''' Populates a global dictionary that maps object permissions for the specified ObjectType.
    ''' </summary>
    ''' <param name="ObjectType">ObjectType to retrieve</param>
    ''' <returns>Dictionary</returns>
    Friend Function GetPermissionsDictionaryForObjectType(ByVal ObjectType As PermissionClass, ByVal SubObjectType As DatabaseObjectTypes, ByVal Server As TSQL.Server) As Generic.Dictionary(Of String, PermissionRecord)
        ' Filled field by field for each row and then added to the dictionary; the same variable
        ' is reused on every pass of the read loop.
        Dim oPermissionRecord As PermissionRecord
        ' Starts as Nothing so the Finally block can tell whether a reader was ever opened; cache
        ' hits return before any query runs.
        Dim rsObjects As SqlClient.SqlDataReader = Nothing
        ' Receives the error text from ExecuteWithRs when the query fails, and that text becomes
        ' the thrown exception's message.
        Dim strError As String = String.Empty
        ' The Finally clause closes the reader on every exit: a normal return, a cache hit, an
        ' unknown type, a failed query, or an error while reading rows.
        Try
            'build a list from the server for the specified objecttype
            Dim sql As String
            ' Used only as a fallback. Every branch except DATABASE or DATABASE_PRINCIPAL with a
            ' SubObjectType other than db_DatabaseRole or db_User replaces it with a shared
            ' dictionary, so only those cases build a result that is not kept between calls.
            Dim dicPermissionsDictionary As New Generic.Dictionary(Of String, PermissionRecord)
            'Get the version of the server we are reading
            Dim ServerVersion As TSQL.ServerEdition = CType(IIf(Server = TSQL.Server.Source, ServerSourceEdition, ServerTargetEdition), TSQL.ServerEdition)

            ' Each branch first picks the shared dictionary for this class and Server. If that
            ' dictionary already holds entries, it is returned without a query, so an empty result
            ' set is never remembered and the next call queries again. Otherwise the branch points
            ' dicPermissionsDictionary at it and builds a query whose columns are, in order:
            ' state, permission name, class text, schema, object name, column, grantee, grantor
            ' and the shipped flag.
            Select Case ObjectType
                Case PermissionClass.ASSEMBLY
                    If Server = TSQL.Server.Source Then
                        ' The Source and Target caches are separate, so a filled source cache
                        ' never answers a request for the target.
                        If g_dicAssemblySourcePermissions.Count <> 0 Then Return g_dicAssemblySourcePermissions
                        dicPermissionsDictionary = g_dicAssemblySourcePermissions
                    Else
                        If g_dicAssemblyTargetPermissions.Count <> 0 Then Return g_dicAssemblyTargetPermissions
                        dicPermissionsDictionary = g_dicAssemblyTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' For this class major_id holds the assembly id, so the inner join drops
                    ' grants with no matching assembly row and supplies the assembly name as the
                    ' object name column.
                    sql += " join sys.assemblies sc on sc.assembly_id=dpm.major_id"
                    ' The left join keeps every row. For non-object classes the match on major_id
                    ' is by id number only, and a miss leaves the shipped column null, which the
                    ' read loop turns into False.
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    ' Appending the enum gives its numeric value, so PermissionClass members must
                    ' carry the same numbers as sys.database_permissions.class. In this branch
                    ' schema, column and grantor are selected as null.
                    sql += " where dpm.class=" & ObjectType
                Case PermissionClass.ASYMMETRIC_KEY
                    If Server = TSQL.Server.Source Then
                        If g_dicAsymmetricKeySourcePermissions.Count <> 0 Then Return g_dicAsymmetricKeySourcePermissions
                        dicPermissionsDictionary = g_dicAsymmetricKeySourcePermissions
                    Else
                        If g_dicAsymmetricKeyTargetPermissions.Count <> 0 Then Return g_dicAsymmetricKeyTargetPermissions
                        dicPermissionsDictionary = g_dicAsymmetricKeyTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' Same shape as the assembly query, with sys.asymmetric_keys supplying the key
                    ' name by major_id.
                    sql += " join sys.asymmetric_keys sc on sc.asymmetric_key_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    sql += " where dpm.class=" & ObjectType
                Case PermissionClass.CERTIFICATE
                    If Server = TSQL.Server.Source Then
                        If g_dicCertificateSourcePermissions.Count <> 0 Then Return g_dicCertificateSourcePermissions
                        dicPermissionsDictionary = g_dicCertificateSourcePermissions
                    Else
                        If g_dicCertificateTargetPermissions.Count <> 0 Then Return g_dicCertificateTargetPermissions
                        dicPermissionsDictionary = g_dicCertificateTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' Same shape again, with sys.certificates supplying the certificate name by
                    ' major_id.
                    sql += " join sys.certificates sc on sc.certificate_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    sql += " where dpm.class=" & ObjectType
                ' No shared dictionary is chosen before the query here, because the cache depends
                ' on SubObjectType: roles and users get separate per-server dictionaries below.
                Case PermissionClass.DATABASE
                    'A database subject can have both roles and user permissions. We need to make separate global
                    'dictionaries so that we can also compare these on the right script output
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,dpr.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    ' The grantee name is selected twice, as the object name column and as the
                    ' grantee column. A grant of CONNECT to user1 therefore gets the key
                    ' [CONNECT].[DATABASE].[user1].[user1].
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    ' Grants to principals named repllinkproxy, or with names starting
                    ' REPLCERTUSR_REPLCERT, are left out for both servers; in LIKE each underscore
                    ' matches any single character.
                    sql += " where dpm.class=" & ObjectType & " and dpr.[name]<>'repllinkproxy' and dpr.[name] not like 'REPLCERTUSR_REPLCERT_%'"
                    ' The role/user split uses sys.database_principals type codes: 'A'
                    ' (application role) and 'R' (database role) count as roles, and every other
                    ' type counts as a user.
                    If SubObjectType = DatabaseObjectTypes.db_DatabaseRole Then
                        'Because this is a Database Role object type add the filter to only look at roles.
                        sql += " and dpr.type in ('A','R')"
                        If Server = TSQL.Server.Source Then
                            'We need to reassign dpermission dictionary here after rechecking the separate user collection f
                            'for this particular server, as it will have been reset by the above if test
                            If g_dicDatabaseSourcePermissionsForRoles.Count <> 0 Then Return g_dicDatabaseSourcePermissionsForRoles
                            dicPermissionsDictionary = g_dicDatabaseSourcePermissionsForRoles
                        Else
                            If g_dicDatabaseTargetPermissionsForRoles.Count <> 0 Then Return g_dicDatabaseTargetPermissionsForRoles
                            dicPermissionsDictionary = g_dicDatabaseTargetPermissionsForRoles
                        End If
                    ElseIf SubObjectType = DatabaseObjectTypes.db_User Then
                        'Because this is a Database object type add the filter to only look at users.
                        sql += " and dpr.type not in ('A','R')"
                        If Server = TSQL.Server.Source Then
                            'We need to reassign dpermission dictionary here after rechecking the separate user collection f
                            'for this particular server, as it will have been reset by the above if test
                            If g_dicDatabaseSourcePermissionsForUsers.Count <> 0 Then Return g_dicDatabaseSourcePermissionsForUsers
                            dicPermissionsDictionary = g_dicDatabaseSourcePermissionsForUsers
                        Else
                            If g_dicDatabaseTargetPermissionsForUsers.Count <> 0 Then Return g_dicDatabaseTargetPermissionsForUsers
                            dicPermissionsDictionary = g_dicDatabaseTargetPermissionsForUsers
                        End If
                    End If
                ' Covers permissions granted on a principal: sc is the principal being secured and
                ' dpr is the one receiving the grant. The class text column is replaced by ROLE,
                ' APPLICATION ROLE or USER from sc's type, so keys name the kind of principal.
                Case PermissionClass.DATABASE_PRINCIPAL
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,case sc.type when 'R' then 'ROLE' when 'A' then 'APPLICATION ROLE' else 'USER' end,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    sql += " join sys.database_principals sc on sc.principal_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    sql += " where dpm.class=" & ObjectType
                    ' The role/user filter tests the grantee's type (dpr), not the secured
                    ' principal's. As with DATABASE, any other SubObjectType leaves the query
                    ' unfiltered and the result uncached.
                    If SubObjectType = DatabaseObjectTypes.db_DatabaseRole Then
                        'Because this is a Database Role object type add the filter to only look at roles.
                        sql += " and dpr.type in ('A','R')"
                        If Server = TSQL.Server.Source Then
                            'We need to reassign dpermission dictionary here after rechecking the separate user collection f
                            'for this particular server, as it will have been reset by the above if test
                            If g_dicDatabasePrincipalSourcePermissionsForRoles.Count <> 0 Then Return g_dicDatabasePrincipalSourcePermissionsForRoles
                            dicPermissionsDictionary = g_dicDatabasePrincipalSourcePermissionsForRoles
                        Else
                            If g_dicDatabasePrincipalTargetPermissionsForRoles.Count <> 0 Then Return g_dicDatabasePrincipalTargetPermissionsForRoles
                            dicPermissionsDictionary = g_dicDatabasePrincipalTargetPermissionsForRoles
                        End If
                    ElseIf SubObjectType = DatabaseObjectTypes.db_User Then
                        'Because this is a Database object type add the filter to only look at users.
                        sql += " and dpr.type not in ('A','R')"
                        If Server = TSQL.Server.Source Then
                            'We need to reassign dpermission dictionary here after rechecking the separate user collection f
                            'for this particular server, as it will have been reset by the above if test
                            If g_dicDatabasePrincipalSourcePermissionsForUsers.Count <> 0 Then Return g_dicDatabasePrincipalSourcePermissionsForUsers
                            dicPermissionsDictionary = g_dicDatabasePrincipalSourcePermissionsForUsers
                        Else
                            If g_dicDatabasePrincipalTargetPermissionsForUsers.Count <> 0 Then Return g_dicDatabasePrincipalTargetPermissionsForUsers
                            dicPermissionsDictionary = g_dicDatabasePrincipalTargetPermissionsForUsers
                        End If
                    End If
                Case PermissionClass.FULLTEXT_CATALOG
                    If Server = TSQL.Server.Source Then
                        If g_dicFullTextCatalogSourcePermissions.Count <> 0 Then Return g_dicFullTextCatalogSourcePermissions
                        dicPermissionsDictionary = g_dicFullTextCatalogSourcePermissions
                    Else
                        If g_dicFullTextCatalogTargetPermissions.Count <> 0 Then Return g_dicFullTextCatalogTargetPermissions
                        dicPermissionsDictionary = g_dicFullTextCatalogTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' Same shape as the assembly query, with sys.fulltext_catalogs supplying the
                    ' catalog name by major_id.
                    sql += " join sys.fulltext_catalogs sc on sc.fulltext_catalog_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    sql += " where dpm.class=" & ObjectType
                Case PermissionClass.MESSAGE_TYPE
                    If Server = TSQL.Server.Source Then
                        If g_dicMessageTypeSourcePermissions.Count <> 0 Then Return g_dicMessageTypeSourcePermissions
                        dicPermissionsDictionary = g_dicMessageTypeSourcePermissions
                    Else
                        If g_dicMessageTypeTargetPermissions.Count <> 0 Then Return g_dicMessageTypeTargetPermissions
                        dicPermissionsDictionary = g_dicMessageTypeTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' Same shape, with sys.service_message_types supplying the message type name
                    ' by major_id.
                    sql += " join sys.service_message_types sc on sc.message_type_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    sql += " where dpm.class=" & ObjectType
                ' Object and column permissions are split by SubObjectType into separate caches.
                ' The matching type filter is appended after the FROM clause further down, so each
                ' cache holds only one kind of object.
                Case PermissionClass.OBJECT_OR_COLUMN
                    'OBJECT
                    'Because of caching, I need to determine the objecttype so I can gain ready
                    'access to a smaller cache than the total collection of permissions.
                    'Also by restricting the sql gather only the records we are actually going
                    'to process
                    'Need to know first what type of object we want to enumerate
                    Select Case SubObjectType
                        Case DatabaseObjectTypes.db_Table
                            If Server = TSQL.Server.Source Then
                                ' Like the other caches, these are per server. Once a sub-type's
                                ' cache is filled, later calls for that sub-type return before the
                                ' query is built.
                                If g_dicTable2005SourcePermissions.Count <> 0 Then Return g_dicTable2005SourcePermissions
                                dicPermissionsDictionary = g_dicTable2005SourcePermissions
                            Else
                                If g_dicTable2005TargetPermissions.Count <> 0 Then Return g_dicTable2005TargetPermissions
                                dicPermissionsDictionary = g_dicTable2005TargetPermissions
                            End If
                        Case DatabaseObjectTypes.db_UserDefinedFunction
                            If Server = TSQL.Server.Source Then
                                If g_dicFunction2005SourcePermissions.Count <> 0 Then Return g_dicFunction2005SourcePermissions
                                dicPermissionsDictionary = g_dicFunction2005SourcePermissions
                            Else
                                If g_dicFunction2005TargetPermissions.Count <> 0 Then Return g_dicFunction2005TargetPermissions
                                dicPermissionsDictionary = g_dicFunction2005TargetPermissions
                            End If
                        Case DatabaseObjectTypes.db_AggregateFunction
                            If Server = TSQL.Server.Source Then
                                If g_dicAggFunction2005SourcePermissions.Count <> 0 Then Return g_dicAggFunction2005SourcePermissions
                                dicPermissionsDictionary = g_dicAggFunction2005SourcePermissions
                            Else
                                If g_dicAggFunction2005TargetPermissions.Count <> 0 Then Return g_dicAggFunction2005TargetPermissions
                                dicPermissionsDictionary = g_dicAggFunction2005TargetPermissions
                            End If
                        Case DatabaseObjectTypes.db_View
                            If Server = TSQL.Server.Source Then
                                If g_dicView2005SourcePermissions.Count <> 0 Then Return g_dicView2005SourcePermissions
                                dicPermissionsDictionary = g_dicView2005SourcePermissions
                            Else
                                If g_dicView2005TargetPermissions.Count <> 0 Then Return g_dicView2005TargetPermissions
                                dicPermissionsDictionary = g_dicView2005TargetPermissions
                            End If
                        Case DatabaseObjectTypes.db_StoredProcedure
                            If Server = TSQL.Server.Source Then
                                If g_dicStoredProcedure2005SourcePermissions.Count <> 0 Then Return g_dicStoredProcedure2005SourcePermissions
                                dicPermissionsDictionary = g_dicStoredProcedure2005SourcePermissions
                            Else
                                If g_dicStoredProcedure2005TargetPermissions.Count <> 0 Then Return g_dicStoredProcedure2005TargetPermissions
                                dicPermissionsDictionary = g_dicStoredProcedure2005TargetPermissions
                            End If
                        Case DatabaseObjectTypes.db_Synonym
                            If Server = TSQL.Server.Source Then
                                If g_dicSynonymSourcePermissions.Count <> 0 Then Return g_dicSynonymSourcePermissions
                                dicPermissionsDictionary = g_dicSynonymSourcePermissions
                            Else
                                If g_dicSynonymTargetPermissions.Count <> 0 Then Return g_dicSynonymTargetPermissions
                                dicPermissionsDictionary = g_dicSynonymTargetPermissions
                            End If
                        Case DatabaseObjectTypes.db_SequenceObject
                            If Server = TSQL.Server.Source Then
                                If g_dicSequenceSourcePermissions.Count <> 0 Then Return g_dicSequenceSourcePermissions
                                dicPermissionsDictionary = g_dicSequenceSourcePermissions
                            Else
                                If g_dicSequenceTargetPermissions.Count <> 0 Then Return g_dicSequenceTargetPermissions
                                dicPermissionsDictionary = g_dicSequenceTargetPermissions
                            End If
                        Case Else
                            ' Only the seven sub-types listed above are accepted; any other throws
                            ' before a query is built.
                            Throw New Exception("Unknown SubObjectType {" & SubObjectType.ToString & "}")
                    End Select

                    'OBJECT
                    sql = "select dpm.state,dpm.permission_name,'OBJECT',schema_name(sa.[schema_id]),sa.name,sc.name,dpr.name,null,sa.is_ms_shipped"
                    ' Class text is fixed to 'OBJECT' for both object and column grants, so column
                    ' grants differ only by the extra column segment in the key. For example,
                    ' [SELECT].[OBJECT].[dbo].[Orders].[Total].[app] is a column grant and
                    ' [SELECT].[OBJECT].[dbo].[Orders].[app] is a whole-table grant.
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' minor_id is the column id for column grants and 0 for whole-object grants.
                    ' For whole-object grants the left join finds no column, so the column field
                    ' comes back null and is read as an empty string.
                    sql += " left join sys.columns sc on sc.[object_id]=dpm.major_id and dpm.minor_id=sc.column_id"
                    ' Schema, name and type all come from sys.all_objects. Every accepted sub-type
                    ' later adds a test on sa.type, so a grant whose major_id has no object row
                    ' drops out.
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    ' Ignore all objects that are MS Shipped (rather than where is_ms_shipped=0 as this doesn't pick up the USP_RMO... stored procedures in the master database
                    If ServerVersion = TSQL.ServerEdition.SQLAzure Then
                        ' ServerVersion comes from ServerSourceEdition or ServerTargetEdition
                        ' according to Server and is used only for this test. On SQL Azure the
                        ' extended-property join is not added, so only the class filter applies.
                        sql += " where dpm.class=" & ObjectType
                    Else
                        ' Objects carrying the extended property microsoft_database_tools_support
                        ' at object level (minor_id 0) are matched by this left join and then
                        ' removed by the e.major_id is null test. The distinct keeps the join from
                        ' repeating a permission row when several property rows share a major_id.
                        sql += " left join (select distinct major_id from sys.extended_properties where minor_id=0 and [name]='microsoft_database_tools_support')e on e.major_id=sa.[object_id]"
                        sql += " where e.major_id is null and dpm.class=" & ObjectType
                    End If
                    ' This second switch must cover the same sub-types as the first; a sub-type
                    ' added only above would be read with no type filter.
                    Select Case SubObjectType
                        Case DatabaseObjectTypes.db_Table
                            ' 'S' covers system tables and 'U' user tables. Because the underscore
                            ' is a one-character wildcard, 'MSmerge_%' drops any name that starts
                            ' with MSmerge and has at least one more character, such as
                            ' MSmerge_contents.
                            sql += " and sa.type in ('S','U') and sa.name not like 'MSmerge_%' and sa.name not like 'sysmerge%'"
                        Case DatabaseObjectTypes.db_UserDefinedFunction
                            ' The function type codes are FN, FS, FT, IF and TF, covering scalar
                            ' and table-valued functions in both T-SQL and CLR forms.
                            sql += " and sa.type in ('FN','FS','FT','IF','TF')"
                        Case DatabaseObjectTypes.db_AggregateFunction
                            ' AF is the type code for CLR aggregate functions, which have their
                            ' own cache.
                            sql += " and sa.type = 'AF'"
                        Case DatabaseObjectTypes.db_View
                            ' There is a known strange case in the distribution database where as system view
                            ' 'sys.syssegments' cannot be accessed in SQL Server 2008 (gets error 208 - invalid object name)
                            ' So exclude this particular case
                            sql += " and sa.type = 'V' and sa.name not like 'MSmerge_%_%' and sa.name not like 'sysmerge%'"
                            ' VB's And binds tighter than Or, so this covers two cases: reading
                            ' the source when it is at SQL2005_VN and the target is newer, or
                            ' reading the target when it is at SQL2005_VN and the source is newer.
                            ' For example, a 2005 source read against a newer target gets the
                            ' syssegments exclusion, while two servers both at SQL2005_VN get
                            ' none.
                            If Server = TSQL.Server.Source And mvarTSQL.SourceServerVersion = SQL2005_VN And mvarTSQL.TargetServerVersion > SQL2005_VN Or Server = TSQL.Server.Target And mvarTSQL.TargetServerVersion = SQL2005_VN And mvarTSQL.SourceServerVersion > SQL2005_VN Then
                                sql += " and sa.[object_id]<>object_id('[sys].[syssegments]')"
                            End If
                        Case DatabaseObjectTypes.db_StoredProcedure
                            ' P, PC, RF and X cover T-SQL, CLR, replication-filter and extended
                            ' procedures. The name patterns drop merge and sync replication
                            ' procedures, with each underscore acting as a one-character wildcard.
                            sql += " and sa.type in ('P','PC','RF','X') and sa.name not like 'MSmerge_sel_%' and sa.name not like 'MSmerge_upd_sp_%' and sa.name not like 'MSmerge_ins_sp_%'" _
                                & " and sa.name not like 'MSmerge_del_sp_%' and sa.name not like 'MSmerge_cft_sp_%'" _
                                & " and sa.name not like 'sp_MSsync_del_%' and sa.name not like 'sp_MSsync_ins_%' and sa.name not like 'sp_MSsync_upd_%'"
                        Case DatabaseObjectTypes.db_Synonym
                            sql += " and sa.type = 'SN'"
                        Case DatabaseObjectTypes.db_SequenceObject
                            ' SN (synonyms) and SO (sequence objects) each map to their own caches
                            ' chosen above.
                            sql += " and sa.type = 'SO'"
                    End Select
                Case PermissionClass.REMOTE_SERVICE_BINDING
                    If Server = TSQL.Server.Source Then
                        If g_dicRemoteServiceBindingSourcePermissions.Count <> 0 Then Return g_dicRemoteServiceBindingSourcePermissions
                        dicPermissionsDictionary = g_dicRemoteServiceBindingSourcePermissions
                    Else
                        If g_dicRemoteServiceBindingTargetPermissions.Count <> 0 Then Return g_dicRemoteServiceBindingTargetPermissions
                        dicPermissionsDictionary = g_dicRemoteServiceBindingTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' Same shape as the assembly query, with sys.remote_service_bindings supplying
                    ' the binding name by major_id.
                    sql += " join sys.remote_service_bindings sc on sc.remote_service_binding_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    sql += " where dpm.class=" & ObjectType
                Case PermissionClass.ROUTE
                    If Server = TSQL.Server.Source Then
                        If g_dicRouteSourcePermissions.Count <> 0 Then Return g_dicRouteSourcePermissions
                        dicPermissionsDictionary = g_dicRouteSourcePermissions
                    Else
                        If g_dicRouteTargetPermissions.Count <> 0 Then Return g_dicRouteTargetPermissions
                        dicPermissionsDictionary = g_dicRouteTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' Same shape, with sys.routes supplying the route name by major_id.
                    sql += " join sys.routes sc on sc.route_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    sql += " where dpm.class=" & ObjectType
                ' Unlike the other classes, this query reads the grantor through a second
                ' principal join and has no sys.all_objects join, so its shipped column is a
                ' literal null that becomes False.
                Case PermissionClass.SCHEMA
                    If Server = TSQL.Server.Source Then
                        If g_dicSchemaSourcePermissions.Count <> 0 Then Return g_dicSchemaSourcePermissions
                        dicPermissionsDictionary = g_dicSchemaSourcePermissions
                    Else
                        If g_dicSchemaTargetPermissions.Count <> 0 Then Return g_dicSchemaTargetPermissions
                        dicPermissionsDictionary = g_dicSchemaTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,case when dpr2.name=user_name() then null else dpr2.name end,null"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' The grantor is blanked when it equals user_name(), the user running the
                    ' query: it is null here and becomes an empty string in the loop. Any other
                    ' grantor name is kept in the record but is not part of the key.
                    sql += " join sys.database_principals dpr2 on dpr2.principal_id=dpm.grantor_principal_id"
                    ' The inner join to sys.schemas by major_id supplies the schema name as the
                    ' object name column; the schema column itself stays null.
                    sql += " join sys.schemas sc on sc.schema_id=dpm.major_id"
                    sql += " where dpm.class=" & ObjectType
                Case PermissionClass.SERVICE
                    If Server = TSQL.Server.Source Then
                        If g_dicServiceSourcePermissions.Count <> 0 Then Return g_dicServiceSourcePermissions
                        dicPermissionsDictionary = g_dicServiceSourcePermissions
                    Else
                        If g_dicServiceTargetPermissions.Count <> 0 Then Return g_dicServiceTargetPermissions
                        dicPermissionsDictionary = g_dicServiceTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    sql += " join sys.services sc on sc.service_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    ' Same shape as the assembly query, with sys.services supplying the service
                    ' name by major_id.
                    sql += " where dpm.class=" & ObjectType
                Case PermissionClass.SERVICE_CONTRACT
                    If Server = TSQL.Server.Source Then
                        If g_dicServiceContractSourcePermissions.Count <> 0 Then Return g_dicServiceContractSourcePermissions
                        dicPermissionsDictionary = g_dicServiceContractSourcePermissions
                    Else
                        If g_dicServiceContractTargetPermissions.Count <> 0 Then Return g_dicServiceContractTargetPermissions
                        dicPermissionsDictionary = g_dicServiceContractTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    sql += " join sys.service_contracts sc on sc.service_contract_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    ' Same shape, with sys.service_contracts supplying the contract name by
                    ' major_id.
                    sql += " where dpm.class=" & ObjectType
                Case PermissionClass.SYMMETRIC_KEY
                    If Server = TSQL.Server.Source Then
                        If g_dicSymmetricKeySourcePermissions.Count <> 0 Then Return g_dicSymmetricKeySourcePermissions
                        dicPermissionsDictionary = g_dicSymmetricKeySourcePermissions
                    Else
                        If g_dicSymmetricKeyTargetPermissions.Count <> 0 Then Return g_dicSymmetricKeyTargetPermissions
                        dicPermissionsDictionary = g_dicSymmetricKeyTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,null,sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    sql += " join sys.symmetric_keys sc on sc.symmetric_key_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    ' Same shape, with sys.symmetric_keys supplying the key name by major_id.
                    sql += " where dpm.class=" & ObjectType
                Case PermissionClass.TYPE
                    If Server = TSQL.Server.Source Then
                        If g_dicTypeSourcePermissions.Count <> 0 Then Return g_dicTypeSourcePermissions
                        dicPermissionsDictionary = g_dicTypeSourcePermissions
                    Else
                        If g_dicTypeTargetPermissions.Count <> 0 Then Return g_dicTypeTargetPermissions
                        dicPermissionsDictionary = g_dicTypeTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,schema_name(sc.schema_id),sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' For types and XML schema collections, the schema column is filled from the
                    ' securable's own schema_id, so keys gain a schema segment such as
                    ' [EXECUTE].[TYPE].[dbo].[MyType].[app].
                    sql += " join sys.types sc on sc.user_type_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    sql += " where dpm.class=" & ObjectType
                Case PermissionClass.XML_SCHEMA_COLLECTION
                    If Server = TSQL.Server.Source Then
                        If g_dicXmlSchemaCollectionSourcePermissions.Count <> 0 Then Return g_dicXmlSchemaCollectionSourcePermissions
                        dicPermissionsDictionary = g_dicXmlSchemaCollectionSourcePermissions
                    Else
                        If g_dicXmlSchemaCollectionTargetPermissions.Count <> 0 Then Return g_dicXmlSchemaCollectionTargetPermissions
                        dicPermissionsDictionary = g_dicXmlSchemaCollectionTargetPermissions
                    End If
                    'Get a list of the object names
                    sql = "select dpm.state,dpm.permission_name,dpm.class_desc,schema_name(sc.schema_id),sc.name,null,dpr.name,null,sa.is_ms_shipped"
                    sql += " from sys.database_permissions dpm"
                    sql += " join sys.database_principals dpr on dpr.principal_id=dpm.grantee_principal_id"
                    ' The XML schema collection is joined on xml_collection_id and named with its
                    ' own schema, the same as types.
                    sql += " join sys.xml_schema_collections sc on sc.xml_collection_id=dpm.major_id"
                    sql += " left join sys.all_objects sa on dpm.major_id=sa.[object_id]"
                    sql += " where dpm.class=" & ObjectType
                Case Else
                    ' Reached for any PermissionClass without a branch above; the Finally block
                    ' still runs, with no reader to close.
                    Throw New Exception("Unknown ObjectType {" & ObjectType.ToString & "}")
            End Select
            ' Runs the built query against the chosen Server. A False return becomes an exception
            ' carrying strError, so rsObjects is only read after a successful call.
            If Not mvarTSQL.ExecuteWithRs(Server, sql, strError, rsObjects) Then Throw New Exception(strError)
            ' Each row is mapped by column index, so the nine-column order set in every branch
            ' must hold.
            Do While rsObjects.Read
                ' State, permission name, class text and grantee are read without DBNull checks,
                ' so they rely on the queries supplying values for columns 0, 1, 2 and 6.
                oPermissionRecord.state = rsObjects(0)
                ' old_state starts empty for every record read here.
                oPermissionRecord.old_state = String.Empty
                oPermissionRecord.permission_name = rsObjects(1)
                oPermissionRecord.class_desc = rsObjects(2)
                'Check for values being DBNull 
                '   Schema
                If rsObjects.IsDBNull(3) Then oPermissionRecord.schema = String.Empty Else oPermissionRecord.schema = rsObjects(3)
                '   Object Name
                If rsObjects.IsDBNull(4) Then oPermissionRecord.objectName = String.Empty Else oPermissionRecord.objectName = rsObjects(4)
                '   Column
                If rsObjects.IsDBNull(5) Then oPermissionRecord.column = String.Empty Else oPermissionRecord.column = rsObjects(5)
                oPermissionRecord.grantee = rsObjects(6)
                ' Only the SCHEMA query can return a grantor; every other branch selects null,
                ' which gives an empty grantor.
                If IsDBNull(rsObjects(7)) Then oPermissionRecord.grantor = String.Empty Else oPermissionRecord.grantor = rsObjects(7)
                ' A null shipped flag, whether from a missing sys.all_objects match or from the
                ' SCHEMA query's literal null, is read as False.
                If IsDBNull(rsObjects(8)) Then oPermissionRecord.is_object_ms_shipped = False Else oPermissionRecord.is_object_ms_shipped = rsObjects(8)
                ' Builds [permission].[class], then optional schema, object and column segments
                ' that are each skipped when empty, then the grantee. SELECT on dbo.Orders granted
                ' to app gives [SELECT].[OBJECT].[dbo].[Orders].[app]. State and grantor are not
                ' in the key, so Dictionary.Add throws ArgumentException if two rows differ only
                ' in those.
                oPermissionRecord.key = "[" & oPermissionRecord.permission_name & "].[" & oPermissionRecord.class_desc & "]" _
                    & IIf(oPermissionRecord.schema.Length = 0, oPermissionRecord.schema, ".[" & oPermissionRecord.schema & "]") _
                    & IIf(oPermissionRecord.objectName.Length = 0, oPermissionRecord.objectName, ".[" & oPermissionRecord.objectName & "]") _
                    & IIf(oPermissionRecord.column.Length = 0, oPermissionRecord.column, ".[" & oPermissionRecord.column & "]") _
                    & ".[" & oPermissionRecord.grantee & "]"

                ' Lowercasing with the invariant culture makes source and target keys match
                ' regardless of case, so the example above becomes
                ' [select].[object].[dbo].[orders].[app].
                If Not ComparisonIsCaseSensitive Then oPermissionRecord.key = oPermissionRecord.key.ToLowerInvariant


                ' True means the row is kept. It stays True when building the delta target copy or
                ' when no ObjectFilter is set.
                Dim blnHasBeenFiltered As Boolean = True
                If Not g_oUserSettings.CreatingTargetCopyForDelta Then
                    If Not String.IsNullOrEmpty(g_oUserSettings.ObjectFilter) Then
                        ' The filter is matched against the grantee name only, not the object
                        ' name, using JalvariaRegex.IsMatch.
                        blnHasBeenFiltered = JalvariaRegex.IsMatch(oPermissionRecord.grantee, g_oUserSettings.ObjectFilter)
                    End If
                End If
                If blnHasBeenFiltered Then
                    ' Rows are added straight into the shared dictionary chosen above, which later
                    ' calls find filled through the Count check.
                    dicPermissionsDictionary.Add(oPermissionRecord.key, oPermissionRecord)
                End If
            Loop

            'repopulate the cache for the requested type
            Return dicPermissionsDictionary
        Finally
            ' Closes the reader only if a query ran and left it open.
            If Not rsObjects Is Nothing AndAlso Not rsObjects.IsClosed Then rsObjects.Close()
        End Try
    End Function

#End Region

End Class 'CompareDatabases
