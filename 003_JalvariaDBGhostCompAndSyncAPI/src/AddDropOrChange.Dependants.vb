' Keeps SQL Server objects that depend on a changed table, column, view, function or user-defined
' data type in step, on catalogs from the 2000-era system tables up to the later sys views. It
' finds dependants and refreshes them on the target. Lookups query the target (and, for
' non-schema-bound dependants, the source too) and return bracketed "[schema].[name]" strings or
' string arrays of names. RefreshDependantObjects runs the refresh commands and is shared by both
' recursive walkers. One walker follows live catalog lookups level by level. The other walks a
' parent-to-children map built by GetChildDependants and held in user settings, using a copy it
' consumes as it goes.
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common

Partial Friend Class AddDropOrChange

    ''' <summary>
    ''' Starts the column-dependant walk at depth 0, so the caller never supplies the depth counter.
    ''' </summary>
    Private Sub RefreshTableColumnDependents(ByVal Schema As String, ByVal ObjectName As String, _
                                             ByVal ColumnName As String)
        RefreshTableColumnDependentsRecursively(Schema, ObjectName, ColumnName, 0)
    End Sub

    Private Sub RefreshTableColumnDependentsRecursively(ByVal Schema As String, ByVal ObjectName As String, _
                                                        ByVal ColumnName As String, _
                                                        ByVal Depth As Integer)
        ' Caps the walk at seven levels (depths 0 through 6), so a chain of views that reference
        ' each other cannot recurse without end.
        If Depth > 6 Then Exit Sub

        ' On the first call the column name narrows the lookup to dependants of that column;
        ' deeper calls pass an empty name and get dependants of the whole object.
        Dim dependents As List(Of String()) = GetNonSchemaBoundDependants(Schema, ObjectName, ColumnName)
        ' Each level's dependants are refreshed before their own dependants are looked up, so a
        ' parent view is rebuilt before anything built on it.
        RefreshDependantObjects(dependents)

        For Each dependent As String() In dependents
            ' Each dependent is a two-element array of schema and object name, as
            ' GetNonSchemaBoundDependants returns; the column is dropped here because a dependant
            ' view or module is refreshed as a whole.
            RefreshTableColumnDependentsRecursively(dependent(0), dependent(1), String.Empty, Depth + 1)
        Next

    End Sub

    ''' <summary>
    ''' Takes a list of {schema, name} arrays and issues one refresh per entry on the target,
    ''' recording each command that ran through CaptureSQL.
    ''' </summary>
    Private Sub RefreshDependantObjects(ByVal lst As List(Of String()))

        Dim sMsg As String = String.Empty
        Dim sSQL As String
        Try
            ' The command timeout is raised for the refresh loop and set back to 0 in the Finally
            ' block, whether the loop ends normally or by exception.
            g_oTSQL.CommandTimeout = 120
            For Each dependent As String() In lst
                ' Version 9 and later use sp_refreshsqlmodule, which covers views and modules.
                ' Earlier targets only have sp_refreshview, which works on views alone.
                If g_oTSQL.TargetServerVersion >= 9 Then
                    ' The TRY/CATCH lets one module that no longer compiles print a warning
                    ' instead of raising an error, so the rest of the list is still refreshed.
                    ' Names are embedded in an N'...' literal, so single quotes are doubled. For
                    ' example, O'Brien becomes N'[dbo].[O''Brien]'.
                    sSQL = "BEGIN TRY EXEC sp_refreshsqlmodule N'[" & Replace(dependent(0), "'", "''") & "].[" & Replace(dependent(1), "'", "''") & _
                    "]' END TRY BEGIN CATCH PRINT 'Warning: sp_refreshsqlmodule " & Replace(dependent(0), "'", "''") & "." & Replace(dependent(1), "'", "''") & " failed.' END CATCH"
                Else
                    ' No TRY/CATCH wrapper is used here; an error from one view reaches the
                    ' SqlException handler below and ends the remaining refreshes for this list.
                    sSQL = "EXEC sp_refreshview N'[" & Replace(dependent(0), "'", "''") & "].[" & Replace(dependent(1), "'", "''") & "]'"
                End If
                ' The command is captured into the generated script only when ExecuteNoRs reports
                ' success.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sMsg) Then CaptureSQL(String.Empty, sSQL, True)
            Next
        Catch ex As SqlException
            'do nothing
        Finally
            g_oTSQL.CommandTimeout = 0
            ' ResetSetOptions runs after every batch of refreshes, also when one failed, so later
            ' statements run under the session options it sets.
            ResetSetOptions()
        End Try

    End Sub

    ''' <summary>
    ''' Refreshes the children of a view or function named as "[schema].[name]" and then their
    ''' children, using the parent-to-children map kept in g_oUserSettings.DependantChildObjects,
    ''' whose lists hold {schema, name} arrays.
    ''' </summary>
    Private Sub RefreshUDForViewDependentsRecursively(ByVal SchemaObjectName As String)

        ' The Static counter keeps its value across calls, so it holds the current recursion
        ' depth. It is 1 only in the outermost call and is brought back down in the Finally block.
        Static i As Integer = 0

        i += 1
        Try

            Dim dependents As New List(Of String())
            Dim bUseWorkingCopy As Boolean = False

            ' Only the outermost call builds a fresh working copy, and only when the start name
            ' has children; nested calls reuse the copy their caller left in
            ' _DependantChildObjectsWorkingCopy.
            If i = 1 Then
                If g_oUserSettings.DependantChildObjects.ContainsKey(SchemaObjectName) Then
                    bUseWorkingCopy = True
                    ' The copy uses the same key comparer as the settings map, so name lookups
                    ' match with the same case rules.
                    _DependantChildObjectsWorkingCopy = New Dictionary(Of String, List(Of String()))(g_oUserSettings.DependantChildObjects.Comparer)
                    For Each kvp As KeyValuePair(Of String, List(Of String())) In g_oUserSettings.DependantChildObjects
                        If kvp.Value Is Nothing Then
                            _DependantChildObjectsWorkingCopy.Add(kvp.Key, Nothing)
                        Else
                            ' Each child list and each row array is cloned, so removing entries
                            ' from the working copy during the walk leaves the user settings map
                            ' unchanged for later calls.
                            _DependantChildObjectsWorkingCopy.Add(kvp.Key, kvp.Value.ConvertAll(Function(row As String()) If(row Is Nothing, Nothing, CType(row.Clone, String()))))
                        End If
                    Next
                End If
            Else
                If _DependantChildObjectsWorkingCopy.ContainsKey(SchemaObjectName) Then
                    bUseWorkingCopy = True
                End If
            End If

            If bUseWorkingCopy Then 'avoid recursion stack overflow
                dependents = _DependantChildObjectsWorkingCopy.Item(SchemaObjectName)
                RefreshDependantObjects(dependents)
                ' The parent is removed before its children are visited. A cycle that leads back
                ' to it then finds no key and stops there.
                _DependantChildObjectsWorkingCopy.Remove(SchemaObjectName)
                For Each dependent As String() In dependents
                    ' Children are rebuilt into the same bracketed form as the map keys. For
                    ' example, {"dbo","v1"} becomes "[dbo].[v1]", so it can be looked up as a
                    ' parent.
                    Dim sThisSchemaObjectName As String = "[" & dependent(0) & "].[" & dependent(1) & "]"
                    If _DependantChildObjectsWorkingCopy.ContainsKey(sThisSchemaObjectName) Then
                        RefreshUDForViewDependentsRecursively(sThisSchemaObjectName)
                    End If
                Next
            End If

        Finally
            i -= 1
        End Try

    End Sub

    ''' <summary>
    ''' Builds a map from each view or function on the target ("[schema].[name]") to the list of
    ''' {schema, name} pairs of procedures, functions or views that reference it. This is the map
    ''' shape RefreshUDForViewDependentsRecursively walks.
    ''' </summary>
    Friend Function GetChildDependants() As Dictionary(Of String, List(Of String()))

        Dim rs As SqlDataReader = Nothing
        Try

            Dim sSQL As String
            Dim sMsg As String = String.Empty
            Dim d As New Dictionary(Of String, List(Of String()))
            Dim rowstr(1) As String
            Dim s As String
            Dim LastParent As String = String.Empty
            Dim sb As New System.Text.StringBuilder

            ' Azure targets read sys.sql_expression_dependencies, other version 9+ targets read
            ' sys.sql_dependencies, and older targets read sysdepends. On the older catalog the
            ' referencing objects are limited to non-schema-bound views.
            If g_oTSQL.TargetServerVersion >= 9 Then
                If g_oTSQL.TargetServerEdition = TSQL.ServerEdition.SQLAzure Then
                    sb.Append("select schema_name(so1.[schema_id]),so1.name,schema_name(so.[schema_id]),so.name ")
                    sb.Append(" from sys.sql_expression_dependencies sd ")
                    sb.Append(" join sys.objects so on sd.referencing_id=so.[object_id] ")
                    sb.Append(" join sys.objects so1 on sd.referenced_id=so1.[object_id] ")
                    sb.Append(" where sd.referencing_class=0 and so1.type in('V','FN','IF','TF') and so.type in('P','FN','IF','TF','V') and so.is_ms_shipped=0 ")
                    sb.Append(" group by schema_name(so1.[schema_id]),so1.name,schema_name(so.[schema_id]),so.name ")
                Else
                    sb.Append("select schema_name(so1.[schema_id]),so1.name,schema_name(so.[schema_id]),so.name")
                    sb.Append(" from sys.sql_dependencies sd join sys.objects so on sd.[object_id]=so.[object_id] join sys.objects so1 on sd.referenced_major_id=so1.[object_id]")
                    sb.Append(" where sd.class=0 and so1.type in('V','FN','IF','TF') and so.type in('P','FN','IF','TF','V')")
                    sb.Append(" and so.is_ms_shipped=0")
                    sb.Append(" group by schema_name(so1.[schema_id]),so1.name,schema_name(so.[schema_id]),so.name")
                End If
            Else
                sb.Append("select user_name(so1.uid),so1.name,user_name(so.uid),so.name")
                sb.Append(" from sysdepends sd join sysobjects so on sd.id=so.id join sysobjects so1 on sd.depid=so1.id")
                sb.Append(" where so1.type in('V','FN','IF','TF') and so.type='V' and objectproperty(sd.id,'IsSchemaBound')=0")
                sb.Append(" and objectproperty(so.id,'IsMSShipped')=0")
                sb.Append(" group by user_name(so1.uid),so1.name,user_name(so.uid),so.name")
            End If
            ' Sorting by the parent's schema and name puts all rows of one parent together. The
            ' loop below relies on that, since it adds a new key only when the parent differs from
            ' the previous row.
            sb.Append(" order by 1,2")

            sSQL = sb.ToString
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sMsg, rs) Then Throw New Exception(sMsg)
            While rs.Read

                s = "[" & rs(0) & "].[" & rs(1) & "]"
                ' For example, rows (dbo,v1,dbo,p1) and (dbo,v1,dbo,p2) produce one key
                ' "[dbo].[v1]" with two entries; a parent that appeared in two separate runs would
                ' make d.Add throw on the repeated key.
                If Not LastParent.Equals(s) Then
                    LastParent = "[" & rs(0) & "].[" & rs(1) & "]"
                    d.Add(LastParent, New List(Of String()))
                End If
                rowstr(0) = rs(2)
                rowstr(1) = rs(3)
                ' rowstr is reused for every row, so a clone is stored; otherwise every entry
                ' would share one array holding the last row read.
                d.Item(LastParent).Add(CType(rowstr.Clone, String()))

            End While

            Return d

        Finally

            ' The reader is closed here on every path, including when the query fails or a row
            ' throws part way.
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct {schema, name} pairs of objects that reference the given table or
    ''' object without schema binding, merged from the target and then the source. An empty
    ''' ColumnName means the whole object.
    ''' </summary>
    Private Function GetNonSchemaBoundDependants(ByVal Schema As String, _
                                                 ByVal ObjectName As String, _
                                                 ByVal ColumnName As String) As List(Of String())

        Dim rs As SqlDataReader = Nothing
        Try

            Dim sMsg As String = String.Empty
            Dim d As Dictionary(Of String, String())
            Dim rowstr(1) As String
            Dim sSQL As String

            ' This builder starts as the shared prefix that declares @id. It is copied into the
            ' 2008 and 2005 builders before its own SELECT is appended below, so those copies get
            ' only the declarations.
            Dim SQL2000query As New System.Text.StringBuilder("declare @id int set @id=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(ObjectName, "'", "''") & "]')")
            Dim SQL2005query As New System.Text.StringBuilder
            Dim SQL2008query As New System.Text.StringBuilder

            ' Keys are "[schema].[name]", and the comparer follows the comparison's case
            ' sensitivity. Names differing only in case count as one dependant unless the
            ' comparison is case-sensitive.
            If g_oCompareDBs.ComparisonIsCaseSensitive Then
                d = New Dictionary(Of String, String())(StringComparer.InvariantCulture)
            Else
                d = New Dictionary(Of String, String())(StringComparer.InvariantCultureIgnoreCase)
            End If
            ' A non-zero length counts as True. @c is declared only when a column was given, and
            ' the column filters below are added under the same test.
            If ColumnName.Length Then SQL2000query.Append(" declare @c sysname set @c=N'" & Replace(ColumnName, "'", "''") & "'")
            SQL2008query.Append(SQL2000query.ToString)
            SQL2008query.Append(" select distinct sch.name,so.name")
            SQL2008query.Append(" from sys.sql_expression_dependencies sd")
            SQL2008query.Append(" join sys.objects so on so.[object_id]=sd.referencing_id ")
            SQL2008query.Append(" join sys.schemas sch on sch.[schema_id]=so.[schema_id]")
            SQL2008query.Append(" where sd.referenced_class=1 and sd.referenced_id=@id and so.is_ms_shipped=0")
            ' The 2008-and-later text adds no column filter, so it returns every non-schema-bound
            ' referencing object of @id whether or not ColumnName was given.
            SQL2008query.Append(" and so.type in('P','FN','IF','TF','V') and sd.is_schema_bound_reference = 0")
            SQL2005query.Append(SQL2000query.ToString)
            SQL2005query.Append(" select schema_name(so.[schema_id]),object_name(sd.[object_id])")
            SQL2005query.Append(" from sys.sql_dependencies sd join sys.objects so on sd.[object_id]=so.[object_id]")
            SQL2005query.Append(" where sd.referenced_major_id=@id and sd.class=0 and so.type in('P','FN','IF','TF','V')")
            SQL2005query.Append(" and so.is_ms_shipped=0")
            If ColumnName.Length Then
                SQL2005query.Append(" and sd.referenced_minor_id=columnproperty(@id,@c,'ColumnId')")
            End If
            SQL2000query.Append(" select user_name(objectproperty(sd.id,'OwnerId')),object_name(sd.id)")
            SQL2000query.Append(" from sysdepends sd join sysobjects so on sd.id=so.id")
            SQL2000query.Append(" where sd.depid=@id and so.type='V' and objectproperty(sd.id,'IsSchemaBound')=0")
            SQL2000query.Append(" and objectproperty(sd.id,'IsMSShipped')=0")
            If ColumnName.Length Then
                SQL2000query.Append(" and sd.depnumber=columnproperty(@id,@c,'ColumnId')")
            End If

            ' Major version 7 or 8 picks the sysdepends query, 9 the sys.sql_dependencies query,
            ' and anything higher the sys.sql_expression_dependencies query.
            Select Case mvarServerTargetMajorVersion
                Case 7, 8
                    sSQL = SQL2000query.ToString
                Case 9
                    sSQL = SQL2005query.ToString
                Case Else
                    sSQL = SQL2008query.ToString
            End Select
            ' Target dependants are gathered first; the source pass below only adds names the
            ' target did not already return.
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sMsg, rs) Then Throw New Exception(sMsg)
            While rs.Read
                rowstr(0) = rs(0)
                rowstr(1) = rs(1)
                ' The clone keeps each stored entry from sharing rowstr, which is overwritten on
                ' the next row.
                If Not d.ContainsKey("[" & rs(0) & "].[" & rs(1) & "]") Then d.Add("[" & rs(0) & "].[" & rs(1) & "]", CType(rowstr.Clone, String()))
            End While
            rs.Close()

            'NOTE: if a user-defined function still uses an object
            'that no longer exists then it will make generation of the
            'deploy script fail, due to a bug with sys.sql_expression_dependencies 2008 and 2008 R2
            Select Case mvarServerSourceMajorVersion
                Case 7, 8
                    sSQL = SQL2000query.ToString
                Case 9
                    sSQL = SQL2005query.ToString
                Case Else
                    sSQL = SQL2008query.ToString
            End Select
            ' With a pre-9 target and a 9+ source, the type list shrinks to views only. For
            ' example, "so.type in('P','FN','IF','TF','V')" becomes "so.type in('V')". The 2000
            ' text has so.type='V' and is left unchanged.
            If g_oTSQL.TargetServerVersion < 9 And mvarServerSourceMajorVersion >= 9 Then
                'Scripting databases containing SQL2005 Objects to SQL2000
                sSQL = sSQL.Replace("'P','FN','IF','TF',", String.Empty)
            End If
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sMsg, rs) Then Throw New Exception(sMsg)
            While rs.Read
                ' sSQL is reused here to hold the bracketed key of the current row.
                sSQL = "[" & rs(0) & "].[" & rs(1) & "]"
                If Not d.ContainsKey(sSQL) Then
                    rowstr(0) = rs(0)
                    rowstr(1) = rs(1)
                    d.Add(sSQL, CType(rowstr.Clone, String()))
                End If
            End While
            rs.Close()
            ' Only the {schema, name} arrays are returned; the bracketed keys served only to
            ' remove duplicates.
            Return New List(Of String())(d.Values)

        Finally

            If Not rs Is Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns {schema, table, constraint name} for each foreign key on the target that references
    ''' the given column of the given table.
    ''' </summary>
    Private Function GetForeignKeysThatUseColumn(ByVal Schema As String, _
                                                 ByVal TableName As String, _
                                                 ByVal ColumnName As String) As List(Of String())

        Dim rs As SqlDataReader = Nothing
        Try

            Dim sql90 As String
            Dim sql2k As String
            Dim sSQL As String

            Dim sMsg As String = String.Empty
            Dim d As List(Of String())
            Dim rowstr(2) As String

            ' Quotes are doubled once up front, so every place the names are embedded in the SQL
            ' below uses the escaped form.
            Schema = Replace(Schema, "'", "''")
            TableName = Replace(TableName, "'", "''")
            ColumnName = Replace(ColumnName, "'", "''")

            d = New List(Of String())
            If g_oTSQL.TargetServerVersion >= 9 Then

                ' On version 9+ the join through sys.foreign_key_columns matches the referenced
                ' column by name, so a key that includes the column on any position is found.
                sql90 = "select schema_name(fk.[schema_id]),object_name(fk.parent_object_id),fk.name" & _
                        " from sys.foreign_keys fk join sys.foreign_key_columns fkc on fkc.constraint_object_id=fk.[object_id]" & _
                        " join sys.columns sc on sc.[object_id]=fkc.referenced_object_id and sc.column_id=fkc.referenced_column_id" & _
                        " where fk.referenced_object_id=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'"
                sSQL = sql90

            Else

                ' sysreferences stores referenced columns in the fixed slots rkey1 to rkey16, so
                ' the column is matched against each slot in turn and the results joined with
                ' UNION ALL.
                sql2k = "select user_name(objectproperty(r.fkeyid,'OwnerId')),object_name(r.fkeyid),object_name(r.constid)" & _
                        " from (" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey1 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey2 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey3 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey4 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey5 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey6 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey7 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey8 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey9 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey10 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey11 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey12 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey13 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey14 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey15 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        " union all" & _
                        " select fk.fkeyid,fk.constid from sysforeignkeys fk join sysreferences fkc on fkc.constid=fk.constid" & _
                        " join syscolumns sc on sc.id=fk.rkeyid and sc.colid=fkc.rkey16 where fk.rkeyid=object_id('[" & Schema & "].[" & TableName & "]')" & _
                        "and sc.name='" & ColumnName & "'" & _
                        ")r"
                sSQL = sql2k

            End If
            ' Every row is kept as returned; the list is not de-duplicated, unlike the dependant
            ' lookup.
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sMsg, rs) Then Throw New Exception(sMsg)
            While rs.Read
                rowstr(0) = rs(0)
                rowstr(1) = rs(1)
                rowstr(2) = rs(2)
                ' rowstr is reused across rows, so each added entry is a clone.
                d.Add(CType(rowstr.Clone, String()))
            End While
            rs.Close()
            Return d

        Finally

            If Not rs Is Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns "[schema].[name]" for each function whose parameters use the given user-defined
    ''' type, limited by the object filter when one is set. Function types include the CLR kinds FS
    ''' and FT.
    ''' </summary>
    Private Function GetFunctionsThatUseUserDefinedDataType(ByVal Schema As String, ByVal UDDTName As String) As List(Of String)

        Dim rs As SqlDataReader = Nothing
        Try

            Dim i As Integer
            Dim sSQL As String
            Dim sMsg As String = String.Empty
            Dim returnstr As List(Of String)
            returnstr = New List(Of String)
            ' The lookup runs only on version 9+ targets. Older targets get an empty list, and the
            ' filter loop then has nothing to remove.
            If g_oTSQL.TargetServerVersion >= 9 Then
                sSQL = "select schema_name(objectproperty(sp.[object_id],'SchemaId')),object_name(sp.[object_id])" & _
                " from sys.parameters sp join sys.types st on st.user_type_id=sp.user_type_id" & _
                " join sys.objects so on so.[object_id] = sp.[object_id]" & _
                " where schema_name(st.[schema_id])='" & Replace(Schema, "'", "''") & "' and st.name='" & Replace(UDDTName, "'", "''") & "'" & _
                " and so.[type] IN ('FS','FT','FN','IF','TF')"
                If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sMsg, rs) Then Throw New Exception(sMsg)
                While rs.Read
                    returnstr.Add("[" & rs(0) & "].[" & rs(1) & "]")
                End While
            End If

            'filter matching objects here...
            If Not String.IsNullOrEmpty(g_oUserSettings.ObjectFilter) Then
                ' Walks backwards so RemoveAt does not shift items not yet checked. Names for
                ' which JalvariaRegex.IsMatch returns False against ObjectFilter are dropped; an
                ' empty filter keeps all.
                For i = (returnstr.Count - 1) To 0 Step -1
                    If Not JalvariaRegex.IsMatch(returnstr(i), g_oUserSettings.ObjectFilter) Then
                        returnstr.RemoveAt(i)
                    End If
                Next
            End If

            Return returnstr

        Finally

            If Not rs Is Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns "[schema].[name]" for each procedure that uses the given user-defined type, limited
    ''' by the object filter when one is set.
    ''' </summary>
    Private Function GetProceduresThatUseUserDefinedDataType(ByVal Schema As String, ByVal UDDTName As String) As List(Of String)

        Dim rs As SqlDataReader = Nothing
        Try

            Dim i As Integer
            Dim sSQL As String
            Dim sMsg As String = String.Empty
            Dim returnstr As List(Of String)
            returnstr = New List(Of String)
            ' Version 9+ looks through procedure parameters in sys.parameters. Older targets look
            ' through syscolumns, which on those versions also holds procedure parameters, with
            ' DISTINCT so a procedure using the type in several parameters appears once.
            If g_oTSQL.TargetServerVersion >= 9 Then
                sSQL = "select schema_name(objectproperty(sp.[object_id],'SchemaId')),object_name(sp.[object_id])" & _
                " from sys.parameters sp join sys.types st on st.user_type_id=sp.user_type_id" & _
                " where schema_name(st.[schema_id])='" & Replace(Schema, "'", "''") & "' and st.name='" & Replace(UDDTName, "'", "''") & "'" & _
                " and objectproperty(sp.[object_id],'IsProcedure')=1"
            Else
                sSQL = "select distinct user_name(objectproperty(sc.id,'OwnerId'))," & _
                "object_name(sc.id) from syscolumns sc join systypes st on st.xusertype=sc.xusertype" & _
                " where user_name(st.[uid])='" & Replace(Schema, "'", "''") & "'" & _
                " and st.name='" & Replace(UDDTName, "'", "''") & "'" & _
                " and objectproperty(sc.id,'IsProcedure')=1"
            End If
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sMsg, rs) Then Throw New Exception(sMsg)
            While rs.Read
                returnstr.Add("[" & rs(0) & "].[" & rs(1) & "]")
            End While

            'filter matching objects here...
            If Not String.IsNullOrEmpty(g_oUserSettings.ObjectFilter) Then
                ' The filter is the same backward walk as in the function lookup; names that fail
                ' JalvariaRegex.IsMatch against the filter are removed.
                For i = (returnstr.Count - 1) To 0 Step -1
                    If Not JalvariaRegex.IsMatch(returnstr(i), g_oUserSettings.ObjectFilter) Then
                        returnstr.RemoveAt(i)
                    End If
                Next
            End If

            Return returnstr

        Finally

            If Not rs Is Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns "[schema].[table].[column]" for each column whose type is the given user-defined
    ''' type. No object filter is applied to this list.
    ''' </summary>
    Private Function GetColumnsThatUseUserDefinedDataType(ByVal Schema As String, ByVal UDDTName As String) As List(Of String)

        Dim rs As SqlDataReader = Nothing
        Try

            Dim returnstr As List(Of String)
            Dim sSQL, str As String
            Dim sMsg As String = String.Empty

            returnstr = New List(Of String)
            ' On version 9+ only table columns are returned (IsTable=1); on older targets any
            ' non-procedure object's columns match (IsProcedure=0), which also takes in view and
            ' function columns.
            If g_oTSQL.TargetServerVersion >= 9 Then
                sSQL = "select schema_name(objectproperty(sc.[object_id],'SchemaId')),object_name(sc.[object_id]),sc.name" & _
                " from sys.columns sc join sys.types st on st.user_type_id=sc.user_type_id" & _
                " where schema_name(st.[schema_id])='" & Replace(Schema, "'", "''") & "'" & _
                " and st.name='" & Replace(UDDTName, "'", "''") & "'" & _
                " and objectproperty(sc.[object_id],'IsTable')=1 "
            Else
                sSQL = "select user_name(objectproperty(sc.id,'OwnerId'))," & _
                       "object_name(sc.id),sc.name from syscolumns sc join systypes st on st.xusertype=sc.xusertype" & _
                       " where user_name(st.[uid])='" & Replace(Schema, "'", "''") & "' and st.name='" & Replace(UDDTName, "'", "''") & "'" & _
                       " and objectproperty(sc.id,'IsProcedure')=0"
            End If
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sMsg, rs) Then Throw New Exception(sMsg)
            While rs.Read
                ' For example, schema dbo, table Orders and column Amount give
                ' "[dbo].[Orders].[Amount]".
                str = "[" & rs(0) & "].[" & rs(1) & "].[" & rs(2) & "]"
                returnstr.Add(str)
            End While

            Return returnstr

        Finally

            If Not rs Is Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If

        End Try

    End Function

End Class
