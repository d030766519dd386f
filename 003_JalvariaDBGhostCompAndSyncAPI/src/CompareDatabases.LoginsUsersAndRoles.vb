' Reads logins, database users and database roles from SQL Server through the shared mvarTSQL
' helper and returns each kind as a dictionary keyed by name, lowercased with ToLowerInvariant
' unless mvarDBIsCaseSensitive is set. GetLoginDefinitions and GetUserDefinitions follow the same
' order of steps: build the session temp table #a of candidate names, replace its contents with
' the caller's filter when one is given, index it, join it into a details query, then join it into
' a role-membership query, and drop #a in a Finally block. On SQL Azure, GetUserDefinitions keeps
' the filter in memory instead of in #a, and it maps SIDs to logins through master. Each query has
' one form for servers at or above SQL2005_VN and another for the older system tables. The Source
' properties load g_dicUsersSource and g_dicRolesSource only while those dictionaries are empty,
' then attach extended properties to the matching entries.
#Region " Imports "

Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Text
Imports Jalvaria.DBGhost.Features

#End Region

' These parts of class CompareDatabases implement everything we need to compare a source and target database's
'  users, roles, and logins.
'  
Partial Friend Class CompareDatabases

#Region " Logins "

    ''' <summary>
    ''' Returns LoginProperties for the server chosen by Server. Filter must not be Nothing because
    ''' its Count is read. An empty Filter keeps every candidate login, and when no candidate exists
    ''' an empty dictionary comes back. Every failing statement is turned into an Exception that
    ''' carries sError, and the Finally block still closes the reader and drops #a.
    ''' </summary>
    Private Function GetLoginDefinitions(ByVal Server As TSQL.Server, ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.LoginProperties)

        ' dicLogics collects the results. binPasswordHash is the single buffer that every row of
        ' the details query is written into before it is added.
        Dim dicLogics As Dictionary(Of String, CompAndSync.LoginProperties),
            binPasswordHash As CompAndSync.LoginProperties,
            dtrData As SqlDataReader,
            strCaseSensitivePropertyName As String,
            iServerVersion As Integer,
            sSQL As String,
            sError As String,
            sStr As StringBuilder,
            iCount As Integer,
            sFilter As String

        dtrData = Nothing
        ' IIf evaluates both version properties and then returns the one for Server. The value
        ' decides which of the two SQL dialects every later query uses.
        iServerVersion = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)

        dicLogics = New Dictionary(Of String, CompAndSync.LoginProperties)
        binPasswordHash = New CompAndSync.LoginProperties
        sStr = New StringBuilder
        sError = String.Empty

        Try

            ' Get a list of logins, but minus a few default ones.
            ' 
            If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError) Then
                ' ExecuteNoRs reports failure by returning False and filling sError. Throwing here
                ' stops the method while still running the Finally cleanup.
                Throw New Exception(sError)
            End If
            ' Only logins with a matching user SID in the current database become candidates, and
            ' sa is always left out. The newer form also leaves out repllinkproxy and any name
            ' that starts with REPLCERTLOGIN_REPLCERT_.
            If iServerVersion >= SQL2005_VN Then
                sStr.Append("select sp.[name] into #a from sys.server_principals sp join sys.database_principals dp on dp.[sid]=sp.[sid] where sp.name not in ('sa','repllinkproxy') and sp.name not like 'REPLCERTLOGIN_REPLCERT_%'")
            Else
                sStr.Append("select distinct sl.[name] into #a from master.dbo.syslogins sl join sysusers su on su.sid=sl.sid where sl.name<>'sa'")
            End If
            ' The SELECT INTO and the count go to the server as one batch. #a is created and
            ' counted in one round trip, and the reader returns only the count.
            sStr.AppendLine()
            sStr.Append("select count(*) from #a")
            sSQL = sStr.ToString
            If Not mvarTSQL.ExecuteWithRs(Server, sSQL, sError, dtrData) Then
                Throw New Exception(sError)
            End If

            ' Evaluate the filter. It comes in as a list of strings, and when it is not empty
            '  it replaces the candidate list.
            ' 
            dtrData.Read()
            ' iCount holds the number of candidate logins. If it stays zero, every detail query is
            ' skipped and the empty dictionary is returned.
            iCount = dtrData.Item(0)
            dtrData.Close()
            If Filter.Count <> 0 Then
                ' Any non-empty filter replaces the candidate list in #a, even when it has as
                ' many names as there are candidate logins.
                    If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError) Then
                        Throw New Exception(sError)
                    End If
                    ' Selecting with the false predicate 1=2 recreates #a with no rows. Its name
                    ' column takes the type of the system view's name column, so the joins below
                    ' compare like with like.
                    If iServerVersion >= SQL2005_VN Then
                        sSQL = "select [name] into #a from sys.server_principals where 1=2"
                    Else
                        sSQL = "select [name] into #a from master.dbo.syslogins where 1=2"
                    End If
                    If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                        Throw New Exception(sError)
                    End If

                    ' This requires a loop because T-SQL statements only take so many
                    '  required parameters.
                    ' 
                    iCount = 0
                    ' The builder still holds the candidate query text, so it must be cleared
                    ' before the insert statements are built.
                    sStr.Length = 0
                    ' Names are sent in batches of at most 1000 SELECT rows joined by UNION ALL.
                    ' For example, 2500 names give statements of 1000, 1000 and then 500 rows, and
                    ' the last one is sent after the loop.
                    For Each sFilter In Filter
                        If iCount = 0 Then
                            sStr.Append("insert into #a([name])")
                        Else
                            sStr.Append(" union all")
                        End If
                        ' Doubling single quotes keeps each name a single Unicode N'' literal. For
                        ' example, a'b becomes N'a''b'.
                        sStr.Append(" select N'" & sFilter.Replace("'", "''") & "'")
                        iCount = iCount + 1
                        If iCount = 1000 Then
                            sSQL = sStr.ToString
                            If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                                Throw New Exception(sError)
                            End If
                            sStr.Length = 0
                            iCount = 0
                        End If
                    Next
                    ' Sends the last partial batch. It is skipped only when the filter size is an
                    ' exact multiple of 1000.
                    If sStr.Length <> 0 Then
                        sSQL = sStr.ToString
                        If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                            Throw New Exception(sError)
                        End If
                    End If

                    ' Because iCount is set to the filter size, a non-empty filter always reaches
                    ' the detail queries. Names that match no login then simply produce no rows.
                    iCount = Filter.Count

            End If

            If iCount <> 0 Then

                ' The index is unique, so duplicate names in Filter make this statement fail and
                ' the method throws. Filter names are therefore expected to be distinct.
                sSQL = "create unique clustered index ix on #a([name])"
                If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                    Throw New Exception(sError)
                End If

                ' Get each login's details...
                ' 
                If iServerVersion >= SQL2005_VN Then
                    ' The left joins keep Windows logins, which have no sys.sql_logins row.
                    ' is_windows is computed as 1 exactly when that join found nothing, and
                    ' credential is null when the login has none.
                    sSQL = "select sp.[name],sl.password_hash,[credential]=c.name,sp.default_database_name,sp.default_language_name,sl.is_expiration_checked,sl.is_policy_checked,is_windows=case when sl.principal_id is null then 1 else 0 end,sp.is_disabled " &
                           "from sys.server_principals sp " &
                           "left join sys.sql_logins sl on sl.principal_id=sp.principal_id " &
                           "left join sys.credentials c on c.credential_id=sp.credential_id " &
                           "join #a on #a.name=sp.name"
                Else
                    ' Older servers return nulls under the same column names for the values
                    ' syslogins lacks, so a single reader loop serves both forms. is_windows comes
                    ' from isntname.
                    sSQL = "select distinct sl.[name],password_hash=null,[credential]=null,default_database_name=dbname,default_language_name=[language],is_expiration_checked=null,is_policy_checked=null,is_windows=sl.isntname,is_disabled=null " &
                           "from master.dbo.syslogins sl " &
                           "join sysusers su on su.sid=sl.sid " &
                           "join #a on #a.name=sl.name"
                End If
                If Not mvarTSQL.ExecuteWithRs(Server, sSQL, sError, dtrData) Then
                    Throw New Exception(sError)
                End If

                ' Each row overwrites the fields of binPasswordHash. Null text columns become
                ' String.Empty, so the stored values are comparable strings.
                Do While dtrData.Read
                    binPasswordHash.name = dtrData.Item("name")
                    If mvarDBIsCaseSensitive Then
                        strCaseSensitivePropertyName = binPasswordHash.name
                    Else
                        strCaseSensitivePropertyName = binPasswordHash.name.ToLowerInvariant
                    End If
                    If IsDBNull(dtrData.Item("password_hash")) Then
                        binPasswordHash.password_hash = String.Empty
                    Else
                        ' The binary hash is stored as the text BinaryToHex returns, so it can be
                        ' compared as a string.
                        binPasswordHash.password_hash = BinaryToHex(dtrData.Item("password_hash"))
                    End If
                    If IsDBNull(dtrData.Item("credential")) Then
                        binPasswordHash.credential = String.Empty
                    Else
                        binPasswordHash.credential = dtrData.Item("credential")
                    End If
                    If IsDBNull(dtrData.Item("default_database_name")) Then
                        binPasswordHash.default_database_name = String.Empty
                    Else
                        binPasswordHash.default_database_name = dtrData.Item("default_database_name")
                    End If
                    If IsDBNull(dtrData.Item("default_language_name")) Then
                        binPasswordHash.default_language_name = String.Empty
                    Else
                        binPasswordHash.default_language_name = dtrData.Item("default_language_name")
                    End If
                    ' A null flag resets the field to False, so no value carries over from the
                    ' previous row.
                    If Not IsDBNull(dtrData.Item("is_expiration_checked")) Then
                        binPasswordHash.is_expiration_checked = dtrData.Item("is_expiration_checked")
                    Else
                        binPasswordHash.is_expiration_checked = False
                    End If
                    If Not IsDBNull(dtrData.Item("is_policy_checked")) Then
                        binPasswordHash.is_policy_checked = dtrData.Item("is_policy_checked")
                    Else
                        binPasswordHash.is_policy_checked = False
                    End If
                    ' is_windows is read without a null check because both query forms produce a
                    ' value for it: either the case expression or isntname.
                    binPasswordHash.is_windows = dtrData.Item("is_windows")
                    If Not IsDBNull(dtrData.Item("is_disabled")) Then
                        binPasswordHash.is_disabled = dtrData.Item("is_disabled")
                    End If

                    ' Need a dummy list, as the below query may or may not return anything, and if it doesn't, then 
                    '  this object WON'T have its members collection filled as a result.
                    ' 
                    binPasswordHash.role_membership = New List(Of String)

                    ' Add throws if two rows produce the same key. This happens, for example, with
                    ' names that differ only by case when mvarDBIsCaseSensitive is False.
                    dicLogics.Add(strCaseSensitivePropertyName, binPasswordHash)
                Loop
                dtrData.Close()

                ' The stop request is checked between the details query and the membership query.
                ' The exception still lets Finally close the reader and drop #a.
                If g_oUserSettings.StopProcessing Then
                    Throw New Exception("Stopped by request.")
                End If

                ' Get login role membership(s), if any...
                ' 
                If iServerVersion >= SQL2005_VN Then
                    ' Returns one row per login and server role pair, with the member name first,
                    ' ordered by member and then role.
                    sSQL = "select sp2.name,sp1.name " &
                           "from sys.server_role_members srm " &
                           "join sys.server_principals sp1 on sp1.principal_id=srm.role_principal_id " &
                           "join sys.server_principals sp2 on sp2.principal_id=srm.member_principal_id " &
                           "join #a on #a.name=sp2.name " &
                           "order by 1,2"
                Else
                    ' Older servers keep fixed server roles as flag columns on syslogins, so this
                    ' form returns one row per login instead of one row per membership.
                    sSQL = "select distinct sl.name,sysadmin,securityadmin,setupadmin,processadmin,diskadmin,dbcreator,bulkadmin " &
                           "from master.dbo.syslogins sl " &
                           "join sysusers su on su.sid=sl.sid " &
                           "join #a on #a.name=sl.name"
                End If
                If Not mvarTSQL.ExecuteWithRs(Server, sSQL, sError, dtrData) Then
                    Throw New Exception(sError)
                End If

                Do While dtrData.Read
                    If mvarDBIsCaseSensitive Then
                        ' The key is built with the same rule as in the details loop, so the
                        ' lookup below finds the entry made there.
                        strCaseSensitivePropertyName = dtrData.Item(0)
                    Else
                        strCaseSensitivePropertyName = dtrData.Item(0).ToString.ToLowerInvariant
                    End If
                    If iServerVersion >= SQL2005_VN Then
                        ' The indexer expects an entry for the member. The member was joined
                        ' through the same #a, and its details row was loaded above.
                        dicLogics.Item(strCaseSensitivePropertyName).role_membership.Add(dtrData.Item(1))
                    Else

                        ' 2000 and earlier had a number of fixed roles, so return these
                        '  instead of doing a blanket array add.
                        ' 
                        If dtrData.Item("sysadmin") Then
                            ' Each flag column is read as a Boolean, and a true flag adds that
                            ' role's name. For example, a row with sysadmin=1 and dbcreator=1
                            ' yields role_membership {"sysadmin","dbcreator"}.
                            dicLogics.Item(strCaseSensitivePropertyName).role_membership.Add("sysadmin")
                        End If
                        If dtrData.Item("securityadmin") Then
                            dicLogics.Item(strCaseSensitivePropertyName).role_membership.Add("securityadmin")
                        End If
                        If dtrData.Item("setupadmin") Then
                            dicLogics.Item(strCaseSensitivePropertyName).role_membership.Add("setupadmin")
                        End If
                        If dtrData.Item("processadmin") Then
                            dicLogics.Item(strCaseSensitivePropertyName).role_membership.Add("processadmin")
                        End If
                        If dtrData.Item("diskadmin") Then
                            dicLogics.Item(strCaseSensitivePropertyName).role_membership.Add("diskadmin")
                        End If
                        If dtrData.Item("dbcreator") Then
                            dicLogics.Item(strCaseSensitivePropertyName).role_membership.Add("dbcreator")
                        End If
                        If dtrData.Item("bulkadmin") Then
                            dicLogics.Item(strCaseSensitivePropertyName).role_membership.Add("bulkadmin")
                        End If
                    End If
                Loop
                dtrData.Close()

            End If

            ' The Finally block runs before the caller receives the dictionary, so #a is already
            ' dropped at that point.
            Return dicLogics
        Finally
            ' The reader may still be open if an exception was thrown partway through a loop.
            If Not dtrData Is Nothing Then
                If Not dtrData.IsClosed Then
                    dtrData.Close()
                End If
            End If
            ' The Boolean result of the drop is not checked, so a failed cleanup raises nothing
            ' here.
            mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError)
        End Try

    End Function

#End Region

#Region " Users "

    ''' <summary>
    ''' The name is normalized in the same way as the stored keys. An empty filter is passed, so a
    ''' first call loads every user. An unknown name makes the dictionary indexer throw
    ''' KeyNotFoundException.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseUserDefinition(ByVal UserName As String) As CompAndSync.UserProperties
        Get
            If Not mvarDBIsCaseSensitive Then
                UserName = UserName.ToLowerInvariant
            End If
            Return SourceDatabaseUserDefinitions(New List(Of String))(UserName)
        End Get
    End Property

    ''' <summary>
    ''' Filter only matters on the call that performs the load. After that, the cached dictionary is
    ''' returned whatever filter is passed. If a load finds no users, the cache stays empty and the
    ''' next call queries again.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseUserDefinitions(ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.UserProperties)
        Get
            If g_dicUsersSource.Count = 0 Then
                FillSourceUserDefinitions(Filter)
            End If
            Return g_dicUsersSource
        End Get
    End Property

    Private Sub FillSourceUserDefinitions(ByVal Filter As List(Of String))

        Dim kvp As KeyValuePair(Of String, List(Of String))
        Dim strExtProp As String
        Dim strKey As String

        If g_dicUsersSource.Count = 0 Then
            g_dicUsersSource = GetUserDefinitions(TSQL.Server.Source, Filter)
            ' `And` evaluates both sides. Extended properties are not loaded when the source is
            ' SQL Azure or when no users were found.
            If g_dicUsersSource.Count <> 0 And ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                ' Properties whose normalized key has no user in the dictionary are dropped. For
                ' example, a property on a user that the filter excluded is ignored.
                For Each kvp In GetExtendedProperties(DatabaseObjectTypes.db_User, String.Empty, String.Empty)
                    If mvarDBIsCaseSensitive Then
                        strKey = kvp.Key
                    Else
                        strKey = kvp.Key.ToLowerInvariant
                    End If
                    For Each strExtProp In kvp.Value
                        If g_dicUsersSource.ContainsKey(strKey) Then
                            g_dicUsersSource(strKey).extended_properties.Add(strExtProp)
                        End If
                    Next
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns UserProperties for the server chosen by Server, following the same steps as
    ''' GetLoginDefinitions. On SQL Azure no #a is created: the filter is held in dicLogins and
    ''' applied row by row, and login names are found by SID in master.
    ''' </summary>
    Private Function GetUserDefinitions(ByVal Server As TSQL.Server, ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.UserProperties)

        ' dicOrphans maps a SID's hex text to a SQL login name and is filled only on Azure.
        ' dicLogins holds the Azure filter names, and its Count being zero means that no filter is
        ' active.
        Dim dicObjects As Dictionary(Of String, CompAndSync.UserProperties),
            dicOrphans As Dictionary(Of String, String),
            dicLogins As Dictionary(Of String, Integer)
        Dim strCaseSensitivePropertyName As String,
            binLogInSid As CompAndSync.UserProperties,
            dtrData As SqlDataReader,
            iServerVersion As Integer,
            sSQL As String,
            sError As String,
            sStr As StringBuilder,
            iCount As Integer,
            sFilter As String,
            bIsFixedRole As Boolean,
            sDBO2UseSID As String,
            iServer As TSQL.ServerEdition,
            bIsAzure As Boolean

        dtrData = Nothing
        iServerVersion = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)
        ' IIf returns Object, so CType restores the ServerEdition value used by every Azure check
        ' below.
        iServer = CType(IIf(Server = TSQL.Server.Source, ServerSourceEdition, ServerTargetEdition), TSQL.ServerEdition)
        bIsAzure = (iServer = TSQL.ServerEdition.SQLAzure)
        dicObjects = New Dictionary(Of String, CompAndSync.UserProperties)
        binLogInSid = New CompAndSync.UserProperties
        sStr = New StringBuilder
        sError = String.Empty
        dicOrphans = New Dictionary(Of String, String)

        Try

            ' The filter lookup follows ComparisonIsCaseSensitive, not mvarDBIsCaseSensitive.
            ' Matching a filter name and building the dictionary key can therefore differ in case
            ' handling.
            If ComparisonIsCaseSensitive Then
                dicLogins = New Dictionary(Of String, Integer)
            Else
                dicLogins = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If
            If iServer <> TSQL.ServerEdition.SQLAzure Then
                If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError) Then
                    Throw New Exception(sError)
                End If
            End If
            If bIsAzure Then
                ' SQL Azure users are contained within the database, so ONLY users of the database presented are returned.
                '  
                sStr.Append("select count(*) from sys.database_principals where[type]not in('R','A')and [name]not in('dbo','INFORMATION_SCHEMA','sys')")
                sSQL = sStr.ToString()
            Else
                If iServerVersion >= SQL2005_VN Then
                    ' Type R (database role) and type A (application role) are excluded, as are
                    ' the built-in dbo, INFORMATION_SCHEMA and sys.
                    sStr.Append("select [name] into #a from sys.database_principals where[type]not in('R','A')and [name]not in('dbo','INFORMATION_SCHEMA','sys')")
                Else
                    ' The older form keeps only users with database access, plus guest, and leaves
                    ' out application and SQL roles.
                    sStr.Append("select [name] into #a from sysusers where isapprole=0 and issqlrole=0 and [name]not in('dbo','INFORMATION_SCHEMA','sys') and (hasdbaccess=1 or name='guest')")
                End If
                sStr.AppendLine()
                sStr.Append("select count(*) from #a")
                sSQL = sStr.ToString
            End If
            If Not mvarTSQL.ExecuteWithRs(Server, sSQL, sError, dtrData) Then
                Throw New Exception(sError)
            End If

            ' Evaluate the filter. It comes in as a list of strings, and when it is not empty
            '  it is always applied.
            ' 
            dtrData.Read()
            iCount = dtrData.Item(0)
            dtrData.Close()
            If Filter.Count <> 0 Then
                    ' Azure keeps the filter in dicLogins and does not rebuild a table. Add throws
                    ' if the filter repeats a name under that dictionary's comparer.
                    If bIsAzure Then
                        ' Azure users live inside the database and apply only to that database.
                        '  
                        ' This means that the INCOMING FILTER is actually a FILTER FOR CANDIDATES for objects to compare,
                        '  since any given database might contain 1 or more users that are defined as EITHER contained OR
                        '  uncontained logins. As a result, the incoming filter only identifies the users we WANT TO 
                        '  COMPARE -- not the ones required BY THE DATABASE.
                        ' 
                        For Each sFilter In Filter
                            dicLogins.Add(sFilter, 0)
                        Next
                    Else
                        If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError) Then
                            Throw New Exception(sError)
                        End If
                        If iServerVersion >= SQL2005_VN Then
                            sSQL = "select [name] into #a from sys.database_principals where 1=2"
                        Else
                            sSQL = "select [name] into #a from sysusers where 1=2"
                        End If
                        If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                            Throw New Exception(sError)
                        End If

                        ' This requires a loop because T-SQL statements only take so many
                        '  required parameters.
                        ' 
                        iCount = 0
                        sStr.Length = 0
                        For Each sFilter In Filter
                            If iCount = 0 Then
                                sStr.Append("insert into #a([name])")
                            Else
                                sStr.Append(" union all")
                            End If
                            sStr.Append(" select N'" & sFilter.Replace("'", "''") & "'")
                            iCount = iCount + 1
                            If iCount = 1000 Then
                                sSQL = sStr.ToString
                                If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                                    Throw New Exception(sError)
                                End If
                                sStr.Length = 0
                                iCount = 0
                            End If
                        Next
                        If sStr.Length <> 0 Then
                            sSQL = sStr.ToString
                            If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                                Throw New Exception(sError)
                            End If
                        End If
                    End If
                    ' As with logins, a non-empty filter always leads on to the detail queries.
                    iCount = Filter.Count
            End If

            If iCount <> 0 Then
                ' sys.sql_logins is read from master, so the connection is switched there.
                ' DatabaseCanChange is raised around the switch, and Finally reconnects to
                ' dbSource or dbTarget even if the query fails.
                If bIsAzure Then
                    ' Look up the server-level logins by SID in the master database, so that each user
                    '  can be mapped to its login.
                    ' 
                    sSQL = "select sid,name from sys.sql_logins"
                    Try
                        mvarTSQL.DatabaseCanChange = True
                        mvarTSQL.ChangeDatabaseConnection(Server, "master")
                        If Not mvarTSQL.ExecuteWithRs(Server, sSQL, sError, dtrData) Then
                            Throw New Exception(sError)
                        End If
                        Do While dtrData.Read
                            ' The hex text of each SQL login's SID becomes the key, so a user's
                            ' SID from the database can be matched to the login name later.
                            dicOrphans.Add(BinaryToHex(dtrData.Item(0)), dtrData.Item(1))
                        Loop
                        dtrData.Close()
                    Finally
                        Dim sDBConnect As String = IIf(Server = TSQL.Server.Source, g_oUserSettings.dbSource, g_oUserSettings.dbTarget)
                        mvarTSQL.ChangeDatabaseConnection(Server, sDBConnect)
                        mvarTSQL.DatabaseCanChange = False
                    End Try
                Else
                    ' Create a clustered index for faster querying.
                    ' 
                    sSQL = "create unique clustered index ix on #a([name])"
                    If Not mvarTSQL.ExecuteNoRs(Server, sSQL, sError) Then
                        Throw New Exception(sError)
                    End If
                End If

                ' Get each user details...
                ' 
                If iServerVersion >= SQL2005_VN Then
                    ' Azure has no #a join, so every non-role user is returned and the filter is
                    ' applied in the loop. Column 1 carries the raw SID, and the certificate and
                    ' key columns are null.
                    If iServer = TSQL.ServerEdition.SQLAzure Then
                        ' Different logic (ref:  https://msdn.microsoft.com/en-us/library/ff929080.aspx)
                        '  
                        ' Note that certs and asymmetric keys at the DB level aren't supported. If we
                        '  need to support them in the future, we need to create a new user-defined type, Cert or Key, 
                        '  and lookup the assigned CERT via its SID mapped to the principal_id, which does exist in SQL Azure. 
                        ' 
                        sSQL = "select dp.[name],dp.sid,default_schema_name,null,null,convert(bit,isnull(p.grantee_principal_id,0)) " &
                                "from sys.database_principals dp " &
                                "left join sys.database_permissions p on p.grantee_principal_id=dp.principal_id and p.[type]='CO' and p.[state]='G' " &
                                "where dp.[type] not in('R','A')and dp.[name]not in('dbo','INFORMATION_SCHEMA','sys')"

                    Else
                        ' suser_sname turns the SID into a login name and gives null when there is
                        ' none. Certificates and asymmetric keys are matched by SID. The last
                        ' column is 1 when the user holds a granted CONNECT permission (type CO,
                        ' state G).
                        sSQL = "select dp.[name],suser_sname(dp.sid),default_schema_name,c.name,a.name,convert(bit,isnull(p.grantee_principal_id,0)) " &
                               "from sys.database_principals dp " &
                               "left join sys.database_permissions p on p.grantee_principal_id=dp.principal_id and p.[type]='CO' and p.[state]='G' " &
                               "left join sys.certificates c on c.sid=dp.sid " &
                               "left join sys.asymmetric_keys a on a.sid=dp.sid " &
                               "join #a on #a.[name]=dp.[name]"
                    End If
                Else
                    ' The older form has no schema, certificate or key data, and it reports
                    ' hasdbaccess as column 5.
                    sSQL = "select s.name,suser_sname(s.sid),null,null,null,hasdbaccess " &
                           "from sysusers s " &
                           "join #a on #a.[name]=s.[name]"
                End If
                If Not mvarTSQL.ExecuteWithRs(Server, sSQL, sError, dtrData) Then
                    Throw New Exception(sError)
                End If

                ' Columns are read by position, which works because all three query forms list
                ' name, login or SID, schema, certificate, key and access in the same order.
                Do While dtrData.Read
                    binLogInSid.name = dtrData.Item(0)
                    bIsFixedRole = True
                    ' A row is kept unless an Azure filter is active and the name is not in it.
                    ' For example, with filter {"app"} and ComparisonIsCaseSensitive False, user
                    ' App is kept and user other is skipped.
                    If dicLogins.Count <> 0 Then
                        bIsFixedRole = dicLogins.ContainsKey(binLogInSid.name)
                    End If
                    If bIsFixedRole Then
                        If mvarDBIsCaseSensitive Then
                            strCaseSensitivePropertyName = binLogInSid.name
                        Else
                            strCaseSensitivePropertyName = binLogInSid.name.ToLowerInvariant
                        End If
                        If dtrData.IsDBNull(1) Then

                            ' This row might be a role, which can be ignored if there is no SID.
                            ' 
                            binLogInSid.login = String.Empty
                        Else
                            If bIsAzure Then
                                ' On Azure the SID's hex text is looked up in dicOrphans. A SID
                                ' with no row in master's sys.sql_logins leaves login empty.
                                sDBO2UseSID = BinaryToHex(dtrData.Item(1))
                                If dicOrphans.ContainsKey(sDBO2UseSID) Then
                                    binLogInSid.login = dicOrphans(sDBO2UseSID)
                                Else
                                    binLogInSid.login = String.Empty
                                End If
                            Else
                                binLogInSid.login = dtrData.Item(1)
                            End If
                        End If
                        If dtrData.IsDBNull(2) Then
                            binLogInSid.default_schema = String.Empty
                        Else
                            binLogInSid.default_schema = dtrData.Item(2)
                        End If
                        If dtrData.IsDBNull(3) Then
                            binLogInSid.certificate = String.Empty
                        Else
                            binLogInSid.certificate = dtrData.Item(3)
                        End If
                        If dtrData.IsDBNull(4) Then
                            binLogInSid.asymmetric_key = String.Empty
                        Else
                            binLogInSid.asymmetric_key = dtrData.Item(4)
                        End If
                        binLogInSid.hasdbaccess = dtrData.Item(5)

                        ' Need dummy lists, as the below query may or may not return anything, and if it doesn't, then 
                        '  this object WON'T have its extended properties and role membership collections filled as a result.
                        ' 
                        binLogInSid.extended_properties = New List(Of String)
                        binLogInSid.role_membership = New List(Of String)

                        ' Add throws if two kept rows produce the same normalized key.
                        dicObjects.Add(strCaseSensitivePropertyName, binLogInSid)
                    End If
                Loop
                dtrData.Close()

                ' The stop request is checked before the membership query, just as for logins.
                If g_oUserSettings.StopProcessing Then
                    Throw New Exception("Stopped by request.")
                End If

                ' Get user role membership(s), if any...
                ' 
                If iServerVersion >= SQL2005_VN Then
                    ' user_name turns both principal IDs into names, giving rows of member name
                    ' and role name.
                    sSQL = "select user_name(r.member_principal_id),user_name(r.role_principal_id) " &
                           "from sys.database_role_members r"
                    ' This join limits members to non-role principals but not to the Azure filter.
                    ' The ContainsKey check in the loop below drops members that were not kept.
                    If bIsAzure Then
                        ' There is no #a table in SQL Azure, so the members are limited to the same
                        '  principals as the user query above.
                        ' 
                        ' Source: 
                        '  https://msdn.microsoft.com/en-us/library/ff929080.aspx
                        ' 
                        sSQL = sSQL &
                               " join sys.database_principals p on p.principal_id = r.member_principal_id" &
                               " where p.[type] not in('R','A')and p.[name]not in('dbo','INFORMATION_SCHEMA','sys')"
                    Else
                        sSQL = sSQL &
                               " join #a on #a.[name]=user_name(r.member_principal_id)"
                    End If
                    sSQL = sSQL &
                           " order by 1,2"
                Else
                    ' Older servers record memberships in sysmembers, and the member is limited to
                    ' names in #a.
                    sSQL = "select user_name(r.memberuid),user_name(r.groupuid) from sysmembers r join #a on #a.[name]=user_name(r.memberuid)order by 1,2"
                End If
                If Not mvarTSQL.ExecuteWithRs(Server, sSQL, sError, dtrData) Then
                    Throw New Exception(sError)
                End If

                Do While dtrData.Read
                    If mvarDBIsCaseSensitive Then
                        strCaseSensitivePropertyName = dtrData.Item(0)
                    Else
                        strCaseSensitivePropertyName = dtrData.Item(0).ToString.ToLowerInvariant
                    End If
                    ' Unlike the login loop, this loop skips members with no entry instead of
                    ' throwing, which covers users removed by the Azure filter.
                    If dicObjects.ContainsKey(strCaseSensitivePropertyName) Then
                        dicObjects.Item(strCaseSensitivePropertyName).role_membership.Add(dtrData.Item(1))
                    End If
                Loop
                dtrData.Close()

            End If

            Return dicObjects
        Finally
            If Not dtrData Is Nothing Then
                If Not dtrData.IsClosed Then
                    dtrData.Close()
                End If
            End If
            ' #a exists only on non-Azure servers, so the drop is skipped on Azure.
            If iServer <> TSQL.ServerEdition.SQLAzure Then
                mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sError)
            End If
        End Try

    End Function

#End Region

#Region " Roles "

    ''' <summary>
    ''' Works like SourceDatabaseUserDefinition: the name is normalized, a first call loads every
    ''' role, and an unknown role makes the indexer throw.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseRoleDefinition(ByVal RoleName As String) As CompAndSync.DbRoleProperties
        Get
            If Not mvarDBIsCaseSensitive Then
                RoleName = RoleName.ToLowerInvariant
            End If
            Return SourceDatabaseRoleDefinitions(New List(Of String))(RoleName)
        End Get
    End Property

    ''' <summary>
    ''' The roles cache follows the same rules as the users cache: Filter applies only to the
    ''' loading call, and an empty result is queried again next time.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseRoleDefinitions(ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.DbRoleProperties)
        Get
            If g_dicRolesSource.Count = 0 Then
                FillSourceRoleDefinitions(Filter)
            End If
            Return g_dicRolesSource
        End Get
    End Property

    Private Sub FillSourceRoleDefinitions(ByVal Filter As List(Of String))

        Dim kvp As KeyValuePair(Of String, List(Of String))
        Dim strExtProp As String
        Dim strKey As String

        If g_dicRolesSource.Count = 0 Then
            ' GetRoleDefinitions fills the cache. Extended properties of type db_DatabaseRole are
            ' then attached when the source is not Azure and at least one role was found.
            g_dicRolesSource = GetRoleDefinitions(TSQL.Server.Source, Filter)
            If g_dicRolesSource.Count <> 0 And ServerSourceEdition <> TSQL.ServerEdition.SQLAzure Then
                For Each kvp In GetExtendedProperties(DatabaseObjectTypes.db_DatabaseRole, String.Empty, String.Empty)
                    If mvarDBIsCaseSensitive Then
                        strKey = kvp.Key
                    Else
                        strKey = kvp.Key.ToLowerInvariant
                    End If
                    For Each strExtProp In kvp.Value
                        ' Properties for roles that are not in the dictionary, for example roles
                        ' left out by the filter, are ignored.
                        If g_dicRolesSource.ContainsKey(strKey) Then
                            g_dicRolesSource(strKey).extended_properties.Add(strExtProp)
                        End If
                    Next
                Next
            End If
        End If

    End Sub

#End Region

End Class
