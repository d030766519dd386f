Partial Friend Class CompareDatabases

#Region " Partition Functions "

    ''' <summary>
    ''' Returns each partition function keyed by name as stored. RangeValues holds every boundary as
    ''' a T-SQL literal, in boundary order, and CreateStatement the CREATE PARTITION FUNCTION
    ''' statement. An empty Filter means every function.
    ''' </summary>
    Friend Function GetPartitionFunctionDefinitions(ByVal ExecuteOnServer As TSQL.Server, ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.PartitionFunctionProperties)
        ' The reader is declared outside Try so the Finally block can close it if a read or a
        ' conversion throws partway through a batch.
        Dim ors As SqlClient.SqlDataReader = Nothing
        Dim ErrMsg As String = String.Empty
        Dim pf As CompAndSync.PartitionFunctionProperties
        Dim TypeName As String
        ' Keys are names exactly as the server returns them. Case folding for matching between
        ' servers happens in NoPartitionFunctionsDiffer, not here.
        Dim dict As New Dictionary(Of String, CompAndSync.PartitionFunctionProperties)
        Try
            ' Each batch's Key is a condition on [name] placed after "where", and its Value goes
            ' to ExecuteWithRs. The results of all batches merge into one dictionary.
            For Each Batch In FilterBatches("[name]", Filter, False)
                ' The definitions query reads the names from #a, which this batch fills first.
                If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, _
                    "if object_id('tempdb..#a')is not null drop table #a select [name] into #a from sys.partition_functions where " & Batch.Key & " " & GetPartitionFunctionDefinitionsSQL(), _
                    ErrMsg, ors, Batch.Value) Then
                    ' A failed batch throws, so nothing is returned, even for batches that already
                    ' succeeded. The Finally block still closes the reader and drops #a.
                    Throw New Exception(ErrMsg)
                End If
                ' There is one row per boundary value, and the function columns repeat on each
                ' row. The first row for a name builds the header, and later rows only add
                ' boundaries.
                Do While ors.Read()
                    ' The type is read on every row because the literal format of each boundary
                    ' below depends on it.
                    TypeName = CStr(ors("t_name"))
                    If Not dict.ContainsKey(CStr(ors("name"))) Then
                        ' pf is a structure that is reused for each new name. The new Collection
                        ' keeps each function's boundary list separate.
                        pf.PartitionFunctionName = CStr(ors("name"))
                        pf.BoundaryValueOnRight = CBool(ors("boundary_value_on_right"))
                        pf.RangeValues = New Collection
                        pf.CreateStatement = "CREATE PARTITION FUNCTION " & QuotedIdentifier(pf.PartitionFunctionName) & "(" & TypeName
                        Select Case TypeName
                            Case "char", "varchar", "binary", "varbinary"
                                pf.CreateStatement &= "(" & ors("max_length") & ")"
                            Case "nchar", "nvarchar"
                                ' max_length counts bytes, so halving it gives characters for
                                ' Unicode types. For example, 40 gives nvarchar(20).
                                pf.CreateStatement &= "(" & ors("max_length") \ 2 & ")"
                            Case "decimal", "numeric"
                                ' For example, precision 18 and scale 2 give "(18,2)".
                                pf.CreateStatement &= "(" & ors("precision") & "," & ors("scale") & ")"
                            Case "datetime2", "datetimeoffset", "time"
                                pf.CreateStatement &= "(" & ors("scale") & ")"
                        End Select
                        ' collation_name is set only when it is not the database default.
                        If Not IsDBNull(ors("collation_name")) Then pf.CreateStatement &= " COLLATE " & ors("collation_name")
                        ' The statement is left open, for example "...(int) AS RANGE RIGHT FOR
                        ' VALUES (", and is closed after every batch has been read.
                        pf.CreateStatement &= ") AS RANGE " & IIf(pf.BoundaryValueOnRight, "RIGHT", "LEFT") & " FOR VALUES ("
                        ' The stored copy shares the Collection with pf, so boundaries added
                        ' through dict(name) land in the stored entry.
                        dict.Add(pf.PartitionFunctionName, pf)
                    End If
                    ' A function without boundaries comes as one row whose values are all null.
                    If Not IsDBNull(ors("as_varbinary")) Then
                        ' as_varbinary is the null check for every type, although the value itself
                        ' is read from the column that matches the type family.
                        Select Case TypeName
                            Case "binary", "varbinary"
                                ' Binary boundaries are written as hex literals.
                                dict(CStr(ors("name"))).RangeValues.Add(BinaryToHex(ors("as_varbinary")))
                            Case "char", "varchar"
                                ' Embedded quotes are doubled, so O'Neil becomes 'O''Neil'.
                                dict(CStr(ors("name"))).RangeValues.Add("'" & CStr(ors("as_varchar")).Replace("'", "''") & "'")
                            Case "date", "datetime", "datetime2", "datetimeoffset", "smalldatetime", "time"
                                dict(CStr(ors("name"))).RangeValues.Add("'" & CStr(ors("as_datetime")) & "'")
                            Case "bigint", "int", "smallint", "tinyint", "bit", "decimal", "numeric", "money", "smallmoney", "float", "real"
                                ' Numeric boundaries are written unquoted, as the text of
                                ' as_numeric.
                                dict(CStr(ors("name"))).RangeValues.Add(CStr(ors("as_numeric")))
                            Case Else
                                ' Types not listed above, such as nchar and nvarchar, become
                                ' Unicode literals with their quotes doubled.
                                dict(CStr(ors("name"))).RangeValues.Add("N'" & CStr(ors("as_nvarchar")).Replace("'", "''") & "'")
                        End Select
                    End If
                Loop
                ' The same reader variable is reused by the next batch, so it is closed here
                ' first.
                ors.Close()
            Next
        Finally
            If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
            ' The temp table is dropped even after a failure. The outcome of this cleanup is not
            ' checked.
            mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", ErrMsg)
        End Try

        ' The statements are closed once all boundaries are in.
        For Each Name As String In New List(Of String)(dict.Keys)
            pf = dict(Name)
            Dim Values As New List(Of String)
            For Each Value As String In pf.RangeValues
                Values.Add(Value)
            Next
            ' For example, boundaries 10 and 20 give "FOR VALUES (10, 20)", and a function with no
            ' boundaries gets "FOR VALUES ()".
            pf.CreateStatement &= String.Join(", ", Values.ToArray) & ")"
            ' pf is a copy of the structure, so the finished statement must be stored back into
            ' dict.
            dict(Name) = pf
        Next
        Return dict
    End Function

    ''' <summary>
    ''' Only functions present on both sides are compared, by their CREATE statement. Each pair that
    ''' differs goes into g_colPartitionFunctionsSource and g_colPartitionFunctionsTarget under the
    ''' target name, where GetPartitionFunctionDefinition and UpdatePartitionFunction find them.
    ''' Leaving through StopProcessing returns False.
    ''' </summary>
    Friend Function NoPartitionFunctionsDiffer(ByRef PartitionFunctionsDiffer As Collection) As Boolean
        Dim SourceFunctions As New Dictionary(Of String, CompAndSync.PartitionFunctionProperties)
        Dim Key As String
        ' The output and both globals are reset first, even when processing has stopped, so pairs
        ' from an earlier run never remain.
        PartitionFunctionsDiffer = New Collection
        g_colPartitionFunctionsSource = New Collection
        g_colPartitionFunctionsTarget = New Collection
        If g_oUserSettings.StopProcessing Then Return False

        For Each pf As CompAndSync.PartitionFunctionProperties In GetPartitionFunctionDefinitions(TSQL.Server.Source, New List(Of String)).Values
            ' If the database is not case-sensitive, names are lowercased so that "PF_Date" and
            ' "pf_date" pair up.
            SourceFunctions.Add(IIf(mvarDBIsCaseSensitive, pf.PartitionFunctionName, pf.PartitionFunctionName.ToLowerInvariant), pf)
        Next
        ' Without source functions there is nothing to pair, so the result is True even if the
        ' target has functions.
        If SourceFunctions.Count = 0 Then Return True
        If g_oUserSettings.StopProcessing Then Return False

        For Each TargetFunction As CompAndSync.PartitionFunctionProperties In GetPartitionFunctionDefinitions(TSQL.Server.Target, New List(Of String)).Values
            Key = IIf(mvarDBIsCaseSensitive, TargetFunction.PartitionFunctionName, TargetFunction.PartitionFunctionName.ToLowerInvariant)
            ' A function that exists on only one side is never reported here. Only matching names
            ' with different statements count.
            If SourceFunctions.ContainsKey(Key) AndAlso SourceFunctions(Key).CreateStatement <> TargetFunction.CreateStatement Then
                ' The raw target name is wrapped in brackets, for example "[pfDate]".
                PartitionFunctionsDiffer.Add("[" & TargetFunction.PartitionFunctionName & "]")
                ' Both globals use the same target-name key, so a source and target pair can be
                ' fetched together.
                g_colPartitionFunctionsTarget.Add(TargetFunction, TargetFunction.PartitionFunctionName)
                g_colPartitionFunctionsSource.Add(SourceFunctions(Key), TargetFunction.PartitionFunctionName)
            End If
        Next

        PartitionFunctionsDiffer = SortOutCollection(PartitionFunctionsDiffer)
        ' True only when no pair differed.
        Return (PartitionFunctionsDiffer.Count = 0)
    End Function

#End Region

#Region " Partition Schemes "

    ''' <summary>
    ''' Only schemes present on both sides are compared, by their CREATE statement, which names the
    ''' function and the filegroups. Leaving through StopProcessing returns False.
    ''' </summary>
    Friend Function NoPartitionSchemasDiffer(ByRef PartitionSchemasDiffer As Collection) As Boolean
        ' Only the statement is kept per scheme, because schemes fill no global collection for
        ' later syncing.
        Dim SourceSchemes As New Dictionary(Of String, String)
        Dim Key As String
        PartitionSchemasDiffer = New Collection
        If g_oUserSettings.StopProcessing Then Return False

        For Each ps As CompAndSync.PartitionSchemeProperties In GetPartitionSchemeDefinitions(TSQL.Server.Source, New List(Of String)).Values
            ' The key is folded the same way as for functions, so matching follows the database's
            ' case sensitivity.
            SourceSchemes.Add(IIf(mvarDBIsCaseSensitive, ps.PartitionSchemeName, ps.PartitionSchemeName.ToLowerInvariant), ps.CreateStatement)
        Next
        ' No source schemes means True, whatever the target holds.
        If SourceSchemes.Count = 0 Then Return True
        If g_oUserSettings.StopProcessing Then Return False

        For Each TargetScheme As CompAndSync.PartitionSchemeProperties In GetPartitionSchemeDefinitions(TSQL.Server.Target, New List(Of String)).Values
            Key = IIf(mvarDBIsCaseSensitive, TargetScheme.PartitionSchemeName, TargetScheme.PartitionSchemeName.ToLowerInvariant)
            ' Schemes on only one side are skipped, and a scheme's function or filegroup change
            ' shows up only through its statement text.
            If SourceSchemes.ContainsKey(Key) AndAlso SourceSchemes(Key) <> TargetScheme.CreateStatement Then
                PartitionSchemasDiffer.Add("[" & TargetScheme.PartitionSchemeName & "]")
            End If
        Next

        PartitionSchemasDiffer = SortOutCollection(PartitionSchemasDiffer)
        ' True only when every scheme present on both sides has an identical statement.
        Return (PartitionSchemasDiffer.Count = 0)
    End Function

#End Region

End Class
