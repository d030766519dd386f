' Builds T-SQL creation scripts for CLR stored procedures, sequences and user-defined data types.
' GetCLRSPDefinitions runs two catalog queries through mvarTSQL. The first writes one CREATE
' PROCEDURE text per procedure with a <Parameters/> placeholder. The second assembles each
' procedure's parameter list and puts it in place of that placeholder, and the finished entries
' are added to the caller's dictionary. The sequence and type methods build script text only from
' the property objects passed in. GetCreateUserDefinedDataTypeSQLAsString joins the batch list
' that GetCreateUserDefinedDataTypeSQL returns, and the class fields mvarDBIsCaseSensitive and
' mvarServerTargetMajorVersion shape the keys and the type syntax.
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common.DBScripter

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Reads CLR procedures from ExecuteOnServer, narrowed to sSchema and sSPName when either is
    ''' non-empty, and adds them to dicSPDefinitions. Keys are "[schema].[name]", lower-cased when
    ''' mvarDBIsCaseSensitive is False. The Add throws if the caller's dictionary already holds the
    ''' same key, so the dictionary must not already contain these procedures.
    ''' </summary>
    Friend Sub GetCLRSPDefinitions(ByVal sSchema As String, ByVal sSPName As String, ByVal ExecuteOnServer As TSQL.Server, ByRef dicSPDefinitions As Dictionary(Of String, CompAndSync.SPProperties))

        'objects
        Dim Rs As SqlDataReader = Nothing
        'dictionaries
        Dim DicCLRSPParameters As New Dictionary(Of Integer, System.Text.StringBuilder)
        ' Procedure properties keyed by object_id, filled by the first query and completed with
        ' parameters later.
        Dim dicClrSPCollection As New Dictionary(Of Integer, CompAndSync.SPProperties)
        'strings
        Dim sSQL As String, sKey As String
        Dim sDefaultValue As String
        Dim sErrorStr As String = String.Empty
        '
        Dim sbParams As System.Text.StringBuilder = New System.Text.StringBuilder
        'special props
        Dim propSP As New CompAndSync.SPProperties, propTmp As CompAndSync.SPProperties
        'Misc
        Dim iID As Integer

        Try

            'first the procedures themselves

            sSQL = "select"
            sSQL &= " [Name] = sp.Name"
            sSQL &= ",[ID]=sp.object_id"
            sSQL &= ",[Schema] = schema_name(sp.schema_id)"
            sSQL &= ",[AssemblyName] = case when amsp.object_id is null then N'' else asmblsp.name end"
            sSQL &= ",[ClassName] = case when amsp.object_id is null then N'' else amsp.assembly_class end"
            sSQL &= ",[MethodName] = case when amsp.object_id is null then N'' else amsp.assembly_method end"
            ' Maps execute_as_principal_id to a code: NULL becomes -1 and then 1, written as
            ' CALLER; -2 becomes 2, written as OWNER; any other id becomes 3 and is written as the
            ' quoted principal name from ExecutionContextPrincipal.
            sSQL &= ",[ExecutionContext] = case isnull(amsp.execute_as_principal_id, -1) when -1 then 1 when -2 then 2 else 3 end"
            sSQL &= ",[ExecutionContextPrincipal] = user_name(amsp.execute_as_principal_id)"
            sSQL &= ",[Startup] = cast(isnull(spp.is_auto_executed,0) as bit)"
            sSQL &= " from"
            sSQL &= " sys.all_objects sp"
            sSQL &= " join sys.assembly_modules amsp on amsp.object_id = sp.object_id"
            sSQL &= " join sys.assemblies asmblsp on asmblsp.assembly_id = amsp.assembly_id"
            sSQL &= " join sys.procedures spp on spp.object_id = sp.object_id"
            sSQL &= " where"
            ' Only type 'PC' rows are kept, and the joins to assembly_modules and assemblies drop
            ' any procedure without an assembly binding.
            sSQL &= " sp.type='PC'"
            'and we don't need to look at system objects
            sSQL &= " and 0 = case"
            sSQL &= " when sp.is_ms_shipped = 1 then 1"
            sSQL &= " when (select major_id from sys.extended_properties where major_id = sp.object_id and minor_id = 0 and class = 1 and name = N'microsoft_database_tools_support')"
            sSQL &= " is not null then 1"
            sSQL &= " else 0 end"
            If Len(sSchema) <> 0 Then
                ' Filter values are inlined as N'' literals, so single quotes are doubled to keep
                ' the literal closed.
                sSQL = sSQL & " and schema_name(sp.schema_id)=N'" & sSchema.Replace("'", "''") & "'"
            End If
            If Len(sSPName) <> 0 Then
                sSQL = sSQL & " and sp.name=N'" & sSPName.Replace("'", "''") & "'"
            End If

            ' ExecuteWithRs reports failure through its return value and sErrorStr, which is
            ' turned into an exception here; the Finally block still closes the reader.
            If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, sSQL, sErrorStr, Rs) Then Throw New Exception(sErrorStr)

            ' With no matching procedures the method returns at once and leaves dicSPDefinitions
            ' unchanged.
            If Not Rs.HasRows Then
                Rs.Close()
                Exit Sub
            End If

            While Rs.Read

                propSP.SQLText = New System.Text.StringBuilder
                With propSP.SQLText
                    ' <Parameters/> is a placeholder that the loop near the end of this method
                    ' replaces with the parameter list; it stays in the text if no parameter rows
                    ' arrive for this object_id.
                    .AppendLine("CREATE PROCEDURE [" & Rs("Schema") & "].[" & Rs("Name") & "]<Parameters/>")
                    .Append("WITH EXECUTE AS ")
                    Select Case Rs("ExecutionContext")
                        Case 1
                            .Append("CALLER")
                        Case 2
                            .Append("OWNER")
                        Case Else
                            ' A principal name such as O'Neil becomes 'O''Neil' so the EXECUTE AS
                            ' literal stays valid.
                            .Append("'" & Rs("ExecutionContextPrincipal").ToString.Replace("'", "''") & "'")
                    End Select
                    .AppendLine()
                    .AppendLine("AS")
                    .AppendLine("EXTERNAL NAME [" & Rs("AssemblyName") & "].[" & Rs("ClassName") & "].[" & Rs("MethodName") & "]")
                    .AppendLine("GO")
                End With
                propSP.ExecIsAnsiNullsOn = False
                propSP.ExecIsQuotedIdentOn = False
                propSP.IsExtendedProc = False
                ' Startup comes from sys.procedures.is_auto_executed, cast to bit in the query,
                ' with NULL treated as 0.
                propSP.IsStartUp = Rs("Startup") <> 0
                propSP.LineNumber = 0
                propSP.SPName = CStr(Rs("Name"))
                propSP.Schema = CStr(Rs("Schema"))
                propSP.IsCLR = True
                propSP.ExtendedProperties = New List(Of String)
                propSP.Columns = New Dictionary(Of String, Integer)
                iID = CInt(Rs("ID"))
                dicClrSPCollection.Add(iID, propSP)

            End While

            Rs.Close()

            'now the parameters

            sSQL = "select"
            ' isnull turns the NULL name produced by the left join for a parameterless procedure
            ' into '', which the read loop uses to tell "no parameters" from a real parameter.
            sSQL &= " param_name = isnull(param.name ,'')"
            sSQL &= ",sp.object_id"
            sSQL &= ",param.parameter_id"
            sSQL &= ",[DataType] = usrt.name"
            sSQL &= ",[DataTypeSchema] = sparam.name"
            sSQL &= ",[SystemType] = isnull(baset.name, N'')"
            ' max_length is in bytes, so nchar and nvarchar lengths are halved: nvarchar(50) has
            ' max_length 100 and yields 50; -1 (max) is left as -1.
            sSQL &= ",[Length] = cast(case when baset.name in (N'nchar', N'nvarchar') and param.max_length <> -1 then param.max_length/2 else param.max_length end as int)"
            sSQL &= ",[NumericPrecision] = cast(param.precision as int)"
            sSQL &= ",[NumericScale] = cast(param.scale as int)"
            sSQL &= ",[XmlSchemaNamespace] = isnull(xscparam.name, N'')"
            sSQL &= ",[XmlSchemaNamespaceSchema] = isnull(s2param.name, N'')"
            ' 2 marks a DOCUMENT-constrained xml parameter, which puts DOCUMENT before the schema
            ' collection written after the type.
            sSQL &= ",[XmlDocumentConstraint] = isnull((case param.is_xml_document when 1 then 2 else 1 end), 0)"
            sSQL &= ",[IsOutputParameter] = isnull(param.is_output,0)"
            sSQL &= ",param.has_default_value"
            sSQL &= ",default_valueIsNull = case when param.default_value is null then 1 else 0 end"
            sSQL &= ",default_valueBaseType = sql_variant_property(param.default_value,'BaseType')"
            sSQL &= ",default_valueAsNVarchar = convert(nvarchar(4000),param.default_value)"
            sSQL &= ",default_valueAsVarchar = convert(varchar(8000),param.default_value)"
            sSQL &= ",default_valueAsBinary = convert(varbinary(8000),param.default_value)"
            sSQL &= " from"
            sSQL &= " sys.all_objects sp"
            sSQL &= " left join sys.all_parameters param on param.object_id=sp.object_id"
            sSQL &= " left join sys.types usrt on usrt.user_type_id = param.user_type_id"
            sSQL &= " left join sys.schemas sparam on sparam.schema_id = usrt.schema_id"
            ' Joining on user_type_id = system_type_id keeps only the built-in type row, giving
            ' the base system type even when the parameter uses an alias type.
            sSQL &= " left join sys.types baset on baset.user_type_id = param.system_type_id and baset.user_type_id = baset.system_type_id"
            sSQL &= " left join sys.xml_schema_collections xscparam on xscparam.xml_collection_id = param.xml_collection_id"
            sSQL &= " left join sys.schemas s2param on s2param.schema_id = xscparam.schema_id"
            sSQL &= " where"
            sSQL &= " sp.type='PC'"
            'and we don't need to look at system objects
            sSQL &= " and 0 = case when sp.is_ms_shipped = 1 then 1"
            sSQL &= " when (select major_id from sys.extended_properties where major_id = sp.object_id and minor_id = 0 and class = 1 and name = N'microsoft_database_tools_support') is not null then 1"
            sSQL &= " else 0 end"
            If Len(sSchema) <> 0 Then
                sSQL = sSQL & " and schema_name(sp.schema_id)=N'" & sSchema.Replace("'", "''") & "'"
            End If
            If Len(sSPName) <> 0 Then
                sSQL = sSQL & " and sp.name=N'" & sSPName.Replace("'", "''") & "'"
            End If
            ' Ordering by object_id and then parameter_id groups each procedure's rows and appends
            ' parameters in declaration order.
            sSQL &= " order by"
            sSQL &= " sp.object_id"
            sSQL &= ",param.parameter_id asc"

            If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, sSQL, sErrorStr, Rs) Then Throw New Exception(sErrorStr)

            While Rs.Read

                iID = CInt(Rs("object_id"))

                sbParams.Length = 0
                ' A non-empty param_name means a real parameter; an empty one is the single
                ' left-join row of a procedure with no parameters.
                If Len(Rs("param_name")) Then
                    sbParams.AppendLine()
                    ' Each parameter starts on a new tab-indented line, for example a newline, a
                    ' tab, then @a [sys].[int].
                    sbParams.Append(vbTab & Rs("param_name") & " " & "[" & Rs("DataTypeSchema") & "]" & "." & "[" & Rs("DataType") & "]")
                    Select Case Rs("DataType")
                        Case "real", "float"
                            sbParams.Append("(" & Rs("NumericPrecision") & ")")
                        Case "decimal", "numeric"
                            sbParams.Append("(" & Rs("NumericPrecision") & "," & Rs("NumericScale") & ")")
                        Case "varchar", "nvarchar", "char", "nchar", "varbinary", "binary"
                            ' Both -1 and 0 lengths are written as (max); any other value is
                            ' written as the length from the query, already in characters for
                            ' nchar and nvarchar.
                            If Rs("Length") = -1 Or Rs("Length") = 0 Then
                                sbParams.Append("(max)")
                            Else
                                sbParams.Append("(" & Rs("Length") & ")")
                            End If
                        Case "xml"
                            If Len(Rs("XmlSchemaNamespace")) <> 0 Then
                                ' When the constraint code is 2, DOCUMENT goes before the schema
                                ' collection, for example ([dbo].[Coll]) becomes (DOCUMENT
                                ' [dbo].[Coll]); an untyped xml parameter gets no parentheses.
                                sbParams.Append("(" & If(CInt(Rs("XmlDocumentConstraint")) = 2, "DOCUMENT ", "") & "[" & Rs("XmlSchemaNamespaceSchema") & "]" & "." & "[" & Rs("XmlSchemaNamespace") & "]" & ")")
                            End If
                    End Select
                    If Rs("has_default_value").Equals(True) Then
                        If Rs("default_valueIsNull") = 1 Then
                            sbParams.Append(" = " & "NULL")
                        Else
                            'we will always key off the base_type
                            Select Case Rs("default_valueBaseType")
                                Case "varchar", "char"
                                    sDefaultValue = CStr(Rs("default_valueAsVarchar"))
                                    If InStr(1, sDefaultValue, "'") Then sDefaultValue = Replace(sDefaultValue, "'", "''")
                                    ' Inner quotes are doubled before the value is wrapped, so a
                                    ' default of it's becomes 'it''s'.
                                    sDefaultValue = "'" & sDefaultValue & "'"
                                    sDefaultValue = ReplaceNonDisplayableChars(sDefaultValue)
                                    sbParams.Append(" = " & sDefaultValue)
                                Case "nvarchar", "nchar"
                                    sDefaultValue = CStr(Rs("default_valueAsNVarchar"))
                                    If InStr(1, sDefaultValue, "'") Then sDefaultValue = Replace(sDefaultValue, "'", "''")
                                    ' Unicode defaults get an N prefix so the literal keeps its
                                    ' characters when the script is run.
                                    sDefaultValue = "N'" & sDefaultValue & "'"
                                    sDefaultValue = ReplaceNonDisplayableChars(sDefaultValue)
                                    sbParams.Append(" = " & sDefaultValue)
                                Case "varbinary", "binary"
                                    sbParams.Append(" = " & BinaryToHex(Rs("default_valueAsBinary")))
                                Case Else
                                    ' Any other base type, such as a number, is written from its
                                    ' varchar conversion without quotes.
                                    sbParams.Append(" = " & Rs("default_valueAsVarchar"))
                            End Select
                        End If
                    End If
                    If Rs("IsOutputParameter") <> 0 Then
                        sbParams.Append(" OUTPUT")
                    End If
                    ' Later parameters of the same procedure are joined with a comma; the first
                    ' creates the builder, so there is no leading comma.
                    If DicCLRSPParameters.ContainsKey(iID) Then
                        DicCLRSPParameters(iID).Append("," & sbParams.ToString)
                    Else
                        DicCLRSPParameters.Add(iID, New System.Text.StringBuilder)
                        DicCLRSPParameters(iID).Append(sbParams.ToString)
                    End If
                Else
                    ' A parameterless procedure gets an empty builder, so the placeholder is later
                    ' replaced with nothing and the text reads CREATE PROCEDURE [s].[p] followed
                    ' by the WITH line.
                    DicCLRSPParameters.Add(iID, New System.Text.StringBuilder)
                End If
            End While

            Rs.Close()

            For Each kv In dicClrSPCollection

                If DicCLRSPParameters.ContainsKey(kv.Key) Then

                    propTmp = dicClrSPCollection(kv.Key)
                    ' StringBuilder.Replace edits the stored SQLText in place, so the dictionary
                    ' entry is updated without reassignment.
                    propTmp.SQLText.Replace("<Parameters/>", DicCLRSPParameters(kv.Key).ToString)

                End If

            Next

            For Each kv In dicClrSPCollection
                sKey = "[" & kv.Value.Schema & "].[" & kv.Value.SPName & "]"
                If mvarDBIsCaseSensitive = False Then
                    ' Keys are lower-cased on case-insensitive databases so [dbo].[MyProc] and
                    ' [DBO].[myproc] map to the same entry.
                    sKey = sKey.ToLowerInvariant
                End If
                dicSPDefinitions.Add(sKey, kv.Value)
            Next

        Finally

            If Rs IsNot Nothing AndAlso Not Rs.IsClosed Then Rs.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Returns a CREATE SEQUENCE script with one clause per line from the given properties; it does
    ''' not touch the database.
    ''' </summary>
    Friend Function GetCreateSequenceSQL(ByVal Sequence As CompAndSync.SequenceProperties) As String

        Dim sResult As String
        Dim sbSequence As New System.Text.StringBuilder

        sbSequence.AppendLine("CREATE SEQUENCE [" & Sequence.schemaName & "].[" & Sequence.name & "]")
        ' numeric and decimal need an explicit precision and are always written with scale 0, for
        ' example AS [decimal](18, 0).
        If Sequence.typeName = "numeric" Or Sequence.typeName = "decimal" Then
            sbSequence.AppendLine("AS [" & Sequence.typeName & "](" & Sequence.precision.ToString & ", 0)")
        Else
            sbSequence.AppendLine("AS [" & Sequence.typeName & "]")
        End If
        sbSequence.AppendLine("START WITH " & Sequence.start_value)
        sbSequence.AppendLine("INCREMENT BY " & Sequence.increment)
        sbSequence.AppendLine("MINVALUE " & Sequence.minimum_value)
        sbSequence.AppendLine("MAXVALUE " & Sequence.maximum_value)
        ' CYCLE is written only when is_cycling is non-zero; otherwise the clause is left out.
        If Sequence.is_cycling <> 0 Then sbSequence.AppendLine("CYCLE")
        If Not Sequence.is_cached Then
            sbSequence.AppendLine("NO CACHE")
        Else
            ' A cache size of 0 writes a bare CACHE, leaving the size to the server; a non-zero
            ' size such as 50 writes CACHE 50.
            If Sequence.cache_size = 0 Then
                sbSequence.AppendLine("CACHE")
            Else
                sbSequence.AppendLine("CACHE " & Sequence.cache_size.ToString)
            End If
        End If

        sResult = sbSequence.ToString
        Return sResult

    End Function
    ''' <summary>
    ''' Joins the batches from GetCreateUserDefinedDataTypeSQL into one string, one batch per line,
    ''' without adding GO separators.
    ''' </summary>
    Friend Function GetCreateUserDefinedDataTypeSQLAsString(ByVal UDDT As CompAndSync.UserDefinedDataTypeProperties) As String
        'hmmm - do I remove the GO's from the SQL - tricky, since that's exactly what
        'I want the comparisons to do...if they're just re-using the script
        '
        'have deferred to another method, that returns a string list.
        Dim sbScript As New System.Text.StringBuilder

        For Each sBatch As String In Me.GetCreateUserDefinedDataTypeSQL(UDDT)
            sbScript.AppendLine(sBatch)
        Next

        Return sbScript.ToString()

    End Function
    ''' <summary>
    ''' Returns the type creation statement as the first batch, followed by separate sp_bindefault
    ''' and sp_bindrule batches when a default or rule is bound.
    ''' </summary>
    Friend Function GetCreateUserDefinedDataTypeSQL(ByVal UDDT As CompAndSync.UserDefinedDataTypeProperties) As List(Of String)

        Dim DataTypeScripts As New List(Of String)
        'Declare the batch
        Dim sbSQLBatch As System.Text.StringBuilder

        'Now proceed
        If UDDT.is_assembly_type Then
            ' An assembly type is written as CREATE TYPE ... EXTERNAL NAME from assembly_name and
            ' assembly_class; the length and nullability branches below are skipped.
            DataTypeScripts.Add("CREATE TYPE [" & UDDT.schema & "].[" & UDDT.name & "] " & _
                                "EXTERNAL NAME [" & UDDT.assembly_name & "].[" & UDDT.assembly_class & "]")
        Else
            sbSQLBatch = New System.Text.StringBuilder

            ' Targets at or above SQL2005_VN get CREATE TYPE syntax; older targets get an
            ' sp_addtype call instead.
            If mvarServerTargetMajorVersion >= SQL2005_VN Then
                sbSQLBatch.Append("CREATE TYPE [" & UDDT.schema & "].[" & UDDT.name & "] FROM [" & UDDT.system_name & "]")
                Select Case UDDT.system_name.ToLowerInvariant
                    Case "nchar", "nvarchar"
                        ' max_length of 0 or less is written as (MAX); otherwise the byte length
                        ' is halved into characters, so 40 gives (20).
                        If UDDT.max_length <= 0 Then
                            sbSQLBatch.Append("(MAX)")
                        Else
                            sbSQLBatch.Append("(" & CStr(UDDT.max_length * 0.5) & ")")
                        End If
                    Case "char", "varchar", "binary", "varbinary"
                        If UDDT.max_length <= 0 Then
                            sbSQLBatch.Append("(MAX)")
                        Else
                            sbSQLBatch.Append("(" & CStr(UDDT.max_length) & ")")
                        End If
                    Case "decimal", "numeric"
                        sbSQLBatch.Append("(" & CStr(UDDT.precision) & "," & CStr(UDDT.scale) & ")")
                    Case "float"
                        sbSQLBatch.Append("(" & CStr(UDDT.precision) & ")")
                End Select
                ' Nullability is always written explicitly as NULL or NOT NULL.
                If UDDT.is_nullable Then
                    sbSQLBatch.Append(" NULL")
                Else
                    sbSQLBatch.Append(" NOT NULL")
                End If
            Else
                ' In the sp_addtype form the type name, physical type and owner are quoted string
                ' arguments, and the schema is passed as @owner.
                sbSQLBatch.Append("EXEC sp_addtype @typename='" & UDDT.name & "', ")
                Select Case UDDT.system_name.ToLowerInvariant
                    Case "nchar", "nvarchar"
                        ' Unlike the CREATE TYPE branch, there is no (MAX) case here, so a
                        ' max_length of -1 would be written as -0.5.
                        sbSQLBatch.Append("@phystype='" & UDDT.system_name & "(" & CStr(UDDT.max_length * 0.5) & ")', ")
                    Case "char", "varchar", "binary", "varbinary"
                        sbSQLBatch.Append("@phystype='" & UDDT.system_name & "(" & CStr(UDDT.max_length) & ")', ")
                    Case "decimal", "numeric"
                        sbSQLBatch.Append("@phystype='" & UDDT.system_name & "(" & CStr(UDDT.precision) & "," & CStr(UDDT.scale) & ")', ")
                    Case "float"
                        sbSQLBatch.Append("@phystype='" & UDDT.system_name & "(" & CStr(UDDT.precision) & ")', ")
                    Case Else
                        sbSQLBatch.Append("@phystype='" & UDDT.system_name & "', ")
                End Select
                sbSQLBatch.Append("@nulltype='" & IIf(UDDT.is_nullable, "null", "not null") & "', ")
                sbSQLBatch.Append("@owner='" & UDDT.schema & "'")
            End If

            DataTypeScripts.Add(sbSQLBatch.ToString)

        End If

        ' Bindings are only added when default_name or rule_name is non-empty; the object name is
        ' passed in brackets without a schema.
        If UDDT.default_name.Length <> 0 Then
            DataTypeScripts.Add("EXEC sp_bindefault @defname = '[" & UDDT.default_schema & "].[" & UDDT.default_name & "]" & _
                                "' , @objname = '[" & UDDT.name & "]'")
        End If
        If UDDT.rule_name.Length <> 0 Then
            DataTypeScripts.Add("EXEC sp_bindrule @rulename  = '[" & UDDT.rule_schema & "].[" & UDDT.rule_name & "]" & _
                               "' , @objname = '[" & UDDT.name & "]'")
        End If

        Return DataTypeScripts

    End Function

End Class
