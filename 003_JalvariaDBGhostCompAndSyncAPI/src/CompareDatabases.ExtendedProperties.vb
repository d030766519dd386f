' Builds the sp_addextendedproperty statements that would recreate the extended properties found
' in the source database, for one kind of object and optionally for one named object. A first
' Select Case checks the arguments and writes a catalog query for the object kind. Newer source
' servers are read through sys.extended_properties and the sys.* views; older ones are read
' through sysproperties, sysobjects, syscolumns, sysindexes and sysusers. A second Select Case
' appends a generic object_id filter for the kinds whose query did not already filter itself. The
' query runs on the source server, and each row becomes one EXEC statement with level0, level1 and
' level2 type and name arguments. The statements are grouped in a dictionary keyed by a bracketed
' object name.
#Region "Imports"

Imports System.Data
Imports System.Collections.Generic


#End Region

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Returns a map from an object key (for example [dbo].[Orders]) to every property statement
    ''' for that object. Leaving both Schema and ObjectName empty returns all objects of the kind.
    ''' The kinds handled by the generic filter need both or neither, and throw when only one is
    ''' given. Many kinds require ChildName to be empty, while db_TableColumn and
    ''' db_DefaultConstraint require all three values. The arguments are tested with .Length, so
    ''' passing Nothing for a string throws NullReferenceException instead of being treated as
    ''' empty.
    ''' </summary>
    Friend Function GetExtendedProperties(ByVal ObjectType As DatabaseObjectTypes, ByVal Schema As String, ByVal ObjectName As String, Optional ByVal ChildName As String = "") As Dictionary(Of String, List(Of String))

        'This returns a list scripts to ADD extended properties to DB in mvarTSQL.Target
        Dim ExtendedProperties As New Dictionary(Of String, List(Of String))

        ' Declared outside the Try so the Finally block can see it. Starting at Nothing lets
        ' Finally tell whether ExecuteWithRs ever handed back a reader.
        Dim dr As SqlClient.SqlDataReader
        dr = Nothing

        ' There is no Catch. Every validation or query exception reaches the caller, and the
        ' Finally block only makes sure the reader is closed.
        Try

            ' Filled by ExecuteWithRs with the server's error message when the query fails.
            Dim errorstring As String
            ' Reused twice: first it holds the finished query text, then inside the read loop it
            ' holds each row's dictionary key.
            Dim a As String
            Dim sb As New System.Text.StringBuilder

            'fix the params so that they are correct for querying the database
            'eg replace ' with ''

            If Not String.IsNullOrEmpty(Schema) AndAlso Schema.Contains("'") Then Schema = Schema.Replace("'", "''")
            ' Names are placed inside T-SQL string literals such as object_id('[s].[n]') and
            ' kc.name='...', so each quote is doubled. O'Brien becomes O''Brien, which the server
            ' reads back as O'Brien.
            If Not String.IsNullOrEmpty(ObjectName) AndAlso ObjectName.Contains("'") Then ObjectName = ObjectName.Replace("'", "''")
            ' Doubled for the same reason. ChildName appears in name comparisons for indexes,
            ' columns and key constraints, and in object_id lookups for constraints.
            If Not String.IsNullOrEmpty(ChildName) AndAlso ChildName.Contains("'") Then ChildName = ChildName.Replace("'", "''")
            ' Holds the text form of a character, date/time or uniqueidentifier property value
            ' while its quotes are doubled.
            Dim varname As String

            ' Every query returns the same column names (epname, bin, nvar, var, schema, name,
            ' cname, dtype, class), because the read loop reads them by name. Triggers also return
            ' istable, and newer-server tables also return major_id and minor_id.
            Select Case ObjectType

                'These are the object types that can have Extended Properties, there are others we deal with later
                'one table and some constraints are different however, so are handled here

                Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerMessageType

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")
                    'ignore the schema
                    If Schema.Length Then Throw New Exception("Schema is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        ' The sql_variant value is converted three ways so the script builder can
                        ' pick the form that matches its base type, which dtype reports. Schema is
                        ' null because message types are written at level0 only.
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=null")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        ' The class condition stops properties on other kinds of entity that
                        ' happen to share a major_id number from joining to a message type row.
                        sb.Append(" from sys.extended_properties ep join sys.service_message_types sp on sp.message_type_id=ep.major_id and ep.class=15")
                    Else
                        ' Only newer source servers can supply this kind, so older ones get an
                        ' explicit error rather than an empty result.
                        Throw New Exception("SQL 2000 doesn't have " & ObjectType.ToString)
                    End If

                ' Same shape as the message-type query, but joined to sys.assemblies on
                ' assembly_id.
                Case CompareDatabases.DatabaseObjectTypes.db_Assembly

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")
                    'ignore the schema
                    If Schema.Length Then Throw New Exception("Schema is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=null")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.assemblies sp on sp.assembly_id=ep.major_id and ep.class=5")
                    Else
                        Throw New Exception("SQL 2000 doesn't have " & ObjectType.ToString)
                    End If

                Case CompareDatabases.DatabaseObjectTypes.db_XMLSchemaCollection

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(sp.schema_id)")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.xml_schema_collections sp on sp.xml_collection_id=ep.major_id and ep.class=10")
                    Else
                        Throw New Exception("SQL 2000 doesn't have " & ObjectType.ToString)
                    End If


                ' This query ends in a WHERE clause. That is only valid because db_Schema gets no
                ' further filter from the second Select Case, which would otherwise add a second
                ' WHERE.
                Case CompareDatabases.DatabaseObjectTypes.db_Schema

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")
                    'ignore the schema
                    If Schema.Length Then Throw New Exception("Schema is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=null")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.schemas sp on sp.schema_id=ep.major_id where ep.class=3")
                    Else
                        Throw New Exception("SQL 2000 doesn't have " & ObjectType.ToString)
                    End If

                Case CompareDatabases.DatabaseObjectTypes.db_DDLTrigger

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")
                    'ignore the schema
                    If Schema.Length Then Throw New Exception("Schema is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=null")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        ' DDL triggers are keyed and scripted by bare name at level0 TRIGGER, so
                        ' no schema is selected.
                        sb.Append(" from sys.extended_properties ep join sys.triggers sp on sp.object_id=ep.major_id and sp.parent_class=0")
                    Else
                        Throw New Exception("SQL 2000 doesn't have " & ObjectType.ToString)
                    End If


                Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerQ

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(schema_id)")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.service_queues sp on sp.object_id=ep.major_id")
                    Else
                        Throw New Exception("SQL 2000 doesn't have " & ObjectType.ToString)
                    End If

                ' Synonyms take the same approach as queues. They also get no object filter from
                ' the second Select Case.
                Case CompareDatabases.DatabaseObjectTypes.db_Synonym

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(schema_id)")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.synonyms sp on sp.object_id=ep.major_id")
                    Else
                        Throw New Exception("SQL 2000 doesn't have " & ObjectType.ToString)
                    End If

                Case CompareDatabases.DatabaseObjectTypes.db_User

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")
                    'ignore the schema
                    If Schema.Length Then Throw New Exception("Schema is required to be empty for " & ObjectType.ToString & ".")
                    
                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=null")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.database_principals sp on sp.principal_id=ep.major_id and sp.[type] not in ('R','A') and ep.class=4") ' sys.database_principals 
                    Else
                        ' The older catalog path joins sysusers by uid with no user/role split.
                        ' class is returned as null, so the read loop never takes the level2
                        ' branch for these rows anyway.
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=null")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),class=null")
                        sb.Append(" from sysproperties ep join sysusers sp on sp.uid=ep.id")
                    End If

                Case CompareDatabases.DatabaseObjectTypes.db_DatabaseRole

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")
                    'ignore the schema
                    If Schema.Length Then Throw New Exception("Schema is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=null")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.database_principals sp on sp.principal_id=ep.major_id and sp.[type] in ('R','A') and ep.class=4") ' sys.database_principals 
                    Else
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=null")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),class=null")
                        sb.Append(" from sysproperties ep join sysusers sp on sp.uid=ep.id")
                    End If

                ' parent_object_id=0 keeps standalone rule objects. Rules are scripted as SCHEMA
                ' (or USER) plus RULE at level1.
                Case CompareDatabases.DatabaseObjectTypes.db_Rule

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(sp.[schema_id])")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.objects sp on sp.[object_id]=ep.major_id and sp.[type]=N'R' and sp.parent_object_id=0") 'sys.objects 
                    Else
                        ' On the older path the owning user's name stands in for the schema.
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=user_name(sp.uid)")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),class=null")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.id=ep.id and sp.[type]=N'R' and sp.parent_obj=0")
                    End If

                ' parent_object_id=0 keeps standalone default objects and excludes defaults that
                ' belong to a table, which db_Table and db_DefaultConstraint handle.
                Case CompareDatabases.DatabaseObjectTypes.db_Default

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(sp.[schema_id])")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.objects sp on sp.[object_id]=ep.major_id and sp.[type]=N'D' and sp.parent_object_id=0") 'sys.objects 
                    Else
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=user_name(sp.uid)")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),class=null")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.id=ep.id and sp.[type]=N'D' and sp.parent_obj=0")
                    End If

                ' Types are matched on user_type_id. Type properties on the newer path are written
                ' as SCHEMA plus TYPE at level1.
                Case CompareDatabases.DatabaseObjectTypes.db_UserDefinedDataType

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(sp.[schema_id])")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.types sp on sp.user_type_id=ep.major_id")
                    Else
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=user_name(sp.uid)")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),class=null")
                        sb.Append(" from sysproperties ep join systypes sp on sp.xusertype=ep.smallid and ep.id=0")
                    End If

                ' The left join to sys.parameters gives cname the parameter name when a property
                ' sits on a parameter. Procedure-level properties get a null cname and are written
                ' without a level2 part.
                Case CompareDatabases.DatabaseObjectTypes.db_StoredProcedure

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(sp.[schema_id])")
                        sb.Append(",sp.name,cname=par.name,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.procedures sp on sp.[object_id]=ep.major_id left join sys.parameters par on par.[object_id]=ep.major_id and par.parameter_id=ep.minor_id")
                    Else
                        ' Older path: parameters are found in syscolumns through smallid. class is
                        ' fixed at 2, so any row with a parameter name is scripted as a level2
                        ' PARAMETER.
                        sb.Append("select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=user_name(objectproperty(sp.[id],'OwnerId')),sp.[name],cname=par.[name],dtype=sql_variant_property(ep.value,'BaseType'),class=2")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type] in ('P','RF','X') left join syscolumns par on par.[id]=ep.[id] and par.colid=ep.smallid")
                    End If

                ' A function property may sit on the function, a parameter (class 2) or a column
                ' of its result table. The cname case picks the parameter or the column name
                ' accordingly.
                Case CompareDatabases.DatabaseObjectTypes.db_UserDefinedFunction

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(sp.[schema_id])")
                        sb.Append(",sp.name,cname=case when ep.class=2 then par.name else sc.name end,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.objects sp on sp.[object_id]=ep.major_id and sp.[type] in ('FN','FS','FT','IF','TF')")
                        sb.Append(" left join sys.parameters par on par.[object_id]=ep.major_id and par.parameter_id=ep.minor_id left join sys.columns sc on sc.[object_id]=ep.major_id and sc.column_id=ep.minor_id")
                    Else
                        sb.Append("select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=user_name(objectproperty(sp.[id],'OwnerId')),sp.[name],cname=par.[name],dtype=sql_variant_property(ep.value,'BaseType'),class=2")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type] in ('FN','IF','TF') left join syscolumns par on par.[id]=ep.[id] and par.colid=ep.smallid")
                    End If

                ' Aggregates use the same parameter/column resolution as functions and are written
                ' at level1 AGGREGATE.
                Case CompareDatabases.DatabaseObjectTypes.db_AggregateFunction

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(sp.[schema_id])")
                        sb.Append(",sp.name,cname=case when ep.class=2 then par.name else sc.name end,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.objects sp on sp.[object_id]=ep.major_id and sp.[type] in ('AF')")
                        sb.Append(" left join sys.parameters par on par.[object_id]=ep.major_id and par.parameter_id=ep.minor_id left join sys.columns sc on sc.[object_id]=ep.major_id and sc.column_id=ep.minor_id")
                    End If

                ' For triggers, name is the parent table or view and cname is the trigger itself.
                ' istable later chooses TABLE or VIEW at level1, and the trigger goes at level2.
                Case CompareDatabases.DatabaseObjectTypes.db_Trigger

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        ' The schema comes from the parent object's SchemaId, because the level0
                        ' name must be the schema of the table or view that level1 names.
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(convert(int,objectpropertyex(sp.parent_id,'SchemaId')))")
                        sb.Append(",[name]=object_name(sp.parent_id),cname=sp.name,dtype=sql_variant_property(ep.value,'BaseType'),ep.class,istable=objectproperty(sp.parent_id,'IsTable')")
                        sb.Append(" from sys.extended_properties ep join sys.triggers sp on sp.[object_id]=ep.major_id and sp.parent_class=1")
                    Else
                        sb.Append("select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=user_name(objectproperty(sp.[id],'OwnerId'))")
                        sb.Append(",[name]=object_name(sp.parent_obj),cname=sp.[name],dtype=sql_variant_property(ep.value,'BaseType'),class=1,istable=objectproperty(sp.parent_obj,'IsTable')")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type]='TR'")
                    End If

                ' View properties can sit on the view, a column (class 1) or an index (class 7).
                ' Each left join also tests the class, so a column and an index with the same
                ' minor_id cannot both match one row.
                Case CompareDatabases.DatabaseObjectTypes.db_View

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=schema_name(sp.[schema_id]),sp.name,cname=case when ep.class=1 then sc.name else si.name end,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.views sp on sp.[object_id]=ep.major_id")
                        sb.Append(" left join sys.columns sc on sc.[object_id]=ep.major_id and sc.column_id=ep.minor_id and ep.class=1")
                        sb.Append(" left join sys.indexes si on si.[object_id]=ep.major_id and si.index_id=ep.minor_id and ep.class=7")
                    Else
                        ' Older path: sysproperties type 4 rows resolve through syscolumns and
                        ' type 6 rows through sysindexes. Class is built as 7 for type 6 and 1
                        ' otherwise, so the read loop uses one rule for both server kinds.
                        sb.Append("select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=user_name(objectproperty(sp.[id],'OwnerId'))")
                        sb.Append(",sp.[name],cname=case when ep.type=4 then par.[name] else si.name end,dtype=sql_variant_property(ep.value,'BaseType'),class=case when ep.type=6 then 7 else 1 end")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type]='V' left join syscolumns par on par.[id]=ep.[id] and par.colid=ep.smallid and ep.type=4")
                        sb.Append(" left join sysindexes si on si.[id]=ep.[id] and si.indid=ep.smallid and ep.type=6")
                    End If

                ' A table's properties come from two sources joined by union all: the table and
                ' its columns, and the default constraints on it. Table properties have minor_id
                ' 0, find no column, and so get a null cname.
                Case CompareDatabases.DatabaseObjectTypes.db_Table

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=schema_name(sp.[schema_id]),sp.name,cname=sc.name,dtype=sql_variant_property(ep.value,'BaseType'),ep.class, ep.major_id, ep.minor_id")
                        sb.Append(" from sys.extended_properties ep join sys.tables sp on sp.[object_id]=ep.major_id and ep.class=1")
                        sb.Append(" left join sys.columns sc on sc.[object_id]=ep.major_id and sc.column_id=ep.minor_id")
                        If Schema.Length <> 0 And ObjectName.Length <> 0 Then sb.Append(" where sp.object_id=object_id('[" & Schema & "].[" & ObjectName & "]')")

                        'The EPs on the default constraints, NOT columns are returned with class=-1 and ep.minor_id=0 (EP is on the constraint, not the column.)

                        sb.Append(" union all")
                        sb.Append(" select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=schema_name(dc.[schema_id]),[name]=object_name(dc.parent_object_id),cname=dc.name,dtype=sql_variant_property(ep.value,'BaseType'),class=-1, ep.major_id, ep.minor_id")
                        sb.Append(" from sys.extended_properties ep join sys.default_constraints dc on dc.[object_id]=ep.major_id")
                        If Schema.Length <> 0 And ObjectName.Length <> 0 Then sb.Append(" where dc.parent_object_id=object_id('[" & Schema & "].[" & ObjectName & "]')")
                        ' The ORDER BY applies to the whole union. Ordering by class first puts
                        ' the constraint rows (-1) before the table and column rows (1).
                        sb.Append(" order by class, epname, ep.major_id, ep.minor_id")
                    Else
                        ' Older path: the type filter on ep limits the rows to the kinds resolved
                        ' here. A row with no matching column keeps a null cname and is scripted
                        ' as a table property.
                        sb.Append("select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=user_name(objectproperty(sp.[id],'OwnerId'))")
                        sb.Append(",sp.[name],cname=par.[name],dtype=sql_variant_property(ep.value,'BaseType'),class=1")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type]='U' and ep.type in (3,4) left join syscolumns par on par.[id]=ep.[id] and par.colid=ep.smallid")
                        If Schema.Length <> 0 And ObjectName.Length <> 0 Then sb.Append(" where sp.id=object_id('[" & Schema & "].[" & ObjectName & "]')")

                        'The EPs on the default constraints are returned with class=-1
                        sb.Append(" union all")
                        sb.Append(" select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=user_name(objectproperty(dc.id,'OwnerId')),[name]=object_name(dc.parent_obj),cname=dc.name,dtype=sql_variant_property(ep.value,'BaseType'),class=-1")
                        ' Older path: default constraints are found through objectproperty
                        ' IsDefaultCnst, and their parent table is taken from parent_obj.
                        sb.Append(" from sysproperties ep join sysobjects dc on dc.id=ep.id and objectproperty(dc.id,'IsDefaultCnst')=1")
                        If Schema.Length <> 0 And ObjectName.Length <> 0 Then sb.Append(" where dc.parent_obj=object_id('[" & Schema & "].[" & ObjectName & "]')")
                    End If

                ' Covers both key constraints and plain indexes. Key constraints come back as
                ' class -1 (CONSTRAINT at level2); indexes keep ep.class 7 (INDEX at level2).
                Case CompareDatabases.DatabaseObjectTypes.db_TableIndex

                    'used to add extended properties to TableIndexes
                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=schema_name(kc.[schema_id]),[name]=object_name(kc.parent_object_id),cname=kc.name,dtype=sql_variant_property(ep.value,'BaseType'),class=-1")
                        sb.Append(" from sys.extended_properties ep join sys.key_constraints kc on kc.[object_id]=ep.major_id")
                        ' This narrowing needs all three values. With any one of them missing,
                        ' every key constraint and every table index in the database is returned.
                        If Schema.Length <> 0 And ObjectName.Length <> 0 And ChildName.Length <> 0 Then sb.Append(" where kc.name='" & ChildName & "' and kc.parent_object_id=object_id('[" & Schema & "].[" & ObjectName & "]')")
                        sb.Append(" union all")
                        sb.Append(" select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=schema_name(sp.[schema_id]),sp.name,cname=si.name,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.tables sp on sp.[object_id]=ep.major_id")
                        sb.Append(" join sys.indexes si on si.[object_id]=ep.major_id and si.index_id=ep.minor_id and ep.class=7")
                        If Schema.Length <> 0 And ObjectName.Length <> 0 And ChildName.Length <> 0 Then sb.Append(" where si.name='" & ChildName & "' and ep.major_id=object_id('[" & Schema & "].[" & ObjectName & "]')")
                    Else
                        'used to add extended properties to VERY old style Keys,Constraints and indexes
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        ' Older path: key constraints are the sysobjects rows of type K, written
                        ' as constraints with class -1.
                        sb.Append(",[schema]=user_name(kc.uid),[name]=object_name(kc.parent_obj),cname=kc.name,dtype=sql_variant_property(ep.value,'BaseType'),class=-1")
                        sb.Append(" from sysproperties ep join sysobjects kc on kc.id=ep.id and kc.type='K'") ' only UNIQUE,PK here now
                        ' Here the constraint is looked up as [Schema].[ChildName], so ObjectName
                        ' has no effect on this half of the union.
                        If Schema.Length <> 0 And ChildName.Length <> 0 Then sb.Append(" where kc.id=object_id('[" & Schema & "].[" & ChildName & "]')")
                        sb.Append(" union all")
                        sb.Append(" select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        ' The index half builds class 7 from sysproperties type 6 so that its rows
                        ' reach the INDEX branch.
                        sb.Append(",[schema]=user_name(sp.uid),sp.[name],cname=si.name,dtype=sql_variant_property(ep.value,'BaseType'),class=case when ep.type=6 then 7 else 1 end")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type] ='U'")
                        sb.Append(" join sysindexes si on si.[id]=ep.[id] and si.indid=ep.smallid and ep.type=6")
                        If Schema.Length <> 0 And ObjectName.Length <> 0 And ChildName.Length <> 0 Then sb.Append(" where si.name='" & ChildName & "' and ep.id=object_id('[" & Schema & "].[" & ObjectName & "]')")
                    End If

                ' A column property is always asked for by its exact column, so partial input is
                ' refused before any SQL is built.
                Case CompareDatabases.DatabaseObjectTypes.db_TableColumn

                    If (Schema.Length = 0) Or (ObjectName.Length = 0) Or (ChildName.Length = 0) Then
                        Throw New Exception("Schema, ObjectName and ChildName are required for " & ObjectType.ToString & ".")
                    End If

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=schema_name(sp.[schema_id]),sp.name,cname=si.name,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.tables sp on sp.[object_id]=ep.major_id")
                        sb.Append(" join sys.columns si on si.[object_id]=ep.major_id and si.column_id=ep.minor_id and ep.class=1")
                    Else
                        sb.Append("select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=user_name(sp.uid),sp.[name],cname=si.name,dtype=sql_variant_property(ep.value,'BaseType'),class=case when ep.type=6 then 7 else 1 end")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type] ='U'")
                        sb.Append(" join syscolumns si on si.[id]=ep.[id] and si.colid=ep.smallid and ep.type=4")
                    End If
                    ' Filters on the column name, then on the owning table's object id. Example:
                    ' dbo, Orders, Id adds where si.name='Id' and
                    ' ep.major_id=object_id('[dbo].[Orders]').
                    sb.Append(" where si.name='" & ChildName & "'")
                    sb.Append(" and ep.")
                    ' The property table's object column is major_id on the newer catalog and id
                    ' on the older one.
                    sb.Append(IIf(mvarTSQL.SourceServerVersion >= SQL2005_VN, "major_id", "id"))
                    sb.Append("=object_id('[" & Schema & "].[" & ObjectName & "]')")

                ' The constraint is looked up as [Schema].[ChildName]. The filter is added with
                ' AND as part of the join, which keeps the statement valid with no WHERE. name is
                ' the parent table and cname is the constraint.
                Case CompareDatabases.DatabaseObjectTypes.db_CheckConstraint

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=schema_name(sp.[schema_id]),[name]=object_name(sp.parent_object_id),cname=sp.name,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.check_constraints sp on sp.[object_id]=ep.major_id")
                        If Schema.Length <> 0 And ChildName.Length <> 0 Then sb.Append(" and sp.object_id=object_id('[" & Schema & "].[" & ChildName & "]')")
                    Else
                        sb.Append("select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=user_name(sp.uid),[name]=object_name(sp.parent_obj),cname=sp.[name],dtype=sql_variant_property(ep.value,'BaseType'),class=1")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type]='C'")
                        If Schema.Length <> 0 And ChildName.Length <> 0 Then sb.Append(" and sp.id=object_id('[" & Schema & "].[" & ChildName & "]')")
                    End If

                ' Same shape as check constraints, joined to sys.foreign_keys. ObjectName is
                ' ignored; only Schema and ChildName narrow the rows.
                Case CompareDatabases.DatabaseObjectTypes.db_ForeignKeyConstraint

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=schema_name(sp.[schema_id]),[name]=object_name(sp.parent_object_id),cname=sp.name,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.foreign_keys sp on sp.[object_id]=ep.major_id")
                        If Schema.Length <> 0 And ChildName.Length <> 0 Then sb.Append(" and sp.object_id=object_id('[" & Schema & "].[" & ChildName & "]')")
                    Else
                        sb.Append("select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]=user_name(sp.uid),[name]=object_name(sp.parent_obj),cname=sp.[name],dtype=sql_variant_property(ep.value,'BaseType'),class=1")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type]='F'")
                        If Schema.Length <> 0 And ChildName.Length <> 0 Then sb.Append(" and sp.id=object_id('[" & Schema & "].[" & ChildName & "]')")
                    End If

                ' Default constraints must be named fully, because the query echoes Schema and
                ' ObjectName as output columns instead of reading them from the catalog.
                Case CompareDatabases.DatabaseObjectTypes.db_DefaultConstraint

                    If (Schema.Length = 0) Or (ObjectName.Length = 0) Or (ChildName.Length = 0) Then
                        Throw New Exception("Schema,ObjectName and ChildName are required for " & ObjectType.ToString & ".")
                    End If

                    If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]='" & Schema & "',[name]='" & ObjectName & "',cname=sp.name,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.default_constraints sp on sp.[object_id]=ep.major_id and sp.object_id=object_id('[" & Schema & "].[" & ChildName & "]')")
                    Else
                        'Does multiple rows for each table-column EP, unfortunately
                        sb.Append("select epname=ep.[name],bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value)")
                        sb.Append(",[schema]='" & Schema & "',[name]='" & ObjectName & "',cname=sp.[name],dtype=sql_variant_property(ep.value,'BaseType'),class=1")
                        sb.Append(" from sysproperties ep join sysobjects sp on sp.[id]=ep.[id] and sp.[type]='D' and sp.id=object_id('[" & Schema & "].[" & ChildName & "]')")
                    End If

                ' Sequences are read only from servers at or above SQL2012_VN.
                Case CompareDatabases.DatabaseObjectTypes.db_SequenceObject

                    'ignore the childname
                    If ChildName.Length Then Throw New Exception("ChildName is required to be empty for " & ObjectType.ToString & ".")

                    If mvarTSQL.SourceServerVersion >= SQL2012_VN Then
                        sb.Append("select epname=ep.name,bin=convert(varbinary(8000),ep.value),nvar=convert(varchar(8000),ep.value),[var]=convert(nvarchar(4000),ep.value),[schema]=schema_name(sp.[schema_id])")
                        sb.Append(",sp.name,cname=null,dtype=sql_variant_property(ep.value,'BaseType'),ep.class")
                        sb.Append(" from sys.extended_properties ep join sys.sequences sp on sp.object_id=ep.major_id")
                    End If

                ' Any object kind not listed above is refused, so new kinds have to be added here
                ' explicitly.
                Case Else
                    'InvalidObjectType
                    Throw New Exception("GetExtendedProperties() for " & ObjectType.ToString & " is not handled.")

            End Select

            ' Filters on object_id only the kinds whose queries end without their own filter:
            ' rule, default, type, procedure, function, aggregate, trigger, view and sequence. The
            ' empty Case groups leave their queries as built.
            Select Case ObjectType
                Case CompareDatabases.DatabaseObjectTypes.db_Table, CompareDatabases.DatabaseObjectTypes.db_TableIndex, CompareDatabases.DatabaseObjectTypes.db_TableColumn,
                     CompareDatabases.DatabaseObjectTypes.db_CheckConstraint, CompareDatabases.DatabaseObjectTypes.db_DefaultConstraint
                    'these are the only multi-class object types

                Case CompareDatabases.DatabaseObjectTypes.db_DatabaseRole, CompareDatabases.DatabaseObjectTypes.db_User,
                     CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerQ, CompareDatabases.DatabaseObjectTypes.db_Synonym, CompareDatabases.DatabaseObjectTypes.db_ForeignKeyConstraint
                    'db_DatabaseRole, db_User, db_ServiceBrokerQ, db_FKConstraint,Synonym are schema-free, no need to add schema
                Case CompareDatabases.DatabaseObjectTypes.db_Schema, CompareDatabases.DatabaseObjectTypes.db_XMLSchemaCollection,
                     CompareDatabases.DatabaseObjectTypes.db_DDLTrigger, CompareDatabases.DatabaseObjectTypes.db_Assembly

                ' Message types are named at level0 only, so no object filter is added.
                Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerMessageType

                Case Else
                    'add the schema to the where clause but only if it, and object_name, has been passed in
                    If (Schema.Length <> 0) And (ObjectName.Length <> 0) Then
                        ' The queries for these kinds end in a join with no WHERE, so a WHERE can
                        ' be appended. Example: dbo and GetOrders add where
                        ' ep.major_id=object_id('[dbo].[GetOrders]') on a newer server.
                        sb.Append(" where ep.")
                        sb.Append(IIf(mvarTSQL.SourceServerVersion >= SQL2005_VN, "major_id", "id"))
                        sb.Append("=object_id('[" & Schema & "].[" & ObjectName & "]')")
                    Else
                        ' Only one of the two was supplied, which could not identify an object.
                        ' Example: Schema dbo with an empty ObjectName throws here.
                        If (Schema.Length <> 0) Or (ObjectName.Length <> 0) Then Throw New Exception("GetExtendedProperties() requires both Schema and ObjectName to have valid values or both should be set to empty strings.")
                        'DO NOTHING, that's what we expect. We want them all.
                    End If

            End Select
            ' Cleared before the call so that only text written by ExecuteWithRs can reach the
            ' exception.
            errorstring = String.Empty
            a = sb.ToString
            ' Runs on the source server. A False result turns the returned message into an
            ' exception, and the Finally block still closes any reader that was opened.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, a, errorstring, dr) Then
                Throw New Exception(errorstring)
            End If

            ' Each row yields one key and one EXEC statement. The key is computed first so the
            ' statement can be filed under it.
            While dr.Read

                'we don't assign the colname (child) to key, it will be put in between schema and name
                Select Case ObjectType
                    ' Index and key-constraint keys depend on how the call was made. Example: with
                    ' no arguments the key is [dbo].[Orders].[PK_Orders]; when the arguments are
                    ' given it is [dbo].[Orders], the table's key.
                    Case CompareDatabases.DatabaseObjectTypes.db_TableIndex
                        'if some but not all are empty strings, KeyField includes the Schema.TableName
                        If (Schema.Length = 0) And (ObjectName.Length = 0) And (ChildName.Length = 0) Then
                            a = "[" & dr("schema") & "].[" & dr("name") & "].[" & dr("cname") & "]"
                        Else
                            a = "[" & dr("schema") & "].[" & dr("name") & "]"
                        End If
                    ' The key includes the constraint name. Example: a foreign key FK_Lines_Orders
                    ' on dbo.Lines is keyed [dbo].[Lines].[FK_Lines_Orders].
                    Case CompareDatabases.DatabaseObjectTypes.db_CheckConstraint, CompareDatabases.DatabaseObjectTypes.db_ForeignKeyConstraint
                        'even though this is a child object KeyField includes the Schema.ConstraintName
                        'because a constraint can be added to/dropped from a table without T-SQL ALTER or CREATE
                        'and therefore we don't want to generate a second ALTER TABLE statement
                        a = "[" & dr("schema") & "].[" & dr("name") & "].[" & dr("cname") & "]"
                    ' Here cname is the trigger or constraint name, so the key is the schema plus
                    ' that name rather than the parent table. Example: trigger trOrders on
                    ' dbo.Orders gives [dbo].[trOrders].
                    Case CompareDatabases.DatabaseObjectTypes.db_Trigger, CompareDatabases.DatabaseObjectTypes.db_DefaultConstraint
                        a = "[" & dr("schema") & "].[" & dr("cname") & "]"
                    ' These kinds are keyed by their bare name, with no brackets. Queues and
                    ' synonyms are not in this list, so they fall to Case Else and get a bracketed
                    ' schema.
                    Case CompareDatabases.DatabaseObjectTypes.db_DatabaseRole, CompareDatabases.DatabaseObjectTypes.db_User, CompareDatabases.DatabaseObjectTypes.db_Schema,
                        CompareDatabases.DatabaseObjectTypes.db_DDLTrigger, CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerMessageType, CompareDatabases.DatabaseObjectTypes.db_Assembly
                        'no schema
                        a = dr("name")
                    ' Table, column, view, routine, type, rule, default, XML schema collection,
                    ' queue, synonym and sequence rows are all keyed by the owning object as
                    ' [schema].[name].
                    Case Else    ',db_Table,db_Function,db_Stored_Procedure,db_View,db_UserDefinedDataType,db_Rule,db_Default
                        'db_TableColumn,db_ViewIndex,db_ServiceBrokerContract,db_ServiceBrokerService,RemoteServerBinding,db_Login
                        'db_ServiceBrokerRoutedb_PartitionFunction,db_PartitionSchema,db_FullTextIndex,db_XMLSchemaCollection
                        'if some but not all are empty strings, concatenate needed pieces of schema
                        a = "[" & dr("schema") & "].[" & dr("name") & "]"
                End Select
                ' The query text is no longer needed, so the builder is cleared before each row's
                ' statement.
                sb.Length = 0
                ' Several properties on one object, or on its columns, all collect in the same
                ' list under the object's key.
                If Not ExtendedProperties.ContainsKey(a) Then ExtendedProperties.Add(a, New List(Of String))

                'For EP's, the Schema owns the children objects (unless they are schema-free)
                sb.Append("EXEC sp_addextendedproperty @name=N'")
                ' Property names may contain quotes, so they are doubled inside the N'...'
                ' literal.
                sb.Append(dr("epname").ToString.Replace("'", "''")) '@name
                sb.Append("', @value=")
                ' A null property value has a null BaseType, so it is written as @value=NULL.
                If IsDBNull(dr("dtype")) Then
                    sb.Append("NULL")
                Else
                    ' Binary values go through BinaryToHex; character, date and time, and
                    ' uniqueidentifier values are quoted. Every other base type is written from
                    ' its nvarchar text without quotes, so an int value 42 gives @value=42.
                    Select Case dr("dtype")
                        Case "binary", "varbinary"
                            ' Binary values use the varbinary copy of the value, written out by
                            ' BinaryToHex.
                            sb.Append(BinaryToHex(dr("bin")))
                        Case "nvarchar", "nchar", "varchar", "char", "date", "time", "datetime", "smalldatetime", "datetime2", "datetimeoffset", "uniqueidentifier"
                            ' Unicode types take var, the nvarchar(4000) copy, and get an N
                            ' prefix. The others take nvar, the varchar(8000) copy. An
                            ' nvarchar value O'Neil becomes N'O''Neil'.
                            If dr("dtype").ToString.StartsWith("n") Then
                                ' Unicode base types take the N prefix so non-ASCII text survives
                                ' in the literal.
                                sb.Append("N")
                                ' Unicode values are read from the column named var.
                                varname = dr("var")
                            Else
                                ' Non-Unicode character, date/time and uniqueidentifier values are
                                ' read from the column named nvar.
                                varname = dr("nvar")
                            End If
                            ' Doubling the quotes keeps the literal intact. This is the value that
                            ' is then wrapped in quotes.
                            If varname.Contains("'") Then varname = varname.Replace("'", "''")
                            sb.Append("'")
                            sb.Append(varname)
                            sb.Append("'")
                        Case Else
                            ' Numeric and other base types are written from their text form
                            ' without quotes, as the comment above shows.
                            sb.Append(dr("var"))
                    End Select
                End If

                ' The level0 type is fixed for the schema-free kinds. For every other kind it
                ' depends on the server.
                sb.Append(" , @level0type=N'")
                Select Case ObjectType
                    Case CompareDatabases.DatabaseObjectTypes.db_DatabaseRole, CompareDatabases.DatabaseObjectTypes.db_User
                        sb.Append("USER")
                    Case CompareDatabases.DatabaseObjectTypes.db_Assembly
                        sb.Append("ASSEMBLY")
                    Case CompareDatabases.DatabaseObjectTypes.db_DDLTrigger
                        sb.Append("TRIGGER")
                    Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerMessageType
                        sb.Append("MESSAGE TYPE")
                    Case Else
                        If mvarTSQL.SourceServerVersion >= SQL2005_VN Then
                            sb.Append("SCHEMA")
                        Else
                            'SQL 2000
                            If ObjectType = CompareDatabases.DatabaseObjectTypes.db_UserDefinedDataType Then
                                'SQL 2000 stores the schema owner of a type instead of the schema itself
                                sb.Append("TYPE")
                            Else
                                sb.Append("USER")
                            End If
                        End If
                End Select

                ' Schema-free kinds, and types on older servers, stop at level0 with their own
                ' name. Example: role app_reader gives
                ' @level0type=N'USER',@level0name=N'app_reader'.
                sb.Append("',@level0name=N'")
                If (ObjectType = CompareDatabases.DatabaseObjectTypes.db_UserDefinedDataType And mvarTSQL.SourceServerVersion <= SQL2000_VN) _
               Or ObjectType = CompareDatabases.DatabaseObjectTypes.db_DatabaseRole Or ObjectType = CompareDatabases.DatabaseObjectTypes.db_User Or ObjectType = CompareDatabases.DatabaseObjectTypes.db_DDLTrigger _
               Or ObjectType = CompareDatabases.DatabaseObjectTypes.db_Schema Or ObjectType = CompareDatabases.DatabaseObjectTypes.db_Assembly Or ObjectType = CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerMessageType Then
                    sb.Append(dr("name").ToString.Replace("'", "''")) 'if Schema then just putting the owner name in the <name> field
                    sb.Append("'")
                Else
                    ' Every other kind writes its schema at level0 and then names the object at
                    ' level1, with a type chosen by object kind.
                    sb.Append(dr("schema").ToString.Replace("'", "''")) '<schema>
                    Select Case ObjectType
                        Case CompareDatabases.DatabaseObjectTypes.db_Rule
                            sb.Append("', @level1type=N'RULE',@level1name=N'")
                        Case CompareDatabases.DatabaseObjectTypes.db_Default
                            sb.Append("', @level1type=N'DEFAULT',@level1name=N'")
                        Case CompareDatabases.DatabaseObjectTypes.db_UserDefinedDataType
                            sb.Append("', @level1type=N'TYPE',@level1name=N'")
                        Case CompareDatabases.DatabaseObjectTypes.db_StoredProcedure
                            sb.Append("', @level1type=N'PROCEDURE',@level1name=N'")
                        Case CompareDatabases.DatabaseObjectTypes.db_Trigger
                            ' The trigger query's istable flag is 1 when the parent is a table;
                            ' otherwise the parent is written as a VIEW.
                            If dr("istable") = 1 Then ' 1=TRUE
                                sb.Append("', @level1type=N'TABLE',@level1name=N'")
                            Else
                                sb.Append("', @level1type=N'VIEW',@level1name=N'")
                            End If
                        Case CompareDatabases.DatabaseObjectTypes.db_View
                            sb.Append("', @level1type=N'VIEW',@level1name=N'")
                        ' Column, index and constraint properties all hang from their table at
                        ' level1, with the child added at level2 below.
                        Case CompareDatabases.DatabaseObjectTypes.db_Table, CompareDatabases.DatabaseObjectTypes.db_TableIndex, CompareDatabases.DatabaseObjectTypes.db_TableColumn, CompareDatabases.DatabaseObjectTypes.db_CheckConstraint, CompareDatabases.DatabaseObjectTypes.db_DefaultConstraint, CompareDatabases.DatabaseObjectTypes.db_ForeignKeyConstraint
                            sb.Append("', @level1type=N'TABLE',@level1name=N'")
                        Case CompareDatabases.DatabaseObjectTypes.db_Synonym
                            sb.Append("', @level1type=N'SYNONYM',@level1name=N'")
                        Case CompareDatabases.DatabaseObjectTypes.db_ServiceBrokerQ
                            sb.Append("', @level1type=N'QUEUE',@level1name=N'")
                        Case CompareDatabases.DatabaseObjectTypes.db_XMLSchemaCollection
                            sb.Append("', @level1type=N'XML SCHEMA COLLECTION',@level1name=N'")
                        Case CompareDatabases.DatabaseObjectTypes.db_AggregateFunction
                            sb.Append("', @level1type=N'AGGREGATE',@level1name=N'")
                        Case CompareDatabases.DatabaseObjectTypes.db_SequenceObject
                            sb.Append("', @level1type=N'SEQUENCE',@level1name=N'")
                        ' Functions, and any other kind not listed, are written as FUNCTION at
                        ' level1.
                        Case Else
                            sb.Append("', @level1type=N'FUNCTION',@level1name=N'")
                    End Select

                    sb.Append(dr("name").ToString.Replace("'", "''")) '<name>
                    sb.Append("'")
                    ' A null cname means the property belongs to the level1 object itself, so no
                    ' level2 arguments are written.
                    If Not IsDBNull(dr("cname")) Then
                        ' Class decides the level2 type. -1 is a constraint row built by the
                        ' queries above; 2 is a parameter; 7 is an index. Other classes fall back
                        ' to a choice by object kind.
                        Select Case dr("class")
                            Case -1
                                sb.Append(", @level2type=N'CONSTRAINT',@level2name=N'")
                            Case 2
                                sb.Append(", @level2type=N'PARAMETER',@level2name=N'")
                            Case 7
                                sb.Append(", @level2type=N'INDEX',@level2name=N'")
                            Case Else
                                Select Case ObjectType
                                    Case CompareDatabases.DatabaseObjectTypes.db_Trigger
                                        sb.Append(", @level2type=N'TRIGGER',@level2name=N'")
                                    Case CompareDatabases.DatabaseObjectTypes.db_CheckConstraint, CompareDatabases.DatabaseObjectTypes.db_DefaultConstraint, CompareDatabases.DatabaseObjectTypes.db_ForeignKeyConstraint
                                        sb.Append(", @level2type=N'CONSTRAINT',@level2name=N'")
                                    ' Table, view and function rows with class 1 and a child name
                                    ' are column properties.
                                    Case Else 'if class 0 and not trigger or constraint, it must be a column
                                        sb.Append(", @level2type=N'COLUMN',@level2name=N'") '<cname>
                                End Select
                        End Select
                        ' Child names are quoted like the others, so a column named O'Brien
                        ' becomes N'O''Brien'.
                        sb.Append(dr("cname").Replace("'", "''")) '<cname>
                        sb.Append("'")
                    End If
                End If

                ' Example: a description Key on column Id of dbo.Orders gives EXEC
                ' sp_addextendedproperty @name=N'MS_Description', @value=N'Key' ,
                ' @level0type=N'SCHEMA',@level0name=N'dbo',
                ' @level1type=N'TABLE',@level1name=N'Orders',
                ' @level2type=N'COLUMN',@level2name=N'Id' under the key [dbo].[Orders].
                ExtendedProperties(a).Add(sb.ToString)   'add these statements to the key/childname combination

            End While
            dr.Close()

            ' When the query returns no rows, the result is an empty dictionary rather than
            ' Nothing.
            Return ExtendedProperties
        Finally

            ' Covers every exit path after the query opens a reader, including a failure part-way
            ' through the loop.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()

        End Try

    End Function

End Class
