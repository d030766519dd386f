' Builds temporary and copied SQL Server databases so the shared compare-and-synchronize run can
' produce a delta script or a full database copy, and supplies row counts and column lists from
' the two databases. The delta path copies the target database, runs one Process_DoWork pass that
' fills the copy from the real target, then runs a second pass of the real source against that
' copy. Both runs swap and restore the shared connection and check settings around Process_DoWork,
' so the restore order in the Finally blocks matters. DropDatabase and DropLogins clean up
' afterwards, and the helpers at the end give callers row counts and column names.
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features
Imports Jalvaria.DBGhost.CompAndSyncTasks
Imports Jalvaria.DBGhost.StringUtils
Imports Jalvaria.DBGhost.Common.ADONET
Imports Jalvaria.DBGhost.ADONETUtilitiesDotNet



Partial Public Class CompAndSync

    ''' <summary>
    ''' Adds one new data file to the database for each entry in FileGroups. Logical names and
    ''' physical paths are checked against the files that already exist and against the ones added
    ''' earlier in this call, so no name is used twice. The first error from the server is thrown as
    ''' an exception.
    ''' </summary>
    Private Sub CreateFilesToAssociateWithFileGroupsInDatabase(ByVal FileGroups As List(Of DBFileGroup), ByVal CreationServer As TSQL.Server, ByVal NewDBNname As String)
        Dim rj As SqlDataReader = Nothing
        Dim strSQL As String
        Try

            Dim tmpNewFileName As String = String.Empty
            Dim strFileDir As String = String.Empty
            Dim strError As String = String.Empty
            Dim allDBFileNames As New List(Of String)
            Dim allDBFilePads As New List(Of String)

            ' With nothing to add, the method returns before any query runs, and the Finally block
            ' sees a null reader.
            If FileGroups.Count = 0 Then
                Exit Sub
            End If

            ' Servers at version 8 or lower have only the older sysfiles view. Later versions use
            ' sys.database_files. Both queries return the logical name and the physical path in
            ' that order.
            If IIf(CreationServer = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion) <= 8 Then
                strSQL = "select [name],[filename] from sysfiles"
            Else
                strSQL = "select [name],physical_name from sys.database_files"
            End If

            If Not mvarTSQL.ExecuteWithRs(CreationServer, strSQL, strError, rj) Then
                Throw New Exception(strError)
            End If

            While rj.Read
                allDBFileNames.Add(CType(rj.Item(0), String))
                allDBFilePads.Add(CType(rj.Item(1), String))
                ' Only the first file's physical path is kept. Its directory, up to the last
                ' backslash, becomes the folder for every new file.
                If String.IsNullOrEmpty(strFileDir) Then strFileDir = CType(rj.Item(1), String)
            End While
            ' The reader is closed here because the ALTER statements below reuse the same
            ' connection. The Finally block closes it again only if an exception left it open.
            rj.Close()


            For Each oFg As DBFileGroup In FileGroups

                Dim lCtr As Integer = 0

                ' Picks the lowest counter whose logical name is free. For example, if NewDB_1
                ' already exists, this filegroup gets NewDB_2. The name is added to the list so
                ' the next filegroup moves on to NewDB_3.
                While True
                    lCtr = lCtr + 1
                    tmpNewFileName = NewDBNname & "_" & lCtr.ToString()
                    If Not allDBFileNames.Contains(tmpNewFileName) Then
                        allDBFileNames.Add(tmpNewFileName)
                        Exit While
                    End If
                End While

                lCtr = 0

                While True
                    lCtr = lCtr + 1
                    ' Keeps the directory of the previous path and adds the database name, a short
                    ' random string and a counter with an .ndf extension. For example,
                    ' D:\Data\src.mdf becomes D:\Data\NewDB_<random>_1.ndf. The loop retries with
                    ' a higher counter only if that exact path is already taken.
                    strFileDir = strFileDir.Substring(0, strFileDir.LastIndexOf("\") + 1) & NewDBNname & "_" & RandomUtil.GetShortAlmostUniqueString() & "_" & lCtr.ToString() & ".ndf"
                    If Not allDBFilePads.Contains(strFileDir) Then
                        allDBFilePads.Add(strFileDir)
                        Exit While
                    End If
                End While


                ' A filegroup of type FD (FILESTREAM data) on version 10 or later gets a file
                ' clause with no SIZE or FILEGROWTH. Every other filegroup gets a 3072 KB file
                ' that grows by 50%. Closing brackets in identifiers are doubled, and quotes in
                ' string literals are doubled.
                If oFg.type = "FD" And IIf(CreationServer = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion) >= 10 Then
                    strSQL = "ALTER DATABASE [" & Replace(NewDBNname, "]", "]]") & "] ADD FILE(NAME=N'" & Replace(tmpNewFileName, "'", "''") & "',FILENAME=N'" & Replace(strFileDir, "'", "''") & "')TO FILEGROUP [" & Replace(oFg.name, "]", "]]") & "]"
                Else
                    strSQL = "ALTER DATABASE [" & Replace(NewDBNname, "]", "]]") & "] ADD FILE(NAME=N'" & Replace(tmpNewFileName, "'", "''") & "',FILENAME=N'" & Replace(strFileDir, "'", "''") & "',SIZE=3072KB,FILEGROWTH=50%)TO FILEGROUP [" & Replace(oFg.name, "]", "]]") & "]"
                End If

                If Not mvarTSQL.ExecuteNoRs(CreationServer, strSQL, strError) Then
                    Throw New Exception(strError)
                End If
            Next
        Finally
            If Not rj Is Nothing AndAlso Not rj.IsClosed Then
                rj.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Switches the named database to the SIMPLE recovery model on the chosen server and throws if
    ''' the server reports an error. Azure SQL editions are skipped, so the statement is never sent
    ''' to them.
    ''' </summary>
    Private Sub SetDatabaseToSimpleRecovery(ByVal DBName As String, ByVal Server As TSQL.Server)

        Dim strError As String = String.Empty
        Dim strSql As String = "ALTER DATABASE [" & Replace(DBName, "]", "]]") & "] SET RECOVERY SIMPLE"

        If IIf(Server = TSQL.Server.Target, mvarTSQL.TargetServerEdition, mvarTSQL.SourceServerEdition) <> TSQL.ServerEdition.SQLAzure Then
            If Not mvarTSQL.ExecuteNoRs(Server, strSql, strError) Then
                Throw New Exception(strError)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs sp_droplogin on the source server for each login recorded during a run. The result is
    ''' not checked, so a login that fails to drop does not stop the others. The list is emptied at
    ''' the end.
    ''' </summary>
    Private Sub DropLogins()

        Dim strError As String = String.Empty
        Dim strSql As String

        For Each strLogin As String In g_oUserSettings.LoginsThatNeedToBeDropped
            strSql = "sp_droplogin N'" & strLogin.Replace("'", "''") & "'"
            mvarTSQL.ExecuteNoRs(TSQL.Server.Source, strSql, strError)
        Next

        g_oUserSettings.LoginsThatNeedToBeDropped.Clear()
    End Sub

    ''' <summary>
    ''' Drops the named database if it exists. The current connection is discarded first, and a new
    ''' TSQL object is created for the drop.
    ''' </summary>
    Private Sub DropDatabase(ByVal DatabaseName As String, Optional ByVal server As TSQL.Server = TSQL.Server.Source)

        Dim strError As String = String.Empty

        If mvarTSQL IsNot Nothing Then mvarTSQL.Disconnect()
        mvarTSQL = New TSQL()

        Dim dropDBSql As String
        ' IIf returns Object, so the version is converted with CInt before it picks the catalog to
        ' search. Version 8 or lower uses master.dbo.sysdatabases, and later versions use
        ' sys.databases.
        Dim serverVersion As Integer = CInt(IIf(server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion))

        If serverVersion <= 8 Then
            ' The IF EXISTS guard makes a missing database a no-op instead of an error.
            dropDBSql = "IF  EXISTS (SELECT name FROM master.dbo.sysdatabases WHERE name = N'" & DatabaseName.Replace("'", "''") & "') drop database [" + Replace(DatabaseName, "]", "]]") + "]"
        Else
            dropDBSql = "IF  EXISTS (SELECT name FROM sys.databases WHERE name = N'" & DatabaseName.Replace("'", "''") & "') drop database [" + Replace(DatabaseName, "]", "]]") + "]"
        End If
        mvarTSQL.DatabaseCanChange = True
        ' The connection moves to master first, because SQL Server cannot drop the database the
        ' session is using.
        mvarTSQL.ChangeDatabaseConnection(server, "master")
        If Not mvarTSQL.ExecuteNoRs(server, dropDBSql, strError) Then
            Throw New Exception(strError)
        End If

    End Sub

    ''' <summary>
    ''' Produces a delta script in two passes. The first pass fills a fresh copy of the target from
    ''' the real target, checking only for missing objects and missing rows. The second pass
    ''' compares the real source with that copy. Every setting the first pass overrides is saved
    ''' beforehand and restored in the Finally blocks.
    ''' </summary>
    Private Function Process_DoWorkForDelta() As ProcessStatus
        If Not SQLCreate Then Throw New Exception("The property SQLCreate must be true for this process.")
        If String.IsNullOrEmpty(SQLCreateFile) Then Throw New Exception("The property SQLCreateFile must be set for this process.")
        Dim sTmpTDB As String = String.Empty
        Dim sTmpSSOwner As String = String.Empty
        Dim sTmpSDBase As String = String.Empty
        Dim sTmpTSOwner As String = String.Empty
        Dim sTmpTDBase As String = String.Empty
        Dim sTmpSSPwd As String = String.Empty
        Dim sTmpTSPwd As String = String.Empty
        Dim bTmpUseNTAuthT As Boolean
        Dim bTmpUseNTAuthS As Boolean
        Dim sTmpTUID As String = String.Empty
        Dim sTmpSUID As String = String.Empty
        Dim bDoAllWithNoChecks As Boolean
        Dim bTmp As Boolean
        Dim ptTaskTmp As CompAndSync.ProcessTasks
        Dim bCheckSchemaForMissingObjects As Boolean
        Dim bCheckSchemaForAdditionalObjects As Boolean
        Dim bCheckSchemaForDifferencesWithinObjects As Boolean
        Dim bCheckForDuplicates As Boolean
        Dim bCheckForPermissions As Boolean
        Dim bCheckRoles As Boolean
        Dim bCheckUsers As Boolean
        Dim bCheckSchemas As Boolean
        Dim bCheckSequences As Boolean
        Dim bCheckUserDefinedDataTypes As Boolean
        Dim bCheckDefaults As Boolean
        Dim bCheckRules As Boolean
        Dim bCheckUserDefinedFunctions As Boolean
        Dim bCheckViews As Boolean
        Dim bCheckTables As Boolean
        Dim bCheckAssemblies As Boolean
        Dim bCheckXMLSchemaColl As Boolean
        Dim bCheckFulltextCatalog As Boolean
        Dim oEnableCustomScripts As Boolean
        Dim bFireTriggers As Boolean
        Dim oUpdateDBAuto As Boolean
        Dim oEncryptFunctions As Boolean
        Dim oEncryptSPs As Boolean
        Dim oEncryptTriggers As Boolean
        Dim oEncryptViews As Boolean
        Dim replaced As Boolean
        ' Takes a deep copy of the user's data comparison options, including each table entry and
        ' its column list. Later edits to the shared settings objects then leave this snapshot
        ' untouched, and it is put back at the end of the first pass.
        Dim dcoTmp As New DataComparisonOptions
        With dcoTmp
            .Compare = g_oUserSettings.DataCompareOptions.Compare
            With .CheckFor
                .AdditionalRows = g_oUserSettings.DataCompareOptions.CheckFor.AdditionalRows
                .AutomaticallySelectTables = g_oUserSettings.DataCompareOptions.CheckFor.AutomaticallySelectTables
                .DataTableFilter = g_oUserSettings.DataCompareOptions.CheckFor.DataTableFilter
                .DifferencesWithinRows = g_oUserSettings.DataCompareOptions.CheckFor.DifferencesWithinRows
                .DisableForeignKeys = g_oUserSettings.DataCompareOptions.CheckFor.DisableForeignKeys
                .IgnoreIdentityColumn = g_oUserSettings.DataCompareOptions.CheckFor.IgnoreIdentityColumn
                .FireTriggers = g_oUserSettings.DataCompareOptions.CheckFor.FireTriggers
                .MissingRows = g_oUserSettings.DataCompareOptions.CheckFor.MissingRows
                .UserSuppliedTableList = New List(Of DataComparisonOptionsForTables)
                For Each dcotTmp As DataComparisonOptionsForTables In g_oUserSettings.DataCompareOptions.CheckFor.UserSuppliedTableList
                    Dim dcotDel As New DataComparisonOptionsForTables
                    dcotDel.checkforAdditionalRows = dcotTmp.checkforAdditionalRows
                    dcotDel.checkforDifferencesWithinRows = dcotTmp.checkforDifferencesWithinRows
                    dcotDel.checkforMissingRows = dcotTmp.checkforMissingRows
                    dcotDel.DisableForeignKeys = dcotTmp.DisableForeignKeys
                    dcotDel.IgnoreIdentityColumn = dcotTmp.IgnoreIdentityColumn
                    dcotDel.FilterWhereClause = dcotTmp.FilterWhereClause
                    dcotDel.FireTriggers = dcotTmp.FireTriggers
                    dcotDel.name = dcotTmp.name
                    dcotDel.RuleForMissingColumnsOnInsert = dcotTmp.RuleForMissingColumnsOnInsert
                    dcotDel.schema = dcotTmp.schema
                    dcotDel.SuppliedColumnList = New List(Of String)
                    For Each strTmp As String In dcotTmp.SuppliedColumnList
                        dcotDel.SuppliedColumnList.Add(strTmp)
                    Next
                    .UserSuppliedTableList.Add(dcotDel)
                Next
            End With
        End With

        Try
            ' If the copy cannot be created, sTmpTDB stays empty and replaced stays False. The
            ' outer Finally then restores nothing and drops nothing.
            sTmpTDB = CreateCopyOfTargetDatabase()
            Try
                'Need to figure out the data compare options for the delta copy.
                If dcoTmp.Compare And _
                    (dcoTmp.CheckFor.MissingRows Or _
                        dcoTmp.CheckFor.AdditionalRows Or _
                            dcoTmp.CheckFor.DifferencesWithinRows) Then
                    mvarCompareDatabases = New CompareDatabases()
                    If dcoTmp.CheckFor.AutomaticallySelectTables Then
                        DynamicallyCreateTableDataCol()

                        ' In automatic mode the snapshot's table list is replaced by the tables
                        ' just chosen. These entries are the same objects held in the shared
                        ' settings list.
                        dcoTmp.CheckFor.UserSuppliedTableList.Clear()
                        dcoTmp.CheckFor.UserSuppliedTableList.AddRange(g_oUserSettings.DataCompareOptions.CheckFor.UserSuppliedTableList)

                        ' When a table filter was in force, the filter is cleared and tables are
                        ' chosen again without it. The first pass then copies rows for every
                        ' table, while dcoTmp keeps the filtered list.
                        If Not String.IsNullOrEmpty(g_oUserSettings.DataTableFilter) Then
                            g_oUserSettings.DataTableFilter = String.Empty
                            g_oUserSettings.DataCompareOptions.CheckFor.UserSuppliedTableList.Clear()
                            DynamicallyCreateTableDataCol()
                        End If
                    Else
                        ' The list is copied before ClearTablesToCompareCollection empties the
                        ' shared collection. Each table is then re-added to check only for missing
                        ' rows, with no filter and no column list.
                        Dim tablesToClear As New List(Of DataComparisonOptionsForTables)(g_oUserSettings.DataCompareOptions.CheckFor.UserSuppliedTableList)
                        g_oUserSettings.ClearTablesToCompareCollection()
                        For Each dc As DataComparisonOptionsForTables In tablesToClear
                            dc.checkforMissingRows = True
                            dc.FilterWhereClause = String.Empty
                            dc.SuppliedColumnList.Clear()
                            g_oUserSettings.DataCompareOptions.CheckFor.UserSuppliedTableList.Add(dc)
                        Next
                    End If

                    ' With no tables chosen, data checking is turned off for the first pass.
                    ' Otherwise only missing rows are inserted into the copy.
                    If dcoTmp.CheckFor.UserSuppliedTableList.Count = 0 Then
                        CheckData = False
                    Else
                        CheckDataForAdditionalRows = False
                        CheckDataForDifferencesWithinRows = False
                        CheckDataForMissingRows = True
                        ' Progress total for the copy pass: the number of chosen tables plus the
                        ' count that mvarCompareDatabases returns when indexed by the CheckTables
                        ' flag.
                        mvarCreatingTargetCopyForDeltaTotal += dcoTmp.CheckFor.UserSuppliedTableList.Count
                        mvarDoAllRelatedData = CheckTables
                        mvarCreatingTargetCopyForDeltaTotal += mvarCompareDatabases(mvarDoAllRelatedData).Count

                    End If

                    ' The comparison object is needed only for counting, so it is disconnected and
                    ' released before the first pass starts.
                    mvarCompareDatabases.Disconnect()
                    mvarCompareDatabases = Nothing
                Else
                    CheckData = False
                End If

                ' Each original value is saved before it is overridden. The first pass does no
                ' column-rename detection, no dynamic table selection and no script creation, and
                ' it runs as a plain compare-and-synchronize.
                bDoAllWithNoChecks = DetectPotentialColumnRenames.Execute
                ColumnsToRenameExecute = False
                bTmp = DynamicallySelTablesForDataCheck
                DynamicallySelTablesForDataCheck = False
                ptTaskTmp = Task
                Task = ProcessTasks.CompareAndSynchronize
                SQLCreate = False

                bCheckSchemaForMissingObjects = CheckSchemaForMissingObjects
                CheckSchemaForMissingObjects = True
                bCheckSchemaForAdditionalObjects = CheckSchemaForAdditionalObjects
                CheckSchemaForAdditionalObjects = False
                bCheckSchemaForDifferencesWithinObjects = CheckSchemaForDifferencesWithinObjects
                CheckSchemaForDifferencesWithinObjects = False
                bCheckForDuplicates = CheckForDuplicates
                CheckForDuplicates = False
                bCheckForPermissions = CheckForPermissions
                CheckForPermissions = True
                bCheckRoles = CheckRoles
                ' Roles and users are saved separately but turned on together through
                ' CheckUsersAndRoles. They are restored separately in the Finally block.
                bCheckUsers = CheckUsers
                CheckUsersAndRoles = True
                bCheckSchemas = CheckSchemas
                CheckSchemas = True
                bCheckSequences = CheckSequences
                CheckSequences = True
                bCheckUserDefinedDataTypes = CheckUserDefinedDataTypes
                CheckUserDefinedDataTypes = True
                bCheckDefaults = CheckDefaults
                bCheckRules = CheckRules
                bCheckUserDefinedFunctions = CheckUserDefinedFunctions
                bCheckViews = CheckViews
                bCheckTables = CheckTables
                bCheckAssemblies = CheckAssemblies
                CheckAssemblies = True
                bCheckXMLSchemaColl = CheckXMLSchemaCollections
                CheckXMLSchemaCollections = True
                ' The full-text catalog flag is saved before the dependency rules below may force
                ' it on, so the user's own value is the one restored.
                bCheckFulltextCatalog = CheckFullTextCatalogs

                ' Triggers, or copying data, need the tables. The tables in turn pull in defaults,
                ' rules, functions, views and full-text catalogs, so the copy holds all the
                ' objects they depend on.
                If CheckTriggers Then
                    If Not CheckTables Then CheckTables = True
                Else
                    If CheckData Then
                        If Not CheckTables Then CheckTables = True
                    End If
                End If
                If CheckTables Then
                    If Not CheckDefaults Then CheckDefaults = True
                    If Not CheckRules Then CheckRules = True
                    If Not CheckUserDefinedFunctions Then CheckUserDefinedFunctions = True
                    If Not CheckViews Then CheckViews = True
                    If Not CheckFullTextCatalogs Then CheckFullTextCatalogs = True
                End If

                oEnableCustomScripts = EnableCustomScripts
                EnableCustomScripts = False
                ' Swaps the two ends of the comparison. The real target's server, database and
                ' credentials become the source. The copy database, reached with the original
                ' source server and credentials, becomes the target.
                sTmpTSOwner = ServerTarget
                sTmpSSOwner = ServerSource
                ServerTarget = ServerSource
                ServerSource = sTmpTSOwner
                sTmpTDBase = dbTarget
                sTmpSDBase = dbSource
                dbTarget = sTmpTDB
                dbSource = sTmpTDBase
                sTmpTSPwd = PWDTarget
                sTmpSSPwd = PWDSource
                PWDTarget = PWDSource
                PWDSource = sTmpTSPwd
                bTmpUseNTAuthT = UseNTAuthenticationTarget
                bTmpUseNTAuthS = UseNTAuthenticationSource
                UseNTAuthenticationTarget = UseNTAuthenticationSource
                UseNTAuthenticationSource = bTmpUseNTAuthT
                sTmpTUID = UIDTarget
                sTmpSUID = UIDSource
                UIDTarget = UIDSource
                UIDSource = sTmpTUID
                ' The copy pass fires no triggers, applies each change directly to the copy and
                ' writes objects without encryption.
                bFireTriggers = FireTriggersOnDataActions
                FireTriggersOnDataActions = False
                oUpdateDBAuto = UpdateDBAutomatically
                UpdateDBAutomatically = True
                oEncryptFunctions = EncryptFunctions
                EncryptFunctions = False
                oEncryptSPs = EncryptSPs
                EncryptSPs = False
                oEncryptTriggers = EncryptTriggers
                EncryptTriggers = False
                oEncryptViews = EncryptViews
                EncryptViews = False
                ' Marks that settings have been overridden. Both Finally blocks restore values
                ' only when this is set, so a failure before this point leaves the settings as
                ' they were.
                replaced = True

                ' Logins and inserted tables recorded from here on belong to the copy. The outer
                ' Finally uses the recorded logins to drop them.
                g_oUserSettings.LoginsThatNeedToBeDropped.Clear()
                g_oUserSettings.TablesInsertedInto.Clear()

                ' The connection opened with the original settings is closed before the process
                ' variables are rebuilt from the swapped ones.
                mvarTSQL.Disconnect()

                SetProcessVariables()

                ProcessInitialize()

                mvarAddDropChange.CreatingTargetCopyForDelta = True
                g_oUserSettings.CreatingTargetCopyForDelta = True

                g_ForeignKeysInDeltaDBCpyNonTrusted.Clear()

                ' When missing objects are checked and the user had views selected, the views
                ' override flag is set for the copy pass only. It is cleared again in the Finally
                ' block.
                If CheckSchemaForMissingObjects And bCheckViews Then
                    g_oUserSettings.OverRideCheckViewsForDifferences = True
                End If

                ReportCompAndSyncProgressAndRaiseEvent(OperationType.MessagesOnly, ProcessStatus.Executing, 0, 0, "STARTING.", Nothing, _
                                         String.Empty, String.Empty, String.Empty)
                ' A failed copy pass is reported only as a warning. The delta pass still runs, but
                ' its script may be wrong.
                If Process_DoWork() = ProcessStatus.Failed Then
                    ReportCompAndSyncProgressAndRaiseEvent(OperationType.MessagesOnly, ProcessStatus.Attention, 1, 1, _
                                 "The fast copy of the target was not created cleanly (see above). This means the delta script produced may be incorrect. Try creating the copy of the target db your self and using a Compare with Sync with Create Changes Script process instead.", _
                                 Nothing, String.Empty, String.Empty, "fast copy")
                Else
                    ReportCompAndSyncProgressAndRaiseEvent(OperationType.MessagesOnly, ProcessStatus.Executing, 0, 0, "The fast copy of the target completed.", Nothing, _
                                                                       String.Empty, String.Empty, String.Empty)

                End If
            Catch ex As Exception
                ' Rethrow keeps the original stack trace. The Finally block below still restores
                ' the settings first.
                Throw
            Finally
                g_oUserSettings.CreatingTargetCopyForDelta = False
                g_oUserSettings.OverRideCheckViewsForDifferences = False
                ' Restores only the source side and the check options. The target settings still
                ' point at the copy, so the delta pass compares the real source against the filled
                ' copy. Script creation is turned back on for that pass.
                If replaced Then
                    SQLCreate = True
                    g_oUserSettings.DataCompareOptions = dcoTmp
                    ' Dynamic table selection stays off during the delta pass, because the tables
                    ' were already chosen. The user's value is restored in the outer Finally.
                    DynamicallySelTablesForDataCheck = False
                    CheckSchemaForMissingObjects = bCheckSchemaForMissingObjects
                    CheckSchemaForAdditionalObjects = bCheckSchemaForAdditionalObjects
                    CheckSchemaForDifferencesWithinObjects = bCheckSchemaForDifferencesWithinObjects
                    CheckForDuplicates = bCheckForDuplicates
                    CheckForPermissions = bCheckForPermissions
                    CheckRoles = bCheckRoles
                    CheckUsers = bCheckUsers
                    CheckUserDefinedDataTypes = bCheckUserDefinedDataTypes
                    CheckDefaults = bCheckDefaults
                    CheckRules = bCheckRules
                    CheckSchemas = bCheckSchemas
                    CheckSequences = bCheckSequences
                    CheckUserDefinedFunctions = bCheckUserDefinedFunctions
                    CheckViews = bCheckViews
                    CheckTables = bCheckTables
                    CheckAssemblies = bCheckAssemblies
                    CheckXMLSchemaCollections = bCheckXMLSchemaColl
                    CheckFullTextCatalogs = bCheckFulltextCatalog

                    EnableCustomScripts = oEnableCustomScripts
                    ColumnsToRenameExecute = bDoAllWithNoChecks
                    ServerSource = sTmpSSOwner
                    dbSource = sTmpSDBase
                    PWDSource = sTmpSSPwd
                    UseNTAuthenticationSource = bTmpUseNTAuthS
                    UIDSource = sTmpSUID

                    FireTriggersOnDataActions = bFireTriggers
                    UpdateDBAutomatically = oUpdateDBAuto
                    EncryptFunctions = oEncryptFunctions
                    EncryptSPs = oEncryptSPs
                    EncryptTriggers = oEncryptTriggers
                    EncryptViews = oEncryptViews
                End If
                Disconnect()
            End Try

            ' Reinitializes with the restored source settings before the delta compare, whose
            ' status becomes the method's result.
            ProcessInitialize()

            ReportCompAndSyncProgressAndRaiseEvent(OperationType.MessagesOnly, ProcessStatus.Executing, 0, 0, "STARTING the actual delta compare.", Nothing, _
                                     String.Empty, String.Empty, String.Empty)

            Return Process_DoWork()
        Finally
            ' Restores the target side that was left pointing at the copy during the delta pass.
            ' Tables chosen automatically are cleared from the collection.
            If replaced Then
                ServerTarget = sTmpTSOwner
                dbTarget = sTmpTDBase
                PWDTarget = sTmpTSPwd
                UseNTAuthenticationTarget = bTmpUseNTAuthT
                UIDTarget = sTmpTUID

                DynamicallySelTablesForDataCheck = bTmp
                If bTmp Then ClearTablesToCompareCollection()

                g_oUserSettings.Task = ptTaskTmp

            End If
            g_ForeignKeysInDeltaDBCpyNonTrusted.Clear()

            Disconnect()
            ' A non-empty name means the copy was created. It is dropped through the source
            ' server, which holds the copy, and then any logins recorded during the copy pass are
            ' dropped.
            If sTmpTDB.Length <> 0 Then
                DropDatabase(sTmpTDB)
                If g_oUserSettings.LoginsThatNeedToBeDropped.Count <> 0 Then DropLogins()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Creates a new target database and fills it from the source. It runs Process_DoWork with only
    ''' the missing-objects check and automatic updates, so every source object is created in the
    ''' new database. The checked options are restored afterwards.
    ''' </summary>
    Private Function Process_DoWorkForDBCopy() As ProcessStatus
        Dim strTmpDBTo As String = String.Empty
        Dim bTmpEnableCustomScripts As Boolean = EnableCustomScripts
        Dim bCheckSchemaFor As Boolean = CheckSchemaForDifferencesWithinObjects
        Dim bCheckDataFor As Boolean = CheckDataForDifferencesWithinRows
        Dim bCheckSchemaForAdditionalObjects As Boolean = CheckSchemaForAdditionalObjects
        Dim bCheckDataForAdditionalRows As Boolean = CheckDataForAdditionalRows
        Dim bCheckSchemaForMissingObjects As Boolean = CheckSchemaForMissingObjects
        Dim bCheckForDuplicates As Boolean = CheckForDuplicates
        Dim bDoAllWithNoChecks As Boolean = DetectPotentialColumnRenames.Execute
        Try
            EnableCustomScripts = False
            ColumnsToRenameExecute = False
            CheckSchemaForAdditionalObjects = False
            CheckDataForAdditionalRows = False
            CheckSchemaForDifferencesWithinObjects = False
            CheckDataForDifferencesWithinRows = False
            CheckForDuplicates = False
            CheckSchemaForMissingObjects = True
            strTmpDBTo = dbTarget
            ' The target settings point at master while any existing database of the same name is
            ' dropped on the target server.
            dbTarget = "master"
            UpdateDBAutomatically = True
            If DropDBIfExistsForCpyDB Then DropDatabase(strTmpDBTo, TSQL.Server.Target)

            If mvarTSQL Is Nothing Then mvarTSQL = New TSQL
            dbTarget = strTmpDBTo
            mvarTSQL.DatabaseCanChange = True


            ' Creates the database under its original name. The connection then switches to it and
            ' is locked with DatabaseCanChange set to False, so the run stays on the new database.
            CreateDBCopy(dbTarget)
            mvarTSQL.ChangeDatabaseConnection(TSQL.Server.Target, dbTarget)
            mvarTSQL.DatabaseCanChange = False

            SetProcessVariables()
            ProcessInitialize()


            Return Process_DoWork()
        Finally
            EnableCustomScripts = bTmpEnableCustomScripts
            ColumnsToRenameExecute = bDoAllWithNoChecks
            CheckSchemaForDifferencesWithinObjects = bCheckSchemaFor
            CheckDataForDifferencesWithinRows = bCheckDataFor
            CheckSchemaForAdditionalObjects = bCheckSchemaForAdditionalObjects
            CheckDataForAdditionalRows = bCheckDataForAdditionalRows
            CheckSchemaForMissingObjects = bCheckSchemaForMissingObjects
            ' Puts the target name back if an exception happened while it still pointed at master.
            If dbTarget <> strTmpDBTo Then dbTarget = strTmpDBTo
            mvarTSQL.DatabaseCanChange = False
            CheckForDuplicates = bCheckForDuplicates
        End Try
    End Function

    ''' <summary>
    ''' Returns, per table name in sorted order, a two-element array holding the source row count at
    ''' index 0 and the target row count at index 1. Tables that exist only in the target are left
    ''' out.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Function GetSourceAndTargetRowCountsToCompare() As SortedDictionary(Of String, Long())
        Dim bDisCompDB As Boolean
        Dim lCtr As Long() = Nothing
        Dim cd As CompareDatabases = Nothing

        Try
            Dim soreRowCounts As New SortedDictionary(Of String, Long())
            ReDim lCtr(1)
            cd = New CompareDatabases
            ' The flag is set only after construction succeeds, so Disconnect is called only on an
            ' object that was created.
            bDisCompDB = True
            Dim targetRowCounts As Dictionary(Of String, Long)
            ' When the comparison ignores case, target names are matched case-insensitively. For
            ' example, source dbo.Orders then matches target DBO.ORDERS.
            If cd.ComparisonIsCaseSensitive Then
                targetRowCounts = New Dictionary(Of String, Long)(cd.GetTableRowCounts(TSQL.Server.Target))
            Else
                targetRowCounts = New Dictionary(Of String, Long)(cd.GetTableRowCounts(TSQL.Server.Target), StringComparer.InvariantCultureIgnoreCase)
            End If

            For Each keyVal As KeyValuePair(Of String, Long) In cd.GetTableRowCounts(TSQL.Server.Source)
                If targetRowCounts.ContainsKey(keyVal.Key) Then
                    lCtr(0) = keyVal.Value
                    lCtr(1) = targetRowCounts.Item(keyVal.Key)
                    ' The shared two-element buffer is cloned for each entry, so every table keeps
                    ' its own counts and later rows do not overwrite earlier ones.
                    soreRowCounts.Add(keyVal.Key, CType(lCtr.Clone, Long()))
                Else
                    ' A source-only table is included only for the compare-and-synchronize and
                    ' compare-and-create-delta tasks, and only when missing objects and tables are
                    ' both checked. Its target count is 0. Example: source A=10 and B=5 with
                    ' target A=7 gives A=[10,7] and B=[5,0].
                    Select Case g_oUserSettings.Task
                        Case ProcessTasks.CompareAndSynchronize, ProcessTasks.CompareAndCreateDelta
                        Case Else
                            Continue For
                    End Select
                    If g_oUserSettings.CheckSchemaForMissingObjects AndAlso g_oUserSettings.CheckTables Then
                        lCtr(0) = keyVal.Value
                        lCtr(1) = 0
                        soreRowCounts.Add(keyVal.Key, CType(lCtr.Clone, Long()))
                    End If
                End If
            Next
            Return soreRowCounts
        Finally
            If bDisCompDB Then cd.Disconnect()
        End Try

    End Function


    ''' <summary>
    ''' Splits a schema-qualified table name into its schema and table parts, then reads the column
    ''' names from the source or the target database.
    ''' </summary>
    Public Function GetDatabaseColumnList(ByVal SchemaTableName As String, ByVal FromSourceDB As Boolean) As List(Of String)

        Dim strSchema As String = String.Empty
        Dim strTableName As String = String.Empty
        SeperateOwnerNameFromString(SchemaTableName, strSchema, strTableName)

        If FromSourceDB Then
            Return GetDatabaseColumnListFromSource(strSchema, strTableName)
        Else
            Return GetDatabaseColumnListFromTarget(strSchema, strTableName)
        End If

    End Function

    ''' <summary>
    ''' Reads the column names of a table in the target database. The source connection settings are
    ''' temporarily replaced by the target's, so any connection the comparison object opens from the
    ''' source settings also reaches the target. All five settings are restored in Finally, whether
    ''' the lookup succeeds or throws.
    ''' </summary>
    Private Function GetDatabaseColumnListFromTarget(ByVal schema As String, ByVal tblname As String) As List(Of String)

        Dim strOldServerSource As String = g_oUserSettings.ServerSource
        Dim strOldDBSource As String = g_oUserSettings.dbSource
        Dim bOldUseNTAuthSource As Boolean = g_oUserSettings.UseNTAuthenticationSource
        Dim strOldUIDSource As String = g_oUserSettings.UIDSource
        Dim strOldPWDSource As String = g_oUserSettings.PWDSource

        Dim cdTmp As CompareDatabases = Nothing
        Dim bDisconnect As Boolean
        Dim strError As String = String.Empty
        Try
            g_oUserSettings.ServerSource = g_oUserSettings.ServerTarget
            g_oUserSettings.dbSource = g_oUserSettings.dbTarget
            g_oUserSettings.UseNTAuthenticationSource = g_oUserSettings.UseNTAuthenticationTarget
            g_oUserSettings.UIDSource = g_oUserSettings.UIDTarget
            g_oUserSettings.PWDSource = g_oUserSettings.PWDTarget

            cdTmp = New CompareDatabases()
            bDisconnect = True
            Return cdTmp.GetColumnList(TSQL.Server.Target, schema, tblname, strError)

        Finally
            g_oUserSettings.ServerSource = strOldServerSource
            g_oUserSettings.dbSource = strOldDBSource
            g_oUserSettings.UseNTAuthenticationSource = bOldUseNTAuthSource
            g_oUserSettings.UIDSource = strOldUIDSource
            g_oUserSettings.PWDSource = strOldPWDSource

            If bDisconnect Then cdTmp.Disconnect()
        End Try

    End Function
End Class
