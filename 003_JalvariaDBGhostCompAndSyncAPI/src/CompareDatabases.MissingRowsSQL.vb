Partial Friend Class CompareDatabases

#Region " Get Missing Rows "

    ''' <summary>
    ''' Builds one SELECT that finds the rows of tbl missing in the target (InTarget) or, otherwise,
    ''' the target rows missing in the source. Rows are matched on the source key columns and the
    ''' filter applies to both sides. It runs on the source for the UseSource scenario and on the
    ''' target otherwise; the other database is named with three parts on one server and read
    ''' through OPENROWSET across two. bGetCountOnly gives count(*); otherwise it returns the key
    ''' columns (bKeyColumnsOnly) or the data columns, converted as GetCountOfRowsThatDifferSQL
    ''' converts them, for display when DataForDisplay is set. It has no ORDER BY, so callers can
    ''' use it as a derived table.
    ''' </summary>
    Friend Function GetMissingRowsSQL(ByVal tbl As CompAndSync.DataComparisonOptionsForTables, ByVal InTarget As Boolean, ByVal bGetCountOnly As Boolean, ByVal bKeyColumnsOnly As Boolean, ByVal DataForDisplay As Boolean) As String
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim ErrMsg As String = String.Empty
        Dim KeyColumns As New List(Of String)
        Dim KeyList As New Text.StringBuilder
        Dim OnClause As New Text.StringBuilder
        Dim Columns As New Text.StringBuilder
        Dim TableName As String = QuotedIdentifier(tbl.schema) & "." & QuotedIdentifier(tbl.name)
        Dim Filter As String = tbl.FilterWhereClause
        Dim RunOnSource As Boolean = (g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource)
        ' The rows are read from the source when they are missing in the target.
        Dim RowsAreLocal As Boolean = (InTarget = RunOnSource)

        Try
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, GetTableKeyColumnsSQL(tbl.schema, tbl.name, mvarServerSourceMajorVersion), ErrMsg, dr) Then
                Throw New Exception(ErrMsg)
            End If
            Do While dr.Read
                Dim Key As String = QuotedIdentifier(CStr(dr("c_name")))
                KeyColumns.Add(CStr(dr("c_name")))
                KeyList.Append(Key & ",")
                ' Keys are matched the way GetCountOfRowsThatDifferSQL matches them.
                If Len(dr("collation")) <> 0 Then
                    OnClause.Append("x." & Key & " collate " & dr("collation") & "=y." & Key & " collate " & dr("collation") & " and ")
                ElseIf dr("physical_data_type") = "real" Then
                    OnClause.Append("ltrim(str(x." & Key & ",400,8))=ltrim(str(y." & Key & ",400,8)) and ")
                ElseIf dr("physical_data_type") = "float" Then
                    OnClause.Append("ltrim(str(x." & Key & ",400,16))=ltrim(str(y." & Key & ",400,16)) and ")
                Else
                    OnClause.Append("x." & Key & "=y." & Key & " and ")
                End If
            Loop
            dr.Close()
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try
        ' Rows are matched on the key, so a table without one has no missing rows to find.
        If KeyColumns.Count = 0 Then Throw New Exception("Table " & TableName & " has no primary key or unique index to match its rows on.")
        KeyList.Length -= 1
        OnClause.Length -= 5

        If Not bGetCountOnly Then
            Dim cols As New Collection
            Dim Allowed As Dictionary(Of String, Integer)
            Dim DataType As String
            GetTableColumnProperties(tbl.schema, tbl.name, TSQL.Server.Source, cols, True)
            If ComparisonIsCaseSensitive Then
                Allowed = New Dictionary(Of String, Integer)
            Else
                Allowed = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If
            ' As in GetDataViaDBGSQL, every source column takes part unless a column list is supplied
            ' and missing columns are not to take the source value.
            If tbl.SuppliedColumnList.Count <> 0 And tbl.RuleForMissingColumnsOnInsert <> CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue Then
                For Each c As String In tbl.SuppliedColumnList
                    Allowed.Add(c, 0)
                Next
            End If
            For Each col As CompAndSync.ColumnProperties In cols
                DataType = IIf(col.data_type_based_on.Length = 0, col.data_type, col.data_type_based_on)
                If bKeyColumnsOnly Then
                    If Not KeyColumns.Contains(col.name) Then Continue For
                ElseIf (Allowed.Count <> 0 And Not Allowed.ContainsKey(col.name)) Or DataType = "timestamp" Or col.is_computed Or col.is_column_set _
                    Or col.generated_always_type <> CompAndSync.GeneratedAlwaysType.NOT_APPLICABLE Then
                    Continue For
                End If
                Columns.Append(MissingRowsColumn(col.name, DataType, DataForDisplay) & ",")
            Next
            Columns.Length -= 1
        End If

        ' The filter is user text for this table. An OPENROWSET carries it in its own query; otherwise
        ' it is applied here, and inside not exists its column names bind to y.
        Dim SQL As New Text.StringBuilder("select ")
        SQL.Append(IIf(bGetCountOnly, "count(*)", Columns.ToString))
        SQL.Append(" from " & IIf(RowsAreLocal, TableName, OtherDatabaseTable(TableName, "*", Filter, RunOnSource)) & " x where ")
        If (RowsAreLocal Or g_oUserSettings.ServersAreTheSame) And Not String.IsNullOrEmpty(Filter) Then SQL.Append("(" & Filter & ") and ")
        SQL.Append("not exists(select 1 from " & IIf(RowsAreLocal, OtherDatabaseTable(TableName, KeyList.ToString, Filter, RunOnSource), TableName) & " y where " & OnClause.ToString)
        If (Not RowsAreLocal Or g_oUserSettings.ServersAreTheSame) And Not String.IsNullOrEmpty(Filter) Then SQL.Append(" and (" & Filter & ")")
        SQL.Append(")")
        Return SQL.ToString
    End Function

    ''' <summary>
    ''' One select-list entry, aliased by the column name. Dates become ISO 8601 text, real and float
    ''' fixed-point text, and sql_variant its bytes followed by five property columns (for display,
    ''' its value and kind instead); for display, text, ntext and image are shortened.
    ''' </summary>
    Private Shared Function MissingRowsColumn(ByVal Name As String, ByVal DataType As String, ByVal DataForDisplay As Boolean) As String
        Dim Col As String = QuotedIdentifier(Name)
        Dim x As String = "x." & Col
        Select Case DataType
            Case "date", "datetime", "smalldatetime", "datetime2", "datetimeoffset", "time"
                Return Col & "=convert(varchar(33)," & x & ",126)"
            Case "real"
                Return Col & "=ltrim(str(" & x & ",400,8))"
            Case "float"
                Return Col & "=ltrim(str(" & x & ",400,16))"
            Case "sql_variant"
                If DataForDisplay Then
                    Return Col & "=convert(varbinary," & x & ")," & QuotedIdentifier(Name & "_ActualValue") & "=case when sql_variant_property(" & x & ",'BaseType')in('binary','varbinary')" & _
                        " then 'See previous column for binary data displayed as hexidecimal.' else convert(nvarchar(4000)," & x & ") end," & _
                        QuotedIdentifier(Name & "_DataType") & "=case when sql_variant_property(" & x & ",'BaseType')in('char','nchar','nvarchar','varchar') then 'character'" & _
                        " when sql_variant_property(" & x & ",'BaseType')in('binary','varbinary') then 'binary' else 'numeric' end"
                End If
                Return Col & "=convert(varbinary(8000)," & x & ")," & _
                    QuotedIdentifier(Name & "_BaseType") & "=convert(sysname,sql_variant_property(" & x & ",'BaseType'))," & _
                    QuotedIdentifier(Name & "_Precision") & "=convert(int,sql_variant_property(" & x & ",'Precision'))," & _
                    QuotedIdentifier(Name & "_Scale") & "=convert(int,sql_variant_property(" & x & ",'Scale'))," & _
                    QuotedIdentifier(Name & "_Collation") & "=convert(sysname,sql_variant_property(" & x & ",'Collation'))," & _
                    QuotedIdentifier(Name & "_MaxLength") & "=convert(int,sql_variant_property(" & x & ",'MaxLength'))"
            Case "image"
                If DataForDisplay Then Return Col & "=convert(varbinary," & x & ")"
            Case "ntext"
                If DataForDisplay Then Return Col & "=convert(nvarchar(4000)," & x & ")"
            Case "text"
                If DataForDisplay Then Return Col & "=convert(varchar(4000)," & x & ")"
        End Select
        Return x
    End Function

    ''' <summary>
    ''' The table in the database that the query does not run in: a three-part name on one server,
    ''' or an OPENROWSET reading SelectList (and the filter) from the other server, built as
    ''' GetCountOfRowsThatDifferSQL builds it.
    ''' </summary>
    Private Function OtherDatabaseTable(ByVal TableName As String, ByVal SelectList As String, ByVal Filter As String, ByVal RunOnSource As Boolean) As String
        Dim Other As String
        With g_oUserSettings
            Other = QuotedIdentifier(IIf(RunOnSource, .dbTarget, .dbSource)) & "." & TableName
            If .ServersAreTheSame Then Return Other

            Dim Server As String = IIf(RunOnSource, .ServerTargetAsIP, .ServerSourceAsIP)
            Dim UID As String = CStr(IIf(RunOnSource, .UIDTarget, .UIDSource)).Replace("'", "''")
            Dim PWD As String = CStr(IIf(RunOnSource, .PWDTarget, .PWDSource)).Replace("'", "''")
            ' The provider follows the version of the server that runs the query.
            Dim OldProvider As Boolean = IIf(RunOnSource, ServerSourceMajorVersion, ServerTargetMajorVersion) <= SQL2000_VN
            Dim Query As String = "select " & SelectList & " from " & Other
            If Not String.IsNullOrEmpty(Filter) Then Query &= " where " & Filter
            Query = Query.Replace("'", "''")
            If IIf(RunOnSource, .UseNTAuthenticationTarget, .UseNTAuthenticationSource) Then
                Return "OPENROWSET('" & IIf(OldProvider, "SQLOLEDB", "SQLNCLI") & "','Server=" & Server & ";Trusted_Connection=yes','" & Query & "')"
            ElseIf OldProvider Then
                Return "OPENROWSET('SQLOLEDB','" & Server & "';'" & UID & "';'" & PWD & "','" & Query & "')"
            Else
                Return "OPENROWSET('SQLNCLI','Server=" & Server & ";UID=" & UID & ";PWD=" & PWD & "','" & Query & "')"
            End If
        End With
    End Function

#End Region

End Class
