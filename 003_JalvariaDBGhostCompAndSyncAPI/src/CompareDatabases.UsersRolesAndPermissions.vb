' Compares database users, roles and their database-level permissions between the source and
' target servers. The private GetUserAndRolePermissions runs two queries, one for principal names
' and one for their permissions, and keeps its results in the shared g_dic dictionaries. The other
' overloads and NoUserAndRolePermissionsDiffer read from those dictionaries.
' NoUserAndRolePermissionsDiffer clears the target cache, reloads both sides, compares each
' principal's permission list by position, and then refills the target cache with only the entries
' that differ. A later name lookup against the target can therefore find only those differing
' entries there.
Imports System.Data.SqlClient

Partial Friend Class CompareDatabases

#Region " Members "

#End Region

#Region " Users And Permissions "

  ''' <summary>
  ''' Replaces Users with a copy that leaves out members of the replication roles on the chosen
  ''' server. On every early exit the caller's collection is left untouched.
  ''' </summary>
  Private Sub RemoveReplicationUsersFromCollection(ByRef Users As Collection, ByVal InTarget As Boolean)

    Dim rsSysObjects As SqlDataReader = Nothing

    Try

      ' The role-membership query uses sys.* catalog views, so servers older than SQL2005_VN are
      ' not filtered at all.
      If IIf(InTarget, Me.ServerTargetMajorVersion, Me.ServerSourceMajorVersion) < SQL2005_VN Then
        Exit Sub
      End If

      If Users.Count = 0 Then
        Exit Sub
      End If

      Dim collDBUsers As New Collection
      Dim lstReplicationUsers As New List(Of String)
      Dim sError As String = String.Empty
      Dim sCommand As String
      Dim bWasBracketed As Boolean

      sCommand = "select distinct dp2.[name] from sys.database_principals dp join sys.database_role_members drm on drm.role_principal_id = dp.principal_id join sys.database_principals dp2 on dp2.principal_id = drm.member_principal_id where dp.[type]='R' and dp2.[type]!='R' and (dp.name like 'MSReplPAL_%' or dp.name = 'MStran_PAL_role')"

      If InTarget Then
        If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sCommand, sError, rsSysObjects) Then
          Throw New Exception(sError)
        End If
      Else
        If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sCommand, sError, rsSysObjects) Then
          Throw New Exception(sError)
        End If
      End If

      ' Collects the member names as returned by the server. List.Contains later compares them
      ' ordinally and case-sensitively.
      Do While rsSysObjects.Read
        lstReplicationUsers.Add(rsSysObjects.Item(0))
      Loop
      rsSysObjects.Close()

      If lstReplicationUsers.Count = 0 Then
        Exit Sub
      End If

      ' Brackets are removed only for the lookup and put back on names that are kept. For example,
      ' "[repl_user]" is dropped if repl_user is a replication member, while "[bob]" is kept as
      ' "[bob]".
      For Each sUser As String In Users
        If sUser.StartsWith("[") And sUser.EndsWith("]") Then
          sUser = sUser.Substring(1, sUser.Length - 2)
          bWasBracketed = True
        Else
          bWasBracketed = False
        End If
        If Not lstReplicationUsers.Contains(sUser) Then
          If bWasBracketed Then
            sUser = "[" + sUser + "]"
          End If
          collDBUsers.Add(sUser)
        End If
      Next

      Users = collDBUsers

    Finally

      If (rsSysObjects IsNot Nothing) AndAlso (Not rsSysObjects.IsClosed) Then
        rsSysObjects.Close()
      End If

    End Try

  End Sub

  Public Function NoUsersMissing(ByRef MissingUsers As Collection, ByVal InTarget As Boolean) As Boolean
    NoneMissing(MissingUsers, DatabaseObjectTypes.db_User, InTarget)
    ' The found names are checked against the replication members of the server opposite to
    ' InTarget.
    RemoveReplicationUsersFromCollection(MissingUsers, Not InTarget)
    NoUsersMissing = MissingUsers.Count = 0
  End Function

  Friend Function GetUserAndRolePermissions(ByVal Server As TSQL.Server, ByVal UserOrRoleName As String) As List(Of UserAndRolePermissionProperties)

    ' Lowercasing here matches the dictionary keys, which are lowercased the same way when the
    ' comparison is case-insensitive.
    If Not ComparisonIsCaseSensitive Then UserOrRoleName = UserOrRoleName.ToLowerInvariant
    If UserOrRoleName.StartsWith("[") And UserOrRoleName.EndsWith("]") Then
      UserOrRoleName = UserOrRoleName.Substring(1, UserOrRoleName.Length - 2)
    End If

    ' When a name is passed, the query filters by name alone, so GetRoles has no effect on which
    ' rows come back. The result holds at most this one key, or it is a whole cached dictionary
    ' that contains it.
    Dim dicPermissions As Dictionary(Of String, List(Of UserAndRolePermissionProperties)) = GetUserAndRolePermissions(Server, UserOrRoleName, True)
    If dicPermissions.ContainsKey(UserOrRoleName) Then
      Return dicPermissions.Item(UserOrRoleName)
    Else
      Return New List(Of UserAndRolePermissionProperties)
    End If

  End Function

  ''' <summary>
  ''' An empty name loads every role (GetRoles True) or every user (False) on the given server.
  ''' </summary>
  Friend Function GetUserAndRolePermissions(ByVal Server As TSQL.Server, ByVal GetRoles As Boolean) As Dictionary(Of String, List(Of UserAndRolePermissionProperties))
    Return GetUserAndRolePermissions(Server, String.Empty, GetRoles)
  End Function

  Private Function GetUserAndRolePermissions(ByVal Server As TSQL.Server, ByVal UserOrRoleName As String, ByVal GetRoles As Boolean) As Dictionary(Of String, List(Of UserAndRolePermissionProperties))

    Dim rsSysObjects As SqlDataReader = Nothing

    Try

      Dim sError As String = String.Empty
      Dim sName As String
      Dim PermissionsAndState As UserAndRolePermissionProperties
      Dim dicUserAndRolePermissions As Dictionary(Of String, List(Of UserAndRolePermissionProperties))
      Dim sCommand As String
      Dim intMajorVersion As Integer

      intMajorVersion = IIf(Server =
        TSQL.Server.Source, ServerSourceMajorVersion, ServerTargetMajorVersion)

      ' With no name, a non-empty cache for the requested kind is returned as it is. With a name,
      ' the role cache is checked first and then the user cache, and the whole dictionary is
      ' returned if it holds the key.
      If Server = TSQL.Server.Source Then
        If String.IsNullOrEmpty(UserOrRoleName) Then
          If GetRoles Then
            If g_dicRoleSourcePermissions.Count <> 0 Then
              Return g_dicRoleSourcePermissions
            End If
          Else
            If g_dicUserSourcePermissions.Count <> 0 Then
              Return g_dicUserSourcePermissions
            End If
          End If
        Else
          If g_dicRoleSourcePermissions.ContainsKey(UserOrRoleName) Then
            Return g_dicRoleSourcePermissions
          End If
          If g_dicUserSourcePermissions.ContainsKey(UserOrRoleName) Then
            Return g_dicUserSourcePermissions
          End If
        End If
      Else
        'Target Server
        If String.IsNullOrEmpty(UserOrRoleName) Then
          If GetRoles Then
            If g_dicRoleTargetPermissions.Count <> 0 Then
              Return g_dicRoleTargetPermissions
            End If
          Else
            If g_dicUserTargetPermissions.Count <> 0 Then
              Return g_dicUserTargetPermissions
            End If
          End If
        Else
          If g_dicRoleTargetPermissions.ContainsKey(UserOrRoleName) Then
            Return g_dicRoleTargetPermissions
          End If
          If g_dicUserTargetPermissions.ContainsKey(UserOrRoleName) Then
            Return g_dicUserTargetPermissions
          End If
        End If
      End If

      ' The first query fills the keys, each with an empty list, so principals that have no
      ' permissions still take part in comparisons. The second query only appends to keys that
      ' already exist.
      dicUserAndRolePermissions = New Dictionary(Of String, List(Of UserAndRolePermissionProperties))

      If intMajorVersion >= SQL2005_VN Then
        sCommand = "select name from sys.database_principals where"
      Else
        sCommand = "select name from sysusers where"
      End If

      If Not String.IsNullOrEmpty(UserOrRoleName) Then
        ' Quotes are doubled so the name stays inside the string literal.
        sCommand = sCommand & " name='" & UserOrRoleName.Replace("'", "''") & "'"
      ElseIf intMajorVersion >= SQL2005_VN Then
        If GetRoles Then
          ' In sys.database_principals, types A and R are application roles and database roles.
          ' Everything else counts as a user.
          sCommand = sCommand & " type in ('A','R')"
        Else
          sCommand = sCommand & " type not in ('A','R')"
        End If
      Else
        If GetRoles Then
          ' Pre-2005 servers mark roles with the sysusers flags instead of a type code.
          sCommand = sCommand & "  issqlrole=1 or isapprole=1"
        Else
          sCommand = sCommand & "  issqlrole=0 and isapprole=0"
        End If
      End If

      If Not mvarTSQL.ExecuteWithRs(Server, sCommand, sError, rsSysObjects) Then
        Throw New Exception(sError)
      End If

      Do While rsSysObjects.Read
        sName = IIf(Me.ComparisonIsCaseSensitive, rsSysObjects(0), rsSysObjects(0).ToLowerInvariant)
        ' Dictionary.Add throws if two principal names end up as the same key once lowercased.
        dicUserAndRolePermissions.Add(sName, New List(Of UserAndRolePermissionProperties))
      Loop
      rsSysObjects.Close()

      If intMajorVersion >= SQL2005_VN Then
        ' Only database-scope permissions (class 0) are read, and dbo is excluded. The ORDER BY on
        ' name, permission and state is what makes the later comparison by position valid.
        sCommand = "select dp.[name],dpm.permission_name,dpm.state_desc from sys.database_principals dp join sys.database_permissions dpm on dpm.grantee_principal_id = dp.principal_id where dpm.class=0 and dp.[name]<>'dbo' order by 1,2,3"
      Else
        ' Gives the same three columns and order as the 2005 query. Action and protect-type codes
        ' are mapped to names by the CASE expressions, and a CONNECT row for guest is built from
        ' hasdbaccess.
        sCommand = "select user_name(uid),case [action]when 178 then 'CREATE FUNCTION'when 198 then 'CREATE TABLE'when 203 then 'CREATE DATABASE'when 207 then 'CREATE VIEW'when 222 then 'CREATE PROCEDURE'when 228 then 'BACKUP DATABASE'when 233 then 'CREATE DEFAULT'when 235 then 'BACKUP LOG'when 236 then 'CREATE RULE'else 'UNKNOWN' end,state_desc = case protecttype when 204 then 'GRANT_WITH_GRANT_OPTION'when 205 then 'GRANT'when 206 then 'REVOKE'else 'UNKNOWN' end from sysprotects where [id]=0 and protecttype<>206 and user_name(uid)<>'dbo' union select user_name(uid),'CONNECT',case when hasdbaccess=1 then 'GRANT' else 'DENY' end from sysusers where user_name(uid)='guest' order by 1,2,3"
      End If

      If Not mvarTSQL.ExecuteWithRs(Server, sCommand, sError, rsSysObjects) Then
        Throw New Exception(sError)
      End If

      Do While rsSysObjects.Read
        PermissionsAndState.user_role_name = rsSysObjects.Item(0)
        PermissionsAndState.permission_name = rsSysObjects.Item(1)
        PermissionsAndState.state_desc = rsSysObjects.Item(2)
        sName = IIf(Me.ComparisonIsCaseSensitive, PermissionsAndState.user_role_name, PermissionsAndState.user_role_name.ToLowerInvariant)
        ' Rows for grantees outside the first query's key set are dropped, for example roles when
        ' users are being loaded.
        If dicUserAndRolePermissions.ContainsKey(sName) Then
          dicUserAndRolePermissions.Item(sName).Add(PermissionsAndState)
        End If
      Loop
      rsSysObjects.Close()

      ' Only full source loads are cached here. Target results are never stored by this method.
      If Server = TSQL.Server.Source Then
        If String.IsNullOrEmpty(UserOrRoleName) Then
          If GetRoles Then
            g_dicRoleSourcePermissions = dicUserAndRolePermissions
          Else
            g_dicUserSourcePermissions = dicUserAndRolePermissions
          End If
        End If
      End If

      Return dicUserAndRolePermissions

    Finally

      If (rsSysObjects IsNot Nothing) AndAlso (Not rsSysObjects.IsClosed) Then
        rsSysObjects.Close()
      End If

    End Try

  End Function

  Public Function NoUserAndRolePermissionsDiffer(ByRef UsersAndRolesDifferent As Collection, ByVal GetRoles As Boolean) As Boolean

    Dim dicUserAndRolePermsSource As Dictionary(Of String, List(Of UserAndRolePermissionProperties))
    Dim dicUserAndRolePermsTarget As Dictionary(Of String, List(Of UserAndRolePermissionProperties))
    Dim PermsAndState, SourcePermsAndState, TargetPermsAndState As UserAndRolePermissionProperties
    Dim bEqual As Boolean
    Dim intIndex As Integer

    ' Returns False straight away when processing has been stopped, and leaves the collection
    ' unset.
    If g_oUserSettings.StopProcessing Then Return False

    dicUserAndRolePermsSource = GetUserAndRolePermissions(TSQL.Server.Source, GetRoles)
    If GetRoles Then
      ' Clearing forces a fresh read from the target, because the loader returns the cached
      ' dictionary whenever it is non-empty.
      g_dicRoleTargetPermissions.Clear()
    Else
      g_dicUserTargetPermissions.Clear()
    End If
    dicUserAndRolePermsTarget = GetUserAndRolePermissions(TSQL.Server.Target, GetRoles)

    Dim SourcePermsAndStateNotGuest_CONNECT As UserAndRolePermissionProperties = Nothing
    Dim TargetPermsAndStateNotGuest_CONNECT As UserAndRolePermissionProperties = Nothing
    Dim SourceFound_guest_CONNECT, TargetFound_guest_CONNECT, SourceIsConnected_guest_CONNECT, TargetIsConnected_guest_CONNECT As Boolean

    If g_oUserSettings.StopProcessing Then Return False

    UsersAndRolesDifferent = New Collection

    Dim strUser As String
    ' From a 2005+ source to a 2000-or-older target, guest's CONNECT row needs special handling.
    ' The dictionaries are copied first, so the removals below do not change the cached source
    ' dictionary.
    If ServerSourceMajorVersion >= SQL2005_VN And ServerTargetMajorVersion <= SQL2000_VN Then
      strUser = "guest"
      dicUserAndRolePermsSource = New Dictionary(Of String, List(Of UserAndRolePermissionProperties))(dicUserAndRolePermsSource)
      dicUserAndRolePermsTarget = New Dictionary(Of String, List(Of UserAndRolePermissionProperties))(dicUserAndRolePermsTarget)
      If dicUserAndRolePermsSource.ContainsKey(strUser) Then
        ' Finds guest's first CONNECT row and records whether its state is GRANT.
        For Each PermsAndState In dicUserAndRolePermsSource(strUser)
          If PermsAndState.permission_name.ToUpperInvariant = "CONNECT" Then
            If PermsAndState.state_desc.ToUpperInvariant = "GRANT" Then
              SourceIsConnected_guest_CONNECT = True
            End If
            SourcePermsAndStateNotGuest_CONNECT = PermsAndState
            SourceFound_guest_CONNECT = True
            Exit For
          End If
        Next
      End If
      If dicUserAndRolePermsTarget.ContainsKey(strUser) Then
        For Each PermsAndState In dicUserAndRolePermsTarget(strUser)
          If PermsAndState.permission_name.ToUpperInvariant = "CONNECT" Then
            If PermsAndState.state_desc.ToUpperInvariant = "GRANT" Then
              TargetIsConnected_guest_CONNECT = True
            End If
            TargetPermsAndStateNotGuest_CONNECT = PermsAndState
            TargetFound_guest_CONNECT = True
            Exit For
          End If
        Next
      End If
      ' When both sides grant guest CONNECT, guest is compared with all of its permissions.
      If TargetIsConnected_guest_CONNECT And SourceIsConnected_guest_CONNECT Then
        GoTo CompareCollections
      End If
      ' When neither side grants it, guest is left out of the comparison entirely.
      If Not TargetIsConnected_guest_CONNECT And Not SourceIsConnected_guest_CONNECT Then
        If dicUserAndRolePermsSource.ContainsKey(strUser) Then
          dicUserAndRolePermsSource.Remove(strUser)
        End If
        If dicUserAndRolePermsTarget.ContainsKey(strUser) Then
          dicUserAndRolePermsTarget.Remove(strUser)
        End If
      ElseIf Not SourceIsConnected_guest_CONNECT Then
        If dicUserAndRolePermsSource.ContainsKey(strUser) Then
          dicUserAndRolePermsSource.Remove(strUser)
        End If
        If dicUserAndRolePermsTarget.ContainsKey(strUser) Then
          dicUserAndRolePermsTarget.Remove(strUser)
        End If
        If SourceFound_guest_CONNECT Then
          dicUserAndRolePermsSource.Add(strUser, New List(Of UserAndRolePermissionProperties))
          dicUserAndRolePermsSource(strUser).Add(SourcePermsAndStateNotGuest_CONNECT)
        End If
        If TargetFound_guest_CONNECT Then
          dicUserAndRolePermsTarget.Add(strUser, New List(Of UserAndRolePermissionProperties))
          dicUserAndRolePermsTarget(strUser).Add(TargetPermsAndStateNotGuest_CONNECT)
        End If
      End If
    End If

CompareCollections:

    ' Only keys present on both sides are compared. Principals that exist on just one side are not
    ' reported here.
    For Each UserTargetRole As KeyValuePair(Of String, List(Of UserAndRolePermissionProperties)) In dicUserAndRolePermsTarget
      If dicUserAndRolePermsSource.ContainsKey(UserTargetRole.Key) Then
        ' Counts must match before rows are paired by index. For example, source [CONNECT GRANT,
        ' CREATE TABLE GRANT] against target [CONNECT GRANT] differs without any rows being
        ' compared.
        bEqual = dicUserAndRolePermsSource(UserTargetRole.Key).Count = UserTargetRole.Value.Count
        If bEqual Then
          intIndex = 0
          For Each PermsAndState In UserTargetRole.Value
            SourcePermsAndState = dicUserAndRolePermsSource(UserTargetRole.Key)(intIndex)
            bEqual = PermsAndState.permission_name = SourcePermsAndState.permission_name
            If bEqual Then
              bEqual = PermsAndState.state_desc = SourcePermsAndState.state_desc
            End If
            If Not bEqual Then
              Exit For
            End If
            intIndex += 1
          Next PermsAndState
        End If
        If Not bEqual Then
          ' The display name comes from a row's user_role_name, which keeps the server's casing
          ' even when the keys are lowercased. If the source list is empty, the counts differed,
          ' so the target list has a first row to read.
          If dicUserAndRolePermsSource(UserTargetRole.Key).Count <> 0 Then
            strUser = dicUserAndRolePermsSource(UserTargetRole.Key)(0).user_role_name
          Else
            strUser = UserTargetRole.Value(0).user_role_name
          End If
          UsersAndRolesDifferent.Add("[" + strUser + "]")
          If GetRoles Then
            ' The target's differing list is stored under its key, which rebuilds the target cache
            ' that was cleared above.
            g_dicRoleTargetPermissions.Add(UserTargetRole.Key, UserTargetRole.Value)
          Else
            g_dicUserTargetPermissions.Add(UserTargetRole.Key, UserTargetRole.Value)
          End If
        End If
      End If
    Next

    UsersAndRolesDifferent = SortOutCollection(UsersAndRolesDifferent)

    Return UsersAndRolesDifferent.Count = 0

  End Function

#End Region

#Region " Roles "

  ''' <summary>
  ''' Roles are checked with NoneMissing only. Unlike users, no replication filtering is applied.
  ''' </summary>
  Public Function NoRolesMissing(ByRef MissingRoles As Collection, ByVal InTarget As Boolean) As Boolean
    Return Me.NoneMissing(MissingRoles, DatabaseObjectTypes.db_DatabaseRole, InTarget)
  End Function

#End Region

End Class
