Partial Friend Class CompareDatabases

#Region " Filters "

    ''' <summary>
    ''' Splits Names into groups of at most 1000 and gives, for each group, the condition
    ''' "Column in (@n0,@n1,...)" with the names as its parameters. ByObjectId wraps each parameter in
    ''' object_id(), for names given as "[schema].[name]". An empty list gives one group, "1=1".
    ''' </summary>
    Private Shared Function FilterBatches(ByVal Column As String, ByVal Names As List(Of String), ByVal ByObjectId As Boolean) As List(Of KeyValuePair(Of String, SqlClient.SqlParameter()))
        Dim Batches As New List(Of KeyValuePair(Of String, SqlClient.SqlParameter()))
        If Names.Count = 0 Then
            Batches.Add(New KeyValuePair(Of String, SqlClient.SqlParameter())("1=1", New SqlClient.SqlParameter() {}))
        End If
        For i As Integer = 0 To Names.Count - 1 Step 1000
            Dim Condition As New Text.StringBuilder(Column & " in (")
            Dim Values As New List(Of SqlClient.SqlParameter)
            For j As Integer = 0 To Math.Min(999, Names.Count - 1 - i)
                If j <> 0 Then Condition.Append(",")
                Condition.Append(IIf(ByObjectId, "object_id(@n" & j & ")", "@n" & j))
                Values.Add(New SqlClient.SqlParameter("@n" & j, Names(i + j)))
            Next
            Batches.Add(New KeyValuePair(Of String, SqlClient.SqlParameter())(Condition.Append(")").ToString, Values.ToArray))
        Next
        Return Batches
    End Function

    ''' <summary>
    ''' Gives each schema and name pair as "[schema].[name]", with "]" doubled, for object_id().
    ''' </summary>
    Private Shared Function QuotedNames(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As List(Of String)
        Dim Names As New List(Of String)
        For Each f As CreateObjectScripts.SchemaObjectNameType In Filter
            Names.Add(QuotedIdentifier(f.Schema) & "." & QuotedIdentifier(f.ObjectName))
        Next
        Return Names
    End Function

    ''' <summary>
    ''' The dictionary key of a schema-scoped object: "[schema].[name]", lower-cased when the
    ''' database is not case sensitive.
    ''' </summary>
    Private Function ObjectKey(ByVal Schema As String, ByVal Name As String) As String
        Return IIf(mvarDBIsCaseSensitive, "[" & Schema & "].[" & Name & "]", ("[" & Schema & "].[" & Name & "]").ToLowerInvariant)
    End Function

#End Region

#Region " Schemas "

    Friend Function GetSchemaDefinition(ByVal SchemaName As String, ByVal Server As TSQL.Server) As CompAndSync.SchemaProperties
        Dim f As New List(Of String)
        f.Add(SchemaName)
        ' Item(0) throws ArgumentOutOfRangeException when no schema has the name.
        With New List(Of CompAndSync.SchemaProperties)(GetSchemaDefinitions(Server, f).Values)
            Return .Item(0)
        End With
    End Function

    Friend Function GetSchemaDefinitions(ByVal Server As TSQL.Server) As Dictionary(Of String, CompAndSync.SchemaProperties)
        Return GetSchemaDefinitions(Server, New List(Of String))
    End Function

    ''' <summary>
    ''' Returns the owner of each schema and the statement that sets it, keyed by schema name; the
    ''' keys ignore case when the database does. An empty Filter means every schema, and that source
    ''' result is kept in g_dicSchemasSource.
    ''' </summary>
    Friend Function GetSchemaDefinitions(ByVal Server As TSQL.Server, ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.SchemaProperties)
        Dim ors As SqlClient.SqlDataReader = Nothing
        Dim ErrMsg As String = String.Empty
        Dim oSchema As CompAndSync.SchemaProperties
        Dim colDefinitions As Dictionary(Of String, CompAndSync.SchemaProperties)
        If mvarDBIsCaseSensitive Then
            colDefinitions = New Dictionary(Of String, CompAndSync.SchemaProperties)
        Else
            colDefinitions = New Dictionary(Of String, CompAndSync.SchemaProperties)(StringComparer.InvariantCultureIgnoreCase)
        End If
        Try
            For Each Batch In FilterBatches("s.[name]", Filter, False)
                ' The schemas left out are those the schema lists of GetDatabaseObjects leave out.
                If Not mvarTSQL.ExecuteWithRs(Server, _
                    "select s.[name],auth=dp.[name] from sys.schemas s join sys.database_principals dp on dp.principal_id=s.principal_id" & _
                    " where s.[name]<>'repllinkproxy' and s.[name] not like 'MSmerge_%' and s.[name] not like 'MSReplPAL_%' and s.[name]<>'MStran_PAL_role' and " & Batch.Key, _
                    ErrMsg, ors, Batch.Value) Then
                    Throw New Exception(ErrMsg)
                End If
                Do While ors.Read()
                    oSchema.SchemaName = CStr(ors("name"))
                    oSchema.AUTHORIZATION = CStr(ors("auth"))
                    oSchema.AlterAuthorizationStatement = "ALTER AUTHORIZATION ON SCHEMA::" & QuotedIdentifier(oSchema.SchemaName) & " TO " & QuotedIdentifier(oSchema.AUTHORIZATION)
                    oSchema.extended_properties = New List(Of String)
                    colDefinitions.Add(oSchema.SchemaName, oSchema)
                Loop
                ors.Close()
            Next
        Finally
            If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
        End Try

        If Server = TSQL.Server.Source Then
            If Not g_oUserSettings.ExcludeExtendedProperties Then
                ' Extended property keys are bare schema names, like the dictionary keys.
                For Each EP In GetExtendedProperties(DatabaseObjectTypes.db_Schema, String.Empty, String.Empty, String.Empty)
                    If colDefinitions.ContainsKey(EP.Key) Then colDefinitions(EP.Key).extended_properties.AddRange(EP.Value)
                Next
            End If
            If Filter.Count = 0 Then g_dicSchemasSource = colDefinitions
        End If
        Return colDefinitions
    End Function

#End Region

#Region " Synonyms "

    Friend Function GetSynonymDefinition(ByVal Schema As String, ByVal SynonymName As String, ByVal Server As TSQL.Server) As CompAndSync.SynonymProperties
        Dim f As New List(Of CreateObjectScripts.SchemaObjectNameType)
        Dim n As CreateObjectScripts.SchemaObjectNameType
        n.Schema = Schema
        n.ObjectName = SynonymName
        f.Add(n)
        ' Item(0) throws ArgumentOutOfRangeException when no synonym has the name.
        With New List(Of CompAndSync.SynonymProperties)(GetSynonymDefinitions(Server, f).Values)
            Return .Item(0)
        End With
    End Function

    ''' <summary>
    ''' Returns the CREATE SYNONYM statement of each synonym, keyed as ObjectKey gives. An empty
    ''' Filter means every synonym. Extended properties are read for the source only.
    ''' </summary>
    Friend Function GetSynonymDefinitions(ByVal Server As TSQL.Server, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, CompAndSync.SynonymProperties)
        Dim ors As SqlClient.SqlDataReader = Nothing
        Dim ErrMsg As String = String.Empty
        Dim oSynonym As CompAndSync.SynonymProperties
        Dim colDefinitions As New Dictionary(Of String, CompAndSync.SynonymProperties)
        Try
            For Each Batch In FilterBatches("sy.[object_id]", QuotedNames(Filter), True)
                If Not mvarTSQL.ExecuteWithRs(Server, _
                    "select [schema]=schema_name(sy.[schema_id]),sy.[name],sy.base_object_name from sys.synonyms sy where sy.is_ms_shipped=0 and " & Batch.Key, _
                    ErrMsg, ors, Batch.Value) Then
                    Throw New Exception(ErrMsg)
                End If
                Do While ors.Read()
                    oSynonym.SynonymSchema = CStr(ors("schema"))
                    oSynonym.SynonymName = CStr(ors("name"))
                    ' base_object_name is stored fully quoted, so it is written as it stands.
                    oSynonym.CreateStatement = "CREATE SYNONYM " & QuotedIdentifier(oSynonym.SynonymSchema) & "." & QuotedIdentifier(oSynonym.SynonymName) & " FOR " & CStr(ors("base_object_name"))
                    oSynonym.extended_properties = New List(Of String)
                    colDefinitions.Add(ObjectKey(oSynonym.SynonymSchema, oSynonym.SynonymName), oSynonym)
                Loop
                ors.Close()
            Next
        Finally
            If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
        End Try

        If Server = TSQL.Server.Source AndAlso Not g_oUserSettings.ExcludeExtendedProperties Then
            For Each EP In GetExtendedProperties(DatabaseObjectTypes.db_Synonym, String.Empty, String.Empty, String.Empty)
                Dim Key As String = IIf(mvarDBIsCaseSensitive, EP.Key, EP.Key.ToLowerInvariant)
                If colDefinitions.ContainsKey(Key) Then colDefinitions(Key).extended_properties.AddRange(EP.Value)
            Next
        End If
        Return colDefinitions
    End Function

    ''' <summary>
    ''' Only synonyms present on both sides are compared, by their CREATE statement. A synonym on one
    ''' side only is never reported. Leaving through StopProcessing returns False.
    ''' </summary>
    Friend Function NoSynonymsDiffer(ByRef SynonymsDiffer As Collection) As Boolean
        Dim SourceSynonyms As Dictionary(Of String, CompAndSync.SynonymProperties)
        SynonymsDiffer = New Collection
        If g_oUserSettings.StopProcessing Then Return False

        SourceSynonyms = GetSynonymDefinitions(TSQL.Server.Source, New List(Of CreateObjectScripts.SchemaObjectNameType))
        If SourceSynonyms.Count = 0 Then Return True
        If g_oUserSettings.StopProcessing Then Return False

        For Each kvpTargetPair In GetSynonymDefinitions(TSQL.Server.Target, New List(Of CreateObjectScripts.SchemaObjectNameType))
            If SourceSynonyms.ContainsKey(kvpTargetPair.Key) AndAlso _
                SourceSynonyms(kvpTargetPair.Key).CreateStatement <> kvpTargetPair.Value.CreateStatement Then
                SynonymsDiffer.Add("[" & kvpTargetPair.Value.SynonymSchema & "].[" & kvpTargetPair.Value.SynonymName & "]")
            End If
        Next

        SynonymsDiffer = SortOutCollection(SynonymsDiffer)
        Return (SynonymsDiffer.Count = 0)
    End Function

#End Region

End Class
