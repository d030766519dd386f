' Builds CREATE FUNCTION or CREATE AGGREGATE scripts for CLR scalar and table-valued functions or
' CLR aggregates found in a server's catalog views, and adds them to a caller-supplied dictionary
' keyed by [schema].[name]. Up to three queries run in order. The first writes one script header
' per object, holding the placeholders <Parameters/> and, for table-valued functions,
' <ColumnAndDataTypeList/>. The second query replaces the parameter placeholder, and the third
' runs only when a table-valued function was seen and replaces the column placeholder. Temporary
' dictionaries keyed by object_id link the three result sets, so each placeholder must be written
' before its replacement pass runs.
Option Explicit On

Imports System
Imports System.Text
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Logging
Imports Jalvaria.DBGhost.SourceCodeControl
Imports TSQL = Jalvaria.DBGhost.Common.ServerConnections
Imports System.Collections.Generic
Imports Jalvaria.DBGhost.Collections

Partial Friend Class CompareDatabases

#Region "Get Functions AKA UDFs"

    ''' <summary>
    ''' Picks CLR aggregates when GetAggregateFunctions is True, otherwise CLR scalar and
    ''' table-valued functions; an empty sSchema or sFunctionName means no filter on that value.
    ''' Results are added to dicFunctionDefinitions, and entries already in it are kept.
    ''' </summary>
    Friend Sub GetCLRFunctionDefinitions(ByVal sSchema As String, _
                                         ByVal sFunctionName As String, _
                                         ByVal ExecuteOnServer As TSQL.Server, _
                                         ByRef dicFunctionDefinitions As Dictionary(Of String, CompAndSync.SPProperties), _
                                         ByVal GetAggregateFunctions As Boolean)

        Dim sSQLCmd As String
        Dim oReadSP As System.Data.SqlClient.SqlDataReader = Nothing
        Dim sError As String = String.Empty
        ' Maps object_id to the properties built from the first query; its SQLText builders are
        ' edited in place by the later passes.
        Dim dicFunctionProperties As New Dictionary(Of Integer, CompAndSync.SPProperties)
        ' Maps object_id to the parameter list built in the second pass, then is cleared and
        ' reused for table-valued function column lists.
        Dim dicSPDefinitions As New Dictionary(Of Integer, StringBuilder)
        Dim sbTemp As New StringBuilder
        ' Set once any row is a table-valued function ('FT'); only then does the column query run.
        Dim IsTVF As Boolean
        Dim iSPID As Integer
        Dim udfp As CompAndSync.SPProperties
        Dim sDefaultValue As String

        Try
            sSQLCmd = "select"

            'select base properties for function
            sSQLCmd &= " [Name] = udf.name"
            sSQLCmd &= ",[ID] = udf.[object_id]"
            sSQLCmd &= ",[Schema] = schema_name(udf.schema_id)"
            sSQLCmd &= ",[DataType] = usrt.name"
            sSQLCmd &= ",[DataTypeSchema] = sret_param.name"
            ' max_length is in bytes, so nchar and nvarchar lengths are halved: an nvarchar(50)
            ' return value has max_length 100 and yields 50, while -1 (max) is excluded from
            ' halving and stays -1.
            sSQLCmd &= ",[Length] = cast(case when baset.name IN (N'nchar', N'nvarchar') and ret_param.max_length <> -1 then ret_param.max_length/2 else ret_param.max_length end as int)"
            sSQLCmd &= ",[NumericPrecision] = cast(ret_param.precision as int)"
            sSQLCmd &= ",[NumericScale] = cast(ret_param.scale as int)"
            sSQLCmd &= ",[XmlSchemaNamespace] = isnull(xscret_param.name, N'')"
            sSQLCmd &= ",[XmlSchemaNamespaceSchema] = isnull(s2ret_param.name, N'')"
            ' is_xml_document 1 becomes 2 and any other value becomes 1. The result is 0 when
            ' there is no return parameter, because the outer join leaves it NULL. Only 2 adds the
            ' DOCUMENT keyword before the schema collection.
            sSQLCmd &= ",[XmlDocumentConstraint] = isnull( (case ret_param.is_xml_document when 1 then 2 else 1 end), 0)"

            sSQLCmd &= ",[AssemblyName] = asmbludf.name"
            sSQLCmd &= ",[ClassName] = amudf.assembly_class"
            sSQLCmd &= ",[MethodName] = amudf.assembly_method"
            sSQLCmd &= ",[ReturnsNullOnNullInput] = amudf.null_on_null_input"
            ' Encodes EXECUTE AS for the Select further down: a NULL principal becomes 1 (CALLER),
            ' -2 becomes 2 (OWNER), and any other principal id becomes 3, which writes the user
            ' name from the next column.
            sSQLCmd &= ",[ExecutionContext] = case isnull(amudf.execute_as_principal_id, -1) when -1 then 1 when -2 then 2 else 3 end"
            sSQLCmd &= ",[ExecutionContextPrincipal] = user_name(amudf.execute_as_principal_id)"

            sSQLCmd &= ",[FunctionType] = udf.Type"

            ' The return value is the output parameter; the outer join keeps objects that have no
            ' such row, leaving their return-type columns NULL.
            sSQLCmd &= " from sys.all_objects udf left join sys.all_parameters ret_param on ret_param.object_id = udf.object_id and ret_param.is_output = 1"
            sSQLCmd &= " left join sys.types usrt on usrt.user_type_id = ret_param.user_type_id"
            sSQLCmd &= " left join sys.schemas sret_param on sret_param.schema_id = usrt.schema_id"
            sSQLCmd &= " left join sys.types baset on baset.user_type_id = ret_param.system_type_id and baset.user_type_id = baset.system_type_id"
            sSQLCmd &= " left join sys.xml_schema_collections xscret_param on xscret_param.xml_collection_id = ret_param.xml_collection_id"
            sSQLCmd &= " left join sys.schemas s2ret_param on s2ret_param.schema_id = xscret_param.schema_id"
            ' Inner joins to assembly modules and assemblies keep only objects implemented in an
            ' assembly, each with its assembly, class and method names.
            sSQLCmd &= " join sys.assembly_modules amudf on amudf.object_id = udf.object_id"
            sSQLCmd &= " join sys.assemblies asmbludf on asmbludf.assembly_id = amudf.assembly_id"

            ' The same type filter is repeated in the parameter query so both passes see the same
            ' set of objects.
            If GetAggregateFunctions Then
                sSQLCmd &= " where udf.type = 'AF'"
            Else
                sSQLCmd &= " where udf.type in ('FS', 'FT')"
            End If

            ' Drops objects that are shipped with the server or that carry the
            ' microsoft_database_tools_support extended property at object level (class 1,
            ' minor_id 0).
            sSQLCmd &= " and 0 = case when udf.is_ms_shipped = 1 then 1 when (select major_id from sys.extended_properties where major_id = udf.object_id and minor_id = 0 and class = 1 and name = N'microsoft_database_tools_support')"
            sSQLCmd &= " is not null then 1 else 0 end"

            ' Names are embedded as N'...' literals with single quotes doubled, so a name such as
            ' O'Neil becomes N'O''Neil'.
            If Len(sSchema) Then sSQLCmd &= " and schema_name(udf.schema_id)=N'" & Replace(sSchema, "'", "''") & "'"
            If Len(sFunctionName) Then sSQLCmd &= " and udf.name=N'" & Replace(sFunctionName, "'", "''") & "'"

            ' ExecuteWithRs reports failure through its Boolean result and sError; the exception
            ' carries that message, and the Finally block closes any open reader.
            If Not (mvarTSQL.ExecuteWithRs(ExecuteOnServer, sSQLCmd, sError, oReadSP)) Then Throw New Exception(sError)

            ' With no matching objects the method returns at once and leaves
            ' dicFunctionDefinitions unchanged.
            If Not oReadSP.HasRows Then GoTo CloseAndExit

            IsTVF = False
            Do While (oReadSP.Read)

                ' object_id is the key that links this row to the parameter and column rows read
                ' later.
                iSPID = CInt(oReadSP.Item("ID"))

                ' sbTemp is reused for every row, so it is emptied before each script is built.
                sbTemp.Length = 0

                If GetAggregateFunctions Then

                    ' Both header forms carry <Parameters/>, which is replaced after the parameter
                    ' query; a parameterless object ends up with "()".
                    sbTemp.AppendLine("CREATE AGGREGATE [" & oReadSP.Item("Schema") & "].[" & oReadSP.Item("Name") & "](<Parameters/>)")

                Else

                    sbTemp.AppendLine("CREATE FUNCTION [" & oReadSP.Item("Schema") & "].[" & oReadSP.Item("Name") & "](<Parameters/>)")

                End If

                ' Table-valued functions get a column placeholder instead of a return type; the
                ' column query fills it later.
                If oReadSP.Item("FunctionType") = "FT" Then

                    sbTemp.Append("RETURNS TABLE (<ColumnAndDataTypeList/>) ")
                    If Not IsTVF Then IsTVF = True

                Else

                    sbTemp.Append("RETURNS [" & oReadSP.Item("DataTypeSchema") & "].[" & oReadSP.Item("DataType") & "]")

                    ' Type arguments are added only for types that take them: float gets
                    ' precision, decimal gets precision and scale, and string or binary types get
                    ' a length, where -1 or 0 is written as (max).
                    Select Case oReadSP.Item("DataType")

                        Case "real", "float"
                            sbTemp.Append("(" & oReadSP.Item("NumericPrecision") & ") ")

                        Case "decimal", "numeric"
                            sbTemp.Append("(" & oReadSP.Item("NumericPrecision") & "," & oReadSP.Item("NumericScale") & ") ")

                        Case "varchar", "nvarchar", "char", "nchar", "varbinary", "binary"

                            If oReadSP.Item("Length") = -1 Or oReadSP.Item("Length") = 0 Then
                                sbTemp.Append("(max) ")
                            Else
                                sbTemp.Append("(" & oReadSP.Item("Length") & ") ")
                            End If

                        Case "xml"

                            ' An xml return type gets a parenthesised schema collection only when
                            ' it has one; DOCUMENT is added when the encoded constraint is 2.
                            If Len(oReadSP.Item("XmlSchemaNamespace")) Then
                                sbTemp.Append("(" & IIf(oReadSP.Item("XmlDocumentConstraint") = 2, "DOCUMENT ", "") & "[" & oReadSP.Item("XmlSchemaNamespaceSchema") & "].[" & oReadSP.Item("XmlSchemaNamespace") & "]) ")
                            Else
                                sbTemp.Append(" ")
                            End If

                        Case Else
                            sbTemp.Append(" ")
                    End Select

                End If

                ' Only functions get the WITH clause and the AS keyword; aggregate scripts go
                ' straight to EXTERNAL NAME.
                If Not GetAggregateFunctions Then

                    sbTemp.Append("WITH ")

                    If oReadSP.Item("ReturnsNullOnNullInput") <> 0 Then
                        sbTemp.Append("RETURNS NULL ON NULL INPUT, ")
                    End If

                    sbTemp.Append("EXECUTE AS ")

                    Select Case oReadSP.Item("ExecutionContext")
                        Case 1
                            sbTemp.Append("CALLER")
                        Case 2
                            sbTemp.Append("OWNER")
                        Case Else
                            ' Named principals are written as a quoted literal with embedded
                            ' quotes doubled.
                            sbTemp.Append("'" & oReadSP.Item("ExecutionContextPrincipal").ToString.Replace("'", "''") & "'")
                    End Select

                    sbTemp.AppendLine()
                    sbTemp.AppendLine("AS")

                End If

                sbTemp.Append("EXTERNAL NAME [" & oReadSP.Item("AssemblyName") & "]")

                ' The class and method parts are each appended only when the catalog value is not
                ' NULL, so the name can have one, two or three bracketed parts.
                If Not IsDBNull(oReadSP.Item("ClassName")) Then sbTemp.Append(".[" & oReadSP.Item("ClassName") & "]")
                If Not IsDBNull(oReadSP.Item("MethodName")) Then sbTemp.Append(".[" & oReadSP.Item("MethodName") & "]")

                'Build up SP properties and add to dictionary of SP properties
                sbTemp.AppendLine()
                ' Each script ends with a GO batch separator on its own line.
                sbTemp.AppendLine("GO")

                ' CLR objects have no T-SQL body, so the session-setting flags, the startup and
                ' extended-procedure flags and the line number are fixed values.
                udfp.ExecIsAnsiNullsOn = False
                udfp.ExecIsQuotedIdentOn = False
                udfp.IsExtendedProc = False
                udfp.IsStartUp = False
                udfp.LineNumber = 0
                udfp.SPName = CStr(oReadSP.Item("Name"))
                udfp.Schema = CStr(oReadSP.Item("Schema"))
                ' A new StringBuilder for each row gives every entry its own text; the later
                ' Replace calls change this builder, and through it the stored entry.
                udfp.SQLText = New StringBuilder
                udfp.SQLText.Append(sbTemp.ToString)
                udfp.IsCLR = True

                udfp.ExtendedProperties = New List(Of String)()
                udfp.Columns = New Dictionary(Of String, Integer)()

                ' Dictionary.Add throws if the same object_id arrives twice.
                dicFunctionProperties.Add(iSPID, udfp)

            Loop

            ' The reader must be closed before oReadSP is reused for the next query.
            oReadSP.Close()

            'now we get the parameters
            sSQLCmd = "select "

            sSQLCmd &= " udf.[object_id]"
            ' The outer join gives a parameterless object one row with a NULL name, which becomes
            ' '' here and selects the empty-list branch below.
            sSQLCmd &= ",param_name = isnull(param.name,'')"
            sSQLCmd &= ",param.parameter_id"

            sSQLCmd &= ",[DataType] = usrt.name"
            sSQLCmd &= ",[DataTypeSchema] = sparam.name"
            sSQLCmd &= ",[Length] = cast(case when baset.name in (N'nchar', N'nvarchar') and param.max_length <> -1 then param.max_length/2 else param.max_length end as int)"
            sSQLCmd &= ",[NumericPrecision] = cast(param.precision as int)"
            sSQLCmd &= ",[NumericScale] = cast(param.scale as int)"

            sSQLCmd &= ",[XmlSchemaNamespace] = isnull(xscparam.name, N'')"
            sSQLCmd &= ",[XmlSchemaNamespaceSchema] = isnull(s2param.name, N'')"
            sSQLCmd &= ",[XmlDocumentConstraint] = isnull((case param.is_xml_document when 1 then 2 else 1 end),0)"
            sSQLCmd &= ",param.has_default_value"
            ' The default value is read in several forms because its base type decides below which
            ' form is written and how it is quoted.
            sSQLCmd &= ",default_valueIsNull = case when param.default_value is null then 1 else 0 end"
            sSQLCmd &= ",default_valueBaseType = sql_variant_property(param.default_value,'BaseType')"
            sSQLCmd &= ",default_valueAsNVarchar = convert(nvarchar(4000),param.default_value)"
            sSQLCmd &= ",default_valueAsVarchar = convert(varchar(8000),param.default_value)"
            sSQLCmd &= ",default_valueAsBinary = convert(varbinary(8000),param.default_value)"

            sSQLCmd &= " from sys.all_objects udf"
            sSQLCmd &= " left join sys.all_parameters param on (param.is_output = 0) AND (param.object_id=udf.object_id)"

            sSQLCmd &= " left join sys.types usrt on usrt.user_type_id = param.user_type_id"
            sSQLCmd &= " left join sys.schemas sparam on sparam.schema_id = usrt.schema_id"
            sSQLCmd &= " left join sys.types baset on baset.user_type_id = param.system_type_id and baset.user_type_id = baset.system_type_id"
            sSQLCmd &= " left join sys.xml_schema_collections xscparam on xscparam.xml_collection_id = param.xml_collection_id"
            sSQLCmd &= " left join sys.schemas s2param on s2param.schema_id = xscparam.schema_id"

            If GetAggregateFunctions Then
                sSQLCmd &= " where udf.type = 'AF'"
            Else
                sSQLCmd &= " where udf.type in ('FS', 'FT')"
            End If
            sSQLCmd &= " and 0 = case when udf.is_ms_shipped = 1 then 1 when (select major_id from sys.extended_properties where major_id = udf.object_id and minor_id = 0 and class = 1 and name = N'microsoft_database_tools_support') is not null then 1 else 0 end"

            If Len(sSchema) Then sSQLCmd &= " and schema_name(udf.schema_id)=N'" & Replace(sSchema, "'", "''") & "'"
            If Len(sFunctionName) Then sSQLCmd &= " and udf.name=N'" & Replace(sFunctionName, "'", "''") & "'"

            'This is needed for the StringBuilder code below to appear
            'the parameters in the correct order.
            sSQLCmd &= " order by"
            ' Ordering by object and parameter_id makes the comma-joined list match the declared
            ' order, e.g. "@a [sys].[int],@b [sys].[nvarchar](10)".
            sSQLCmd &= " udf.[object_id]"
            sSQLCmd &= ",param.parameter_id asc"

            If Not (mvarTSQL.ExecuteWithRs(ExecuteOnServer, sSQLCmd, sError, oReadSP)) Then Throw New Exception(sError)

            Do While (oReadSP.Read)

                iSPID = CInt(oReadSP.Item("object_id"))

                sbTemp.Length = 0

                ' Parameter names are written as stored, with no brackets added, unlike column
                ' names in the third pass.
                If Len(oReadSP.Item("param_name")) Then

                    sbTemp.Append(oReadSP.Item("param_name") & " [" & oReadSP.Item("DataTypeSchema") & "].[" & oReadSP.Item("DataType") & "]")

                    Select Case oReadSP.Item("DataType")

                        Case "real", "float"
                            sbTemp.Append("(" & oReadSP.Item("NumericPrecision") & ")")

                        Case "decimal", "numeric"
                            sbTemp.Append("(" & oReadSP.Item("NumericPrecision") & "," & oReadSP.Item("NumericScale") & ")")

                        Case "varchar", "nvarchar", "char", "nchar", "varbinary", "binary"

                            If oReadSP.Item("Length") = -1 Or oReadSP.Item("Length") = 0 Then
                                sbTemp.Append("(max)")
                            Else
                                sbTemp.Append("(" & oReadSP.Item("Length") & ")")
                            End If

                        Case "xml"

                            If Len(oReadSP.Item("XmlSchemaNamespace")) Then
                                sbTemp.Append("(" & IIf(oReadSP.Item("XmlDocumentConstraint") = 2, "DOCUMENT ", "") & "[" & oReadSP.Item("XmlSchemaNamespaceSchema") & "].[" & oReadSP.Item("XmlSchemaNamespace") & "])")
                            End If

                    End Select

                    ' A NULL default is written as "= NULL"; other defaults are written according
                    ' to their sql_variant base type.
                    If CBool(oReadSP.Item("has_default_value")) Then

                        If oReadSP.Item("default_valueIsNull") = 1 Then
                            sbTemp.Append(" = " & "NULL")
                        Else
                            Select Case oReadSP.Item("default_valueBaseType")
                                ' Character defaults have quotes doubled and are then wrapped, so
                                ' O'Brien becomes 'O''Brien' before ReplaceNonDisplayableChars
                                ' runs on the whole literal.
                                Case "varchar", "char"
                                    sDefaultValue = CStr(oReadSP.Item("default_valueAsVarchar"))
                                    If InStr(1, sDefaultValue, "'") <> 0 Then
                                        sDefaultValue = Replace(sDefaultValue, "'", "''")
                                    End If
                                    sDefaultValue = "'" & sDefaultValue & "'"

                                    sDefaultValue = ReplaceNonDisplayableChars(sDefaultValue)

                                    sbTemp.Append(" = " & sDefaultValue)
                                Case "nvarchar", "nchar"
                                    sDefaultValue = CStr(oReadSP.Item("default_valueAsNVarchar"))
                                    If InStr(1, sDefaultValue, "'") <> 0 Then
                                        sDefaultValue = Replace(sDefaultValue, "'", "''")
                                    End If
                                    ' Unicode defaults get the N prefix so the literal keeps its
                                    ' characters.
                                    sDefaultValue = "N'" & sDefaultValue & "'"

                                    sDefaultValue = ReplaceNonDisplayableChars(sDefaultValue)

                                    sbTemp.Append(" = " & sDefaultValue)
                                Case "varbinary", "binary"
                                    ' Binary defaults are written through BinaryToHex from the
                                    ' converted byte array.
                                    sbTemp.Append(" = " & BinaryToHex(CType(oReadSP.Item("default_valueAsBinary"), Array)))
                                Case Else
                                    ' Other base types such as int are written unquoted from their
                                    ' varchar form, e.g. "= 5".
                                    sbTemp.Append(" = " & oReadSP.Item("default_valueAsVarchar"))
                            End Select
                        End If

                    End If

                    ' The first parameter starts the list and later ones are prefixed with a
                    ' comma.
                    If dicSPDefinitions.ContainsKey(iSPID) Then
                        dicSPDefinitions.Item(iSPID).Append("," & sbTemp.ToString)
                    Else
                        dicSPDefinitions.Add(iSPID, New StringBuilder)
                        dicSPDefinitions.Item(iSPID).Append(sbTemp.ToString)
                    End If

                Else
                    ' Creates an empty list for a parameterless object so the replacement loop
                    ' below still finds a key for it.
                    dicSPDefinitions.Add(iSPID, New StringBuilder)
                End If

            Loop

            oReadSP.Close()

            ' Item throws if a function from the first pass has no entry here, so every collected
            ' function needs a row from the parameter query.
            For Each kSPProperty As System.Collections.Generic.KeyValuePair(Of Integer, CompAndSync.SPProperties) In dicFunctionProperties
                udfp = dicFunctionProperties.Item(kSPProperty.Key)
                udfp.SQLText.Replace("<Parameters/>", dicSPDefinitions.Item(kSPProperty.Key).ToString)
            Next kSPProperty

            'now we have the SQL text of the UDF definitions, we add the
            'column definitions for the TVFs.
            If IsTVF Then

                'Get definition of columns for table function here
                sSQLCmd = "select"
                ' Reads result-set columns of the table-valued functions that pass the same
                ' filters, in column_id order.
                sSQLCmd &= " udf.[object_id]"
                sSQLCmd &= ",sc.[name]"

                sSQLCmd &= ",[DataType] = usrt.name"
                sSQLCmd &= ",[DataTypeSchema] = sparam.name"
                sSQLCmd &= ",[Length] = cast(case when baset.name in (N'nchar', N'nvarchar') and sc.max_length <> -1 then sc.max_length/2 else sc.max_length end as int)"
                sSQLCmd &= ",[NumericPrecision] = cast(sc.precision as int)"
                sSQLCmd &= ",[NumericScale] = cast(sc.scale AS int)"

                sSQLCmd &= ",[XmlSchemaNamespace] = isnull(xscparam.name, N'')"
                sSQLCmd &= ",[XmlSchemaNamespaceSchema] = isnull(s2param.name, N'')"
                ' Unlike the earlier queries, this column holds the raw is_xml_document bit, which
                ' is why it is tested with CBool below.
                sSQLCmd &= ",[XmlDocumentConstraint] = sc.is_xml_document"
                sSQLCmd &= " from"
                sSQLCmd &= " sys.all_objects udf"
                sSQLCmd &= " join sys.columns sc on sc.[object_id]=udf.[object_id]"

                ' The inner joins to types and schemas keep only columns whose type has a schema
                ' name to write.
                sSQLCmd &= " join sys.types usrt on usrt.user_type_id = sc.user_type_id"
                sSQLCmd &= " join sys.schemas sparam on sparam.schema_id = usrt.schema_id"
                sSQLCmd &= " left join sys.types baset on baset.user_type_id = sc.system_type_id and baset.user_type_id = baset.system_type_id"
                sSQLCmd &= " left join sys.xml_schema_collections xscparam on xscparam.xml_collection_id = sc.xml_collection_id"
                sSQLCmd &= " left join sys.schemas s2param on s2param.schema_id = xscparam.schema_id"

                sSQLCmd &= " where"
                sSQLCmd &= " udf.type = 'FT'"

                sSQLCmd &= " and 0 = case when udf.is_ms_shipped = 1 then 1 when (select major_id from sys.extended_properties where major_id = udf.object_id and minor_id = 0 and class = 1 and name = N'microsoft_database_tools_support') is not null then 1 else 0 end"

                If Len(sSchema) Then sSQLCmd &= " and schema_name(udf.schema_id)=N'" & Replace(sSchema, "'", "''") & "'"
                If Len(sFunctionName) Then sSQLCmd &= " and udf.name=N'" & Replace(sFunctionName, "'", "''") & "'"

                'This is needed for the StringBuilder code below to appear
                'the parameters in the correct order.
                sSQLCmd &= " order by"
                sSQLCmd &= " udf.[object_id]"
                sSQLCmd &= ",sc.column_id asc"

                If Not (mvarTSQL.ExecuteWithRs(ExecuteOnServer, sSQLCmd, sError, oReadSP)) Then Throw New Exception(sError)

                ' The parameter lists have already been merged into the scripts, so the dictionary
                ' is emptied and reused for column lists.
                dicSPDefinitions.Clear()

                Do While (oReadSP.Read)

                    iSPID = CInt(oReadSP.Item("object_id"))

                    sbTemp.Length = 0

                    ' Column names are bracketed here, while parameter names keep their stored
                    ' form.
                    sbTemp.Append("[" & oReadSP.Item("name") & "] [" & oReadSP.Item("DataTypeSchema") & "].[" & oReadSP.Item("DataType") & "]")

                    Select Case oReadSP.Item("DataType")

                        Case "real", "float"
                            sbTemp.Append("(" & oReadSP.Item("NumericPrecision") & ")")

                        Case "decimal", "numeric"
                            sbTemp.Append("(" & oReadSP.Item("NumericPrecision") & "," & oReadSP.Item("NumericScale") & ")")

                        Case "varchar", "nvarchar", "char", "nchar", "varbinary", "binary"

                            If oReadSP.Item("Length") = -1 Or oReadSP.Item("Length") = 0 Then
                                sbTemp.Append("(max)")
                            Else
                                sbTemp.Append("(" & oReadSP.Item("Length") & ")")
                            End If

                        Case "xml"

                            If Len(oReadSP.Item("XmlSchemaNamespace")) Then
                                sbTemp.Append("(" & IIf(CBool(oReadSP.Item("XmlDocumentConstraint")), "DOCUMENT ", "") & "[" & oReadSP.Item("XmlSchemaNamespaceSchema") & "].[" & oReadSP.Item("XmlSchemaNamespace") & "])")
                            End If

                    End Select

                    ' Columns are joined with commas in column_id order, as in the parameter pass.
                    If dicSPDefinitions.ContainsKey(iSPID) Then
                        dicSPDefinitions.Item(iSPID).Append("," & sbTemp.ToString)
                    Else
                        dicSPDefinitions.Add(iSPID, New StringBuilder)
                        dicSPDefinitions.Item(iSPID).Append(sbTemp.ToString)
                    End If

                Loop

                oReadSP.Close()

                ' Only functions that have column rows are visited, so only their column
                ' placeholder is replaced.
                For Each kSPDef As System.Collections.Generic.KeyValuePair(Of Integer, StringBuilder) In dicSPDefinitions
                    udfp = dicFunctionProperties.Item(kSPDef.Key)
                    udfp.SQLText.Replace("<ColumnAndDataTypeList/>", kSPDef.Value.ToString)
                Next kSPDef

            End If

            'now this is important, we go through everything 
            'we've collected thus far, and add it to the main
            'collection (which is indexed using the name of the SP
            '[schema].[Name]).

            Dim sTemp As String

            ' Moves each finished entry to the caller's dictionary keyed by "[schema].[name]",
            ' e.g. "[dbo].[MyFunc]".
            For Each kSPDef As System.Collections.Generic.KeyValuePair(Of Integer, CompAndSync.SPProperties) In dicFunctionProperties

                udfp = kSPDef.Value

                sTemp = "[" & udfp.Schema & "].[" & udfp.SPName & "]"

                ' When the database is not case sensitive, keys are lowercased so lookups match
                ' regardless of case; Add throws if a key is already present, for example from an
                ' earlier call with the same dictionary.
                If Not Me.mvarDBIsCaseSensitive Then
                    dicFunctionDefinitions.Add(sTemp.ToLowerInvariant, kSPDef.Value)
                Else
                    dicFunctionDefinitions.Add(sTemp, kSPDef.Value)
                End If

            Next kSPDef

' Target of the early exit when the first query returns no rows; the Finally block closes any
' reader still open, including after an exception thrown while reading.
CloseAndExit:
        Finally
            If Not (oReadSP Is Nothing) AndAlso Not oReadSP.IsClosed Then oReadSP.Close()
        End Try

    End Sub

#End Region

End Class
