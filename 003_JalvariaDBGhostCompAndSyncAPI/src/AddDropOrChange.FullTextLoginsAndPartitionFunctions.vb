' Synchronises full-text indexes and catalogs, change tracking, column renames, logins and
' partition functions on the target database by running generated T-SQL through g_oTSQL and
' recording what ran with CaptureSQL, usually a heading line followed by the statements.
' Definitions come from the source database or from g_oCompareDBs, and target-side caches such as
' the full-text index dictionary and g_colPartitionFunctionsTarget are updated after successful
' changes. Every Friend function returns Boolean and reports failure through a ByRef error string,
' turning exceptions into False, while the private Subs let exceptions escape to their callers.
' Every Sub and Function calls ResetSetOptions in its Finally block. Full-text installation and
' enablement are queried once and cached in module fields, and FullTextEnable runs first whenever
' a catalog is created or altered.
Imports Jalvaria.DBGhost.Common
Partial Friend Class AddDropOrChange



#Region "Full Text Index"
    ''' <summary>
    ''' Disables and then drops the table's full-text index on the target when the given column is
    ''' used by it, then removes the index from the in-memory dictionary; nothing is done when the
    ''' column is not part of the index.
    ''' </summary>
    Private Sub DropRelatedFullTextIndex_ForColumn(ByVal Schema As String, ByVal TableName As String, ByVal ColumnName As String)

        ' The whole removal is skipped unless the user setting CheckSchemaForMissingObjects is on.
        If g_oUserSettings.CheckSchemaForMissingObjects = False Then
            Exit Sub
        End If

        Dim sSQL As String
        Dim DisabledSuccessfully As Boolean
        Dim SQLStatements As New List(Of String)

        Try

            Dim err As String = String.Empty

            ' Capture data so the Drop statement can be captured
            ' if it is needed.
            If ColumnUsedInFullTextIndex(Schema, TableName, ColumnName) = True Then

                'Disable the index first
                sSQL = g_oCompareDBs.GetFullTextIndexDisableStatement(Schema, TableName)
                ' A failed disable is not raised: the drop below still runs, and only the drop's
                ' failure throws, leaving err holding the drop's message.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, err) = True Then
                    'capture the statement
                    SQLStatements.Add(sSQL)
                    DisabledSuccessfully = True
                End If

                'Then Drop the full text index.
                sSQL = g_oCompareDBs.GetFullTextIndexDropStatement(Schema, TableName)
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, err) = True Then

                    'capture the statement
                    SQLStatements.Add(sSQL)
                Else
                    ' There is no Catch, so this exception leaves the method once the Finally
                    ' block has captured whatever already ran, such as a successful disable.
                    Throw New Exception(err)
                End If

                ' The dictionary entry is removed only after the drop succeeded, so the cache
                ' keeps the index whenever the target still has it.
                RemoveFullTextIndexFromDictionary(Schema, TableName)

            End If

        Finally

            'Capture SQL                
            If SQLStatements.Count <> 0 Then

                ' The heading reflects what actually ran: if only the disable succeeded and the
                ' drop threw, the count is 1 with DisabledSuccessfully True, giving "Disabling";
                ' if the disable failed but the drop succeeded, the count is also 1 but the flag
                ' is False, giving "Dropping".
                If SQLStatements.Count = 1 And DisabledSuccessfully = True Then
                    CaptureSQL("Disabling Full Text Index on Table [" & Schema & "].[" & TableName & "]")
                Else
                    CaptureSQL("Dropping Full Text Index on Table [" & Schema & "].[" & TableName & "]")
                End If

                For Each sSQL In SQLStatements
                    CaptureSQL(, sSQL, True)
                Next
            End If

            ResetSetOptions()
        End Try


    End Sub


    ''' <summary>
    ''' Same disable-then-drop sequence as the column variant, but triggered when the named index on
    ''' the table is the key index of its full-text index, found by querying INDEXPROPERTY on the
    ''' target first.
    ''' </summary>
    Private Sub DropRelatedFullTextIndex_WhenIsFulltextKey(ByVal Schema As String, ByVal TableName As String, ByVal IndexName As String)
        Dim sSQL As String
        Dim DisabledSuccessfully As Boolean
        Dim SQLStatements As New List(Of String)
        Dim rd As SqlClient.SqlDataReader = Nothing


        If g_oUserSettings.CheckSchemaForMissingObjects = False Then
            Exit Sub
        End If

        ' INDEXPROPERTY with 'IsFulltextKey' yields 1 for the full-text key index; isnull turns a
        ' NULL result, such as an unknown table or index, into 0. Single quotes are doubled
        ' because the names are placed inside N'...' literals.
        Dim FullTextSQL As String = _
                "select isnull(indexproperty(object_id(N'[" & _
                Schema.Replace("'", "''") & "].[" & _
                TableName.Replace("'", "''") & "]'),N'" & _
                IndexName.Replace("'", "''") & "','IsFulltextKey'),0)"


        Try
            Dim err As String = String.Empty

            sSQL = FullTextSQL
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, err, rd) = False Then
                Throw New Exception(err)
            End If

            ' The reader is closed before the disable and drop run; when the value is not 1 it
            ' stays open until the Finally block closes it.
            rd.Read()
            If rd(0) = 1 Then
                rd.Close()

                'Disable the index first
                sSQL = g_oCompareDBs.GetFullTextIndexDisableStatement(Schema, TableName)

                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, err) = True Then
                    'capture the statement
                    SQLStatements.Add(sSQL)
                    DisabledSuccessfully = True
                End If

                'Then Drop the full text index.
                sSQL = g_oCompareDBs.GetFullTextIndexDropStatement(Schema, TableName)
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, err) = True Then

                    'capture the statement
                    SQLStatements.Add(sSQL)
                Else
                    Throw New Exception(err)
                End If

                RemoveFullTextIndexFromDictionary(Schema, TableName)
            End If

        Finally

            'Capture SQL                
            If SQLStatements.Count <> 0 Then

                If SQLStatements.Count = 1 And DisabledSuccessfully = True Then
                    CaptureSQL("Disabling Full Text Index on Table [" & Schema & "].[" & TableName & "]")
                Else
                    CaptureSQL("Dropping Full Text Index on Table [" & Schema & "].[" & TableName & "]")
                End If


                For Each sSQL In SQLStatements
                    CaptureSQL(, sSQL, True)
                Next
            End If

            If (Not rd Is Nothing) Then
                If (rd.IsClosed = False) Then
                    rd.Close()
                End If
            End If

            ResetSetOptions()
        End Try

    End Sub

    ''' <summary>
    ''' Disables and drops the full-text index for a qualified table name on the target, removes it
    ''' from the dictionary and returns True, or returns False with err set; the drop statement is
    ''' captured only when SaveSQL is True.
    ''' </summary>
    Friend Function DropFullTextIndex(ByVal FullTextIndexName As String, ByRef err As String, Optional ByVal SaveSQL As Boolean = True) As Boolean

        Dim DisabledSuccessfully As Boolean
        Dim SQLStatements As New List(Of String)
        Dim Sql As String

        Try


            Dim Owner As String = String.Empty
            Dim Schema As String = String.Empty
            Dim Name As String = String.Empty
            ' The name is split in two steps with SeperateOwnerNameFromString, and the second
            ' split gives the schema and table name passed to the statement builders.
            SeperateOwnerNameFromString(FullTextIndexName, Owner, Schema)
            SeperateOwnerNameFromString(Schema, Schema, Name)

            'Disable the index first
            Sql = g_oCompareDBs.GetFullTextIndexDisableStatement(Schema, Name)

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, Sql, err) = True Then

                'capture the statement
                SQLStatements.Add(Sql)
                DisabledSuccessfully = True
            End If

            ' The drop runs even if the disable failed; only a failed drop makes the function
            ' return False.
            Sql = g_oCompareDBs.GetFullTextIndexDropStatement(Schema, Name)

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, Sql, err) = True Then

                'capture the statement
                SQLStatements.Add(Sql)

                RemoveFullTextIndexFromDictionary(Schema, Name)

            Else
                Throw New Exception(err)
            End If


            Return True
        Catch ex As Exception

            err = ex.Message
            Return False

        Finally

            'Capture SQL
            If SQLStatements.Count <> 0 And SaveSQL = True Then

                ' With SaveSQL False nothing is captured, even though the statements were still
                ' executed on the target.
                If SQLStatements.Count = 1 And DisabledSuccessfully = True Then
                    CaptureSQL("Disabling Full Text Index " & FullTextIndexName)
                Else
                    CaptureSQL("Dropping Full Text Index " & FullTextIndexName)
                End If

                For Each Sql In SQLStatements
                    CaptureSQL(, Sql, True)
                Next
            End If

            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Runs the catalog drop statement from g_oCompareDBs on the target and captures it only after
    ''' it succeeds, so a failed drop leaves no script entry and returns False with err set.
    ''' </summary>
    Friend Function DropFullTextCatalog(ByVal FullTextCatalogName As String, ByRef err As String) As Boolean

        Try
            Dim FullTextCatalogDropStatement As String
            FullTextCatalogDropStatement = g_oCompareDBs.GetFullTextCatalogDropStatement(FullTextCatalogName)

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, FullTextCatalogDropStatement, err) = True Then
                'pass
            Else
                Throw New Exception(err)
            End If

            CaptureSQL("Dropping Full Text Catalog " & _
                                      FullTextCatalogName, _
                                      FullTextCatalogDropStatement, _
                                      True)

            'pass
            Return True

        Catch ex As Exception
            err = ex.Message
            Return False

        Finally
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Asks the target server once whether full-text search is installed and caches the answer in
    ''' mvarFullTextIsInstalledOnTargetDbServer; mvarFullTextInstalledQueryRan stops the query from
    ''' running again.
    ''' </summary>
    Private ReadOnly Property FullTextIsInstalledOnTargetDbServer() As Boolean
        'Sql Server >= 2005 has option to install full text features.
        Get

            Dim rd As SqlClient.SqlDataReader = Nothing

            Try

                If mvarFullTextInstalledQueryRan = False Then
                    ' FULLTEXTSERVICEPROPERTY('IsFulltextInstalled') returns 1 or 0, and isnull
                    ' turns a NULL result into 0, so the cached value is False.
                    Dim sSQL As String = "select isnull(FULLTEXTSERVICEPROPERTY('IsFulltextInstalled'),0)"
                    Dim err As String = String.Empty
                    If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, err, rd) = False Then
                        Throw New Exception(err)
                    End If
                    rd.Read()
                    ' The single numeric column is converted to Boolean, so 1 becomes True and 0
                    ' becomes False.
                    mvarFullTextIsInstalledOnTargetDbServer = rd(0)
                    rd.Close()
                    mvarFullTextInstalledQueryRan = True
                End If


                Return mvarFullTextIsInstalledOnTargetDbServer

            Finally
                If (Not rd Is Nothing) Then
                    If (rd.IsClosed = False) Then
                        rd.Close()
                    End If
                End If

            End Try

        End Get
    End Property


    ''' <summary>
    ''' Caches whether the current database has full text enabled, separately for source and target,
    ''' each behind its own query-ran flag; any server value other than Source reads and fills the
    ''' target fields.
    ''' </summary>
    Private ReadOnly Property FullTextIsEnabled(ByVal server As TSQL.Server) As Boolean
        Get


            Dim sSQL As String = "select isnull(DATABASEPROPERTY(db_name(),'IsFulltextEnabled'),0)"
            Dim err As String = String.Empty
            Dim rd As SqlClient.SqlDataReader = Nothing

            Try
                If (server = TSQL.Server.Source And mvarFullTextIsEnabledOnSourceQueryRan = False) _
                Or (server = TSQL.Server.Target And mvarFullTextIsEnabledOnTargetQueryRan = False) Then

                    'Read whether the database has full text enabled
                    If g_oTSQL.ExecuteWithRs(server, sSQL, err, rd) = False Then
                        Throw New Exception(err)
                    End If
                    ' Only the first row is read; DATABASEPROPERTY returns a single value for
                    ' db_name() on that connection.
                    rd.Read()
                    If server = TSQL.Server.Source Then
                        mvarFullTextIsEnabledOnSource = rd(0)
                        mvarFullTextIsEnabledOnSourceQueryRan = True
                    Else
                        mvarFullTextIsEnabledOnTarget = rd(0)
                        mvarFullTextIsEnabledOnTargetQueryRan = True
                    End If
                    rd.Close()
                End If

                If server = TSQL.Server.Source Then
                    Return mvarFullTextIsEnabledOnSource
                Else
                    Return mvarFullTextIsEnabledOnTarget
                End If
            Finally
                If (Not rd Is Nothing) Then
                    If (rd.IsClosed = False) Then
                        rd.Close()
                    End If
                End If

            End Try


        End Get
    End Property
#End Region

#Region "Change Tracking"
    ''' <summary>
    ''' Turns on change tracking in the target database with the same retention and auto-cleanup
    ''' settings as the source, but only when the target does not already have it and the source
    ''' does.
    ''' </summary>
    Private Sub ChangeTrackingEnable()
        Dim rd As SqlClient.SqlDataReader = Nothing

        Try

            Dim err As String = String.Empty
            Dim sSQL As String = _
                "select db=DB_NAME(database_id),is_auto_cleanup_on,retention_period,retention_period_units_desc " & _
                "from sys.change_tracking_databases " & _
                "where database_id=DB_ID()" 'change tracking can only be enabled/disabled from the context of the affected database

            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, err, rd) = False Then
                Throw New Exception(err)
            End If

            ' A row for DB_ID() means change tracking is already on for the target; leaving here
            ' still runs the Finally block, which closes the reader.
            If rd.HasRows Then
                Exit Sub

            Else
                rd.Close()

                If g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, err, rd) = False Then
                    Throw New Exception(err)
                End If

                ' No row on the source means change tracking is off there, so nothing is done and
                ' nothing is captured.
                If rd.HasRows Then
                    Dim autocleanup As Boolean
                    rd.Read()
                    autocleanup = rd("is_auto_cleanup_on")
                    ' The settings are copied from the source row before the reader closes: for
                    ' example retention_period 2, units DAYS and auto cleanup on give
                    ' "CHANGE_RETENTION = 2 DAYS, AUTO_CLEANUP = ON".
                    sSQL = SQLFunctions.DBNameAbstraction( _
                        "ALTER DATABASE [db_name()] " & _
                        "SET CHANGE_TRACKING = ON " & _
                        "(" & _
                            "CHANGE_RETENTION = " & rd("retention_period") & _
                            " " & rd("retention_period_units_desc") & _
                            ", " & _
                            "AUTO_CLEANUP = " & IIf(autocleanup, "ON", "OFF") & _
                        ")" _
                    )

                    rd.Close()

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, err) = False Then
                        Throw New Exception(err)
                    End If

                    CaptureSQL("Enabling Change Tracking on the database", sSQL, True)
                End If


            End If

        Finally
            If (Not rd Is Nothing) Then
                If (rd.IsClosed = False) Then
                    rd.Close()
                End If
            End If
            ResetSetOptions()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Enables full text on the target database when the target server has it installed, the source
    ''' database has it enabled and the target database does not; there is no Catch, so a failure
    ''' reaches the caller, whose Catch returns False.
    ''' </summary>
    Private Sub FullTextEnable()

        ' AndAlso evaluates the checks in order and stops at the first False, so the source and
        ' target enablement queries run only when they are needed.
        Try

            'Only Enable full text if it is Installed, source has it enabled and target has it disabled.
            If FullTextIsInstalledOnTargetDbServer AndAlso FullTextIsEnabled(TSQL.Server.Source) AndAlso FullTextIsEnabled(TSQL.Server.Target) = False Then

                Dim err As String = String.Empty

                ' sp_fulltext_database 'enable' acts on the database of the target connection.
                Dim sSQL As String = "EXEC sp_fulltext_database 'enable'"
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, err) = False Then
                    Throw New Exception(err)
                End If

                CaptureSQL("Enabling Full Text on the database", sSQL, True)

                ' If we get here then we know full text is enabled.
                mvarFullTextIsEnabledOnTarget = True

            End If

        Finally
            ResetSetOptions()
        End Try
    End Sub

    ''' <summary>
    ''' Reconciles three properties of an existing full-text catalog on the target with the source:
    ''' accent sensitivity, default catalog and owner. Each differing property is changed with its
    ''' own statement, and every statement that ran is captured, even when a later one fails.
    ''' </summary>
    Friend Function AlterFullTextCatalog(ByVal FullTextCatalogName As String, ByRef err As String) As Boolean

        Dim SQL As String
        Dim SQLs As New List(Of String)

        Try

            FullTextEnable()

            ' Strips one pair of enclosing brackets, so "[Docs]" becomes "Docs", before looking up
            ' definitions; the statements below add the brackets back.
            If FullTextCatalogName.StartsWith("[") And FullTextCatalogName.EndsWith("]") Then
                FullTextCatalogName = _
                    FullTextCatalogName.Substring(1, (FullTextCatalogName.Length - 2))
            End If


            Dim SourceProperties As CompAndSync.FullTextCatalogProperties = _
                g_oCompareDBs.SourceDatabaseFullTextCatalogDefinition(FullTextCatalogName)

            Dim DestinationProperties As CompAndSync.FullTextCatalogProperties = _
                g_oCompareDBs.TargetDatabaseFullTextCatalogDefinition(FullTextCatalogName)


            'Unfortunately Fulltext Catalogs are so specific there isn't a alter statement that will correct each property individually
            ' as many of the properties are disallowed once a fulltext catalog has been populated (see fulltext catalog alter syntax).

            If SourceProperties.is_accent_sensitivity_on <> DestinationProperties.is_accent_sensitivity_on Then
                ' Accent sensitivity is changed through REBUILD, e.g. a source value of True
                ' produces "ALTER FULLTEXT CATALOG [Docs] REBUILD WITH ACCENT_SENSITIVITY = ON".
                SQL = "ALTER FULLTEXT CATALOG [" & FullTextCatalogName & "] REBUILD WITH ACCENT_SENSITIVITY = " & IIf(SourceProperties.is_accent_sensitivity_on, "ON", "OFF")
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, err) Then
                    SQLs.Add(SQL)
                Else
                    Throw New Exception(err)
                End If
            End If

            ' The default flag is only ever set: a target catalog that is default while the source
            ' catalog is not is left unchanged.
            If SourceProperties.is_default And Not DestinationProperties.is_default Then
                SQL = "ALTER FULLTEXT CATALOG [" & FullTextCatalogName & "] AS DEFAULT"
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, err) Then
                    SQLs.Add(SQL)
                Else
                    Throw New Exception(err)
                End If
            End If

            ' The owner is moved to the source's authorization whenever the two names differ in
            ' any way.
            If SourceProperties.authorization <> DestinationProperties.authorization Then
                SQL = "ALTER AUTHORIZATION ON FULLTEXT CATALOG::[" & FullTextCatalogName & "] TO [" & SourceProperties.authorization & "]"
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, err) Then
                    'pass
                    SQLs.Add(SQL)
                Else
                    Throw New Exception(err)
                End If
            End If

            Return True

        Catch ex As Exception

            err = ex.Message
            Return False


        Finally

            ' Captured statements keep execution order under a single heading, including those
            ' that ran before an exception.
            If SQLs.Count <> 0 Then
                CaptureSQL("Altering Full Text Catalog " & FullTextCatalogName)
                For Each SQL In SQLs
                    CaptureSQL(, SQL, True)
                Next
            End If

            ResetSetOptions()
        End Try


    End Function

    ''' <summary>
    ''' Recreates a full-text catalog on the target from the source definition: it enables full
    ''' text, drops the catalog, then runs the create statement. The drop and the create are
    ''' captured as separate entries.
    ''' </summary>
    Friend Function AddFullTextCatalog(ByVal FullTextCatalogName As String, ByRef err As String) As Boolean
        Try

            FullTextEnable()

            ' When the drop fails, the function returns False with err already set by
            ' DropFullTextCatalog, and the create is not attempted.
            If DropFullTextCatalog(FullTextCatalogName, err) = False Then
                Return False
            End If

            Dim FullTextCatalogCreateStatement As String = _
                g_oCompareDBs.GetFullTextCatalogCreateStatement( _
                    g_oCompareDBs.SourceDatabaseFullTextCatalogDefinition(FullTextCatalogName))

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, FullTextCatalogCreateStatement, err) = True Then
                'pass
            Else
                Throw New Exception(err)
            End If

            CaptureSQL("Creating Full Text Catalog " & FullTextCatalogName, FullTextCatalogCreateStatement, True)

            'pass
            Return True

        Catch ex As Exception

            err = ex.Message
            Return False


        Finally

            ResetSetOptions()
        End Try
    End Function

#Region "Maintenance"
    ''' <summary>
    ''' Renames a column on the target from a single packed argument holding schema, table, old
    ''' column name and new column name, and wraps sp_rename in a guard so the rename only happens
    ''' when the old column exists and the new name is free.
    ''' </summary>
    Friend Function RenameColumn(ByVal SchemaTableNameOldColumnNameNewColumnName As String, ByRef err As String) As Boolean


        Dim sSchema As String
        Dim sTable As String
        Dim sColumnName As String
        Dim sNewColumnName As String
        Dim sSQL As String


        Try

            sSchema = String.Empty
            sTable = String.Empty
            sColumnName = String.Empty
            sNewColumnName = String.Empty


            ' Three successive splits peel off schema, table, old column and new column in turn;
            ' each call splits the remainder left by the previous one.
            SeperateOwnerNameFromString(SchemaTableNameOldColumnNameNewColumnName, sSchema, sTable)
            SeperateOwnerNameFromString(sTable, sTable, sColumnName)
            SeperateOwnerNameFromString(sColumnName, sColumnName, sNewColumnName)


            sSQL = "-- old column must exist and the new column cannot exist" & Environment.NewLine

            ' For target versions 8 and below the guard uses INFORMATION_SCHEMA.COLUMNS filtered
            ' by table and column name only; later versions resolve the table through OBJECT_ID
            ' with its schema and test COLUMNPROPERTY 'ColumnId'.
            If g_oTSQL.TargetServerVersion <= 8 Then
                sSQL &= "IF EXISTS( SELECT * FROM INFORMATION_SCHEMA.COLUMNS " & _
                "WHERE TABLE_NAME = '" & sTable.Replace("'", "''") & "' AND  COLUMN_NAME = '" & sColumnName.Replace("'", "''") & "') AND NOT EXISTS( " & _
                    "SELECT * FROM INFORMATION_SCHEMA.COLUMNS " & _
                    "WHERE TABLE_NAME = '" & sTable.Replace("'", "''") & "' AND  COLUMN_NAME = '" & sNewColumnName.Replace("'", "''") & "')" & Environment.NewLine
            Else
                sSQL &= "DECLARE @ID INT SET @ID = OBJECT_ID('[" & sSchema.Replace("'", "''") & "].[" & sTable.Replace("'", "''") & "]')" & Environment.NewLine & _
                        "IF COLUMNPROPERTY(@ID,'" & sColumnName.Replace("'", "''") & "','ColumnId')IS NOT NULL AND COLUMNPROPERTY(@ID,'" & sNewColumnName.Replace("'", "''") & "','ColumnId')IS NULL" & Environment.NewLine
            End If

            ' The object name is passed as double-quoted parts inside a quoted literal; with
            ' schema dbo, table Orders, old column Qty and new name Quantity this yields EXEC
            ' sp_rename '"dbo"."Orders"."Qty"', 'Quantity', 'COLUMN'.
            sSQL &= vbTab & "EXEC sp_rename '""" & sSchema.Replace("'", "''") & """.""" & sTable.Replace("'", "''") & """.""" & sColumnName.Replace("'", "''") & """', '" & sNewColumnName.Replace("'", "''") & "', 'COLUMN'"

            ' If the guard is false the batch runs without renaming and still counts as success,
            ' so the rename is captured and True is returned.
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, err) = True Then

            Else
                Throw New Exception(err)
            End If

            CaptureSQL("Renaming Column from [" & sSchema & "].[" & sTable & "].[" & sColumnName & "] to [" & sNewColumnName & "]", sSQL, True)

            Return True

        Catch ex As Exception

            err = ex.Message
            Return False

        Finally

            ResetSetOptions()
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Creates a login on the target from the source login definition, using the create statements
    ''' that g_oCompareDBs generates for the target server version. On SQL Azure the connection is
    ''' switched to master for the create and restored to the target database afterwards.
    ''' </summary>
    Friend Function AddLogin(ByVal LoginName As String, ByRef err As String) As Boolean

        Dim Sql As String
        Dim Sqls As List(Of String)

        Dim ConnectionSwitched As Boolean

        Try

            ' Strips one pair of enclosing brackets from the name before the source lookup.
            If LoginName.StartsWith("[") And LoginName.EndsWith("]") Then
                LoginName = LoginName.Substring(1, (LoginName.Length - 2))
            End If

            Dim SourceProperties As CompAndSync.LoginProperties = _
                g_oCompareDBs.SourceDatabaseLoginDefinition(LoginName)

            ' Windows logins are refused on SQL Azure before any statement is generated or run.
            If SourceProperties.is_windows = True AndAlso g_oTSQL.TargetServerEdition = TSQL.ServerEdition.SQLAzure Then
                err = "Window logins are not supported in this version of SQL Server."
                Throw New Exception(err)
            End If

            Sqls = g_oCompareDBs.GetLoginCreateStatements(SourceProperties, g_oTSQL.TargetServerVersion)

            If g_oTSQL.TargetServerEdition = TSQL.ServerEdition.SQLAzure Then
                ' The warning block goes into the captured script before the login statements,
                ' telling anyone who runs the script that these statements need a separate
                ' connection to master.
                Sql = "/********************************************************************************************************************************************" & Environment.NewLine & Environment.NewLine & "   Warning!" & Environment.NewLine & "   To create logins in SQL Azure, a connection must be made to the master database." & Environment.NewLine & "   You must run the create login statements on a seperate connection." & Environment.NewLine & Environment.NewLine & "********************************************************************************************************************************************/" & Environment.NewLine
                CaptureSQL(, Sql, True)

                ' DatabaseCanChange is set before the switch and cleared again in Finally;
                ' ConnectionSwitched records that the switch happened so Finally restores it.
                g_oTSQL.DatabaseCanChange = True
                g_oTSQL.ChangeDatabaseConnection(TSQL.Server.Target, "master")
                ConnectionSwitched = True

            End If
            ' Every statement runs before any is captured, so if one fails none of the login
            ' statements reach the script, though the Azure warning already has.
            For Each Sql In Sqls
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, Sql, err) = True Then
                    'pass
                Else
                    Throw New Exception(err)
                End If
            Next

            CaptureSQL("Creating Login " & LoginName)
            For Each Sql In Sqls
                CaptureSQL(, Sql, True)
            Next
            Return True

        Catch ex As Exception

            err = ex.Message
            Return False


        Finally

            ' The connection goes back to the configured target database on every exit path,
            ' including failures, so later steps do not run against master.
            If ConnectionSwitched Then
                g_oTSQL.ChangeDatabaseConnection(TSQL.Server.Target, g_oUserSettings.dbTarget)
                g_oTSQL.DatabaseCanChange = False
            End If
            ResetSetOptions()
        End Try

    End Function

#Region "Partition Functions"
    ''' <summary>
    ''' Runs the source partition function's create statement on the target and captures it,
    ''' returning False with sErr set if the statement fails.
    ''' </summary>
    Friend Function AddPartitionFunction(ByVal PartitionFunctionName As String, ByRef sErr As String) As Boolean

        Try

            Dim PartitionFunctionDefinition As CompAndSync.PartitionFunctionProperties = _
                g_oCompareDBs.GetPartitionFunctionDefinition(TSQL.Server.Source, PartitionFunctionName)


            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, PartitionFunctionDefinition.CreateStatement, sErr) = True Then
                'pass
            Else
                Throw New Exception(sErr)
            End If

            CaptureSQL("Creating Partition Function " & PartitionFunctionName, PartitionFunctionDefinition.CreateStatement, True)

            Return True

        Catch ex As Exception
            sErr = ex.Message
            Return False

        Finally
            ResetSetOptions()
        End Try
    End Function


    ''' <summary>
    ''' Brings a target partition function in line with the source. If the boundary side differs,
    ''' the function is dropped and recreated; otherwise target boundary values missing from the
    ''' source are merged away and source values missing from the target are split in.
    ''' </summary>
    Friend Function UpdatePartitionFunction(ByVal PartitionFunctionName As String, ByRef sErr As String) As Boolean

        Try

            ' Maps each source range value to True, meaning still to be added; values also found
            ' on the target are flipped to False. A repeated source value makes Dictionary.Add
            ' throw, which the Catch turns into False.
            Dim srcDictionary As New Generic.Dictionary(Of String, Boolean)

            Dim SourcePartitionFunctionDefinition As CompAndSync.PartitionFunctionProperties = _
                g_oCompareDBs.GetPartitionFunctionDefinition(TSQL.Server.Source, PartitionFunctionName)

            Dim DestinationPartitionFunctionDefinition As CompAndSync.PartitionFunctionProperties = _
                g_oCompareDBs.GetPartitionFunctionDefinition(TSQL.Server.Target, PartitionFunctionName)

            If SourcePartitionFunctionDefinition.BoundaryValueOnRight <> DestinationPartitionFunctionDefinition.BoundaryValueOnRight Then
                If DropPartitionFunction(PartitionFunctionName, sErr) = True Then
                    ' The result of the recreate is returned directly, so the range-value
                    ' reconciliation below does not run in this case.
                    Return AddPartitionFunction(PartitionFunctionName, sErr)
                Else
                    Return False
                End If
            Else

                'Get Findings in the Source PF into a dictionary with a definition
                Dim val As String
                For Each val In SourcePartitionFunctionDefinition.RangeValues
                    srcDictionary.Add(val, True)
                Next val

                'loop through the destination and delete each range value which is not mentioned in the source
                Dim i, n As Integer
                Dim sSQL As String

                ' The loop reads RangeValues from Count down to 1, treating it as 1-based, and
                ' walks backwards so that Remove(i) never shifts an index still to be visited.
                n = DestinationPartitionFunctionDefinition.RangeValues.Count

                For i = n To 1 Step -1

                    val = DestinationPartitionFunctionDefinition.RangeValues.Item(i)
                    If srcDictionary.ContainsKey(val) = True Then
                        'it is inside of our definition
                        srcDictionary(val) = False
                    Else
                        'we don't want it so merge it into the outer most until it is gone
                        sSQL = "ALTER PARTITION FUNCTION [" & _
                            DestinationPartitionFunctionDefinition.PartitionFunctionName & _
                            "]() MERGE RANGE (" & val & ");"

                        If g_oTSQL.ExecuteNoRs( _
                            TSQL.Server.Target, _
                            sSQL, _
                            sErr) = True Then
                            CaptureSQL("Altering Partition Function " & PartitionFunctionName, sSQL, True)
                            DestinationPartitionFunctionDefinition.RangeValues.Remove(i)
                            ' The cached target definition is replaced after each merge, keeping
                            ' g_colPartitionFunctionsTarget in step with the boundary values on
                            ' the server.
                            g_colPartitionFunctionsTarget.Remove(DestinationPartitionFunctionDefinition.PartitionFunctionName)
                            g_colPartitionFunctionsTarget.Add(DestinationPartitionFunctionDefinition, _
                                                                          DestinationPartitionFunctionDefinition.PartitionFunctionName)
                        Else
                            Throw New Exception(sErr)
                        End If
                    End If
                Next i

                'next with what remains of the srcDictionary add only those elements
                'that are marked as the "add" list item
                If srcDictionary.Count Then
                    Dim l As System.Collections.Generic.KeyValuePair(Of String, Boolean)
                    ' The target cache entry is removed before any split and is not re-added in
                    ' this method.
                    g_colPartitionFunctionsTarget.Remove(DestinationPartitionFunctionDefinition.PartitionFunctionName)

                    ' i counts every dictionary entry, including values skipped as already
                    ' present, so the first argument depends on the entry's position: if
                    ' enumeration gives 10, 20, 30 with 10 already on the target, 20 gets 3 and 30
                    ' gets 4.
                    i = 0

                    For Each l In srcDictionary
                        If l.Value Then
                            'add a file group for each range value which will automatically create the definition in the in memory store.
                            If AddPartioningSchemeFilegroup(i + 2, DestinationPartitionFunctionDefinition.PartitionFunctionName) = False Then
                                Return False
                            End If
                            ' SPLIT RANGE adds the value as a new boundary; as with MERGE, the
                            ' value is inserted as-is.
                            sSQL = "ALTER PARTITION FUNCTION [" & _
                                DestinationPartitionFunctionDefinition.PartitionFunctionName & _
                                "]() SPLIT RANGE (" & l.Key & ");"

                            If g_oTSQL.ExecuteNoRs( _
                                TSQL.Server.Target, _
                                sSQL, _
                                sErr) = True Then
                                CaptureSQL("Altering Partition Function " & PartitionFunctionName, sSQL, True)
                            Else
                                Throw New Exception(sErr)
                            End If
                        End If

                        i += 1
                    Next
                End If

            End If
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function
#End Region


End Class
