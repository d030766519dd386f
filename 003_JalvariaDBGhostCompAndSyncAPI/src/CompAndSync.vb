' Drives a database compare-and-synchronize run and builds scratch databases modeled on another
' database. SetProcessVariables turns the selected Task into a change mode and a script-build
' flag. Process_DoWork then runs the optional before-change custom scripts, all comparison
' operations, and the after-change scripts, in that order. Column rename candidates live in the
' global user settings, so every instance shares them. SetApplicablePropertyInColumnsToRename
' checks each candidate against the target server. The database-creation helpers share the lazily
' created mvarTSQL connection wrapper and must run in the order that CreateDatabase fixes.
Imports Jalvaria.DBGhost.Common
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Security.Permissions

''' -----------------------------------------------------------------------------
''' Project	 : DBGhost
''' Class	 : CompAndSync
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Provides the ability to sychronize a slave database with a master database or
''' a known (DBGhost listed) schema with a target database.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDispatch), ProgId("DBGCompAndSync.CompAndSync"), Guid("6DD94DCA-1235-4510-89C2-D201EC66BF95")>
Partial Public Class CompAndSync

    ''' <summary>
    ''' Backing field for StdErr. It stays Nothing until the property is first read or assigned.
    ''' </summary>
    Private Shared _stdErr As TextWriter = Nothing

    ''' <summary>
    ''' On a read with nothing assigned, falls back to Console.Error and caches it. Assigning
    ''' Nothing makes the next read return Console.Error again, so callers can redirect error output
    ''' and later restore the default.
    ''' </summary>
    Public Shared Property StdErr As TextWriter
        Get
            If _stdErr Is Nothing Then
                _stdErr = Console.Error
            End If
            Return _stdErr
        End Get
        Set(ByVal value As TextWriter)
            _stdErr = value
        End Set
    End Property

#Region "Events"
    Public Event AppRoleRequiresPassword As AppRoleRequiresPasswordEventHandler
    Public Event DatabaseBuildStatus As DatabaseBuildStatusEventHandler
    Public Event DatabaseComparisonStatus As DatabaseComparisonStatusEventHandler
    Public Event ComparisonResults As ComparisonResultsEventHandler
    Public Event PotentialColumnRenamesFound As PotentialColumnRenamesFoundEventHandler
#End Region


#Region " Class Level Variables "
    Private mvarlVersionCompatibility As Integer
    ''' <summary>
    ''' Collection holding additional adhoc scripts to apply before any changes are applied
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarAdhocScriptsBeforeChangesDic As Dictionary(Of String, String)
    ''' <summary>
    ''' Collection holding additional adhoc scripts to apply after all changes are applied
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarAdhocScriptsAfterChangesDic As Dictionary(Of String, String)
    Private mvarContinue As Boolean
    Private mvarCurrentOperation As OperationType
    ''' <summary>
    ''' Reset to False at the start of every Process_DoWork run.
    ''' </summary>
    Private mvarShowAllErrors As Boolean
    Private mvarDoAllRelatedData As Boolean
#End Region

#Region " Private Properties - compare with additional objects "
    ''' <summary>
    ''' Declared WithEvents so this class can handle events raised by the comparison and change
    ''' objects through Handles clauses.
    ''' </summary>
    Private WithEvents mvarCompareDatabases As CompareDatabases
    Private WithEvents mvarAddDropChange As AddDropOrChange
    ''' <summary>
    ''' Shared by the database-creation helpers. GetUniqueDBNameForCopyOfTargetDatabase and
    ''' CreateDatabase create it on first use. The helpers they call read it without checking for
    ''' Nothing, so those helpers must not be called first.
    ''' </summary>
    Private mvarTSQL As TSQL
#End Region

#Region "Properties"

#Region "Name"
    Public Property Name As String
        Get
            Return mvarInstanceName
        End Get
        Set(ByVal value As String)
            mvarInstanceName = value
        End Set
    End Property
#End Region

#End Region

#Region "Potential Column Renames - COM Visible Members"
    ''' <summary>
    ''' Reads and writes g_oUserSettings, so the value is global rather than per instance. The
    ''' setter replaces the whole value, which is why ColumnsToRenameExecute reads it, changes
    ''' Execute and assigns it back instead of setting a member on the returned value.
    ''' </summary>
    <ComVisible(False)>
    Public Property DetectPotentialColumnRenames As DetectPotentialColumnRenamesStructure
        Get
            Return GlobalsAndUtilsModule.g_oUserSettings.DetectPotentialColumnRenames
        End Get
        Set(ByVal value As DetectPotentialColumnRenamesStructure)
            GlobalsAndUtilsModule.g_oUserSettings.DetectPotentialColumnRenames = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a dictionary object of columns that may have been renamed in the source database.  Each entry is keyed on the column name and the data item holds a 
    ''' list of strings being the column that may have been renamed to.  i.e. the index in the list of strings represents the old column and the value in the list of 
    ''' strings the new column.
    ''' </summary>
    ''' <remarks>
    ''' Only those tables with the same name in each database are considered through this method.  If columns have been renamed in a table which has also been renamed
    ''' then those columns cannot be detected.  
    ''' </remarks>
    <ComVisible(False)>
    Public Function GetPotentialColumnRenames() As Dictionary(Of String, List(Of String))
        ' A new CompareDatabases is created for each call. The Finally block disconnects it even
        ' when the lookup throws, so no connection outlives the call.
        Dim oCompare As CompareDatabases = Nothing
        Try
            oCompare = New CompareDatabases()
            Return oCompare.GetPotentialColumnRenames()
        Finally
            If oCompare IsNot Nothing Then
                oCompare.Disconnect()
                oCompare = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks each rename candidate against the target server and sets Applicable. The rename
    ''' counts only when the old column still exists and the new one does not. The candidate list is
    ''' then rebuilt in its original order with duplicate schema/table/old/new combinations dropped.
    ''' Any query failure throws, and the Finally block still closes the reader and the connection.
    ''' </summary>
    Public Sub SetApplicablePropertyInColumnsToRename()
        Dim SQLExecutionError As String = String.Empty, oTSQL As TSQL = Nothing, objReader As SqlClient.SqlDataReader = Nothing
        Try
            Dim sk As String, ColumnsToRename As List(Of ColumnToRename) = DetectPotentialColumnRenames.ColumnsToRename,
                NewColumnsToRename As New List(Of ColumnToRename)(), AlreadyConfigured As New List(Of String)()
            oTSQL = New TSQL(TSQL.Server.Target)
            ' Example: two identical entries for [dbo].[Cust].[Nm].[Name] produce the same key sk.
            ' Only the first is queried and kept, so the rebuilt list holds one entry.
            For Each Column As ColumnToRename In ColumnsToRename
                'Now for each resulting table and column pair, check if the new column exists but the old one does not then if it does set the applicable property to true.
                'Check that we have not already processed the column through a linked pairing on a previous call
                sk = "[" & Column.Schema & "].[" & Column.TableName & "].[" & Column.OldColumnName & "].[" & Column.NewColumnName & "]"
                If AlreadyConfigured.Contains(sk) Then Continue For
                ' The schema and table are escaped for both the bracketed identifier and the
                ' string literal. Column names are passed only as string literals, so they need
                ' only quote doubling. If the table is missing, OBJECT_ID returns NULL and both
                ' COLUMNPROPERTY values come back NULL.
                Dim statement As String = "DECLARE @ID INT " &
                                              "SET @ID = OBJECT_ID('[" & Replace(Replace(Column.Schema, "]", "]]"), "'", "''") & "].[" & Replace(Replace(Column.TableName, "]", "]]"), "'", "''") & "]') " &
                                              "SELECT COLUMNPROPERTY(@ID,'" & Replace(Column.OldColumnName, "'", "''") & "','ColumnId')," &
                                              "COLUMNPROPERTY(@ID,'" & Replace(Column.NewColumnName, "'", "''") & "','ColumnId')"
                If Not oTSQL.ExecuteWithRs(TSQL.Server.Target, statement, SQLExecutionError, objReader) Then Throw New Exception(SQLExecutionError)
                objReader.Read()
                ' Not binds tighter than And here, so this reads as (old column id present) And
                ' (new column id NULL). Example: old Nm exists and new Name does not, giving id
                ' and NULL, so the result is True. If both columns exist, or the table is missing,
                ' the result is False.
                Column.Applicable = Not objReader.IsDBNull(0) And objReader.IsDBNull(1)
                objReader.Close()
                NewColumnsToRename.Add(Column)
                AlreadyConfigured.Add(sk)
            Next
            ' The shared list is cleared and refilled from the separate NewColumnsToRename.
            ' Entries survive the Clear, and code holding the settings list sees the deduplicated
            ' contents.
            DetectPotentialColumnRenames.ColumnsToRename.Clear()
            DetectPotentialColumnRenames.ColumnsToRename.AddRange(NewColumnsToRename)
            NewColumnsToRename.Clear()
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
            If oTSQL IsNot Nothing Then
                oTSQL.Disconnect()
                oTSQL = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lets the class switch the Execute flag of the global rename settings without changing the
    ''' other fields.
    ''' </summary>
    Private WriteOnly Property ColumnsToRenameExecute As Boolean
        Set(ByVal Execute As Boolean)
            Dim defaults As DetectPotentialColumnRenamesStructure = GlobalsAndUtilsModule.g_oUserSettings.DetectPotentialColumnRenames
            defaults.Execute = Execute
            Me.DetectPotentialColumnRenames = defaults
        End Set
    End Property
#End Region

#Region "Shared Methods used to do the Process DoWork"

    ''' <summary>
    ''' Derives the run mode from Task, and must run before Process_DoWork because that method
    ''' branches on ChangeSetting. For example, CompareAndSynchronize gives MakeChanges with
    ''' UseScriptsForDB False. ScriptDatabaseAndBuildDatabaseAndCompare gives RptDifferencesOnly
    ''' with UseScriptsForDB True.
    ''' </summary>
    Private Sub SetProcessVariables()
        Select Case Me.Task
            Case ProcessTasks.BuildDatabaseAndCompareAndSynchronize, _
                    ProcessTasks.CompareAndSynchronize, _
                    ProcessTasks.EncryptDatabase, _
                    ProcessTasks.CopyDatabase, _
                    ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndSynchronize
                ChangeSetting = DBOperation.MakeChanges
            Case Else
                ChangeSetting = DBOperation.RptDifferencesOnly
        End Select

        Select Case Me.Task
            Case ProcessTasks.BuildDatabase, _
                 ProcessTasks.BuildDatabaseAndCompare, _
                 ProcessTasks.BuildDatabaseAndCompareAndSynchronize, _
                 ProcessTasks.ScriptDatabaseAndBuildDatabase, _
                 ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompare, _
                 ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndSynchronize, _
                 ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta
                UseScriptsForDB = True
            Case Else
                UseScriptsForDB = False
        End Select

        ' Encryption compares the target database with itself. The source connection settings are
        ' copied from the target, and only module types flagged for encryption are checked.
        ' Routines whose text differs from the requested encrypted form are then rewritten in
        ' place.
        If Me.Task = ProcessTasks.EncryptDatabase Then
            Me.ServerSource = Me.ServerTarget
            Me.dbSource = Me.dbTarget
            Me.PWDSource = Me.PWDTarget
            Me.UseNTAuthenticationSource = Me.UseNTAuthenticationTarget
            Me.UIDSource = Me.UIDTarget

            'Set to true for all operations there is no need to set these operations
            Me.CheckSchemaForDifferencesWithinObjects = True

            'Set all other operations to false text
            Me.CheckForDuplicates = False
            Me.CheckSchemaForAdditionalObjects = False
            Me.CheckSchemaForMissingObjects = False
            Me.CheckForPermissions = False

            'Set to required encrypt options
            Me.CheckUserDefinedFunctions = Me.EncryptFunctions
            Me.CheckStoredProcs = Me.EncryptSPs
            Me.CheckViews = Me.EncryptViews
            Me.CheckTriggers = Me.EncryptTriggers

            'Exclude all other object types
            Me.CheckAggregateFunctions = False
            Me.CheckAssemblies = False
            Me.CheckAsymmetricKeys = False
            Me.CheckCertificates = False
            Me.CheckData = False
            Me.CheckDDLTriggers = False
            Me.CheckDefaults = False
            Me.CheckFullTextCatalogs = False
            Me.CheckLogins = False
            Me.CheckPartitionFunctionsAndSchemes = False
            Me.CheckRules = False
            Me.CheckSchemas = False
            Me.CheckServiceBrokerContracts = False
            Me.CheckServiceBrokerMessageTypes = False
            Me.CheckServiceBrokerQueues = False
            Me.CheckServiceBrokerRemoteServiceBindings = False
            Me.CheckServiceBrokerRoutes = False
            Me.CheckServiceBrokerServices = False
            Me.CheckSymmetricKeys = False
            Me.CheckSynonyms = False
            Me.CheckSequences = False
            Me.CheckTables = False
            Me.CheckUserDefinedDataTypes = False
            Me.CheckUsersAndRoles = False
            Me.CheckXMLSchemaCollections = False


            Me.ExcludeExtendedProperties = True
        End If

    End Sub
    ''' <summary>
    ''' Order matters. Before-change scripts run first, and a failure there returns before any
    ''' comparison or change happens. The main operations run next, then the after-change scripts.
    ''' After-change scripts run whatever the main status was, and their result is merged with it by
    ''' GetOverallProcessStatus.
    ''' </summary>
    Private Function Process_DoWork() As ProcessStatus
        Dim oStatus As ProcessStatus = ProcessStatus.Succeeded, oScriptStatus As ProcessStatus

        mvarShowAllErrors = False
        ' Clears the global retry list so objects queued for retry in an earlier run are not
        ' retried in this one.
        g_oDicRetryChangingObjects.Clear()

        'Chamge settings to encrypt as required
        If Me.ChangeSetting = DBOperation.MakeChanges Then
            If EnableCustomScripts Then

                'Execute rerequisite custom scripts if required
                oStatus = RunCustomScripts(CustomScripts.Before, g_oUserSettings.GetAdhocScripts_TargetDB_BeforeChanges)
                If oStatus = ProcessStatus.Failed Then Return oStatus
            End If
        Else
            'Set to use encryption as text in case present in database (we want to just show the differences
            g_oUserSettings.EncryptFunctions = False
            g_oUserSettings.EncryptSPs = False
            g_oUserSettings.EncryptTriggers = False
            g_oUserSettings.EncryptViews = False
        End If

        'Set the process status
        ProcessAllOperations(oStatus)

        If ChangeSetting = DBOperation.MakeChanges And EnableCustomScripts Then
            'Execute subsequent custom scripts if required
            oScriptStatus = RunCustomScripts(CustomScripts.After, g_oUserSettings.GetAdhocScripts_TargetDB_AfterChanges)

            'Set the process status
            oStatus = GetOverallProcessStatus(oStatus, oScriptStatus)
        End If

        Return oStatus

    End Function

#End Region 'Shared Methods used to do the Process DoWork

    ''' <summary>
    ''' Builds a database name not yet used on the source server. It starts from the lowercased
    ''' target name and appends dbgtmpdb plus the lowest free number from 1 upward. Leading
    ''' characters are cut so the name fits the 128-character identifier limit. Example: target
    ''' Sales with salesdbgtmpdb1 already present gives salesdbgtmpdb2.
    ''' </summary>
    Private Function GetUniqueDBNameForCopyOfTargetDatabase() As String
        Dim strUniqueName As String, strNme As String = String.Empty, colDBNames As New List(Of String)
        Dim objReader As SqlClient.SqlDataReader = Nothing

        If mvarTSQL Is Nothing Then mvarTSQL = New TSQL

        'Change database connection to master if appropriate
        If mvarTSQL.SourceServerEdition = TSQL.ServerEdition.SQLAzure Then
            mvarTSQL.DatabaseCanChange = True
            mvarTSQL.ChangeDatabaseConnection(TSQL.Server.Source, "master")
        End If

        Dim statement As String
        ' Servers at version 8 or lower have no sys.databases, so the older sysdatabases table is
        ' used instead.
        If mvarTSQL.SourceServerVersion <= 8 Then
            statement = "select [name] from master..sysdatabases"
        Else
            statement = "select [name] from sys.databases"
        End If
        mvarTSQL.ExecuteWithRsThrowingAnyErrors(TSQL.Server.Source, statement, objReader)
        While objReader.Read
            ' Names are lowercased and trimmed so the Contains checks below ignore case and
            ' surrounding spaces.
            colDBNames.Add(objReader.Item(0).ToString.ToLowerInvariant.Trim)
        End While
        objReader.Close()

        'Change database connection to source database if appropriate
        If mvarTSQL.SourceServerEdition = TSQL.ServerEdition.SQLAzure Then
            mvarTSQL.ChangeDatabaseConnection(TSQL.Server.Source, g_oUserSettings.dbSource)
            mvarTSQL.DatabaseCanChange = False
        End If

        Dim iStartNumber As Integer = 1, strToCheck As String = dbTarget.Trim.ToLowerInvariant

        strUniqueName = "dbgtmpdb1"
        While (strToCheck & strUniqueName).ToLowerInvariant.Trim.Length > 128
            strToCheck = strToCheck.Substring(1)
        End While
        While colDBNames.Contains((strToCheck & strUniqueName).ToLowerInvariant.Trim)
            iStartNumber += 1
            strUniqueName = "dbgtmpdb" & iStartNumber.ToString

            ' A longer number can push the name past 128 characters again, so trimming is repeated
            ' after each increment.
            While (strToCheck & strUniqueName).ToLowerInvariant.Trim.Length > 128
                strToCheck = strToCheck.Substring(1)
            End While
        End While
        strToCheck &= strUniqueName

        strNme = strToCheck
        Return strNme
    End Function

    ''' <summary>
    ''' Creates a copy of the target database on the source server
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CreateCopyOfTargetDatabase() As String
        Dim DBName As String = GetUniqueDBNameForCopyOfTargetDatabase()

        CreateDatabase(DBName, TSQL.Server.Source, dbTarget, TSQL.Server.Target)

        Return DBName
    End Function

    ''' <summary>
    ''' Creates database on target server (should always be called once after the connection
    ''' to the source server and once after the connection to the target server has been obtained)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateDatabase(ByVal NewDBName As String, ByVal CreationServer As TSQL.Server, ByVal ModelingDBName As String, ByVal ModelingServer As TSQL.Server)

        If mvarTSQL Is Nothing Then mvarTSQL = New TSQL

        CreateDB(NewDBName, CreationServer, ModelingServer)
        ' IIf picks the edition of whichever server receives the new database.
        If IIf(CreationServer = TSQL.Server.Target, mvarTSQL.TargetServerEdition, mvarTSQL.SourceServerEdition) = TSQL.ServerEdition.SQLAzure Then
            mvarTSQL.DatabaseCanChange = True
            mvarTSQL.ChangeDatabaseConnection(CreationServer, NewDBName)
        End If
        CompareAndSetDatabaseCompatibilityLevel(ModelingDBName, NewDBName, ModelingServer, CreationServer)
        SetDatabaseToTrustworthyIfRequired(ModelingDBName, ModelingServer, NewDBName, CreationServer)
        CreateFilesToAssociateWithFileGroupsInDatabase(GetAndAddDatabaseFileGroups(ModelingServer, NewDBName, CreationServer), CreationServer, NewDBName)
        SetDatabaseToSimpleRecovery(NewDBName, CreationServer)
        If IIf(CreationServer = TSQL.Server.Target, mvarTSQL.TargetServerEdition, mvarTSQL.SourceServerEdition) = TSQL.ServerEdition.SQLAzure Then
            mvarTSQL.ChangeDatabaseConnection(CreationServer, IIf(CreationServer = TSQL.Server.Target, g_oUserSettings.dbTarget, g_oUserSettings.dbSource))
            mvarTSQL.DatabaseCanChange = False
        End If
    End Sub

    ''' <summary>
    ''' The mirror of CreateCopyOfTargetDatabase: creates the named database on the target server
    ''' modeled on the source database.
    ''' </summary>
    Private Sub CreateDBCopy(ByVal TargetDatabaseName As String)
        CreateDatabase(TargetDatabaseName, TSQL.Server.Target, dbSource, TSQL.Server.Source)
    End Sub

    ''' <summary>
    ''' The collation comes from db_name() on the modeling server's current connection, that is, the
    ''' database that connection is using. It does not come from a database named by a parameter.
    ''' The value is appended to the CREATE DATABASE statement unquoted.
    ''' </summary>
    Private Sub CreateDB(ByVal NewDBName As String, _
                         ByVal CreationServer As TSQL.Server, _
                         ByVal ModelingServer As TSQL.Server)
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Try
            Dim SQLExecutionError As String = String.Empty, statement As String = "select databasepropertyex(db_name(),'Collation')"
            If Not mvarTSQL.ExecuteWithRs(ModelingServer, statement, SQLExecutionError, objReader) Then Throw New Exception(SQLExecutionError)
            objReader.Read()
            statement = "create database [" & Replace(NewDBName, "]", "]]") & "] collate " & objReader.Item(0)
            objReader.Close()
            If Not mvarTSQL.ExecuteNoRs(CreationServer, statement, SQLExecutionError) Then Throw New Exception(SQLExecutionError)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the compatibility level stored for the named database. If no row matches, Read
    ''' returns False and reading the item throws.
    ''' </summary>
    Private Function GetDatbaseCompatibilityLevel(ByVal dbname As String, ByVal server As TSQL.Server) As Integer
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Try
            Dim SQLExecutionError As String = String.Empty, statement As String
            If IIf(server = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion) <= 8 Then
                statement = "select cmptlevel from master..sysdatabases where name='" & dbname.Replace("'", "''") & "'"
            Else
                statement = "select compatibility_level from sys.databases where name='" & dbname.Replace("'", "''") & "'"
            End If
            If Not mvarTSQL.ExecuteWithRs(server, statement, SQLExecutionError, objReader) Then Throw New Exception(SQLExecutionError)
            objReader.Read()
            Return CType(objReader.Item(0), Integer)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Gives the new database the modeling database's compatibility level, capped at what the
    ''' creation server supports. Example: modeling level 110 on a version 9 server is capped to 90
    ''' and applied through sp_dbcmptlevel. Servers at version 10 and above use ALTER DATABASE SET
    ''' COMPATIBILITY_LEVEL with the level unchanged.
    ''' </summary>
    Private Sub CompareAndSetDatabaseCompatibilityLevel(ByVal ModelingDBName As String, ByVal NewDBName As String, ByVal ModelingServer As TSQL.Server, ByVal CreationServer As TSQL.Server)
        Dim CompatibilityLevel As Integer = GetDatbaseCompatibilityLevel(ModelingDBName, ModelingServer)
        Dim OurCompatibilityLevel As Integer = GetDatbaseCompatibilityLevel(NewDBName, CreationServer)

        'Only need to update if compatibility levels differ
        If OurCompatibilityLevel <> CompatibilityLevel Then

            Dim SQLExecutionError As String = String.Empty, statement As String
            Select Case IIf(CreationServer = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion)
                Case 8
                    If CompatibilityLevel > 80 Then CompatibilityLevel = 80
                    statement = "EXEC dbo.sp_dbcmptlevel @dbname=N'" & Replace(NewDBName, "'", "''") & "', @new_cmptlevel=" & CompatibilityLevel
                Case 9
                    If CompatibilityLevel > 90 Then CompatibilityLevel = 90
                    statement = "EXEC dbo.sp_dbcmptlevel @dbname=N'" & Replace(NewDBName, "'", "''") & "', @new_cmptlevel=" & CompatibilityLevel
                Case Else
                    statement = "ALTER DATABASE [" & Replace(NewDBName, "]", "]]") & "] SET COMPATIBILITY_LEVEL = " & CompatibilityLevel
            End Select

            If Not mvarTSQL.ExecuteNoRs(CreationServer, statement, SQLExecutionError) Then Throw New Exception(SQLExecutionError)
        End If
    End Sub

    ''' <summary>
    ''' Runs only when both servers are version 9 or later, since is_trustworthy_on lives in
    ''' sys.databases. TRUSTWORTHY is turned on only if the modeling database has it on. The ALTER
    ''' result is not checked, so creation continues either way.
    ''' </summary>
    Private Sub SetDatabaseToTrustworthyIfRequired(ByVal ModelingDBNname As String, ByVal ModelingServer As TSQL.Server, ByVal NewDBame As String, ByVal CreationServer As TSQL.Server)
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Try
            If mvarTSQL.SourceServerVersion >= 9 And mvarTSQL.TargetServerVersion >= 9 Then
                Dim SQLExecutionError As String = String.Empty, statement As String = "select is_trustworthy_on from sys.databases where name='" & Replace(ModelingDBNname, "'", "''") & "'"
                If Not mvarTSQL.ExecuteWithRs(ModelingServer, statement, SQLExecutionError, objReader) Then Throw New Exception(SQLExecutionError)
                objReader.Read()
                If CType(objReader.Item(0), Boolean) Then
                    statement = "ALTER DATABASE [" & Replace(NewDBame, "]", "]]") & "] SET TRUSTWORTHY ON"
                    mvarTSQL.ExecuteNoRs(CreationServer, statement, SQLExecutionError)
                End If
                objReader.Close()
            End If
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Copies every non-PRIMARY filegroup from the modeling server into the new database and
    ''' returns them for file creation. The whole step is skipped when the target server is Azure,
    ''' whichever server is creating the database. On version 8 or lower, the type column is NULL
    ''' and becomes an empty string.
    ''' </summary>
    Private Function GetAndAddDatabaseFileGroups(ByVal ModelingServer As TSQL.Server, ByVal NewDBame As String, ByVal CreationServer As TSQL.Server) As List(Of DBFileGroup)
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Try
            Dim lstFileGroups As New List(Of DBFileGroup), SQLExecutionError As String = String.Empty, oFileGroup As DBFileGroup
            If mvarTSQL.TargetServerEdition <> TSQL.ServerEdition.SQLAzure Then
                Dim statement As String
                If IIf(ModelingServer = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion) <= 8 Then
                    statement = "select groupname,null from sysfilegroups where groupname<>'PRIMARY'"
                Else
                    statement = "select name,type from sys.filegroups where name<>'PRIMARY'"
                End If
                If Not mvarTSQL.ExecuteWithRs(ModelingServer, statement, SQLExecutionError, objReader) Then Throw New Exception(SQLExecutionError)
                While objReader.Read
                    oFileGroup.name = CStr(objReader(0))
                    If objReader.IsDBNull(1) Then
                        oFileGroup.type = String.Empty
                    Else
                        oFileGroup.type = CStr(objReader(1))
                    End If
                    statement = "alter database [" & Replace(NewDBame, "]", "]]") & "] add filegroup [" & Replace(oFileGroup.name, "]", "]]") & "]"
                    ' FILESTREAM is added only for FD filegroups and only when the creation server
                    ' is version 10 or later. Otherwise the group is created as an ordinary
                    ' filegroup.
                    If oFileGroup.type = "FD" And IIf(CreationServer = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion) >= 10 Then statement &= " CONTAINS FILESTREAM"
                    If Not mvarTSQL.ExecuteNoRs(CreationServer, statement, SQLExecutionError) Then Throw New Exception(SQLExecutionError)
                    lstFileGroups.Add(oFileGroup)
                End While
                objReader.Close()
            End If

            Return lstFileGroups

        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try
    End Function

    Private _colDifferences As Microsoft.VisualBasic.Collection

    Private mvarSQLDeltaFileSize As Long

End Class
