' Pulls the rows of one table that differ between the source and target databases so they can be
' compared or synchronized. GetKeyIDsOfRowsThatDifferViaDBG runs the same checksum query on both
' servers and matches rows by a key string built from every non-checksum column. For each matched
' row whose checksums differ, it records a pair of SQL predicates: one using the result-set column
' names and one using the target's column names. GetDataViaDBGForUpdateSQL takes those pairs,
' either passed in or computed on first use, and copies the matching rows into the temporary table
' #a on the chosen server. It then returns a SELECT that reads #a in identity order. That returned
' text can only run on a session that still sees the #a these calls filled.
Imports System.Data.SqlClient
Imports CompAndSync = Jalvaria.DBGhost.Common.CompAndSyncDataModel
Imports System.Text
Imports CommonModule = Jalvaria.DBGhost.Common.Common

Partial Friend Class CompareDatabases

#Region " Member Variables "

#End Region

    ''' <summary>
    ''' Builds and runs the statements that fill #a on the source (UseSource True) or target server,
    ''' then returns the final SELECT text. dicKeys is ByRef, so when it comes in empty it is filled
    ''' here and the caller can pass the same pairs back for the other side.
    ''' </summary>
    Private Function GetDataViaDBGForUpdateSQL(ByVal tbl As CompAndSync.DataComparisonOptionsForTables, _
                ByVal UseSource As Boolean, ByRef dicKeys As Dictionary(Of String, String)) As String

        Dim SQL As String
        Dim sbpartial As New StringBuilder
        Dim sbpartial_IDX As New StringBuilder
        Dim sbActual As New StringBuilder

        Dim cols As Collection
        Dim col As CompAndSync.ColumnProperties
        Dim TableSchema As String
        Dim TableName As String
        Dim ServerTableName As String
        Dim SelClause As String
        Dim WhClause As String
        Dim IdentityCol As String
        Dim WithIdentityCol As Boolean
        Dim Err As String = String.Empty
        Dim FromDbNameSpecified As Boolean
        Dim ToDbNameSpecified As Boolean
        Dim RealDatatype As String

        Dim dicAllowedColumns As Dictionary(Of String, Integer)

        Dim kvp As KeyValuePair(Of String, String)

        Dim FirstPass As Boolean
        Dim WhFilter As String

        'GetColumnNamesAndDataTypes
        cols = New Collection

        TableSchema = tbl.schema
        TableName = tbl.name

        ' The identity column is looked up on whichever server is being read.
        IdentityCol = GetIdentityColumnName(TableSchema, TableName, _
            IIf(UseSource, TSQL.Server.Source, TSQL.Server.Target))

        ' Without an identity column, a synthetic bigint identity named DBGOrderByColumn is added
        ' to #a later, so the final SELECT can still order rows by insertion.
        If IdentityCol.Length = 0 Then
            'No Identity column exists.
            IdentityCol = "DBGOrderByColumn"
            WithIdentityCol = False
        Else
            WithIdentityCol = True
        End If

        ' Column properties are always read from the Source server, so the select list for both
        ' sides follows the source table's columns.
        GetTableColumnProperties(TableSchema, TableName, TSQL.Server.Source, cols, True)

        ' The comparer follows the comparison's case rule. When the comparison is
        ' case-insensitive, a supplied "ID" still matches a table column "id".
        If g_oCompareDatabases.ComparisonIsCaseSensitive Then
            dicAllowedColumns = New Dictionary(Of String, Integer)
        Else
            dicAllowedColumns = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
        End If

        ' With no supplied column list, every column is allowed. Dictionary.Add throws on a
        ' repeated name, including names that differ only in case when the comparison is
        ' case-insensitive.
        If tbl.SuppliedColumnList.Count = 0 Then
            For Each col In cols
                dicAllowedColumns.Add(col.name, 0)
            Next
        Else
            For Each c As String In tbl.SuppliedColumnList
                dicAllowedColumns.Add(c, 0)
            Next
        End If

        'First, get all the SELECT columns
        sbpartial.Append("select ")
        For Each col In cols
            If dicAllowedColumns.ContainsKey(col.name) Then

                ' A type based on another type, such as a user type over datetime, is treated as
                ' its base type.
                RealDatatype = IIf(col.data_type_based_on.Length = 0, col.data_type, col.data_type_based_on)
                ' timestamp, computed, column-set and generated-always columns are left out of
                ' both the SELECT list and the plain column list.
                If RealDatatype = "timestamp" Then Continue For

                If col.is_computed Then Continue For
                If col.is_column_set Then Continue For

                If col.generated_always_type <> CompAndSync.GeneratedAlwaysType.NOT_APPLICABLE Then Continue For
                'Note: Above means don't sync temporal period columns either!


                'We cannot compare sql_variants across different versions of SQL Server 2008+ because of this:
                '"As each instance of SQL Server compares the results of the sql_variant data type by comparing
                'first the value of the sql_variant BaseType base type. If the base types are the same in custom
                'collation sort order, then it compares the actual values in binary sort order. This means that
                'the comparison results may differ from instance to instance depending on the collation of the instances."
                '(see SQL 2008 BOL for comparison and ordering behavior of sql_variant content)

                If RealDatatype.Contains("datetime") Or RealDatatype = "time" Or RealDatatype = "date" Then
                    ' The alias keeps the column name, so #a has the same column. The Contains
                    ' test also catches datetime2, smalldatetime and datetimeoffset. Style 126
                    ' gives a fixed ISO 8601 text.
                    sbpartial.Append("[" & col.name & "]=convert(varchar(33),[" & col.name & "],126),")
                    'I was trying convert(datetimeoffset,..,127) instead of 126 but it seems that when we enable it
                    'the sort becomes incorrect becauase of the offset info ("-06:00", etc.) that's being added!!!
                    sbActual.Append("[" & col.name & "],")
                ElseIf RealDatatype = "sql_variant" Then
                    ' A sql_variant becomes six #a columns: its bytes as varbinary, plus BaseType,
                    ' Precision, Scale, Collation and MaxLength under the column name with a
                    ' suffix. sbActual lists all six, so the final SELECT returns them all.
                    sbpartial.Append("[" & col.name & "]=convert(varbinary(8000),[" & col.name & "]),")
                    sbActual.Append("[" & col.name & "],")

                    sbpartial.Append("[" & col.name & "_BaseType]=convert(sysname,sql_variant_property([" & col.name & "],'BaseType')),")
                    sbActual.Append("[" & col.name & "_BaseType],")

                    sbpartial.Append("[" & col.name & "_Precision]=convert(int,sql_variant_property([" & col.name & "],'Precision')),")
                    sbActual.Append("[" & col.name & "_Precision],")

                    sbpartial.Append("[" & col.name & "_Scale]=convert(int,sql_variant_property([" & col.name & "],'Scale')),")
                    sbActual.Append("[" & col.name & "_Scale],")

                    sbpartial.Append("[" & col.name & "_Collation]=convert(sysname,sql_variant_property([" & col.name & "],'Collation')),")
                    sbActual.Append("[" & col.name & "_Collation],")

                    sbpartial.Append("[" & col.name & "_MaxLength]=convert(int,sql_variant_property([" & col.name & "],'MaxLength')),")
                    sbActual.Append("[" & col.name & "_MaxLength],")

                ElseIf RealDatatype = "real" Then
                    ' A real is rendered as text with str() at width 400 and 8 decimals, and ltrim
                    ' drops the padding. For example, 1.5 becomes "1.50000000".
                    sbpartial.Append("[" & col.name & "]=convert(varchar(400),ltrim(str([" & col.name & "],400,8))),")
                    sbActual.Append("[" & col.name & "],")
                ElseIf RealDatatype = "float" Then
                    ' A float uses 16 decimals instead of 8.
                    sbpartial.Append("[" & col.name & "]=convert(varchar(400),ltrim(str([" & col.name & "],400,16))),")
                    sbActual.Append("[" & col.name & "],")

                Else
                    sbpartial.Append("[" & col.name & "],")
                    sbActual.Append("[" & col.name & "],")
                End If
            End If
        Next
        ' This drops the trailing comma from both lists. If no allowed column survived the
        ' filters, both builders are empty and shortening them throws.
        sbpartial.Length -= 1
        sbActual.Length -= 1


        ' The text ends with "where ", so each row filter is appended straight after it.
        ServerTableName = " from [" & TableSchema & "].[" & TableName & "] where "

        ' The differing-row pairs are computed only when the caller passed none.
        If dicKeys.Count = 0 Then dicKeys = GetKeyIDsOfRowsThatDifferViaDBG(tbl)

        FirstPass = True
        ' The TSQL helper is created on first use and kept for later calls.
        If mvarTSQL2 Is Nothing Then mvarTSQL2 = New TSQL

        ' With no differing rows, a filter that matches nothing still creates an empty #a for
        ' this table.
        Dim kvpFilters As IEnumerable(Of KeyValuePair(Of String, String)) = dicKeys
        If dicKeys.Count = 0 Then
            kvpFilters = New KeyValuePair(Of String, String)() {New KeyValuePair(Of String, String)("1=0", "1=0")}
        End If

        For Each kvp In kvpFilters
            ' The pair's Key uses the checksum query's column names and is applied to the source
            ' table. The Value uses the mapped target names.
            If UseSource Then
                WhFilter = kvp.Key
            Else
                WhFilter = kvp.Value
            End If

            ' The builder is cleared for each row filter, so every filter becomes a separate
            ' statement. For example, three differing rows give a drop, one SELECT INTO and two
            ' INSERTs.
            sbpartial_IDX.Length = 0

            ' Only the first filter drops any leftover #a and creates it with SELECT INTO. Later
            ' filters insert into it.
            If FirstPass Then
                'First time only
                If Not mvarTSQL2.ExecuteNoRs( _
                    IIf(UseSource, TSQL.Server.Source, TSQL.Server.Target), _
                    "if object_id('tempdb..#a')is not null drop table #a", Err) Then
                    Throw New Exception(Err)
                End If
                sbpartial_IDX.Append(sbpartial.ToString)
                ' SELECT INTO carries the table's identity column into #a. Turning identity_insert
                ' on in the same batch lets later INSERTs copy the original identity values.
                If WithIdentityCol Then
                    sbpartial_IDX.Append(" into #a ")
                    sbpartial_IDX.Append(ServerTableName)
                    sbpartial_IDX.Append(WhFilter)
                    sbpartial_IDX.Append(" set identity_insert #a on")
                Else
                    ' The synthetic identity numbers rows 1, 2, 3 and so on in the order they are
                    ' inserted.
                    sbpartial_IDX.Append(",")
                    sbpartial_IDX.Append(IdentityCol)
                    sbpartial_IDX.Append("=identity(bigint,1,1) into #a ")
                    sbpartial_IDX.Append(ServerTableName)
                    sbpartial_IDX.Append(WhFilter)
                End If
                FirstPass = False
            Else
                ' While identity_insert is on, the INSERT needs an explicit column list, so
                ' sbActual is used.
                If WithIdentityCol Then
                    sbpartial_IDX.Append("insert into #a(")
                    sbpartial_IDX.Append(sbActual.ToString)
                    sbpartial_IDX.Append(") ")
                Else
                    ' Without a column list, the INSERT fills every #a column except the synthetic
                    ' identity, which numbers itself.
                    sbpartial_IDX.Append("insert into #a ")
                End If
                sbpartial_IDX.Append(sbpartial.ToString)
                sbpartial_IDX.Append(ServerTableName)
                sbpartial_IDX.Append(WhFilter)
            End If
            ' Any failed statement stops the method with the server's error text.
            If Not mvarTSQL2.ExecuteNoRs( _
                IIf(UseSource, TSQL.Server.Source, TSQL.Server.Target), _
                sbpartial_IDX.ToString, Err) Then
                Throw New Exception(Err)
            End If
        Next

        'Final Select
        sbpartial_IDX.Length = 0
        ' The final SELECT lists sbActual, not the converted expressions, so #a's stored text
        ' forms are returned under the original column names.
        sbpartial_IDX.Append("select ")
        sbpartial_IDX.Append(sbActual.ToString)
        sbpartial_IDX.Append(" from #a order by ")
        sbpartial_IDX.Append(IdentityCol)
        If WithIdentityCol Then
            ' identity_insert is switched off in the same batch, after the SELECT.
            sbpartial_IDX.Append(" set identity_insert #a off")
        End If
        GetDataViaDBGForUpdateSQL = sbpartial_IDX.ToString

    End Function

#Region " Get Rows That Differ "

    ''' <summary>
    ''' Returns one entry per row found on both servers by key whose Bin_Chk/Sum_Chk pair differs.
    ''' The entry's key is a predicate over result column names and its value is the same predicate
    ''' over target column names. Rows present on only one side produce no entry.
    ''' </summary>
    Public Function GetKeyIDsOfRowsThatDifferViaDBG(ByVal tbl As CompAndSync.DataComparisonOptionsForTables) As Dictionary(Of String, String)

        Dim dr As SqlDataReader = Nothing

        Dim dicKeyedRows_Source As New Dictionary(Of String, String)
        Dim dicKeyedRows_Target As Dictionary(Of String, String)
        Dim dicKeyedRows_Source_CK As New Dictionary(Of String, String)
        Dim dicColMap_Src_To_Tgt As New Dictionary(Of String, String)

        Dim SQL As String
        Dim Err As String

        Dim PhysicalOrderByClause As String

        Dim TableSchema As String
        Dim TableName As String

        Dim RealDatatype As String

        Dim Unique_ID_S, Unique_ID_T, ColName As String
        Dim VariantCols As List(Of String)
        Dim sbkeylistSrc, sbWhereKTgt As New System.Text.StringBuilder
        Dim sbOrderByClause As New System.Text.StringBuilder

        Dim i As Integer
        Dim InSubfieldProcessMode As Integer = 0
        Dim CollationName As String

        Dim dt, cp, cs, cast As String

        Dim TmpBinaryStr, SqlDataTypeName As String

        TableSchema = tbl.schema
        TableName = tbl.name


        Dim PrecisionRoomType As String

        Try

            ' Variant column names come from the Source table, and both result sets are checked
            ' against this one list.
            VariantCols = GetVariantColumnsNames(TableSchema, TableName, TSQL.Server.Source)

            'Do the Binary Checksum and store the strings
            SQL = GetRowCheckSumSQL(tbl)
            Err = String.Empty

            ' The checksum query from GetRowCheckSumSQL runs on the source first. Each row's key
            ' string is stored with "Bin_Chk,Sum_Chk" as its value.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, SQL, Err, dr) Then
                Throw New Exception(Err)
            End If

            '-------Get SOURCE results
            Do While dr.Read
                ' The key builder and the subfield counter are reset for each row.
                sbkeylistSrc.Length = 0
                i = 0
                InSubfieldProcessMode = 0

                For i = 0 To dr.FieldCount - 1
                    ColName = dr.GetName(i)

                    ' After a variant column, the next five fields belong to it and are skipped
                    ' here.
                    If InSubfieldProcessMode <> 0 Then
                        InSubfieldProcessMode -= 1
                        Continue For
                    End If

                    ' The checksum fields never become part of the key.
                    If ColName = "Bin_Chk" Then Continue For
                    If ColName = "Sum_Chk" Then Continue For

                    ' A null adds an empty segment between commas, as in "5,,abc".
                    If dr.IsDBNull(i) Then

                    Else

                        ' A variant column is followed by five fields. They are read as the type
                        ' name, two numbers used as precision and scale, a collation, and a
                        ' length.
                        If VariantCols.Contains(ColName) Then

                            'THIS CHUNK ALSO EXISTS in CreateInsertStatement function, ignore_sql_variants = False branch.

                            SqlDataTypeName = CType(dr(i + 1), String)

                            ' Binary base types go into the key as plain hex. Any other base type
                            ' is written as CONVERT(type,hex), with a precision and scale for
                            ' decimal or numeric and a COLLATE clause for string types.
                            If SqlDataTypeName = "varbinary" Or SqlDataTypeName = "binary" Then

                                sbkeylistSrc.Append(GlobalsAndUtilsModule.BinaryToHex(dr(i)))

                            Else
                                dt = CType(IIf(IsDBNull(dr(i + 2)), String.Empty, dr(i + 2)), String)
                                cp = CType(IIf(IsDBNull(dr(i + 3)), String.Empty, dr(i + 3)), String)
                                cs = CType(IIf(IsDBNull(dr(i + 4)), String.Empty, dr(i + 4)), String)
                                cast = CType(IIf(IsDBNull(dr(i + 5)), String.Empty, dr(i + 5)), String)


                                sbkeylistSrc.Append("CONVERT(" & SqlDataTypeName.Trim)


                                Select Case SqlDataTypeName.Trim
                                    ' For example, a decimal with 10 and 2 in those fields gives
                                    ' "CONVERT(decimal(10,2),0x...)".
                                    Case "decimal", "numeric"
                                        sbkeylistSrc.Append("(" & dt & "," & cp & ")")
                                End Select

                                sbkeylistSrc.Append(",")
                                sbkeylistSrc.Append(GlobalsAndUtilsModule.BinaryToHex(dr(i)))
                                sbkeylistSrc.Append(")")

                                'Is it a string type?
                                Select Case SqlDataTypeName.Trim
                                    Case "nvarchar", "nchar", "varchar", "char"
                                        sbkeylistSrc.Append(" COLLATE " & cs)
                                End Select

                            End If

                            ' This makes the loop skip the variant's five helper fields.
                            InSubfieldProcessMode = 5


                        ElseIf IsArray(dr(i)) Then

                            ' Byte arrays go into the key as hex text.
                            sbkeylistSrc.Append(GlobalsAndUtilsModule.BinaryToHex(dr(i)))
                        Else
                            ' Other values use their default text form. The target pass uses the
                            ' same form, so equal values give equal keys.
                            sbkeylistSrc.Append(dr(i).ToString)

                        End If
                    End If

                    sbkeylistSrc.Append(",")
                Next
                ' This drops the trailing comma.
                sbkeylistSrc.Length -= 1

                ' Add throws if two source rows build the same key string.
                dicKeyedRows_Source_CK.Add(sbkeylistSrc.ToString, _
                        dr.Item("Bin_Chk").ToString & "," & _
                        dr.Item("Sum_Chk").ToString)

            Loop
            ' The reader is closed so the same variable can hold the target's results.
            dr.Close()


            ' The same SQL runs on the target, so its columns come back in the same order as the
            ' source's.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, Err, dr) Then
                Throw New Exception(Err)
            End If

            'Save the column names Source to Target mapping
            For i = 0 To dr.FieldCount - 1
                ColName = dr.GetName(i)
                GetColumnName(TableSchema, TableName, ColName, False)
                dicColMap_Src_To_Tgt.Add(dr.GetName(i), ColName)
            Next

            '-------Get TARGET results
            Do While dr.Read
                ' Each row builds three strings at once: the lookup key in the source format, the
                ' predicate over result names, and the predicate over target names.
                sbOrderByClause.Length = 0
                sbkeylistSrc.Length = 0
                sbWhereKTgt.Length = 0
                i = 0
                InSubfieldProcessMode = 0

                For i = 0 To dr.FieldCount - 1
                    ColName = dr.GetName(i)

                    ' This skips the five helper fields after a variant column, as in the source
                    ' pass.
                    If InSubfieldProcessMode > 0 Then
                        InSubfieldProcessMode -= 1
                        Continue For
                    ElseIf ColName = "Bin_Chk" Then
                        Continue For
                    ElseIf ColName = "Sum_Chk" Then
                        Continue For
                    ElseIf dr.IsDBNull(i) Then

                        ' Nulls become "is null" tests, because "= NULL" would match nothing. The
                        ' key gets the same empty segment as on the source.
                        sbOrderByClause.Append("[" & ColName & "] is null")
                        sbWhereKTgt.Append("[" & dicColMap_Src_To_Tgt.Item(ColName).ToString & "] is null")

                    Else

                        sbOrderByClause.Append("[" & ColName & "]=")
                        sbWhereKTgt.Append("[" & dicColMap_Src_To_Tgt.Item(ColName).ToString & "]=")

                        If VariantCols.Contains(ColName) Then


                            'WE NEED THIS "IF" STATEMENT IN CASE WE HAVE A VARIANT COLUMN

                            SqlDataTypeName = CType(dr(i + 1), String)
                            TmpBinaryStr = GlobalsAndUtilsModule.BinaryToHex(dr(i))

                            ' Binary variant values compare as hex literals in both predicates.
                            If SqlDataTypeName = "varbinary" Or SqlDataTypeName = "binary" Then

                                sbkeylistSrc.Append(TmpBinaryStr)
                                sbOrderByClause.Append(TmpBinaryStr)
                                sbWhereKTgt.Append(TmpBinaryStr)

                            Else

                                dt = CType(IIf(IsDBNull(dr(i + 2)), String.Empty, dr(i + 2)), String)
                                cp = CType(IIf(IsDBNull(dr(i + 3)), String.Empty, dr(i + 3)), String)
                                cs = CType(IIf(IsDBNull(dr(i + 4)), String.Empty, dr(i + 4)), String)
                                cast = CType(IIf(IsDBNull(dr(i + 5)), String.Empty, dr(i + 5)), String)


                                sbkeylistSrc.Append("CONVERT(" & SqlDataTypeName.Trim)
                                sbOrderByClause.Append("CONVERT(" & SqlDataTypeName.Trim)
                                sbWhereKTgt.Append("CONVERT(" & SqlDataTypeName.Trim)


                                ' Only the predicates get a string length; the key stays in the
                                ' source format so lookups match. The nvarchar and nchar length is
                                ' halved, so 20 becomes nvarchar(10).
                                Select Case SqlDataTypeName.Trim
                                    Case "decimal", "numeric"
                                        sbkeylistSrc.Append("(" & dt & "," & cp & ")")
                                        sbOrderByClause.Append("(" & dt & "," & cp & ")")
                                        sbWhereKTgt.Append("(" & dt & "," & cp & ")")
                                    Case "nvarchar", "nchar"
                                        sbOrderByClause.Append("(" & (CInt(cast) * 0.5).ToString & ")")
                                        sbWhereKTgt.Append("(" & (CInt(cast) * 0.5).ToString & ")")
                                    Case "varchar", "char"
                                        sbOrderByClause.Append("(" & cast & ")")
                                        sbWhereKTgt.Append("(" & cast & ")")
                                End Select

                                sbkeylistSrc.Append(",")
                                sbkeylistSrc.Append(TmpBinaryStr)
                                sbkeylistSrc.Append(")")
                                sbOrderByClause.Append(",")
                                sbOrderByClause.Append(TmpBinaryStr)
                                sbOrderByClause.Append(")")
                                sbWhereKTgt.Append(",")
                                sbWhereKTgt.Append(TmpBinaryStr)
                                sbWhereKTgt.Append(")")

                                'Is it a string type?
                                Select Case SqlDataTypeName.Trim
                                    Case "nvarchar", "nchar", "varchar", "char"
                                        sbkeylistSrc.Append(" COLLATE " & cs)
                                        sbOrderByClause.Append(" COLLATE " & cs)
                                        sbWhereKTgt.Append(" COLLATE " & cs)
                                End Select

                            End If

                            InSubfieldProcessMode = 5


                        ElseIf IsArray(dr(i)) Then

                            'It is a Binary contents col

                            TmpBinaryStr = GlobalsAndUtilsModule.BinaryToHex(dr(i))
                            sbkeylistSrc.Append(TmpBinaryStr)
                            sbOrderByClause.Append(TmpBinaryStr)
                            sbWhereKTgt.Append(TmpBinaryStr)

                        Else

                            'It is a non-var-type col
                            TmpBinaryStr = dr(i).ToString

                            ' The key takes the raw text, exactly as the source pass did.
                            sbkeylistSrc.Append(TmpBinaryStr)

                            ' Doubling quotes keeps the literal valid, so O'Brien becomes
                            ' 'O''Brien'.
                            If TmpBinaryStr.Contains("'") Then
                                TmpBinaryStr = TmpBinaryStr.Replace("'", "''")
                            End If

                            TmpBinaryStr = "'" & TmpBinaryStr & "'"

                            ' Unicode types get an N prefix. Every literal then passes through
                            ' ReplaceNonDisplayableChars before it goes into the predicates.
                            Select Case dr.GetDataTypeName(i)

                                Case "ntext", "nvarchar", "nchar"

                                    TmpBinaryStr = GlobalsAndUtilsModule.ReplaceNonDisplayableChars("N" & TmpBinaryStr)

                                Case Else

                                    'SELECT 'readable' + CHar(0) + 'readable2'
                                    TmpBinaryStr = GlobalsAndUtilsModule.ReplaceNonDisplayableChars(TmpBinaryStr)

                            End Select

                            sbOrderByClause.Append(TmpBinaryStr)
                            sbWhereKTgt.Append(TmpBinaryStr)

                        End If
                    End If

                    ' Each predicate term ends with " and ", and each key segment ends with a
                    ' comma.
                    sbkeylistSrc.Append(",")
                    sbOrderByClause.Append(" and ")
                    sbWhereKTgt.Append(" and ")
                Next
                sbkeylistSrc.Length -= 1

                ' Target rows whose key has no source match are ignored. The checksums are
                ' compared as "Bin_Chk,Sum_Chk" strings.
                If dicKeyedRows_Source_CK.ContainsKey(sbkeylistSrc.ToString) Then
                    If dicKeyedRows_Source_CK.Item(sbkeylistSrc.ToString) <> _
                        dr.Item("Bin_Chk").ToString & "," & _
                        dr.Item("Sum_Chk").ToString Then
                        ' Removing five characters drops the last " and ".
                        sbOrderByClause.Length -= 5
                        sbWhereKTgt.Length -= 5
                        ' Add throws if two differing target rows produce the same predicate.
                        dicKeyedRows_Source.Add(sbOrderByClause.ToString, sbWhereKTgt.ToString)
                    End If
                End If
            Loop
            dr.Close()

            ' The Finally block still runs after this Return and closes any reader left open,
            ' including after an exception.
            Return dicKeyedRows_Source

        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
        End Try

    End Function


#End Region

End Class
