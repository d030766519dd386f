''' <summary>
''' Builds T-SQL query text for SQL Server catalog checks: object and table existence, primary or
''' unique keys, foreign keys that reference a table, check constraints, views, table validation and
''' user-created statistics. Each method only returns a string, and running it and reading the
''' result is left to the caller. Names are embedded with single quotes doubled so they fit inside
''' SQL string literals, and objects are addressed as [schema].[name]. Methods that take a major
''' version choose between the old system tables and the sys catalog views, switching at version 9.
''' </summary>
Friend Class SQL_Functions

    Public Function ObjectExists(ByVal ObjectName As String, ByVal Schema As String, Optional ByVal sProperty As String = Nothing) As String
        ' Len of Nothing is 0, so an omitted property yields the plain object id query, which
        ' gives 0 when the object is missing; ("Orders","dbo") gives select
        ' isnull(object_id('[dbo].[Orders]'),0).
        If Len(sProperty) = 0 Then
            Return "select isnull(object_id('[" & Schema.Replace("'", "''") & "].[" & ObjectName.Replace("'", "''") & "]'),0)"
        End If
        ' With a property such as IsTable, objectproperty returns that property's value for the
        ' object, and a name that does not resolve gives null, turned into 0.
        Return "select isnull(objectproperty(object_id('[" & Schema.Replace("'", "''") & "].[" & ObjectName.Replace("'", "''") & "]'),'" & sProperty.Replace("'", "''") & "'),0)"
    End Function

    Public Function TableExists(ByVal TableName As String, ByVal TableOwner As String) As String
        ' A name like O'Brien becomes O''Brien inside the literal; the count is the number of
        ' INFORMATION_SCHEMA.TABLES rows matching both schema and name.
        Return "select count(*) from INFORMATION_SCHEMA.TABLES where TABLE_SCHEMA = '" & Replace(TableOwner, "'", "''") & "' and TABLE_NAME = '" & Replace(TableName, "'", "''") & "'"
    End Function

    Public Function TableHasPrimaryKey(ByVal Schema As String, ByVal TableName As String, Optional ByVal KeyName As String = Nothing) As String
        ' Counts PRIMARY KEY and UNIQUE constraints alike, so a table with only a unique
        ' constraint also gives a nonzero count.
        Dim sQuery As String = "select count(*) from INFORMATION_SCHEMA.TABLE_CONSTRAINTS where CONSTRAINT_SCHEMA='" & _
        Replace(Schema, "'", "''") & "' and TABLE_NAME='" & Replace(TableName, "'", "''") & "' and CONSTRAINT_TYPE in ('PRIMARY KEY','UNIQUE')"
        ' A nonempty KeyName narrows the count to that one constraint name.
        If Len(KeyName) Then
            sQuery &= " and CONSTRAINT_NAME='" & Replace(KeyName, "'", "''") & "'"
        End If
        Return sQuery
    End Function

    Friend Function Get_FKsReferencingTable(ByRef Schema As String, ByRef sTable As String, ByVal sPK_Name As String, _
        ByVal iServerTargetMajorVersion As Int16) As String
        ' Resolves the referenced table's id once into @id, which both version branches filter on.
        Dim sQuery As New System.Text.StringBuilder("declare @id int set @id=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(sTable, "'", "''") & "]')")

        sQuery.Append(" select")

        ' Version 8 and earlier read sysreferences and sysindexes, and later versions read
        ' sys.foreign_keys and sys.indexes. Both join to the index the key references, so
        ' ind.[name] in the optional filter is the referenced key's index name.
        If iServerTargetMajorVersion <= 8 Then
            sQuery.Append(" fk_name = object_name(sysr.constid),table_name = object_name(sysr.fkeyid)," & _
                "owner_table_name = user_name(objectproperty(sysr.fkeyid,'OwnerId'))")
            sQuery.Append(" from sysreferences sysr join sysindexes ind on ind.indid=sysr.rkeyindid and ind.id=sysr.rkeyid")
            sQuery.Append(" where sysr.rkeyid = @id")
        Else
            sQuery.Append(" fk_name = fks.[name],table_name = object_name(fks.parent_object_id)," + _
                "owner_table_name = schema_name(convert(int,objectpropertyex(fks.parent_object_id,'SchemaId')))")
            sQuery.Append(" from sys.foreign_keys fks join sys.indexes ind on ind.index_id = fks.key_index_id and " + _
                "ind.[object_id] = fks.referenced_object_id")
            sQuery.Append(" where fks.[referenced_object_id] = @id")
        End If
        ' With sPK_Name given, only foreign keys that point at that key's index are returned.
        If Len(sPK_Name) Then
            sQuery.Append(" and ind.[name] = '" & Replace(sPK_Name, "'", "''") & "'")
        End If
        Return sQuery.ToString
    End Function

    Public Function Get_Keys(ByRef KeyTypes As String) As String
        ' KeyTypes goes into the IN list unchanged, so the caller passes quoted values such as
        ' 'PRIMARY KEY','UNIQUE'; objects flagged IsMSShipped and objects that are not tables are
        ' dropped.
        Return "select owner=TABLE_SCHEMA,TABLE_NAME,CONSTRAINT_NAME from INFORMATION_SCHEMA.TABLE_CONSTRAINTS where" & _
          " CONSTRAINT_TYPE in (" & KeyTypes & ") and objectproperty(object_id(N'[' + TABLE_SCHEMA + '].[' + TABLE_NAME + ']')," & _
          "'IsMSShipped')=0 and objectproperty(object_id(N'[' + TABLE_SCHEMA + '].[' + TABLE_NAME + ']'),'IsTable')=1"
    End Function

    Public Function IsView(ByVal Schema As String, ByVal sView As String) As String
        ' Returns 1 for a view, 0 for any other object, and null when the name does not resolve.
        Return "select objectproperty(object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(sView, "'", "''") & "]'),'IsView')"
    End Function

    Public Function Get_AllChecks() As String
        Return "select owner = TABLE_SCHEMA,TABLE_NAME,CONSTRAINT_NAME from INFORMATION_SCHEMA.TABLE_CONSTRAINTS" & _
          " where CONSTRAINT_TYPE='CHECK' and CONSTRAINT_NAME not like 'repl_identity_range_%'"
    End Function

    Public Function GetTableValidationResults(ByVal Schema As String, ByVal sTableName As String) As String
        ' Calls sp_table_validation with two output parameters and selects their values as one row
        ' of expected_rowcount and expected_checksum.
        Return "DECLARE @expected_rowcount bigint,@expected_checksum numeric(18,0) exec sp_table_validation '" & _
Replace(sTableName, "'", "''") & "', @expected_rowcount output, @expected_checksum output,2, '" & _
Replace(Schema, "'", "''") & "' , 0, 0, '" & Replace(sTableName, "'", "''") & "', null select expected_rowcount = @expected_rowcount,expected_checksum = @expected_checksum"
    End Function

    Friend Function GetTableStatisticsForColumn(ByVal sSchemaName As String, ByVal sTableName As String, _
        ByVal sColumnName As String, ByVal SQLVersion As Integer) As String
        ' From version 9 on, lists statistics on the column that are user created and not auto
        ' created.
        If SQLVersion >= 9 Then
            Return "select distinct stat_name = st.[name] from sys.stats st join sys.stats_columns sc on " + _
                "sc.[object_id]=st.[object_id] and sc.stats_id=st.stats_id join sys.columns cols on " + _
                "cols.[object_id]=sc.[object_id] and cols.column_id=sc.column_id where st.[object_id]=" + _
                "object_id('[" & Replace(sSchemaName, "'", "''") & "].[" & Replace(sTableName, "'", "''") & "]') and st.user_created=1 and st.auto_created=0 and " + _
                    "cols.[name]='" & Replace(sColumnName, "'", "''") & "'"
        End If
        ' On older servers, keeps entries that are statistics, neither auto statistics nor
        ' hypothetical, and whose name has no sysobjects row; a null index property is excluded
        ' because isnull turns it into 1.
        Return "select stat_name=si.name from sysindexes si join sysindexkeys sk on sk.id=si.id and si.indid=sk.indid " + _
            "join syscolumns sc on sc.colid=sk.colid and sc.id=sk.id left join sysobjects so on so.name=si.name " + _
            "where isnull(indexproperty(si.id,si.name,'IsAutoStatistics'),1)=0 and isnull(indexproperty(si.id,si.name,'" + _
            "IsHypothetical'),1)=0 and so.name is null and indexproperty(si.id,si.name,'IsStatistics')=1 and " + _
            "si.id=object_id('[" & Replace(sSchemaName, "'", "''") & "].[" & Replace(sTableName, "'", "''") & "]')" & _
            "and sc.[name]='" & Replace(sColumnName, "'", "''") & "'"
    End Function

End Class
