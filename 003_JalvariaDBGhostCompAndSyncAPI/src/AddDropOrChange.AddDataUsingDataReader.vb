' Writes every row of a DataTableReader into a table on the target server as one INSERT per row,
' turning each value into a T-SQL literal chosen by the target column's type, and records the SQL
' it runs through CaptureSQL. A first pass over the fields builds the shared "INSERT
' [schema].[table](columns) VALUES(" prefix. A second pass per row appends the values. Columns
' found in dictHugeImageColumns are assigned to a T-SQL variable through SET statements placed in
' front of the INSERT. Oversized text or binary pieces are collected in listScripts and passed to
' ExecuteBatch together with a WHERE filter built from the key columns. Key predicates can also
' wrap the INSERT in an IF NOT EXISTS guard, and the Finally block closes the reader and calls
' ResetSetOptions whatever the outcome.
Imports System.Data.SqlClient

Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.DBScripting
Imports Jalvaria.DBGhost.Features
Imports Jalvaria.DBGhost.Features.LicenseKeyManagement

Partial Friend Class AddDropOrChange

	''' <summary>
	''' Adds the data using data reader.
	''' </summary>
	''' <param name="rs">The data reader.</param>
	''' <param name="Schema">The schema.</param>
	''' <param name="TableName">Name of the table.</param>
	''' <param name="SQLVariantColumns">The SQL variant columns.</param>
	''' <param name="bSourceTableHasPKorUQ">if set to <c>true</c> [source table has PK or UQ].</param>
	''' <param name="dicKeyColumns">The dic key columns.</param>
	''' <param name="UseIfExists">if set to <c>true</c> [use if exists].</param>
	''' <param name="sErr">The SERR.</param>
	''' <param name="bHasIdentity">if set to <c>true</c> [table has identity].</param>
	''' <param name="SetOptionsStartSQL">Start SQL to set ANSI options before loading data.</param>
	''' <param name="DoingRelatedData"></param>
	''' <param name="SetOptionsEndSQL">End SQL to restore ANSI options.</param>
	''' <returns>Return ture if the insert occur , or return false </returns>
	''' <remarks></remarks>
	Private Function AddData_UsingDataReader(ByRef rs As System.Data.DataTableReader, _
											 ByVal Schema As String, _
											 ByVal TableName As String, _
											 ByVal SQLVariantColumns As List(Of String), _
											 ByVal bSourceTableHasPKorUQ As Boolean, _
											 ByVal dicKeyColumns As List(Of String), _
											 ByVal UseIfExists As Boolean, _
											 ByRef sErr As String, _
											 ByVal bHasIdentity As Boolean, _
											 ByVal SetOptionsStartSQL As String, _
											 ByVal DoingRelatedData As Boolean, _
											 ByVal SetOptionsEndSQL As String) _
		As Boolean

		Try

			Dim bln As Boolean
			Dim bHasBatched As Boolean
			Dim bHasTextOrImage As Boolean
			Dim bInsertStarted As Boolean
			Dim bImgHelper As Boolean
			Dim bTextHelper As Boolean
			Dim bNTextHelper As Boolean
			Dim m_rowCount As Long
			Dim bFirstColumn As Boolean

			Dim sInsertInto As New Text.StringBuilder
			Dim sImageCommand As New Text.StringBuilder
			Dim sBuildImgValue As New Text.StringBuilder
			Dim iBytesToCopy As Integer
			Dim iTotalChars As Integer
			Dim sBuildSql As New Text.StringBuilder
			Dim sKeyFilter As New List(Of String)
			Dim sWhereFilter As String
			Dim sTSQLVariables As New Text.StringBuilder
			Dim sInsertStart As String
			Dim sDeclareStatement As String
			Dim iColumnPointer As Integer
			Dim sngkeys As Dictionary(Of String, CompAndSync.ColumnProperties)
			Dim sColumn As String
			Dim cs As String
			Dim sDataType As String
			Dim sSetVar As String
			Dim sValueVar As String
			Dim sEndVariant As String
			Dim sVariantPrecision As String
			Dim sVariantScale As String
			Dim sVariantCollation As String
			Dim sa(0 To 2) As String
			Dim i As Integer
			Dim iLenBytes As Integer
			' Placeholder written into the VALUES list when the first piece of a chunked text
			' value is deferred to listScripts because the row text has already reached 8060
			' characters.
			Dim emptyData As String = "''"

			' Pieces returned by ShredString for one text chunk. Only the first piece of the first
			' chunk can go inline; every other piece becomes a listScripts entry.
			Dim listFields As String()
			' ReSharper disable RedundantAssignment
			Dim listScripts As List(Of String()) = New List(Of String())()
			' ReSharper restore RedundantAssignment
			Dim dictHugeImageColumns As Dictionary(Of String, String)
			' Passed to ExecuteBatch, then captured entry by entry when SQLCreate is set, and
			' cleared after each batched row.
			Dim listHugeImageValues As List(Of String)
			Dim sBuildValueVar As New Text.StringBuilder
			Dim sVariantBaseType As String
			Dim sEndSQL As String
			Dim sErrr As String
			' Becomes True once a row has gone through ExecuteBatch. It suppresses the repeated
			' CaptureSQL flush before later batches and the closing "Inserted N records" message.
			Dim splitValueStatements As Boolean
			Dim dThisColValue As String
			' Length of sInsertInto after the previous column. It is compared with 8060 to decide
			' whether the first text piece can be written inline.
			Dim dTrackerLength As Integer

			sEndSQL = String.Empty
			sErrr = String.Empty

			listHugeImageValues = New List(Of String)

			dictHugeImageColumns = Nothing


			' Raised before any work, so listeners see the insert phase even when StopProcessing
			' aborts straight away.
			RaiseEvent DataStatementExecuting(DataOperation.Inserting)

			If g_oUserSettings.StopProcessing Then
				rs.Close()
				Return False
			End If

			' Column metadata comes from the target server, so each literal is formatted by the
			' target column's type rather than the source value's type.
			sngkeys = g_oCompareDBs.GetTableMetaData(TSQL.Server.Target, Schema, TableName)

			' Both calls receive dictHugeImageColumns and sEndSQL. A non-empty sEndSQL is prefixed
			' to every directly executed statement, and it also decides whether the IF NOT EXISTS
			' guard opens a BEGIN block.
			GetXMLandLargeNVarcharColumns(dictHugeImageColumns, Schema, TableName, sEndSQL)
			GetVarbinaryMaxColumns(dictHugeImageColumns, Schema, TableName, TSQL.Server.Target, sEndSQL)

			With sInsertInto

				.Length = 0
				' ReSharper disable RedundantAssignment
				iColumnPointer = 0
				' ReSharper restore RedundantAssignment

				sDeclareStatement = String.Empty

				.Append("INSERT [" & Schema & "].[" & TableName & "](")


				' The first pass only builds the column list; no row is read yet. After a
				' sql_variant column, iColumnPointer = 5 skips the next five fields, which the
				' second pass reads as the variant's properties. For example, a variant at index 3
				' causes fields 4 to 8 to be skipped, so the next listed column is index 9.
				For i = 0 To rs.FieldCount - 1

					sColumn = rs.GetName(i)
					sDataType = String.Empty 'reset the data type.


					' The lookup key is the column name, lowered with the invariant culture unless
					' the comparison is case sensitive. A column missing from sngkeys keeps an
					' empty sDataType and later falls through to the numeric branch.
					If g_oCompareDBs.ComparisonIsCaseSensitive Then
						cs = sColumn
					Else
						' Use Invariant culture here.
						cs = sColumn.ToLowerInvariant
					End If

					If sngkeys.ContainsKey(cs) Then
						' A non-empty data_type_based_on takes precedence over data_type, so
						' formatting follows that type.
						If String.IsNullOrEmpty(sngkeys(cs).data_type_based_on) Then
							sDataType = sngkeys(cs).data_type
						Else
							sDataType = sngkeys(cs).data_type_based_on
						End If
					End If

					sSetVar = String.Empty

					If iColumnPointer <> 0 Then
						iColumnPointer -= 1

					Else

						' Columns with blank names are not listed. The comma depends only on the
						' field index, so it is written before every column except index 0.
						If sColumn.Trim.Length <> 0 Then
							If i <> 0 Then
								.Append(",")
							End If



							.Append("[" & sColumn & "]")

						End If

						If sDataType = "sql_variant" Or SQLVariantColumns.Contains(sColumn) Then
							iColumnPointer = 5
						End If

					End If

					' bHasTextOrImage is set only when the source has a PK or UQ. It later gates
					' building sWhereFilter and clearing listScripts after each row.
					If bSourceTableHasPKorUQ Then
						Select Case sDataType
							Case "text", "ntext", "image"

								'add declare statement (once only)

								If Not bHasTextOrImage Then
									bHasTextOrImage = True
									sDeclareStatement = "DECLARE @txtPointer varbinary(16)"
								End If

								If sDataType = "image" Then
									If Not bImgHelper Then
										bImgHelper = True
										sDeclareStatement += ",@ImgValue varbinary(8000)"
										sImageCommand = New Text.StringBuilder(8000)
									End If
								ElseIf sDataType = "ntext" Then
									If Not bNTextHelper Then
										bNTextHelper = True
										sDeclareStatement += ",@NtxtValue nvarchar(4000)"
									End If
								Else 'text
									If Not bTextHelper Then
										bTextHelper = True
										sDeclareStatement += ",@TxtValue varchar(8000)"
									End If
								End If
						End Select
					End If
				Next

				.AppendLine(")")
				.Append("VALUES(")

			End With
			' The prefix is kept as a string so that every row can reset sInsertInto to it and
			' then append its own values.
			sInsertStart = sInsertInto.ToString
			If sDeclareStatement.Length <> 0 Then sDeclareStatement += vbNewLine


			' Second pass: each field of the current row is handled once, and the skip counter for
			' variant properties starts again at zero.
			Do While rs.Read()

				dTrackerLength = 0
				iColumnPointer = 0
				sInsertInto.Length = 0
				sInsertInto.Append(sInsertStart)

				For i = 0 To rs.FieldCount - 1

					sColumn = rs.GetName(i)
					sDataType = String.Empty 'reset the data type.

					If g_oCompareDBs.ComparisonIsCaseSensitive Then
						cs = sColumn
					Else
						' Use Invariant culture here.
						cs = sColumn.ToLowerInvariant
					End If

					If sngkeys.ContainsKey(cs) Then
						If String.IsNullOrEmpty(sngkeys(cs).data_type_based_on) Then
							sDataType = sngkeys(cs).data_type
						Else
							sDataType = sngkeys(cs).data_type_based_on
						End If
					End If

					sa.Initialize()

					If iColumnPointer <> 0 Then
						iColumnPointer -= 1

					Else
						' A NULL in a column from dictHugeImageColumns becomes "SET var = NULL"
						' inserted at position 0, and the variable name goes into VALUES. A NULL
						' key yields an "IS NULL" predicate, because "= NULL" never matches in
						' T-SQL.
						If rs.IsDBNull(i) Then
							If i <> 0 Then
								sInsertInto.Append(",")
							End If
							If dictHugeImageColumns.ContainsKey(sColumn) Then
								sValueVar = dictHugeImageColumns(sColumn)

								sBuildImgValue.Length = 0
								sBuildImgValue.AppendLine("SET " & sValueVar & " = NULL")
								sInsertInto.Insert(0, sBuildImgValue.ToString)
								sInsertInto.Append(sValueVar)

							Else
								sInsertInto.Append("NULL")
							End If

							If sDataType = "sql_variant" Or SQLVariantColumns.Contains(sColumn) Then
								iColumnPointer = 5
							End If
							If dicKeyColumns.Contains(sColumn) Then
								sKeyFilter.Add("[" & sColumn & "] IS NULL")
							End If
						Else

							' Character, GUID, date/time, timestamp and xml values are written as
							' quoted string literals.
							If sDataType = "char" Or sDataType = "nchar" Or sDataType = "nvarchar" Or sDataType = "varchar" Or sDataType = "uniqueidentifier" Or sDataType = "date" Or sDataType = "datetime" Or sDataType = "smalldatetime" Or sDataType = "timestamp" Or sDataType = "xml" Or sDataType = "datetime2" Or sDataType = "datetimeoffset" Or sDataType = "time" Then
								sSetVar = rs(i).ToString
								' DateTime values use the invariant culture. date drops the time,
								' datetime2 keeps seven fractional digits, smalldatetime keeps
								' whole seconds, and the remaining types keep milliseconds.
								' DateTimeOffset also adds the offset.
								If TypeOf rs(i) Is DateTime Then
									If sDataType = "date" Then
										sSetVar = DirectCast(rs(i), DateTime).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
									ElseIf sDataType = "datetime2" Then
										sSetVar = DirectCast(rs(i), DateTime).ToString("yyyy-MM-ddTHH:mm:ss.fffffff", System.Globalization.CultureInfo.InvariantCulture)
									ElseIf sDataType = "smalldatetime" Then
										sSetVar = DirectCast(rs(i), DateTime).ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
									Else
										sSetVar = DirectCast(rs(i), DateTime).ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture)
									End If
								ElseIf TypeOf rs(i) Is DateTimeOffset Then
									sSetVar = DirectCast(rs(i), DateTimeOffset).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz", System.Globalization.CultureInfo.InvariantCulture)
								End If
								' Quotes are doubled before the value is wrapped, so it's becomes
								' it''s inside the literal.
								If sSetVar.Contains("'") Then sSetVar = sSetVar.Replace("'", "''")

								' Types starting with "n" get the N prefix. xml builds its N
								' literal from the raw value, so it skips both the date formatting
								' and ReplaceNonDisplayableChars.
								If sDataType.StartsWith("n") Then
									sSetVar = ReplaceNonDisplayableChars("N'" & sSetVar & "'")
								ElseIf sDataType = "xml" Then
									sSetVar = "N" & "'" & rs(i).ToString.Replace("'", "''") & "'"
								Else
									sSetVar = ReplaceNonDisplayableChars("'" & sSetVar & "'")
								End If

								' The key predicate reuses exactly the literal that goes into
								' VALUES.
								If dicKeyColumns.Contains(sColumn) Then
									sKeyFilter.Add("[" & sColumn & "]=" & sSetVar)
								End If

								' xml is assigned in one SET. Other types start the variable at an
								' empty literal and then append each ShredString piece with "SET
								' var = var + piece". Because the block is inserted at position 0,
								' the SET block of a later column ends up ahead of the blocks of
								' earlier columns.
								If dictHugeImageColumns.ContainsKey(sColumn) Then
									sValueVar = dictHugeImageColumns.Item(sColumn)
									sBuildImgValue.Length = 0

									If sDataType = "xml" Then
										sBuildImgValue.Append("SET " & sValueVar & " = ")
										sBuildImgValue.AppendLine(sSetVar)
									Else
										If sDataType.StartsWith("n") Then
											sBuildImgValue.AppendLine("SET " & sValueVar & " = N''")
										Else
											sBuildImgValue.AppendLine("SET " & sValueVar & " = ''")
										End If
										For Each sSetVar In ShredString(sSetVar)
											sBuildImgValue.Append("SET " & sValueVar & " = " & sValueVar & " + ")
											sBuildImgValue.AppendLine(sSetVar)
										Next
									End If

									If i <> 0 Then
										sInsertInto.Append(",")
									End If

									sInsertInto.Insert(0, sBuildImgValue.ToString)
									sInsertInto.Append(sValueVar)

								Else
									If i <> 0 Then
										sInsertInto.Append(",")
									End If
									sInsertInto.Append(sSetVar)
								End If
							ElseIf sDataType = "text" Or sDataType = "ntext" Then
								' Without a PK or UQ there is no key filter to target follow-up
								' writes, so the whole text goes inline as a single literal.
								If Not bSourceTableHasPKorUQ Then
									If sDataType.StartsWith("n") Then
										sSetVar = ReplaceNonDisplayableChars("N'" & rs(i).ToString.Replace("'", "''") & "'")
									Else
										sSetVar = "'" & ReplaceNonDisplayableChars(rs(i).ToString.Replace("'", "''")) & "'"
									End If
									If i <> 0 Then
										sInsertInto.Append(",")
									End If
									sInsertInto.Append(sSetVar)
								Else
									' With a PK or UQ, the value is cut into chunks of 4000
									' characters for ntext or 8000 for text. For example, a
									' 20000-character text gives chunks at offsets 0, 8000 and
									' 16000, with the last chunk trimmed to 4000.
									sSetVar = rs.GetString(i)
									' An empty value is written as an empty literal, and nothing
									' is deferred.
									If sSetVar.Length = 0 Then
										If sDataType.StartsWith("n") Then
											sSetVar = "N''"
										Else
											sSetVar = "''"
										End If

										If i <> 0 Then
											sInsertInto.Append(",")
										End If

										sInsertInto.Append(sSetVar)

									Else

										sa(0) = sColumn
										sa(2) = sDataType

										If sDataType = "ntext" Then

											' These sizes match the @NtxtValue nvarchar(4000) and
											' @TxtValue varchar(8000) declarations built in the
											' first pass.
											iBytesToCopy = 4000

										Else
											iBytesToCopy = 8000
										End If

										iTotalChars = 0

										While iTotalChars < sSetVar.Length

											If iBytesToCopy > sSetVar.Length - iTotalChars Then
												iBytesToCopy = sSetVar.Length - iTotalChars
											End If

											dThisColValue = sSetVar.Substring(iTotalChars, iBytesToCopy)

											If dThisColValue.Contains("'") Then
												dThisColValue = dThisColValue.Replace("'", "''")
											End If

											If sDataType.StartsWith("n") Then
												listFields = ShredString(ReplaceNonDisplayableChars("N'" & dThisColValue & "'"))
											Else
												listFields = ShredString(ReplaceNonDisplayableChars("'" & dThisColValue & "'"))
											End If

											bln = True
											For Each sVal As String In listFields

												dThisColValue = sVal

												' bln marks the first piece. Only the first piece of
												' the chunk at offset 0 can take the column's VALUES
												' slot.
												If (bln = True) And (iTotalChars = 0) Then
													If i <> 0 Then
														sInsertInto.Append(",")
													End If

													If dTrackerLength < 8060 Then
														sInsertInto.Append(dThisColValue)
													Else
														sInsertInto.Append(emptyData)

														sa(1) = dThisColValue
														' sa is reused for every piece, so a clone is
														' stored. Each entry is a separate {column, piece,
														' data type} array.
														listScripts.Add(CType(sa.Clone, String()))
													End If
													bln = False
												Else
													sa(1) = dThisColValue
													listScripts.Add(CType(sa.Clone, String()))
												End If
											Next

											iTotalChars += iBytesToCopy
										End While
									End If
								End If

								sSetVar = String.Empty

							ElseIf sDataType = "bit" Then
								If i <> 0 Then
									sInsertInto.Append(",")
								End If

								' in some cases, this value is -1 on the source and it blows up without the Abs() that was added. The 0 or 1 are preserved in the scripts
								sInsertInto.Append(CStr(Math.Abs(CInt(rs(i)))))
							ElseIf sDataType = "sql_variant" Or sDataType = "binary" Or sDataType = "varbinary" Or sDataType = "image" Then
								sSetVar = String.Empty 'reset text holder to empty string.

								' Bytes are hex-encoded after "0x" and flushed into a SET
								' statement whenever the buffer reaches 8000 characters. 2 +
								' 3999×2 = 8000, so each SET carries 3999 bytes. The first SET
								' assigns the variable and later ones append to it with +.
								If dictHugeImageColumns.ContainsKey(sColumn) Then
									iLenBytes = 8000
									sValueVar = dictHugeImageColumns.Item(sColumn)
									bln = True
									sBuildImgValue.Length = 0

									sImageCommand.Length = 0
									sImageCommand.Append("0x")

									For Each b As Byte In rs(i)
										sImageCommand.Append(b.ToString("X2"))
										If sImageCommand.Length >= iLenBytes Then
											sBuildImgValue.Append("SET ")
											sBuildImgValue.Append(sValueVar)
											sBuildImgValue.Append(" = ")
											If bln Then
												bln = False
											Else
												sBuildImgValue.Append(sValueVar)
												sBuildImgValue.Append(" + ")
											End If
											sBuildImgValue.AppendLine(sImageCommand.ToString)
											sImageCommand.Length = 0
											sImageCommand.Append("0x")
										End If
									Next

									' A final SET is written when bytes remain beyond "0x", or
									' when nothing was flushed yet. That way an empty value still
									' produces "SET var = 0x".
									If (sImageCommand.Length > 2) Or bln Then
										sBuildImgValue.Append("SET ")
										sBuildImgValue.Append(sValueVar)
										sBuildImgValue.Append(" = ")
										If bln Then
											bln = False
										Else
											sBuildImgValue.Append(sValueVar)
											sBuildImgValue.Append(" + ")
										End If
										sBuildImgValue.AppendLine(sImageCommand.ToString)
									End If

									If i <> 0 Then
										sInsertInto.Append(",")
									End If

									sInsertInto.Insert(0, sBuildImgValue.ToString)
									sInsertInto.Append(sValueVar)


								ElseIf bSourceTableHasPKorUQ Then
									' Variant values, key columns and columns in SQLVariantColumns
									' are staged whole in sSetVar. Values of up to 8000 bytes go
									' inline. Larger values put their first 8000-character hex
									' piece inline and send the rest to listScripts.
									iLenBytes = 8000
									If sDataType = "sql_variant" Or dicKeyColumns.Contains(sColumn) Or SQLVariantColumns.Contains(sColumn) Then
										sSetVar = BinaryToHex(rs(i))
									ElseIf rs.GetValue(i).Length <= iLenBytes Then
										If i <> 0 Then
											sInsertInto.Append(",")
										End If

										sInsertInto.Append(BinaryToHex(rs(i)))
									Else

										sa(0) = sColumn ' p_sColumnName
										sa(2) = sDataType ' p_sDataType

										bln = True

										sImageCommand.Length = 0
										sImageCommand.Append("0x")

										For Each b As Byte In rs(i)
											sImageCommand.Append(b.ToString("X2"))
											If sImageCommand.Length >= iLenBytes Then
												If bln Then
													If i <> 0 Then
														sInsertInto.Append(",")
													End If
													sInsertInto.Append(sImageCommand.ToString)
													bln = False
												Else
													sa(1) = sImageCommand.ToString
													listScripts.Add(CType(sa.Clone, String()))
												End If

												sImageCommand.Length = 0
												sImageCommand.Append("0x")
											End If
										Next

										If sImageCommand.Length > 2 Then

											If bln Then
												If i <> 0 Then
													sInsertInto.Append(",")
												End If
												sInsertInto.Append(sImageCommand.ToString)
											Else
												sa(1) = sImageCommand.ToString

												listScripts.Add(CType(sa.Clone, String()))

											End If
										End If
									End If
								Else
									' Without a PK or UQ, the whole binary value is staged as hex
									' for the generic append below.
									sSetVar = BinaryToHex(rs(i))
								End If

								' The five fields after a variant hold its base type, precision,
								' scale, collation and length. The value is wrapped as
								' CONVERT(base(args),value). For example, base nvarchar with
								' length 20 gives CONVERT(nvarchar(10),value) followed by COLLATE
								' and the collation.
								If sDataType = "sql_variant" Or SQLVariantColumns.Contains(sColumn) Then
									iColumnPointer = 5
									sVariantBaseType = CStr(IIf(IsDBNull(rs(i + 1)), String.Empty, rs(i + 1)))
									sVariantPrecision = CStr(IIf(IsDBNull(rs(i + 2)), String.Empty, rs(i + 2)))
									sVariantScale = CStr(IIf(IsDBNull(rs(i + 3)), String.Empty, rs(i + 3)))
									sVariantCollation = CStr(IIf(IsDBNull(rs(i + 4)), String.Empty, rs(i + 4)))
									sEndVariant = CStr(IIf(IsDBNull(rs(i + 5)), String.Empty, rs(i + 5)))

									sBuildValueVar.Length = 0
									sBuildValueVar.Append("CONVERT(")
									sBuildValueVar.Append(sVariantBaseType.Trim)
									Dim sBase As String = sVariantBaseType.Trim

									If sBase = "decimal" OrElse sBase = "numeric" Then
										sBuildValueVar.Append("(")
										sBuildValueVar.Append(sVariantPrecision)
										sBuildValueVar.Append(",")
										sBuildValueVar.Append(sVariantScale)
										sBuildValueVar.Append(")")
									ElseIf sBase = "nvarchar" OrElse sBase = "nchar" Then
										sBuildValueVar.Append("(")
										sBuildValueVar.Append((CDbl(sEndVariant) * 0.5).ToString)
										sBuildValueVar.Append(")")
									ElseIf sBase = "varchar" OrElse sBase = "char" OrElse sBase = "varbinary" OrElse sBase = "binary" Then
										sBuildValueVar.Append("(")
										sBuildValueVar.Append(sEndVariant)
										sBuildValueVar.Append(")")
									End If

									sBuildValueVar.Append(",")

									sSetVar = sBuildValueVar.ToString & sSetVar & ")"

									Select Case sVariantBaseType.Trim
										Case "nvarchar", "nchar", "varchar", "char"
											sSetVar += " COLLATE " + sVariantCollation
									End Select
								End If


								' Only values staged in sSetVar are appended here. Branches that
								' wrote sInsertInto directly leave sSetVar empty unless the
								' variant wrapping filled it.
								If sSetVar.Length <> 0 Then
									If i <> 0 Then
										sInsertInto.Append(",")
									End If

									sInsertInto.Append(sSetVar)
									If dicKeyColumns.Contains(sColumn) Then
										sKeyFilter.Add("[" & sColumn & "]=" & sSetVar)
									End If
									sSetVar = String.Empty
								End If

							Else	   'it must be a numeric

								' This is the fallback for every type not matched above. CStr
								' follows the current culture, so a comma decimal separator is
								' swapped for a period: 12,5 becomes 12.5.
								sSetVar = CStr(rs(i))

								If sSetVar.Contains(",") Then
									sSetVar = sSetVar.Replace(",", ".")
								End If

								If i <> 0 Then
									sInsertInto.Append(",")
								End If

								sInsertInto.Append(sSetVar)
								If dicKeyColumns.Contains(sColumn) Then
									sKeyFilter.Add("[" & sColumn & "]=" & sSetVar)
								End If
							End If
						End If

					End If
					' Updated after every field, including skipped variant properties, so the 8060
					' check sees the text built so far.
					dTrackerLength = sInsertInto.Length

				Next


				sInsertInto.Append(")")
				sInsertInto.Append(vbNewLine)

				sWhereFilter = String.Empty

				' The WHERE clause is built only when pieces were deferred. Predicates are joined
				' with AND, for example " WHERE [Id]=5 AND [Code]='A'".
				If bHasTextOrImage AndAlso listScripts.Count <> 0 Then
					With sTSQLVariables
						.Length = 0
						.Append(" WHERE ")
						bln = True
						For Each s As String In sKeyFilter

							If bln Then
								bln = False
								.Append(s)
							Else
								.Append(" AND ")
								.Append(s)
							End If

						Next
						sWhereFilter = .ToString
					End With
				End If


				sBuildSql.Length = 0
				'IF NOT EXISTS() BEGIN ...INSERT... END 
				If Not sKeyFilter.Count = 0 And UseIfExists Then
					' The guard opens a BEGIN block only when sEndSQL is non-empty, and in that
					' case an END is appended below. Otherwise IF NOT EXISTS covers only the
					' statement that follows it.
					sBuildSql.Append("IF NOT EXISTS(SELECT 1 FROM [")
					sBuildSql.Append(Schema)
					sBuildSql.Append("].[")
					sBuildSql.Append(TableName)
					sBuildSql.Append("] WHERE ")
					bln = True
					For Each s As String In sKeyFilter
						If bln Then
							bln = False
							sBuildSql.Append(s)
						Else
							sBuildSql.Append(" AND ")
							sBuildSql.Append(s)
						End If
					Next

					If sEndSQL.Length = 0 Then
						sBuildSql.AppendLine(")")
					Else
						sBuildSql.AppendLine(") BEGIN")
					End If

				End If
				' With no deferred pieces, the row runs directly with sEndSQL in front. sEndSQL is
				' then put into the captured text for the first row, for the row after a 100-row
				' flush (bFirstColumn), or when the row used SET prefixes.
				If listScripts.Count = 0 Then
					If sBuildSql.Length <> 0 Then
						sInsertInto.Insert(0, sBuildSql.ToString)
						If Not sEndSQL.Length = 0 Then
							sInsertInto.AppendLine("END")
						End If
					End If


					bHasBatched = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sEndSQL & sInsertInto.ToString, sErr)

					If Not bInsertStarted Then
						If Not sEndSQL.Length = 0 Then sInsertInto.Insert(0, sEndSQL)
					Else
						If bFirstColumn Then
							If Not sEndSQL.Length = 0 Then sInsertInto.Insert(0, sEndSQL)

							bFirstColumn = False
						Else
							If sBuildImgValue.Length <> 0 Then
								If sEndSQL.Length <> 0 Then sInsertInto.Insert(0, sEndSQL)
							End If
						End If
					End If
					splitValueStatements = False
				Else

					' On the first switch to batched mode after inserts have started, CaptureSQL
					' is called with True before ExecuteBatch runs.
					If Not splitValueStatements Then
						If bInsertStarted Then
							CaptureSQL(String.Empty, String.Empty, True)
						End If
					End If

					bHasBatched = ExecuteBatch(sInsertInto.ToString, listScripts, sErr, Schema, TableName, sWhereFilter, sEndSQL, listHugeImageValues)
					splitValueStatements = True
				End If
				' On failure, the reader is closed and IDENTITY_INSERT is turned off, with its
				' error appended to sErr. Without a PK or UQ, the rows already counted are
				' subtracted from RowsInserted unless related data is being loaded.
				If Not bHasBatched Then
					rs.Close()
					If bHasIdentity Then

						Dim sIdentity As String

						sIdentity = "SET IDENTITY_INSERT [" & Schema & "].[" & TableName & "] OFF"

						If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sIdentity, sErrr) Then
							sErr &= sErrr
							Return False

						Else
							If bInsertStarted Then CaptureSQL(String.Empty, sIdentity, True)
						End If
					Else
						If bInsertStarted Then CaptureSQL(String.Empty, String.Empty, True)
					End If

					If Not bSourceTableHasPKorUQ Then
						If Not DoingRelatedData Then
							g_oUserSettings.RowsInserted -= m_rowCount
						End If
					End If


					Return False
				End If

				' m_rowCount counts rows that ran successfully. The first success captures
				' SetOptionsStartSQL, a heading and IDENTITY_INSERT ON, so this preamble is
				' recorded only once a row has been inserted.
				m_rowCount += 1
				If Not bInsertStarted Then
					bInsertStarted = True
					If SetOptionsStartSQL.Length <> 0 Then
						CaptureSQL(String.Empty, SetOptionsStartSQL, True)
					End If

					CaptureSQL("Inserting data in [" & Schema & "].[" & TableName & "]", String.Empty, False)
					If bHasIdentity Then CaptureSQL(String.Empty, "SET IDENTITY_INSERT [" & Schema & "].[" & TableName & "] ON" & vbNewLine, False)

				End If

				' Rows with SET prefixes are captured with True each time. Plain rows are captured
				' with True every 100th row (for example rows 100 and 200), together with a
				' progress message.
				If listScripts.Count = 0 Then
					If sBuildImgValue.Length <> 0 Then
						CaptureSQL(String.Empty, sInsertInto.ToString, True)
					Else
						If m_rowCount Mod 100 = 0 Then
							CaptureSQL(String.Empty, sInsertInto.ToString, True)
							CaptureSQL("Inserted " & m_rowCount & " records into [" & Schema & "].[" & TableName & "]", String.Empty, False)
							bFirstColumn = True
						Else
							CaptureSQL(String.Empty, sInsertInto.ToString, False)
						End If
					End If

				Else
					' After a batched row, the huge-value scripts are captured only when SQLCreate
					' is set, and both lists are emptied for the next row.
					If g_oUserSettings.SQLCreate Then
						For Each sSQL As String In listHugeImageValues
							CaptureSQL(String.Empty, sSQL, True)
						Next
					End If

					listHugeImageValues.Clear()

					listScripts.Clear()
				End If


				' Progress is raised every 9 rows. Related data uses the local count; otherwise
				' the shared RowsInserted counter is used and increased.
				If DoingRelatedData Then
					If m_rowCount Mod 9 = 0 Then RaiseEvent DataStatementExecuting(DataOperation.Inserting)
				Else
					g_oUserSettings.RowsInserted += 1

					If g_oUserSettings.RowsInserted Mod 9 = 0 Then RaiseEvent DataStatementExecuting(DataOperation.Inserting)
				End If


				' The stop request is checked after each row, so the current row is always
				' finished before stopping.
				If g_oUserSettings.StopProcessing Then
					rs.Close()
					Return False
				End If
				If bHasTextOrImage Then listScripts.Clear()
				' sKeyFilter is not reset at the top of the loop, so clearing it here keeps key
				' predicates from carrying over into the next row.
				sKeyFilter.Clear()
			Loop

			' After the last row, IDENTITY_INSERT is turned off. Otherwise, outside batched mode,
			' a final flush and summary are captured unless the last row already produced them at
			' a multiple of 100.
			rs.Close()
			sInsertInto = Nothing
			If bHasIdentity Then

				Dim sIdentity As String

				sIdentity = "SET IDENTITY_INSERT [" & Schema & "].[" & TableName & "] OFF"

				If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sIdentity, sErr) Then
					Return False

				Else
					If bInsertStarted Then CaptureSQL(String.Empty, sIdentity, True)
				End If
			Else
				If Not splitValueStatements Then
					If bInsertStarted Then
						If m_rowCount Mod 100 <> 0 Then
							CaptureSQL(String.Empty, String.Empty, True)
							CaptureSQL("Inserted " & m_rowCount & " records into [" & Schema & "].[" & TableName & "]", String.Empty, False)

						End If
					End If
				End If
			End If

			' The restoring options run on the target and are captured only after they succeed.
			If SetOptionsEndSQL.Length <> 0 Then
				If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SetOptionsEndSQL, sErr) Then
					Return False
				Else
					CaptureSQL(String.Empty, SetOptionsEndSQL, True)
				End If
			End If

			RaiseEvent DataStatementExecuting(DataOperation.Inserting)
			Return True
		Finally
			' The reader is closed if still open, and ResetSetOptions runs on every return,
			' including early ones and exceptions.
			If rs IsNot Nothing Then
				If Not rs.IsClosed Then
					rs.Close()
				End If
			End If
			ResetSetOptions()
		End Try

	End Function


End Class
