' Builds one T-SQL batch that finds the rows of a table whose non-key values differ between the
' source and target databases, and returns either their count or the rows themselves. The table's
' key columns are read first from the source server and turned into three pieces: a select list, a
' join predicate and an order-by list. The column metadata then yields two checksums per row:
' Bin_Chk from binary_checksum over the non-key columns and Sum_Chk from an arithmetic sum. It
' also yields a plain column list and a display select list. Both sides are joined on the keys,
' and a row is kept when either checksum differs. On one server the two sides are joined by
' database-qualified names; otherwise the remote side is read through OPENROWSET and the matching
' keys are staged in the temp table #a.
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync
Imports Jalvaria.DBGhost.CompAndSyncAPI.TSQL
Imports Jalvaria.DBGhost.Common.TSQL
Imports System.Text

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' The SQL is only returned, not run here; the only query executed is the key-column lookup.
    ''' bGetCountOnly chooses a count(*) result over row output. bGetSourceRows chooses whether row
    ''' values come from the source side or the target side. DataForDisplay turns some column types
    ''' into readable forms in the output list. With bGetCountOnly True the other two flags only
    ''' shape sTDColumns, which the count query never uses.
    ''' </summary>
    Public Function GetCountOfRowsThatDifferSQL(ByVal tbl As CompAndSync.DataComparisonOptionsForTables, ByVal bGetCountOnly As Boolean, ByVal bGetSourceRows As Boolean, ByVal DataForDisplay As Boolean) As String
        '************************************************************
        'Purpose: Create a query to get the number of rows in a table
        'that have differences
        'Inputs: the table as expressed as a DataComparisonOptionsForTables
        'class object. Booleans indicating whether to get count only or
        'whether the resulting SQL will be used to get the actual rows
        '(true = get count only, false = get rows). The final boolean parameter
        'indicates whether the query will need to display the data, and if so
        'if any changes are necessary in the SELECT list
        'Returns: the SQL
        'Effects: none
        'Date: March 31 2008
        '************************************************************

        'Since data sets can be large get rid of
        'datareaders created as soon as possible
        Dim dr As SqlDataReader = Nothing
        ' Receives the error text when the key-column query fails, and becomes the message of the
        ' thrown exception.
        Dim vErrText As String = String.Empty

        Try

            ' Key column names in the order the key query returns them. They are left out of the
            ' checksums, which cover only non-key data, and they seed the select list of #a in the
            ' cross-server branches.
            Dim colKeys As New System.Collections.Generic.List(Of String)
            Dim sqlSELECTList As System.Text.StringBuilder
            Dim sSQL As String = String.Empty
            Dim sOrderByClause As String = ""
            Dim sKEYSELECTList As String = ""
            Dim tblSource As Microsoft.VisualBasic.Collection
            Dim sFKColumns As String
            Dim sOnClause As String = String.Empty
            Dim sChecksumPart1 As String
            Dim sChecksumPart2 As String
            Dim sTargetServerRef As String
            Dim sBinChkServerRef As String
            Dim sSumChkServerRef As String
            Dim sTDColumns As String

            ' sTable holds the schema and sTheTable the table name; every table reference below is
            ' built as [sTable].[sTheTable], sometimes prefixed by a database name.
            Dim sTable As String = tbl.schema
            Dim sTheTable As String = tbl.name

            ' The result set read below must supply c_name, collation and physical_data_type for
            ' each key column.
            sSQL = GetTableKeyColumnsSQL(sTable, sTheTable, mvarServerSourceMajorVersion)

            ' A False result stops the build with the returned message; the Finally block still
            ' closes any open reader.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, vErrText, dr) Then
                Throw New Exception(vErrText)
            End If

            ' Each key column is added to three builders in step, so position n in the select
            ' list, the join predicate and the order-by list all name the same column. Example:
            ' keys Id (int) and Code (varchar, collation C) give "[Id],[Code]=[Code] collate C",
            ' "x.[Id]=y.[Id] and x.[Code] collate C = y.[Code] collate C" and " order by
            ' [Id],[Code]".
            If dr.HasRows = True Then

                ' FieldCount*128 is only an initial capacity; the builders grow past it as needed.
                sqlSELECTList = New StringBuilder(dr.FieldCount * 128)

                Dim sqlOnClause As New StringBuilder(dr.FieldCount * 128 * 2)
                ' The order-by builder starts with the keyword itself, so only the column names
                ' follow.
                Dim sqlOrderByClause As New System.Text.StringBuilder(" order by ", dr.FieldCount * 128)

                While dr.Read
                    sFKColumns = dr("c_name")
                    colKeys.Add(sFKColumns)
                    ' The same collation is forced on both sides of the predicate, so the keys
                    ' compare under one collation even when the two columns' own collations
                    ' differ.
                    If Len(dr("collation")) <> 0 Then
                        sqlSELECTList.Append("[" & sFKColumns & "]=[" & sFKColumns & "] collate " & dr("collation"))
                        sqlOnClause.Append("x.[" & sFKColumns & "] collate " & dr("collation") & " = y.[" & sFKColumns & "] collate " & dr("collation"))
                    ElseIf dr("physical_data_type") = "real" Then
                        ' Floating keys are compared as text with 8 (real) or 16 (float) decimal
                        ' places. str pads to 400 characters on the left and ltrim strips that
                        ' padding, so 1.5 as a real becomes '1.50000000'.
                        sqlSELECTList.Append("[" & sFKColumns & "]=ltrim(str([" & sFKColumns & "],400,8))")
                        sqlOnClause.Append("ltrim(str(x.[" & sFKColumns & "],400,8))=ltrim(str(y.[" & sFKColumns & "],400,8))")
                    ElseIf dr("physical_data_type") = "float" Then
                        sqlSELECTList.Append("[" & sFKColumns & "]=ltrim(str([" & sFKColumns & "],400,16))")
                        sqlOnClause.Append("ltrim(str(x.[" & sFKColumns & "],400,16))=ltrim(str(y.[" & sFKColumns & "],400,16))")
                    Else
                        sqlSELECTList.Append("[" & sFKColumns & "]")
                        sqlOnClause.Append("x.[" & sFKColumns & "]=y.[" & sFKColumns & "]")
                    End If
                    sqlOrderByClause.Append("[" & sFKColumns & "]")
                    ' Every item is followed by a separator, and the last separator is cut off
                    ' after the loop.
                    sqlSELECTList.Append(",")
                    sqlOnClause.Append(" and ")
                    sqlOrderByClause.Append(",")
                End While

                ' Each trim removes exactly the length of the last separator: one character for
                ' the commas, five for " and ".
                sKEYSELECTList = sqlSELECTList.ToString(0, sqlSELECTList.Length - ",".Length) 'just the key columns which are not to be processed for checksums
                sOnClause = sqlOnClause.ToString(0, sqlOnClause.Length - " and ".Length)
                sOrderByClause = sqlOrderByClause.ToString(0, sqlOrderByClause.Length - ",".Length)
            End If
            ' The reader is closed here, before more metadata is read, rather than waiting for the
            ' Finally block.
            dr.Close()


            tblSource = New Microsoft.VisualBasic.Collection
            ' Fills tblSource with one ColumnProperties item per source column, so everything
            ' below is driven by the source table's definition, not the target's.
            GetTableColumnProperties(sTable, sTheTable, TSQL.Server.Source, tblSource, True)

            Dim cvSource As ColumnProperties

            Dim dicIgnoreMissingColumns As System.Collections.Generic.Dictionary(Of String, Int32)
            ' The dictionary's comparer follows the comparison's case setting, so column names
            ' match regardless of case only when the comparison is case-insensitive.
            If g_oCompareDatabases.ComparisonIsCaseSensitive Then
                dicIgnoreMissingColumns = New System.Collections.Generic.Dictionary(Of String, Int32)
            Else
                dicIgnoreMissingColumns = New System.Collections.Generic.Dictionary(Of String, Int32)(System.StringComparer.InvariantCultureIgnoreCase)
            End If

            ' Without a supplied list, every source column that is not generated-always is
            ' compared; with one, only the listed names are. A listed name the source lacks simply
            ' never matches in the loop below. Dictionary.Add throws on a name listed twice, and
            ' that includes names differing only in case when the comparer ignores case.
            If tbl.SuppliedColumnList.Count = 0 Then
                For Each cvSource In tblSource
                    If cvSource.generated_always_type = 0 Then
                        dicIgnoreMissingColumns.Add(cvSource.name, 0)
                    End If
                Next
            Else
                For Each item As String In tbl.SuppliedColumnList
                    dicIgnoreMissingColumns.Add(item, 0)
                Next
            End If

            sChecksumPart1 = String.Empty
            sChecksumPart2 = String.Empty

            Dim sDataType As String = String.Empty

            'Determine any missing columns in TARGET database and
            'other physical properties while looping through each column
            Dim sMinusString As String = String.Empty

            ' Four builders are filled side by side for each eligible column: the binary_checksum
            ' argument list, the summed checksum, the plain column list (sMinusString) and the
            ' display list (sTDColumns).
            Dim sChecksumPart1String As New Text.StringBuilder(tblSource.Count * 128 * 2)
            Dim sChecksumPart2String As New Text.StringBuilder(tblSource.Count * 128 * 2)
            Dim sMinusStringString As New Text.StringBuilder(tblSource.Count * 128 * 2)
            Dim sTDColsString As New Text.StringBuilder(tblSource.Count * 128 * 2)

            For Each cvSource In tblSource

                'we should ALWAYS ignore missing columns. The assumption
                'is that if we are doing a duplicate key table data compare
                'we are doing it INTO an existing table that may or may
                'not be similar to the source table.

                If dicIgnoreMissingColumns.ContainsKey(cvSource.name) Then

                    'Get the data type to use in the  switch statement
                    sDataType = IIf(cvSource.data_type_based_on.Length = 0, cvSource.data_type, cvSource.data_type_based_on)

                    ' Computed, timestamp, column-set and generated-always columns are left out of
                    ' all four lists. They never decide whether a row counts as different, and
                    ' they are never returned.
                    If Not cvSource.is_computed = True And Not sDataType = "timestamp" And Not cvSource.is_column_set And cvSource.generated_always_type = 0 Then

                        ' Key columns are already matched by the join, so only non-key columns go
                        ' into the checksums.
                        If Not colKeys.Contains(cvSource.name) Then
                            Select Case sDataType
                                ' binary_checksum ignores image, text, ntext and xml values, so
                                ' these are converted first. For image and text only the first
                                ' 8000 bytes feed the checksum, and for ntext only the first 4000
                                ' characters; xml goes in whole through nvarchar(max).
                                Case "image"
                                    sChecksumPart1String.Append("convert(varbinary(8000),[" & cvSource.name & "]),")
                                Case "text"
                                    sChecksumPart1String.Append("convert(varchar(8000),[" & cvSource.name & "])" & IIf(cvSource.collation_name.Length <> 0, " collate " & cvSource.collation_name & ",", ","))
                                Case "ntext"
                                    sChecksumPart1String.Append("convert(nvarchar(4000),[" & cvSource.name & "])" & IIf(cvSource.collation_name.Length <> 0, " collate " & cvSource.collation_name & ",", ","))
                                Case "char", "nchar", "varchar", "nvarchar"
                                    ' replace all underscores with a character
                                    ' that is not valid in SQL Server ... ascii('_')
                                    sChecksumPart1String.Append("replace([" & cvSource.name & "],'_',ascii('_'))" & _
                                    IIf(cvSource.collation_name.Length <> 0, " collate " & cvSource.collation_name & ",", ","))
                                ' Uses the same text form as the key columns, so a real that
                                ' differs only beyond its 8th decimal place does not change
                                ' Bin_Chk.
                                Case "real"
                                    sChecksumPart1String.Append("ltrim(str([" & cvSource.name & "],400,8)),")
                                Case "float"
                                    sChecksumPart1String.Append("ltrim(str([" & cvSource.name & "],400,16)),")
                                Case "xml"
                                    sChecksumPart1String.Append("convert(nvarchar(max),[" & cvSource.name & "]),")
                                ' Other types go in unchanged, with the source collation forced
                                ' when the column has one.
                                Case Else
                                    sChecksumPart1String.Append("[" & cvSource.name & "]" & IIf(cvSource.collation_name.Length <> 0, " collate " & cvSource.collation_name & ",", ","))
                            End Select
                        End If

                        ' Every eligible column, keys included, goes into this list, each aliased
                        ' to its own name and given the source collation when it has one. It is
                        ' the inner select list whenever rows rather than a count are wanted.
                        sMinusStringString.Append("[" & cvSource.name & "]=[" & cvSource.name & "]" & IIf(cvSource.collation_name.Length <> 0, " collate " & cvSource.collation_name & ",", ","))

                        ' This branch is tested first, so date and time columns always come out as
                        ' ISO 8601 text (style 126), whether or not DataForDisplay is set, and
                        ' keep their fractional seconds.
                        If sDataType.Contains("datetime") Or sDataType = "time" Or sDataType = "date" Then

                            sTDColsString.Append("[" & cvSource.name & "]=convert(varchar(33),x.[" & cvSource.name & "],126),") 'we want for these two columns to perserve millis
                        ElseIf DataForDisplay And sDataType = "image" Then
                            sTDColsString.Append("[" & cvSource.name & "]=convert(varbinary,x.[" & cvSource.name & "]),")
                        ElseIf DataForDisplay And sDataType = "sql_variant" Then
                            sTDColsString.Append("[" & cvSource.name & "]=convert(varbinary,x.[" & cvSource.name & "]),")
                            ' For display, a sql_variant yields three output columns: its raw
                            ' bytes, an _ActualValue text form picked by its base type, and a
                            ' _DataType label of character, binary or numeric.
                            sTDColsString.Append("[" & cvSource.name & "_ActualValue]=" & _
                                            "case " & _
                                                "when sql_variant_property(x.[" & cvSource.name & "],'BaseType')in('char','varchar')" & _
                                                    "then convert(varchar(8000),x.[" & cvSource.name & "]) " & _
                                                "when sql_variant_property(x.[" & cvSource.name & "],'BaseType')in('nchar','nvarchar')" & _
                                                    "then convert(ntext,convert(nvarchar(4000),x.[" & cvSource.name & "])) " & _
                                                "when sql_variant_property(x.[" & cvSource.name & "],'BaseType')in('binary','varbinary')" & _
                                                    "then 'See previous column for binary data displayed as hexidecimal.' " & _
                                                "else " & _
                                                    "convert(varchar(8000),x.[" & cvSource.name & "]) " & _
                                            "end,")
                            sTDColsString.Append("[" & cvSource.name & "_DataType]=" & _
                                            "case " & _
                                                "when sql_variant_property(x.[" & cvSource.name & "],'BaseType')in('char','nchar','nvarchar','varchar')" & _
                                                    "then 'character' " & _
                                                "when sql_variant_property(x.[" & cvSource.name & "],'BaseType')in('binary','varbinary')" & _
                                                    "then 'binary' " & _
                                                "else " & _
                                                    "'numeric' " & _
                                            "end,")
                        ElseIf DataForDisplay And sDataType = "ntext" Then
                            sTDColsString.Append("[" & cvSource.name & "]=convert(nvarchar(4000),x.[" & cvSource.name & "]),")

                        ElseIf DataForDisplay And sDataType = "text" Then
                            sTDColsString.Append("[" & cvSource.name & "]=convert(varchar(4000),x.[" & cvSource.name & "]),")

                        ElseIf DataForDisplay And sDataType = "real" Then
                            sTDColsString.Append("[" & cvSource.name & "]=ltrim(str(x.[" & cvSource.name & "],400,8)),")
                        ElseIf DataForDisplay And sDataType = "float" Then
                            sTDColsString.Append("[" & cvSource.name & "]=ltrim(str(x.[" & cvSource.name & "],400,16)),")

                        ElseIf cvSource.data_type = "sql_variant" Then
                            sTDColsString.Append("[" & cvSource.name & "]=convert(varbinary(8000),x.[" & cvSource.name & "]),")
                            sTDColsString.Append("[" & cvSource.name & "_BaseType]=convert(sysname,sql_variant_property(x.[" & cvSource.name & "],'BaseType')),")
                            sTDColsString.Append("[" & cvSource.name & "_Precision]=convert(int,sql_variant_property(x.[" & cvSource.name & "],'Precision')),")
                            sTDColsString.Append("[" & cvSource.name & "_Scale]=convert(int,sql_variant_property(x.[" & cvSource.name & "],'Scale')),")
                            sTDColsString.Append("[" & cvSource.name & "_Collation]=convert(sysname,sql_variant_property(x.[" & cvSource.name & "],'Collation')),")
                            sTDColsString.Append("[" & cvSource.name & "_MaxLength]=convert(int,sql_variant_property(x.[" & cvSource.name & "],'MaxLength')),")
                        ElseIf sDataType = "real" Then
                            sTDColsString.Append("[" & cvSource.name & "]=ltrim(str(x.[" & cvSource.name & "],400,8)),")
                        ElseIf sDataType = "float" Then
                            sTDColsString.Append("[" & cvSource.name & "]=ltrim(str(x.[" & cvSource.name & "],400,16)),")
                        Else
                            ' Every entry in the display list is written with the x. prefix; after
                            ' the loop the prefix is switched to y. when target rows are wanted.
                            sTDColsString.Append("x.[" & cvSource.name & "],")
                        End If

                        If Not colKeys.Contains(cvSource.name) Then
                            Select Case sDataType
                                ' Sum_Chk adds one number per column. Integers and bit are
                                ' converted to decimal(38,0) so the total has room beyond the int
                                ' range, other numerics go in as they are, and large-object and
                                ' string columns count by their length. Example: Qty=5 (int) and
                                ' Note='abc' (varchar) give 0 + (5 + 3) = 8. A NULL adds 0, and
                                ' types not listed here add nothing.
                                Case "bigint", "int", "smallint", "tinyint", "bit"
                                    'for these we will simply add them together, but first
                                    'convert to decimal and isnull in case they are nulls and
                                    'then use the sum as the checksum
                                    sChecksumPart2String.Append(" convert(decimal(38,0),isnull([" & cvSource.name & "],0)) +")
                                Case "decimal", "float", "money", "numeric", "real", "smallmoney"
                                    sChecksumPart2String.Append(" isnull([" & cvSource.name & "],0) +")
                                Case "text", "ntext", "image", "xml"
                                    'for these we will first use the DATALENGTH function
                                    'and then add them together
                                    sChecksumPart2String.Append(" isnull(datalength([" & cvSource.name & "]),0) +")
                                ' len ignores trailing spaces, so fixed-width padding does not
                                ' count toward the sum.
                                Case "char", "nchar"
                                    'for these we will first use the Len function
                                    'and then add them together
                                    sChecksumPart2String.Append(" isnull(len([" & cvSource.name & "]),0) +")
                                Case "varchar", "nvarchar"
                                    'for these we will first use the DATALENGTH function
                                    'and then add them together
                                    sChecksumPart2String.Append(" isnull(datalength([" & cvSource.name & "]),0) +")
                            End Select
                        End If

                    End If
                End If
            Next cvSource

            ' In the final selects source rows are read through alias x and target rows through
            ' alias y, so the display list's prefix is matched to the side wanted. The trailing
            ' comma is dropped.
            If bGetSourceRows = True Then
                sTDColumns = sTDColsString.ToString(0, sTDColsString.Length - 1)
            Else
                sTDColumns = sTDColsString.ToString(0, sTDColsString.Length - 1).Replace("x.[", "y.[")
            End If

            ' An empty sum list becomes "0", so "Sum_Chk = 0 + (0)" stays valid SQL when no
            ' non-key column qualifies; otherwise the trailing + is cut.
            If sChecksumPart2String.Length <> 0 Then
                sChecksumPart2 = sChecksumPart2String.ToString(0, sChecksumPart2String.Length - 1)
            Else
                sChecksumPart2 = "0"
            End If

            ' The same rule applies to the binary_checksum list, whose last entry ends in a comma;
            ' an empty list gives binary_checksum(0).
            If sChecksumPart1String.Length <> 0 Then
                sChecksumPart1 = sChecksumPart1String.ToString(0, sChecksumPart1String.Length - 1)
            Else
                sChecksumPart1 = "0"
            End If

            ' Removes the trailing comma from the plain column list.
            sMinusString = sMinusStringString.ToString(0, sMinusStringString.Length - 1)

            ' Holds the single-server statement; the cross-server branches clear it and rebuild
            ' from scratch.
            Dim sOrigColumnsString As Text.StringBuilder = New Text.StringBuilder(tblSource.Count * 128 * 6)

            ' Outer wrapper: count(*) for a count, otherwise the display columns copied into #a,
            ' selected over the joined x and y derived tables.
            sOrigColumnsString.Append(" select")

            If bGetCountOnly = True Then

                sOrigColumnsString.Append(" count(*) ")
            Else
                sOrigColumnsString.Append(" " & sTDColumns & " into #a")
            End If

            sOrigColumnsString.Append(" from (")

            ' Same server: both sides are derived tables in one statement, told apart by
            ' database-qualified names.
            If g_oUserSettings.ServersAreTheSame = True Then

                ' Here x reads the unqualified table in the database the batch runs in, and y
                ' reads the copy in dbTarget.
                If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource Then

                    sOrigColumnsString.Append(" select ")

                    ' A count needs only the key columns to join on; row output needs every
                    ' eligible column so the outer display list can read them.
                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(sKEYSELECTList)
                    Else
                        sOrigColumnsString.Append(sMinusString)
                    End If

                    ' Both sides compute their checksums with identical expressions, so equal
                    ' column values give equal checksums.
                    sOrigColumnsString.Append(",Bin_Chk = binary_checksum(" & sChecksumPart1 & ")")
                    sOrigColumnsString.Append(",Sum_Chk = 0 + (" & sChecksumPart2 & ")")

                    sOrigColumnsString.Append(" from [" & sTable & "].[" & sTheTable & "]")

                    ' The same filter is applied to both sides, so the same subset of rows is
                    ' compared.
                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sOrigColumnsString.Append(" where " & tbl.FilterWhereClause)
                    End If

                    sOrigColumnsString.Append(")x join (")

                    sOrigColumnsString.Append(" select ")

                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(sKEYSELECTList)
                    Else
                        sOrigColumnsString.Append(sMinusString)
                    End If

                    sOrigColumnsString.Append(",Bin_Chk = binary_checksum(" & sChecksumPart1 & ")")
                    sOrigColumnsString.Append(",Sum_Chk = 0 + (" & sChecksumPart2 & ")")

                    ' Three-part name: database, schema, table.
                    sOrigColumnsString.Append(" from [" & g_oUserSettings.dbTarget & "].[" & sTable & "].[" & sTheTable & "]")

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sOrigColumnsString.Append(" where " & tbl.FilterWhereClause)
                    End If

                    ' This is an inner join on the keys, so a key present on only one side yields
                    ' no row. Only rows present in both databases are counted or returned.
                    sOrigColumnsString.Append(")y on " & sOnClause)

                    ' A row counts as different when either of its two checksums disagrees.
                    sOrigColumnsString.Append(" where x.Bin_Chk<>y.Bin_Chk or x.Sum_Chk<>y.Sum_Chk")

                Else 'When only a literal copy of the model project exists use this logic instead

                    ' Mirrors the branch above with the roles swapped: x reads from dbSource and y
                    ' from the unqualified table.
                    sOrigColumnsString.Append(" select ")

                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(sKEYSELECTList)
                    Else
                        sOrigColumnsString.Append(sMinusString)
                    End If

                    sOrigColumnsString.Append(",Bin_Chk = binary_checksum(" & sChecksumPart1 & ")")
                    sOrigColumnsString.Append(",Sum_Chk = 0 + (" & sChecksumPart2 & ")")


                    sOrigColumnsString.Append(" from [" & g_oUserSettings.dbSource & "].[" & sTable & "].[" & sTheTable & "]")

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sOrigColumnsString.Append(" where " & tbl.FilterWhereClause)
                    End If

                    sOrigColumnsString.Append(")x join")
                    sOrigColumnsString.Append("(select ")
                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(sKEYSELECTList)
                    Else
                        sOrigColumnsString.Append(sMinusString)
                    End If
                    sOrigColumnsString.Append(",Bin_Chk = binary_checksum(" & sChecksumPart1 & ")")
                    sOrigColumnsString.Append(",Sum_Chk = 0 + (" & sChecksumPart2 & ")")
                    sOrigColumnsString.Append(" from [" & sTable & "].[" & sTheTable & "]")

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sOrigColumnsString.Append(" where " & tbl.FilterWhereClause)
                    End If

                    sOrigColumnsString.Append(")y on " & sOnClause)

                    sOrigColumnsString.Append(" where x.Bin_Chk<>y.Bin_Chk or x.Sum_Chk<>y.Sum_Chk")

                End If
            Else

                ' Different servers: the remote side is read with OPENROWSET, and the keys of
                ' differing rows are staged in #a before the result is selected.
                If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource Then

                    ' sTargetServerRef starts as an open OPENROWSET call whose query literal is
                    ' completed below. The SQLOLEDB provider is used when ServerSourceMajorVersion
                    ' is at or below SQL2000_VN, and SQLNCLI otherwise.
                    If g_oUserSettings.UseNTAuthenticationTarget = True Then
                        If ServerSourceMajorVersion <= SQL2000_VN Then
                            sTargetServerRef = "OPENROWSET('SQLOLEDB','Server=" & g_oUserSettings.ServerTargetAsIP & ";Trusted_Connection=yes','select "
                        Else
                            sTargetServerRef = "OPENROWSET('SQLNCLI','Server=" & g_oUserSettings.ServerTargetAsIP & ";Trusted_Connection=yes','select "
                        End If
                    Else
                        ' Quotes in the user name and password are doubled because both are placed
                        ' inside a quoted literal of the OPENROWSET call.
                        Dim sSafeTargetUID As String = IIf(g_oUserSettings.UIDTarget.Contains("'"), g_oUserSettings.UIDTarget.Replace("'", "''"), g_oUserSettings.UIDTarget)
                        Dim sSafeTargetPWD As String = IIf(g_oUserSettings.PWDTarget.Contains("'"), g_oUserSettings.PWDTarget.Replace("'", "''"), g_oUserSettings.PWDTarget)
                        If ServerSourceMajorVersion <= SQL2000_VN Then
                            ' The SQLOLEDB form passes server, user and password as three separate
                            ' arguments; the SQLNCLI form packs them into one connection string.
                            sTargetServerRef = "OPENROWSET('SQLOLEDB','" & g_oUserSettings.ServerTargetAsIP & "';'" & sSafeTargetUID & "';'" & sSafeTargetPWD & "','select "
                        Else
                            sTargetServerRef = "OPENROWSET('SQLNCLI','Server=" & g_oUserSettings.ServerTargetAsIP & ";UID=" & sSafeTargetUID & ";PWD=" & sSafeTargetPWD & "','select "
                        End If
                    End If

                    ' Three remote queries share this opening: one for the row columns, one for
                    ' the keys plus Bin_Chk, and one for the keys plus Sum_Chk.
                    sBinChkServerRef = sTargetServerRef
                    sSumChkServerRef = sTargetServerRef

                    If bGetCountOnly = True Then
                        sTargetServerRef = sTargetServerRef & sKEYSELECTList
                    Else
                        sTargetServerRef = sTargetServerRef & sMinusString
                    End If

                    ' The remote query names dbTarget explicitly, since it runs in its own
                    ' connection.
                    sTargetServerRef = sTargetServerRef & " from [" & g_oUserSettings.dbTarget & "].[" & sTable & "].[" & sTheTable & "]"

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        ' The filter is embedded in the remote query literal, so its quotes are
                        ' doubled; the local subqueries use it unchanged.
                        sTargetServerRef = sTargetServerRef & " where " & tbl.FilterWhereClause.Replace("'", "''")
                    End If

                    ' Closes the query literal and the OPENROWSET call.
                    sTargetServerRef = sTargetServerRef & "')"


                    ' The binary checksum list holds quoted literals such as '_', so its quotes
                    ' are doubled as well. The sum list's templates contain no quote characters
                    ' and go in unchanged.
                    sBinChkServerRef = sBinChkServerRef & sKEYSELECTList & ",Bin_Chk = binary_checksum(" & sChecksumPart1.Replace("'", "''") & ")"

                    sBinChkServerRef = sBinChkServerRef & "from [" & g_oUserSettings.dbTarget & "].[" & sTable & "].[" & sTheTable & "]"

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sBinChkServerRef = sBinChkServerRef & " where " & tbl.FilterWhereClause.Replace("'", "''")
                    End If

                    sBinChkServerRef = sBinChkServerRef & "')"

                    sSumChkServerRef = sSumChkServerRef & sKEYSELECTList & ",Sum_Chk = 0 + (" & sChecksumPart2 & ")"

                    sSumChkServerRef = sSumChkServerRef & "from [" & g_oUserSettings.dbTarget & "].[" & sTable & "].[" & sTheTable & "]"

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sSumChkServerRef = sSumChkServerRef & " where " & tbl.FilterWhereClause.Replace("'", "''")
                    End If

                    sSumChkServerRef = sSumChkServerRef & "')"

                    ' The wrapper started above does not fit this branch, so the builder is
                    ' emptied and the statement is rebuilt.
                    sOrigColumnsString.Length = 0


                    ' #a receives only the key columns, taken from the local side x, which
                    ' identify the differing rows for the final select. Example: keys Id and Code
                    ' give "select [Id]=x.[Id],[Code]=x.[Code]" once the last comma is removed and
                    ' "select " is inserted.
                    For Each chkCol As String In colKeys

                        sOrigColumnsString.Append("[" & chkCol & "]=x.[" & chkCol & "]")

                        sOrigColumnsString.Append(",")

                    Next
                    sOrigColumnsString.Remove(sOrigColumnsString.Length - 1, 1)
                    sOrigColumnsString.Insert(0, "select ")

                    sOrigColumnsString.Append(" into #a from (")

                    ' The local side x computes both checksums; the remote side supplies its
                    ' checksums through the bc and sc joins instead of through y.
                    sOrigColumnsString.Append("select ")
                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(sKEYSELECTList)
                    Else
                        sOrigColumnsString.Append(sMinusString)
                    End If
                    sOrigColumnsString.Append(",Bin_Chk = binary_checksum(" & sChecksumPart1 & ")")
                    sOrigColumnsString.Append(",Sum_Chk = 0 + (" & sChecksumPart2 & ")")
                    sOrigColumnsString.Append("from [" & sTable & "].[" & sTheTable & "]")

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sOrigColumnsString.Append(" where " & tbl.FilterWhereClause)
                    End If

                    sOrigColumnsString.Append(")x join (")
                    sOrigColumnsString.Append("select ")

                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(sKEYSELECTList)
                    Else
                        sOrigColumnsString.Append(sMinusString)
                    End If

                    ' y carries only the remote keys or row columns and serves here for the key
                    ' join.
                    sOrigColumnsString.Append(" from ")
                    sOrigColumnsString.Append(sTargetServerRef)
                    sOrigColumnsString.Append(")y on " & sOnClause)
                    sOrigColumnsString.Append(" join (")
                    sOrigColumnsString.Append("select ")
                    sOrigColumnsString.Append(sKEYSELECTList)
                    sOrigColumnsString.Append(",Bin_Chk")
                    sOrigColumnsString.Append(" from ")
                    sOrigColumnsString.Append(sBinChkServerRef)
                    ' bc and sc are joined with the same key predicate, with its y. prefixes
                    ' renamed to their own alias, so each x row meets the remote checksums of the
                    ' same key.
                    sOrigColumnsString.Append(")bc on " & sOnClause.Replace("y.[", "bc.["))
                    sOrigColumnsString.Append(" join(")
                    sOrigColumnsString.Append("select ")
                    sOrigColumnsString.Append(sKEYSELECTList)
                    sOrigColumnsString.Append(",Sum_Chk")
                    sOrigColumnsString.Append(" from ")
                    sOrigColumnsString.Append(sSumChkServerRef)
                    sOrigColumnsString.Append(")sc on " & sOnClause.Replace("y.[", "sc.["))
                    ' A row lands in #a when either remote checksum differs from the local one;
                    ' keys missing on either side drop out of the inner joins.
                    sOrigColumnsString.Append(" where bc.Bin_Chk<>x.Bin_Chk")
                    sOrigColumnsString.Append(" or sc.Sum_Chk<>x.Sum_Chk")
                    ' ROBUST PLAN is a query hint asking the optimizer for a plan that can handle
                    ' the largest possible row size.
                    sOrigColumnsString.Append(" option (ROBUST PLAN)")
                    ' Once #a is filled, the batch ends either with its row count or with a second
                    ' select that joins the stored keys back to the full rows.
                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(" select count(*) from #a")
                    Else
                        If bGetSourceRows = True Then
                            'so return only those rows that have been detected as having differences
                            sOrigColumnsString.Append(" select " & sTDColumns & " from [" & sTable & "].[" & sTheTable & "] x join #a y on " & sOnClause)
                        Else
                            sOrigColumnsString.Append(" select " & sTDColumns & " from (")
                            sOrigColumnsString.Append("select ")
                            sOrigColumnsString.Append(sMinusString)
                            sOrigColumnsString.Append(" from ")
                            sOrigColumnsString.Append(sTargetServerRef)
                            sOrigColumnsString.Append(")y join #a x on " & sOnClause)
                        End If
                    End If

                Else

                    ' Roles swap: the source database is remote and is read as x through
                    ' OPENROWSET, the local table is y, and the provider choice depends on
                    ' ServerTargetMajorVersion.
                    If g_oUserSettings.UseNTAuthenticationSource = True Then
                        If ServerTargetMajorVersion <= SQL2000_VN Then
                            sTargetServerRef = "OPENROWSET('SQLOLEDB','Server=" & g_oUserSettings.ServerSourceAsIP & ";Trusted_Connection=yes','select "
                        Else
                            sTargetServerRef = "OPENROWSET('SQLNCLI','Server=" & g_oUserSettings.ServerSourceAsIP & ";Trusted_Connection=yes','select "
                        End If

                    Else
                        ' Doubled for the same reason as the target credentials above.
                        Dim sSafeSourceUID As String = IIf(g_oUserSettings.UIDSource.Contains("'"), g_oUserSettings.UIDSource.Replace("'", "''"), g_oUserSettings.UIDSource)
                        Dim sSafeSourcePWD As String = IIf(g_oUserSettings.PWDSource.Contains("'"), g_oUserSettings.PWDSource.Replace("'", "''"), g_oUserSettings.PWDSource)
                        If ServerTargetMajorVersion <= SQL2000_VN Then
                            sTargetServerRef = "OPENROWSET('SQLOLEDB','" & g_oUserSettings.ServerSourceAsIP & "';'" & sSafeSourceUID & "';'" & sSafeSourcePWD & "','select "
                        Else
                            sTargetServerRef = "OPENROWSET('SQLNCLI','Server=" & g_oUserSettings.ServerSourceAsIP & ";UID=" & sSafeSourceUID & ";PWD=" & sSafeSourcePWD & "','select "
                        End If
                    End If

                    sBinChkServerRef = sTargetServerRef
                    sSumChkServerRef = sTargetServerRef

                    If bGetCountOnly = True Then
                        sTargetServerRef = sTargetServerRef & sKEYSELECTList
                    Else
                        sTargetServerRef = sTargetServerRef & sMinusString
                    End If

                    ' The remote query here names dbSource.
                    sTargetServerRef = sTargetServerRef & " from [" & g_oUserSettings.dbSource & "].[" & sTable & "].[" & sTheTable & "]"

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sTargetServerRef = sTargetServerRef & " where " & tbl.FilterWhereClause.Replace("'", "''")
                    End If

                    sTargetServerRef = sTargetServerRef & "')"


                    sBinChkServerRef = sBinChkServerRef & sKEYSELECTList & ",Bin_Chk = binary_checksum(" & Replace(sChecksumPart1, "'", "''") & ")"

                    sBinChkServerRef = sBinChkServerRef & "from [" & g_oUserSettings.dbSource & "].[" & sTable & "].[" & sTheTable & "]"

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sBinChkServerRef = sBinChkServerRef & " where " & tbl.FilterWhereClause.Replace("'", "''")
                    End If

                    sBinChkServerRef = sBinChkServerRef & "')"

                    sSumChkServerRef = sSumChkServerRef & sKEYSELECTList & ",Sum_Chk = 0 + (" & sChecksumPart2 & ")"

                    sSumChkServerRef = sSumChkServerRef & "from [" & g_oUserSettings.dbSource & "].[" & sTable & "].[" & sTheTable & "]"

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sSumChkServerRef = sSumChkServerRef & " where " & tbl.FilterWhereClause.Replace("'", "''")
                    End If

                    sSumChkServerRef = sSumChkServerRef & "')"


                    ' In this branch the key columns for #a come from the local side y.
                    sOrigColumnsString.Length = 0
                    For Each chkCol As String In colKeys

                        sOrigColumnsString.Append("[" & chkCol & "]=y.[" & chkCol & "]")

                        sOrigColumnsString.Append(",")

                    Next
                    sOrigColumnsString.Remove(sOrigColumnsString.Length - 1, 1)
                    sOrigColumnsString.Insert(0, "select ")

                    sOrigColumnsString.Append(" into #a from (")
                    sOrigColumnsString.Append("select ")

                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(sKEYSELECTList)
                    Else
                        sOrigColumnsString.Append(sMinusString)
                    End If

                    sOrigColumnsString.Append(",Bin_Chk = binary_checksum(" & sChecksumPart1 & ")")
                    sOrigColumnsString.Append(",Sum_Chk = 0 + (" & sChecksumPart2 & ")")
                    sOrigColumnsString.Append("from [" & sTable & "].[" & sTheTable & "]")

                    If Not String.IsNullOrEmpty(tbl.FilterWhereClause) Then
                        sOrigColumnsString.Append(" where " & tbl.FilterWhereClause)
                    End If

                    ' The local y supplies both checksums, while the remote x supplies only the
                    ' keys or row columns; bc and sc are joined with the x. prefixes renamed.
                    sOrigColumnsString.Append(")y join (")
                    sOrigColumnsString.Append("select ")

                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(sKEYSELECTList)
                    Else
                        sOrigColumnsString.Append(sMinusString)
                    End If

                    sOrigColumnsString.Append(" from ")
                    sOrigColumnsString.Append(sTargetServerRef)
                    sOrigColumnsString.Append(")x on " & sOnClause)
                    sOrigColumnsString.Append(" join (")
                    sOrigColumnsString.Append("select ")
                    sOrigColumnsString.Append(sKEYSELECTList)
                    sOrigColumnsString.Append(",Bin_Chk")
                    sOrigColumnsString.Append(" from ")
                    sOrigColumnsString.Append(sBinChkServerRef)
                    sOrigColumnsString.Append(")bc on " & sOnClause.Replace("x.[", "bc.["))
                    sOrigColumnsString.Append(" join(")
                    sOrigColumnsString.Append("select ")
                    sOrigColumnsString.Append(sKEYSELECTList)
                    sOrigColumnsString.Append(",Sum_Chk")
                    sOrigColumnsString.Append(" from ")
                    sOrigColumnsString.Append(sSumChkServerRef)
                    sOrigColumnsString.Append(")sc on " & sOnClause.Replace("x.[", "sc.["))
                    ' The remote checksums are compared against y, the local side in this branch.
                    sOrigColumnsString.Append(" where bc.Bin_Chk<>y.Bin_Chk")
                    sOrigColumnsString.Append(" or sc.Sum_Chk<>y.Sum_Chk")
                    sOrigColumnsString.Append(" option (ROBUST PLAN)")
                    If bGetCountOnly = True Then
                        sOrigColumnsString.Append(" select count(*) from #a")
                    Else
                        ' Here bGetSourceRows False reads the local table, which in this branch is
                        ' the target, through alias y; True reads the remote source through x.
                        ' This matches the prefix chosen for sTDColumns after the column loop.
                        If bGetSourceRows = False Then
                            'so return only those rows that have been detected as having differences
                            sOrigColumnsString.Append(" select " & sTDColumns & " from [" & sTable & "].[" & sTheTable & "] y join #a x on " & sOnClause)
                        Else
                            sOrigColumnsString.Append(" select " & sTDColumns & " from (")
                            sOrigColumnsString.Append("select ")
                            sOrigColumnsString.Append(sMinusString)
                            sOrigColumnsString.Append(" from ")
                            sOrigColumnsString.Append(sTargetServerRef)
                            sOrigColumnsString.Append(")x join #a y on " & sOnClause)
                        End If
                    End If

                End If

                ' Both cross-server batches are wrapped with set nocount on and a drop of any
                ' leftover #a before and after. The set nocount on suppresses row-count messages
                ' from the insert into #a.
                If bGetCountOnly = True Then
                    sOrigColumnsString.Insert(0, "set nocount on if object_id('tempdb..#a')is not null drop table #a ")
                    sOrigColumnsString.Append(" if object_id('tempdb..#a')is not null drop table #a")
                Else
                    sOrigColumnsString.Insert(0, "set nocount on if object_id('tempdb..#a')is not null drop table #a ")
                    ' Row output is ordered by the key columns with the x. prefix, so " order by
                    ' [Id],[Code]" becomes " order by x.[Id],x.[Code]".
                    sOrigColumnsString.Append(sOrderByClause.Replace("[", "x.[") & " if object_id('tempdb..#a')is not null drop table #a")
                End If
            End If

            ' On one server the row output was copied into #a by the wrapper. This step adds the
            ' drop guards and a final select * from #a, ordered by the unprefixed key list, whose
            ' names are #a's own column names.
            If bGetCountOnly = False And g_oUserSettings.ServersAreTheSame = True Then
                sOrigColumnsString.Insert(0, "if object_id('tempdb..#a')is not null drop table #a ")
                sOrigColumnsString.Append(" select * from #a " & sOrderByClause & " if object_id('tempdb..#a')is not null drop table #a")
            End If


            ' Leading and trailing spaces are trimmed from the finished batch.
            GetCountOfRowsThatDifferSQL = sOrigColumnsString.ToString.Trim

        Finally
            ' Closes the reader if an exception left it open; on a normal run it is already
            ' closed.
            If Not dr Is Nothing Then
                If dr.IsClosed = False Then
                    dr.Close()
                End If
            End If
        End Try

    End Function


End Class
