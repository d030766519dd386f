' Compares a source and a target database to suggest likely column renames, finds CLR assemblies
' present on one server but not the other, and turns stored permission data into GRANT, DENY and
' REVOKE statements. Permission text flows from GetPermissionsAsString to GetPermissionsAsList,
' which picks a route by server version: newer servers go through
' GetPermissionsDictionaryForObject, GetMatchingPermissions and GetPermissionsList, while older
' ones go through GetPermissionsList2000 and one GetPermissionStatement2000 call per permission
' row. All members read shared class and global state (case-sensitivity flags, server versions,
' user settings and the per-type permission dictionaries) without changing it.
Imports System.Text.RegularExpressions
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.Enumerations

Partial Friend Class CompareDatabases

  ''' <summary>
  ''' Returns a flat map from "[schema].[table].[column]" of a target-only column to the source-only
  ''' columns of the same table that could be its new name. The result is empty when the option is
  ''' off or when either side has no unmatched columns.
  ''' </summary>
  Friend Function GetPotentialColumnRenames() As Dictionary(Of String, List(Of String))
    Dim RetVal As New Dictionary(Of String, List(Of String))
    Dim MissingColumns As New Collection
    Dim NewColumns As New Collection
    Dim sSchema As String = String.Empty
    Dim sObjectNameSOURCE As String = String.Empty
    Dim sColumnName As String = String.Empty

    Dim sTableFullName As String = String.Empty
    ' Two levels: "[schema].[table]" maps to a dictionary from each missing column name to its
    ' list of candidate new column names.
    Dim PotentialColumnRenames_Dict As Dictionary(Of String, Dictionary(Of String, List(Of String)))
    Dim OneTableColumnRenames As New Dictionary(Of String, List(Of String))
    Dim OneTableColumnRenames_FINAL As New Dictionary(Of String, Dictionary(Of String, List(Of String)))

    ' The outer table keys follow the comparison's case rule, so "[dbo].[Orders]" and
    ' "[DBO].[orders]" are one table only when the comparison ignores case.
    If ComparisonIsCaseSensitive Then
      PotentialColumnRenames_Dict = New Dictionary(Of String, Dictionary(Of String, List(Of String)))(StringComparer.InvariantCulture)
    Else
      PotentialColumnRenames_Dict = New Dictionary(Of String, Dictionary(Of String, List(Of String)))(StringComparer.InvariantCultureIgnoreCase)
    End If

    ' When rename detection is switched off, nothing below runs and the empty RetVal is returned.
    If g_oUserSettings.DetectPotentialColumnRenames.Execute Then
      ' NoColumnsMissing returns True when its list is empty; a rename needs at least one missing
      ' and one new column, so both calls must return False to continue.
      If Not NoColumnsMissing(MissingColumns, False, "") Then
        If Not NoColumnsMissing(NewColumns, True, "") Then

          'Loop through Missing and fill dictionary with any potential columns
          For Each sColumnFullName As String In MissingColumns

            ' Splits off the schema first; the second call splits the remainder into table and
            ' column, reusing sObjectNameSOURCE as both input and output.
            SeperateOwnerNameFromString(sColumnFullName, sSchema, sObjectNameSOURCE)
            SeperateOwnerNameFromString(sObjectNameSOURCE, sObjectNameSOURCE, sColumnName)

            sTableFullName = "[" & sSchema & "].[" & sObjectNameSOURCE & "]"

            If PotentialColumnRenames_Dict.ContainsKey(sTableFullName) Then
              'add column to the existing table reference
              PotentialColumnRenames_Dict(sTableFullName).Add(sColumnName, New List(Of String))
            Else
              'add table reference and column
              If ComparisonIsCaseSensitive Then
                ' Each table's inner dictionary also uses the comparison's case rule, so
                ' column-name lookups agree with the outer table keys.
                OneTableColumnRenames = New Dictionary(Of String, List(Of String))(StringComparer.InvariantCulture)
              Else
                OneTableColumnRenames = New Dictionary(Of String, List(Of String))(StringComparer.InvariantCultureIgnoreCase)
              End If

              OneTableColumnRenames.Add(sColumnName, New List(Of String))
              PotentialColumnRenames_Dict.Add(sTableFullName, OneTableColumnRenames)

            End If

          Next

          'Loop through New to populate the potential columns that exists as New
          For Each sColumnFullName As String In NewColumns

            SeperateOwnerNameFromString(sColumnFullName, sSchema, sObjectNameSOURCE)
            SeperateOwnerNameFromString(sObjectNameSOURCE, sObjectNameSOURCE, sColumnName)

            sTableFullName = "[" & sSchema & "].[" & sObjectNameSOURCE & "]"

            ' New columns in tables with no missing column are ignored, since there is nothing
            ' they could have been renamed from.
            If PotentialColumnRenames_Dict.ContainsKey(sTableFullName) Then
              'Table exists in first dictionary
              OneTableColumnRenames = PotentialColumnRenames_Dict(sTableFullName)
              ' Every new column of the table is offered to every missing column of that table.
              ' Example: missing CustName and new CustomerName and Notes in [dbo].[Orders] give
              ' CustName -> [CustomerName, Notes].
              For Each colName As List(Of String) In OneTableColumnRenames.Values
                colName.Add(sColumnName)
              Next
            End If 'else just skip - no potential match

          Next

          ' In exact-match mode a candidate survives only if its source definition equals the
          ' missing column's target definition once name and ordinal position are ignored.
          If g_oUserSettings.DetectPotentialColumnRenames.UseExactMatch Then
            'Loop through Dictionary and keep only columns with an exact potential match
            For Each Tables As KeyValuePair(Of String, Dictionary(Of String, List(Of String))) In PotentialColumnRenames_Dict
              For Each ColumnReference As KeyValuePair(Of String, List(Of String)) In Tables.Value
                ' Missing columns with no candidates are skipped here and again when the result is
                ' flattened.
                If ColumnReference.Value.Count <> 0 Then

                  sTableFullName = Tables.Key
                  sColumnName = ColumnReference.Key

                  'Get table column from target
                  Dim TargetColumnStructure As CompAndSync.ColumnProperties
                  ' The table key was built as "[schema].[table]", so splitting it recovers the
                  ' schema and table names needed for the target column lookup.
                  SeperateOwnerNameFromString(sTableFullName, sSchema, sObjectNameSOURCE)
                  ' The missing column is read from the target, while candidates are read from the
                  ' source, matching the target-only and source-only meaning of the two lists.
                  TargetColumnStructure = GetTargetTableColumnAsStructure(sSchema, sObjectNameSOURCE, sColumnName)

                  For Each PotentialColumn As String In ColumnReference.Value

                    'Get potential column structure from the source
                    Dim SourceColumnStructure As CompAndSync.ColumnProperties = GetSourceTableColumnAsStructure(sSchema, sObjectNameSOURCE, PotentialColumn)

                    'Change target column name and ordinal position to match source so only actual column changes will mark difference
                    TargetColumnStructure.name = SourceColumnStructure.name
                    ' Name and ordinal are overwritten with the candidate's values for each
                    ' candidate in turn, so only type and other properties decide the match.
                    TargetColumnStructure.ordinal_position = SourceColumnStructure.ordinal_position

                    'Any other difference like type etc should make this column different
                    If CompareColumnStructures(TargetColumnStructure, SourceColumnStructure) Then
                      'only add exact match to new result dictionary
                      If Not OneTableColumnRenames_FINAL.ContainsKey(sTableFullName) Then OneTableColumnRenames_FINAL.Add(sTableFullName, New Dictionary(Of String, List(Of String)))

                      ' Tables and columns are added to the filtered result on first use, so only
                      ' entries with at least one exact candidate appear.
                      If Not OneTableColumnRenames_FINAL(sTableFullName).ContainsKey(sColumnName) Then OneTableColumnRenames_FINAL(sTableFullName).Add(sColumnName, New List(Of String))

                      OneTableColumnRenames_FINAL(sTableFullName)(sColumnName).Add(PotentialColumn)
                    End If

                  Next

                End If
              Next
            Next
          Else
            ' Without exact matching every positional candidate is kept, so the unfiltered
            ' dictionary becomes the result source.
            OneTableColumnRenames_FINAL = PotentialColumnRenames_Dict
          End If

          'Convert multi level dictionary to flat dictionary
          For Each Tables As KeyValuePair(Of String, Dictionary(Of String, List(Of String))) In OneTableColumnRenames_FINAL
            ' Flattening example: table key "[dbo].[Orders]" with column CustName becomes the
            ' result key "[dbo].[Orders].[CustName]" holding the candidate list.
            For Each ColumnReference As KeyValuePair(Of String, List(Of String)) In Tables.Value
              If ColumnReference.Value.Count <> 0 Then

                RetVal.Add(Tables.Key & ".[" & ColumnReference.Key & "]", ColumnReference.Value)

              End If
            Next
          Next

          'Clean Up
          PotentialColumnRenames_Dict.Clear()
          ' Clearing the dictionaries leaves the candidate lists themselves intact, so the lists
          ' referenced by RetVal keep their contents.
          OneTableColumnRenames.Clear()
          OneTableColumnRenames_FINAL.Clear()
        End If
      End If
    End If
    Return RetVal
  End Function

  ''' <summary>
  ''' Returns True when no login is missing; the missing names come back through MissingLogins, with
  ''' InTarget choosing the side in the same way as for assemblies.
  ''' </summary>
  Public Function NoLoginsMissing(ByRef MissingLogins As Collection, ByVal InTarget As Boolean) As Boolean
    Return NoneMissing(MissingLogins, DatabaseObjectTypes.db_Login, InTarget)
  End Function

  ''' <summary>
  ''' With InTarget True, reads the target's assemblies and then lists source assemblies absent from
  ''' the target; with False the roles swap. Returns True when the missing list is empty.
  ''' </summary>
  Public Function NoAssembliesMissing(ByRef MissingAssemblies As Collection, ByVal InTarget As Boolean) As Boolean
    Dim CurrentAssamblies As List(Of String)
    Dim MissingAssembliesRS As SqlClient.SqlDataReader = Nothing
    Dim theServer As TSQL.Server
    Dim ErrString As String
    Dim CommandText As String

    Try
      'Populate Missing Assemblies
      CurrentAssamblies = New List(Of String)()
      ' MissingAssemblies is replaced with a new collection, so any collection the caller passed
      ' in is not modified.
      MissingAssemblies = New Collection()

      ErrString = String.Empty

      'Get Assemblies of the server being compared against
      If InTarget Then
        theServer = TSQL.Server.Target
        ' Servers at or above SQL2008_VN report system assemblies too, so the query keeps only
        ' user-defined ones; older servers are queried for every assembly.
        If mvarTSQL.TargetServerVersion >= SQL2008_VN Then
          'Sql server 2008 and future sql versions will return -
          'CLR stored procedures, scalar functions, aggregates, user-defined types, and assemblies for user libraries.
          CommandText = "select [name] from sys.assemblies where is_user_defined=1"
        Else
          'Sql Server 2005 = old pre 2008 all assemblies are user assemblies
          CommandText = "select [name] from sys.assemblies"
        End If
      Else
        theServer = TSQL.Server.Source
        If mvarTSQL.SourceServerVersion >= SQL2008_VN Then
          CommandText = "select [name] from sys.assemblies where is_user_defined=1"
        Else
          'Sql Server 2005 = old pre 2008 all assemblies are user assemblies
          CommandText = "select [name] from sys.assemblies"
        End If
      End If

      ' A failed query is turned into an exception; the Finally block still closes the reader on
      ' that path.
      If Not mvarTSQL.ExecuteWithRs(theServer, CommandText, ErrString, MissingAssembliesRS) Then Throw New Exception
      While MissingAssembliesRS.Read
        ' When the database is not case-sensitive, names are stored lowercased so that "MyAsm" and
        ' "myasm" count as the same assembly.
        CurrentAssamblies.Add(IIf(mvarDBIsCaseSensitive, MissingAssembliesRS(0), MissingAssembliesRS(0).ToString.ToLowerInvariant))
      End While
      MissingAssembliesRS.Close()

      'Get Assemblies on the other server that do not exist in the list above
      If InTarget Then
        ' The second query always runs against the opposite server from the first, so the
        ' reference list and the compared list never come from the same server.
        theServer = TSQL.Server.Source
        If mvarTSQL.SourceServerVersion >= SQL2008_VN Then
          CommandText = "select [name] from sys.assemblies where is_user_defined=1"
        Else
          'Sql Server 2005 = old pre 2008 all assemblies are user assemblies
          CommandText = "select [name] from sys.assemblies"
        End If

      Else
        theServer = TSQL.Server.Target
        If mvarTSQL.TargetServerVersion >= SQL2008_VN Then
          CommandText = "select [name] from sys.assemblies where is_user_defined=1"
        Else
          'Sql Server 2005 = old pre 2008 all assemblies are user assemblies
          CommandText = "select [name] from sys.assemblies"
        End If
      End If
      Dim sReturnedAssemblyName As String
      If Not mvarTSQL.ExecuteWithRs(theServer, CommandText, ErrString, MissingAssembliesRS) Then Throw New Exception
      While MissingAssembliesRS.Read
        ' The lowercased form is used only for the lookup; the name is added to MissingAssemblies
        ' with its original casing.
        sReturnedAssemblyName = IIf(mvarDBIsCaseSensitive, MissingAssembliesRS(0), MissingAssembliesRS(0).ToString.ToLowerInvariant)
        If Not CurrentAssamblies.Contains(sReturnedAssemblyName) Then MissingAssemblies.Add(MissingAssembliesRS(0))
      End While
      MissingAssembliesRS.Close()

      Return (MissingAssemblies.Count = 0)

    Finally
      ' Closes the reader if an exception left it open; on the normal path it is already closed
      ' and nothing happens.
      If MissingAssembliesRS IsNot Nothing Then If Not MissingAssembliesRS.IsClosed Then MissingAssembliesRS.Close()
    End Try

  End Function

  ''' <summary>
  ''' Turns permission records into T-SQL statements, merges column-level permissions that differ
  ''' only in column into one statement, and returns them grouped in a fixed order.
  ''' </summary>
  Friend Function GetPermissionsList(ByVal PermissionsDictionary As Dictionary(Of String, PermissionRecord)) As List(Of String)
    Dim theStatement As String
    Dim tClass_Desc As String
    Dim PermList As New List(Of String)
    Dim PermListOptionalOnColumns As New List(Of String)
    Dim PermListColumns As New List(Of String)
    Dim PermListGrantColumnStatements As New List(Of String)
    Dim permListDefaults As New List(Of String)
    Dim permListTarget As New List(Of String)
    Dim PermListPurgeColumns As New Dictionary(Of String, String)
    Dim PermListDenyColumns As New Dictionary(Of String, String)
    Dim PermListGrantColumns As New Dictionary(Of String, String)
    Dim permListPurge As New List(Of String)

    'Column level permissions with the same statement are merged into one column list
    For Each thePermission As PermissionRecord In PermissionsDictionary.Values
      ' Permissions on sys objects are wrapped in an OBJECT_ID check, so the statement does
      ' nothing when that object does not exist in the database.
      If thePermission.schema = "sys" Then
        'Permissions on sys objects only apply if the object exists in the database
        theStatement = "IF OBJECT_ID('[" & thePermission.schema & "].[" & thePermission.objectName & "]') IS NOT NULL "
      Else
        theStatement = String.Empty
      End If

      ' State D gives DENY and R gives REVOKE; every other state, including W, gives GRANT, and W
      ' later adds WITH GRANT OPTION.
      Select Case thePermission.state
        Case "D"
          theStatement = theStatement & "DENY "
        Case "R"
          theStatement = theStatement & "REVOKE "
          ' Revoking a permission that was held with grant option revokes the option itself
          ' ("GRANT OPTION FOR") and is paired with CASCADE further down.
          If thePermission.old_state = "W" Then
            theStatement = theStatement & "GRANT OPTION FOR "
          End If
        Case Else
          theStatement = theStatement & "GRANT "
      End Select

      theStatement = theStatement & thePermission.permission_name

      'Do we specify an object? Might not if the permission is for a whole database e.g. 
      'create table
      If thePermission.objectName.Length <> 0 Then
        'Add the object name, the class description uses spaces instead of underscores
        tClass_Desc = thePermission.class_desc
        ' Underscores in the class description become spaces before it is used as the securable
        ' class in the ON clause.
        If tClass_Desc.Contains("_") Then
          tClass_Desc = tClass_Desc.Replace("_", " ")
        End If
        theStatement = theStatement & " ON " & tClass_Desc
        ' Securables without a schema are written as CLASS::[name], and schema-scoped ones as
        ' CLASS::[schema].[name].
        If thePermission.schema.Length = 0 Then
          theStatement = theStatement & "::[" & thePermission.objectName & "]"
        Else
          theStatement = theStatement & "::[" & thePermission.schema & "].[" & thePermission.objectName & "]"
        End If

        'If a column is specified the column list is filled in later
        If thePermission.column.Length <> 0 Then
          ' The placeholder makes the statement text identical for every column of the same
          ' permission, so it works as the grouping key below.
          theStatement = theStatement & " (<column_list>)"
        End If

      End If

      'Add the grantee, with or without GRANT OPTION... ...
      theStatement = theStatement & " TO [" & thePermission.grantee & "]"

      If thePermission.state = "W" Then
        theStatement = theStatement & " WITH GRANT OPTION"
      ElseIf thePermission.state = "R" And thePermission.old_state = "W" Then
        theStatement = theStatement & " CASCADE"
      End If

      'group column level permissions together
      If thePermission.column.Length = 0 Then
        Select Case thePermission.state
          Case "D"
            permListDefaults.Add(theStatement)
          Case "R"
            PermListOptionalOnColumns.Add(theStatement)
          Case Else
            permListTarget.Add(theStatement)
        End Select
      ElseIf thePermission.state = "R" Then
        If PermListPurgeColumns.ContainsKey(theStatement) Then
          ' Example: GRANT SELECT on [dbo].[T] to [u] for columns A and then B builds "[A],[B]",
          ' which later fills "(<column_list>)".
          PermListPurgeColumns(theStatement) = PermListPurgeColumns(theStatement) & ",[" & thePermission.column & "]"
        Else
          PermListPurgeColumns.Add(theStatement, "[" & thePermission.column & "]")
        End If
      ElseIf thePermission.state = "D" Then
        If PermListDenyColumns.ContainsKey(theStatement) Then
          PermListDenyColumns(theStatement) = PermListDenyColumns(theStatement) & ",[" & thePermission.column & "]"
        Else
          PermListDenyColumns.Add(theStatement, "[" & thePermission.column & "]")
        End If
      Else
        If PermListGrantColumns.ContainsKey(theStatement) Then
          PermListGrantColumns(theStatement) = PermListGrantColumns(theStatement) & ",[" & thePermission.column & "]"
        Else
          PermListGrantColumns.Add(theStatement, "[" & thePermission.column & "]")
        End If
      End If

    Next

    'REVOKE ... TO ...
    PermListOptionalOnColumns.Sort()
    PermList.AddRange(PermListOptionalOnColumns)

    'REVOKE ... ON ... (<columns>) TO ...
    For Each aPerm As KeyValuePair(Of String, String) In PermListPurgeColumns
      ' The collected bracketed column list replaces the placeholder, producing one statement per
      ' distinct statement text.
      theStatement = aPerm.Key.Replace("<column_list>", aPerm.Value)
      PermListColumns.Add(theStatement)
    Next
    PermListColumns.Sort()

    PermList.AddRange(PermListColumns)

    'DENY ... TO ...
    permListDefaults.Sort()
    PermList.AddRange(permListDefaults)

    'GRANT ... TO ...
    permListTarget.Sort()
    PermList.AddRange(permListTarget)

    'DENY ... ON ... (<columns>) TO
    For Each aPerm As KeyValuePair(Of String, String) In PermListDenyColumns
      theStatement = aPerm.Key.Replace("<column_list>", aPerm.Value)
      permListPurge.Add(theStatement)
    Next
    permListPurge.Sort()
    PermList.AddRange(permListPurge)

    'GRANT ... ON ... (<columns>) TO
    For Each aPerm As KeyValuePair(Of String, String) In PermListGrantColumns
      theStatement = aPerm.Key.Replace("<column_list>", aPerm.Value)
      PermListGrantColumnStatements.Add(theStatement)
    Next
    PermListGrantColumnStatements.Sort()
    PermList.AddRange(PermListGrantColumnStatements)

    Return PermList

  End Function

  ''' <summary>
  ''' Builds database-level statements (no ON clause) for a user or role, one statement per
  ''' permission row returned for that principal on the given server.
  ''' </summary>
  Friend Function GetUserOrDBRolePermissions(ByVal UserOrRoleName As String, ByVal Server As TSQL.Server) As String()
    Dim RetVal As New List(Of String)
    Dim PermissionsOnDBRoles As List(Of CompAndSync.UserAndRolePermissionProperties) = GetUserAndRolePermissions(Server, UserOrRoleName)

    For Each permission As CompAndSync.UserAndRolePermissionProperties In PermissionsOnDBRoles
      ' GRANT_WITH_GRANT_OPTION is rewritten as GRANT plus WITH GRANT OPTION; any other state_desc
      ' is used word for word as the statement verb.
      If permission.state_desc = "GRANT_WITH_GRANT_OPTION" Then
        RetVal.Add("GRANT " & permission.permission_name & " TO [" & permission.user_role_name & "] WITH GRANT OPTION")
      Else
        RetVal.Add(permission.state_desc & " " & permission.permission_name & " TO [" & permission.user_role_name & "]")
      End If
    Next

    Return RetVal.ToArray
  End Function


  ''' <summary>
  ''' Builds one statement for a permission row on an older server; only DENY and GRANT are
  ''' produced, and only GRANT_WGO adds WITH GRANT OPTION.
  ''' </summary>
  Friend Function GetPermissionStatement2000(ByVal sGrantee As String, ByVal sProtectType As String, ByVal sAction As String, ByVal sColumn As String,
                                             ByRef Columns As List(Of String), ByVal sOwner As String, ByVal sObjectName As String, ByVal ObjectType As ObjectWithPermissions) As String

    Dim GetPermissionStatement2000_Result As String
    Dim sResultStringBuilder As New System.Text.StringBuilder


    ' Protect types are trimmed and uppercased before comparison, so " deny" and "DENY" both give
    ' DENY; any other value gives GRANT.
    If sProtectType.ToUpperInvariant.Trim = "DENY" Then
      sResultStringBuilder.Append("DENY ")
    Else
      sResultStringBuilder.Append("GRANT ")
    End If
    sResultStringBuilder.Append(sAction.Trim.ToUpperInvariant & " ON [" & sOwner & "].[" & sObjectName & "]")

    'This stuff only applies to Update and Select
    If (sAction.ToUpperInvariant.Trim = "UPDATE" Or sAction.ToUpperInvariant.Trim = "SELECT") And Not ObjectType = ObjectWithPermissions.UserDefinedFunctions Then

      Select Case sColumn.ToLowerInvariant.Trim
        ' These column markers, and an empty column, add no column list, so the statement covers
        ' the whole object.
        Case "(all+new)", "(new)", String.Empty
          'We ignore this bit. Let the WITH GRANT OPTION sort it out
        Case "(all)", "."
          'The permission is to cover all columns selected
          'note: types that permissions can be assigned to don't have named columns,
          'so we will assume "(all)" and "." are equivalent on those

          sResultStringBuilder.Append(" (")
          ' Example: Columns A and B append " ([A],[B],", and cutting one character then removes
          ' the comma after the last column before ")" closes the list.
          For Each acolumn As String In Columns
            sResultStringBuilder.Append("[" & acolumn & "],")
          Next
          'Lose the trailing comma
          sResultStringBuilder.Length = sResultStringBuilder.Length - 1
          sResultStringBuilder.Append(")")

        Case Else
          'The permission is to cover only that column
          sResultStringBuilder.Append("([" & sColumn & "])")

      End Select

    End If

    sResultStringBuilder.Append(" TO [" & sGrantee & "]")

    ' GRANT_WGO has already produced GRANT above, so only the grant option is added here.
    If sProtectType.ToUpperInvariant.Trim = "GRANT_WGO" Then
      'The grantee may pass the permission on to others
      sResultStringBuilder.Append(" WITH GRANT OPTION")
    End If

    GetPermissionStatement2000_Result = sResultStringBuilder.ToString

    Return GetPermissionStatement2000_Result
  End Function

  ''' <summary>
  ''' Produces the older-server statements for one object, mapping its type to the permission type
  ''' used for lookup; any other object type throws.
  ''' </summary>
  Friend Function GetPermissionsList2000(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal ObjectName As String, ByVal ObjectType As DatabaseObjectTypes) As List(Of String)

    Dim Permissions As New List(Of String)

    Dim objectPermissionType As ObjectWithPermissions

    'We will need the columns to process the All statement
    Dim lst As List(Of String)

    Dim lngOwnerID As String = String.Empty
    ' The object's full column list is fetched first so that "(all)" and "." rows can list every
    ' column.
    lst = GetColumnList(Server, Schema, ObjectName, lngOwnerID)

    'Get object permission type
    Select Case ObjectType
      Case CompareDatabases.DatabaseObjectTypes.db_StoredProcedure : objectPermissionType = ObjectWithPermissions.StoredProcedures
      Case CompareDatabases.DatabaseObjectTypes.db_Table : objectPermissionType = ObjectWithPermissions.Tables
      Case CompareDatabases.DatabaseObjectTypes.db_View : objectPermissionType = ObjectWithPermissions.Views
      Case CompareDatabases.DatabaseObjectTypes.db_UserDefinedFunction : objectPermissionType = ObjectWithPermissions.UserDefinedFunctions
      Case Else
        Throw New Exception("Unhandled object type - " & ObjectType.ToString)
    End Select

    'Loop through permissions and build statements
    For Each thisone As CompAndSync.ObjectPremissionProperties In GetPermissions(objectPermissionType, Server, Schema, ObjectName)
      Permissions.Add(GetPermissionStatement2000(thisone.grantee, thisone.protect_type, thisone.action, thisone.column, lst, Schema, ObjectName, objectPermissionType))
    Next

    Return Permissions
  End Function

  ''' <summary>
  ''' Joins the object's permission statements with a line break after each; an object without
  ''' permissions gives an empty string.
  ''' </summary>
  Friend Function GetPermissionsAsString(ByVal ObjectType As PermissionClass, ByVal SubObjectType As DatabaseObjectTypes, ByVal ObjectName As String, ByVal Schema As String, ByVal Server As TSQL.Server) As String

    Dim RetVal As New Text.StringBuilder

    For Each Perm As String In GetPermissionsAsList(ObjectType, SubObjectType, ObjectName, Schema, Server)
      RetVal.AppendLine(Perm)
    Next

    Return RetVal.ToString
  End Function

  'Returns the permission statements for an object, the SQL Server 2000 way on older servers

  Friend Function GetPermissionsAsList(ByVal ObjectType As PermissionClass, ByVal SubObjectType As DatabaseObjectTypes, ByVal ObjectName As String, ByVal Schema As String, ByVal Server As TSQL.Server) As List(Of String)
    ' The version of the requested server, not of the other one, decides whether the dictionary
    ' route or the older route is used.
    Dim theServersVersion As Integer = IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)

    If theServersVersion >= SQL2005_VN Then
      Return GetPermissionsList(GetPermissionsDictionaryForObject(ObjectType, SubObjectType, ObjectName, Schema, Server))
    Else
      ' The older route maps SubObjectType itself, so a type it does not handle throws there.
      Return GetPermissionsList2000(Server, Schema, ObjectName, SubObjectType)
    End If

  End Function

  ''' <summary>
  ''' Appends to dic every entry of dicToSearchIn whose object name matches and whose schema
  ''' matches; an empty Schema matches any schema.
  ''' </summary>
  Private Sub GetMatchingPermissions(ByVal dicToSearchIn As Dictionary(Of String, PermissionRecord),
                             ByVal ObjectName As String, ByVal Schema As String,
                             ByRef dic As Dictionary(Of String, PermissionRecord))
    Dim SchemaMatchTest As Boolean
    For Each objectEntry As KeyValuePair(Of String, PermissionRecord) In dicToSearchIn
      SchemaMatchTest = True
      ' Without case sensitivity both sides are lowercased with invariant rules, so "Dbo" matches
      ' "dbo".
      If Not Schema.Length = 0 Then
        If ComparisonIsCaseSensitive Then
          SchemaMatchTest = (objectEntry.Value.schema = Schema)
        Else
          SchemaMatchTest = (objectEntry.Value.schema.ToLowerInvariant = Schema.ToLowerInvariant)
        End If
      End If
      If SchemaMatchTest Then
        If ComparisonIsCaseSensitive Then
          SchemaMatchTest = (objectEntry.Value.objectName = ObjectName)
        Else
          SchemaMatchTest = (objectEntry.Value.objectName.ToLowerInvariant = ObjectName.ToLowerInvariant)
        End If
      End If
      If SchemaMatchTest Then
        ' Entries keep their original keys; a key already present in dic makes Add throw, so
        ' callers start from an empty or non-overlapping dictionary.
        dic.Add(objectEntry.Key, objectEntry.Value)
      End If

    Next
  End Sub

  ''' <summary>
  ''' Collects the stored permission records for one object from the dictionaries of the given
  ''' server.
  ''' </summary>
  Friend Function GetPermissionsDictionaryForObject(ByVal ObjectType As PermissionClass, ByVal SubObjectType As DatabaseObjectTypes, ByVal ObjectName As String, ByVal Schema As String, ByVal Server As TSQL.Server) As Dictionary(Of String, PermissionRecord)
    Dim RetVal As New Dictionary(Of String, PermissionRecord)

    ' When only OBJECT_OR_COLUMN is known, the lookup tries synonyms, tables, procedures, views,
    ' functions, aggregate functions and then sequences, stopping at the first type that yields
    ' any match.
    If ObjectType = PermissionClass.OBJECT_OR_COLUMN And SubObjectType = DatabaseObjectTypes.NotApplicable Then
      'First see if we are dealing with a synonym
      'Otherwise try the other object types in turn
      If Server = TSQL.Server.Source Then
        'we will go through all so that we will return a result for whatever the object is.
        GetMatchingPermissions(g_dicSynonymSourcePermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicTable2005SourcePermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicStoredProcedure2005SourcePermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicView2005SourcePermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicFunction2005SourcePermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicAggFunction2005SourcePermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicSequenceSourcePermissions, ObjectName, Schema, RetVal)
      Else
        GetMatchingPermissions(g_dicSynonymTargetPermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicTable2005TargetPermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicStoredProcedure2005TargetPermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicView2005TargetPermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicFunction2005TargetPermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicAggFunction2005TargetPermissions, ObjectName, Schema, RetVal)
        If RetVal.Count = 0 Then GetMatchingPermissions(g_dicSequenceTargetPermissions, ObjectName, Schema, RetVal)
      End If
    Else
      ' With a known type, only the dictionary chosen by GetPermissionsDictionaryForObjectType is
      ' searched.
      GetMatchingPermissions(GetPermissionsDictionaryForObjectType(ObjectType, SubObjectType, Server), ObjectName, Schema, RetVal)
    End If

    ' An object without matching records returns an empty dictionary, which GetPermissionsList
    ' turns into an empty list.
    Return RetVal
  End Function

End Class
