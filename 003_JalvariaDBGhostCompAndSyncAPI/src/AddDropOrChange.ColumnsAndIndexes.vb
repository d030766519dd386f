Imports System.Text
Imports Jalvaria.DBGhost.Common

Partial Friend Class AddDropOrChange
    Private mvarStaticState As Integer

    Public Function DropColumn(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
        Dim sDbName As String = String.Empty
        Dim sObjectName As String = String.Empty
        Dim sColumnName As String = String.Empty
        Dim sSQL As String
        Dim sqlColName As String = String.Empty
        Dim sqlObjectName As String = String.Empty
        Dim sqlDbName As String = String.Empty
        Dim oSB As New StringBuilder
        Dim ListOfExecutedScripts As New Generic.List(Of String)
        Dim td As CompAndSync.ColumnProperties

        Try
            SeperateOwnerNameFromString(sOwnerName, sDbName, sObjectName)
            SeperateOwnerNameFromString(sObjectName, sObjectName, sColumnName)

            ' Names are quote-doubled because they sit inside T-SQL string literals:
            ' OBJECT_ID('...'), [name]='...' and the EXEC text. The DROP COLUMN lines use the raw
            ' names because there they sit only inside brackets.
            sqlDbName = sDbName.Replace("'", "''")
            sqlObjectName = sObjectName.Replace("'", "''")
            sqlColName = sColumnName.Replace("'", "''")

            If g_oTSQL.TargetServerVersion < 9 Then
                sSQL = "BEGIN TRANSACTION"
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                End If

                oSB.Length = 0
                oSB.AppendLine("-- Before the column can be dropped, the column cannot have a DRI default on it")
                ' A column with a default constraint cannot be dropped. The constraint's name is
                ' found at run time and dropped through EXEC, since DROP CONSTRAINT does not take
                ' a variable.
                oSB.AppendLine("DECLARE @id int SET @id=OBJECT_ID('[" & sqlDbName & "].[" & sqlObjectName & "]')")
                oSB.AppendLine("IF EXISTS(SELECT * FROM syscolumns WHERE id=@id AND [name]='" & sqlColName & "' AND OBJECTPROPERTY(cdefault,'IsDefaultCnst')=1)")
                oSB.AppendLine("BEGIN")
                oSB.AppendLine(vbTab & "DECLARE @DRI_name sysname")
                oSB.AppendLine(vbTab & "SET @DRI_name = (SELECT OBJECT_NAME(cdefault) FROM syscolumns WHERE id=@id AND [name]='" & sqlColName & "')")
                oSB.AppendLine(vbTab & "EXEC('ALTER TABLE [" & sqlDbName & "].[" & sqlObjectName & "] DROP CONSTRAINT [' + @DRI_name + ']')")
                oSB.Append("END")
                sSQL = oSB.ToString
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                Else
                    'Add to list of SQL used for Auto Update
                    ListOfExecutedScripts.Add(sSQL)
                End If

                'Check that a default has not been bound to the column
                oSB.Length = 0
                oSB.AppendLine("-- Before the column can be dropped, the column cannot have a default object bound to it")
                oSB.AppendLine("IF EXISTS(SELECT * FROM syscolumns WHERE id=OBJECT_ID('[" & sqlDbName & "].[" & sqlObjectName & "]') AND [name]='" & sqlColName & "' AND OBJECTPROPERTY(cdefault,'IsDefault')=1)")
                oSB.Append("EXEC sp_unbindefault '[" & sqlDbName & "].[" & sqlObjectName & "].[" & sqlColName & "]'")
                sSQL = oSB.ToString
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                Else
                    'Add to list of SQL used for Auto Update
                    ListOfExecutedScripts.Add(sSQL)
                End If

                'Check that a rule has not been bound to the column
                oSB.Length = 0
                oSB.AppendLine("-- Before the column can be dropped, the column cannot have a rule object bound to it")
                oSB.AppendLine("IF EXISTS(SELECT * FROM syscolumns WHERE id=OBJECT_ID('[" & sqlDbName & "].[" & sqlObjectName & "]') AND [name]='" & sqlColName & "' AND OBJECTPROPERTY(domain,'IsRule')=1)")
                oSB.Append("EXEC sp_unbindrule '[" & sqlDbName & "].[" & sqlObjectName & "].[" & sqlColName & "]'")
                sSQL = oSB.ToString
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                Else
                    'Add to list of SQL used for Auto Update
                    ListOfExecutedScripts.Add(sSQL)
                End If

                oSB.Length = 0
                oSB.AppendLine("-- Now the column can be dropped")
                oSB.AppendLine("IF EXISTS(SELECT * FROM syscolumns WHERE id=OBJECT_ID('[" & sqlDbName & "].[" & sqlObjectName & "]') AND [name]='" & sqlColName & "')")
                oSB.Append("ALTER TABLE [" & sDbName & "].[" & sObjectName & "] DROP COLUMN [" & sColumnName & "]")
                sSQL = oSB.ToString
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                Else
                    'Add to list of SQL used for Auto Update
                    ListOfExecutedScripts.Add(sSQL)
                End If
            Else
                ' The sparse check applies only when both user settings are on, the version is 10
                ' or later, and the table has exactly one sparse column. If that column is this
                ' one, the rebuild's result is returned and none of the steps below run.
                If (g_oUserSettings.UpdateDBAutomatically And g_oUserSettings.CheckSchemaForMissingObjects) AndAlso g_oTSQL.TargetServerVersion >= 10 AndAlso Me.GetTableSparseColumnCount(sDbName, sObjectName) = 1 Then
                    'This Column is perhaps the only sparse column at present in the table
                    'Find out if this column is sparse
                    td = g_oCompareDBs.GetTargetTableColumnAsStructure(sDbName, sObjectName, sColumnName)
                    If td.is_sparse Then
                        Return Me.ReCreateTableWithColumnChange(sDbName, sObjectName, "A table rebuild is required to drop the column as the column is the only sparse column in the table.", sColumnName)
                    End If
                End If

                td = g_oCompareDBs.GetTargetTableColumnAsStructure(sDbName, sObjectName, sColumnName)
                ' GENERATED ALWAYS columns are also dropped through a rebuild. Both rebuild
                ' returns happen before BEGIN TRANSACTION, so those paths open no transaction
                ' here. Finally still calls ResetSetOptions.
                If td.generated_always_type <> CompAndSync.GeneratedAlwaysType.NOT_APPLICABLE Then
                    'the column can only be dropped in SQL 2016 and onwards and after changing 
                    'using ALTER TABLE xxx ADD PERIOD FOR SYSTEM_TIME COLUMNS on the table ...
                    'So do a table rebuild
                    sSQL = "Dropping the GENERATED ALWAYS column [" & sColumnName & "] requires a table rebuild."
                    Return ReCreateTableWithColumnChange(sDbName, sObjectName, sSQL, sColumnName)
                End If
                'SQL 2005 or better
                sSQL = "BEGIN TRANSACTION"
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                End If

                'Check that default has not been added which references this column
                oSB.Length = 0
                oSB.AppendLine("-- Before the column can be dropped, the column cannot have a DRI default on it")
                oSB.AppendLine("DECLARE @id int SET @id=OBJECT_ID('[" & sqlDbName & "].[" & sqlObjectName & "]')")
                oSB.AppendLine("IF EXISTS(SELECT * FROM sys.columns WHERE [object_id]=@id AND [name]='" & sqlColName & "')")
                oSB.AppendLine("BEGIN")
                oSB.AppendLine(vbTab & "DECLARE @DefaultCnst sysname")
                ' SELECT leaves @DefaultCnst NULL when no constraint matches, hence the IS NOT
                ' NULL test before the EXEC.
                oSB.AppendLine(vbTab & "SELECT @DefaultCnst=OBJECT_NAME(default_object_id) FROM sys.columns WHERE [object_id]=@id AND [name]='" & sqlColName & "' AND OBJECTPROPERTY(default_object_id,'IsDefaultCnst')=1")
                oSB.AppendLine(vbTab & "IF @DefaultCnst IS NOT NULL EXEC('ALTER TABLE [" & sqlDbName & "].[" & sqlObjectName & "] DROP CONSTRAINT [' + @DefaultCnst + ']')")
                oSB.Append("END")
                sSQL = oSB.ToString
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                Else
                    'Add to list of SQL used for Auto Update
                    ListOfExecutedScripts.Add(sSQL)
                End If


                'Check that a default has not been bound to the column
                oSB.Length = 0
                oSB.AppendLine("-- Before the column can be dropped, the column cannot have a default object bound to it")
                oSB.AppendLine("IF EXISTS(SELECT * FROM sys.columns WHERE [object_id]=OBJECT_ID('[" & sqlDbName & "].[" & sqlObjectName & "]') AND [name]='" & sqlColName & "' AND OBJECTPROPERTY(default_object_id,'IsDefault')=1)")
                oSB.Append("EXEC sp_unbindefault '[" & sqlDbName & "].[" & sqlObjectName & "].[" & sqlColName & "]'")
                sSQL = oSB.ToString
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                Else
                    'Add to list of SQL used for Auto Update
                    ListOfExecutedScripts.Add(sSQL)
                End If

                'Check that a rule has not been bound to the column
                oSB.Length = 0
                oSB.AppendLine("-- Before the column can be dropped, the column cannot have a rule object bound to it")
                ' In sys.columns a rule_object_id of 0 means no rule is bound.
                oSB.AppendLine("IF EXISTS(SELECT * FROM sys.columns WHERE [object_id]=OBJECT_ID('[" & sqlDbName & "].[" & sqlObjectName & "]') AND [name]='" & sqlColName & "' AND rule_object_id!=0)")
                oSB.Append("EXEC sp_unbindrule '[" & sqlDbName & "].[" & sqlObjectName & "].[" & sqlColName & "]'")
                sSQL = oSB.ToString
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                Else
                    'Add to list of SQL used for Auto Update
                    ListOfExecutedScripts.Add(sSQL)
                End If

                oSB.Length = 0
                oSB.AppendLine("-- Now the column can be dropped")
                oSB.AppendLine("IF EXISTS(SELECT * FROM sys.columns WHERE [object_id]=OBJECT_ID('[" & sqlDbName & "].[" & sqlObjectName & "]') AND [name]='" & sqlColName & "')")
                oSB.Append("ALTER TABLE [" & sDbName & "].[" & sObjectName & "] DROP COLUMN [" & sColumnName & "]")
                sSQL = oSB.ToString
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    Throw New Exception(sErr)
                Else
                    'Add to list of SQL used for Auto Update
                    ListOfExecutedScripts.Add(sSQL)
                End If
            End If

            ' Both branches open a transaction, so this single COMMIT closes either one.
            sSQL = "COMMIT TRANSACTION"
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                Throw New Exception(sErr)
            End If

            'Add to list of SQL used for Auto Update
            CaptureSQL("Dropping Column " & sOwnerName, String.Empty, False)
            For Each sSQL In ListOfExecutedScripts
                CaptureSQL(String.Empty, sSQL, True)
            Next

            DropColumn = True
            Exit Function
        Catch ex As Exception
            ' Errors reach the caller through sErr and a False result, never as an exception.
            sErr = ex.Message
            DropColumn = False
            Exit Function
        Finally
            ' Runs on every exit, including the early rebuild returns and the error path.
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Returns False both when no row comes back and when the value is NULL. Errors are not caught
    ''' here; they reach the caller as exceptions after the reader is closed.
    ''' </summary>
    Public Function ObjectIsView(ByVal sObjectName As String, ByVal sObjectOwner As String, ByVal RunOnServer As TSQL.Server, ByRef sErr As String) As Boolean
        Dim oSqlFunctions As New SQL_Functions
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
        Dim sSQL As String
        Try
            sSQL = oSqlFunctions.IsView(sObjectOwner, sObjectName)
            If g_oTSQL.ExecuteWithRs(RunOnServer, sSQL, sErr, dr) = False Then
                Throw New Exception(sErr)
            End If

            If dr.HasRows Then
                dr.Read()
                If IsDBNull(dr(0)) Then
                    ObjectIsView = False
                Else
                    ObjectIsView = (dr(0) = 1)
                End If
            Else
                ObjectIsView = False
            End If
            dr.Close()
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' INDEXPROPERTY returns NULL for IndexID when the table or index is not found, so a non-NULL
    ''' value means it exists. Statistics also count, which DropIndex relies on.
    ''' </summary>
    Private Function IndexExists(ByVal Schema As String, ByVal sTable As String, ByVal sIndex As String) As Boolean
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
        Dim sErr As String = String.Empty
        Dim sSQL As String
        Dim bExists As Boolean
        Try
            sSQL = "select indexproperty(object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(sTable, "'", "''") & "]'),'" & Replace(sIndex, "'", "''") & "','IndexID')"
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, dr) = False Then
                Throw New Exception(sErr)
            End If

            If dr.HasRows Then
                dr.Read()
                bExists = Not (dr.IsDBNull(0))
            End If
            dr.Close()
            IndexExists = bExists
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
    End Function

    Public Function DropIndex(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
        Dim sObjectName As String = String.Empty
        Dim sIndexName As String = String.Empty
        Dim sSchema As String = String.Empty
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
        Dim oSB As New StringBuilder

        Try
            SeperateOwnerNameFromString(sOwnerName, sSchema, sObjectName)
            SeperateOwnerNameFromString(sObjectName, sObjectName, sIndexName)
            ' Foreign keys are dropped only for tables; for a view that step is skipped. A
            ' full-text index keyed on this index is removed in either case.
            If IndexExists(sSchema, sObjectName, sIndexName) Then
                'Is this object a view?
                If ObjectIsView(sObjectName, sSchema, TSQL.Server.Target, sErr) = False Then
                    If DropRelatedFKs(sSchema, sObjectName, sIndexName, sErr) = False Then
                        DropIndex = False
                        Exit Function
                    End If
                End If


                'If we are droping a Unique Fulltext Key Index, we have to remove the related full text index
                DropRelatedFullTextIndex_WhenIsFulltextKey(sSchema, sObjectName, sIndexName)
            End If

            oSB.Length = 0
            ' The script repeats the existence test, so it runs without error when the index is
            ' already gone. It switches to DROP STATISTICS when the name is a statistic.
            oSB.AppendLine("IF INDEXPROPERTY(OBJECT_ID('[" & Replace(sSchema, "'", "''") & "].[" & Replace(sObjectName, "'", "''") & "]'),'" & Replace(sIndexName, "'", "''") & "','IndexID') IS NOT NULL BEGIN")
            oSB.Append(vbTab)
            oSB.AppendLine("IF INDEXPROPERTY(OBJECT_ID('[" & Replace(sSchema, "'", "''") & "].[" & Replace(sObjectName, "'", "''") & "]'),'" & Replace(sIndexName, "'", "''") & "','IsStatistics')=0")
            oSB.Append(vbTab, 2)
            ' Version 9 and later take DROP INDEX ... ON; earlier versions need the three-part
            ' table.index name. DROP STATISTICS uses the three-part form on all versions.
            If g_oTSQL.TargetServerVersion >= 9 Then
                oSB.AppendLine("DROP INDEX [" & sIndexName & "] ON [" & sSchema & "].[" & sObjectName & "]")
            Else
                oSB.AppendLine("DROP INDEX [" & sSchema & "].[" & sObjectName & "].[" & sIndexName & "]")
            End If
            oSB.Append(vbTab)
            oSB.AppendLine("ELSE")
            oSB.Append(vbTab, 2)
            oSB.AppendLine("DROP STATISTICS [" & sSchema & "].[" & sObjectName & "].[" & sIndexName & "]")
            oSB.Append("END")
            ' A failed drop returns False with sErr from the execute call and records nothing.
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, oSB.ToString, sErr) = False Then
                DropIndex = False
            Else
                'Add to list of SQL used for Auto Update
                CaptureSQL("Dropping Index " & sOwnerName, oSB.ToString, True)

                DropIndex = True
            End If
            Exit Function
        Catch ex As Exception
            sErr = ex.Message
            DropIndex = False
            Exit Function
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
            ResetSetOptions()
        End Try
    End Function




    ''' <summary>
    ''' Builds an index or statistic from the source definition and either runs it on the target or
    ''' returns the script. The existing index is dropped first only when the SQL will be executed
    ''' and is not guarded by IF NOT EXISTS.
    ''' </summary>
    Public Function AddIndex(ByVal Server As TSQL.Server, _
                             ByVal sOwnerName As String, _
                             ByRef sErr As String, _
                             Optional ByRef bReturnSQL As Boolean = False, _
                             Optional ByRef sSQL_Returned As String = "", _
                             Optional ByVal UseIFNOTEXISTS As Boolean = False) As Boolean

        Dim sObjectName As String = String.Empty
        Dim sIndexName As String = String.Empty
        Dim sSchema As String = String.Empty
        Dim bIsComputed As Boolean
        Dim IsView As Boolean
        Dim sSQL As String = String.Empty
        Dim sCompColumnName As String
        Dim sCompIncludedColumnName As String
        Dim oIP As CompAndSync.IndexProperties
        Dim td As CompAndSync.ColumnProperties     ' Computed columns should be added after the backed indexes is created. Otherwise we cannot create a FAST_FORWARD_ONLY cursor
        Try
            If bReturnSQL = False And UseIFNOTEXISTS = False Then
                If DropIndex(sOwnerName, sErr) = False Then
                    AddIndex = False
                    Exit Function
                End If
            End If
            SeperateOwnerNameFromString(sOwnerName, sSchema, sObjectName)
            SeperateOwnerNameFromString(sObjectName, sObjectName, sIndexName)

            'Is this object a view?
            IsView = ObjectIsView(sObjectName, sSchema, Server, sErr)

            ' The definition always comes from the source. Server only chooses where the view test
            ' and the column lookups run.
            oIP = g_oCompareDBs.GetIndexAsStructure(TSQL.Server.Source, sSchema, sObjectName, Not IsView, False, sIndexName)

            ' On Azure the data space and fill factor are cleared before the definition is built.
            If g_oTSQL.TargetServerEdition = TSQL.ServerEdition.SQLAzure Then
                'Cannot have data spaces/ON XXX in Azure
                oIP.data_space_name = String.Empty

                'Cannot have fill factor
                oIP.fill_factor = 0
            End If

            ' SQL Server requires ARITHABORT and ANSI_PADDING on to create an index on a view or
            ' on a computed column. Views therefore always get the SET line, and tables get it
            ' once any key or included column is computed.
            If IsView Then
                'Ignore Computed Column check
                bIsComputed = True
            Else
                ' Computed columns should be added after the backed indexes is created. Otherwise we cannot create a FAST_FORWARD_ONLY cursor
                For Each sCompColumnName In oIP.column_list
                    ' IIf evaluates both calls, so both the source and the target lookups run;
                    ' only the one matching Server is kept.
                    td = IIf(Server = TSQL.Server.Source, g_oCompareDBs.GetSourceTableColumnAsStructure(sSchema, sObjectName, sCompColumnName), g_oCompareDBs.GetTargetTableColumnAsStructure(sSchema, sObjectName, sCompColumnName))
                    ' Index contains a computed column
                    bIsComputed = td.is_computed
                    If bIsComputed Then Exit For
                Next
                'only if the index isn't already having a computed column we check the non key included columns
                If Not bIsComputed Then
                    For Each sCompIncludedColumnName In oIP.included_columns_list
                        td = IIf(Server = TSQL.Server.Source, g_oCompareDBs.GetSourceTableColumnAsStructure(sSchema, sObjectName, sCompIncludedColumnName), g_oCompareDBs.GetTargetTableColumnAsStructure(sSchema, sObjectName, sCompIncludedColumnName))
                        ' Index contains a computed column
                        bIsComputed = td.is_computed
                        If bIsComputed Then Exit For
                    Next
                End If
            End If

            If UseIFNOTEXISTS Then
                'Check to see that the index does not already exist
                sSQL = "IF INDEXPROPERTY(OBJECT_ID('[" & Replace(sSchema, "'", "''") & "].[" & Replace(sObjectName, "'", "''") & "]'),'" & Replace(sIndexName, "'", "''") & "','IndexID') IS NULL" & _
                System.Environment.NewLine & _
                    "BEGIN" & _
                System.Environment.NewLine
            End If

            ' Computed columns should be added after the backed indexes is created. Otherwise we cannot create a FAST_FORWARD_ONLY cursor
            sSQL &= IIf(bIsComputed, "SET ARITHABORT,ANSI_PADDING ON" & System.Environment.NewLine, "") & g_oCompareDBs.GetIndexDefinition(oIP)


            ' Quotes in the index name are doubled because the PRINT text is a string literal.
            If UseIFNOTEXISTS Then
                'So the index did not exist, let it be created, else leave it
                sSQL = sSQL & System.Environment.NewLine & _
                "END" & System.Environment.NewLine & _
                "ELSE PRINT 'NOTE: Index " & Replace(sIndexName, "'", "''") & " already existed and was not recreated.'"
            End If


            ' With bReturnSQL the script is only handed back: nothing runs and nothing is
            ' recorded, though ResetSetOptions still runs in Finally.
            If bReturnSQL Then
                'Return the SQL used in making this index
                sSQL_Returned = sSQL
            Else

                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                    AddIndex = False
                    Exit Function
                End If
                'Add to list of SQL used for Auto Update
                CaptureSQL("Creating " & IIf(oIP.is_statistics, "Statistic ", "Index ") & sOwnerName, sSQL, True)

                'Add the extended properties (re-add those removed in DropIndex)
                If oIP.extended_properties.Count Then
                    ' Extended properties that fail are skipped without changing the result, and
                    ' only those that succeed are recorded. sSQL is reused as the loop variable,
                    ' so it no longer holds the index script afterwards.
                    For Each sSQL In oIP.extended_properties
                        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then CaptureSQL(String.Empty, sSQL, True)
                    Next
                End If
            End If

            AddIndex = True
            Exit Function
        Catch ex As Exception
            sErr = ex.Message
            AddIndex = False
            Exit Function
        Finally
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Restores the target connection's SET options to the baseline in mvarConnectionSetOptions and
    ''' records each statement that succeeds. A baseline value of SET is issued as ON, and options
    ''' present now but missing from the baseline are switched OFF. For example, AddIndex sends SET
    ''' ARITHABORT,ANSI_PADDING ON, so a baseline without ARITHABORT yields SET ARITHABORT OFF here.
    ''' </summary>
    Private Sub ResetSetOptions()
        Dim bImplicit_Transactions_Enabled As Boolean
        Dim mvarCurrentConnectionOptions As Generic.Dictionary(Of String, String) = GetCurrentSetOptions()
        Dim pair As Generic.KeyValuePair(Of String, String)
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
        Dim sErr As String = String.Empty
        Dim sSQL As String
        Dim ListOfScript As New Generic.List(Of String)

        Try
            For Each pair In mvarCurrentConnectionOptions
                If mvarConnectionSetOptions.ContainsKey(pair.Key) Then
                    If mvarConnectionSetOptions(pair.Key) <> pair.Value Then
                        If pair.Key = "ISOLATION LEVEL" Then
                            ListOfScript.Add("SET TRANSACTION " & pair.Key & " " & IIf(mvarConnectionSetOptions(pair.Key) = "SET", "ON", mvarConnectionSetOptions(pair.Key)))
                        Else
                            ListOfScript.Add("SET " & pair.Key & " " & IIf(mvarConnectionSetOptions(pair.Key) = "SET", "ON", mvarConnectionSetOptions(pair.Key)))
                        End If
                    End If
                Else
                    ' ISOLATION LEVEL has no OFF form, so an isolation level that is missing from
                    ' the baseline is left as it is.
                    If pair.Key <> "ISOLATION LEVEL" Then
                        ListOfScript.Add("SET " & pair.Key & " " & "OFF")
                    End If
                End If
            Next

            For Each pair In mvarConnectionSetOptions
                If mvarCurrentConnectionOptions.ContainsKey(pair.Key) = False Then
                    If pair.Key = "ISOLATION LEVEL" Then
                        ListOfScript.Add("SET TRANSACTION " & pair.Key & " " & IIf(pair.Value = "SET", "ON", pair.Value))
                    Else
                        ListOfScript.Add("SET " & pair.Key & " " & IIf(pair.Value = "SET", "ON", pair.Value))
                    End If
                End If
            Next

            'To simplify the testing code, so very few changes are needed, reverse the list
            ListOfScript.Reverse()

            'This ensures that the reset is supplied in the reverse order to their defaults
            For Each sSQL In ListOfScript
                ' Statements run in the reverse of the order they were gathered. A failed
                ' statement is ignored and only successful ones are recorded.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then CaptureSQL(String.Empty, sSQL, True)

                ' SET ANSI_DEFAULTS ON also turns IMPLICIT_TRANSACTIONS on, so that is remembered
                ' here unless a later statement in the list turns it off again.
                If sSQL.Trim = "SET ANSI_DEFAULTS ON" Then
                    bImplicit_Transactions_Enabled = True
                End If
                If bImplicit_Transactions_Enabled = True AndAlso sSQL.Trim = "SET IMPLICIT_TRANSACTIONS OFF" Then
                    bImplicit_Transactions_Enabled = False
                End If
            Next

            'Need to check for an open transaction...
            sSQL = "SELECT @@TRANCOUNT"
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErr, dr) Then
                Dim iExists As Integer
                dr.Read()
                iExists = dr(0)
                dr.Close()
                ' Any open transaction is committed here, not rolled back, whatever opened it.
                ' A step that failed has already rolled its transaction back in ExecuteNoRs. An
                ' open transaction also forces SET IMPLICIT_TRANSACTIONS OFF below.
                If iExists <> 0 Then
                    bImplicit_Transactions_Enabled = True

                    'Now commit the transaction so that the Set Options can be switched off
                    'No Need to Check that result
                    sSQL = "IF @@TRANCOUNT <> 0 COMMIT TRANSACTION"
                    g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr)
                End If
            Else
                If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                End If
            End If

            'The following must be the LAST Depends UPON on transaction level
            'Switches
            If bImplicit_Transactions_Enabled Then
                ' This is sent only after any open transaction has been committed, which is why it
                ' comes last.
                sSQL = "SET IMPLICIT_TRANSACTIONS OFF"
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) Then CaptureSQL(String.Empty, sSQL, True)
            End If

            ' Runs again after any pass that issued statements, to confirm the options now match.
            ' A pass that finds no difference ends the recursion.
            If ListOfScript.Count <> 0 Then
                'Let's try to recover from the changes we just attempted to recover from
                'Let's see what we might have changed... if anything
                ResetSetOptions()
            End If
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
    End Sub
End Class
