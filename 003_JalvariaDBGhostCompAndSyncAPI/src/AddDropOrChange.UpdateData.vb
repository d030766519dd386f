' Turns source rows into T-SQL UPDATE statements for one table and runs them against the target,
' retrying rows that fail. UpdateData reads source and target rows in pairs. For each row it
' writes a WHERE clause from the key columns and a SET list holding only the columns that differ.
' GetColumnValueAsString turns each value into a T-SQL literal. For long text and binary values it
' returns only the first chunk and queues the rest, either in a per-row list given to FormatBatch
' or as inline append lines. The finished statements are then run in repeated passes until every
' row succeeds or a pass makes no progress.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Friend Class AddDropOrChange

    Private m_Counter As Integer

    ''' <summary>
    ''' Returns a T-SQL literal for the column value. With UseCollectionForLargeData set, long text
    ''' and binary values give back only their first chunk, or '' with that chunk queued too when
    ''' the row already holds 8060 bytes. Each later chunk is added to
    ''' colUpdateData as {column name, chunk literal, type name}.
    ''' </summary>
    Private Function GetColumnValueAsString(ByRef rs As SqlDataReader, ByVal iCurrentFldIndex As Integer, ByRef colUpdateData As List(Of String()), ByVal UseCollectionForLargeData As Boolean, ByVal lCurrentRowSize As Integer, ByVal TreatColumnAsVariant As Boolean) As String
        ' oError is a three-slot record of {column name, chunk literal, type name}. Slots 0 and 2
        ' are set once per column, and slot 1 is rewritten for each queued chunk.
        Dim oError(2) As String
        Dim sBuff As String
        Dim bIsFirstChunk As Boolean
        Dim sValue As String = String.Empty, sLargeValue As String = String.Empty
        Dim lBuffSize As Integer
        Dim lChunkSuffix As Integer
        Dim lChunkCount As Integer
        Dim sChunkedValue() As String
        Dim sColName As String

        Dim sFldType As String = rs.GetDataTypeName(iCurrentFldIndex)

        Select Case sFldType
            ' Every type in this case becomes a quoted literal with its single quotes doubled. The
            ' n-prefixed types get an N prefix and go through ReplaceNonDisplayableChars. xml gets
            ' the N prefix but skips that call. All other types get plain quotes, so O'Brien in an
            ' nvarchar becomes N'O''Brien' before the call.
            Case "char", "nchar", "nvarchar", "varchar", "uniqueidentifier", "date", "datetime", "datetime2", "datetimeoffset", "time", "smalldatetime", "timestamp", "xml"
                sValue = rs.Item(iCurrentFldIndex).ToString()
                If sValue.Contains("'") Then
                    sValue = sValue.Replace("'", "''")
                End If
                If sFldType.StartsWith("n") Then
                    sValue = ReplaceNonDisplayableChars("N'" & sValue & "'")
                Else
                    If sFldType = "xml" Then
                        sValue = "N'" & sValue & "'"
                    Else
                        sValue = ReplaceNonDisplayableChars("'" & sValue & "'")
                    End If
                End If
            Case "text", "ntext"
                ' Chunking happens only when the caller asks for it. UpdateData passes False for
                ' key columns, so WHERE values always hold the whole text.
                If UseCollectionForLargeData Then
                    sValue = rs.GetString(iCurrentFldIndex)
                    ' An empty value returns an empty literal at once and queues nothing, so the
                    ' slicing loop never runs on zero length.
                    If sValue.Length = 0 Then
                        If sFldType.StartsWith("n") Then
                            sValue = "N''"
                        Else
                            sValue = "''"
                        End If
                    Else
                        oError(0) = rs.GetName(iCurrentFldIndex)
                        oError(2) = sFldType
                        If sFldType = "ntext" Then
                            ' Slice sizes are in characters: 4000 for ntext and 8000 for text. A
                            ' 9000-character ntext value is cut into slices of 4000, 4000 and
                            ' 1000.
                            lBuffSize = 4000
                        Else
                            lBuffSize = 8000
                        End If
                        Dim iPos As Integer = 0
                        bIsFirstChunk = True
                        lChunkCount = 0
                        Do While iPos < sValue.Length
                            ' The last slice is shrunk so Substring stays in range. iPos then
                            ' advances by the shrunk size, so the loop stops exactly at Length.
                            If lBuffSize > sValue.Length - iPos Then
                                lBuffSize = sValue.Length - iPos
                            End If
                            sBuff = sValue.Substring(iPos, lBuffSize)
                            ' Quotes are doubled after slicing, so a slice's literal can be longer
                            ' than the buffer size. ShredString splits each literal further, and
                            ' every resulting piece is handled below in order.
                            If sBuff.Contains("'") Then
                                sBuff = sBuff.Replace("'", "''")
                            End If
                            If sFldType.StartsWith("n") Then
                                sChunkedValue = ShredString(ReplaceNonDisplayableChars("N'" & sBuff & "'"))
                            Else
                                sChunkedValue = ShredString(ReplaceNonDisplayableChars("'" & sBuff & "'"))
                            End If

                            'Write the value to Collection
                            For Each sBuff In sChunkedValue
                                ' Only the very first piece across all slices can become the
                                ' return value. If the row size passed in has reached 8060, '' is
                                ' returned instead and that piece is queued too. All the data then
                                ' arrives through colUpdateData.
                                If bIsFirstChunk Then
                                    If lCurrentRowSize < 8060 Then
                                        sLargeValue = sBuff
                                    Else
                                        sLargeValue = "''"
                                        oError(1) = sBuff
                                        ' The array is cloned because oError is reused. Without
                                        ' the clone, every list entry would be the same array and
                                        ' would hold the last chunk.
                                        colUpdateData.Add(CType(oError.Clone, String()))
                                    End If

                                    bIsFirstChunk = False
                                Else
                                    oError(1) = sBuff
                                    colUpdateData.Add(CType(oError.Clone, String()))
                                End If

                                lChunkCount += 1
                            Next
                            iPos += lBuffSize
                        Loop

                        ' The caller gets only the first piece (or ''), not the whole text. The
                        ' rest sits in colUpdateData.
                        sValue = sLargeValue
                    End If
                Else
                    ' Without chunking, the whole text is returned inline. ntext wraps N'...'
                    ' before ReplaceNonDisplayableChars, while text passes only the inner text
                    ' through that call and adds the quotes afterwards.
                    If sFldType.StartsWith("n") Then
                        sValue = ReplaceNonDisplayableChars("N'" & rs.Item(iCurrentFldIndex).ToString.Replace("'", "''") & "'")
                    Else
                        sValue = "'" & ReplaceNonDisplayableChars(rs.Item(iCurrentFldIndex).ToString.Replace("'", "''")) & "'"
                    End If
                End If
            Case "bit"
                ' In Visual Basic, CInt(True) is -1, so Math.Abs turns it into 1; False stays 0.
                sValue = CStr(Math.Abs(CInt(rs.Item(iCurrentFldIndex))))
            Case "sql_variant", "binary", "varbinary", "image"
                Dim oB As Byte
                lBuffSize = 8000
                ' The chunked path applies only to non-variant binary values longer than 8000
                ' bytes, and only when the caller allows it. sql_variant and variant-treated
                ' columns always take the single-literal path, so the CONVERT wrapping below
                ' receives the whole literal.
                If UseCollectionForLargeData And (Not TreatColumnAsVariant) And (sFldType <> "sql_variant") And rs.GetSqlBinary(iCurrentFldIndex).Length > lBuffSize Then
                    lChunkSuffix = 0
                    oError(0) = rs.GetName(iCurrentFldIndex)
                    oError(2) = sFldType
                    bIsFirstChunk = True
                    Dim sB As New System.Text.StringBuilder(lBuffSize)
                    sB.Length = 0
                    sB.Append("0x")
                    ' Each byte adds two hex digits after "0x". A chunk is flushed once the
                    ' builder reaches 8000 characters, which is 2 + 2×3999, so each full chunk
                    ' holds 3999 bytes. For example, 10000 bytes give 3999 returned, then 3999
                    ' queued, then 2002 queued as leftovers.
                    For Each oB In rs.Item(iCurrentFldIndex)
                        sB.Append(oB.ToString("X2"))
                        If sB.Length >= lBuffSize Then
                            If bIsFirstChunk Then
                                sValue = sB.ToString
                                bIsFirstChunk = False
                            Else
                                oError(1) = sB.ToString
                                colUpdateData.Add(CType(oError.Clone, String()))
                                lChunkSuffix += 1
                            End If
                            ' Every chunk restarts with "0x", so each queued chunk is a complete
                            ' binary literal on its own and can be appended with +.
                            sB.Length = 0
                            sB.Append("0x")
                        End If
                    Next
                    ' A length above 2 means at least one byte remains beyond the "0x" prefix.
                    If sB.Length > 2 Then
                        'We have leftovers
                        If bIsFirstChunk Then
                            sValue = sB.ToString
                        Else
                            oError(1) = sB.ToString
                            colUpdateData.Add(CType(oError.Clone, String()))
                        End If
                    End If
                Else
                    ' Short binary values, variants, and calls without chunking hex-encode the
                    ' entire value through BinaryToHex.
                    sValue = BinaryToHex(CType(rs.Item(iCurrentFldIndex), Array))
                End If

                ' The five reader columns after a variant column are read by offset from the
                ' current index, and UpdateData skips them. Binary base types keep the plain hex
                ' literal. All other base types are wrapped in CONVERT to that base type.
                If sFldType = "sql_variant" Or TreatColumnAsVariant Then
                    'Determine column base type
                    'rs Columns are ColName, SqlBaseType, NumericPrecision, NumericScale, Collation, MaxLength
                    Dim sBaseType As String = CType(rs.Item(iCurrentFldIndex + 1), String)
                    'Quit if binary or varbinary
                    If sBaseType <> "varbinary" And sBaseType <> "binary" Then
                        ' DBNull metadata becomes an empty string. Each value is only put into the
                        ' text by the base-type cases below that use it.
                        Dim sNumericPrecision As String = CType(IIf(IsDBNull(rs.Item(iCurrentFldIndex + 2)), String.Empty, rs.Item(iCurrentFldIndex + 2)), String)
                        Dim sNumericScale As String = CType(IIf(IsDBNull(rs.Item(iCurrentFldIndex + 3)), String.Empty, rs.Item(iCurrentFldIndex + 3)), String)
                        Dim sCollation As String = CType(IIf(IsDBNull(rs.Item(iCurrentFldIndex + 4)), String.Empty, rs.Item(iCurrentFldIndex + 4)), String)
                        Dim sMaxLength As String = CType(IIf(IsDBNull(rs.Item(iCurrentFldIndex + 5)), String.Empty, rs.Item(iCurrentFldIndex + 5)), String)
                        sColName = "CONVERT(" & sBaseType.Trim
                        Select Case sBaseType.Trim
                            Case "decimal", "numeric"
                                sColName &= "(" & sNumericPrecision & "," & sNumericScale & ")"
                            Case "nvarchar", "nchar"
                                ' The max length is halved for nchar and nvarchar, so a value of
                                ' 100 gives nvarchar(50). Types not listed get no length, as in
                                ' CONVERT(int,0x...).
                                sColName &= "(" & (CInt(sMaxLength) * 0.5).ToString & ")"
                            Case "varchar", "char"
                                sColName &= "(" & sMaxLength & ")"
                        End Select
                        sColName &= ","
                        ' Example: base type decimal with precision 10 and scale 2, and literal
                        ' 0x0A, gives CONVERT(decimal(10,2),0x0A). Char base types then also get a
                        ' COLLATE clause.
                        sValue = sColName & sValue & ")"
                        Select Case sBaseType.Trim
                            Case "nvarchar", "nchar", "varchar", "char"
                                'Collation applies to char types only.
                                sValue = sValue & " COLLATE " & sCollation
                        End Select
                    End If
                End If

            Case Else
                ' CStr formats by the current culture. Commas become periods, so a value formatted
                ' as 12,5 is emitted as 12.5.
                sValue = CStr(rs.Item(iCurrentFldIndex))
                If sValue.Contains(",") Then
                    sValue = sValue.Replace(",", ".")
                End If
        End Select

        GetColumnValueAsString = sValue

    End Function

    ''' <summary>
    ''' Returns True only when every row's statements ran on the target. Otherwise sErr holds the
    ''' last execution error or the exception message. With DoConstraints, keys and related FKs are
    ''' dropped before any row is read.
    ''' </summary>
    Friend Function UpdateData(ByVal SchemaTableName As String, ByRef sErr As String, ByVal DoConstraints As Boolean) As Boolean
        Dim skipColumnCount As Integer
        Dim iCurrentFldIndex As Integer
        Dim iSuccessfulRowCount As Integer
        Dim colUpdateData As List(Of String())
        Dim rowStatements As String
        Dim offset As Integer
        Dim rowCount As Long
        Dim oIdentifierCol As List(Of String)
        Dim sErrOut As String
        Dim rsSource, rsTarget As SqlDataReader
        Dim setXxxxSQL, revertSetXxxxSQL, sOwnerName, sTableName As String
        Dim sDeclarations As String
        Dim xmlAndLargeTextColumns As Dictionary(Of String, String)
        Dim varbinaryMaxColumns As Dictionary(Of String, String) = Nothing

        ' Stopping here returns before any trigger, FK or SET option is touched.
        If g_oUserSettings.StopProcessing Then
            Return False
        End If

        sErrOut = String.Empty
        setXxxxSQL = String.Empty
        revertSetXxxxSQL = String.Empty
        sOwnerName = String.Empty
        sTableName = String.Empty
        rsSource = Nothing
        rsTarget = Nothing

        Try
            xmlAndLargeTextColumns = Nothing

            Dim updateDataRecs As New Dictionary(Of Long, UpdateDataRecord)
            Dim keyList As New List(Of Long)
            colUpdateData = New List(Of String())
            sDeclarations = String.Empty

            Dim updStatement As UpdateDataRecord
            Dim rowStatement As System.Text.StringBuilder
            Dim rowIdentifier As System.Text.StringBuilder

            'Get table level override dialog settings
            SeperateOwnerNameFromString(SchemaTableName, sOwnerName, sTableName)

            ' Brackets are added only when the name neither starts with "[" nor ends with "]". The
            ' rebuilt name is used only in the captured header.
            If (Not SchemaTableName.StartsWith("[")) And (Not SchemaTableName.EndsWith("]")) Then
                SchemaTableName = "[" & sOwnerName & "].[" & sTableName & "]"
            End If

            Dim tblRuleData As New CompAndSync.DataComparisonOptionsForTables
            ' A table with no rule entry throws, and the Catch turns that into False.
            If Not g_oUserSettings.GetDataTableRules(sOwnerName, sTableName, g_oCompareDatabases.ComparisonIsCaseSensitive, tblRuleData) Then
                Throw New Exception("Table not found in the list of tables to compare data.")
            Else
                ' Triggers are disabled when either the global setting or the table setting turns
                ' firing off.
                If (Not g_oUserSettings.FireTriggersOnDataActions) Or (Not tblRuleData.FireTriggers) Then
                    DisableTriggersForUpdate(sOwnerName, sTableName)
                End If

                ' This call, with True, runs only when both the global and table FK flags are off.
                ' The call with False further down runs only when both are on. With mixed flags,
                ' neither call runs.
                If (Not g_oUserSettings.DisableFKsOnDataActions) And (Not tblRuleData.DisableForeignKeys) Then DisableFKsOnDataActions(sOwnerName, sTableName, True)
            End If

            'Get special columns collection
            GetXMLandLargeNVarcharColumns(xmlAndLargeTextColumns, sOwnerName, sTableName, sDeclarations)

            ' Each lookup fills a map from column name to the name that the T-SQL SET lines below
            ' assign. Each also receives sDeclarations, which is stored on every row record and
            ' later prefixed to its statements.
            GetVarbinaryMaxColumns(varbinaryMaxColumns, sOwnerName, sTableName, TSQL.Server.Target, sDeclarations)

            ' Source key column names build the WHERE clause. A key column is never put into the
            ' SET list.
            oIdentifierCol = GetKeyColListFromSource(sOwnerName, sTableName)
            Dim treatColumnAsVariantCol As List(Of String) = GetSQLVariantColumns(sOwnerName, sTableName, TSQL.Server.Source)

            If DoConstraints Then
                ' DisableCircularReferencingFKs runs under the same flag condition as the True FK
                ' call above.
                FindAndDropAllKeysAndRelatedFKs(CType(oIdentifierCol.ToArray.Clone, String()), sOwnerName, sTableName)
                If (Not g_oUserSettings.DisableFKsOnDataActions) And (Not tblRuleData.DisableForeignKeys) Then DisableCircularReferencingFKs(sOwnerName, sTableName)
            End If

            'Net change.
            If g_oUserSettings.DisableFKsOnDataActions And tblRuleData.DisableForeignKeys Then DisableFKsOnDataActions(sOwnerName, sTableName, False)

            'Get set options
            GetSetOptions(setXxxxSQL, revertSetXxxxSQL, sOwnerName, sTableName)

            'Execute set statements separately
            If setXxxxSQL.Length <> 0 Then
                ' SET options run on the target as their own batch before any UPDATE. A failure
                ' aborts through the Catch, carrying sErr.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, setXxxxSQL, sErr) Then
                    Throw New Exception(sErr)
                End If
            End If

            'Get recordset
            GetRecordSetsForUpdate(rsSource, rsTarget, tblRuleData)

            'Throw New Exception if there are sql_variant columns in the set but not on both sides
            If rsTarget.FieldCount <> rsSource.FieldCount Then
                ' A variant column brings five extra metadata columns, so the field counts differ
                ' when only one side treats a column as a variant.
                Throw New Exception("When a compared column is sql_variant, both the target table and source table need to be sql_variant.")
            End If

            RaiseEvent DataStatementExecuting(DataOperation.Updating)

            If g_oUserSettings.StopProcessing Then
                ' The stop flag is checked again after the progress event, before any row is read.
                Throw New Exception("Process stopped.")
            End If

            'Loop thru recordset (RS)
            rowStatement = New System.Text.StringBuilder(rsSource.FieldCount * 128)
            ' Both builders are sized at 128 characters per column and reused for every row by
            ' resetting Length.
            rowIdentifier = New System.Text.StringBuilder(rsSource.FieldCount * 128)
            rowCount = 0
            ' Rows are paired by position: each source row is read with exactly one target row.
            ' Both readers must therefore return the same rows in the same order. The target's
            ' Read result is not checked.
            Do While rsSource.Read()
                rsTarget.Read()
                'Build the identifier clauses and the update clauses

                'Reset the statement buffers that store either the row...
                rowStatement.Length = 0
                'the identifier portion of the update clause
                rowIdentifier.Length = 0
                ' Cleared for each row so chunks queued for one row never reach the next row's
                ' FormatBatch call.
                colUpdateData.Clear()

                rowStatement.Append("UPDATE [" & sOwnerName & "].[" & sTableName & "] SET ")
                rowIdentifier.Append(" WHERE ")
                ' offset estimates the row size for the 8060 check in GetColumnValueAsString. It
                ' starts at zero for each row.
                offset = 0

                For iCurrentFldIndex = 0 To rsTarget.FieldCount - 1
                    'Skip the five base type columns that follow a sql_variant column
                    If skipColumnCount = 0 Then
                        ' Key membership is tested with the source column name, while the emitted
                        ' name comes from the target.
                        If oIdentifierCol.Contains(rsSource.GetName(iCurrentFldIndex)) Then
                            rowIdentifier.Append("[" & rsTarget.GetName(iCurrentFldIndex) & "]=")
                            If rsSource.IsDBNull(iCurrentFldIndex) Then
                                rowIdentifier.Append("NULL")
                            Else
                                ' Key values are built with chunking off, so the whole literal
                                ' stays in the WHERE text. A null key is written as =NULL.
                                rowIdentifier.Append(GetColumnValueAsString(rsSource, iCurrentFldIndex, colUpdateData, False, offset, treatColumnAsVariantCol.Contains(rsSource.GetName(iCurrentFldIndex))))
                            End If
                            rowIdentifier.Append(" AND ")
                        ElseIf Not FieldValuesEqual(rsSource, rsTarget, iCurrentFldIndex) Then
                            ' Only columns that FieldValuesEqual reports as different enter the
                            ' SET list.
                            rowStatement.Append("[" & rsTarget.GetName(iCurrentFldIndex) & "]=")
                            If rsSource.IsDBNull(iCurrentFldIndex) Then
                                rowStatement.Append("NULL")
                            ElseIf xmlAndLargeTextColumns.ContainsKey(rsTarget.GetName(iCurrentFldIndex)) Then
                                'xml, text or ntext handling
                                Dim sColName As String = xmlAndLargeTextColumns.Item(rsTarget.GetName(iCurrentFldIndex))
                                ' The UPDATE text built so far is saved and cleared, so the
                                ' variable-assignment lines come first. The saved text is then
                                ' re-appended with the column set to the mapped name. Example: SET
                                ' v = N'', then SET v = v + N'...', then UPDATE [o].[t] SET
                                ' ...,[col]=v.
                                Dim sRowUpdateStatement As String = rowStatement.ToString
                                rowStatement.Length = 0

                                If rsTarget.GetDataTypeName(iCurrentFldIndex) = "xml" Then
                                    rowStatement.Append("SET " & sColName & " = ")
                                    ' xml goes through the quoted-literal branch, so one
                                    ' assignment carries the whole value.
                                    rowStatement.AppendLine(GetColumnValueAsString(rsSource, iCurrentFldIndex, colUpdateData, True, offset, treatColumnAsVariantCol.Contains(rsSource.GetName(iCurrentFldIndex))))
                                Else
                                    If rsTarget.GetDataTypeName(iCurrentFldIndex).StartsWith("n") Then
                                        rowStatement.Append("SET " & sColName & " = N''")
                                    Else
                                        rowStatement.Append("SET " & sColName & " = ''")
                                    End If
                                    rowStatement.AppendLine()
                                    ' For text and ntext, the returned first piece (or '') is
                                    ' shredded again and each part is appended with +. Chunks left
                                    ' in colUpdateData are handed to FormatBatch later.
                                    Dim parts() As String = ShredString(GetColumnValueAsString(rsSource, iCurrentFldIndex, colUpdateData, True, offset, treatColumnAsVariantCol.Contains(rsSource.GetName(iCurrentFldIndex))))
                                    For Each part As String In parts
                                        rowStatement.AppendLine("SET " & sColName & " = " & sColName & " + " & part)
                                    Next
                                End If

                                rowStatement.Append(sRowUpdateStatement)
                                rowStatement.Append(sColName)
                            ElseIf varbinaryMaxColumns.ContainsKey(rsTarget.GetName(iCurrentFldIndex)) Then
                                ' varbinary(max) chunks go to a local list, so they are written
                                ' inline here as append lines and never reach FormatBatch through
                                ' colUpdateData.
                                Dim dummyList As New List(Of String())
                                Dim sbytes As String
                                Dim sRowUpdateStatement As String
                                Dim sColName As String
                                Dim part As String()

                                sbytes = GetColumnValueAsString(rsSource, iCurrentFldIndex, dummyList, True, offset, treatColumnAsVariantCol.Contains(rsSource.GetName(iCurrentFldIndex)))
                                sColName = varbinaryMaxColumns.Item(rsTarget.GetName(iCurrentFldIndex))
                                sRowUpdateStatement = rowStatement.ToString
                                rowStatement.Length = 0
                                rowStatement.Append("SET " & sColName & " = ")
                                rowStatement.Append(sbytes)
                                rowStatement.AppendLine()

                                For Each part In dummyList
                                    rowStatement.Append("SET ")
                                    rowStatement.Append(sColName)
                                    rowStatement.Append(" = ")
                                    rowStatement.Append(sColName)
                                    rowStatement.Append(" + ")
                                    ' Slot 1 of each queued entry holds the chunk's hex literal.
                                    rowStatement.Append(part(1))
                                    rowStatement.AppendLine()
                                Next
                                rowStatement.AppendLine()

                                rowStatement.Append(sRowUpdateStatement)
                                rowStatement.Append(sColName)
                            Else
                                rowStatement.Append(GetColumnValueAsString(rsSource, iCurrentFldIndex, colUpdateData, True, offset, treatColumnAsVariantCol.Contains(rsSource.GetName(iCurrentFldIndex))))
                            End If
                            ' Every changed column ends with a comma. The last comma is removed
                            ' after the column loop.
                            rowStatement.Append(",")
                        End If

                        ' The skip is set after the variant column itself is handled, whether or
                        ' not it changed. Its five metadata columns are never compared or emitted.
                        If treatColumnAsVariantCol.Contains(rsSource.GetName(iCurrentFldIndex)) Then
                            skipColumnCount = 5
                        End If
                    Else
                        skipColumnCount -= 1
                    End If

                    'As long as the offset remains less than 8060, update the offset
                    If offset < 8060 Then
                        ' offset grows by the whole builder length after each column, so it is a
                        ' running sum, not a length: builder lengths of 40 and then 95 give 135.
                        ' It stops growing once it reaches 8060. From then on,
                        ' GetColumnValueAsString queues the first large-text piece as well.
                        offset += rowStatement.Length
                    End If
                Next

                ' Removes the final " AND " (five characters) and the final comma.
                rowIdentifier.Length -= 5
                rowStatement.Length -= 1

                rowStatement.AppendLine(rowIdentifier.ToString)

                ' FormatBatch gets the statement, the queued chunks, the WHERE text and the
                ' declarations, and returns the statements to run for this row. Records are keyed
                ' by row number, starting at 0.
                updStatement.Statements = FormatBatch(rowStatement.ToString, colUpdateData, sOwnerName, sTableName, rowIdentifier.ToString, sDeclarations)
                updStatement.Declaration = sDeclarations
                updateDataRecs.Add(rowCount, updStatement)

                rowCount += 1  'Ready for next record

            Loop ' Looping until end of resultset

            rsSource.Close()
            rsTarget.Close()

            ' The longest declaration block among all rows becomes the single prefix for every
            ' statement in every pass.
            sDeclarations = String.Empty
            For Each keyVal As KeyValuePair(Of Long, UpdateDataRecord) In updateDataRecs
                updStatement = keyVal.Value
                If updStatement.Declaration.Length <> 0 Then
                    'Take the longest SET block from among the rows.
                    If String.IsNullOrEmpty(sDeclarations) Then
                        'Assign the first block as is.
                        sDeclarations = updStatement.Declaration
                    Else
                        If updStatement.Declaration.Length > sDeclarations.Length Then
                            sDeclarations = updStatement.Declaration
                        End If
                    End If
                End If
            Next

            'Loop thru statements
            Dim hasProgress As Boolean = True
            iSuccessfulRowCount = 0
            Dim ChunkOutput As Boolean = True
            Dim updEventCounter As Long = 0
            Dim statementExecuted As Boolean
            ' Each pass runs every pending row, and rows whose statements all succeeded are
            ' removed. Passing continues only while the last pass made progress and rows remain.
            Do While hasProgress
                hasProgress = False

                keyList.Clear()
                For Each keyVal As KeyValuePair(Of Long, UpdateDataRecord) In updateDataRecs
                    rowCount = keyVal.Key
                    updStatement = keyVal.Value
                    Dim statementSuccessful As Boolean = True
                    For Each rowStatements In updStatement.Statements
                        If sDeclarations.Length <> 0 Then
                            ' Declarations are sent in the same batch as each statement, so the
                            ' variables assigned by the SET lines are declared within it.
                            statementExecuted = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sDeclarations & rowStatements, sErr)
                        Else
                            statementExecuted = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, rowStatements, sErr)
                        End If

                        If statementExecuted Then
                            'Success
                            iSuccessfulRowCount += 1
                            ' The SET options and table header are captured once, at the first
                            ' successful statement of the whole call.
                            If ChunkOutput Then
                                If setXxxxSQL.Length <> 0 Then
                                    'Output SET options if not empty
                                    CaptureSQL(String.Empty, setXxxxSQL, True)
                                End If

                                CaptureSQL("Updating data in table " & SchemaTableName, String.Empty, False)
                                ChunkOutput = False
                            End If
                            ' iSuccessfulRowCount counts statements and resets at every flush of
                            ' 100, so the declarations are captured again at the start of each
                            ' flushed block.
                            If iSuccessfulRowCount = 1 Then
                                If sDeclarations.Length <> 0 Then CaptureSQL(String.Empty, sDeclarations & vbCrLf, False)
                            End If
                            CaptureSQL(String.Empty, rowStatements & vbCrLf, False)
                        Else
                            sErrOut = sErr
                            statementSuccessful = False

                            updEventCounter += 1
                            ' The connection object is recreated after every 1000th failed
                            ' statement, counted across all passes.
                            If updEventCounter Mod 1000 = 0 Then
                                'Reset TSQL, because a sequence of statements that requires a lot of shredding may cause stack overflow.
                                'This issue with shredding was seen in sequences with 2K or more statements.
                                g_oTSQL.Disconnect()
                                g_oTSQL = Nothing
                                g_oTSQL = New TSQL
                            End If
                        End If
                    Next

                    ' A row counts as done only if all its statements succeeded. A row with any
                    ' failure is kept whole, so the next pass runs all of its statements again.
                    If statementSuccessful Then
                        hasProgress = True
                        keyList.Add(rowCount)
                        g_oUserSettings.RowsUpdated += 1
                    End If

                    ' After each row, the capture queue is flushed once 100 or more successful
                    ' statements have built up.
                    If iSuccessfulRowCount >= 100 Then
                        CaptureSQL(String.Empty, String.Empty, True)  'Flush out the queue.
                        iSuccessfulRowCount = 0
                    End If

                    ' This check runs after every row, so the progress event fires whenever the
                    ' running update total is a multiple of nine.
                    If g_oUserSettings.RowsUpdated Mod 9 = 0 Then
                        RaiseEvent DataStatementExecuting(DataOperation.Updating)
                    End If

                    If g_oUserSettings.StopProcessing Then
                        Throw New Exception("Process stopped.")
                    End If
                Next

                ' Finished rows are removed by key. The keys are valid because they came from this
                ' same dictionary during the pass.
                If keyList.Count = updateDataRecs.Count Then
                    updateDataRecs.Clear()
                Else
                    For Each kv As Long In keyList
                        updateDataRecs.Remove(kv)
                    Next
                End If

                If updateDataRecs.Count = 0 Then
                    hasProgress = False
                Else
                    ' Remaining rows are reversed and rekeyed from 1, so the next pass tries them
                    ' in the opposite order. The connection object is also recreated before every
                    ' retry pass.
                    Dim reverseRecs As New List(Of UpdateDataRecord)
                    reverseRecs.AddRange(updateDataRecs.Values)
                    reverseRecs.Reverse()

                    updateDataRecs.Clear()
                    Dim ndx As Long = 0
                    For Each rec As UpdateDataRecord In reverseRecs
                        ndx += 1
                        updateDataRecs.Add(ndx, rec)
                    Next
                    reverseRecs.Clear()
                    reverseRecs = Nothing

                    'Reset TSQL, because a sequence of statements that requires a lot of shredding may cause stack overflow.
                    'This issue with shredding was seen in sequences with 2K or more statements.
                    g_oTSQL.Disconnect()
                    g_oTSQL = Nothing
                    g_oTSQL = New TSQL
                End If
            Loop

            'Ship remaining statements
            If iSuccessfulRowCount <> 0 Then
                ' Captures whatever is left in the queue from the last partial block.
                CaptureSQL(String.Empty, String.Empty, True)
            End If

            'Revert set options
            If revertSetXxxxSQL.Length <> 0 Then
                ' If reverting the SET options fails, the function returns False with sErr set,
                ' and the Finally block still runs.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, revertSetXxxxSQL, sErr) Then
                    Return False
                Else
                    CaptureSQL(String.Empty, revertSetXxxxSQL, True)
                End If
            End If

            'Raise error if there are remaining statements
            If updateDataRecs.Count <> 0 Then
                ' Leftover rows mean the last pass made no progress. sErr gets the last recorded
                ' execution error.
                sErr = sErrOut
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' Every exception ends here, including the stop request and a missing table rule, and
            ' no further rows are executed.
            sErr = ex.Message
            Return False
        Finally
            'Close open recordset
            If Not (rsSource Is Nothing) Then
                ' Closes any reader still open, for example after an exception thrown while
                ' reading rows. ResetSetOptions then runs on every exit path.
                If Not (rsSource.IsClosed) Then rsSource.Close()
            End If

            If Not (rsTarget Is Nothing) Then
                If Not (rsTarget.IsClosed) Then rsTarget.Close()
            End If

            'Revert set for quoted identifier and numeric round abort
            ResetSetOptions()
        End Try
    End Function

End Class
