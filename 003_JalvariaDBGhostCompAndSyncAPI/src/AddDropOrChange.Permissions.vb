' Synchronises object permissions from the source database onto the target, and collects the
' dependency facts needed before a table is altered. The permission work comes in two forms. One
' takes a class-qualified securable name, compares permission records read from source and target,
' and passes the merged set to g_oCompareDBs to build the statements. The other compares
' grantee/action/column rows and writes the REVOKE text itself, with grants and denies built
' through GetDenyOrGrantSQL. Both run their SQL on the target through g_oTSQL, log it with
' CaptureSQL and call ResetSetOptions in a Finally; the remaining functions read check constraint
' names and schema-bound views from the target, and view encryption from the source.
Option Explicit On 

Imports Jalvaria.DBGhost.Common
Imports CompVS = Jalvaria.DBGhost.Common.Enumerations.DBTypeComparison

Partial Friend Class AddDropOrChange

#Region " Declarations"
    Private a As Integer


#End Region

#Region " Permissions"

    ''' <summary>
    ''' Parses the securable, compares source and target permission records and applies the
    ''' difference to the target. Returns True only if every statement ran, with the distinct
    ''' execution errors joined into sErr. Any exception, including an unrecognised class, is caught
    ''' and returned as False with its message.
    ''' </summary>
    Private Function UpdatePermissions2005(ByVal PermissionClassObjectName As String, ByRef sErr As String) As Boolean
        'First we need to find out which specific permission class we are going to deal with. According to the actual
        'function calls, and as supported only by SQL2005, boiled down to a manageable set instead of the possible
        'silly long list of possible liuses.
        Dim sExecErr As String = String.Empty
        Dim sName As String = String.Empty
        ' Keys are the permission key plus a state letter, with a further "2" suffix for
        ' second-round entries, so one permission can be queued once per intended statement. Add
        ' throws on a repeated key, which the Catch turns into False.
        Dim dicAllPermissionsToApply As New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
        ' Collects source records for permissions whose state differs from the target; later
        ' reused as scratch space for the DATABASE rewrite.
        Dim dicAllPermissionsToSecondRound As New Generic.Dictionary(Of String, CompareDatabases.PermissionRecord)
        ' Holds each distinct execution error once, one per line.
        Dim sbErrorList As New System.Text.StringBuilder
        Try
            ' Stays NotApplicable for every class, so the permission lookups are driven by class,
            ' name and owner only.
            Dim eObjectType As CompareDatabases.DatabaseObjectTypes = CompareDatabases.DatabaseObjectTypes.NotApplicable
            Dim sOwner As String = String.Empty
            Dim sObjectName As String = String.Empty

            ' Input is "CLASS::" followed by a bracketed name. The +3 skips the two colons and the
            ' opening bracket, and the next line drops the closing bracket, so "SCHEMA::[Sales]"
            ' gives class "SCHEMA" and name "Sales". Without "::", IndexOf returns -1 and
            ' Substring throws.
            Dim sPermissionClass As String = PermissionClassObjectName.Substring(0, PermissionClassObjectName.IndexOf("::"))
            sObjectName = PermissionClassObjectName.Substring(PermissionClassObjectName.IndexOf("::") + 3)
            sObjectName = sObjectName.Substring(0, sObjectName.Length - 1)
            Dim oPermClass As CompareDatabases.PermissionClass

            ' Class text is matched against enum member names, so it must be spelled exactly as
            ' the enum spells it; USER, ROLE and APPLICATION ROLE all map to the database
            ' principal class.
            Select Case sPermissionClass
                Case CompareDatabases.PermissionClass.DATABASE.ToString
                    oPermClass = CompareDatabases.PermissionClass.DATABASE
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.ASSEMBLY.ToString
                    oPermClass = CompareDatabases.PermissionClass.ASSEMBLY
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.ASYMMETRIC_KEY.ToString
                    oPermClass = CompareDatabases.PermissionClass.ASYMMETRIC_KEY
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.CERTIFICATE.ToString
                    oPermClass = CompareDatabases.PermissionClass.CERTIFICATE
                    sName = sObjectName
                Case "USER", "ROLE", "APPLICATION ROLE"
                    oPermClass = CompareDatabases.PermissionClass.DATABASE_PRINCIPAL
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.FULLTEXT_CATALOG.ToString
                    oPermClass = CompareDatabases.PermissionClass.FULLTEXT_CATALOG
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.MESSAGE_TYPE.ToString
                    oPermClass = CompareDatabases.PermissionClass.MESSAGE_TYPE
                    sName = sObjectName
                Case "OBJECT"
                    'All object (column) level permissions need the richest possible object name
                    oPermClass = CompareDatabases.PermissionClass.OBJECT_OR_COLUMN
                    ' For an input such as "OBJECT::[dbo].[T1]" the parsed name is "dbo].[T1", and
                    ' re-adding the outer brackets restores "[dbo].[T1]" so
                    ' SeperateOwnerNameFromString can split owner and name; TYPE and
                    ' XML_SCHEMA_COLLECTION do the same.
                    sObjectName = "[" & sObjectName & "]"
                    SeperateOwnerNameFromString(sObjectName, sOwner, sName)
                Case CompareDatabases.PermissionClass.REMOTE_SERVICE_BINDING.ToString
                    oPermClass = CompareDatabases.PermissionClass.REMOTE_SERVICE_BINDING
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.ROUTE.ToString
                    oPermClass = CompareDatabases.PermissionClass.ROUTE
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.SCHEMA.ToString
                    oPermClass = CompareDatabases.PermissionClass.SCHEMA
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.SERVICE.ToString
                    oPermClass = CompareDatabases.PermissionClass.SERVICE
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.SERVICE_CONTRACT.ToString
                    oPermClass = CompareDatabases.PermissionClass.SERVICE_CONTRACT
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.SYMMETRIC_KEY.ToString
                    oPermClass = CompareDatabases.PermissionClass.SYMMETRIC_KEY
                    sName = sObjectName
                Case CompareDatabases.PermissionClass.TYPE.ToString
                    oPermClass = CompareDatabases.PermissionClass.TYPE
                    sObjectName = "[" & sObjectName & "]"
                    SeperateOwnerNameFromString(sObjectName, sOwner, sName)
                Case CompareDatabases.PermissionClass.XML_SCHEMA_COLLECTION.ToString
                    oPermClass = CompareDatabases.PermissionClass.XML_SCHEMA_COLLECTION
                    sObjectName = "[" & sObjectName & "]"
                    SeperateOwnerNameFromString(sObjectName, sOwner, sName)
                ' Any class not listed here aborts the whole update through the Catch below.
                Case Else
                    Throw New Exception("Unhandled Permisson Class {" & sPermissionClass & "} from " & PermissionClassObjectName)

            End Select

            ' Both dictionaries use the same key scheme, so a key present in both refers to the
            ' same permission on each server.
            Dim dicSourcePerms As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = g_oCompareDBs.GetPermissionsDictionaryForObject(oPermClass, eObjectType, sName, sOwner, TSQL.Server.Source)
            Dim dicTargetPerms As Generic.Dictionary(Of String, CompareDatabases.PermissionRecord) = g_oCompareDBs.GetPermissionsDictionaryForObject(oPermClass, eObjectType, sName, sOwner, TSQL.Server.Target)

            Dim bNoMatch As Boolean = False

            ' Decides for each target permission whether it must be revoked first; bNoMatch
            ' carries that decision from the comparison to the revoke block and is reset after
            ' use.
            For Each pair As KeyValuePair(Of String, CompareDatabases.PermissionRecord) In dicTargetPerms
                If dicSourcePerms.ContainsKey(pair.Key) Then
                    'I had to add this check here because if the permissions state deviates, but the Target state
                    'is W, we have to apply the states in two separate statements ending with a -grant- statement
                    'which cannot be done in the same batch.
                    If pair.Value.state <> dicSourcePerms.Item(pair.Key).state Then
                        ' Only a target state of W forces a revoke before the source state is
                        ' reapplied; other differing states are replaced by the second-round
                        ' statement alone.
                        If pair.Value.state = "W" Then
                            bNoMatch = True
                        End If
                        'The source permissions are applied in a second round, after the revokes,
                        'with an extra [G]rant record if the target state was W.
                        dicAllPermissionsToSecondRound.Add(pair.Key & pair.Value.state, dicSourcePerms.Item(pair.Key))
                        ' For a W target the source record is queued twice, once under the
                        ' target-state suffix and once under "G".
                        If bNoMatch = True Then dicAllPermissionsToSecondRound.Add(pair.Key & "G", dicSourcePerms.Item(pair.Key))
                    End If
                Else    'we have this additional permission on the target to be revoked
                    ' Permission held only on the target: it is revoked and never re-granted.
                    bNoMatch = True
                End If

                ' Example: target key K in state W with source K in state G yields revoke K+"W"
                ' (old_state W) and revoke K+"G" (old_state G), while the second round holds
                ' source records K+"W" and K+"G".
                If bNoMatch = True Then
                    'The target permission is revoked; if it was held with state W,
                    'a second revoke record with old state G is added as well
                    Dim prRevoke As CompareDatabases.PermissionRecord = pair.Value
                    ' old_state tells the statement builder which state is being removed, and "R"
                    ' marks the record as a revoke.
                    prRevoke.old_state = prRevoke.state
                    prRevoke.state = "R"
                    dicAllPermissionsToApply.Add(pair.Key & pair.Value.state, prRevoke)
                    If prRevoke.old_state = "W" Then
                        prRevoke.old_state = "G"
                        dicAllPermissionsToApply.Add(pair.Key & "G", prRevoke)
                    End If
                    bNoMatch = False
                End If
            Next

            ' Second-round records get a "2" appended so their keys cannot clash with revoke keys
            ' built from the same permission and state.
            For Each pair As KeyValuePair(Of String, CompareDatabases.PermissionRecord) In dicAllPermissionsToSecondRound
                dicAllPermissionsToApply.Add(pair.Key & "2", pair.Value)

            Next

            ' Source permissions whose key plus state is not already queued are added as they are;
            ' permissions identical on both sides also land here, so they are restated rather than
            ' skipped.
            For Each pair As KeyValuePair(Of String, CompareDatabases.PermissionRecord) In dicSourcePerms
                If Not dicAllPermissionsToApply.ContainsKey(pair.Key & pair.Value.state) Then
                    dicAllPermissionsToApply.Add(pair.Key & pair.Value.state, pair.Value)
                End If
            Next

            ' For database-level permissions the object name is blanked on every record. The
            ' dictionary is rebuilt with the same keys, using the emptied second-round dictionary
            ' as a holding copy.
            If oPermClass = CompareDatabases.PermissionClass.DATABASE Then
                dicAllPermissionsToSecondRound.Clear()
                For Each pair As KeyValuePair(Of String, CompareDatabases.PermissionRecord) In dicAllPermissionsToApply
                    Dim pr As CompareDatabases.PermissionRecord = pair.Value
                    pr.objectName = String.Empty
                    dicAllPermissionsToSecondRound.Add(pair.Key, pr)
                Next
                dicAllPermissionsToApply.Clear()
                For Each pair As KeyValuePair(Of String, CompareDatabases.PermissionRecord) In dicAllPermissionsToSecondRound
                    dicAllPermissionsToApply.Add(pair.Key, pair.Value)
                Next
            End If

            Dim sColumns As List(Of String)
            ' Turns the queued records into T-SQL, one statement per list entry.
            sColumns = g_oCompareDBs.GetPermissionsList(dicAllPermissionsToApply)

            Dim sSingleCommand As String
            Dim sbUniqueCommand As New System.Text.StringBuilder

            For Each sSingleCommand In sColumns
                sbUniqueCommand.AppendLine(sSingleCommand)
            Next

            Dim bOk As Boolean = True

            ' Drops the line break left by the last AppendLine. With an empty list, LastIndexOf
            ' returns -1, Substring throws, and the Catch returns False.
            sSingleCommand = sbUniqueCommand.ToString.Substring(0, sbUniqueCommand.ToString.LastIndexOf(vbCrLf))

            'try a multistatement execution first
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSingleCommand, sExecErr) Then
                ' A successful batch is logged as one block under a single heading.
                CaptureSQL("Changing permissions on " & sObjectName, sSingleCommand, True)
            Else

                ' The heading is logged once, just before the first statement that succeeds, so
                ' nothing is logged if every statement fails.
                Dim bNeedsHead As Boolean = True

                For Each sSingleCommand In sColumns
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSingleCommand, sExecErr) Then
                        If bNeedsHead Then
                            CaptureSQL("Changing permissions on " & sObjectName, String.Empty, False)
                            bNeedsHead = False
                        End If

                        CaptureSQL(String.Empty, sSingleCommand, True)
                    Else
                        bOk = False
                        ' The same error text is recorded only once, even when several statements
                        ' fail with it.
                        If Not sbErrorList.ToString.Contains(sExecErr) Then sbErrorList.AppendLine(sExecErr)
                    End If
                Next
            End If

            sErr = sbErrorList.ToString

            Return bOk

        Catch ex As Exception
            ' Parsing errors, unknown classes and duplicate dictionary keys all end here.
            sErr = ex.Message
            Return False
        Finally

            'In any case, we need to reset the SET options
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Ροή αυτής της συνάρτησης θέτουμε τα SQL Statements που
    ''' χρειαζόμαστε για να αλλάξουμε των τρόπο που εφαρμόζονται
    ''' τα permissions.
    ''' </summary>
    Private Function UpdatePermissions2000(ByVal ObjectType As CompareDatabases.ObjectWithPermissions, ByVal ObjectOwnerName As String, ByRef sErr As String) As Boolean
        ' Builds revoke, grant and deny text for one object from the target and source permission
        ' rows, then runs it on the target. Returns True when nothing needed changing or the
        ' script ran, and False with sErr set otherwise.
        Dim sPermissionKey As String = String.Empty
        Dim sObjectName As String = String.Empty
        Dim sOwner As String = String.Empty
        ' Keys are "[grantee].[action].[column]", lowercased when comparison is case-insensitive,
        ' so "[Bob].[SELECT].[(all)]" and "[bob].[select].[(all)]" then match. A duplicate row
        ' makes Add throw, which returns False.
        Dim dicTargetPermissions As New Generic.Dictionary(Of String, CompAndSync.ObjectPremissionProperties)
        Dim dicSourcePermissions As New Generic.Dictionary(Of String, CompAndSync.ObjectPremissionProperties)
        Dim sPermissionTSQL As New System.Text.StringBuilder
        Dim sbGrants As New System.Text.StringBuilder
        ' Collects the REVOKE GRANT OPTION statements; each is inserted at the start, so they end
        ' up in reverse order of discovery.
        Dim sbUniqueGrants As New System.Text.StringBuilder
        Dim sbReVoke As New System.Text.StringBuilder
        Dim sbDeny As New System.Text.StringBuilder
        Dim sColumns As List(Of String)

        Try
            ' ObjectOwnerName is split into the owner and object name used in every lookup and
            ' statement.
            SeperateOwnerNameFromString(ObjectOwnerName, sOwner, sObjectName)

            For Each item As CompAndSync.ObjectPremissionProperties In _
            g_oCompareDBs.GetPermissions(ObjectType, TSQL.Server.Target, sOwner, sObjectName)

                If g_oCompareDBs.ComparisonIsCaseSensitive Then
                    sPermissionKey = "[" & item.grantee & "].[" & item.action & "].[" & item.column & "]"
                Else
                    sPermissionKey = ("[" & item.grantee & "].[" & item.action & "].[" & item.column & "]").ToString.ToLowerInvariant
                End If

                dicTargetPermissions.Add(sPermissionKey, item)
            Next
            For Each item As CompAndSync.ObjectPremissionProperties In _
            g_oCompareDBs.GetPermissions(ObjectType, TSQL.Server.Source, sOwner, sObjectName)

                If g_oCompareDBs.ComparisonIsCaseSensitive Then
                    sPermissionKey = "[" & item.grantee & "].[" & item.action & "].[" & item.column & "]"
                Else
                    sPermissionKey = ("[" & item.grantee & "].[" & item.action & "].[" & item.column & "]").ToString.ToLowerInvariant
                End If

                dicSourcePermissions.Add(sPermissionKey, item)
            Next

            ' Only tables and views supply a target column list, which is used to expand "(all)"
            ' permissions; other object types get an empty list.
            If (ObjectType = CompareDatabases.ObjectWithPermissions.Tables) Or _
                (ObjectType = CompareDatabases.ObjectWithPermissions.Views) Then
                sColumns = GetColumns(TSQL.Server.Target, sOwner, sObjectName, sErr)

            Else
                sColumns = New List(Of String)
            End If

            'If a permission exists in target but not in source, or differs in type, we revoke it from target
            For Each item As KeyValuePair(Of String, CompAndSync.ObjectPremissionProperties) In dicTargetPermissions
                sPermissionKey = item.Key
                Dim oObjectPremissionProperties As CompAndSync.ObjectPremissionProperties = item.Value
                ' Reset for each permission; it holds only the column-list suffix for this
                ' statement.
                sPermissionTSQL.Length = 0
                ' Create list with columns if required
                If (oObjectPremissionProperties.action.ToUpperInvariant.Trim = "UPDATE" _
                Or oObjectPremissionProperties.action.ToUpperInvariant.Trim = "SELECT") _
                And Not ObjectType = CompareDatabases.ObjectWithPermissions.UserDefinedFunctions Then
                    ' "(all+new)", "(new)" and an empty column mean an object-wide statement with
                    ' no column list. "(all)" or "." expand to every target column, such as
                    ' "([Id],[Name])", and any other value names that single column.
                    Select Case oObjectPremissionProperties.column.Trim.ToLowerInvariant
                        Case "(all+new)", "(new)", String.Empty
                            'Do nothing
                        Case "(all)", "."
                            sPermissionTSQL.Append("(")
                            For Each sColumn As String In sColumns
                                sPermissionTSQL.Append("[" & sColumn & "],")
                            Next
                            With sPermissionTSQL
                                ' Removes the comma after the last column.
                                .Length -= 1
                            End With
                            sPermissionTSQL.Append(")")
                        Case Else
                            sPermissionTSQL.Append("([" & _
                            item.Value.column.Trim & "])")
                    End Select
                End If

                Dim sStatementGrantWGO, sStatementGrant As String
                sStatementGrantWGO = String.Empty
                sStatementGrant = String.Empty
                'Create statement that revokes the 'with grant option'
                If oObjectPremissionProperties.protect_type.Trim.ToUpperInvariant = "GRANT_WGO" Then
                    ' A grant held WITH GRANT OPTION needs the option revoked as well, and CASCADE
                    ' also removes what the grantee passed on. The USER_ID test makes each
                    ' statement do nothing when the grantee is not a user in the target database,
                    ' and single quotes are doubled inside the literal.
                    sStatementGrantWGO = "IF USER_ID('" & Replace(oObjectPremissionProperties.grantee, "'", "''") & "') IS NOT NULL REVOKE GRANT OPTION FOR " & oObjectPremissionProperties.action.ToUpperInvariant.Trim() & _
                  " ON [" & sOwner & "].[" & sObjectName & "]" & sPermissionTSQL.ToString & " TO [" & oObjectPremissionProperties.grantee & "] CASCADE" & Environment.NewLine
                End If

                ' Create revoke statement
                sStatementGrant = "IF USER_ID('" & Replace(oObjectPremissionProperties.grantee, "'", "''") & "') IS NOT NULL REVOKE " & oObjectPremissionProperties.action.ToUpperInvariant.Trim() & _
                 " ON [" & sOwner & "].[" & sObjectName & "]" & sPermissionTSQL.ToString & " TO [" & oObjectPremissionProperties.grantee & "]"
                'If permission does not exist in source, then revoke it from target.
                If Not dicSourcePermissions.ContainsKey(sPermissionKey) Then
                    ' Permission held only on the target: its grant option, if any, and the
                    ' permission itself are revoked, and nothing is reapplied.
                    sbUniqueGrants.Insert(0, sStatementGrantWGO)
                    sbReVoke.AppendLine(sStatementGrant)
                Else
                    'permission exists in source but has different type
                    If oObjectPremissionProperties.protect_type <> dicSourcePermissions.Item(sPermissionKey).protect_type Then
                        ' Same permission with a different protect type: it is revoked, then
                        ' reapplied as DENY or GRANT following the source type, using the target
                        ' row's action and column.
                        sbUniqueGrants.Insert(0, sStatementGrantWGO)
                        sbReVoke.AppendLine(sStatementGrant)
                        If dicSourcePermissions.Item(sPermissionKey).protect_type.ToUpperInvariant.Trim = "DENY" Then
                            'We need to deny these permissions
                            sbDeny.AppendLine(GetDenyOrGrantSQL(oObjectPremissionProperties.grantee, dicSourcePermissions.Item(sPermissionKey).protect_type, oObjectPremissionProperties.action, oObjectPremissionProperties.column, sColumns, sOwner, sObjectName, ObjectType))
                        Else
                            'We need to grant these permissions
                            sbGrants.AppendLine(GetDenyOrGrantSQL(oObjectPremissionProperties.grantee, dicSourcePermissions.Item(sPermissionKey).protect_type, oObjectPremissionProperties.action, oObjectPremissionProperties.column, sColumns, sOwner, sObjectName, ObjectType))
                        End If
                    End If
                End If
            Next

            'If a permission exists in source but not in target, then generate statements to add it to target.
            For Each item As KeyValuePair(Of String, CompAndSync.ObjectPremissionProperties) In dicSourcePermissions
                sPermissionKey = item.Key
                Dim oObjectPremissionProperties As CompAndSync.ObjectPremissionProperties = item.Value

                ' Permissions held only on the source need no revoke; DENY rows go to the deny
                ' list and every other type is granted.
                If Not dicTargetPermissions.ContainsKey(sPermissionKey) Then
                    If dicSourcePermissions.Item(sPermissionKey).protect_type.ToUpperInvariant = "DENY" Then
                        'We need to deny these permissions
                        sbDeny.AppendLine(GetDenyOrGrantSQL(oObjectPremissionProperties.grantee, dicSourcePermissions.Item(sPermissionKey).protect_type, oObjectPremissionProperties.action, oObjectPremissionProperties.column, sColumns, sOwner, sObjectName, ObjectType))
                    Else
                        'We need to grant these permissions
                        sbGrants.AppendLine(GetDenyOrGrantSQL(oObjectPremissionProperties.grantee, dicSourcePermissions.Item(sPermissionKey).protect_type, oObjectPremissionProperties.action, oObjectPremissionProperties.column, sColumns, sOwner, sObjectName, ObjectType))
                    End If
                End If
            Next
            'clear and prepare the major SQL statements
            sPermissionTSQL.Length = 0

            'first revokes
            sPermissionTSQL.Append(sbUniqueGrants.ToString)
            ' Grant-option revokes come first and plain revokes next, so the later GRANT and DENY
            ' statements start from a cleared state.
            sPermissionTSQL.Append(sbReVoke.ToString)
            sPermissionTSQL.Append(sbGrants.ToString)
            sPermissionTSQL.Append(sbDeny.ToString)

            ' An empty script means source and target already agree, so bOk starts True and
            ' nothing runs.
            Dim bOk As Boolean = (sPermissionTSQL.ToString.Trim.Length = 0)

            If Not bOk Then
                Dim sSingleCommand As String

                ' Every statement ends with a line break, so a single statement splits into two
                ' parts and two or more statements give more than two. Only multi-statement
                ' scripts are wrapped in BEGIN/COMMIT TRANSACTION.
                If Split(sPermissionTSQL.ToString, Environment.NewLine).Length > 2 Then
                    sSingleCommand = "BEGIN TRANSACTION " & sPermissionTSQL.ToString & " COMMIT TRANSACTION"
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSingleCommand, sErr) Then Return False

                Else
                    sSingleCommand = sPermissionTSQL.ToString

                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSingleCommand, sErr) Then Return False

                End If

                ' Logged only after execution succeeded; a failure returns early with sErr from
                ' ExecuteNoRs.
                CaptureSQL("Changing permissions on " & ObjectOwnerName, sPermissionTSQL.ToString, True)

            End If
            'exiting
            Return True

        Catch ex As Exception
            sErr = ex.Message
            Return False

        Finally
            'In any case, we need to reset the SET options
            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' The grant and deny paths both delegate to the same statement builder, passing the source
    ''' protect type along with the target row's grantee, action and column.
    ''' </summary>
    Private Function GetDenyOrGrantSQL(ByVal sGrantee As String, ByVal sProtectType As String, ByVal sAction As String, ByVal sColumn As String, ByRef Columns As List(Of String), ByVal sOwner As String, ByVal sObjectName As String, ByVal ObjectType As CompareDatabases.ObjectWithPermissions) As String
        'At this point we will have to adapt to the 2000 call, or develop new 2005 functions. We choose to adapt.
        Return g_oCompareDBs.GetPermissionStatement2000(sGrantee, sProtectType, sAction, sColumn, Columns, sOwner, sObjectName, ObjectType)
    End Function

#End Region

#Region " Check Constraints"

    ''' <summary>
    ''' Returns the names of the CHECK constraints on the given table in the target database. There
    ''' is no Catch, so an execution failure reaches the caller as an exception.
    ''' </summary>
    Private Function GetTableCheckConstraints(ByVal Schema As String, ByVal TableName As String) As String()
        'Check constraints are many but return a single field

        Dim sExecErr As String
        Dim rs As SqlClient.SqlDataReader
        Dim alCheckConstraints As New List(Of String)

        sExecErr = String.Empty
        rs = Nothing

        ' Quotes in the schema and table names are doubled so they stay inside the string
        ' literals.
        Dim sSQL As String = "select CONSTRAINT_NAME from INFORMATION_SCHEMA.TABLE_CONSTRAINTS where CONSTRAINT_TYPE='CHECK' and TABLE_SCHEMA='" & Replace(Schema, "'", "''") & "' and TABLE_NAME='" & Replace(TableName, "'", "''") & "'"

        Try
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sExecErr, rs) Then
                While rs.Read
                    alCheckConstraints.Add(CStr(rs(0)))
                End While
            Else
                Throw New Exception(sExecErr)
            End If
            Return alCheckConstraints.ToArray

        Finally
            ' The reader is closed whether the read finished or threw.
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()

        End Try

    End Function

#End Region

#Region " Schema Bound Views"

    ''' <summary>
    ''' Returns a List of arrays of string containing the owner and name of each related
    ''' schema-bound on this object.
    ''' </summary>
    Private Function GetRelatedSchemaBoundViews(ByVal Schema As String, ByVal TableName As String) As List(Of String())

        ' Lists the schema-bound views that depend on the table in the target, and throws unless
        ' every one of them exists unencrypted in the source and the related settings are on.
        Dim sExecErr, sError, LogicalObjectName, sSQL As String
        Dim rs As SqlClient.SqlDataReader
        Dim SchemaBoundViews As New List(Of String())

        ' A single two-element array is reused for every row; the Clone below stores a separate
        ' copy per view, otherwise every entry would be the same array holding the last row.
        Dim oView(1) As String
        rs = Nothing

        ' On major version 9 and above, a recursive CTE also follows views built on other views,
        ' down to depth 3, deepest first. Older servers only return views that reference the table
        ' directly.
        If mvarServerTargetMajorVersion >= 9 Then
            sSQL = " WITH DependentViews AS ( " & _
            "SELECT VIEW_SCHEMA, VIEW_NAME, 0 AS depth " & _
            "FROM INFORMATION_SCHEMA.VIEW_TABLE_USAGE " & _
            "WHERE TABLE_SCHEMA='" & Replace(Schema, "'", "''") & "' and TABLE_NAME='" & Replace(TableName, "'", "''") & "' " & _
            "UNION ALL " & _
            "SELECT child.VIEW_SCHEMA, child.VIEW_NAME, depth + 1 " & _
            "FROM INFORMATION_SCHEMA.VIEW_TABLE_USAGE child " & _
            "INNER JOIN DependentViews parent " & _
            " ON parent.VIEW_SCHEMA = child.TABLE_SCHEMA " & _
            " AND parent.VIEW_NAME = child.TABLE_NAME" & _
            ")" & _
            "SELECT VIEW_SCHEMA, VIEW_NAME FROM DependentViews WHERE objectproperty(object_id('[' + VIEW_SCHEMA + '].[' + VIEW_NAME + ']'),'IsSchemaBound')=1 AND depth < 4 ORDER BY depth DESC"
        Else
            sSQL = "select VIEW_SCHEMA,VIEW_NAME from INFORMATION_SCHEMA.VIEW_TABLE_USAGE where TABLE_SCHEMA='" & Replace(Schema, "'", "''") & "' and TABLE_NAME='" & Replace(TableName, "'", "''") & "' and objectproperty(object_id('[' + VIEW_SCHEMA + '].[' + VIEW_NAME + ']'),'IsSchemaBound')=1"
        End If

        Try

            sExecErr = String.Empty

            'Try to get the array of related schema bound views
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sExecErr, rs) Then
                While rs.Read
                    oView(0) = CStr(rs(0))
                    oView(1) = CStr(rs(1))
                    SchemaBoundViews.Add(CType(oView.Clone, String()))
                End While
                ' Closed before the per-view checks query the source.
                rs.Close()
            Else
                Throw New Exception(sExecErr)
            End If

            'Determine which of these views must be recreated also and recreate them if necessary
            For Each oView In SchemaBoundViews
                LogicalObjectName = "[" & oView(0) & "].[" & oView(1) & "]"
                Dim bIgnorableError As Boolean = True
                ' A view counts as rebuildable only when both the view check and the
                ' missing-objects check are enabled and the view exists unencrypted in the source.
                ' The first view that fails this throws, naming the view.
                If g_oUserSettings.CheckViews And g_oUserSettings.CheckSchemaForMissingObjects Then
                    If ObjectExistsInSourceAndIsNotEncrypted(oView(0), oView(1)) Then
                        bIgnorableError = False
                    End If
                End If

                If bIgnorableError Then
                    sError = "Change cannot be made due to a dependency on the view " & LogicalObjectName & "."
                    Throw New Exception(sError)
                End If
            Next
            Return SchemaBoundViews

        Finally
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()

        End Try

    End Function

    Private Function ObjectExistsInSourceAndIsNotEncrypted(ByVal Schema As String, ByVal ObjectName As String) As Boolean

        Dim rs As SqlClient.SqlDataReader = Nothing
        Try
            ' isnull turns the NULL property of a missing object into 1, so an absent view and an
            ' encrypted view both return False; only IsEncrypted = 0 returns True.
            Dim sSQL As String = "select isnull(objectproperty(object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(ObjectName, "'", "''") & "]'),'IsEncrypted'),1)"
            Dim sError As String = String.Empty

            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sError, rs) Then Throw New Exception(sError)
            ' The query always yields exactly one row, so the result of Read is not checked.
            rs.Read()
            Return (rs.Item(0) = 0)
        Finally
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
        End Try

    End Function
#End Region

End Class
