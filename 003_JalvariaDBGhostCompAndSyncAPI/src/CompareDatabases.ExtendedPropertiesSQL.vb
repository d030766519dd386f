Option Strict Off
Option Explicit On

Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.CompAndSyncAPI.Common


Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Fills SQL_Source and SQL_Target with one query each, for the extended properties of one
    ''' object kind. Each query uses the catalog syntax of that server's major version. GetValues
    ''' adds property_value and BaseType; without it only property names are read. ObjectLevel
    ''' matters only for tables. CSVColumnList and WhereClause are applied to both queries through
    ''' an outer select. An order by is added only when GetValues is False and the column list
    ''' starts with "*".
    ''' </summary>
    Friend Sub GetSQLForExtendedProperties(ByVal GetValues As Boolean, ByRef SQL_Source As String, ByRef SQL_Target As String, ByVal SQLObjectExtProps As ExtendedPropertySQLObject, ByVal ObjectLevel As CompareExtPropLevel, ByVal CSVColumnList As String, ByVal WhereClause As String)

        ' strOrderBy stays empty for enum values that no case handles. In that case nothing is
        ' appended to either query at the end.
        Dim strOrderBy As String = String.Empty
        ' Only the exDEFAULT case assigns these two locals. Every other case writes straight into
        ' the ByRef outputs, so outside that case the locals are never read.
        Dim strSQL_Source As String
        Dim strSQL_Target As String

        ' Enum values not listed here leave SQL_Source and SQL_Target exactly as the caller passed
        ' them. They are still wrapped by the outer select below.
        Select Case SQLObjectExtProps
            'Database
            Case ExtendedPropertySQLObject.exDATABASE
                ' Major version 9 is SQL Server 2005, the first release with
                ' sys.extended_properties. Older servers only have sysproperties.
                If mvarServerTargetMajorVersion >= SQL2005_VN Then
                    ' GetValues chooses between a three-column and a five-column result. The outer
                    ' select later projects CSVColumnList from whichever shape was built, so a
                    ' list that names property_value or BaseType only works when GetValues is
                    ' True.
                    If GetValues Then
                        ' BaseType names the sql_variant base type of the value, so the stored
                        ' type is returned alongside the value itself. class=0 limits rows to
                        ' properties of the database.
                        SQL_Target = "select property_name=[name]," & "property_value=[value]," & "BaseType=convert(sysname,sql_variant_property([value],'BaseType'))" & "from sys.extended_properties where class=0"
                    Else
                        ' The names-only form returns the single column property_name, which is
                        ' also the only key of the order by set for this case.
                        SQL_Target = "select property_name=[name] from sys.extended_properties where class=0"
                    End If
                Else
                    ' Below SQL2005_VN the legacy sysproperties table is read instead, and its
                    ' [type]=0 filter selects the database-level rows just as class=0 does in the
                    ' catalog view.
                    If GetValues Then
                        ' The output names property_name, property_value and BaseType match the
                        ' catalog-view form exactly. Rows from an older and a newer server can
                        ' therefore be matched by column name.
                        SQL_Target = "select property_name=[name]," & "property_value=[value]," & "BaseType=convert(sysname,sql_variant_property([value],'BaseType'))" & "from sysproperties where [type]=0"
                    Else
                        SQL_Target = "select property_name=[name] from sysproperties where [type]=0"
                    End If
                End If

                ' When the major versions are equal, the source reuses the target text. Otherwise
                ' the source query is built from its own version.
                If mvarServerSourceMajorVersion = mvarServerTargetMajorVersion Then
                    ' Copying is enough here because the target text was already built for this
                    ' very version. Example: source and target both at 10 both get the
                    ' sys.extended_properties text.
                    SQL_Source = SQL_Target
                Else
                    ' Example: source 8, target 10. The target already holds the
                    ' sys.extended_properties text, this test fails for 8, and the source gets the
                    ' sysproperties text in the Else branch.
                    If mvarServerSourceMajorVersion >= SQL2005_VN Then
                        If GetValues Then
                            ' The column names must stay identical to the target's catalog-view
                            ' text, because both results go through the same CSVColumnList and are
                            ' compared side by side.
                            SQL_Source = "select property_name=[name]," & "property_value=[value]," & "BaseType=convert(sysname,sql_variant_property([value],'BaseType'))" & " from sys.extended_properties where class=0"
                        Else
                            SQL_Source = "select property_name=[name] from sys.extended_properties where class=0"
                        End If
                    Else
                        If GetValues Then
                            ' This is the legacy value form for a source below SQL2005_VN. It is
                            ' used when the target is on a different major version.
                            SQL_Source = "select property_name=[name]," & "property_value=[value]," & "BaseType=convert(sysname,sql_variant_property([value],'BaseType'))" & "from sysproperties where [type]=0"
                        Else
                            SQL_Source = "select property_name=[name] from sysproperties where [type]=0"
                        End If
                    End If
                End If
                ' Database properties have no schema or object, so only the property name orders
                ' them.
                strOrderBy = " order by property_name "

                'Default
            Case ExtendedPropertySQLObject.exDEFAULT
                ' Unlike the other cases, both syntaxes are built first and then picked per server
                ' below. The two forms must keep the same output column names in the same order.
                If GetValues Then
                    ' The catalog-view form finds the object that owns each property through
                    ' major_id = object_id. The type 'D' filter and the IsDefault test then keep
                    ' only default objects, and the five output columns come out in the fixed
                    ' order schema, object, name, value, type.
                    strSQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & "from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='D'" & " and objectproperty(so.[object_id],'IsDefault')=1"
                    ' user_name(uid) returns the object's owner, which on these servers stands
                    ' where a schema does. The column therefore lines up with schema_name from the
                    ' newer form.
                    strSQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type]='D'" & " and objectproperty(so.id,'IsDefault')=1"
                Else
                    ' This names-only variant uses the same join and filters with property_value
                    ' and BaseType removed, which leaves three columns.
                    strSQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='D'" & " and objectproperty(so.[object_id],'IsDefault')=1"
                    ' This legacy names-only variant joins sysproperties to sysobjects on id and
                    ' takes the schema column from the owner's user name.
                    strSQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type]='D'" & " and objectproperty(so.id,'IsDefault')=1"
                End If

                ' Example: target 10, source 8. The target receives the catalog-view text held in
                ' strSQL_Source, and the test further down gives the source the legacy text held
                ' in strSQL_Target.
                If mvarServerTargetMajorVersion >= SQL2005_VN Then
                    ' Despite the names, strSQL_Source holds the catalog-view form and
                    ' strSQL_Target holds the legacy sysobjects/sysproperties form. Each server
                    ' gets the form that matches its own major version, whichever role it plays.
                    SQL_Target = strSQL_Source
                Else
                    ' A target below SQL2005_VN gets the legacy sysobjects and sysproperties text.
                    SQL_Target = strSQL_Target
                End If

                ' The source's form is chosen from its own version, independently of the target. A
                ' 2005+ source compared with an older target runs the catalog-view query on one
                ' side and the legacy query on the other.
                If mvarServerSourceMajorVersion >= SQL2005_VN Then
                    ' A source at or above SQL2005_VN gets the catalog-view text, whatever form
                    ' the target received.
                    SQL_Source = strSQL_Source
                Else
                    SQL_Source = strSQL_Target
                End If

                ' The ordering keys are the three leading output columns. When the order by is
                ' applied, matching objects on both servers are sorted by the same keys.
                strOrderBy = " order by schema_name,[object_name],property_name "

                'Scalar Function
            Case ExtendedPropertySQLObject.exFUNCTION
                ' Functions follow the same pattern as the database case. The target text comes
                ' from the target's version, and then the source either copies it or builds its
                ' own.
                If mvarServerTargetMajorVersion >= SQL2005_VN Then
                    If GetValues Then
                        ' FN, IF and TF are scalar, inline and multi-statement table functions; FS
                        ' and FT are their CLR counterparts. minor_id=0 drops properties on
                        ' parameters. Properties with this tools-support name are never read for
                        ' functions, procedures, aggregates or sequences, while tables, views,
                        ' defaults, rules and types keep them.
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('FN','IF','TF','FS','FT')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                    Else
                        ' The names-only catalog form keeps the same type list, minor_id filter
                        ' and tools-support exclusion as the value form. Switching GetValues
                        ' changes the columns, not the set of rows.
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('FN','IF','TF','FS','FT')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                    End If
                Else
                    ' The legacy value form for functions returns the same five output names as
                    ' the catalog-view form.
                    If GetValues Then
                        ' The legacy catalog has no CLR types, so only FN, IF and TF appear, and
                        ' smallid=0 does the work of minor_id=0.
                        SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] in ('FN','IF','TF')" & "and ep.smallid=0"
                    Else
                        ' This legacy names-only form has three columns, in step with the catalog
                        ' names-only text.
                        SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] in ('FN','IF','TF')" & "and ep.smallid=0"
                    End If
                End If

                ' The test is on exact major version. Two different versions that are both at or
                ' above SQL2005_VN therefore go through the rebuild below, and for this case they
                ' end up with equivalent text.
                If mvarServerSourceMajorVersion = mvarServerTargetMajorVersion Then
                    SQL_Source = SQL_Target
                Else
                    If mvarServerSourceMajorVersion >= SQL2005_VN Then
                        If GetValues Then
                            ' This is a catalog-view source paired with a target of another major
                            ' version. The column names and filters match the target's catalog
                            ' form, so the outer select treats both alike.
                            SQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & "from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('FN','IF','TF','FS','FT')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                        Else
                            SQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('FN','IF','TF','FS','FT')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                        End If
                    Else
                        If GetValues Then
                            ' This is a legacy source paired with a newer target. It has the same
                            ' three or five output names, but without the CLR function types or
                            ' the tools-support exclusion.
                            SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] in ('FN','IF','TF')" & "and ep.smallid=0"
                        Else
                            SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] in ('FN','IF','TF')" & "and ep.smallid=0"
                        End If
                    End If
                End If
                ' This ordering is added only later, and only for a names-only run whose column
                ' list starts with "*".
                strOrderBy = " order by schema_name,[object_name],property_name "

                'CLR Aggregate
            Case ExtendedPropertySQLObject.exAGGREGATE
                ' Both outputs are reset up front, so on an older target they leave as empty
                ' strings rather than keeping the caller's values.
                SQL_Target = ""
                SQL_Source = ""
                ' strOrderBy is cleared here as well. A target below SQL2005_VN then leaves
                ' nothing to append at the end, even though the outer select still wraps the empty
                ' inner text.
                strOrderBy = ""

                ' CLR aggregates exist only from version 9, so only the target version is tested
                ' and the source reuses the same text.
                If mvarServerTargetMajorVersion >= SQL2005_VN Then
                    ' GetValues only adds the property_value and BaseType columns. The AF type
                    ' filter, minor_id=0 and the tools-support exclusion are the same in both
                    ' forms.
                    If GetValues Then
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('AF')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                    Else
                        ' The names-only aggregate text has three columns: schema_name,
                        ' object_name and property_name.
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('AF')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                    End If
                    SQL_Source = SQL_Target
                    ' The order by is set only inside this branch, so on an older target
                    ' strOrderBy keeps the empty string assigned above.
                    strOrderBy = " order by schema_name,[object_name],property_name "
                Else
                    'Do nothing
                End If

                'Procedure
            Case ExtendedPropertySQLObject.exPROCEDURE
                ' Procedures follow the same target-then-source pattern as functions. Only the
                ' object type list differs.
                If mvarServerTargetMajorVersion >= SQL2005_VN Then
                    If GetValues Then
                        ' P, PC and X cover T-SQL, CLR and extended stored procedures.
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & "from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('P','PC','X')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                    Else
                        ' The names-only procedure text uses the same type list and filters as the
                        ' value form above.
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('P','PC','X')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                    End If
                Else
                    If GetValues Then
                        ' Legacy servers have no PC type, hence only P and X.
                        SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] in ('P','X')" & "and ep.smallid=0"
                    Else
                        ' This legacy names-only form keeps smallid=0 so that only procedure-level
                        ' properties are returned, not parameter ones.
                        SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] in ('P','X')" & "and ep.smallid=0"
                    End If
                End If

                ' With equal versions the source shares the target text, so both servers receive
                ' the same statement apart from the outer wrapping, which is also identical.
                If mvarServerSourceMajorVersion = mvarServerTargetMajorVersion Then
                    SQL_Source = SQL_Target
                Else
                    If mvarServerSourceMajorVersion >= SQL2005_VN Then
                        If GetValues Then
                            ' This catalog-view source text is used when the source is at or above
                            ' SQL2005_VN but on a different major version from the target. It has
                            ' the same output names as the target side.
                            SQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & "from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('P','PC','X')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                        Else
                            SQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]in('P','PC','X')" & "and ep.minor_id=0" & " and ep.[name]!='microsoft_database_tools_support'"
                        End If
                    Else
                        If GetValues Then
                            ' This legacy source text is used when only the source is below
                            ' SQL2005_VN.
                            SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] in ('P','X')" & "and ep.smallid=0"
                        Else
                            SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] in ('P','X')" & "and ep.smallid=0"
                        End If
                    End If
                End If
                ' Sorting by schema, object and then property name groups all properties of one
                ' procedure together.
                strOrderBy = " order by schema_name,[object_name],property_name "

                'Rule
            Case ExtendedPropertySQLObject.exRULE
                ' Rules, like defaults, get no minor_id filter, so every property whose major id
                ' is the object is read.
                If mvarServerTargetMajorVersion >= SQL2005_VN Then
                    ' In the catalog-view form, [type]='R' is the only row filter for rules.
                    If GetValues Then
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & "from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='R'"
                    Else
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='R'"
                    End If
                Else
                    If GetValues Then
                        ' In the legacy rule form the join on id and so.[type]='R' are the only
                        ' conditions, matching the catalog-view form.
                        SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='R'"
                    Else
                        SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='R'"
                    End If
                End If

                ' Equal versions copy the target text. Otherwise each side is built from its own
                ' major version, as in the other object kinds.
                If mvarServerSourceMajorVersion = mvarServerTargetMajorVersion Then
                    SQL_Source = SQL_Target
                Else
                    If mvarServerSourceMajorVersion >= SQL2005_VN Then
                        If GetValues Then
                            SQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & "from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='R'"
                        Else
                            SQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='R'"
                        End If
                    Else
                        If GetValues Then
                            SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='R'"
                        Else
                            SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='R'"
                        End If
                    End If
                End If
                ' Rules sort on the same three keys as defaults, functions and procedures.
                strOrderBy = " order by schema_name,[object_name],property_name "

                'Table
            Case ExtendedPropertySQLObject.exTABLE
                ' Comparelevel1 reads properties on the table itself. Any other level reads
                ' properties on the table's children instead: columns, constraints, triggers and
                ' indexes. The two are never combined in one query.
                If ObjectLevel = CompareExtPropLevel.Comparelevel1 Then
                    'Table
                    If mvarServerTargetMajorVersion >= SQL2005_VN Then
                        ' The query is built in pieces so the optional value columns and the
                        ' version-dependent join and filters land in the right places of one
                        ' statement.
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]"
                        ' The value columns are appended before the from clause. This keeps
                        ' property_name third in both forms, as in the legacy text built in the
                        ' Else branch.
                        If GetValues Then
                            SQL_Target = SQL_Target & ",property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))"
                        End If
                        ' The inner join to sys.objects drops any property whose major_id matches
                        ' no row there. The left join added next can only widen the column set,
                        ' not remove rows.
                        SQL_Target = SQL_Target & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id"
                        ' The left join, together with the isnull tests below, keeps tables that
                        ' have no sys.tables match, because a missing is_filetable or
                        ' temporal_type reads as 0.
                        If (mvarServerTargetMajorVersion >= SQL2012_VN) Then
                            ' The alias st is used only by the filters added later under the same
                            ' version tests. The join and those filters must therefore be added or
                            ' skipped together, since a filter without the join would name an
                            ' unknown alias.
                            SQL_Target = SQL_Target & " left join sys.tables st on st.object_id = so.object_id"
                        End If

                        ' minor_id=0 keeps table-level properties and leaves column properties to
                        ' the child-level query.
                        SQL_Target = SQL_Target & " where so.[type]='U'" & "and ep.minor_id=0"

                        ' FileTables are left out of the comparison on servers at or above
                        ' SQL2012_VN.
                        If (mvarServerTargetMajorVersion >= SQL2012_VN) Then
                            ' Example: a target at SQL2012_VN but below SQL2016_VN gets this
                            ' filetable filter and not the temporal one. A target at SQL2016_VN or
                            ' above gets both.
                            SQL_Target = SQL_Target & " and isnull(st.is_filetable,0) = 0"
                        End If

                        ' temporal_type 1 marks the history table of a system-versioned table, so
                        ' those rows are dropped. Ordinary tables (0) and system-versioned tables
                        ' (2) remain.
                        If (mvarServerTargetMajorVersion >= SQL2016_VN) Then
                            ' Because of the isnull, a table with no sys.tables row reads as
                            ' temporal_type 0 and is kept.
                            SQL_Target = SQL_Target & " and isnull(st.temporal_type,0) <> 1"
                        End If
                    Else
                        ' Legacy servers have no sys.tables, so this branch has neither the
                        ' filetable nor the temporal filter.
                        If GetValues Then
                            SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='U'" & "and ep.smallid=0"
                        Else
                            ' The legacy names-only table-level text keeps smallid=0 so that
                            ' column properties are left to the child query.
                            SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='U'" & "and ep.smallid=0"
                        End If
                    End If

                    ' When both sides share one major version they also share the same filetable
                    ' and temporal filters, so copying the text is exact.
                    If mvarServerSourceMajorVersion = mvarServerTargetMajorVersion Then
                        SQL_Source = SQL_Target
                    Else
                        If mvarServerSourceMajorVersion >= SQL2005_VN Then
                            ' This mirrors the target branch, but every version test uses the
                            ' source's major version, so each server is only asked for columns it
                            ' has.
                            SQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]"
                            If GetValues Then
                                SQL_Source = SQL_Source & ",property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))"
                            End If
                            SQL_Source = SQL_Source & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id"
                            ' Example: source at SQL2016_VN, target at SQL2012_VN. The source
                            ' query carries both isnull filters while the target carries only the
                            ' filetable filter.
                            If (mvarServerSourceMajorVersion >= SQL2012_VN) Then
                                SQL_Source = SQL_Source & " left join sys.tables st on st.object_id = so.object_id"
                            End If

                            ' The same minor_id=0 rule as on the target side keeps child
                            ' properties out of the table-level result.
                            SQL_Source = SQL_Source & " where so.[type]='U'" & "and ep.minor_id=0"

                            If (mvarServerSourceMajorVersion >= SQL2012_VN) Then
                                SQL_Source = SQL_Source & " and isnull(st.is_filetable,0) = 0"
                            End If

                            ' This test uses the source's version, so an older source is never
                            ' asked for temporal_type.
                            If (mvarServerSourceMajorVersion >= SQL2016_VN) Then
                                SQL_Source = SQL_Source & " and isnull(st.temporal_type,0) <> 1"
                            End If
                        Else
                            If GetValues Then
                                ' This legacy source text is used when the target is on another
                                ' major version.
                                SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='U'" & "and ep.smallid=0"
                            Else
                                SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='U'" & "and ep.smallid=0"
                            End If
                        End If
                    End If
                    ' Table-level rows have no child columns, so the sort uses only the three
                    ' object keys.
                    strOrderBy = " order by schema_name,[object_name],property_name "
                Else
                    'All Childs
                    If mvarServerTargetMajorVersion >= SQL2005_VN Then
                        If GetValues Then
                            ' Setting Nothing discards the caller's value, and &= then treats
                            ' Nothing as an empty string. Every UNION ALL branch must return the
                            ' same number of columns in the same order, because the result's
                            ' column names come from this first branch. That is why the index
                            ' branch can select unaliased expressions. Constraint and trigger rows
                            ' report the parent table through object_name of parent_object_id,
                            ' with their own name as child_name, so they sit under the same table
                            ' as its columns.
                            SQL_Target = Nothing
                            'Column
                            SQL_Target &= "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & _
                                    "property_name=ep.[name]," & _
                                    "property_value=ep.[value]," & _
                                    "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))," & _
                                    "child_name=sc.[name]," & _
                                    "child_type = 'COLUMN'" & _
                                    " from sys.extended_properties ep" & _
                                    " join sys.objects so" & " on so.[object_id]=ep.major_id" & _
                                    " join sys.columns sc" & " on sc.[object_id]=so.[object_id]" & _
                                    " and ep.minor_id=sc.column_id" & _
                                    " where so.[type]='U'" & _
                                    "and ep.class=1"
                            'Table and Column Constraints
                            SQL_Target &= " union all" & _
                                    " select schema_name=schema_name(so.schema_id)," & _
                                        "[object_name]=object_name(so.parent_object_id)," & _
                                        "property_name=ep.[name]," & _
                                        "property_value=ep.[value]," & _
                                        "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))," & _
                                        "child_name=so.[name]," & _
                                        "child_type = 'CONSTRAINT'" & _
                                        " from sys.extended_properties ep" & _
                                        " join sys.objects so" & _
                                        " on so.[object_id]=ep.major_id" & _
                                        " where objectproperty(so.[object_id],'IsConstraint')=1"

                            'Triggers
                            If (g_oUserSettings.CheckTriggers = True) Then
                                ' Trigger rows are added only when the CheckTriggers setting is
                                ' on. The same setting governs the source branches, so both sides
                                ' include or omit triggers together.
                                SQL_Target &= " union all" & _
                                        " select schema_name=schema_name(so.schema_id)," & _
                                            "[object_name]=object_name(so.parent_object_id)," & _
                                            "property_name=ep.[name]," & _
                                            "property_value=ep.[value]," & _
                                            "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))," & _
                                            "child_name=so.[name]," & _
                                            "child_type = 'TRIGGER'" & _
                                            " from sys.extended_properties ep" & _
                                            " join sys.objects so" & _
                                            " on so.[object_id]=ep.major_id" & _
                                            " where objectproperty(so.[object_id],'IsTrigger')=1"
                            End If

                            'Index
                            SQL_Target &= " union all" & _
                                    " select schema_name(so.schema_id)," & _
                                        "so.[name]," & _
                                        "ep.[name]," & _
                                        "ep.[value]," & _
                                        "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))," & _
                                        "si.[name]," & _
                                        "'INDEX'" & _
                                        " from sys.extended_properties ep" & _
                                        " join sys.objects so" & _
                                        " on so.[object_id]=ep.major_id" & _
                                        " join sys.indexes si" & _
                                        " on si.[object_id]=so.[object_id]" & _
                                        " and ep.minor_id=si.index_id" & _
                                        " where so.[type]='U'" & _
                                      "and ep.class=7"
                        Else
                            'Column
                            SQL_Target = Nothing
                            ' These are the same branches without property_value and BaseType. All
                            ' five columns must stay in step across every branch.
                            SQL_Target &= "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & _
                                    "property_name=ep.[name]," & _
                                    "child_name=sc.[name]," & _
                                    "child_type = 'COLUMN'" & _
                                    " from sys.extended_properties ep" & _
                                    " join sys.objects so" & " on so.[object_id]=ep.major_id" & _
                                    " join sys.columns sc" & " on sc.[object_id]=so.[object_id]" & _
                                    " and ep.minor_id=sc.column_id" & _
                                    " where so.[type]='U'" & _
                                    "and ep.class=1"
                            'Table and Column Constraints
                            SQL_Target &= " union all" & _
                                    " select schema_name=schema_name(so.schema_id)," & _
                                        "[object_name]=object_name(so.parent_object_id)," & _
                                        "property_name=ep.[name]," & _
                                        "child_name=so.[name]," & _
                                        "child_type = 'CONSTRAINT'" & _
                                        " from sys.extended_properties ep" & _
                                        " join sys.objects so" & _
                                        " on so.[object_id]=ep.major_id" & _
                                        " where objectproperty(so.[object_id],'IsConstraint')=1"

                            'Triggers
                            If (g_oUserSettings.CheckTriggers = True) Then
                                ' This names-only trigger branch returns five columns, in step
                                ' with the column, constraint and index branches of this variant.
                                SQL_Target &= " union all" & _
                                        " select schema_name=schema_name(so.schema_id)," & _
                                            "[object_name]=object_name(so.parent_object_id)," & _
                                            "property_name=ep.[name]," & _
                                            "child_name=so.[name]," & _
                                            "child_type = 'TRIGGER'" & _
                                            " from sys.extended_properties ep" & _
                                            " join sys.objects so" & _
                                            " on so.[object_id]=ep.major_id" & _
                                            " where objectproperty(so.[object_id],'IsTrigger')=1"
                            End If

                            'Index
                            SQL_Target &= " union all" & _
                                    " select schema_name(so.schema_id)," & _
                                        "so.[name]," & _
                                        "ep.[name]," & _
                                        "si.[name]," & _
                                        "'INDEX'" & _
                                        " from sys.extended_properties ep" & _
                                        " join sys.objects so" & _
                                        " on so.[object_id]=ep.major_id" & _
                                        " join sys.indexes si" & _
                                        " on si.[object_id]=so.[object_id]" & _
                                        " and ep.minor_id=si.index_id" & _
                                        " where so.[type]='U'" & _
                                        "and ep.class=7"
                        End If
                    ElseIf GetValues Then
                        ' In the legacy child query, columns join syscolumns on colid = smallid,
                        ' and smallid!=0 drops the table-level row. Constraints and triggers find
                        ' their table through parent_obj. Indexes join sysindexes on indid =
                        ' smallid and take their schema from the owner of ep.id.
                        SQL_Target = Nothing

                        'Column
                        SQL_Target &= "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & _
                                "property_name=ep.[name]," & _
                                "property_value=ep.[value]," & _
                                "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))," & _
                                "child_name=sc.[name]," & _
                                "child_type = 'COLUMN'" & _
                                " from sysproperties ep" & " join sysobjects so" & _
                                " on so.[id]=ep.[id]" & "join syscolumns sc" & " on sc.[id]=ep.[id]" & _
                                " and sc.colid=ep.smallid" & " where so.[type] ='U'" & _
                                "and ep.smallid!=0" & " and ep.[type]=4"

                        'Table and Column Constraints
                        SQL_Target &= " union all" & _
                                " select schema_name=user_name(so.uid)," & _
                                    "[object_name]=object_name(so.parent_obj)," & _
                                    "property_name=ep.[name]," & _
                                    "property_value=ep.[value]," & _
                                    "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))," & _
                                    "child_name=so.[name]," & _
                                    "child_type = 'CONSTRAINT'" & _
                                    " from sysproperties ep" & _
                                    " join sysobjects so" & _
                                    " on so.[id]=ep.[id]" & _
                                    "where objectproperty(so.[id],'IsConstraint')=1"

                        'Triggers
                        If (g_oUserSettings.CheckTriggers = True) Then
                            ' parent_obj!=0 keeps only triggers that belong to a table.
                            SQL_Target &= " union all" & _
                                    " select schema_name=user_name(so.uid)," & _
                                        "[object_name]=object_name(so.parent_obj)," & _
                                        "property_name=ep.[name]," & _
                                        "property_value=ep.[value]," & _
                                        "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))," & _
                                        "child_name=so.[name]," & _
                                        "child_type = 'TRIGGER'" & _
                                        " from sysproperties ep" & _
                                        " join sysobjects so" & _
                                        " on so.[id]=ep.[id]" & _
                                        "where so.[type] ='TR'" & _
                                        "and so.parent_obj!=0"
                        End If

                        'Index
                        SQL_Target &= " union all" & _
                                " select schema_name=user_name(objectproperty(ep.[id],'OwnerId'))," & _
                                    "[object_name]=object_name(ep.[id])," & _
                                    "property_name=ep.[name]," & _
                                    "property_value=ep.[value]," & _
                                    "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))," & _
                                    "child_name=si.[name]," & _
                                    "child_type = 'INDEX'" & _
                                    " from sysproperties ep" & _
                                    " join sysobjects so" & _
                                    " on so.[id]=ep.[id]" & _
                                    "join sysindexes si" & _
                                    " on si.[id]=ep.[id]" & _
                                    " and si.indid=ep.smallid" & _
                                    " where ep.[type]=6"
                    Else
                        'Column
                        SQL_Target = Nothing
                        ' The legacy names-only child query is the same four branches with
                        ' property_value and BaseType left out, so every branch returns five
                        ' columns.
                        SQL_Target &= "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & _
                                "property_name=ep.[name]," & _
                                "child_name=sc.[name]," & _
                                "child_type = 'COLUMN'" & _
                                " from sysproperties ep" & " join sysobjects so" & _
                                " on so.[id]=ep.[id]" & "join syscolumns sc" & " on sc.[id]=ep.[id]" & _
                                " and sc.colid=ep.smallid" & " where so.[type] ='U'" & _
                                "and ep.smallid!=0" & " and ep.[type]=4"

                        'Table and Column Constraints
                        SQL_Target &= " union all" & _
                                " select schema_name=user_name(so.uid)," & _
                                    "[object_name]=object_name(so.parent_obj)," & _
                                    "property_name=ep.[name]," & _
                                    "child_name=so.[name]," & _
                                    "child_type = 'CONSTRAINT'" & _
                                    " from sysproperties ep" & _
                                    " join sysobjects so" & _
                                    " on so.[id]=ep.[id]" & _
                                    "where objectproperty(so.[id],'IsConstraint')=1"

                        'Triggers
                        If (g_oUserSettings.CheckTriggers = True) Then
                            ' Trigger rows are included under the same CheckTriggers test as in
                            ' the value variant, so switching GetValues does not change which
                            ' kinds of child are read.
                            SQL_Target &= " union all" & _
                                    " select schema_name=user_name(so.uid)," & _
                                        "[object_name]=object_name(so.parent_obj)," & _
                                        "property_name=ep.[name]," & _
                                        "child_name=so.[name]," & _
                                        "child_type = 'TRIGGER'" & _
                                        " from sysproperties ep" & _
                                        " join sysobjects so" & _
                                        " on so.[id]=ep.[id]" & _
                                        "where so.[type] ='TR'" & _
                                        "and so.parent_obj!=0"
                        End If

                        'Index
                        SQL_Target &= " union all" & _
                                " select schema_name=user_name(objectproperty(ep.[id],'OwnerId'))," & _
                                    "[object_name]=object_name(ep.[id])," & _
                                    "property_name=ep.[name]," & _
                                    "child_name=si.[name]," & _
                                    "child_type = 'INDEX'" & _
                                    " from sysproperties ep" & _
                                    " join sysobjects so" & _
                                    " on so.[id]=ep.[id]" & _
                                    "join sysindexes si" & _
                                    " on si.[id]=ep.[id]" & _
                                    " and si.indid=ep.smallid" & _
                                    " where ep.[type]=6"
                    End If

                    ' When the versions are equal the source reuses the target text; otherwise the
                    ' source is built below from its own version.
                    If mvarServerSourceMajorVersion = mvarServerTargetMajorVersion Then
                        ' Both sides read the same CheckTriggers setting, so the shared text
                        ' carries the same trigger choice to each server.
                        SQL_Source = SQL_Target
                    Else
                        ' Example: source 8, target 10. The target got the sys.extended_properties
                        ' union above, and the source falls through to the sysproperties union
                        ' further down. Both return the same column names in the same order.
                        If mvarServerSourceMajorVersion >= SQL2005_VN Then
                            ' GetValues decides between the seven-column and five-column union. It
                            ' must match the target side, because the same CSVColumnList is
                            ' projected from both.
                            If GetValues Then
                                SQL_Source = Nothing
                                'Column
                                SQL_Source &= "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & _
                                        "property_name=ep.[name]," & _
                                        "property_value=ep.[value]," & _
                                        "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))," & _
                                        "child_name=sc.[name]," & _
                                        "child_type = 'COLUMN'" & _
                                        " from sys.extended_properties ep" & _
                                        " join sys.objects so" & " on so.[object_id]=ep.major_id" & _
                                        " join sys.columns sc" & " on sc.[object_id]=so.[object_id]" & _
                                        " and ep.minor_id=sc.column_id" & _
                                        " where so.[type]='U'" & _
                                        "and ep.class=1"

                                'Table and Column Constraints
                                SQL_Source &= " union all" & _
                                        " select schema_name=schema_name(so.schema_id)," & _
                                            "[object_name]=object_name(so.parent_object_id)," & _
                                            "property_name=ep.[name]," & _
                                            "property_value=ep.[value]," & _
                                            "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))," & _
                                            "child_name=so.[name]," & _
                                            "child_type = 'CONSTRAINT'" & _
                                            " from sys.extended_properties ep" & _
                                            " join sys.objects so" & _
                                            " on so.[object_id]=ep.major_id" & _
                                            " where objectproperty(so.[object_id],'IsConstraint')=1"

                                'Triggers
                                If (g_oUserSettings.CheckTriggers = True) Then
                                    SQL_Source &= " union all" & _
                                            " select schema_name=schema_name(so.schema_id)," & _
                                                "[object_name]=object_name(so.parent_object_id)," & _
                                                "property_name=ep.[name]," & _
                                                "property_value=ep.[value]," & _
                                                "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))," & _
                                                "child_name=so.[name]," & _
                                                "child_type = 'TRIGGER'" & _
                                                " from sys.extended_properties ep" & _
                                                " join sys.objects so" & _
                                                " on so.[object_id]=ep.major_id" & _
                                                " where objectproperty(so.[object_id],'IsTrigger')=1"
                                End If
                                'Index
                                SQL_Source &= " union all" & _
                                        " select schema_name(so.schema_id)," & _
                                            "so.[name]," & _
                                            "ep.[name]," & _
                                            "ep.[value]," & _
                                            "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))," & _
                                            "si.[name]," & _
                                            "'INDEX'" & _
                                            " from sys.extended_properties ep" & _
                                            " join sys.objects so" & _
                                            " on so.[object_id]=ep.major_id" & _
                                            " join sys.indexes si" & _
                                            " on si.[object_id]=so.[object_id]" & _
                                            " and ep.minor_id=si.index_id" & _
                                            " where so.[type]='U'" & _
                                          "and ep.class=7"
                            Else
                                'Column
                                SQL_Source = Nothing
                                ' This names-only catalog-view child query for the source mirrors
                                ' the target's names-only text branch for branch.
                                SQL_Source &= "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & _
                                        "property_name=ep.[name]," & _
                                        "child_name=sc.[name]," & _
                                        "child_type = 'COLUMN'" & _
                                        " from sys.extended_properties ep" & _
                                        " join sys.objects so" & " on so.[object_id]=ep.major_id" & _
                                        " join sys.columns sc" & " on sc.[object_id]=so.[object_id]" & _
                                        " and ep.minor_id=sc.column_id" & _
                                        " where so.[type]='U'" & _
                                        "and ep.class=1"

                                'Table and Column Constraints
                                SQL_Source &= " union all" & _
                                        " select schema_name=schema_name(so.schema_id)," & _
                                            "[object_name]=object_name(so.parent_object_id)," & _
                                            "property_name=ep.[name]," & _
                                            "child_name=so.[name]," & _
                                            "child_type = 'CONSTRAINT'" & _
                                            " from sys.extended_properties ep" & _
                                            " join sys.objects so" & _
                                            " on so.[object_id]=ep.major_id" & _
                                            " where objectproperty(so.[object_id],'IsConstraint')=1"

                                'Triggers
                                If (g_oUserSettings.CheckTriggers = True) Then
                                    SQL_Source &= " union all" & _
                                            " select schema_name=schema_name(so.schema_id)," & _
                                                "[object_name]=object_name(so.parent_object_id)," & _
                                                "property_name=ep.[name]," & _
                                                "child_name=so.[name]," & _
                                                "child_type = 'TRIGGER'" & _
                                                " from sys.extended_properties ep" & _
                                                " join sys.objects so" & _
                                                " on so.[object_id]=ep.major_id" & _
                                                " where objectproperty(so.[object_id],'IsTrigger')=1"
                                End If

                                'Index
                                SQL_Source &= " union all" & _
                                        " select schema_name(so.schema_id)," & _
                                            "so.[name]," & _
                                            "ep.[name]," & _
                                            "si.[name]," & _
                                            "'INDEX'" & _
                                            " from sys.extended_properties ep" & _
                                            " join sys.objects so" & _
                                            " on so.[object_id]=ep.major_id" & _
                                            " join sys.indexes si" & _
                                            " on si.[object_id]=so.[object_id]" & _
                                            " and ep.minor_id=si.index_id" & _
                                            " where so.[type]='U'" & _
                                            "and ep.class=7"
                            End If
                        ElseIf GetValues Then
                            ' This legacy value variant is used for a source below SQL2005_VN. Its
                            ' column names match the catalog-view variant the newer target
                            ' received.
                            SQL_Source = Nothing

                            'Column
                            SQL_Source &= "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & _
                                    "property_name=ep.[name]," & _
                                    "property_value=ep.[value]," & _
                                    "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))," & _
                                    "child_name=sc.[name]," & _
                                    "child_type = 'COLUMN'" & _
                                    " from sysproperties ep" & " join sysobjects so" & _
                                    " on so.[id]=ep.[id]" & "join syscolumns sc" & " on sc.[id]=ep.[id]" & _
                                    " and sc.colid=ep.smallid" & " where so.[type] ='U'" & _
                                    "and ep.smallid!=0" & " and ep.[type]=4"

                            'Table and Column Constraints
                            SQL_Source &= " union all" & _
                                    " select schema_name=user_name(so.uid)," & _
                                        "[object_name]=object_name(so.parent_obj)," & _
                                        "property_name=ep.[name]," & _
                                        "property_value=ep.[value]," & _
                                        "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))," & _
                                        "child_name=so.[name]," & _
                                        "child_type = 'CONSTRAINT'" & _
                                        " from sysproperties ep" & _
                                        " join sysobjects so" & _
                                        " on so.[id]=ep.[id]" & _
                                        "where objectproperty(so.[id],'IsConstraint')=1"

                            'Triggers 
                            If (g_oUserSettings.CheckTriggers = True) Then
                                SQL_Source &= " union all" & _
                                        " select schema_name=user_name(so.uid)," & _
                                            "[object_name]=object_name(so.parent_obj)," & _
                                            "property_name=ep.[name]," & _
                                            "property_value=ep.[value]," & _
                                            "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))," & _
                                            "child_name=so.[name]," & _
                                            "child_type = 'TRIGGER'" & _
                                            " from sysproperties ep" & _
                                            " join sysobjects so" & _
                                            " on so.[id]=ep.[id]" & _
                                            "where so.[type] ='TR'" & _
                                            "and so.parent_obj!=0"
                            End If

                            'Index
                            SQL_Source &= " union all" & _
                                    " select schema_name=user_name(objectproperty(ep.[id],'OwnerId'))," & _
                                        "[object_name]=object_name(ep.[id])," & _
                                        "property_name=ep.[name]," & _
                                        "property_value=ep.[value]," & _
                                        "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))," & _
                                        "child_name=si.[name]," & _
                                        "child_type = 'INDEX'" & _
                                        " from sysproperties ep" & _
                                        " join sysobjects so" & _
                                        " on so.[id]=ep.[id]" & _
                                        "join sysindexes si" & _
                                        " on si.[id]=ep.[id]" & _
                                        " and si.indid=ep.smallid" & _
                                        " where ep.[type]=6"
                        Else
                            'Column
                            SQL_Source = Nothing
                            ' The legacy names-only child query for the source has the same four
                            ' branches and five columns as the target's legacy text.
                            SQL_Source &= "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & _
                                    "property_name=ep.[name]," & _
                                    "child_name=sc.[name]," & _
                                    "child_type = 'COLUMN'" & _
                                    " from sysproperties ep" & " join sysobjects so" & _
                                    " on so.[id]=ep.[id]" & "join syscolumns sc" & " on sc.[id]=ep.[id]" & _
                                    " and sc.colid=ep.smallid" & " where so.[type] ='U'" & _
                                    "and ep.smallid!=0" & " and ep.[type]=4"

                            'Table and Column Constraints
                            SQL_Source &= " union all" & _
                                    " select schema_name=user_name(so.uid)," & _
                                        "[object_name]=object_name(so.parent_obj)," & _
                                        "property_name=ep.[name]," & _
                                        "child_name=so.[name]," & _
                                        "child_type = 'CONSTRAINT'" & _
                                        " from sysproperties ep" & _
                                        " join sysobjects so" & _
                                        " on so.[id]=ep.[id]" & _
                                        "where objectproperty(so.[id],'IsConstraint')=1"

                            'Triggers
                            If (g_oUserSettings.CheckTriggers = True) Then
                                SQL_Source &= " union all" & _
                                        " select schema_name=user_name(so.uid)," & _
                                            "[object_name]=object_name(so.parent_obj)," & _
                                            "property_name=ep.[name]," & _
                                            "child_name=so.[name]," & _
                                            "child_type = 'TRIGGER'" & _
                                            " from sysproperties ep" & _
                                            " join sysobjects so" & _
                                            " on so.[id]=ep.[id]" & _
                                            "where so.[type] ='TR'" & _
                                            "and so.parent_obj!=0"
                            End If

                            'Index
                            SQL_Source &= " union all" & _
                                    " select schema_name=user_name(objectproperty(ep.[id],'OwnerId'))," & _
                                        "[object_name]=object_name(ep.[id])," & _
                                        "property_name=ep.[name]," & _
                                        "child_name=si.[name]," & _
                                        "child_type = 'INDEX'" & _
                                        " from sysproperties ep" & _
                                        " join sysobjects so" & _
                                        " on so.[id]=ep.[id]" & _
                                        "join sysindexes si" & _
                                        " on si.[id]=ep.[id]" & _
                                        " and si.indid=ep.smallid" & _
                                        " where ep.[type]=6"
                        End If
                    End If

                    ' child_name and child_type are part of the sort, so the properties of each
                    ' child of one table stay together and in a stable order.
                    strOrderBy = " order by schema_name,[object_name],child_name,child_type,property_name "
                End If

                'User defined data type
            Case ExtendedPropertySQLObject.exUDDT
                ' Types are reached through sys.types, because the major_id of these rows is
                ' matched to user_type_id. schema_name and object_name therefore come from st, not
                ' from an object row.
                If mvarServerTargetMajorVersion >= SQL2005_VN Then
                    If GetValues Then
                        ' Class 6 rows belong to types. The join on user_type_id supplies the
                        ' type's schema and name.
                        SQL_Target = "select schema_name=schema_name(st.schema_id)," & "[object_name]=st.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sys.extended_properties ep" & " join sys.types st" & " on st.user_type_id=ep.major_id" & " where ep.class=6"
                    Else
                        ' The names-only type text uses the same class=6 filter, so both modes
                        ' select the same rows.
                        SQL_Target = "select schema_name=schema_name(st.schema_id)," & "[object_name]=st.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.types st" & " on st.user_type_id=ep.major_id" & " where ep.class=6"
                    End If
                Else
                    If GetValues Then
                        ' The legacy form matches types on usertype = smallid for rows whose
                        ' ep.type is 1.
                        SQL_Target = "select schema_name=user_name(st.uid)," & "[object_name]=st.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join systypes st" & " on st.usertype=ep.[smallid]" & "where ep.[type]=1"
                    Else
                        ' The legacy names-only type text joins systypes on usertype = smallid.
                        SQL_Target = "select schema_name=user_name(st.uid)," & "[object_name]=st.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join systypes st" & " on st.usertype=ep.[smallid]" & "where ep.[type]=1"
                    End If
                End If

                ' The source follows the same copy-or-rebuild rule as the other object kinds.
                If mvarServerSourceMajorVersion = mvarServerTargetMajorVersion Then
                    SQL_Source = SQL_Target
                Else
                    If mvarServerSourceMajorVersion >= SQL2005_VN Then
                        If GetValues Then
                            SQL_Source = "select schema_name=schema_name(st.schema_id)," & "[object_name]=st.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sys.extended_properties ep" & " join sys.types st" & " on st.user_type_id=ep.major_id" & " where ep.class=6"
                        Else
                            SQL_Source = "select schema_name=schema_name(st.schema_id)," & "[object_name]=st.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.types st" & " on st.user_type_id=ep.major_id" & " where ep.class=6"
                        End If
                    Else
                        If GetValues Then
                            SQL_Source = "select schema_name=user_name(st.uid)," & "[object_name]=st.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join systypes st" & " on st.usertype=ep.[smallid]" & "where ep.[type]=1"
                        Else
                            SQL_Source = "select schema_name=user_name(st.uid)," & "[object_name]=st.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join systypes st" & " on st.usertype=ep.[smallid]" & "where ep.[type]=1"
                        End If
                    End If
                End If
                ' Types sort on schema, type name and property name.
                strOrderBy = " order by schema_name,[object_name],property_name "

                'Sequence
            Case ExtendedPropertySQLObject.exSEQUENCE
                ' Both outputs are reset so that below the version threshold they leave as empty
                ' strings.
                SQL_Target = ""
                SQL_Source = ""
                strOrderBy = ""

                ' Sequences are read only when the target is at or above SQL2012_VN, and the
                ' source reuses the same text.
                If mvarServerTargetMajorVersion >= SQL2012_VN Then
                    ' Sequences are read from sys.sequences, so no object type filter is needed,
                    ' and minor_id is not filtered in this case.
                    If GetValues Then
                        ' is_ms_shipped=0 leaves out sequences shipped with the server itself.
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & "from sys.extended_properties ep" & " join sys.sequences so" & " on so.[object_id]=ep.major_id" & " where ep.[name]!='microsoft_database_tools_support' and so.is_ms_shipped=0"
                    Else
                        ' The names-only sequence text has the same join and filters as the value
                        ' form, with three columns.
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & "from sys.extended_properties ep" & " join sys.sequences so" & " on so.[object_id]=ep.major_id" & " where ep.[name]!='microsoft_database_tools_support' and so.is_ms_shipped=0"
                    End If
                    ' A source below SQL2012_VN still receives this text, since only the target's
                    ' version was tested.
                    SQL_Source = SQL_Target
                    strOrderBy = " order by schema_name,[object_name],property_name "
                Else
                    'Do nothing
                End If

                'View
            Case ExtendedPropertySQLObject.exVIEW
                ' Views follow the same target-then-source pattern. On legacy servers smallid=0
                ' does the job of minor_id=0.
                If mvarServerTargetMajorVersion >= SQL2005_VN Then
                    If GetValues Then
                        ' minor_id=0 leaves out properties on view columns.
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & "from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='V'" & "and ep.minor_id=0"
                    Else
                        SQL_Target = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='V'" & "and ep.minor_id=0"
                    End If
                Else
                    If GetValues Then
                        ' The legacy view text returns the same output names as the catalog-view
                        ' text.
                        SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='V'" & "and ep.smallid=0"
                    Else
                        SQL_Target = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='V'" & "and ep.smallid=0"
                    End If
                End If

                ' Equal major versions share one text. Otherwise the source is built from its own
                ' version below.
                If mvarServerSourceMajorVersion = mvarServerTargetMajorVersion Then
                    SQL_Source = SQL_Target
                Else
                    If mvarServerSourceMajorVersion >= SQL2005_VN Then
                        If GetValues Then
                            SQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.value,'BaseType'))" & "from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='V'" & "and ep.minor_id=0"
                        Else
                            SQL_Source = "select schema_name=schema_name(so.schema_id)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sys.extended_properties ep" & " join sys.objects so" & " on so.[object_id]=ep.major_id" & " where [type]='V'" & "and ep.minor_id=0"
                        End If
                    Else
                        If GetValues Then
                            SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]," & "property_value=ep.[value]," & "BaseType=convert(sysname,sql_variant_property(ep.[value],'BaseType'))" & "from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='V'" & "and ep.smallid=0"
                        Else
                            SQL_Source = "select schema_name=user_name(so.uid)," & "[object_name]=so.[name]," & "property_name=ep.[name]" & " from sysproperties ep" & " join sysobjects so" & " on so.[id]=ep.[id]" & "where so.[type] ='V'" & "and ep.smallid=0"
                        End If
                    End If
                End If
                ' Views sort on the same three keys as the other object-level cases.
                strOrderBy = " order by schema_name,[object_name],property_name "

        End Select

        ' The built query becomes derived table r. CSVColumnList and WhereClause must use the
        ' derived column names the chosen case produces: schema_name, object_name, property_name,
        ' property_value, BaseType, child_name and child_type. WhereClause is appended raw after
        ' "r ", so it must be empty or a complete clause starting with "where". Both strings go in
        ' without any quoting.
        SQL_Target = "select " & CSVColumnList & " from (" & SQL_Target & ")r " & WhereClause
        ' The source is wrapped the same way, so both result sets have the same shape and can be
        ' matched row for row.
        SQL_Source = "select " & CSVColumnList & " from (" & SQL_Source & ")r " & WhereClause

        ' Ordering is added only for the names-only query.
        If GetValues = False Then
            ' Under Option Strict Off the length converts to Boolean, so an empty or Nothing list
            ' skips the block. This check also keeps Asc from being called on an empty string,
            ' which would throw.
            If Len(CSVColumnList) Then
                ' Asc returns the code of the first character, and 42 is "*". The order by is
                ' therefore added only when the column list starts with a star. With any other
                ' list, or whenever GetValues is True, rows come back in no guaranteed order.
                If Asc(CSVColumnList) = 42 Then
                    ' Example: CSVColumnList "*", GetValues False and the database case give
                    ' "select * from (...)r " followed by the WhereClause and then " order by
                    ' property_name ". The WhereClause therefore must not carry its own order by.
                    SQL_Target = SQL_Target & strOrderBy
                    ' The source is sorted by the same keys as the target, so when this is reached
                    ' both result sets come back in the same order.
                    SQL_Source = SQL_Source & strOrderBy
                End If
            End If
        End If

    End Sub

End Class
