' Builds the SQL used to compare row contents of a table between servers. GetTableName looks up a
' table or view in INFORMATION_SCHEMA on the source or target server and, when it is found,
' overwrites the caller's owner and name with the stored values. GetRowCheckSumSQL reads the
' source table's key columns, then its column properties, and composes one select that returns the
' key values, a binary_checksum over the chosen non-key columns and a numeric sum over them, with
' an optional filter. Both methods run their queries through mvarTSQL and close the data reader in
' Finally.
Option Strict Off
Option Explicit On

Imports Jalvaria.DBGhost.Common
Imports System.Text

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Owner and TableName are ByRef: they change only when a matching row comes back, and any
    ''' exception is swallowed, so on failure the caller keeps its own values.
    ''' </summary>
    Friend Sub GetTableName(ByRef Owner As String, ByRef TableName As String, ByVal FromTarget As Boolean, ByVal IsTable As Boolean)
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim msg As String = String.Empty

        Try
            Dim sqlStr As String
            ' Single quotes in the names are doubled so that they can sit inside the string
            ' literals.
            sqlStr = "select TABLE_SCHEMA,TABLE_NAME from INFORMATION_SCHEMA.TABLES where TABLE_NAME='" & Replace(TableName, "'", "''") & "' and TABLE_SCHEMA='" & Replace(Owner, "'", "''") & "' and TABLE_TYPE="
            sqlStr = sqlStr & IIf(IsTable, "'" & "BASE TABLE" & "'", "'" & "VIEW" & "'")
            If mvarTSQL.ExecuteWithRs(IIf(FromTarget, TSQL.Server.Target, TSQL.Server.Source), sqlStr, msg, rs) Then
                If rs.HasRows Then
                    ' Only the first matching row is read.
                    rs.Read()
                    Owner = rs(0)
                    TableName = rs(1)
                End If
            End If

        Catch objError As Exception
            'Function error.
        Finally
            ' The reader is closed whether the query succeeded, failed or threw.
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns SQL text only and runs no comparison itself; there is no Catch, so a failed
    ''' key-column query or any other error reaches the caller.
    ''' </summary>
    Public Function GetRowCheckSumSQL(ByVal tbl As CompAndSync.DataComparisonOptionsForTables) As String
        Dim strBin_Chk As New StringBuilder
        Dim strSum_Chk As New StringBuilder
        Dim strKeyColumns As New StringBuilder
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim msg As String = String.Empty
        Dim KeyColumnsStr As String
        Dim colname As String
        Dim owner As String = tbl.schema
        Dim objectName As String = tbl.name


        Dim oColProps As CompAndSync.ColumnProperties

        Try
            ' The key-column query runs on the source server only, and its message becomes the
            ' exception text.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, GetTableKeyColumnsSQL(owner, objectName, mvarServerSourceMajorVersion), msg, rs) Then
                Throw New Exception(msg)
            End If

            If rs.HasRows Then
                Do While rs.Read
                    colname = rs("c_name")
                    ' Each key column is emitted as "[name]". The converting branches add "=expr,"
                    ' so the bracketed name becomes the output column's alias, while other types
                    ' add only ",".
                    strKeyColumns.Append("[" & colname & "]")
                    If rs("physical_data_type").ToString.Contains("datetime") Or rs("physical_data_type") = "time" Or rs("physical_data_type") = "date" Then
                        ' Date and time keys become ISO 8601 text (style 126) so that their values
                        ' compare as strings.
                        strKeyColumns.Append("=convert(varchar(33),[" & colname & "],126),")
                    ElseIf rs("physical_data_type") = "sql_variant" Then
                        strKeyColumns.Append("=convert(varbinary(8000),[" & colname & "]),")
                        ' A sql_variant key is expanded into extra columns for its base type,
                        ' precision, scale, collation and max length, so these properties are
                        ' returned with the key.
                        strKeyColumns.Append("[" & colname & "_BaseType]=convert(sysname,sql_variant_property(" & "[" & colname & "]" & ",'BaseType')),")
                        strKeyColumns.Append("[" & colname & "_Precision]=convert(int,sql_variant_property(" & "[" & colname & "]" & ",'Precision')),")
                        strKeyColumns.Append("[" & colname & "_Scale]=convert(int,sql_variant_property(" & "[" & colname & "]" & ",'Scale')),")
                        strKeyColumns.Append("[" & colname & "_Collation]=convert(sysname,sql_variant_property(" & "[" & colname & "]" & ",'Collation')),")
                        strKeyColumns.Append("[" & colname & "_MaxLength]=convert(int,sql_variant_property(" & "[" & colname & "]" & ",'MaxLength')),")
                    ElseIf rs("physical_data_type") = "real" Then
                        '23 chars in a number, 400 is enough for 
                        'constants in comparisons are highest precendence
                        'try with 1.7976931348623158E+308 
                        strKeyColumns.Append("=ltrim(str(" & "[" & colname & "]" & ",400,8)),")

                    ElseIf rs("physical_data_type") = "float" Then
                        '23 chars in a number, 400 is enough for 
                        'constants in comparisons are highest precendence
                        'try with 1.7976931348623158E+308
                        strKeyColumns.Append("=ltrim(str(" & "[" & colname & "]" & ",400,16)),")

                    Else
                        strKeyColumns.Append(",")
                    End If

                Loop
                ' Drops the trailing comma, but only when at least one key row was read.
                strKeyColumns.Length -= 1
            End If
            rs.Close()

            ' The key list is kept as a string so that the loop below can skip key columns with a
            ' substring search on "[name]".
            KeyColumnsStr = strKeyColumns.ToString()

            Dim tp As New Collection
            GetTableColumnProperties(owner, objectName, TSQL.Server.Source, tp, True)
            Dim columns As Dictionary(Of String, Integer)
            ' The dictionary's comparer follows the global case-sensitivity setting, so column
            ' names match the same way.
            If (GlobalsAndUtilsModule.g_oCompareDatabases.ComparisonIsCaseSensitive) Then
                columns = New Dictionary(Of String, Integer)()
            Else
                columns = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If

            ' With no supplied list, every column whose generated_always_type is 0 is used. A
            ' supplied list is taken as given, and a duplicate name makes Dictionary.Add throw.
            If tbl.SuppliedColumnList.Count = 0 Then

                For Each oColProps In tp
                    If oColProps.generated_always_type = 0 Then
                        columns.Add(oColProps.name, 0)
                    End If

                Next
            Else
                For Each suppliedColumnName As String In tbl.SuppliedColumnList
                    columns.Add(suppliedColumnName, 0)
                Next

            End If



            Dim basetype As String

            ' Columns are emitted in tp order, and supplied names that are not found in tp produce
            ' nothing.
            For Each oColProps In tp
                If columns.ContainsKey(oColProps.name) Then

                    ' basetype uses data_type_based_on when it is set, otherwise data_type; only
                    ' the timestamp test uses it.
                    basetype = IIf(oColProps.data_type_based_on.Length = 0, oColProps.data_type, oColProps.data_type_based_on)

                    'If strKeyColumns doesn't contain this column name, create a CS for it.
                    If Not KeyColumnsStr.Contains("[" & oColProps.name & "]") AndAlso (basetype <> "timestamp" And Not oColProps.is_column_set And Not oColProps.is_computed) Then
                        ' Timestamp, column-set and computed columns were excluded just above, so
                        ' they never enter Bin_Chk.
                        Select Case oColProps.data_type
                            Case "image"
                                ' Large object types are converted to 8000-byte or 4000-character
                                ' forms, so only that leading part affects the checksum.
                                strBin_Chk.Append("convert(varbinary(8000)," & "[" & oColProps.name & "]" & "),")
                            Case "text"
                                strBin_Chk.Append("convert(varchar(8000)," & "[" & oColProps.name & "]" & ")" & _
                                    IIf(oColProps.collation_name <> "", " collate " & oColProps.collation_name & ",", ","))
                            Case "ntext"
                                strBin_Chk.Append("convert(nvarchar(4000)," & "[" & oColProps.name & "]" & ")" & _
                                    IIf(oColProps.collation_name <> "", " collate " & oColProps.collation_name & ",", ","))
                            Case "char", "nchar", "varchar", "nvarchar"
                                ' Each underscore is replaced with the result of ascii('_'), and
                                ' the column's own collation is appended when it has one.
                                strBin_Chk.Append("replace(" & "[" & oColProps.name & "]" & ",'_',ascii('_'))" & _
                                    IIf(oColProps.collation_name <> "", " collate " & oColProps.collation_name & ",", ","))
                            Case "real"
                                '23 chars in a number, 400 is enough for 
                                'constants in comparisons are highest precendence
                                'try with 1.7976931348623158E+308 
                                strBin_Chk.Append("ltrim(str(" & "[" & oColProps.name & "]" & ",400,8)),")
                            Case "float"
                                '23 chars in a number, 400 is enough for 
                                'constants in comparisons are highest precendence
                                'try with 1.7976931348623158E+308 
                                strBin_Chk.Append("ltrim(str(" & "[" & oColProps.name & "]" & ",400,16)),")
                            Case Else
                                strBin_Chk.Append("[" & oColProps.name & "]" & _
                                    IIf(oColProps.collation_name <> "", " collate " & oColProps.collation_name & ",", ","))
                        End Select
                    End If

                    'If strKeyColumns doesn't contain this column name, create a SC for it.
                    If Not KeyColumnsStr.Contains("[" & oColProps.name & "]") Then
                        ' Sum_Chk skips only key columns. Integers are widened to decimal(38,0)
                        ' before addition, nulls add 0, text, ntext and image add their byte
                        ' length, strings add len, and other types add nothing.
                        Select Case oColProps.data_type
                            Case "bigint", "int", "smallint", "tinyint"
                                strSum_Chk.Append(" convert(decimal(38,0),isnull(" & "[" & oColProps.name & "]" & ",0)) +")
                            Case "decimal", "float", "money", "numeric", "real", "smallmoney"
                                strSum_Chk.Append(" isnull(" & "[" & oColProps.name & "]" & ",0) +")
                            Case "text", "ntext", "image"
                                strSum_Chk.Append(" isnull(datalength(" & "[" & oColProps.name & "]" & "),0) +")
                            Case "char", "nchar", "varchar", "nvarchar"
                                strSum_Chk.Append(" isnull(len(" & "[" & oColProps.name & "]" & "),0) +")
                        End Select
                    End If
                End If
            Next

            ' An empty list becomes "0" so that binary_checksum(0) and "0 + (0)" stay valid SQL;
            ' otherwise the trailing comma or plus is cut.
            If strBin_Chk.Length = 0 Then
                strBin_Chk.Append("0")
            Else
                strBin_Chk.Length -= 1
            End If

            If strSum_Chk.Length = 0 Then
                strSum_Chk.Append("0")
            Else
                strSum_Chk.Length -= 1
            End If

            ' Example: for key Id int and column Name varchar with collation C, the result is
            ' "select [Id],Bin_Chk = binary_checksum(replace([Name],'_',ascii('_')) collate
            ' C),Sum_Chk = 0 + ( isnull(len([Name]),0) ) from [dbo].[T]".
            Dim sbRowChkSumSQL As New StringBuilder()
            With sbRowChkSumSQL
                .Append("select ")
                .Append(KeyColumnsStr)
                .Append(",Bin_Chk = binary_checksum(")
                .Append(strBin_Chk.ToString)
                .Append("),Sum_Chk = 0 + (")
                .Append(strSum_Chk.ToString)
                ' Closing brackets in the schema and object names are doubled so that they stay
                ' valid bracketed identifiers.
                .Append(") from [" & Replace(owner, "]", "]]") & "].[" & Replace(objectName, "]", "]]") & "]")
                If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then

                    ' The filter text is appended verbatim after "where".
                    .Append(" where " & tbl.FilterWhereClause)
                End If
            End With
            Return sbRowChkSumSQL.ToString 'Return the SQL.

        Finally
            ' This covers the path where an exception left the key-column reader open.
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
        End Try

    End Function
End Class
