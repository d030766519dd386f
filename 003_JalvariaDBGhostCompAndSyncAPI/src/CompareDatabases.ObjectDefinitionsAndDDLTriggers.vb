' Compares object definitions between the source and target databases and builds scripts from
' them. It fetches module text, compares defaults and rules by their normalised definitions,
' compares user defined data types and sequences property by property, scripts a function's
' permissions, and assembles DDL trigger batches. Each "No...Differ" check resets its ByRef
' collection and fills it with "[schema].[name]" entries. It passes the collection through
' SortOutCollection and returns True only when the result is empty. Several checks poll
' g_oUserSettings.StopProcessing and return False, so False means either differences were found or
' the run was stopped. Missing-object checks all delegate to NoneMissing.
Imports Jalvaria.DBGhost.Common
Imports System.Data.SqlClient
Partial Friend Class CompareDatabases

#Region "Private member variables"

#End Region

#Region "Comparison"

    ''' <summary>
    ''' Returns an object's module text from the chosen server. On SQL2005_VN or later it runs a
    ''' single object_definition query. On older servers it runs sp_helptext, which returns the text
    ''' over several rows, and the rows are concatenated in order. Both name parts get "]" doubled
    ''' for the bracketed identifier and "'" doubled for the string literal, so schema "a]b" becomes
    ''' "[a]]b]". Failure raises the error text from ExecuteWithRs. Rows that are blank after
    ''' trimming are skipped, so a NULL or missing definition yields an empty string.
    ''' </summary>
    Friend Function GetObjectDefinition(ByVal Schema As String, ByVal ObjectName As String, ByVal FromServer As TSQL.Server) As String

        Dim sSQL As String
        Dim sErrorString As String
        Dim oReader As SqlDataReader = Nothing
        Dim oValue As Object
        Dim oDDL As Text.StringBuilder
        Dim nServerVersion As Integer

        Try
            oDDL = New Text.StringBuilder
            ' IIf evaluates both version properties before choosing the source or target value.
            nServerVersion = CInt(IIf(FromServer = TSQL.Server.Source, Me.ServerSourceMajorVersion, Me.ServerTargetMajorVersion))
            If nServerVersion >= SQL2005_VN Then
                'Uses the functionality of sys.sql_modules
                sSQL = "select object_definition(object_id('[" & _
                       Replace(Replace(Schema, "]", "]]"), "'", "''") & "].[" & _
                       Replace(Replace(ObjectName, "]", "]]"), "'", "''") & "]'))"
            Else
                sSQL = "sp_helptext '[" & _
                       Replace(Replace(Schema, "]", "]]"), "'", "''") & "].[" & _
                       Replace(Replace(ObjectName, "]", "]]"), "'", "''") & "]'"
            End If
            sErrorString = String.Empty
            If mvarTSQL.ExecuteWithRs(FromServer, sSQL, sErrorString, oReader) = False Then

                Throw New System.Exception(sErrorString)

            Else

                Do While oReader.Read()
                    oValue = oReader.Item(0)
                    ' A NULL from object_definition gives DBNull, whose ToString is empty, so it
                    ' is skipped here. Blank-line rows from sp_helptext are also dropped, so the
                    ' joined text can lose empty lines.
                    If oValue.ToString.Trim.Length > 0 Then
                        oDDL.Append(oValue)
                    End If
                Loop

            End If

            GetObjectDefinition = oDDL.ToString

        Finally
            'close the reader if it is set and still open
            If ((oReader) IsNot Nothing) Then
                If (oReader.IsClosed = False) Then
                    oReader.Close()
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Shared comparison for defaults and rules only; any other type throws before the collection
    ''' is touched. It compares only the names present in both databases, after passing both
    ''' definitions through RemoveSpuriosCharactersFromString, and records a mismatch under the
    ''' source schema and name. Objects found on one side only are left to NoneMissing.
    ''' </summary>
    Private Function ObjectsAllSame(ByRef ObjectCollection As Collection, ByVal ObjType As DatabaseObjectTypes) As Boolean

        Dim objectsOfThisType As Dictionary(Of String, DefaultRuleProperties)
        Dim targetObjectsOfThisType As Dictionary(Of String, DefaultRuleProperties)
        Dim uniqueName As String
        Dim srcDefinition As String
        Dim trgDefinition As String
        Dim objectProperties As DefaultRuleProperties

        Select Case ObjType
            Case DatabaseObjectTypes.db_Default, _
                 DatabaseObjectTypes.db_Rule
            Case Else
                Throw New System.Exception("Object " & _
                                           ObjType.ToString & _
                                           " type not handled.")
        End Select

        ' Reset before the early returns, so callers get an empty collection rather than stale
        ' contents when the target has nothing.
        ObjectCollection = New Collection
        targetObjectsOfThisType = GetDefaultRuleDefinitions(TSQL.Server.Target, _
                                                            New List(Of CreateObjectScripts.SchemaObjectNameType), _
                                                            ObjType)
        ' With no target defaults or rules there is nothing to pair, so the result is True even if
        ' the source has some.
        If targetObjectsOfThisType.Count = 0 Then
            Return True
        End If

        If ObjType = DatabaseObjectTypes.db_Default Then
            objectsOfThisType = SourceDatabaseDefaultDefinitions(New List(Of CreateObjectScripts.SchemaObjectNameType))
        Else
            objectsOfThisType = SourceDatabaseRuleDefinitions(New List(Of CreateObjectScripts.SchemaObjectNameType))
        End If

        For Each entry As KeyValuePair(Of String, DefaultRuleProperties) In objectsOfThisType

            ' A stop request abandons the loop and returns False, leaving the collection partly
            ' filled and unsorted.
            If g_oUserSettings.StopProcessing Then Return False

            uniqueName = entry.Key

            If targetObjectsOfThisType.ContainsKey(uniqueName) Then

                objectProperties = entry.Value
                srcDefinition = RemoveSpuriosCharactersFromString(objectProperties.definition)
                trgDefinition = RemoveSpuriosCharactersFromString(targetObjectsOfThisType(uniqueName).definition)

                If srcDefinition <> trgDefinition Then

                    ObjectCollection.Add("[" & objectProperties.schema & "].[" & objectProperties.name & "]")

                End If

            End If

        Next

        If g_oUserSettings.StopProcessing Then
            Return False
        End If

        ' The sorted result replaces the collection, and its emptiness decides the return value.
        ObjectCollection = SortOutCollection(ObjectCollection)

        Return ObjectCollection.Count = 0

    End Function

    ''' <summary>
    ''' Pairs each target type with the source entry of the same key; the source dictionary holds
    ''' only the types selected for processing. Table types are compared on their table_type_syntax
    ''' alone. Other types are compared field by field, and each step runs only while every earlier
    ''' field matched, so the first mismatch settles the result. Differences are recorded under the
    ''' target schema and name.
    ''' </summary>
    Public Function NoUDDTsDiffer(ByRef UDDTsDiffer As Collection) As Boolean

        Dim uniqueName As String
        Dim targetObject As UserDefinedDataTypeProperties
        Dim srcObject As UserDefinedDataTypeProperties
        Dim identical As Boolean
        'get source user defined data type metadata.
        'INCLUDES just those which have been selected
        'for processing
        Dim sourceUDDTCollection As Dictionary(Of String, UserDefinedDataTypeProperties) = _
            GetSourceUserDefinedDataTypeMetaData

        UDDTsDiffer = New Collection

        For Each entry As KeyValuePair(Of String, UserDefinedDataTypeProperties) In _
                    GetTargetUserDefinedDataTypeMetaData

            uniqueName = entry.Key
            If sourceUDDTCollection.ContainsKey(uniqueName) = True Then

                srcObject = sourceUDDTCollection.Item(uniqueName)
                targetObject = entry.Value

                ' Or evaluates both flags. If either side is a table type, only the syntax text
                ' decides, so a table type paired with a scalar type is compared by that text too.
                If srcObject.is_table_type Or targetObject.is_table_type Then

                    identical = srcObject.table_type_syntax.Equals(targetObject.table_type_syntax)

                Else
                    '
                    'case sensitive comparison
                    '
                    If mvarDBIsCaseSensitive Then

                        identical = srcObject.assembly_class = targetObject.assembly_class

                        If identical Then
                            identical = srcObject.assembly_name = targetObject.assembly_name
                        End If

                        If identical Then
                            identical = srcObject.default_name = targetObject.default_name
                        End If

                        If identical Then
                            identical = srcObject.default_schema = targetObject.default_schema
                        End If

                        If identical Then
                            identical = srcObject.owner = targetObject.owner
                        End If

                        If identical Then
                            identical = srcObject.rule_name = targetObject.rule_name
                        End If

                        If identical Then
                            identical = srcObject.rule_schema = targetObject.rule_schema
                        End If

                    Else
                        '
                        'case insensitive comparison
                        '
                        identical = srcObject.assembly_class.ToLowerInvariant = _
                            targetObject.assembly_class.ToLowerInvariant

                        If identical Then
                            identical = srcObject.assembly_name.ToLowerInvariant = _
                                targetObject.assembly_name.ToLowerInvariant
                        End If

                        If identical Then
                            identical = srcObject.default_name.ToLowerInvariant = _
                                targetObject.default_name.ToLowerInvariant
                        End If

                        If identical Then
                            identical = srcObject.default_schema.ToLowerInvariant = _
                                targetObject.default_schema.ToLowerInvariant
                        End If

                        If identical Then
                            identical = srcObject.owner.ToLowerInvariant = _
                                targetObject.owner.ToLowerInvariant
                        End If

                        If identical Then
                            identical = srcObject.rule_name.ToLowerInvariant = _
                                targetObject.rule_name.ToLowerInvariant
                        End If

                        If identical Then
                            identical = srcObject.rule_schema.ToLowerInvariant = _
                                targetObject.rule_schema.ToLowerInvariant
                        End If

                    End If

                    ' These fields are compared without lowering in both modes, since case folding
                    ' applies only to the name-like fields above.
                    If identical Then
                        identical = srcObject.system_name = targetObject.system_name
                    End If

                    If identical Then
                        identical = srcObject.is_assembly_type = targetObject.is_assembly_type
                    End If

                    If identical Then
                        identical = srcObject.is_nullable = targetObject.is_nullable
                    End If

                    If identical Then
                        identical = srcObject.max_length = targetObject.max_length
                    End If

                    If identical Then
                        identical = srcObject.precision = targetObject.precision
                    End If

                    If identical Then
                        identical = srcObject.scale = targetObject.scale
                    End If

                End If


                If identical = False Then

                    UDDTsDiffer.Add("[" & _
                                    targetObject.schema & _
                                    "].[" & _
                                    targetObject.name & _
                                    "]")

                End If

            End If

        Next

        UDDTsDiffer = SortOutCollection(UDDTsDiffer)
        Return UDDTsDiffer.Count = 0

    End Function

    ''' <summary>
    ''' Passes the user defined data type object type and the direction flag to NoneMissing.
    ''' </summary>
    Public Function NoUDDTsMissing(ByRef MissingUDDTs As Collection, ByVal InTarget As Boolean) As Boolean
        Return NoneMissing(MissingUDDTs, DatabaseObjectTypes.db_UserDefinedDataType, InTarget)
    End Function

    Public Function NoSequencesMissing(ByRef MissingSequences As Collection, ByVal InTarget As Boolean) As Boolean
        Return NoneMissing(MissingSequences, DatabaseObjectTypes.db_SequenceObject, InTarget)
    End Function

    ''' <summary>
    ''' Compares sequences that exist in both databases. The structural settings are always
    ''' compared. current_value and start_value count only when includeValueDiffs is True. For
    ''' example, two sequences with increment 1 and current values 50 and 10 are reported only when
    ''' that flag is set.
    ''' </summary>
    Public Function NoSequencesDiffer(ByRef SequencesDiffer As Collection, ByVal includeValueDiffs As Boolean) As Boolean

        ' The source structures are loaded before the stop check, so a stop request still costs
        ' this query.
        Dim srcI As Dictionary(Of String, SequenceProperties) = GetSequenceStructures(TSQL.Server.Source)
        Dim uniqueName As String
        Dim trgProps As SequenceProperties
        Dim srcProps As SequenceProperties
        Dim isDifferent As Boolean

        SequencesDiffer = New Collection

        If g_oUserSettings.StopProcessing Then
            Return False
        End If

        '
        'nothing to compare if no sequence definitions in source
        '
        If srcI.Count = 0 Then Return True

        For Each trgProps In GetSequenceStructures(TSQL.Server.Target).Values

            ' The target key is rebuilt as "[schema].[name]" and lowercased for case-insensitive
            ' databases. A match depends on the source dictionary using the same key form.
            uniqueName = "[" & trgProps.schemaName & "].[" & trgProps.name & "]"
            If mvarDBIsCaseSensitive = False Then uniqueName = uniqueName.ToLowerInvariant

            If srcI.ContainsKey(uniqueName) Then

                srcProps = srcI.Item(uniqueName)
                isDifferent = False

                ' Or evaluates every comparison, so all eight properties are read even after a
                ' mismatch.
                If (srcProps.cache_size <> trgProps.cache_size) _
                Or (srcProps.increment <> trgProps.increment) _
                Or (srcProps.is_cached <> trgProps.is_cached) _
                Or (srcProps.is_cycling <> trgProps.is_cycling) _
                Or (srcProps.maximum_value <> trgProps.maximum_value) _
                Or (srcProps.minimum_value <> trgProps.minimum_value) _
                Or (srcProps.precision <> trgProps.precision) _
                Or (srcProps.typeName <> trgProps.typeName) Then
                    isDifferent = True
                End If

                If includeValueDiffs Then

                    If (srcProps.current_value <> trgProps.current_value) _
                    Or (srcProps.start_value <> trgProps.start_value) Then
                        isDifferent = True
                    End If

                End If

                If isDifferent Then

                    SequencesDiffer.Add("[" & trgProps.schemaName & "].[" & trgProps.name & "]")

                End If

            End If

        Next

        ' A stop during or after the loop discards the result as False instead of reporting what
        ' was collected.
        If g_oUserSettings.StopProcessing Then
            Return False
        End If

        SequencesDiffer = SortOutCollection(SequencesDiffer)
        Return SequencesDiffer.Count() = 0

    End Function

    Public Function NoDefaultsDiffer(ByRef DefaultsDiffer As Collection) As Boolean
        Return ObjectsAllSame(DefaultsDiffer, DatabaseObjectTypes.db_Default)
    End Function

    Public Function NoDefaultsMissing(ByRef MissingDefaults As Collection, ByVal InTarget As Boolean) As Boolean
        Return NoneMissing(MissingDefaults, DatabaseObjectTypes.db_Default, InTarget)
    End Function

    Public Function NoRulesDiffer(ByRef RulesDiffer As Collection) As Boolean
        Return ObjectsAllSame(RulesDiffer, DatabaseObjectTypes.db_Rule)
    End Function

    Public Function NoRulesMissing(ByRef MissingRules As Collection, ByVal InTarget As Boolean) As Boolean
        Return NoneMissing(MissingRules, DatabaseObjectTypes.db_Rule, InTarget)
    End Function

    ''' <summary>
    ''' Function comparison reuses the stored procedure comparison, passing True as its second
    ''' argument.
    ''' </summary>
    Public Function NoUDFsDiffer(ByRef UDFsDiffer As Collection) As Boolean
        Return NoSPsDiffer(UDFsDiffer, True)
    End Function

    ''' <summary>
    ''' Normalises a procedure definition for comparison. It removes the first case-insensitive
    ''' "create procedure " and then the first "create proc ", so "CREATE PROCEDURE dbo.x" and
    ''' "create proc dbo.x" both reduce to "dbo.x". Replace starts at position 1 with a count of 1,
    ''' so the whole string is kept and only one occurrence of each prefix is dropped.
    ''' </summary>
    Private Function TrimUpSpDefinition(ByVal sDefinition As String) As String

        sDefinition = RemoveSpuriosCharactersFromString(sDefinition)
        If InStr(1, sDefinition, "create procedure ", CompareMethod.Text) <> 0 Then
            sDefinition = Replace(sDefinition, _
                                  "create procedure ", _
                                  "", _
                                  1, _
                                  1, _
                                  CompareMethod.Text)
        End If
        If InStr(1, sDefinition, "create proc ", CompareMethod.Text) <> 0 Then
            sDefinition = Replace(sDefinition, _
                                  "create proc ", _
                                  "", _
                                  1, _
                                  1, _
                                  CompareMethod.Text)
        End If

        TrimUpSpDefinition = sDefinition

    End Function

    ''' <summary>
    ''' Builds a script of GRANT and DENY statements for one object, reading
    ''' sys.database_permissions with column names joined for column-level entries. Each row becomes
    ''' one statement followed by a GO line. With no rows the result is Nothing. A query failure
    ''' raises vbObjectError + 1001, whose message holds the object name, the numeric server value
    ''' and the server's error text.
    ''' </summary>
    Friend Function Get2005UDFPermissions(ByVal sSchema As String, _
                                          ByVal sName As String, _
                                          ByVal ExecuteOn As TSQL.Server) As String

        '
        'only data stored in sys.database_permissions
        '(available in 2005 SP0 onwards)  is considered
        '
        Dim sSQL As String
        Dim sStmt As String
        Dim oReader As SqlDataReader = Nothing
        Dim sErrorString As String = String.Empty

        Try

            ' isnull turns the column name into '' for object-level permissions, which the
            ' ColumnName tests below rely on.
            sSQL = "select ToPrincipal = user_name(p.grantee_principal_id)," & _
                   "AsPrincipal = user_name(p.grantor_principal_id)," & _
                   "ColumnName = isnull(sc.[name],'')," & _
                   "p.permission_name,p.state"

            sSQL &= " from sys.database_permissions p left join sys.columns sc " & _
                    "on p.major_id = sc.[object_id] and sc.column_id = p.minor_id"

            sSQL &= " where p.major_id = object_id('[" & _
                    Replace(Replace(sSchema, "]", "]]"), "'", "''") & _
                    "].[" & _
                    Replace(Replace(sName, "]", "]]"), "'", "''") & _
                    "]')"

            If mvarTSQL.ExecuteWithRs(ExecuteOn, _
                                       sSQL, _
                                       sErrorString, _
                                       oReader) = False Then

                Err.Raise(vbObjectError + 1001, _
                              "Function Get2005UDFPermissions", _
                              "[" & sSchema & _
                                "].[" & sName & _
                                "];ExecuteOn=" & _
                                CInt(ExecuteOn) & vbNewLine & sErrorString)

            End If

            ' sSQL is reused as the output accumulator. Appending to Nothing in VB yields just the
            ' appended text, so the first statement starts the script cleanly.
            sSQL = Nothing

            Do While oReader.Read()

                sStmt = Nothing

                Select Case oReader.Item("state")

                    ' State G is a plain grant and W is a grant with grant option. Every other
                    ' state is scripted as DENY.
                    Case "G", "W"

                        sStmt = "GRANT " & oReader.Item("permission_name") & " "
                        ' A non-empty column name produces a column list, for example "GRANT
                        ' SELECT (col1) ".
                        If oReader.Item("ColumnName") <> "" Then
                            sStmt = sStmt & "(" & _
                                    oReader.Item("ColumnName") & ") "
                        End If

                    Case Else

                        sStmt = "DENY " & oReader.Item("permission_name") & " "
                        If oReader.Item("ColumnName") <> "" Then
                            sStmt = sStmt & "(" & _
                                    oReader.Item("ColumnName") & ") "
                        End If

                End Select

                sStmt = sStmt & "ON [" & _
                        sSchema & _
                        "].[" & _
                        sName & "] " & _
                         "TO [" & _
                        oReader.Item("ToPrincipal") & "] "

                ' Only W adds the grant option. A row with state W, permission SELECT, no column,
                ' grantee u1 and grantor dbo gives "GRANT SELECT ON [s].[n] TO [u1] WITH GRANT
                ' OPTION AS [dbo]".
                If oReader.Item("state") = "W" Then
                    sStmt &= "WITH GRANT OPTION "
                End If

                sStmt = sStmt & _
                    "AS [" & _
                    oReader.Item("AsPrincipal") & "]"

                sSQL = sSQL & sStmt & vbNewLine & _
                "GO" & vbNewLine

            Loop

            ' Closed here on the normal path; the Finally block covers the exception path.
            oReader.Close()
            Return sSQL

        Finally

            'close the reader if it is set and still open
            If ((oReader) IsNot Nothing) Then
                If (oReader.IsClosed = False) Then
                    oReader.Close()
                End If
            End If

        End Try

    End Function

    ''' <summary>
    ''' Looks up the trigger by name on the given server and scripts it with the overload below.
    ''' </summary>
    Friend Function GetDDLTriggerCreateBatch(ByVal sName As String, _
                                             ByVal ExecuteOnServer As TSQL.Server) As String

        Return GetDDLTriggerCreateBatch(GetDDLTriggerDefinition(sName, ExecuteOnServer))

    End Function

    ''' <summary>
    ''' Builds the create batch for a database-level DDL trigger. The trigger text comes first, then
    ''' a firing-order statement, then a DISABLE statement if the trigger is disabled. Each part is
    ''' followed by GO and a blank line. A first-order definition takes priority, so the last-order
    ''' definition is emitted only when the first one is empty. FireFirstDef and FireLastDef are
    ''' read with Length, so both must be non-Nothing.
    ''' </summary>
    Friend Function GetDDLTriggerCreateBatch(ByVal trigger As DDLTriggerProperties) As String

        Dim sb As Text.StringBuilder

        sb = New Text.StringBuilder()
        sb.AppendLine(trigger.SQLText)
        sb.AppendLine("GO")
        sb.AppendLine()

        If trigger.FireFirstDef.Length > 0 Then
            sb.AppendLine(trigger.FireFirstDef)
            sb.AppendLine("GO")
            sb.AppendLine()
        ElseIf trigger.FireLastDef.Length > 0 Then
            sb.AppendLine(trigger.FireLastDef)
            sb.AppendLine("GO")
            sb.AppendLine()
        End If

        If trigger.ExecIsTriggerDisabled Then
            sb.AppendLine("DISABLE TRIGGER [" & trigger.Name & "] ON DATABASE")
            sb.AppendLine("GO")
            sb.AppendLine()
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Normalises the name into a dictionary key before looking it up. It is lowercased for
    ''' case-insensitive comparisons, and one enclosing pair of brackets is stripped, so "[MyTrig]"
    ''' becomes "mytrig". The dictionary indexer throws KeyNotFoundException when no trigger has
    ''' that key.
    ''' </summary>
    Friend Function GetDDLTriggerDefinition(ByVal sName As String, _
                                            ByVal ExecuteOnServer As TSQL.Server) As DDLTriggerProperties

        Dim uniqueName As String = _
            CStr(IIf(ComparisonIsCaseSensitive, _
                sName, _
                sName.ToLowerInvariant))

        If uniqueName.StartsWith("[") And uniqueName.EndsWith("]") Then
            uniqueName = uniqueName.Substring(1, uniqueName.Length - 2)
        End If

        ' Calls GetDDLTriggerDefinitions for the server on every lookup.
        Return GetDDLTriggerDefinitions(ExecuteOnServer)(uniqueName)

    End Function

    ''' <summary>
    ''' Calls the two-argument overload with a new empty list.
    ''' </summary>
    Friend Function GetDDLTriggerDefinitions(ByVal ExecuteOnServer As TSQL.Server) As Dictionary(Of String, DDLTriggerProperties)
        Return GetDDLTriggerDefinitions(ExecuteOnServer, New List(Of String))
    End Function

#End Region

End Class
