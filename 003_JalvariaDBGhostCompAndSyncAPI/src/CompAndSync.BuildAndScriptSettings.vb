' Exposes CompAndSync's build, script and comparison settings as properties that read and write
' the matching members of g_oUserSettings, so every other part of the class that reads that object
' sees the same values. It also offers helpers to register or clear ad hoc scripts and tables to
' compare, and to stop, disconnect and dispose the run. Progress events from mvarAddDropChange and
' mvarCompareDatabases are turned into calls to ReportCompAndSyncProgressAndRaiseEvent, so callers
' get one stream of progress. Two query helpers run T-SQL through mvarTSQL on the source and
' target servers to check whether an object or role exists.
Imports Jalvaria.DBGhost.Features
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Xml.Serialization
Imports Jalvaria.DBGhost.Common
Imports System.Reflection

Partial Public Class CompAndSync
#Region "Member Variables"
    '****************************************************************
    'MEMBER VARIABLES
    '****************************************************************


#End Region

#Region "Public Properties"
    '****************************************************************
    'PROPERTIES
    '****************************************************************
    Private Property UseScriptsForDB() As Boolean
        Get
            ' Private, so only code inside CompAndSync can switch between script-based and
            ' database-based handling; the value lives in g_oUserSettings rather than in a field
            ' here.
            Return g_oUserSettings.UseScriptsForDB
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.UseScriptsForDB = value
        End Set
    End Property

    ''' <summary>
    ''' The Encrypt* properties are plain pass-throughs with no validation, so a change made here is
    ''' what any later reader of g_oUserSettings sees.
    ''' </summary>
    Public Property EncryptTriggers As Boolean
        Get
            Return g_oUserSettings.EncryptTriggers
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.EncryptTriggers = value
        End Set
    End Property


    Public Property EncryptFunctions As Boolean
        Get
            Return g_oUserSettings.EncryptFunctions
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.EncryptFunctions = value
        End Set
    End Property

    Public Property EncryptViews As Boolean
        Get
            Return g_oUserSettings.EncryptViews
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.EncryptViews = value
        End Set
    End Property

    Public Property EncryptSPs As Boolean
        Get
            Return g_oUserSettings.EncryptSPs
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.EncryptSPs = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in g_oUserSettings for the build steps to read; this property only records the flag
    ''' and does not stop anything itself.
    ''' </summary>
    Public Property StopProcessingOnBuildFailure As Boolean
        Get
            Return g_oUserSettings.StopProcessingOnBuildFailure
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.StopProcessingOnBuildFailure = value
        End Set
    End Property

    ''' <summary>
    ''' read only
    ''' </summary>
    Public ReadOnly Property DataComparisonScenario As CompAndSync.DBGDataComparisonScenarios
        Get
            ' Read-only here, so the scenario is set elsewhere; CType turns the stored value into
            ' the CompAndSync enum and throws InvalidCastException if the stored value cannot be
            ' converted.
            Return CType(g_oUserSettings.DataComparisonScenario, CompAndSync.DBGDataComparisonScenarios)
        End Get
    End Property

    ''' <summary>
    ''' The getter hands back whatever list g_oUserSettings holds and the setter stores the caller's
    ''' list as given, with no null check, so a Nothing list is accepted here.
    ''' </summary>
    Public Property BeforeBuildScripts As List(Of String)
        Get
            Return g_oUserSettings.BeforeBuildScripts
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.BeforeBuildScripts = value
        End Set
    End Property

    Public Property AfterBuildScripts As List(Of String)
        Get
            Return g_oUserSettings.AfterBuildScripts
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.AfterBuildScripts = value
        End Set
    End Property

    ''' <summary>
    ''' Same pass-through pattern as the build script lists, applied to scripts run against the
    ''' target before and after the changes.
    ''' </summary>
    Public Property CustomScriptsBeforeChanges As List(Of String)
        Get
            Return g_oUserSettings.CustomScriptsBeforeChanges
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.CustomScriptsBeforeChanges = value
        End Set
    End Property

    Public Property CustomScriptsAfterChanges As List(Of String)
        Get
            Return g_oUserSettings.CustomScriptsAfterChanges
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.CustomScriptsAfterChanges = value
        End Set
    End Property


    ''' <summary>
    ''' addadhocscript_targetdb_BeforeChanges
    ''' </summary>
    Public Sub AddAdhocScript_TargetDB_BeforeChanges(ByRef sItem As String)
        ' sItem is passed ByRef but this method neither reads nor changes it beyond handing it on
        ' to g_oUserSettings.
        g_oUserSettings.AddAdhocScript_TargetDB_BeforeChanges(sItem)
    End Sub


    ''' <summary>
    ''' addadhocscript_targetdb_afterchanges
    ''' </summary>
    Public Sub AddAdhocScript_TargetDB_AfterChanges(ByRef sItem As String)
        g_oUserSettings.AddAdhocScript_TargetDB_AfterChanges(sItem)
    End Sub


    ''' <summary>
    ''' stopprocess
    ''' </summary>
    Public Sub StopProcess()
        ' Sets two separate stop flags, mvarContinue in this class and StopProcessing in
        ' g_oUserSettings, so code checking either one sees the request; nothing is interrupted
        ' directly, and work stops only where those flags are checked.
        mvarContinue = False
        g_oUserSettings.StopProcessing = True
    End Sub


    ''' <summary>
    ''' clearadhocscriptscollection_targetdb_afterchanges
    ''' </summary>
    Public Sub ClearAdhocScriptsCollection_TargetDB_AfterChanges()
        ' Clears only the after-changes list; the before-changes list has its own method below.
        g_oUserSettings.ClearAdhocScriptsCollection_TargetDB_AfterChanges()
    End Sub

    ''' <summary>
    ''' clearadhocscriptscollection_targetdb_beforechanges
    ''' </summary>
    Public Sub ClearAdhocScriptsCollection_TargetDB_BeforeChanges()
        g_oUserSettings.ClearAdhocScriptsCollection_TargetDB_BeforeChanges()
    End Sub

    ''' <summary>
    ''' disconnect
    ''' </summary>
    Public Sub Disconnect()
        ' On Error Resume Next lets the remaining objects disconnect even if an earlier Disconnect
        ' throws, and the Nothing checks let this run before the objects exist or more than once.
        On Error Resume Next
        If Not mvarTSQL Is Nothing Then
            mvarTSQL.Disconnect()
        End If
        If Not mvarCompareDatabases Is Nothing Then
            mvarCompareDatabases.Disconnect()
        End If
        If Not mvarAddDropChange Is Nothing Then
            mvarAddDropChange.Disconnect()
        End If
        ' g_oCompareDatabases is disconnected separately from mvarCompareDatabases, so both
        ' comparison objects release their connections.
        If Not g_oCompareDatabases Is Nothing Then
            g_oCompareDatabases.Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' dispose
    ''' </summary>
    Public Sub Dispose()
        ' Connections are closed before temporary directories are removed.
        Me.Disconnect()
        CleanTempDirs()
    End Sub
#End Region

    Private Sub oAddDropChange_AppRoleRequiresPassword(ByRef sPWD As String, ByRef RoleName As String) Handles mvarAddDropChange.AppRoleRequiresPassword
        ' The parameters are ByRef, so a handler of AppRoleRequiresPassword can fill in sPWD and
        ' the value flows back through this handler to mvarAddDropChange.
        RaiseEvent AppRoleRequiresPassword(sPWD, RoleName)
    End Sub


    ''' <summary>
    ''' Runs once for each row statement mvarAddDropChange executes; it picks the counters for the
    ''' current operation and forwards them as a row-by-row progress report.
    ''' </summary>
    Private Sub oAddDropChange_DataStatementExecuting(ByRef Operation As AddDropOrChange.DataOperation) Handles mvarAddDropChange.DataStatementExecuting
        'just processed a row
        'need to elevate it to the primary process
        Dim sMessage As String
        Dim CurrentOperation As OperationType
        Dim nCurrentCount As Long
        Dim nTotal As Long

        If Operation = AddDropOrChange.DataOperation.Inserting Then
            ' Inserts count rows written one at a time plus rows bulk copied: for example, 40 from
            ' RowsInserted and 60 from BCP_RowsCopied against a RowsToInsert of 200 gives
            ' "Inserted row 100 of 200".
            sMessage = "Inserted row " & g_oUserSettings.RowsInserted + mvarAddDropChange.BCP_RowsCopied & " of " & g_oUserSettings.RowsToInsert
            CurrentOperation = OperationType.DataCreate_RowByRow
            nCurrentCount = g_oUserSettings.RowsInserted + mvarAddDropChange.BCP_RowsCopied
            nTotal = g_oUserSettings.RowsToInsert
        ElseIf Operation = AddDropOrChange.DataOperation.Deleting Then
            ' Deletes use only RowsDeleted, with no bulk-copy part.
            sMessage = "Deleted row " & g_oUserSettings.RowsDeleted & " of " & g_oUserSettings.RowsToDelete
            CurrentOperation = OperationType.DataDrop_RowByRow
            nCurrentCount = g_oUserSettings.RowsDeleted
            nTotal = g_oUserSettings.RowsToDelete
        Else
            sMessage = "Updated row " & g_oUserSettings.RowsUpdated & " of " & g_oUserSettings.RowsToUpdate
            CurrentOperation = OperationType.DataDiffer_RowByRow
            nCurrentCount = g_oUserSettings.RowsUpdated
            nTotal = g_oUserSettings.RowsToUpdate
        End If

        ' The operation type is the row-level one chosen above, but the process name comes from
        ' mvarCurrentOperation; CInt throws OverflowException if either Long count is above
        ' Integer.MaxValue.
        ReportCompAndSyncProgressAndRaiseEvent(CurrentOperation, ProcessStatus.Executing, CInt(nCurrentCount), CInt(nTotal), sMessage, Nothing, String.Empty, GetProcessName(mvarCurrentOperation), String.Empty)

    End Sub

    ''' <summary>
    ''' Comparison progress is reported under mvarCurrentOperation, with the comparer's message and
    ''' counts passed through unchanged.
    ''' </summary>
    Private Sub oCompare_CompareStatus(ByVal Message As String, ByVal CurrentCount As Integer, ByVal TotalCount As Integer) Handles mvarCompareDatabases.CompareStatus
        'only processing the master
        ReportCompAndSyncProgressAndRaiseEvent(Me.mvarCurrentOperation, ProcessStatus.Executing, CurrentCount, TotalCount, Message, Nothing, String.Empty, GetProcessName(mvarCurrentOperation), String.Empty)
    End Sub

    ''' <summary>
    ''' From here on, the script and location settings forward to g_oUserSettings in the same way,
    ''' with no checks of their own.
    ''' </summary>
    Public Property DynamicallyAssignNewDBName As Boolean
        Get
            Return g_oUserSettings.DynamicallyAssignNewDBName
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.DynamicallyAssignNewDBName = value
        End Set
    End Property

    Public Property CurrentSelectionsFileName As String
        Get
            Return g_oUserSettings.CurrentSelectionsFileName
        End Get
        Set(ByVal value As String)
            g_oUserSettings.CurrentSelectionsFileName = value
        End Set
    End Property

    Public Property DeriveRootDirectoryFromSettingsFileLocation As Boolean
        Get
            Return g_oUserSettings.DeriveRootDirectoryFromSettingsFileLocation
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.DeriveRootDirectoryFromSettingsFileLocation = value
        End Set
    End Property

    Public Property RecurseObjectFolders As Boolean
        Get
            Return g_oUserSettings.RecurseObjectFolders
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.RecurseObjectFolders = value
        End Set
    End Property

    Public Property LogMissingBuildFolderWarnings As Boolean
        Get
            Return g_oUserSettings.LogMissingBuildFolderWarnings
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.LogMissingBuildFolderWarnings = value
        End Set
    End Property

    Public Property UserLocations As String
        Get
            Return g_oUserSettings.UserLocations
        End Get
        Set(ByVal value As String)
            g_oUserSettings.UserLocations = value
        End Set
    End Property

    ''' <summary>
    ''' The public name differs from the stored member: this reads and writes
    ''' g_oUserSettings.CaptureBuildSQLFile.
    ''' </summary>
    Public Property BuildSQLFileName As String
        Get
            Return g_oUserSettings.CaptureBuildSQLFile
        End Get
        Set(ByVal value As String)
            g_oUserSettings.CaptureBuildSQLFile = value
        End Set
    End Property

    Public Property EnableCustomScripts As Boolean
        Get
            Return g_oUserSettings.EnableCustomScripts
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.EnableCustomScripts = value
        End Set
    End Property

    ''' <summary>
    ''' Each Scripts* list holds the script entries for one kind of database object, stored in
    ''' g_oUserSettings; the getter returns the stored list and the setter replaces it.
    ''' </summary>
    Public Property ScriptsPartitionFunctionsAndSchemes As List(Of String)
        Get
            Return g_oUserSettings.ScriptsPartitionFunctionsAndSchemes
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsPartitionFunctionsAndSchemes = value
        End Set
    End Property

    ''' <summary>
    ''' The only Scripts* setting that holds a single string rather than a list.
    ''' </summary>
    Public Property ScriptsDropCreateDatabaseScript As String
        Get
            Return g_oUserSettings.ScriptsDropCreateDatabaseScript
        End Get
        Set(ByVal value As String)
            g_oUserSettings.ScriptsDropCreateDatabaseScript = value
        End Set
    End Property

    Public Property ScriptsLogins As List(Of String)
        Get
            Return g_oUserSettings.ScriptsLogins
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsLogins = value
        End Set
    End Property

    Public Property ScriptsUsersAndRoles As List(Of String)
        Get
            Return g_oUserSettings.ScriptsUsersAndRoles
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsUsersAndRoles = value
        End Set
    End Property

    Public Property ScriptsFullTextCatalogs As List(Of String)
        Get
            Return g_oUserSettings.ScriptsFullTextCatalogs
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsFullTextCatalogs = value
        End Set
    End Property

    Public Property ScriptsDefaults As List(Of String)
        Get
            Return g_oUserSettings.ScriptsDefaults
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsDefaults = value
        End Set
    End Property

    Public Property ScriptsRules As List(Of String)
        Get
            Return g_oUserSettings.ScriptsRules
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsRules = value
        End Set
    End Property

    Public Property ScriptsUserDefinedDataTypes As List(Of String)
        Get
            Return g_oUserSettings.ScriptsUserDefinedDataTypes
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsUserDefinedDataTypes = value
        End Set
    End Property

    Public Property ScriptsTables As List(Of String)
        Get
            Return g_oUserSettings.ScriptsTables
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsTables = value
        End Set
    End Property

    Public Property ScriptsViews As List(Of String)
        Get
            Return g_oUserSettings.ScriptsViews
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsViews = value
        End Set
    End Property

    Public Property ScriptsUserDefinedFunctions As List(Of String)
        Get
            Return g_oUserSettings.ScriptsUserDefinedFunctions
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsUserDefinedFunctions = value
        End Set
    End Property

    ''' <summary>
    ''' Public name ScriptsStoredProcedures maps to the stored member ScriptsStoredProcs.
    ''' </summary>
    Public Property ScriptsStoredProcedures As List(Of String)
        Get
            Return g_oUserSettings.ScriptsStoredProcs
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsStoredProcs = value
        End Set
    End Property

    Public Property ScriptsTriggers As List(Of String)
        Get
            Return g_oUserSettings.ScriptsTriggers
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsTriggers = value
        End Set
    End Property

    Public Property ScriptsSequences As List(Of String)
        Get
            Return g_oUserSettings.ScriptsSequences
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsSequences = value
        End Set
    End Property

    Public Property ScriptsSynonyms As List(Of String)
        Get
            Return g_oUserSettings.ScriptsSynonyms
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsSynonyms = value
        End Set
    End Property

    Public Property ScriptsSymmetricKeys As List(Of String)
        Get
            Return g_oUserSettings.ScriptsSymmetricKeys
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsSymmetricKeys = value
        End Set
    End Property


    ''' <summary>
    ''' Public name ScriptsStaticData maps to the stored member ScriptsData.
    ''' </summary>
    Public Property ScriptsStaticData As List(Of String)
        Get
            Return g_oUserSettings.ScriptsData
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsData = value
        End Set
    End Property

    Public Property ScriptsXMLSchemaCollections As List(Of String)
        Get
            Return g_oUserSettings.ScriptsXMLSchemaCollections
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsXMLSchemaCollections = value
        End Set
    End Property

    Public Property ScriptsAsymmetricKeys As List(Of String)
        Get
            Return g_oUserSettings.ScriptsAsymmetricKeys
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsAsymmetricKeys = value
        End Set
    End Property

    Public Property ScriptsCertificates As List(Of String)
        Get
            Return g_oUserSettings.ScriptsCertificates
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsCertificates = value
        End Set
    End Property


    Public Property ScriptsAggregateFunctions As List(Of String)
        Get
            Return g_oUserSettings.ScriptsAggregateFunctions
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsAggregateFunctions = value
        End Set
    End Property

    Public Property ScriptsAssemblies As List(Of String)
        Get
            Return g_oUserSettings.ScriptsAssemblies
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsAssemblies = value
        End Set
    End Property

    Public Property ScriptsSchemas As List(Of String)
        Get
            Return g_oUserSettings.ScriptsSchemas
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsSchemas = value
        End Set
    End Property

    Public Property ScriptsServiceBrokerQueues As List(Of String)
        Get
            Return g_oUserSettings.ScriptsServiceBrokerQueues
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsServiceBrokerQueues = value
        End Set
    End Property

    Public Property ScriptsDDLTriggers As List(Of String)
        Get
            Return g_oUserSettings.ScriptsDDLTriggers
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsDDLTriggers = value
        End Set
    End Property

    Public Property ScriptsServiceBrokerContracts As List(Of String)
        Get
            Return g_oUserSettings.ScriptsServiceBrokerContracts
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsServiceBrokerContracts = value
        End Set
    End Property

    Public Property ScriptsServiceBrokerMessageTypes As List(Of String)
        Get
            Return g_oUserSettings.ScriptsServiceBrokerMessageTypes
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsServiceBrokerMessageTypes = value
        End Set
    End Property

    Public Property ScriptsServiceBrokerRoutes As List(Of String)
        Get
            Return g_oUserSettings.ScriptsServiceBrokerRoutes
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsServiceBrokerRoutes = value
        End Set
    End Property

    Public Property ScriptsServiceBrokerServices As List(Of String)
        Get
            Return g_oUserSettings.ScriptsServiceBrokerServices
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsServiceBrokerServices = value
        End Set
    End Property

    Public Property ScriptsServiceBrokerRemoteServiceBindings As List(Of String)
        Get
            Return g_oUserSettings.ScriptsServiceBrokerRemoteServiceBindings
        End Get
        Set(ByVal value As List(Of String))
            g_oUserSettings.ScriptsServiceBrokerRemoteServiceBindings = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, so callers can see the temporary settings file path but cannot set it here.
    ''' </summary>
    Public ReadOnly Property TempSettingsFile As String
        Get
            Return g_oUserSettings.TempSettingsFile
        End Get
    End Property

    ''' <summary>
    ''' Public name ScriptsRootDirectory maps to the stored member ScriptsRootDir.
    ''' </summary>
    Public Property ScriptsRootDirectory As String
        Get
            Return g_oUserSettings.ScriptsRootDir
        End Get
        Set(value As String)
            g_oUserSettings.ScriptsRootDir = value
        End Set
    End Property


    ''' <summary>
    ''' cleartablestocompare
    ''' </summary>
    Public Sub ClearTablesToCompareCollection()
        ' Empties the list of tables to compare, for example before AddTableToCompare rebuilds it.
        g_oUserSettings.ClearTablesToCompareCollection()
    End Sub
    ''' <summary>
    ''' addtabletocompare
    ''' </summary>
    Public Sub AddTableToCompare(ByVal sItem As String)
        ' Hands the name on unchanged, so any check for an empty or duplicate name happens in
        ' g_oUserSettings, if anywhere.
        g_oUserSettings.AddTableToCompare(sItem)
    End Sub
    ''' <summary>
    ''' adddatatabletocompare
    ''' </summary>
    Public Sub AddDataTableToCompare(ByVal sItem As String, ByVal checkforAdditionalRows As Boolean, ByVal checkforDifferencesWithinRows As Boolean, ByVal checkforMissingRows As Boolean, ByVal DisableForeignKeys As Boolean, ByVal IgnoreIdentityColumn As Boolean, ByVal FilterWhereClause As String, ByVal FireTriggers As Boolean, ByVal SuppliedColumnList() As String, ByVal RuleForMissingColumnsOnInsert As String)
        'convert string to enum
        Dim enumRuleForMissingColumnsOnInsert As CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert
        ' The rule arrives as text and is matched against the enum member names: "UseSourceValue"
        ' maps to UseSourceValue, while any unrecognised text, including an empty string, reaches
        ' Case Else.
        Select Case RuleForMissingColumnsOnInsert
            Case CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.ExcludeFromStatement.ToString
                enumRuleForMissingColumnsOnInsert = CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.ExcludeFromStatement
            Case CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue.ToString
                enumRuleForMissingColumnsOnInsert = CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue
            Case Else
                ' Throwing here means nothing is added to g_oUserSettings when the rule is not
                ' recognised.
                Throw New Exception("Unknown Rule For Missing Columns On Insert - " & RuleForMissingColumnsOnInsert)
        End Select
        g_oUserSettings.AddDataTableToCompare(sItem, checkforAdditionalRows, checkforDifferencesWithinRows, checkforMissingRows, DisableForeignKeys, IgnoreIdentityColumn, FilterWhereClause, FireTriggers, SuppliedColumnList, enumRuleForMissingColumnsOnInsert)
    End Sub

    ''' <summary>
    ''' doesobjectexistinbothdatabases
    ''' </summary>
    Public Function DoesObjectExistInBothDatabases(ByVal FullObjectName As String) As Boolean
        ' object_id returns NULL for a missing object and isnull turns that into 0; single quotes
        ' are doubled so a name like dbo.O'Hara becomes the literal 'dbo.O''Hara'.
        Dim sSQL As String = "select isnull(object_id('" & Replace(FullObjectName, "'", "''") & "'),0)"
        Dim bResult As Boolean
        Dim rs As SqlDataReader = Nothing
        Dim sError As String = String.Empty
        Try
            ' The source is queried first; if the query fails, its error text is thrown as an
            ' exception.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sError, rs) Then
                Throw New Exception(sError)
            End If
            rs.Read()
            ' A result of 0 means the object is missing from the source, so the target is never
            ' queried and bResult keeps its default of False.
            If rs(0) > 0 Then
                ' The source reader is closed before rs is reused for the target query, because
                ' the same variable receives the new reader.
                rs.Close()
                If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sError, rs) Then
                    Throw New Exception(sError)
                End If
                rs.Read()
                ' True only when the object was found on both servers.
                bResult = rs(0) > 0
            End If
        Finally
            ' Whichever reader is still open is closed here, even when an exception was thrown.
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
        End Try
        Return bResult
    End Function


    ''' <summary>
    ''' isrole
    ''' </summary>
    Public Function IsRole(ByVal RoleName As String) As Boolean
        ' Square brackets are removed and quotes doubled before the name is passed to sp_helprole:
        ' for example, "[db_owner]" becomes sp_helprole 'db_owner'.
        Dim sSQL As String = "sp_helprole '" & RoleName.Replace("[", "").Replace("]", "").Replace("'", "''") & "'"
        Dim bResult As Boolean
        Dim rs As SqlDataReader = Nothing
        Dim rs2 As SqlDataReader = Nothing
        Dim sError As String = String.Empty
        Try
            ' The non-short-circuit And runs both calls every time, so the target is queried even
            ' when the source call succeeds; the result is False only when ExecuteWithRs reports
            ' failure on both servers, and the second call overwrites sError.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sSQL, sError, rs) And Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sError, rs2) Then
                'both failed
                bResult = False
            Else
                bResult = True
            End If
        Finally
            ' Both readers may be open here, so each is closed separately.
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
            If Not rs2 Is Nothing Then
                If Not rs2.IsClosed Then
                    rs2.Close()
                End If
            End If
        End Try
        Return bResult
    End Function


End Class
