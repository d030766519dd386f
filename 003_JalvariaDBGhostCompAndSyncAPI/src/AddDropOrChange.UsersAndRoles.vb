' Drops and recreates database roles, users and role memberships on the target server from
' definitions read from the source, and writes each statement that ran to a script through
' CaptureSQL. Each public method follows one path. It strips enclosing brackets and normalizes
' quote escaping. It drops the existing principal and picks catalog syntax by major version (8 or
' lower versus 9 or higher). It then executes through g_oTSQL, captures the SQL, and reports
' failure as False with a ByRef message instead of throwing. Private lookups throw on query
' failure and leave it to the caller's Catch, and every public method runs ResetSetOptions in its
' Finally. Names in DDL go through BracketIdentifier, while names inside string literals are
' single-quote doubled.
Imports System.IO
Imports System.Data.SqlClient

Imports Jalvaria.DBGhost.Common


Partial Friend Class AddDropOrChange

    ''' <summary>
    ''' Puts a user into a role on the target after first removing any existing membership through
    ''' DropUserFromRole; a False from that call ends the method with sErr as that call left it.
    ''' </summary>
    Public Function AddUserToRole(ByVal RoleName As String, ByVal UserName As String, _
        ByRef sErr As String) As Boolean


        Dim sSQL As String


        Try

            ' Strips one pair of enclosing brackets so names arrive unquoted, for example
            ' [db_owner] becomes db_owner via Mid from position 2 for length minus 2.
            If Left(RoleName, 1) = "[" And Right(RoleName, 1) = "]" Then
                RoleName = Mid(RoleName, 2, Len(RoleName) - 2)
            End If
            If Left(UserName, 1) = "[" And Right(UserName, 1) = "]" Then
                UserName = Mid(UserName, 2, Len(UserName) - 2)
            End If

            ' Removal comes first, so the add always starts from no membership.
            If Not DropUserFromRole(RoleName, UserName, sErr) Then
                Return False
            End If

            'Replace any single quotes with double single quotes
            RoleName = Replace(Replace(RoleName, "''", "'"), "'", "''")
            ' Collapsing '' before doubling means an already escaped name is not doubled twice:
            ' both a'b and a''b end up as a''b.
            UserName = Replace(Replace(UserName, "''", "'"), "'", "''")

            'Re-wrote this code to be version independent
            sSQL = "IF USER_ID('" & RoleName & "') IS NOT NULL AND USER_ID('" & _
                UserName & "') IS NOT NULL" & vbCrLf & _
                "EXEC sp_addrolemember  '" & RoleName & "', '" & UserName & "'"

            ' The USER_ID guard turns the batch into a no-op when either principal is missing on
            ' the target, and that case still counts as success and is captured.
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                Return False
            End If

            ' Capture follows a successful execute, so the script holds only statements that ran.
            CaptureSQL("Adding User - " & UserName & " to Role - " & RoleName, _
                sSQL, True)


            Return True

        Catch ex As Exception

            sErr = ex.Message
            Return False

        Finally

            ' Runs on every exit, including the early returns and the Catch path.
            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' Returns whether the role is an application role on the given server, checking
    ''' sysusers.isapprole for version 8 or lower and principal type 'A' otherwise; query errors are
    ''' thrown for the caller's Catch to report.
    ''' </summary>
    Private Function RoleIsApplicationType(ByVal RoleName As String, ByVal Server As TSQL.Server) As Boolean

        Dim drData As SqlClient.SqlDataReader = Nothing

        Try

            Dim bOutcome As Boolean
            Dim sErr As String = String.Empty
            Dim SQL As String
            Dim VersionOfServer As Integer

            ' The version comes from whichever server is queried, so source and target can use
            ' different catalogs.
            VersionOfServer = _
                IIf(Server = TSQL.Server.Source, _
                g_oTSQL.SourceServerVersion, g_oTSQL.TargetServerVersion)

            RoleName = Replace(Replace(RoleName, "''", "'"), "'", "''")

            If VersionOfServer <= 8 Then

                SQL = "select 1 from sysusers where isapprole=1 and name='" & RoleName & "'"

            Else

                SQL = "select 1 from sys.database_principals where [type]='A' and name='" & _
                     RoleName & "'"

            End If

            If Not g_oTSQL.ExecuteWithRs(Server, SQL, sErr, drData) Then _
            Throw New Exception(sErr)

            ' Any returned row means True; the row's value is not read.
            bOutcome = drData.HasRows

            Return bOutcome

        Finally
            ' Closing here also covers the thrown-error path, so no reader stays open after a
            ' throw.
            If Not drData Is Nothing Then
                If Not drData.IsClosed Then drData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Lists the members of a role on the given server by joining membership rows to the principal
    ''' table twice, once for the role and once for the member; a role with no members or that does
    ''' not exist gives an empty array.
    ''' </summary>
    Private Function GetRoleMembersForRole(ByVal RoleName As String, ByVal Server As TSQL.Server) As String()

        Dim drData As SqlClient.SqlDataReader = Nothing

        Try

            Dim sErr As String = String.Empty
            Dim sSQL As String
            Dim VersionOfServer As Integer
            Dim oOutcomeList As New List(Of String)

            VersionOfServer = _
                IIf(Server = TSQL.Server.Source, _
                g_oTSQL.SourceServerVersion, g_oTSQL.TargetServerVersion)

            'Replace ' with '' otherwise SQL errors
            RoleName = Replace(Replace(RoleName, "''", "'"), "'", "''")

            If VersionOfServer <= 8 Then

                sSQL = "select su1.name from sysmembers sm " & _
                    "join sysusers su1 on sm.memberuid=su1.uid " & _
                    "join sysusers su2 on sm.groupuid=su2.uid " & _
                    "where su2.name='" & RoleName & "'"

            Else

                sSQL = "select dp2.name from sys.database_role_members rm " & _
                    "join sys.database_principals dp1 " & _
                    "on dp1.principal_id=role_principal_id " & _
                    "join sys.database_principals dp2 " & _
                    "on dp2.principal_id=member_principal_id " & _
                    "where dp1.name='" & RoleName & "'"

            End If

            If Not g_oTSQL.ExecuteWithRs(Server, sSQL, sErr, drData) _
            Then Throw New Exception(sErr)

            ' Each row contributes column 0, the member name, in reader order.
            Do While drData.Read()
                oOutcomeList.Add(CStr(drData(0)))
            Loop

            Return oOutcomeList.ToArray()

        Finally

            If Not drData Is Nothing Then
                If Not drData.IsClosed Then drData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Drops a role from the target after removing its members; when RoleTypeIsUnknown is True the
    ''' IsApplicationRole argument is ignored and looked up again on the target.
    ''' </summary>
    Public Overloads Function DropRole(ByVal RoleName As String, ByRef sErr As String, _
        ByVal IsApplicationRole As Boolean, ByVal RoleTypeIsUnknown As Boolean) As Boolean

        Dim sSQL As String

        Try

            If Left(RoleName, 1) = "[" And Right(RoleName, 1) = "]" Then
                RoleName = Mid(RoleName, 2, Len(RoleName) - 2)
            End If

            'Changed to shorter routine
            'Fixed bug here
            RoleName = Replace(RoleName, "''", "'")
            ' RoleName stays unescaped for BracketIdentifier and for the helpers that do their own
            ' quote doubling; only this copy goes inside string literals.
            Dim sSanitizedRoleName As String = Replace(RoleName, "'", "''")

            'If we could not tell whether this is an
            'application role or not, then work it out.
            If RoleTypeIsUnknown Then

                IsApplicationRole = RoleIsApplicationType(RoleName, TSQL.Server.Target)

            End If

            ' Every branch guards the drop with an existence check, so dropping a missing role
            ' succeeds as a no-op; on version 9 or higher the check also filters by principal
            ' type, so an application role and a role of the same name are not confused.
            If g_oTSQL.TargetServerVersion <= 8 Then

                If IsApplicationRole Then
                    sSQL = "IF USER_ID('" & sSanitizedRoleName & "') IS NOT NULL " &
                        "EXEC sp_dropapprole '" & sSanitizedRoleName & "'"
                Else
                    sSQL = "IF USER_ID('" & sSanitizedRoleName & "') IS NOT NULL " &
                        "EXEC sp_droprole '" & sSanitizedRoleName & "'"
                End If

            Else

                If IsApplicationRole Then

                    sSQL = "IF EXISTS(SELECT 1 FROM sys.database_principals WHERE [type]='A' AND [name]='" & sSanitizedRoleName & "')" &
                        " DROP APPLICATION ROLE " & BracketIdentifier(RoleName)

                Else

                    sSQL = "IF EXISTS(SELECT 1 FROM sys.database_principals WHERE [type]='R' AND [name]='" & sSanitizedRoleName & "')" &
                        " DROP ROLE " & BracketIdentifier(RoleName)

                End If

            End If

            'Remove any users that use the role.
            If Not IsApplicationRole Then
                ' Members are removed before the DROP runs because SQL Server refuses to drop a
                ' role that still has members; the first failing removal stops the method before
                ' anything is dropped.
                For Each member As String In GetRoleMembersForRole(RoleName, TSQL.Server.Target)
                    If Not DropUserFromRole(RoleName, member, sErr) Then _
                    Return False
                Next
            End If

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                Return False
            End If

            CaptureSQL("Dropping Role " & sSanitizedRoleName, sSQL, True)

            Return True

        Catch ex As Exception

            sErr = ex.Message
            Return False

        Finally

            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' Recreates a role on the target from its source definition: drop, create with a password or
    ''' owner, then permissions, an owner schema, extended properties and parent-role memberships,
    ''' in that order.
    ''' </summary>
    Public Function AddRole(ByVal RoleName As String, ByRef sErr As String) As Boolean

        Dim sSQL As String
        Dim oRoleProperties As CompAndSync.DbRoleProperties

        Try

            Dim Password As String = String.Empty

            If RoleName.StartsWith("[") And RoleName.EndsWith("]") Then
                RoleName = RoleName.Substring(1, RoleName.Length - 2)
            End If

            'Replace ' with ''
            RoleName = RoleName.Replace("''", "'")
            Dim sSanitizedRoleName As String = RoleName.Replace("'", "''")

            'Get role definition first
            oRoleProperties = g_oCompareDBs.SourceDatabaseRoleDefinition(RoleName)

            'First of all drop role if it exists.
            If Not DropRole(RoleName, sErr, oRoleProperties.is_application_role, False) _
            Then Return False

            'Now add role
            If oRoleProperties.is_application_role Then

                ' A GUID password is generated when building the delta copy or when copying a
                ' database from the command line; other command-line runs fail, and interactive
                ' runs raise AppRoleRequiresPassword so a handler can supply Password.
                If mvarCreatingTargetCopyForDelta Or _
                    (g_oUserSettings.Task = CompAndSync.ProcessTasks.CopyDatabase And
                    g_oUserSettings.CalledByCommandLine) Then

                    Password = Guid.NewGuid().ToString()

                Else

                    If g_oUserSettings.CalledByCommandLine Then

                        sErr = "Application Role requires a password." & vbCrLf & _
                            "The role can be added by using custom scripts."

                        Return False

                    Else

                        RaiseEvent AppRoleRequiresPassword(Password, sSanitizedRoleName)

                    End If

                End If

                ' Len gives a count that VB treats as True when nonzero, so a Password still empty
                ' after the event leads to the error below.
                If Len(Password) Then

                    ' On version 9 or higher the IIf adds nothing for an empty default_schema,
                    ' while default_schema sales ends the statement with , DEFAULT_SCHEMA =
                    ' [sales]; IIf evaluates both branches, and BracketIdentifier accepts an empty
                    ' string.
                    If g_oTSQL.TargetServerVersion <= 8 Then

                        sSQL = "EXEC sp_addapprole '" & sSanitizedRoleName & "','" & Password.Replace("'", "''") & "'"

                    Else

                        'EXEC sp_addapprole with transparent databases will throw an
                        'ambiguous database error, so replace it with CREATE APPLICATION ROLE
                        sSQL = "CREATE APPLICATION ROLE " & BracketIdentifier(RoleName) & _
                            " WITH PASSWORD = '" & Password.Replace("'", "''") & "'" & _
                            IIf(oRoleProperties.default_schema.Length = 0, _
                            oRoleProperties.default_schema, ", DEFAULT_SCHEMA = " & _
                            BracketIdentifier(oRoleProperties.default_schema))

                    End If

                Else

                    sErr = "Application Role requires a password."
                    Return False

                End If


            Else

                ' The same IIf pattern applies to the owner: owner dbo yields CREATE ROLE [r]
                ' AUTHORIZATION [dbo], and an empty owner yields just CREATE ROLE [r].
                If g_oTSQL.TargetServerVersion <= 8 Then

                    sSQL = "EXEC sp_addrole '" & sSanitizedRoleName & "'"

                Else

                    'Support for CREATE ROLE...AUTHORIZATION in SS2005
                    sSQL = "CREATE ROLE " & BracketIdentifier(RoleName) & _
                        IIf(oRoleProperties.owner.Length = 0, _
                        oRoleProperties.owner, _
                        " AUTHORIZATION " & BracketIdentifier(oRoleProperties.owner))

                End If

            End If

            'Moved the capture so that Active SQL comes before Target SQL
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                Return False
            End If

            CaptureSQL("Creating Role " & sSanitizedRoleName, sSQL, True)

            ' Permissions from the source run one at a time; a failing statement is left out of
            ' the script and does not stop the loop, and the schema, extended-property and
            ' membership steps below behave the same way.
            If g_oUserSettings.CheckForPermissions Then

                For Each sPermission As String In _
                g_oCompareDBs.GetUserOrDBRolePermissions(RoleName, TSQL.Server.Source)

                    sSQL = sPermission
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                        CaptureSQL(String.Empty, sSQL, True)
                    End If

                Next


            End If

            ' UserRoleNeedsSchema is only True for a source at version 8 or lower with objects
            ' owned by this name, so the schema is created only when moving from such a source to
            ' a target at version 9 or higher.
            If (g_oTSQL.TargetServerVersion >= 9) AndAlso
            (UserRoleNeedsSchema(sSanitizedRoleName)) Then
                'Fixed missing AUTHORIZATION keyword here.
                sSQL = "CREATE SCHEMA " & BracketIdentifier(RoleName) &
                    " AUTHORIZATION" &
                    " " & BracketIdentifier(RoleName)

                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                    CaptureSQL(String.Empty, sSQL, True)
                End If
            End If

            If Not g_oUserSettings.ExcludeExtendedProperties Then

                For Each sSQL In oRoleProperties.extended_properties

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                        CaptureSQL(String.Empty, sSQL, True)
                    End If

                Next

            End If

            ' role_membership lists the roles this role belongs to, and the new role is added as a
            ' member of each.
            For Each sParentRole As String In oRoleProperties.role_membership

                sSQL = "EXEC sp_addrolemember N'" & sParentRole.Replace("'", "''") & _
                        "', N'" & sSanitizedRoleName & "'"

                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then
                    CaptureSQL(String.Empty, sSQL, True)
                End If

            Next


            ' Returns True once the CREATE has run, even if some follow-up statements failed.
            Return True

        Catch ex As Exception

            sErr = ex.Message
            Return False

        Finally

            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' Drops a user from the target; on version 8 or lower, objects the user owns are first handed
    ''' to dbo, since a user who owns objects cannot be removed there.
    ''' </summary>
    Public Function DropUser(ByVal UserName As String, ByRef sErr As String) As Boolean

        Try

            Dim sObjName As String
            Dim oSQLFunctions As New SQL_Functions
            Dim SQL As String
            Dim sSQLList As New List(Of String)

            If UserName.StartsWith("[") And UserName.EndsWith("]") Then
                UserName = UserName.Substring(1, UserName.Length - 2)
            End If

            Dim sSanitizedUserName As String
            'Fixed bug here
            If UserName.Contains("'") Then
                sSanitizedUserName = UserName.Replace("'", "''")
            Else
                sSanitizedUserName = UserName
            End If

            ' The ownership step tests ServerTargetMajorVersion from g_oCompareDBs, while the drop
            ' syntax below tests g_oTSQL.TargetServerVersion; GetUserOwnedObjects itself returns
            ' an empty array above version 8.
            If g_oCompareDBs.ServerTargetMajorVersion <= 8 Then
                Dim Objects As String() = GetUserOwnedObjects(UserName)
                For Each sObjName In Objects
                    'If object present then fix up the ownership so the object can be dropped.
                    Dim sQualifiedName As String = (BracketIdentifier(UserName) & "." & BracketIdentifier(sObjName)).Replace("'", "''")
                    ' The owner-qualified name is bracketed and then quote-doubled for the
                    ' literal, so user a'b with object t gives [a''b].[t].
                    sSQLList.Add("IF OBJECT_ID('" & sQualifiedName & "') IS NOT NULL EXEC sp_changeobjectowner '" & sQualifiedName & "' ,'dbo'")
                Next
            End If

            'Moved the capture so that Active SQL comes before Target SQL
            'Fix for enclosed schema not dropping the user
            If g_oTSQL.TargetServerVersion >= 9 Then
                sSQLList.Add("IF EXISTS (SELECT * FROM sys.database_principals WHERE name = N'" & sSanitizedUserName & "')" & Environment.NewLine & _
                    "DROP USER " & BracketIdentifier(UserName))
            Else
                sSQLList.Add("IF EXISTS (SELECT * FROM dbo.sysusers WHERE name = N'" & sSanitizedUserName & "')" & Environment.NewLine & _
                    "EXEC sp_revokedbaccess N'" & sSanitizedUserName & "'")
            End If

            ' The list is wrapped in a transaction only when ownership changes were added: a user
            ' owning 2 objects gives 3 statements, run as BEGIN, the 3 statements, then COMMIT,
            ' each sent as its own batch.
            If sSQLList.Count > 1 Then
                sSQLList.Insert(0, "BEGIN TRANSACTION")
                sSQLList.Add("COMMIT TRANSACTION")
            End If
            For Each SQL In sSQLList
                ' A failure throws so the Catch reports it, and nothing is captured in that case.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) _
                Then Throw New Exception(sErr)
            Next
            ' The wrappers are removed before capture, so the script holds only the ownership
            ' changes and the drop, each followed by GO.
            If sSQLList.Count > 1 Then
                sSQLList.RemoveAt(0)
                sSQLList.RemoveAt(sSQLList.Count - 1)
            End If
            CaptureSQL("Dropping User " & sSanitizedUserName, String.Empty, False)
            For Each SQL In sSQLList
                CaptureSQL(String.Empty, SQL, True)
            Next

            Return True

        Catch ex As Exception

            sErr = ex.Message
            Return False

        Finally

            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' Returns the names of objects the user owns on the target, querying only for version 8 or
    ''' lower and returning an empty array otherwise.
    ''' </summary>
    Private Function GetUserOwnedObjects(ByVal UserName As String) As String()

        Dim drData As SqlClient.SqlDataReader = Nothing

        Try

            'Implemented for SS2008

            Dim sErr As String = String.Empty
            Dim SQL As String
            Dim oObjectList As List(Of String) = New List(Of String)

            'Only required for versions 8 and before
            If g_oTSQL.TargetServerVersion > 8 Then
                Return oObjectList.ToArray
            End If

            UserName = UserName.Replace("''", "'").Replace("'", "''")

            SQL = "select name from sysobjects where user_name(objectproperty(id,'OwnerId'))=" & _
                "'" & UserName & "'"

            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, drData) _
            Then Throw New Exception(sErr)

            Do While drData.Read()
                oObjectList.Add(CStr(drData(0)))
            Loop
            Return oObjectList.ToArray

        Finally

            If Not drData Is Nothing Then
                If Not drData.IsClosed Then drData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' For version 8 or lower, decides whether the user has a target login to map to and returns it
    ''' through LoginName; version 9 or higher returns True at once and leaves LoginName as passed.
    ''' </summary>
    Private Function UserCanBeCreated(ByVal UserName As String, ByRef LoginName As String) As Boolean

        Dim drData As SqlClient.SqlDataReader = Nothing


        Try
            'Bug fix re SS2008
            If g_oTSQL.TargetServerVersion >= 9 Then Return True

            Dim sErr As String = String.Empty
            Dim SQL As String
            Dim LoginExists As Boolean

            'First find the loginname
            SQL = "select sl.name from sysusers su join master..syslogins sl on " & _
                "sl.sid=su.sid where su.name='" & UserName & "'"
            ' UserName goes into the literals as given, so callers pass it already quote-doubled,
            ' as AddUser does; the source login is found by matching the user's sid to
            ' master..syslogins, and no match leaves LoginName empty.
            LoginName = String.Empty
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, SQL, sErr, drData) _
            Then Throw New Exception(sErr)
            If drData.HasRows Then
                drData.Read()
                LoginName = drData(0)
            End If

            ' The reader is closed before drData is reused for the next query.
            drData.Close()

            'Either a login exists or it does not.

            If Not LoginName.Length = 0 Then
                SQL = "select 1 from master..syslogins where name='" & LoginName.Replace("'", "''") & "'"
                If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, drData) _
                Then Throw New Exception(sErr)

                LoginExists = drData.HasRows

                drData.Close()

            End If

            ' Fallback to a target login with the same name as the user; for example, user sales
            ' with no mapped target login but an existing target login sales gives True and
            ' LoginName sales.
            If Not LoginExists Then
                'Lets just check whether a login exists with the same name as 
                'the user.

                SQL = "select 1 from master..syslogins where name='" & UserName & "'"
                If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, drData) _
                Then Throw New Exception(sErr)

                LoginExists = drData.HasRows

                drData.Close()

                If LoginExists Then LoginName = UserName

            End If

            ' Building the delta copy accepts the user even without a login, and AddUser then
            ' creates one.
            If mvarCreatingTargetCopyForDelta Then Return True

            Return LoginExists

        Finally

            If Not drData Is Nothing Then
                If Not drData.IsClosed Then drData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' True when the source is version 8 or lower and some object in sysobjects is owned by the
    ''' given name; the query always returns one row holding 1 or 0, which the implicit conversion
    ''' turns into the Boolean result.
    ''' </summary>
    Private Function UserRoleNeedsSchema(ByVal UserRoleNameForFunctions As String) As Boolean

        Dim draData As SqlClient.SqlDataReader = Nothing


        Try
            If g_oTSQL.SourceServerVersion > 8 Then Return False

            Dim sErr As String = String.Empty
            Dim SQL As String
            SQL = "if exists(select 1 from sysobjects where user_name(uid)='" & _
                  UserRoleNameForFunctions & "')select 1 else select 0"

            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, SQL, sErr, draData) _
            Then Throw New Exception(sErr)
            draData.Read()
            Return draData(0)

        Finally

            If Not draData Is Nothing Then
                If Not draData.IsClosed Then draData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Recreates a user on the target from its source definition: drops any existing user, then
    ''' creates it or grants access, then applies permissions, extended properties and role
    ''' memberships; returns True without changes when the source user lacks database access and the
    ''' target is version 9 or lower.
    ''' </summary>
    Public Function AddUser(ByVal UserName As String, ByRef sError As String) As Boolean

        Try

            Dim sSQL As String

            'First of all drop the user if it exists

            Dim sDropSQL As String
            Dim oUser As CompAndSync.UserProperties
            Dim oSQLList As New List(Of String)
            Dim LoginName As String
            Dim sUserRole As String
            Dim bBeginTransactionAdded As Boolean

            If UserName.StartsWith("[") And UserName.EndsWith("]") Then
                UserName = UserName.Substring(1, UserName.Length - 2)
            End If

            oUser = g_oCompareDBs.SourceDatabaseUserDefinition(UserName)

            'Don't add user if not explicitly executable on the target,
            'and we're not using DROP CLEANLY.
            If g_oTSQL.TargetServerVersion <= 9 And Not oUser.hasdbaccess Then
                Return True
            End If


            'Fixed bug here too
            UserName = UserName.Replace("''", "'")
            Dim sSanitizedUserName As String = UserName.Replace("'", "''")

            If g_oTSQL.TargetServerVersion >= 9 Then
                sDropSQL = "IF EXISTS(SELECT * FROM sys.database_principals WHERE [name]='" & _
                     sSanitizedUserName & "')" & vbCrLf & _
                     "DROP USER " & BracketIdentifier(UserName)
            Else
                sDropSQL = "IF  EXISTS (SELECT * FROM dbo.sysusers WHERE name = N'" & _
                    sSanitizedUserName & "')" & vbCrLf & _
                    "EXEC sp_revokedbaccess '" & sSanitizedUserName & "'"
            End If

            ' Starts from the source login; on version 8 or lower, UserCanBeCreated may replace it
            ' with a target login.
            LoginName = oUser.login

            ' The escaped name is passed because UserCanBeCreated places it in literals unchanged.
            If UserCanBeCreated(sSanitizedUserName, LoginName) Then

                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sDropSQL, sError) _
                Then Return False

                CaptureSQL("Dropping User " & sSanitizedUserName, sDropSQL, True)

                If g_oTSQL.TargetServerVersion >= 9 Then
                    'In this case the login name can never be a generated one from an empty 
                    'database.
                    'In the case of an empty database we never create the user because we 
                    'cannot tell. What if the user was expecting to create the user on a non-empty
                    'database where the login didn't exist?

                    'Not dependent on column CaptureLoginNamesSS2005 since logins are not created.
                    'We are only creating the user
                    If mvarCreatingTargetCopyForDelta Then
                        ' With all three cleared, the statement below falls through to WITHOUT
                        ' LOGIN.
                        oUser.login = String.Empty
                        oUser.certificate = String.Empty
                        oUser.asymmetric_key = String.Empty
                    End If

                    ' The first non-empty value among login, certificate and asymmetric key picks
                    ' the clause; login app with default schema dbo gives CREATE USER [u] FOR
                    ' LOGIN [app] WITH DEFAULT_SCHEMA = [dbo].
                    sSQL = "CREATE USER " & BracketIdentifier(UserName) & " "

                    If oUser.login.Length Then
                        sSQL &= "FOR LOGIN " & BracketIdentifier(oUser.login)

                    ElseIf oUser.certificate.Length Then
                        sSQL &= "FOR CERTIFICATE " & BracketIdentifier(oUser.certificate)

                    ElseIf oUser.asymmetric_key.Length Then
                        sSQL &= "FOR ASYMMETRIC KEY " & BracketIdentifier(oUser.asymmetric_key)

                    Else
                        sSQL &= "WITHOUT LOGIN"

                    End If

                    If oUser.default_schema.Length Then
                        sSQL &= " WITH DEFAULT_SCHEMA = " & BracketIdentifier(oUser.default_schema)
                    End If


                    oSQLList.Add(sSQL)

                    'Handle role/schema creation
                    If (UserRoleNeedsSchema(sSanitizedUserName)) Then
                        sSQL = "CREATE SCHEMA " & BracketIdentifier(UserName) & _
                            " AUTHORIZATION" & _
                            " " & BracketIdentifier(UserName)

                        oSQLList.Add(sSQL)

                    End If

                Else

                    ' For the delta copy on an older target, a missing login is created under the
                    ' user's name with a random GUID password and recorded once in
                    ' LoginsThatNeedToBeDropped.
                    If LoginName.Length = 0 And mvarCreatingTargetCopyForDelta _
                    And oUser.hasdbaccess Then

                        LoginName = sSanitizedUserName
                        sSQL = "EXEC sp_addlogin @loginame = N'" & LoginName & "',@passwd='" & Guid.NewGuid.ToString & "'"

                        oSQLList.Add(sSQL)
                        'Keep a list
                        If Not g_oUserSettings.LoginsThatNeedToBeDropped.Contains(LoginName) Then
                            g_oUserSettings.LoginsThatNeedToBeDropped.Add(LoginName)
                        End If
                    End If

                    'If no database access then no need for this...
                    'Now handled right at the start of this method
                    If oUser.hasdbaccess Then

                        ' LoginName may arrive escaped (set from the escaped user name) or
                        ' unescaped (from the source definition), so collapsing before doubling
                        ' gives exactly one level of escaping either way.
                        sSQL = "EXEC sp_grantdbaccess '" & LoginName.Replace("''", "'").Replace("'", "''") & "','" & sSanitizedUserName & "'"
                        oSQLList.Add(sSQL)

                    Else

                        'No database access

                        'We already tested explicit execute permissions
                        'so we can return True here.
                        Return True

                    End If

                End If

            Else

                sError = "No login exists for this user."
                Return False

            End If

            'Get user permissions. 
            If g_oTSQL.TargetServerVersion >= 9 Then

                ' Version 9 or higher takes every permission, while older targets skip any
                ' statement containing CONNECT.
                oSQLList.AddRange( _
                g_oCompareDBs.GetUserOrDBRolePermissions(sSanitizedUserName, TSQL.Server.Source))

            Else

                For Each sPermission As String In _
                    g_oCompareDBs.GetUserOrDBRolePermissions(sSanitizedUserName, TSQL.Server.Source)

                    'If user permissions are added (with or without access) then skip
                    'the 'CONNECT' permission.
                    If Not sPermission.Contains("CONNECT") Then

                        oSQLList.Add(sPermission)

                    End If

                Next

            End If

            ' A transaction wraps the list only when there is more than one statement, the target
            ' is version 9 or higher and it is not SQL Azure; the flag records this so the
            ' wrappers are removed again before capture.
            If oSQLList.Count > 1 And g_oTSQL.TargetServerVersion >= 9 And g_oTSQL.TargetServerEdition <> TSQL.ServerEdition.SQLAzure Then
                oSQLList.Insert(0, "BEGIN TRANSACTION")
                oSQLList.Add("COMMIT TRANSACTION")
                bBeginTransactionAdded = True
            End If

            For Each sSQL In oSQLList

                ' A failed statement returns False before anything in the list is captured,
                ' although the drop has already run and been captured.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sError) _
                Then Return False

            Next

            'Moved the capture so that Active SQL comes before Target SQL
            If bBeginTransactionAdded Then
                oSQLList.RemoveAt(0)
                oSQLList.RemoveAt(oSQLList.Count - 1)
            End If
            ' One PRINT header comes first, then each remaining statement with its own GO.
            CaptureSQL("Granting database access to  " & UserName, String.Empty, False)
            For Each sSQL In oSQLList

                CaptureSQL(String.Empty, sSQL, True)

            Next

            ' Extended properties and memberships are best effort: a failing statement is skipped
            ' and not captured.
            If Not g_oUserSettings.ExcludeExtendedProperties Then

                For Each sSQL In oUser.extended_properties

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sError) Then

                        CaptureSQL(String.Empty, sSQL, True)

                    End If

                Next

            End If
            'Database roles in SQL Server can be members of other
            'database roles.
            For Each sParentRole As String In oUser.role_membership

                sSQL = "EXEC sp_addrolemember N'" & sParentRole.Replace("'", "''") & _
                        "', N'" & sSanitizedUserName & "'"

                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sError) Then

                    CaptureSQL(String.Empty, sSQL, True)

                End If

            Next


            Return True

        Catch ex As Exception

            sError = ex.Message
            Return False

        Finally

            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' Wraps a name in square brackets and doubles any closing bracket, so a]b becomes [a]]b]; the
    ''' result is for DDL, not for string literals.
    ''' </summary>
    Private Shared Function BracketIdentifier(ByVal Name As String) As String
        Return "[" & Name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' The writer that CaptureSQL writes to; it has to be set before any capture while SQLCreate is
    ''' on.
    ''' </summary>
    Friend Property SQLWriter() As StreamWriter
        Get
            Return mvarSQLWriter
        End Get
        Set(ByVal Value As StreamWriter)
            mvarSQLWriter = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes to the script only when SQLCreate is on; statements still run on the target when it
    ''' is off. A message becomes a PRINT of the current date and time in T-SQL styles 101 and 114,
    ''' followed by the quote-doubled text and GO.
    ''' </summary>
    Public Sub CaptureSQL(Optional ByVal PrintMessage As String = "", Optional ByVal SQL As String = "", Optional ByVal AddGo As Boolean = False)

        If Not g_oUserSettings.SQLCreate Then Exit Sub

        If Not String.IsNullOrEmpty(PrintMessage) Then
            mvarSQLWriter.WriteLine("PRINT convert(varchar(20),getdate(),101) + ' ' + convert(varchar(20),getdate(),114) + ' " & PrintMessage.Replace("'", "''") & "'")
            mvarSQLWriter.WriteLine("GO")
            mvarSQLWriter.WriteLine()
        End If

        If Not String.IsNullOrEmpty(SQL) Then
            mvarSQLWriter.Write(SQL)
        End If

        If AddGo Then
            ' A newline is added only when SQL lacks a trailing one, so GO always starts its own
            ' line, and a blank line then separates batches.
            If SQL.EndsWith(vbCrLf) Or SQL.EndsWith(vbCr) _
            Or SQL.EndsWith(vbLf) Or SQL.EndsWith(Environment.NewLine) Then

            Else
                mvarSQLWriter.WriteLine()
            End If
            mvarSQLWriter.WriteLine("GO")
            mvarSQLWriter.WriteLine()
        End If

    End Sub

End Class
