' Exposes the comparison and synchronization options of CompAndSync as public properties, most of
' which read and write the settings object g_oUserSettings that the constructor creates after a
' licence check, so that object has to exist before those properties are touched. A few members
' keep state elsewhere: console output lives in g_ConsoleOutput and DoingDeltaForPackagerPlus is a
' plain field. Private helpers use the settings during a run. DataComparisonScenarioSet decides
' how row data will be compared and reports that choice. CheckCaseSensitivity queries both servers
' to warn when a case-sensitive source meets a case-insensitive target. GetLowestDBCompatibility
' keeps the lower of the two server major versions.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Xml.XPath
Imports Jalvaria.DBGhost.Common

Partial Public Class CompAndSync

#Region " Constructors and Destructor "
    ''' <summary>
    ''' Checks the API licence feature first. On failure it throws LicenseFeatureException before
    ''' g_oUserSettings is assigned, so no settings object is created by that call. Otherwise a
    ''' fresh clsUserSettings backs the settings properties below.
    ''' </summary>
    Public Sub New()
        If Not Jalvaria.DBGhost.Features.Allowed.API Then _
            Throw New Jalvaria.DBGhost.Features.LicenseFeatureException("CompAndSyncAPI: There does not appear to be a licence for this API.")

        g_oUserSettings = New clsUserSettings()
    End Sub
#End Region

#Region " Core External Methods "

#Region " Methods "


    ''' <summary>
    ''' Tests the target by opening a TSQL connection for TSQL.Server.Target and disconnecting at
    ''' once. Any exception from either step makes it return False with the exception text in
    ''' Message. On success Message keeps whatever the caller passed, so callers should read it only
    ''' when the result is False.
    ''' </summary>
    Public Function IsTargetAccessible(ByRef Message As String) As Boolean
        Try
            ' The result is set to True before the connection attempt, so only a thrown exception
            ' can turn it to False.
            IsTargetAccessible = True
            Dim oTest As TSQL
            oTest = New TSQL(TSQL.Server.Target)
            ' Disconnect is reached only when the constructor succeeded. The connection serves
            ' only as a test and is released straight away.
            oTest.Disconnect()
        Catch ex As Exception
            Message = ex.Message
            IsTargetAccessible = False
        End Try
    End Function

#End Region

#Region " Common User Settings "

    ''' <summary>
    ''' Plain pass-through to g_oUserSettings, like the other settings properties that follow. The
    ''' setter does no validation, so any value is stored exactly as given.
    ''' </summary>
    Public Property DoNotDropTables() As Boolean
        Get
            Return g_oUserSettings.DoNotDropTables
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.DoNotDropTables = value
        End Set
    End Property

    Public Property DoNotDropColumns() As Boolean
        Get
            Return g_oUserSettings.DoNotDropColumns
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.DoNotDropColumns = value
        End Set
    End Property

    ''' <summary>
    ''' Kept on this instance as a public field rather than in g_oUserSettings, so it is not part of
    ''' the settings object the other properties share.
    ''' </summary>
    Public DoingDeltaForPackagerPlus As Boolean = False

#Region " TARGET/SOURCE RELATED ONLY..."

#Region " SQL Server 'Target'"
    Public Property ServerTarget() As String
        Get
            Return g_oUserSettings.ServerTarget
        End Get
        Set(ByVal value As String)
            g_oUserSettings.ServerTarget = value
        End Set
    End Property

    Public Property UseNTAuthenticationTarget() As Boolean
        Get
            Return g_oUserSettings.UseNTAuthenticationTarget
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.UseNTAuthenticationTarget = value
        End Set
    End Property

    Public Property UIDTarget() As String
        Get
            Return g_oUserSettings.UIDTarget
        End Get
        Set(ByVal value As String)
            g_oUserSettings.UIDTarget = value
        End Set
    End Property

    Public Property PWDTarget() As String
        Get
            Return g_oUserSettings.PWDTarget
        End Get
        Set(ByVal value As String)
            g_oUserSettings.PWDTarget = value
        End Set
    End Property

    Public Property dbTarget() As String
        Get
            Return g_oUserSettings.dbTarget
        End Get
        Set(ByVal value As String)
            g_oUserSettings.dbTarget = value
        End Set
    End Property
#End Region

#Region " SQL Server 'Source'"
    ''' <summary>
    ''' The source connection values mirror the target group above and are likewise stored only in
    ''' g_oUserSettings.
    ''' </summary>
    Public Property ServerSource() As String
        Get
            Return g_oUserSettings.ServerSource
        End Get
        Set(ByVal value As String)
            g_oUserSettings.ServerSource = value
        End Set
    End Property

    Public Property UseNTAuthenticationSource() As Boolean
        Get
            Return g_oUserSettings.UseNTAuthenticationSource
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.UseNTAuthenticationSource = value
        End Set
    End Property

    Public Property UIDSource() As String
        Get
            Return g_oUserSettings.UIDSource
        End Get
        Set(ByVal value As String)
            g_oUserSettings.UIDSource = value
        End Set
    End Property

    Public Property PWDSource() As String
        Get
            Return g_oUserSettings.PWDSource
        End Get
        Set(ByVal value As String)
            g_oUserSettings.PWDSource = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of the table list held by g_oUserSettings. There is no setter, so callers
    ''' cannot replace the list through this property.
    ''' </summary>
    Public ReadOnly Property GetTablesToCompare() As List(Of String)
        Get
            Return g_oUserSettings.GetTablesToCompare
        End Get
    End Property

    ''' <summary>
    ''' Reads the user-supplied table list from the CheckFor section of the data comparison options.
    ''' Its items are DataComparisonOptionsForTables entries rather than the plain table names that
    ''' GetTablesToCompare returns.
    ''' </summary>
    Public ReadOnly Property GetDataTablesToCompare() As List(Of Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.DataComparisonOptionsForTables)
        Get
            With g_oUserSettings
                Return .DataCompareOptions.CheckFor.UserSuppliedTableList
            End With
        End Get
    End Property

    Public Property dbSource() As String
        Get
            Return g_oUserSettings.dbSource
        End Get
        Set(ByVal value As String)
            g_oUserSettings.dbSource = value
        End Set
    End Property

#End Region

#End Region

#Region " Common Options "

    ''' <summary>
    ''' Private, so callers cannot set it through this class. CheckCaseSensitivity reads it and
    ''' queries the servers only when it equals DBOperation.MakeChanges.
    ''' </summary>
    Private Property ChangeSetting() As Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.DBOperation
        Get
            Return g_oUserSettings.ChangeSetting
        End Get
        Set(value As Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.DBOperation)
            g_oUserSettings.ChangeSetting = value
        End Set
    End Property

    ''' <summary>
    ''' Gates DataComparisonScenarioSet: when this is False, no data comparison scenario is chosen
    ''' or reported.
    ''' </summary>
    Public Property CheckData() As Boolean
        Get
            Return g_oUserSettings.CheckData
        End Get
        Set(value As Boolean)
            g_oUserSettings.CheckData = value
        End Set
    End Property

#End Region

#Region " Sourcesafe Config "
    Public Property SSUserName() As String
        Get
            Return g_oUserSettings.SSUserName
        End Get
        Set(ByVal value As String)
            g_oUserSettings.SSUserName = value
        End Set
    End Property

    Public Property SSDatabaseINI() As String
        Get
            Return g_oUserSettings.SSDatabaseINI
        End Get
        Set(ByVal value As String)
            g_oUserSettings.SSDatabaseINI = value
        End Set
    End Property

    Public Property SSPassword() As String
        Get
            Return g_oUserSettings.SSPassword
        End Get
        Set(ByVal value As String)
            g_oUserSettings.SSPassword = value
        End Set
    End Property
#End Region

#Region " Console Utilty Related Options "
    ''' <summary>
    ''' Unlike the neighbouring properties, this one reads and writes g_ConsoleOutput, not
    ''' g_oUserSettings.
    ''' </summary>
    Public Property WithConsoleOutput() As Boolean
        Get
            Return g_ConsoleOutput
        End Get
        Set(ByVal value As Boolean)
            g_ConsoleOutput = value
        End Set
    End Property
    Public Property SQLCreate() As Boolean
        Get
            Return g_oUserSettings.SQLCreate
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.SQLCreate = value
        End Set
    End Property
    Public Property SQLCreateFile() As String
        Get
            Return g_oUserSettings.SQLCreateFile
        End Get
        Set(value As String)
            g_oUserSettings.SQLCreateFile = value
        End Set
    End Property
    ''' <summary>
    ''' Computed on every read by passing the stored SQLCreateFile and CurrentSelectionsFileName to
    ''' FileUtils.ResolveOutputFilePath. Nothing is cached, so a later change to either value
    ''' changes the result.
    ''' </summary>
    Public ReadOnly Property ResolvedSQLCreateFile() As String
        Get
            Return FileUtils.ResolveOutputFilePath(SQLCreateFile, CurrentSelectionsFileName)
        End Get
    End Property
#End Region

#Region " Object/Data Filters "
    Public Property ObjectFilter() As String
        Get
            Return g_oUserSettings.ObjectFilter
        End Get
        Set(ByVal value As String)
            g_oUserSettings.ObjectFilter = value
        End Set
    End Property
    Public Property DataTableFilter() As String
        Get
            Return g_oUserSettings.DataTableFilter
        End Get
        Set(value As String)
            g_oUserSettings.DataTableFilter = value
        End Set
    End Property
#End Region

#Region " Delta file enconding "
    ''' <summary>
    ''' Stored as an Encoding object. The setter does no checking, so whatever the caller supplies,
    ''' including Nothing, is kept as is.
    ''' </summary>
    Public Property DeltaFileEncoding() As Text.Encoding
        Get
            Return g_oUserSettings.DeltaFileEncoding
        End Get
        Set(ByVal value As Text.Encoding)
            g_oUserSettings.DeltaFileEncoding = value
        End Set
    End Property
#End Region

#Region " Visual Studio related "
    Public Property VisualStudioDatabaseProjectFile() As String
        Get
            Return g_oUserSettings.VisualStudioDatabaseProjectFile
        End Get
        Set(ByVal value As String)
            g_oUserSettings.VisualStudioDatabaseProjectFile = value
        End Set
    End Property

#End Region

    Public Property UpdateDBAutomatically() As Boolean
        Get
            Return g_oUserSettings.UpdateDBAutomatically
        End Get
        Set(value As Boolean)
            g_oUserSettings.UpdateDBAutomatically = value
        End Set
    End Property

    Public Property DiffCommand() As String
        Get
            Return g_oUserSettings.DiffCommand
        End Get
        Set(value As String)
            g_oUserSettings.DiffCommand = value
        End Set
    End Property

    Public Property DiffArgs() As String
        Get
            Return g_oUserSettings.DiffArgs
        End Get
        Set(value As String)
            g_oUserSettings.DiffArgs = value
        End Set
    End Property

#End Region

#Region " Schema Options "

    Public Property CheckForExtra() As Boolean
        Get
            Return g_oUserSettings.CheckForExtra
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckForExtra = value
        End Set
    End Property
    Public Property CheckSchemaForAdditionalObjects() As Boolean
        Get
            Return g_oUserSettings.CheckSchemaForAdditionalObjects
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckSchemaForAdditionalObjects = value
        End Set
    End Property
    Public Property CheckDataForAdditionalRows() As Boolean
        Get
            Return g_oUserSettings.CheckDataForAdditionalRows
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckDataForAdditionalRows = value
        End Set
    End Property
    Public Property CheckAggregateFunctions() As Boolean
        Get
            Return g_oUserSettings.CheckAggregateFunctions
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckAggregateFunctions = value
        End Set
    End Property
    Public Property CheckAsymmetricKeys() As Boolean
        Get
            Return g_oUserSettings.CheckAsymmetricKeys
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckAsymmetricKeys = value
        End Set
    End Property
    Public Property CheckCertificates() As Boolean
        Get
            Return g_oUserSettings.CheckCertificates
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckCertificates = value
        End Set
    End Property
    Public Property CheckSymmetricKeys() As Boolean
        Get
            Return g_oUserSettings.CheckSymmetricKeys
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckSymmetricKeys = value
        End Set
    End Property
    Public Property CheckFullTextCatalogs() As Boolean
        Get
            Return g_oUserSettings.CheckFullTextCatalogs
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckFullTextCatalogs = value
        End Set
    End Property
    Public Property CheckPartitionFunctionsAndSchemes() As Boolean
        Get
            Return g_oUserSettings.CheckPartitionFunctionsAndSchemes
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckPartitionFunctionsAndSchemes = value
        End Set
    End Property
    Public Property CheckSynonyms() As Boolean
        Get
            Return g_oUserSettings.CheckSynonyms
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckSynonyms = value
        End Set
    End Property
    Public Property CheckServiceBrokerRemoteServiceBindings() As Boolean
        Get
            Return g_oUserSettings.CheckServiceBrokerRemoteServiceBindings
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckServiceBrokerRemoteServiceBindings = value
        End Set
    End Property
    Public Property CheckServiceBrokerRoutes() As Boolean
        Get
            Return g_oUserSettings.CheckServiceBrokerRoutes
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckServiceBrokerRoutes = value
        End Set
    End Property
    Public Property CheckServiceBrokerServices() As Boolean
        Get
            Return g_oUserSettings.CheckServiceBrokerServices
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckServiceBrokerServices = value
        End Set
    End Property
    Public Property CheckServiceBrokerQueues() As Boolean
        Get
            Return g_oUserSettings.CheckServiceBrokerQueues
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckServiceBrokerQueues = value
        End Set
    End Property
    Public Property CheckServiceBrokerContracts() As Boolean
        Get
            Return g_oUserSettings.CheckServiceBrokerContracts
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckServiceBrokerContracts = value
        End Set
    End Property
    Public Property CheckServiceBrokerMessageTypes() As Boolean
        Get
            Return g_oUserSettings.CheckServiceBrokerMessageTypes
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckServiceBrokerMessageTypes = value
        End Set
    End Property
    Public Property CheckDDLTriggers() As Boolean
        Get
            Return g_oUserSettings.CheckDDLTriggers
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckDDLTriggers = value
        End Set
    End Property
    Public Property CheckAssemblies() As Boolean
        Get
            Return g_oUserSettings.CheckAssemblies
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckAssemblies = value
        End Set
    End Property
    Public Property CheckSchemas() As Boolean
        Get
            Return g_oUserSettings.CheckSchemas
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckSchemas = value
        End Set
    End Property
    Public Property CheckXMLSchemaCollections() As Boolean
        Get
            Return g_oUserSettings.CheckXMLSchemaCollections
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckXMLSchemaCollections = value
        End Set
    End Property
    ''' <summary>
    ''' Combines two settings. The getter is True only when both CheckUsers and CheckRoles are True,
    ''' so CheckUsers True with CheckRoles False reads as False. The setter writes the same value to
    ''' both, and setting either one on its own afterwards can make this read False again.
    ''' </summary>
    Public Property CheckUsersAndRoles() As Boolean
        Get
            Return (g_oUserSettings.CheckUsers And g_oUserSettings.CheckRoles)
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckUsers = value
            g_oUserSettings.CheckRoles = value
        End Set
    End Property
    Public Property CheckUsers() As Boolean
        Get
            Return g_oUserSettings.CheckUsers
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckUsers = value
        End Set
    End Property
    Public Property CheckRoles() As Boolean
        Get
            Return g_oUserSettings.CheckRoles
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckRoles = value
        End Set
    End Property
    Public Property CheckSequences() As Boolean
        Get
            Return g_oUserSettings.CheckSequences
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckSequences = value
        End Set
    End Property
    Public Property CheckUserDefinedDataTypes() As Boolean
        Get
            Return g_oUserSettings.CheckUserDefinedDataTypes
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckUserDefinedDataTypes = value
        End Set
    End Property
    Public Property CheckDefaults() As Boolean
        Get
            Return g_oUserSettings.CheckDefaults
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckDefaults = value
        End Set
    End Property
    Public Property CheckRules() As Boolean
        Get
            Return g_oUserSettings.CheckRules
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckRules = value
        End Set
    End Property
    Public Property CheckForMissing() As Boolean
        Get
            Return g_oUserSettings.CheckForMissing
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckForMissing = value
        End Set
    End Property
    Public Property CheckDataForMissingRows() As Boolean
        Get
            Return g_oUserSettings.CheckDataForMissingRows
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckDataForMissingRows = value
        End Set
    End Property
    Public Property CheckSchemaForMissingObjects() As Boolean
        Get
            Return g_oUserSettings.CheckSchemaForMissingObjects
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckSchemaForMissingObjects = value
        End Set
    End Property
    Public Property CheckTables() As Boolean
        Get
            Return g_oUserSettings.CheckTables
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckTables = value
        End Set
    End Property
    Public Property CheckForDifferences() As Boolean
        Get
            Return g_oUserSettings.CheckForDifferences
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckForDifferences = value
        End Set
    End Property
    Public Property CheckDataForDifferencesWithinRows() As Boolean
        Get
            Return g_oUserSettings.CheckDataForDifferencesWithinRows
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckDataForDifferencesWithinRows = value
        End Set
    End Property
    Public Property CheckSchemaForDifferencesWithinObjects() As Boolean
        Get
            Return g_oUserSettings.CheckSchemaForDifferencesWithinObjects
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckSchemaForDifferencesWithinObjects = value
        End Set
    End Property
    Public Property CheckViews() As Boolean
        Get
            Return g_oUserSettings.CheckViews
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckViews = value
        End Set
    End Property
    Public Property CheckUserDefinedFunctions() As Boolean
        Get
            Return g_oUserSettings.CheckUserDefinedFunctions
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckUserDefinedFunctions = value
        End Set
    End Property
    Public Property CheckStoredProcs() As Boolean
        Get
            Return g_oUserSettings.CheckStoredProcs
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckStoredProcs = value
        End Set
    End Property
    Public Property CheckTriggers() As Boolean
        Get
            Return g_oUserSettings.CheckTriggers
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckTriggers = value
        End Set
    End Property
    Public Property CheckForPermissions() As Boolean
        Get
            Return g_oUserSettings.CheckForPermissions
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckForPermissions = value
        End Set
    End Property
    Public Property IgnoreIndexFillfactor() As Boolean
        Get
            Return g_oUserSettings.IgnoreIndexFillfactor
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.IgnoreIndexFillfactor = value
        End Set
    End Property
    Public Property IgnoreCollations() As Boolean
        Get
            Return g_oUserSettings.IgnoreCollations
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.IgnoreCollations = value
        End Set
    End Property
    Public Property IgnoreAnsiPadding() As Boolean
        Get
            Return g_oUserSettings.IgnoreAnsiPadding
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.IgnoreAnsiPadding = value
        End Set
    End Property
    Public Property CheckOrdinalPosition() As Boolean
        Get
            Return g_oUserSettings.CheckOrdinalPosition
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckOrdinalPosition = value
        End Set
    End Property

    Public Property CheckForDuplicates() As Boolean
        Get
            Return g_oUserSettings.CheckForDuplicates
        End Get
        Set(value As Boolean)
            g_oUserSettings.CheckForDuplicates = value
        End Set
    End Property

    Public Property DynamicallySelTablesForDataCheck() As Boolean
        Get
            Return g_oUserSettings.DynamicallySelTablesForDataCheck
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.DynamicallySelTablesForDataCheck = value
        End Set
    End Property

    Public Property DisableFKsOnDataActions() As Boolean
        Get
            Return g_oUserSettings.DisableFKsOnDataActions
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.DisableFKsOnDataActions = value
        End Set
    End Property

    Public Property IgnoreIdentityColumn() As Boolean
        Get
            Return g_oUserSettings.IgnoreIdentityColumn
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.IgnoreIdentityColumn = value
        End Set
    End Property

    Public Property FireTriggersOnDataActions() As Boolean
        Get
            Return g_oUserSettings.FireTriggersOnDataActions
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.FireTriggersOnDataActions = value
        End Set
    End Property

    ''' <summary>
    ''' Read by DataComparisonScenarioSet, where ProcessTasks.CopyDatabase forces the UseDBG data
    ''' comparison scenario without a connectivity test.
    ''' </summary>
    Public Property Task() As Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.ProcessTasks
        Get
            Return g_oUserSettings.Task
        End Get
        Set(value As Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.ProcessTasks)
            g_oUserSettings.Task = value
        End Set
    End Property
    Public Property ExcludeExtendedProperties As Boolean
        Get
            Return g_oUserSettings.ExcludeExtendedProperties
        End Get
        Set(value As Boolean)
            g_oUserSettings.ExcludeExtendedProperties = value
        End Set
    End Property
#End Region

#Region " Report Related "
    Public Property OverwriteReportFileIfExists() As Boolean
        Get
            Return g_oUserSettings.OverwriteReportFileIfExists
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.OverwriteReportFileIfExists = value
        End Set
    End Property

    Public Property ForceKillBuildTarget() As Boolean
        Get
            Return g_oUserSettings.ForceKillBuildTarget
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.ForceKillBuildTarget = value
        End Set
    End Property

    Public Property ReportFileName() As String
        Get
            Return g_oUserSettings.ReportFileName
        End Get
        Set(ByVal value As String)
            g_oUserSettings.ReportFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read from the stored ReportFileName and CurrentSelectionsFileName through
    ''' FileUtils.ResolveOutputFilePath, in the same way as ResolvedSQLCreateFile.
    ''' </summary>
    Public ReadOnly Property ResolvedReportFileName() As String
        Get
            Return FileUtils.ResolveOutputFilePath(ReportFileName, CurrentSelectionsFileName)
        End Get
    End Property

    Public Property CreateRpt() As Boolean
        Get
            Return g_oUserSettings.CreateRpt
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CreateRpt = value
        End Set
    End Property
    Public Property CheckLogins() As Boolean
        Get
            Return g_oUserSettings.CheckLogins
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CheckLogins = value
        End Set
    End Property
#End Region

#Region " Project File related "

    ''' <summary>
    ''' Stores nothing of its own; it is the inverse of CalledByCommandLine. Setting it to True sets
    ''' CalledByCommandLine to False, and the reverse.
    ''' </summary>
    Public Property RequestApplicationPassword() As Boolean
        Get
            Return Not CalledByCommandLine
        End Get
        Set(ByVal value As Boolean)
            CalledByCommandLine = Not value
        End Set
    End Property

    ''' <summary>
    ''' Backing value for RequestApplicationPassword. The two always hold opposite values, because
    ''' that property reads and writes only this one.
    ''' </summary>
    Public Property CalledByCommandLine() As Boolean
        Get
            Return g_oUserSettings.CalledByCommandLine
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.CalledByCommandLine = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes g_oUserSettings.Version under a different public name.
    ''' </summary>
    Public Property SettingsVersion() As String
        Get
            Return g_oUserSettings.Version
        End Get
        Set(ByVal value As String)
            g_oUserSettings.Version = value
        End Set
    End Property

    Public Property FileTypes() As String
        Get
            Return g_oUserSettings.FileTypes
        End Get
        Set(ByVal value As String)
            g_oUserSettings.FileTypes = value
        End Set
    End Property

    Public Property FileTypesLoadAll() As Boolean
        Get
            Return g_oUserSettings.FileTypesLoadAll
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.FileTypesLoadAll = value
        End Set
    End Property

    Public Property DropDBAfterProcessing() As Boolean
        Get
            Return g_oUserSettings.DropDBAfterProcessing
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.DropDBAfterProcessing = value
        End Set
    End Property

    Public Property DropDBIfExistsForCpyDB() As Boolean
        Get
            Return g_oUserSettings.DropDBIfExistsForCpyDB
        End Get
        Set(ByVal value As Boolean)
            g_oUserSettings.DropDBIfExistsForCpyDB = value
        End Set
    End Property

    ''' <summary>
    ''' Field initialisers run for each new instance before the constructor body. This therefore
    ''' records when the instance was built, as "Initialised " followed by the TimeSpan text of the
    ''' current time of day.
    ''' </summary>
    Private mvarInstanceName As String = "Initialised " & TimeOfDay.TimeOfDay.ToString


#End Region


#Region " Friend Propeties "


#Region " To Be Updated Sometime "

#Region " Database and Object Collection Pointers and Members "

    ''' <summary>
    ''' Decides how row data will be compared and does nothing at all when CheckData is False. A
    ''' database copy, or building a target copy for a delta, forces the UseDBG scenario without any
    ''' connectivity test. Every other task reports progress, lets
    ''' g_oUserSettings.DataComparisonScenarioSet choose a scenario, and then reports the chosen
    ''' method as a message.
    ''' </summary>
    Private Sub DataComparisonScenarioSet()
        If CheckData Then
            ' Or evaluates both sides here, and either condition on its own is enough to take this
            ' branch.
            If Task = ProcessTasks.CopyDatabase Or g_oUserSettings.CreatingTargetCopyForDelta Then
                g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseDBG
                g_oUserSettings.ServersAreTheSame = False 'It's a delta.  Unless we delete the target DB first, that it probably a bit risky.
            Else
                ' Raised before g_oUserSettings.DataComparisonScenarioSet runs, so a listener sees
                ' the message even if that call is slow or throws.
                ReportCompAndSyncProgressAndRaiseEvent(Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.OperationType.MessagesOnly, Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.ProcessStatus.Executing, 0, 0,
                                                "Testing inter database connectivity...", Nothing, String.Empty, GetProcessName(Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.OperationType.MessagesOnly), String.Empty)

                g_oUserSettings.DataComparisonScenarioSet()

                Dim DataComparisonMethod As String

                ' Maps the chosen scenario to text. Any value other than UseDBG or UseSource falls
                ' through to the target-connection wording.
                If g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseDBG Then
                    DataComparisonMethod = "use separate resultsets"
                ElseIf g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource Then
                    DataComparisonMethod = "query from source connection"
                Else
                    DataComparisonMethod = "query from target connection"
                End If

                ' Second message in the same MessagesOnly stream, with zero counts like the first.
                ' For example, the UseSource scenario gives "... Data comparison will query from
                ' source connection.".
                ReportCompAndSyncProgressAndRaiseEvent(Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.OperationType.MessagesOnly, Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.ProcessStatus.Executing, 0, 0,
                        "... Data comparison will " & DataComparisonMethod & ".", Nothing, String.Empty, GetProcessName(Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.OperationType.MessagesOnly), String.Empty)
            End If
        End If

    End Sub
#End Region

#End Region


#End Region

    Private mvarCreatingTargetCopyForDeltaTotal As Integer = 70

    ''' <summary>
    ''' Warns, without stopping the run, when four things hold: changes are to be made, the
    ''' comparison is case sensitive, the source treats 'A' and 'a' as different, and the target
    ''' treats them as equal. The same one-column query runs on each server. It returns 0 when the
    ''' two letters differ and 1 when they compare equal under the collation in effect on that
    ''' connection.
    ''' </summary>
    Private Sub CheckCaseSensitivity()
        ' Declared outside the Try so the Finally block can close a reader left open when a read
        ' or the second query throws.
        Dim drTarget As SqlDataReader = Nothing

        Try
            Dim cPossibleSolutions As Collection
            Dim strMsg As String = String.Empty
            Dim bCaseSensitiveSource As Boolean

            ' A SELECT with no FROM clause, so it returns exactly one row on any server that
            ' accepts the connection.
            Dim sQuery As String = "select case when 'A'='a' then 1 else 0 end"

            ' Both conditions must hold. A case-insensitive comparison, or any ChangeSetting other
            ' than MakeChanges, skips the server queries entirely.
            If g_oCompareDatabases.ComparisonIsCaseSensitive AndAlso ChangeSetting = DBOperation.MakeChanges Then
                ' ExecuteWithRs signals failure by returning False and filling strMsg. That
                ' message is raised here as an exception, and the Finally block still runs.
                If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sQuery, strMsg, drTarget) Then _
                    Throw New Exception(strMsg)

                ' Read is called once without checking its result, because the query always yields
                ' a single row.
                drTarget.Read()
                ' A 0 means the source collation keeps 'A' and 'a' apart, so the source is treated
                ' as case sensitive.
                bCaseSensitiveSource = (drTarget(0) = 0)
                ' The reader is closed before drTarget is reused for the target query.
                drTarget.Close()

                If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sQuery, strMsg, drTarget) Then _
                    Throw New Exception(strMsg)

                drTarget.Read()
                ' This flag is True when the target returns 1, meaning the target treats 'A' and
                ' 'a' as equal under its collation. Together with a source result of 0, that gives
                ' the case mismatch reported below.
                Dim bCaseSensitiveTarget As Boolean = (drTarget(0) = 1)
                drTarget.Close()

                ' Example: the source returns 0 and the target returns 1, so both flags are True
                ' and three CheckingCaseSensitivity events follow. A source result of 1 or a
                ' target result of 0 produces no events.
                If bCaseSensitiveSource And bCaseSensitiveTarget Then
                    strMsg = "Checking for potential problems with incompatible database collations."
                    ' An Executing event, followed by an Attention event with the same text, lets
                    ' listeners show the check as started and then flagged.
                    ReportCompAndSyncProgressAndRaiseEvent(CompAndSync.OperationType.CheckingCaseSensitivity, CompAndSync.ProcessStatus.Executing, 0, 0, strMsg, Nothing, String.Empty, GetProcessName(CompAndSync.OperationType.CheckingCaseSensitivity), String.Empty)
                    ReportCompAndSyncProgressAndRaiseEvent(CompAndSync.OperationType.CheckingCaseSensitivity, CompAndSync.ProcessStatus.Attention, 0, 0, strMsg, Nothing, String.Empty, GetProcessName(CompAndSync.OperationType.CheckingCaseSensitivity), String.Empty)

                    cPossibleSolutions = New Collection

                    strMsg = "Potential problem exists with incompatible database case sensitivity."
                    cPossibleSolutions.Add("The source database is case-sensitive and the target database collation is not case sensitive.")
                    cPossibleSolutions.Add("Synchronizing your target database may return errors due to case sensitivity.")
                    ' The final event carries the problem text with counts of 1 and 1, plus the
                    ' two explanatory lines in cPossibleSolutions.
                    ReportCompAndSyncProgressAndRaiseEvent(CompAndSync.OperationType.CheckingCaseSensitivity, CompAndSync.ProcessStatus.Attention, 1, 1, strMsg, cPossibleSolutions, String.Empty, GetProcessName(CompAndSync.OperationType.CheckingCaseSensitivity), String.Empty)
                End If
            End If
        Finally
            ' Closes the reader only if it was opened and is still open. This covers exits by
            ' exception between ExecuteWithRs and Close.
            If Not drTarget Is Nothing AndAlso Not drTarget.IsClosed Then
                drTarget.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the smaller of the source and target server major versions in
    ''' mvarlVersionCompatibility. A source of 12 and a target of 11 gives 11, and equal versions
    ''' keep the source value.
    ''' </summary>
    Private Sub GetLowestDBCompatibility()
        'Set Lowest Compatibility Setting
        mvarlVersionCompatibility = g_oCompareDatabases.ServerSourceMajorVersion
        If g_oCompareDatabases.ServerTargetMajorVersion < mvarlVersionCompatibility Then _
            mvarlVersionCompatibility = g_oCompareDatabases.ServerTargetMajorVersion
    End Sub

#End Region

End Class
