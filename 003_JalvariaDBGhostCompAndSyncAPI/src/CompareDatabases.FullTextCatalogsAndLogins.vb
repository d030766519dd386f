' Builds T-SQL text for creating, dropping and disabling full-text indexes and catalogs and for
' creating server logins, and loads full-text catalog definitions from a database into a keyed
' cache. Each generator compares server major versions against SQL2005_VN and emits either the
' newer DDL syntax or calls to the older system stored procedures. Identifiers pass through
' QuotedIdentifier, and text placed inside N'...' literals passes through LiteralText. Source
' catalog and login definitions are loaded lazily into g_dicFullTextCatalogsSource and
' g_dicLoginsSource on first access. Lookups normalize names the same way the loader built the
' keys: catalog names lose their outer brackets, and names are lowercased when
' mvarDBIsCaseSensitive is False.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text

Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Wraps a name in brackets and doubles every closing bracket inside it, so "a]b" becomes
    ''' "[a]]b]" and the result is a valid delimited identifier.
    ''' </summary>
    Private Shared Function QuotedIdentifier(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Doubles single quotes only, and callers add the surrounding N'...' themselves, so "O'Brien"
    ''' becomes "O''Brien".
    ''' </summary>
    Private Shared Function LiteralText(ByVal value As String) As String
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the statements in execution order. On the 2005-or-later path this is one CREATE
    ''' FULLTEXT INDEX statement, plus a separate ALTER ... DISABLE when the index is not enabled.
    ''' On the older path each procedure call is its own entry: change tracking state "A", two
    ''' columns and a disabled index give six entries (create, two column adds, start change
    ''' tracking, background update, deactivate).
    ''' </summary>
    Friend Function GetFullTextIndexCreateStatements(ByVal ftc_idx As CompAndSync.FullTextIndexProperties) As String()
        Dim sb As New StringBuilder
        Dim lst As New List(Of String)
        ' The new syntax is used only when both servers are at least SQL2005_VN, so a comparison
        ' between a 2000 source and a newer target still produces the procedure calls.
        If ServerTargetMajorVersion >= SQL2005_VN And ServerSourceMajorVersion >= SQL2005_VN Then
            ' SQL Server 2005 or higher.
            sb.AppendLine("CREATE FULLTEXT INDEX ON " & QuotedIdentifier(ftc_idx.table_schema) & "." & QuotedIdentifier(ftc_idx.table_name))
            ' With no columns, the parenthesized column block is left out and the statement goes
            ' straight to KEY INDEX.
            If ftc_idx.column_list.Count Then
                sb.AppendLine("(")
                ' Despite its name, the flag is False for the first column and True afterwards, so
                ' a comma precedes every column except the first.
                Dim blnFirstOne As Boolean = False
                For Each ftc_idx_column As CompAndSync.FullTextIndexColumnInfo In ftc_idx.column_list
                    sb.Append( _
                        vbTab & _
                        IIf(blnFirstOne, ",", String.Empty) & _
                        QuotedIdentifier(ftc_idx_column.column_name) _
                    )
                    If ftc_idx_column.column_type_name.Length Then
                        sb.Append(" TYPE COLUMN " & QuotedIdentifier(ftc_idx_column.column_type_name))
                    End If
                    ' The language value is converted to text and bracketed, so 1033 becomes
                    ' [1033].
                    sb.AppendLine(" LANGUAGE " & QuotedIdentifier(CStr(ftc_idx_column.language)))
                    blnFirstOne = True
                Next
                sb.AppendLine(")")
            End If
            sb.AppendLine("KEY INDEX " & QuotedIdentifier(ftc_idx.key_index_name) & " ON " & QuotedIdentifier(ftc_idx.full_text_catalog_name))
            ' Only "M" and "A" map to MANUAL and AUTO. Any other state code, including an empty
            ' one, produces OFF.
            Select Case ftc_idx.change_tracking_state
                Case "M"
                    sb.AppendLine("WITH CHANGE_TRACKING MANUAL")
                Case "A"
                    sb.AppendLine("WITH CHANGE_TRACKING AUTO")
                Case Else
                    sb.AppendLine("WITH CHANGE_TRACKING OFF")
            End Select
            ' The DISABLE is stored as a separate entry after the CREATE, because the index must
            ' exist before it can be altered.
            If Not ftc_idx.is_enabled Then
                lst.Add(sb.ToString)
                ' Setting Length to 0 empties the builder for reuse without allocating a new one.
                ' The same pattern follows every lst.Add below.
                sb.Length = 0
                sb.AppendLine("ALTER FULLTEXT INDEX ON " & QuotedIdentifier(ftc_idx.table_schema) & "." & QuotedIdentifier(ftc_idx.table_name) & " DISABLE")
            End If
            lst.Add(sb.ToString)
            sb.Length = 0
        Else
            ' SQL Server 2000 or your mileage may vary.
            Dim tabName As String = LiteralText(QuotedIdentifier(ftc_idx.table_schema) & "." & QuotedIdentifier(ftc_idx.table_name))
            sb.AppendLine("EXEC dbo.sp_fulltext_table @tabname=N'" & tabName & "', @action=N'create', @keyname=N'" & LiteralText(ftc_idx.key_index_name) & "', @ftcat=N'" & LiteralText(ftc_idx.full_text_catalog_name) & "'")
            lst.Add(sb.ToString)
            sb.Length = 0
            If ftc_idx.column_list.Count Then
                For Each ftc_idx_column As CompAndSync.FullTextIndexColumnInfo In ftc_idx.column_list
                    ' The column's lcid goes in unquoted as the @language argument, whereas the
                    ' newer path uses the language value.
                    sb.Append("EXEC dbo.sp_fulltext_column @tabname=N'" & tabName & "', @colname=N'" & LiteralText(ftc_idx_column.column_name) & "', @action=N'add', @language=" & ftc_idx_column.lcid)
                    If ftc_idx_column.column_type_name.Length Then
                        sb.Append(", @type_colname = '" & LiteralText(ftc_idx_column.column_type_name) & "'")
                    End If
                    sb.AppendLine()
                    lst.Add(sb.ToString)
                    sb.Length = 0
                Next
            End If
            ' Any state other than "O" starts change tracking. Only "A" also starts background
            ' index updates, so "M" leaves updates to be run manually.
            If ftc_idx.change_tracking_state <> "O" Then
                ' Not manualy, have to start it.
                sb.AppendLine("EXEC dbo.sp_fulltext_table @tabname=N'" & tabName & "', @action=N'start_change_tracking'")
                lst.Add(sb.ToString)
                sb.Length = 0
                If ftc_idx.change_tracking_state = "A" Then
                    sb.AppendLine("EXEC dbo.sp_fulltext_table @tabname=N'" & tabName & "', @action=N'start_background_updateindex'")
                    lst.Add(sb.ToString)
                    sb.Length = 0
                End If
            End If
            ' Deactivation comes last, so the table is registered and its columns are added before
            ' the index is switched off.
            If Not ftc_idx.is_enabled Then
                sb.AppendLine("EXEC dbo.sp_fulltext_table @tabname=N'" & tabName & "', @action=N'deactivate'")
                lst.Add(sb.ToString)
                sb.Length = 0
            End If
        End If
        Return lst.ToArray
    End Function

    ''' <summary>
    ''' Produces a single batch whose IF guard makes the drop a no-op when the table has no
    ''' full-text index. Only the target version decides the syntax, since the statement runs on the
    ''' target.
    ''' </summary>
    Friend Function GetFullTextIndexDropStatement(ByVal Schema As String, ByVal TableName As String) As String
        Dim sb As New StringBuilder
        Dim objName As String = QuotedIdentifier(Schema) & "." & QuotedIdentifier(TableName)
        If ServerTargetMajorVersion >= SQL2005_VN Then
            ' SQL Server 2005 or higher.
            sb.AppendLine("IF  EXISTS (SELECT * FROM sys.fulltext_indexes WHERE object_id = OBJECT_ID(N'" & LiteralText(objName) & "'))")
            sb.AppendLine("DROP FULLTEXT INDEX ON " & objName)
        Else
            ' SQL Server 2000 or your mileage may vary.
            sb.AppendLine("IF (OBJECTPROPERTY(OBJECT_ID(N'" & LiteralText(objName) & "'), 'TableFullTextCatalogId') <> 0)")
            sb.AppendLine("EXEC dbo.sp_fulltext_table @tabname=N'" & LiteralText(objName) & "', @action=N'drop'")
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Uses the same guard pattern as the drop statement, but the index is disabled, or deactivated
    ''' on the older path, instead of removed.
    ''' </summary>
    Friend Function GetFullTextIndexDisableStatement(ByVal Schema As String, ByVal TableName As String) As String
        Dim sb As New StringBuilder
        Dim objName As String = QuotedIdentifier(Schema) & "." & QuotedIdentifier(TableName)
        If ServerTargetMajorVersion >= SQL2005_VN Then
            ' SQL Server 2005 or higher.
            sb.AppendLine("IF  EXISTS (SELECT * FROM sys.fulltext_indexes WHERE object_id = OBJECT_ID(N'" & LiteralText(objName) & "'))")
            sb.AppendLine("ALTER FULLTEXT INDEX ON " & objName & " DISABLE")
        Else
            ' SQL Server 2000 or your mileage may vary.
            sb.AppendLine("IF (OBJECTPROPERTY(OBJECT_ID(N'" & LiteralText(objName) & "'), 'TableFullTextCatalogId') <> 0)")
            sb.AppendLine("EXEC dbo.sp_fulltext_table @tabname=N'" & LiteralText(objName) & "', @action=N'deactivate'")
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Accepts the catalog name with or without one pair of surrounding brackets. The bare name is
    ''' escaped for the string comparison and re-bracketed by QuotedIdentifier for the DROP, so
    ''' brackets are never doubled up.
    ''' </summary>
    Friend Function GetFullTextCatalogDropStatement(ByVal ftcName As String) As String
        Dim sb As New StringBuilder
        Dim SQLSafe As String

        ' Only a name that both starts with "[" and ends with "]" loses its first and last
        ' character. Inner doubled brackets are left as they are.
        If ftcName.StartsWith("[") And ftcName.EndsWith("]") Then
            ftcName = ftcName.Substring(1, ftcName.Length - 2)
        End If

        If ftcName.Contains("'") Then
            SQLSafe = ftcName.Replace("'", "''")
        Else
            SQLSafe = ftcName
        End If


        If ServerTargetMajorVersion >= SQL2005_VN Then
            ' SQL Server 2005 or higher.
            sb.AppendLine("IF  EXISTS (SELECT * FROM sys.sysfulltextcatalogs WHERE name = N'" & SQLSafe & "')")
            sb.AppendLine("DROP FULLTEXT CATALOG " & QuotedIdentifier(ftcName))
        Else
            ' SQL Server 2000 or your mileage may vary.
            sb.AppendLine("IF  EXISTS (SELECT * FROM sysfulltextcatalogs WHERE name = N'" & SQLSafe & "')")
            sb.AppendLine("EXEC dbo.sp_fulltext_catalog @ftcat=N'" & SQLSafe & "', @action=N'drop'")
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Looks the definition up by name in the source or target cache and delegates to the overload
    ''' below. A name missing from the chosen cache makes the lookup throw.
    ''' </summary>
    Friend Function GetFullTextCatalogCreateStatement(ByVal FullTextCatalogName As String, ByVal server As TSQL.Server) As String
        Dim def As CompAndSync.FullTextCatalogProperties
        If server = TSQL.Server.Source Then
            def = SourceDatabaseFullTextCatalogDefinition(FullTextCatalogName)
        Else
            def = TargetDatabaseFullTextCatalogDefinition(FullTextCatalogName)
        End If
        Return GetFullTextCatalogCreateStatement(def)
    End Function

    Friend Function GetFullTextCatalogCreateStatement(ByVal ftc As CompAndSync.FullTextCatalogProperties) As String
        Dim sb As New StringBuilder
        ' Both servers must be at least SQL2005_VN for the DDL form, matching the rule in the
        ' index create method.
        If ServerTargetMajorVersion >= SQL2005_VN And ServerSourceMajorVersion >= SQL2005_VN Then
            ' SQL Server 2005 or higher.
            sb.AppendLine("CREATE FULLTEXT CATALOG " & QuotedIdentifier(ftc.name))
            If ftc.path.Length Then
                sb.AppendLine("IN PATH N'" & LiteralText(ftc.path) & "'")
            End If
            sb.AppendLine("WITH ACCENT_SENSITIVITY = " & IIf(ftc.is_accent_sensitivity_on, "ON", "OFF"))
            If ftc.is_default Then
                sb.AppendLine("AS DEFAULT")
            End If
            sb.AppendLine("AUTHORIZATION " & QuotedIdentifier(ftc.authorization))
        Else
            ' SQL Server 2000 or your mileage may vary.
            sb.Append("EXEC dbo.sp_fulltext_catalog @ftcat=N'" & ftc.name.Replace("'", "''") & "', @action=N'create'")
            ' On the older path only the name and path are passed. Accent sensitivity, default
            ' status and owner are not expressed.
            If ftc.path.Length Then
                sb.Append(", @path=N'" & LiteralText(ftc.path) & "'")
            End If
            sb.AppendLine()
        End If
        Return sb.ToString
    End Function

#Region " Get the Full Text Catalog Definitions. "

    ''' <summary>
    ''' Normalizes the name the same way the loader keyed the cache, then checks for it. Reading
    ''' this property triggers the first load, with an empty filter, if the cache is empty.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseFullTextCatalogDefinitionExists(ByVal FullTextCatalogName As String) As Boolean
        Get
            ' Make sure the cache is loaded.

            If FullTextCatalogName.StartsWith("[") And FullTextCatalogName.EndsWith("]") Then
                FullTextCatalogName = FullTextCatalogName.Substring(1, FullTextCatalogName.Length - 2)
            End If

            ' When the database is not case-sensitive, the cache keys were lowercased at load
            ' time, so the lookup key is lowercased too.
            If Not mvarDBIsCaseSensitive Then
                FullTextCatalogName = FullTextCatalogName.ToLowerInvariant
            End If

            Return SourceDatabaseFullTextCatalogDefinitions(New List(Of String)).ContainsKey(FullTextCatalogName)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the source properties, this loads nothing. g_dicFullTextCatalogsTarget must already
    ''' contain the normalized name, otherwise the dictionary indexer throws KeyNotFoundException.
    ''' </summary>
    Friend ReadOnly Property TargetDatabaseFullTextCatalogDefinition(ByVal FullTextCatalogName As String) As CompAndSync.FullTextCatalogProperties
        Get

            If FullTextCatalogName.StartsWith("[") And FullTextCatalogName.EndsWith("]") Then
                FullTextCatalogName = FullTextCatalogName.Substring(1, FullTextCatalogName.Length - 2)
            End If

            If Not mvarDBIsCaseSensitive Then
                FullTextCatalogName = FullTextCatalogName.ToLowerInvariant
            End If

            Return g_dicFullTextCatalogsTarget(FullTextCatalogName)

        End Get
    End Property

    ''' <summary>
    ''' Returns the cached source definition. A missing name throws KeyNotFoundException rather than
    ''' returning Nothing, so checking SourceDatabaseFullTextCatalogDefinitionExists first avoids
    ''' the exception.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseFullTextCatalogDefinition(ByVal FullTextCatalogName As String) As CompAndSync.FullTextCatalogProperties
        Get
            ' Make sure the cache is loaded.

            If FullTextCatalogName.StartsWith("[") And FullTextCatalogName.EndsWith("]") Then
                FullTextCatalogName = FullTextCatalogName.Substring(1, FullTextCatalogName.Length - 2)
            End If

            If Not mvarDBIsCaseSensitive Then
                FullTextCatalogName = FullTextCatalogName.ToLowerInvariant
            End If

            Return SourceDatabaseFullTextCatalogDefinitions(New List(Of String))(FullTextCatalogName)
        End Get
    End Property

    ''' <summary>
    ''' The filter only matters on the first load. Once the cache holds any entry, later calls
    ''' return it unchanged, whatever filter they pass. If a load finds nothing, the cache stays
    ''' empty and the next access queries the server again.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseFullTextCatalogDefinitions(ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.FullTextCatalogProperties)
        Get
            If g_dicFullTextCatalogsSource.Count = 0 Then
                FillSourceFullTextCatalogDefinitions(Filter)
            End If

            Return g_dicFullTextCatalogsSource
        End Get
    End Property

    Private Sub FillSourceFullTextCatalogDefinitions(ByVal Filter As List(Of String))
        ' Repeats the emptiness check so the sub can be called directly without reloading a filled
        ' cache.
        If g_dicFullTextCatalogsSource.Count = 0 Then
            g_dicFullTextCatalogsSource = GetFullTextCatalogDefinitions(TSQL.Server.Source, Filter)
        End If
    End Sub

    ''' <summary>
    ''' Reads catalog definitions from one server through the temporary table #a, which holds the
    ''' names to fetch. Without a filter, #a is filled from the catalog view; with one, #a is
    ''' rebuilt to hold exactly the filter names. Catalogs joined to #a each become an entry keyed
    ''' by name. #a is dropped before use and again in Finally.
    ''' </summary>
    Private Function GetFullTextCatalogDefinitions(ByVal Server As TSQL.Server, ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.FullTextCatalogProperties)
        Dim dcnKeyValueObject As New Dictionary(Of String, CompAndSync.FullTextCatalogProperties)
        Dim objKeyValueObject As New CompAndSync.FullTextCatalogProperties
        Dim drReader As SqlDataReader = Nothing
        Dim strError As String = String.Empty
        Dim strParse As String
        Dim strKey As String
        Dim strMasterDataPath As String = String.Empty
        Dim serverVersion As Integer
        Dim strSB As New StringBuilder

        Dim iTotalActual As Integer

        ' IIf evaluates both version properties and picks the version of the server being read.
        ' That version decides the query syntax below.
        serverVersion = CInt(IIf(Server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion))

        Try
            ' Drops any #a left on the same connection by an earlier call, so SELECT INTO can
            ' create it.
            If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", strError) Then
                Throw New Exception(strError)
            End If
            If serverVersion >= SQL2005_VN Then
                ' SQL Server 2005 or higher.
                strSB.Append("select [name] into #a from sys.fulltext_catalogs")
            Else
                ' SQL Server 2000 or your mileage may vary.
                strSB.Append("select [name] into #a from sysfulltextcatalogs")
            End If
            strSB.AppendLine()
            ' Both statements run as one batch. The only result set is the count, which is read as
            ' a single value.
            strSB.Append("select count(*) from #a")
            strParse = strSB.ToString

            If Not mvarTSQL.ExecuteWithRs(Server, strParse, strError, drReader) Then
                Throw New Exception(strError)
            End If

            drReader.Read()
            ' With no filter, this count is the number of catalogs on the server. A count of zero
            ' skips every later query and returns an empty dictionary.
            iTotalActual = CInt(drReader(0))

            drReader.Close()

            ' A non-empty filter rebuilds #a from the filter names only.
            If Filter.Count Then
                If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", strError) Then
                    Throw New Exception(strError)
                End If
                If serverVersion >= SQL2005_VN Then
                    ' The 1=2 condition copies the definition of [name] into an empty #a, so
                    ' inserted filter names get the same column type as the catalog view.
                    strParse = "select [name] into #a from sys.fulltext_catalogs where 1=2"
                Else
                    strParse = "select [name] into #a from sysfulltextcatalogs where 1=2"
                End If

                If Not mvarTSQL.ExecuteNoRs(Server, strParse, strError) Then
                    Throw New Exception(strError)
                End If

                iTotalActual = 0
                strSB.Length = 0
                ' Filter names are inserted as one INSERT ... SELECT ... UNION ALL SELECT batch
                ' per 1000 names, so 2500 names send batches of 1000, 1000 and 500. Here
                ' iTotalActual counts only the names in the current batch.
                For Each name As String In Filter
                    If iTotalActual = 0 Then
                        strSB.Append("insert into #a([name])")
                    Else
                        strSB.Append(" union all")
                    End If
                    strSB.Append(" select N'" & name.Replace("'", "''") & "'")
                    iTotalActual += 1
                    If iTotalActual = 1000 Then
                        strParse = strSB.ToString
                        If Not mvarTSQL.ExecuteNoRs(Server, strParse, strError) Then
                            Throw New Exception(strError)
                        End If
                        strSB.Length = 0
                        iTotalActual = 0
                    End If
                Next

                ' Sends the partial last batch. When the count is an exact multiple of 1000, the
                ' builder is already empty and nothing is sent.
                If strSB.Length Then
                    strParse = strSB.ToString
                    If Not mvarTSQL.ExecuteNoRs(Server, strParse, strError) Then
                        Throw New Exception(strError)
                    End If
                End If

                ' Restores the total for the test below, since the batch counter was reset to 0
                ' after each full batch.
                iTotalActual = Filter.Count
            End If

            If iTotalActual Then
                ' Because the index on #a is unique, duplicate names in the filter make this
                ' statement fail, and that failure surfaces as an exception.
                strParse = "create unique clustered index ix on #a([name])"
                If Not mvarTSQL.ExecuteNoRs(Server, strParse, strError) Then
                    Throw New Exception(strError)
                End If
                If serverVersion >= SQL2005_VN Then
                    ' SQL Server 2005 or higher.
                    If serverVersion = SQL2005_VN Then
                        ' In SQL 2005 paths for full text catalogs are in the .mdf file of the master db.
                        strParse = "select physical_name from master.sys.database_files where [type]=0"
                        ' Only on exactly SQL2005_VN is the master database's data file path read,
                        ' so that catalogs under the server's default location can be recognized
                        ' below.
                        If Not mvarTSQL.ExecuteWithRs(Server, strParse, strError, drReader) Then
                            Throw New Exception(strError)
                        End If

                        drReader.Read()
                        strMasterDataPath = CStr(drReader(0))

                        drReader.Close()
                    End If
                    ' Columns are read by position: name, path, is_default,
                    ' is_accent_sensitivity_on and owner. The older query returns NULL for the
                    ' last three so the same reading loop works.
                    strParse = "select fc.[name],[path],is_default,is_accent_sensitivity_on,user_name(principal_id) from sys.fulltext_catalogs fc join #a on #a.name=fc.name"
                Else
                    ' SQL Server 2000 or your mileage may vary.
                    strParse = "SELECT ftc.[name],[path],null,null,null FROM sysfulltextcatalogs ftc join #a on #a.name=ftc.name"
                End If
                If Not mvarTSQL.ExecuteWithRs(Server, strParse, strError, drReader) Then
                    Throw New Exception(strError)
                End If
                While drReader.Read
                    objKeyValueObject.name = CStr(drReader(0))
                    If mvarDBIsCaseSensitive Then
                        strKey = objKeyValueObject.name
                    Else
                        strKey = objKeyValueObject.name.ToLowerInvariant
                    End If

                    ' Above SQL2005_VN the path is always dropped, and a NULL path becomes empty
                    ' on any version.
                    If drReader.IsDBNull(1) Or serverVersion > SQL2005_VN Then
                        objKeyValueObject.path = String.Empty
                    Else
                        objKeyValueObject.path = CStr(drReader(1))
                        ' Strips a trailing "\<catalog name>" so only the parent folder remains.
                        ' Name Cat1 with path D:\FT\Cat1 gives D:\FT, while D:\FT\Cat1x is left
                        ' unchanged because the rebuilt string does not match.
                        If serverVersion >= SQL2005_VN Then
                            ' SQL Server 2005 or higher.
                            If objKeyValueObject.path.Contains(objKeyValueObject.name) Then
                                If objKeyValueObject.path.Substring(0, objKeyValueObject.path.LastIndexOf(objKeyValueObject.name) - 1) & _
                                    "\" & objKeyValueObject.name = objKeyValueObject.path Then
                                    objKeyValueObject.path = objKeyValueObject.path.Substring(0, objKeyValueObject.path.LastIndexOf(objKeyValueObject.name) - 1)
                                End If
                            End If
                        End If
                        If Not String.IsNullOrEmpty(strMasterDataPath) Then
                            ' Cuts "DATA\master.mdf" from the master file path to get the instance
                            ' folder, so C:\SQL\MSSQL\DATA\master.mdf becomes C:\SQL\MSSQL\. Any
                            ' catalog path containing that folder is treated as the default
                            ' location and emptied. Repeating the replace on later rows changes
                            ' nothing.
                            strMasterDataPath = strMasterDataPath.Replace("DATA\master.mdf", String.Empty)
                            If objKeyValueObject.path.Contains(strMasterDataPath) Then
                                objKeyValueObject.path = String.Empty
                            End If
                        End If
                    End If

                    ' NULL flags, which the older query always returns, leave is_default and
                    ' is_accent_sensitivity_on at whatever the variable already holds from its
                    ' creation or an earlier row.
                    If Not drReader.IsDBNull(2) Then
                        objKeyValueObject.is_default = CBool(drReader(2))
                    End If

                    If Not drReader.IsDBNull(3) Then
                        objKeyValueObject.is_accent_sensitivity_on = CBool(drReader(3))
                    End If

                    If drReader.IsDBNull(4) Then
                        objKeyValueObject.authorization = String.Empty
                    Else
                        objKeyValueObject.authorization = CStr(drReader(4))
                    End If

                    ' Add throws ArgumentException if two rows produce the same key, for example
                    ' names differing only in case when the database is treated as
                    ' case-insensitive.
                    dcnKeyValueObject.Add(strKey, objKeyValueObject)

                End While
                drReader.Close()
                ' The stop request is checked only after all rows are read. Throwing here still
                ' runs Finally, which closes the reader and drops #a.
                If g_oUserSettings.StopProcessing Then
                    Throw New Exception("Stopped by request.")
                End If
            End If
            Return dcnKeyValueObject
        Finally
            ' The Boolean result of the final drop is not checked, so cleanup does not change the
            ' outcome of the Try block.
            If (Not drReader Is Nothing) AndAlso (Not drReader.IsClosed) Then drReader.Close()
            mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", strError)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the statements in execution order: the login creation, then ALTER LOGIN DISABLE for
    ''' a disabled login on 2005 or later, then one sp_addsrvrolemember call per server role unless
    ''' the target is SQL Azure. The version argument, not the stored server versions, picks the
    ''' syntax.
    ''' </summary>
    Friend Function GetLoginCreateStatements(ByVal login As CompAndSync.LoginProperties, ByVal version As Integer) As List(Of String)
        Dim sb As New StringBuilder(200)
        Dim lst As New List(Of String)
        Dim SQLSafe As String
        ' SQLSafe is the name escaped for N'...' literals. Identifiers use QuotedIdentifier on the
        ' raw name instead.
        If login.name.Contains("'") Then
            SQLSafe = login.name.Replace("'", "''")
        Else
            SQLSafe = login.name
        End If
        If version >= SQL2005_VN Then
            ' SQL Server 2005 or higher.
            If ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
                sb.AppendLine("IF NOT EXISTS (SELECT * FROM sys.server_principals WHERE name = N'" & SQLSafe & "')")
            End If
            sb.Append("CREATE LOGIN " & QuotedIdentifier(login.name))
            If login.is_windows Then
                sb.Append(" FROM WINDOWS WITH")
            Else
                If ServerTargetEdition = TSQL.ServerEdition.SQLAzure Then
                    ' On SQL Azure a SQL login gets a new random password. baPwd(32) holds 33
                    ' random bytes, zero bytes are skipped, and each other byte becomes the
                    ' character with that code, so the password has at most 33 characters.
                    Dim rnd As New System.Security.Cryptography.RNGCryptoServiceProvider
                    Dim baPwd(32) As Byte
                    Dim sPwd As New StringBuilder(32)
                    rnd.GetBytes(baPwd)
                    For i As Integer = 0 To baPwd.GetLength(0) - 1
                        If baPwd(i) Then
                            sPwd.Append(Chr(baPwd(i)))
                        End If
                    Next
                    sb.Append(" WITH PASSWORD='" & sPwd.ToString.Replace("'", "''") & "',")
                Else
                    ' The stored hash is appended as-is, followed by HASHED, so the target gets
                    ' the same password without its text being known. With no stored hash, the
                    ' bytes of a new GUID as rendered by BinaryToHex are used as the hash, giving
                    ' a password no one chose.
                    If login.password_hash.Length Then
                        sb.Append(" WITH PASSWORD=" & login.password_hash & " HASHED,")
                    Else
                        sb.Append(" WITH PASSWORD=" & BinaryToHex(Guid.NewGuid.ToByteArray) & " HASHED,")
                    End If
                End If
            End If
            ' Each option is written with a trailing comma. On SQL Azure none of these options are
            ' written.
            If ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
                sb.Append(" DEFAULT_DATABASE=" & QuotedIdentifier(login.default_database_name) & ",")
                sb.Append(" DEFAULT_LANGUAGE=" & QuotedIdentifier(login.default_language_name) & ",")
                If Not login.is_windows Then
                    sb.Append(" CHECK_EXPIRATION=" & IIf(login.is_expiration_checked, "ON", "OFF") & ",")
                    sb.Append(" CHECK_POLICY=" & IIf(login.is_policy_checked, "ON", "OFF") & ",")
                    If login.credential.Length Then
                        sb.Append(" CREDENTIAL=" & QuotedIdentifier(login.credential) & ",")
                    End If
                End If
            End If
            ' Removes the last character of the builder, which after an option list is the comma
            ' following the final option.
            sb.Length -= 1
        Else
            ' SQL Server 2000 or your mileage may vary.
            sb.AppendLine("IF NOT EXISTS (SELECT * FROM master.dbo.syslogins WHERE name = N'" & SQLSafe & "')")
            ' A Windows login is granted access and then given its default database and language
            ' by separate procedure calls, inside one BEGIN...END guarded by the IF.
            If login.is_windows Then
                sb.AppendLine("BEGIN")
                sb.AppendLine(vbTab & "EXEC master.dbo.sp_grantlogin @loginame = N'" & SQLSafe & "'")
                sb.AppendLine(vbTab & "EXEC master.dbo.sp_defaultdb @loginame = N'" & SQLSafe & "', @defdb = N'" & LiteralText(login.default_database_name) & "'")
                sb.AppendLine(vbTab & "EXEC master.dbo.sp_defaultlanguage @loginame = N'" & SQLSafe & "', @language = N'" & LiteralText(login.default_language_name) & "'")
                sb.Append("END")
            Else
                ' A SQL login on the older path never receives the source password. Instead, the
                ' script generates a 64-character random password when it runs.
                sb.AppendLine("BEGIN")
                ' Handle password without disclosing it.
                sb.AppendLine(vbTab & "/* To avoid disclosure of passwords, the password is generated in script. */")
                sb.AppendLine(vbTab & "DECLARE @idx as int, @randomPwd as nvarchar(64), @rnd as float")
                sb.AppendLine(vbTab & "SELECT @idx = 0, @randomPwd = N''")
                ' @rnd takes one byte of a new GUID for each character, reduced to the range
                ' 0 to 82.
                sb.AppendLine(vbTab & "SELECT @rnd = cast(cast(newid() as binary(1)) as int) % 83")
                ' Very non-ANSI, not fully random and boring, but works.
                sb.AppendLine(vbTab & "WHILE @idx < 64 SELECT @randomPwd = @randomPwd + char((cast(@rnd as int) + 43)), @idx = @idx + 1,@rnd = cast(cast(newid() as binary(1)) as int) % 83")
                ' The @randomPwd built above holds characters with codes 43 through 125 and is
                ' passed as @passwd. For example, a GUID byte of 200 gives 200 % 83 = 34 and
                ' char(34 + 43), which is "M".
                sb.AppendLine(vbTab & "EXEC master.dbo.sp_addlogin @loginame = N'" & SQLSafe & "', @passwd = @randomPwd, @defdb = N'" & LiteralText(login.default_database_name) & "', @deflanguage = N'" & LiteralText(login.default_language_name) & "'")
                sb.Append("END")
            End If
        End If
        lst.Add(sb.ToString)

        ' Disabling is only scripted for 2005 or later, so an older-version script creates the
        ' login enabled regardless of is_disabled.
        If login.is_disabled And version >= SQL2005_VN Then
            ' SQL 2005 or later.
            lst.Add("ALTER LOGIN " & QuotedIdentifier(login.name) & " DISABLE")
        End If

        ' Server role membership is skipped for SQL Azure. Each role name is escaped into its own
        ' EXEC entry.
        If ServerTargetEdition <> TSQL.ServerEdition.SQLAzure Then
            For Each rolename As String In login.role_membership
                lst.Add("EXEC master..sp_addsrvrolemember @loginame = N'" & SQLSafe & "', @rolename = N'" & LiteralText(rolename) & "'")
            Next
        End If
        Return lst
    End Function

#Region " Get the Login Definitions. "

    ''' <summary>
    ''' Login names are lowercased only for case-insensitive databases. Unlike catalog names, no
    ''' bracket stripping is applied before the lookup.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseLoginDefinitionExists(ByVal LoginName As String) As Boolean
        Get
            ' Make sure the cache is loaded.
            If Not mvarDBIsCaseSensitive Then
                LoginName = LoginName.ToLowerInvariant
            End If

            Return SourceDatabaseLoginDefinitions(New List(Of String)).ContainsKey(LoginName)
        End Get
    End Property


    ''' <summary>
    ''' As with the catalog lookup, a missing name throws KeyNotFoundException from the dictionary
    ''' indexer.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseLoginDefinition(ByVal LoginName As String) As CompAndSync.LoginProperties
        Get
            ' Make sure the cache is loaded.
            If Not mvarDBIsCaseSensitive Then
                LoginName = LoginName.ToLowerInvariant
            End If

            Return SourceDatabaseLoginDefinitions(New List(Of String))(LoginName)
        End Get
    End Property

    ''' <summary>
    ''' Follows the same lazy-load rule as the catalog cache: the filter counts only on the call
    ''' that fills the cache, and an empty result is reloaded on each access.
    ''' </summary>
    Friend ReadOnly Property SourceDatabaseLoginDefinitions(ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.LoginProperties)
        Get
            If g_dicLoginsSource.Count = 0 Then
                FillSourceLoginDefinitions(Filter)
            End If

            Return g_dicLoginsSource
        End Get
    End Property

    ''' <summary>
    ''' Delegates the query to GetLoginDefinitions for the source server and keeps the result only
    ''' while the cache is still empty.
    ''' </summary>
    Private Sub FillSourceLoginDefinitions(ByVal Filter As List(Of String))
        If g_dicLoginsSource.Count = 0 Then
            g_dicLoginsSource = GetLoginDefinitions(TSQL.Server.Source, Filter)
        End If
    End Sub

#End Region

End Class
