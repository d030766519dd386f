' Reads the user-defined data types of one server's database into a dictionary keyed by bracketed
' schema and type name, and can narrow the read to a single type. The type rows come first, from a
' query chosen by server version. Only when some row is a table type do further queries run: they
' flag computed columns, build a CREATE-style definition from the type's columns, and append its
' keys and check constraints to that definition. Every step builds its keys the same way,
' lowercased unless mvarDBIsCaseSensitive, so that later results find the entry made by the first
' query.
Imports Jalvaria.DBGhost.Features.Microsoft
Imports System.Data.SqlClient
Imports System.Text

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Server picks the source or target connection and version. Schema and DataTypeName filter to
    ''' one type only when both are non-empty. A failed query raises an Exception carrying the
    ''' server's error text, and there is no Catch, so it reaches the caller. The reader is closed
    ''' in Finally either way.
    ''' </summary>
    Private Function GetUserDefinedDataTypeMetaData(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal DataTypeName As String) As Dictionary(Of String, CompAndSync.UserDefinedDataTypeProperties)

        ' Starts as Nothing so the Finally block can test it even when the first query fails
        ' before a reader is assigned.
        Dim dbReader As SqlDataReader = Nothing
        Dim SQLSRVERR As String
        ' Set only when a type row reports is_table_type. It gates every query after the first, so
        ' servers without table types run just one query.
        Dim TableTypesFound As Boolean

        Try

            ' The version of the chosen side decides which catalog views and columns the query may
            ' use.
            Dim SQLServerVersion As Integer = CInt(IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion))

            ' is_table_type is read only above SQL2005_VN. At exactly SQL2005_VN it is the
            ' constant 0, so table types are never found there. Left joins keep types that have no
            ' owner, base type, default, rule or assembly, and those arrive as nulls.
            Dim UserTypeSQL As String = CStr("select [schema]=schema_name(st1.[schema_id]),st1.[name],system_name=st2.[name],[owner]=dp.name,st1.max_length,st1.precision,st1.scale,st1.collation_name,st1.is_nullable,st1.is_assembly_type,[default_schema]=schema_name(objectproperty(st1.default_object_id,'SchemaId')),default_name=object_name(st1.default_object_id),rule_schema=schema_name(objectproperty(st1.rule_object_id,'SchemaId')),rule_name=object_name(st1.rule_object_id),assembly_name=ass.[name],sa.assembly_class" & IIf(SQLServerVersion > SQL2005_VN, ",st1.is_table_type", ",is_table_type=0") & _
                    " from sys.types st1 left join sys.types st2 on st2.system_type_id=st1.system_type_id and st2.is_user_defined=0 and st2.system_type_id=st2.user_type_id" & _
                    " left join sys.database_principals dp on dp.principal_id=st1.principal_id left join sys.assembly_types sa on sa.user_type_id=st1.user_type_id" & _
                    " left join sys.assemblies ass on ass.assembly_id=sa.assembly_id where st1.is_user_defined=1")

            Dim UddtType As New Dictionary(Of String, CompAndSync.UserDefinedDataTypeProperties)
            Dim Props As CompAndSync.UserDefinedDataTypeProperties
            Dim KeyString As String
            SQLSRVERR = String.Empty

            ' Below SQL2005_VN the legacy systypes view is used, with columns aliased to the same
            ' names so one read loop serves both queries. Owner and assembly values are null, and
            ' is_table_type is 0. Both queries end in a WHERE clause, so the filter below is
            ' appended with "and".
            Dim sql As New StringBuilder(IIf(SQLServerVersion >= SQL2005_VN, UserTypeSQL, "select [schema]=user_name(st1.uid),st1.[name],system_name=st2.[name],[owner]=null,max_length=st1.length,[precision]=st1.xprec,scale=st1.xscale,collation_name=st1.collation,is_nullable=st1.allownulls,is_assembly_type=0,[default_schema]=user_name(objectproperty(st1.tdefault,'OwnerId')),default_name=object_name(st1.tdefault),rule_schema=user_name(objectproperty(st1.domain,'OwnerId')),rule_name=object_name(st1.domain),assembly_name=null,assembly_class=null,is_table_type=0 from systypes st1 join systypes st2 on st1.xtype=st2.xusertype where st1.xtype<>st1.xusertype and st1.xusertype=st1.usertype").ToString)

            ' The filter applies only when both values are given; otherwise all user types are
            ' read, sorted by schema then name. Single quotes are doubled so a name such as O'Neil
            ' stays inside the string literal.
            If (Not String.IsNullOrEmpty(Schema) And Not String.IsNullOrEmpty(DataTypeName)) Then
                If (SQLServerVersion < SQL2005_VN) Then
                    sql.Append(" and user_name(st1.uid)='" & Schema.Replace("'", "''") & "' and st1.[name]='" & DataTypeName.Replace("'", "''") & "'")
                Else
                    sql.Append(" and schema_name(st1.[schema_id])='" & Schema.Replace("'", "''") & "' and st1.[name]='" & DataTypeName.Replace("'", "''") & "'")
                End If
            Else
                sql.Append(" order by 1,2")
            End If
            ' ExecuteWithRs reports failure through its return value and fills SQLSRVERR, which
            ' becomes the exception message.
            If (mvarTSQL.ExecuteWithRs(Server, sql.ToString, SQLSRVERR, dbReader) = False) Then Throw New Exception(SQLSRVERR)

            Do While dbReader.Read

                ' Each nullable text column is mapped to String.Empty, so later comparisons never
                ' meet DBNull.
                If (IsDBNull(dbReader("assembly_class"))) Then
                    Props.assembly_class = String.Empty
                Else
                    Props.assembly_class = CStr(dbReader("assembly_class"))
                End If

                If (IsDBNull(dbReader("assembly_name"))) Then
                    Props.assembly_name = String.Empty
                Else
                    Props.assembly_name = CStr(dbReader("assembly_name"))
                End If

                If (IsDBNull(dbReader("collation_name"))) Then
                    Props.collation_name = String.Empty
                Else
                    Props.collation_name = CStr(dbReader("collation_name"))
                End If

                If (IsDBNull(dbReader("default_name"))) Then
                    Props.default_name = String.Empty
                Else
                    Props.default_name = CStr(dbReader("default_name"))
                End If

                If (IsDBNull(dbReader("default_schema"))) Then
                    Props.default_schema = String.Empty
                Else
                    Props.default_schema = CStr(dbReader("default_schema"))
                End If

                ' These columns are read without a DBNull check, so both queries must return
                ' non-null values for them.
                Props.is_assembly_type = CBool(dbReader("is_assembly_type"))
                Props.is_nullable = CBool(dbReader("is_nullable"))
                Props.max_length = CInt(dbReader("max_length"))
                Props.name = CStr(dbReader("name"))

                If (IsDBNull(dbReader("owner"))) Then
                    Props.owner = String.Empty
                Else
                    Props.owner = CStr(dbReader("owner"))
                End If

                Props.precision = CInt(dbReader("precision"))

                If (IsDBNull(dbReader("rule_name"))) Then
                    Props.rule_name = String.Empty
                Else
                    Props.rule_name = CStr(dbReader("rule_name"))
                End If

                If (IsDBNull(dbReader("rule_schema"))) Then
                    Props.rule_schema = String.Empty
                Else
                    Props.rule_schema = CStr(dbReader("rule_schema"))
                End If

                Props.scale = CInt(dbReader("scale"))
                Props.schema = CStr(dbReader("schema"))
                If (IsDBNull(dbReader("system_name"))) Then
                    Props.system_name = String.Empty
                Else
                    Props.system_name = CStr(dbReader("system_name"))
                End If
                ' A new list is made for every row so that stored entries never share one list
                ' instance.
                Props.extended_properties = New List(Of String)

                'SQL2008 only
                Props.is_table_type = CBool(dbReader("is_table_type"))
                ' Any single table type is enough to run the table-type queries for the whole
                ' result.
                If (Props.is_table_type) Then TableTypesFound = True
                ' Starts empty. It is filled later only for table types that return column rows.
                Props.table_type_syntax = String.Empty

                ' Example: schema Sales and name Phone give "[Sales].[Phone]" when case-sensitive,
                ' and "[sales].[phone]" otherwise.
                If (mvarDBIsCaseSensitive) Then
                    KeyString = "[" & dbReader("schema") & "].[" & dbReader("name") & "]"
                Else
                    KeyString = ("[" & dbReader("schema") & "].[" & dbReader("name") & "]").ToString.ToLowerInvariant
                End If

                ' Props is a structure, since its fields are set without New. Add stores a copy,
                ' so reusing Props on the next row leaves this entry intact. Add throws if the
                ' same key occurs twice.
                UddtType.Add(KeyString, Props)

            Loop

            ' The reader must be closed before dbReader is reused for the next query.
            dbReader.Close()

            'SQL2008
            If (TableTypesFound) Then

                Dim SQLString As String

                ' Setting Length to 0 clears the builder so the same StringBuilder can hold the
                ' next query.
                sql.Length = 0

                'determine if any colums in any of the table types have computed columns that have indexes on them
                sql.Append("select [schema]=schema_name(tt.[schema_id]),tt.[name] from sys.table_types tt join (select distinct [object_id] from sys.computed_columns) cc on cc.[object_id] = tt.type_table_object_id")
                ' This filter matches the one applied to the type query, so only keys already in
                ' UddtType can come back.
                If (Not String.IsNullOrEmpty(Schema) And Not String.IsNullOrEmpty(DataTypeName)) Then
                    sql.Append(" where schema_name(tt.[schema_id])='" & Schema.Replace("'", "''") & "' and tt.[name]='" & DataTypeName.Replace("'", "''") & "'")
                End If

                If (mvarTSQL.ExecuteWithRs(Server, sql.ToString, SQLSRVERR, dbReader) = False) Then Throw New Exception(SQLSRVERR)

                Do While dbReader.Read

                    If (mvarDBIsCaseSensitive) Then
                        KeyString = "[" & dbReader("schema") & "].[" & dbReader("name") & "]"
                    Else
                        KeyString = ("[" & dbReader("schema") & "].[" & dbReader("name") & "]").ToString.ToLowerInvariant
                    End If

                    ' The dictionary holds copies, so the entry is read out, changed and written
                    ' back. Rows for types not in UddtType are ignored.
                    If (UddtType.ContainsKey(KeyString)) Then
                        Props = UddtType.Item(KeyString)
                        Props.has_index_on_computed_column = True
                        UddtType(KeyString) = Props
                    End If

                Loop

                dbReader.Close()

                ' Maps a table-type key to its columns, each keyed by column name.
                Dim Tables As New Dictionary(Of String, Dictionary(Of String, CompAndSync.ColumnProperties))
                Dim TableColumnKeyString As String
                Dim ColumnObject As CompAndSync.ColumnProperties
                Dim ColumnList As Microsoft.VisualBasic.Collection
                Dim TableSchema As String
                Dim TableName As String

                ' The column query is built by GetTableTypeMetaDataSQL with the same server and
                ' filter.
                SQLString = GetTableTypeMetaDataSQL(Server, Schema, DataTypeName)

                If (mvarTSQL.ExecuteWithRs(Server, SQLString, SQLSRVERR, dbReader) = False) Then Throw New Exception(SQLSRVERR)

                Do While dbReader.Read

                    ' ColumnObject is reused across rows, so every field used later is assigned on
                    ' each row to avoid carrying values from the previous column.
                    ColumnObject.is_uddt_column = True

                    If (IsDBNull(dbReader("cc_def"))) Then
                        ColumnObject.cc_def = String.Empty
                    Else
                        ColumnObject.cc_def = CStr(dbReader("cc_def"))
                    End If

                    If (IsDBNull(dbReader("collation_name"))) Then
                        ColumnObject.collation_name = String.Empty
                    Else
                        ColumnObject.collation_name = CStr(dbReader("collation_name"))
                    End If

                    ColumnObject.data_type = CStr(dbReader("data_type"))
                    If (IsDBNull(dbReader("data_type_based_on"))) Then
                        ColumnObject.data_type_based_on = String.Empty
                    Else
                        ColumnObject.data_type_based_on = CStr(dbReader("data_type_based_on"))
                    End If

                    ColumnObject.data_type_schema = CStr(dbReader("data_type_schema"))

                    If (IsDBNull(dbReader("default_def"))) Then
                        ColumnObject.default_def = String.Empty
                    Else
                        ColumnObject.default_def = CStr(dbReader("default_def"))
                    End If


                    ' Defaults and rules are not read for table-type columns and are always left
                    ' empty here, as data_type_has_default is always False.
                    ColumnObject.default_name = String.Empty
                    ColumnObject.default_schema = String.Empty

                    ' A null identity seed or increment, as for non-identity columns, becomes 0.
                    If (IsDBNull(dbReader("ident_incr"))) Then
                        ColumnObject.ident_incr = 0
                    Else
                        ColumnObject.ident_incr = CLng(dbReader("ident_incr"))
                    End If

                    If (IsDBNull(dbReader("ident_seed"))) Then
                        ColumnObject.ident_seed = 0
                    Else
                        ColumnObject.ident_seed = CLng(dbReader("ident_seed"))
                    End If

                    ColumnObject.is_computed = CBool(dbReader("is_computed"))

                    If (IsDBNull(dbReader("is_default_cnst"))) Then
                        ColumnObject.is_default_cnst = False
                    Else
                        ColumnObject.is_default_cnst = CBool(dbReader("is_default_cnst"))
                    End If

                    ColumnObject.is_identity = CBool(dbReader("is_identity"))
                    ColumnObject.is_nullable = CBool(dbReader("is_nullable"))

                    If (IsDBNull(dbReader("is_persisted"))) Then
                        ColumnObject.is_persisted = False
                    Else
                        ColumnObject.is_persisted = CBool(dbReader("is_persisted"))
                    End If

                    ColumnObject.id_not_for_repl = False 'does nothing in SQL2008 (see comments in script to return columns within tables
                    ColumnObject.is_rowguidcol = CBool(dbReader("is_rowguidcol"))
                    ColumnObject.is_user_defined = CBool(dbReader("is_user_defined"))
                    ColumnObject.max_length = CInt(dbReader("max_length"))
                    ColumnObject.name = CStr(dbReader("name"))

                    If (IsDBNull(dbReader("precision"))) Then
                        ColumnObject.precision = 0
                    Else
                        ColumnObject.precision = CInt(dbReader("precision"))
                    End If

                    ColumnObject.rule_name = String.Empty
                    ColumnObject.rule_schema = String.Empty

                    If (IsDBNull(dbReader("scale"))) Then
                        ColumnObject.scale = 0
                    Else
                        ColumnObject.scale = CInt(dbReader("scale"))
                    End If

                    ColumnObject.schema = CStr(dbReader("schema"))
                    ColumnObject.tblname = CStr(dbReader("tblname"))

                    If (IsDBNull(dbReader("xml_collection_name"))) Then
                        ColumnObject.xml_collection_name = String.Empty
                    Else
                        ColumnObject.xml_collection_name = CStr(dbReader("xml_collection_name"))
                    End If

                    If (IsDBNull(dbReader("xml_collection_schema"))) Then
                        ColumnObject.xml_collection_schema = String.Empty
                    Else
                        ColumnObject.xml_collection_schema = CStr(dbReader("xml_collection_schema"))
                    End If

                    If (IsDBNull(dbReader("uses_ansi_trim"))) Then
                        ColumnObject.uses_ansi_trim = False
                    Else
                        ColumnObject.uses_ansi_trim = CBool(dbReader("uses_ansi_trim"))
                    End If

                    ColumnObject.data_type_has_default = False
                    ' column_id is kept as ordinal_position, so the column's position is still
                    ' known once it sits in a name-keyed dictionary.
                    ColumnObject.ordinal_position = CInt(dbReader("column_id"))

                    ' Built from the table-type name in tblname with the same casing rule as the
                    ' UddtType keys, so the lookup below can match.
                    If (mvarDBIsCaseSensitive) Then
                        TableColumnKeyString = "[" & dbReader("schema") & "].[" & dbReader("tblname") & "]"
                    Else
                        TableColumnKeyString = ("[" & dbReader("schema") & "].[" & dbReader("tblname") & "]").ToString.ToLowerInvariant
                    End If

                    If (Not Tables.ContainsKey(TableColumnKeyString)) Then
                        Tables.Add(TableColumnKeyString, New Dictionary(Of String, CompAndSync.ColumnProperties))
                    End If

                    ' Add throws if one table type returns the same column name twice.
                    Tables(TableColumnKeyString).Add(ColumnObject.name, ColumnObject)

                Loop

                dbReader.Close()

                'add table definitions
                For Each TableColumns As KeyValuePair(Of String, Dictionary(Of String, CompAndSync.ColumnProperties)) In Tables

                    ' A fresh Collection per table type keeps columns from building up across
                    ' types.
                    ColumnList = New Collection
                    TableSchema = String.Empty
                    TableName = String.Empty

                    For Each ColumnDefinition As KeyValuePair(Of String, CompAndSync.ColumnProperties) In TableColumns.Value

                        ColumnList.Add(ColumnDefinition.Value)

                        ' Schema and name come from the first column, in their original casing,
                        ' which the lowercased dictionary key may have lost.
                        If (String.IsNullOrEmpty(TableSchema)) Then
                            TableSchema = ColumnDefinition.Value.schema
                        End If

                        If (String.IsNullOrEmpty(TableName)) Then
                            TableName = ColumnDefinition.Value.tblname
                        End If

                    Next

                    ' Only table types present in UddtType receive a definition. Others are built
                    ' and dropped.
                    If (UddtType.ContainsKey(TableColumns.Key)) Then
                        Props = UddtType.Item(TableColumns.Key)
                        Props.table_type_syntax = GetCreateTableTypeSQL(ColumnList, TableSchema, TableName)
                        UddtType(TableColumns.Key) = Props
                    End If

                Next

                ' Maps a table-type key to its keys and indexes, each keyed by index name.
                Dim Keys As New Dictionary(Of String, Dictionary(Of String, CompAndSync.IndexProperties))
                Dim KeyHasBeenProcessed As Boolean
                Dim IndexObject As CompAndSync.IndexProperties
                Dim KeyTableKeyString As String
                Dim KeyName As String

                sql.Length = 0

                ' Each row is one column of one index, so an index with three columns arrives as
                ' three rows.
                sql.Append("select [schema]=schema_name(tt.[schema_id]),table_type_name=tt.name,key_name=si.name,index_type=si.[type]")
                sql.Append(",[col_name]=sc.name,ic.is_descending_key,si.is_primary_key,si.[ignore_dup_key],is_clustered=case when si.[type]=1 then 1 else 0 end")
                sql.Append(" from sys.indexes si join sys.table_types tt on tt.type_table_object_id=si.[object_id]")
                sql.Append(" join sys.index_columns ic on ic.[object_id]=si.[object_id] and ic.index_id=si.index_id")
                sql.Append(" join sys.columns sc on sc.[object_id]=si.[object_id] and sc.column_id=ic.column_id")

                If (Not String.IsNullOrEmpty(Schema) And Not String.IsNullOrEmpty(DataTypeName)) Then
                    sql.Append(" where schema_name(tt.[schema_id])='" & Schema.Replace("'", "''") & "' and tt.[name]='" & DataTypeName.Replace("'", "''") & "'")
                End If

                ' The clustered index sorts first and each index's columns follow key_ordinal, so
                ' appending rows in order builds column lists in index order.
                sql.Append(" order by [schema],table_type_name,is_clustered desc,key_name,ic.key_ordinal")

                If (mvarTSQL.ExecuteWithRs(Server, sql.ToString, SQLSRVERR, dbReader) = False) Then Throw New Exception(SQLSRVERR)

                Do While dbReader.Read

                    If (mvarDBIsCaseSensitive) Then
                        KeyTableKeyString = "[" & dbReader("schema") & "].[" & dbReader("table_type_name") & "]"
                    Else
                        KeyTableKeyString = ("[" & dbReader("schema") & "].[" & dbReader("table_type_name") & "]").ToLowerInvariant
                    End If

                    KeyName = CStr(dbReader("key_name"))

                    If (Not Keys.ContainsKey(KeyTableKeyString)) Then
                        Keys.Add(KeyTableKeyString, New Dictionary(Of String, CompAndSync.IndexProperties))
                    End If

                    ' On a later row of the same index the stored copy is fetched. Its
                    ' StringBuilders are the same objects, so appends reach the stored entry.
                    If (Keys(KeyTableKeyString).ContainsKey(KeyName)) Then
                        KeyHasBeenProcessed = True
                        IndexObject = Keys(KeyTableKeyString)(KeyName)
                    Else
                        KeyHasBeenProcessed = False
                        ' Resetting to Nothing clears every field, so no builder or list from the
                        ' previous index carries into the new one.
                        IndexObject = Nothing
                        IndexObject.columns = New StringBuilder
                        IndexObject.partitioning_columns = New StringBuilder
                        IndexObject.included_columns = New StringBuilder
                        IndexObject.column_list = New List(Of String)
                        IndexObject.extended_properties = New List(Of String)
                    End If

                    ' These values are the same on every row of one index, so overwriting them on
                    ' each row is harmless.
                    IndexObject.ignore_dup_key = CBool(dbReader("ignore_dup_key"))
                    IndexObject.index_type = CType(CInt(dbReader("index_type")), CompAndSync.IndexType)
                    IndexObject.is_primary_key = CBool(dbReader("is_primary_key"))
                    IndexObject.name = CStr(dbReader("key_name"))
                    IndexObject.schema = CStr(dbReader("schema"))
                    IndexObject.table_view_name = CStr(dbReader("table_type_name"))

                    ' Example: columns a ascending then b descending give "[a] ASC,[b] DESC".
                    If (IndexObject.columns.Length <> 0) Then IndexObject.columns.Append(",")
                    IndexObject.columns.Append("[" & dbReader("col_name") & "]")

                    If (CBool(dbReader("is_descending_key"))) Then
                        IndexObject.columns.Append(" DESC")
                    Else
                        IndexObject.columns.Append(" ASC")
                    End If

                    ' The copy is written back for an existing index, or added for a new one.
                    If (KeyHasBeenProcessed) Then
                        Keys(KeyTableKeyString)(KeyName) = IndexObject
                    Else
                        Keys(KeyTableKeyString).Add(KeyName, IndexObject)
                    End If


                Loop

                dbReader.Close()

                ' Appends one definition per key or index to its table type's CREATE text, after
                ' the column definitions.
                For Each TableIndexes As KeyValuePair(Of String, Dictionary(Of String, CompAndSync.IndexProperties)) In Keys

                    For Each KeyDef As KeyValuePair(Of String, CompAndSync.IndexProperties) In TableIndexes.Value

                        If (UddtType.ContainsKey(TableIndexes.Key)) Then
                            Props = UddtType.Item(TableIndexes.Key)
                            ' Drops the last three characters and adds a comma, so a new member
                            ' goes before a fresh closing parenthesis. This relies on the text
                            ' ending in a three-character tail such as Environment.NewLine plus
                            ' ")" where NewLine is CR LF.
                            SQLString = Props.table_type_syntax.Substring(0, Props.table_type_syntax.Length - 3) + ","
                            Props.table_type_syntax = SQLString & Environment.NewLine & GetTableTypePKandUQDefinition(KeyDef.Value) & ")"
                            UddtType(TableIndexes.Key) = Props
                        End If

                    Next

                Next

                'check constraints
                sql.Length = 0
                ' Reads the CHECK constraints on the tables behind the table types, with the same
                ' optional filter.
                sql.Append("select [schema]=schema_name(tt.[schema_id]),tt.name,s.[definition]")
                sql.Append(" from sys.check_constraints s join sys.table_types tt on tt.type_table_object_id=s.parent_object_id")
                If (Not String.IsNullOrEmpty(Schema) And Not String.IsNullOrEmpty(DataTypeName)) Then
                    sql.Append(" where schema_name(tt.[schema_id])='" & Schema.Replace("'", "''") & "' and tt.[name]='" & DataTypeName.Replace("'", "''") & "'")
                End If
                ' Sorting by constraint name gives a repeatable order, so two databases with the
                ' same constraints produce the same text.
                sql.Append(" order by 1,2,s.[name]")

                If (mvarTSQL.ExecuteWithRs(Server, sql.ToString, SQLSRVERR, dbReader) = False) Then Throw New Exception(SQLSRVERR)

                Do While dbReader.Read

                    If (mvarDBIsCaseSensitive) Then
                        KeyString = "[" & dbReader("schema") & "].[" & dbReader("name") & "]"
                    Else
                        KeyString = ("[" & dbReader("schema") & "].[" & dbReader("name") & "]").ToLowerInvariant
                    End If

                    If (UddtType.ContainsKey(KeyString)) Then
                        Props = UddtType.Item(KeyString)
                        ' Uses the same three-character trim. The text then ends with
                        ' Environment.NewLine and ")" again, so a following constraint can be
                        ' appended the same way.
                        SQLString = Props.table_type_syntax.Substring(0, Props.table_type_syntax.Length - 3) + ","
                        Props.table_type_syntax = SQLString & Environment.NewLine & ControlChars.Tab & "CHECK " & dbReader("definition") & Environment.NewLine & ")"
                        UddtType(KeyString) = Props
                    End If

                Loop

                dbReader.Close()

            End If

            ' When no table type was found, entries keep an empty table_type_syntax and
            ' has_index_on_computed_column is never set.
            Return UddtType

        Finally

            ' Closes a reader left open when a query or a conversion failed partway through a read
            ' loop.
            If (Not dbReader Is Nothing) Then
                If (Not dbReader.IsClosed) Then dbReader.Close()
            End If

        End Try

    End Function

End Class
