' Holds every option for one comparison and synchronisation run between a source and a target SQL
' Server database, plus run-time state such as row counts, retry counters and per-type lists of
' script folders. Most members are plain property pairs over private fields. List-valued members
' create their list on first use. The data-comparison switches read and write straight through the
' options value held in _dataCompareOptions. GetDataTableRules builds a cached lookup over the
' user-supplied table list, which the options setter and the table add and clear methods discard.
' The VisualStudioDatabaseProjectFile setter parses a project file into the script-folder lists,
' and DataComparisonScenarioSet probes both servers to choose which side runs the data comparison
' queries.
Imports Jalvaria.DBGhost.Common
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common.CompAndSync


''' <summary>
''' Friend limits the class to its own assembly, so its Public members are reachable only from code
''' that can already see the class.
''' </summary>
Friend Class clsUserSettings
    ''' <summary>
    ''' Stays Nothing until GetViewsToRetry or ClearViewsToRetry creates it;
    ''' SetViewsToRetryToNothing empties the existing list rather than replacing it.
    ''' </summary>
    Private _viewsToRetry As List(Of String)
    Private _stopProcessing As Boolean
    ''' <summary>
    ''' Target connection details. DataComparisonScenarioSet may overwrite _serverTarget with the
    ''' name the server reports when it was given as (local) or a dot.
    ''' </summary>
    Private _serverTarget As String = String.Empty
    Private _userIDTarget As String = String.Empty
    Private _passwordTarget As String = String.Empty
    Private _databaseTarget As String = String.Empty


    ''' <summary>
    ''' These three flags start False and are only stored and returned by their properties; nothing
    ''' in this class acts on them.
    ''' </summary>
    Private _useScriptsForDB As Boolean
    Private _dynamicallyAssignNewDBName As Boolean
    Private _dropDBAfterProcessing As Boolean

    ''' <summary>
    ''' Source connection details, mirroring the target fields; _serverSource can be overwritten in
    ''' the same way by DataComparisonScenarioSet.
    ''' </summary>
    Private _serverSource As String = String.Empty
    Private _useNTAuthenticationSource As Boolean
    Private _useNTAuthenticationTarget As Boolean
    Private _userIDSource As String = String.Empty
    Private _passwordSource As String = String.Empty
    Private _databaseSource As String = String.Empty

    ''' <summary>
    ''' Unlike almost every other Boolean switch here, this one starts True.
    ''' </summary>
    Private _showSchemaGUI As Boolean = True

    ''' <summary>
    ''' Per-object-type switches; all start False and this class never reads them itself.
    ''' </summary>
    Private _checkLogins As Boolean
    Private _checkUserDefinedDataTypes As Boolean
    Private _checkDefaults As Boolean
    Private _checkRules As Boolean
    Private _checkStoredProcs As Boolean
    Private _checkTables As Boolean
    Private _checkViews As Boolean
    Private _checkTriggers As Boolean
    Private _checkUserDefinedFunctions As Boolean

    Private _scriptsRootDir As String = String.Empty
    Private _userLocations As String = String.Empty
    ''' <summary>
    ''' Script folder lists per object type. They stay Nothing until a getter, an Add method or a
    ''' Clear method creates them, so code in this class reaches them through their properties.
    ''' </summary>
    Private _scriptsLogins As List(Of String)
    Private _scriptsUsersAndRoles As List(Of String)
    Private _scriptsUserDefinedDataTypes As List(Of String)
    Private _scriptsDefaults As List(Of String)
    Private _scriptsRules As List(Of String)
    Private _scriptsTables As List(Of String)
    Private _scriptsViews As List(Of String)
    Private _scriptsTriggers As List(Of String)
    Private _scriptsData As List(Of String)
    Private _scriptsStoredProcs As List(Of String)
    Private _scriptsUserDefinedFunctions As List(Of String)

    Private _createRpt As Boolean
    Private _reportFileName As String = String.Empty
    ''' <summary>
    ''' An enum field starts at 0, which is none of the Changes members, so ChangeSetting reads 0
    ''' until something assigns it.
    ''' </summary>
    Private _changeSetting As Changes
    Public Enum Changes
        RptDifferencesOnly = 1
        MakeChanges = 2
        UsePreviousAnswerLog = 3
    End Enum
    Private _updateDBAutomatically As Boolean
    ''' <summary>
    ''' Default external diff command and arguments. Each value is wrapped in literal double quotes,
    ''' and the arguments carry %1 and %2 placeholders.
    ''' </summary>
    Private _diffCommand As String = """ExamDiff.exe"""
    Private _diffArgs As String = """%1"" ""%2"" /l /e /t /n"
    Private _saveCurrentSelections As Boolean
    Private _currentSelectionsFileName As String = String.Empty
    Private _useFileForSelections As Boolean
    Private _serversAreTheSame As Boolean

    ''' <summary>
    ''' Also starts at 0, outside DataComparisonScenarios; DataComparisonScenarioSet always assigns
    ''' one of the three members.
    ''' </summary>
    Private _dataComparisonScenario As DataComparisonScenarios
    Public Enum DataComparisonScenarios
        UseSource = 1
        UseTarget = 2
        UseDBG = 3
    End Enum

    Private _dataComparisonServer As String = String.Empty
    Private _dataComparisonDB As String = String.Empty
    Private _dataComparisonDBUserName As String = String.Empty
    Private _dataComparisonDBPassWord As String = String.Empty
    Private _dataComparisonScenarioKnown As Boolean

    ''' <summary>
    ''' Written only through the ByRef ServerAsIP argument of CanTalkViaDistributedQueries and
    ''' exposed through read-only properties, so both stay empty until a distributed probe runs for
    ''' that side.
    ''' </summary>
    Private _serverSourceAsIP As String = String.Empty
    Private _serverTargetAsIP As String = String.Empty

    Private _checkForDuplicates As Boolean
    Private _checkForPermissions As Boolean
    Private _processControlRun As Boolean
    Private _calledByCommandLine As Boolean
    ''' <summary>
    ''' Starts at the ProcessTasks value 0 until Task is assigned.
    ''' </summary>
    Private _task As ProcessTasks
    Private _loadedSelectFileForSelections As Boolean
    Private _loadedSelectServerAndDBTarget As Boolean
    Private _loadedProcessControl As Boolean


    ''' <summary>
    ''' No initializer, so it starts Nothing; the SSDatabaseINI getter turns that into an empty
    ''' string and stores it on first read.
    ''' </summary>
    Private _sSDatabaseINI As String
    Private _sSUserName As String = String.Empty
    Private _sSPassword As String = String.Empty
    Private _sSLabel As String = String.Empty
    Private _sSDbName As String = String.Empty

    Private _sQLCreate As Boolean
    Private _sQLCreateFile As String = String.Empty
    ''' <summary>
    ''' System.Text.Encoding.Unicode is the UTF-16 little-endian encoding; this is the value
    ''' DeltaFileEncoding returns until changed.
    ''' </summary>
    Private _deltaFileEncoding As System.Text.Encoding = System.Text.Encoding.Unicode
    Private _visualStudioDatabaseProjectFile As String = String.Empty
    Private _captureBuildSQL As Boolean
    Private _captureBuildSQLFile As String = String.Empty

    ''' <summary>
    ''' Counters for planned and applied row inserts, deletes and updates. This class only stores
    ''' them and enforces no relation between planned and applied counts.
    ''' </summary>
    Private _rowsToInsert As Integer
    Private _rowsInserted As Integer
    Private _rowsToDelete As Integer
    Private _rowsDeleted As Integer
    Private _rowsToUpdate As Integer
    Private _rowsUpdated As Integer

    ''' <summary>
    ''' Retry state; the counters are stored as given, with no range checks or automatic increments
    ''' here.
    ''' </summary>
    Private _retryingChanges As Boolean
    Private _retryCount As Integer
    Private _retryCurrentCount As Integer

    Private _testedOSQL As Boolean
    Private _ignoreCollations As Boolean
    Private _ignoreAnsiPadding As Boolean
    Private _checkOrdinalPosition As Boolean
    Private _serversAre2000Plus As Boolean
    Private _stopProcessingOnBuildFailure As Boolean
    Private _excludeExtendedProperties As Boolean
    Private _sourceSuccessfulADOConnStr As String = String.Empty
    Private _targetSuccessfulADOConnStr As String = String.Empty

    Private _checkXMLSchemaCollections As Boolean
    Private _checkSchemas As Boolean
    Private _checkAssemblies As Boolean
    Private _checkDDLTriggers As Boolean
    Private _checkServiceBrokerMessageTypes As Boolean
    Private _checkServiceBrokerContracts As Boolean
    Private _checkServiceBrokerQueues As Boolean
    Private _checkServiceBrokerServices As Boolean
    Private _checkServiceBrokerRoutes As Boolean
    Private _checkServiceBrokerRemoteServiceBindings As Boolean
    Private _checkSynonyms As Boolean
    Private _checkPartitionFunctionsAndSchemes As Boolean

    Private _checkAggregateFunctions As Boolean
    Private _checkAsymmetricKeys As Boolean
    Private _checkCertificates As Boolean
    Private _checkSymmetricKeys As Boolean
    Private _checkFullTextCatalogs As Boolean
    Private _checkSequences As Boolean
    ''' <summary>
    ''' Encryption switches for procedures, views, functions and triggers; only stored.
    ''' </summary>
    Private _encryptSPs As Boolean
    Private _encryptViews As Boolean
    Private _encryptFunctions As Boolean
    Private _encryptTriggers As Boolean

    Private _tempDirPath As String = String.Empty
    Private _lastSessionExists As Boolean

    ''' <summary>
    ''' These two lists exist from construction, so their getters return them directly with no lazy
    ''' creation; assigning Nothing through a setter leaves Nothing for later readers.
    ''' </summary>
    Private _loginsThatNeedToBeDropped As List(Of String) = New List(Of String)
    Private _tablesThatCanBeRebuilt As List(Of String) = New List(Of String)

    Private _doNotDropColumns As Boolean
    Private _doNotDropTables As Boolean

    ''' <summary>
    ''' Its ColumnsToRename list is created on first read through DetectPotentialColumnRenames, so
    ''' that getter never hands back a Nothing list.
    ''' </summary>
    Private _renameColumns As DetectPotentialColumnRenamesStructure
    ''' <summary>
    ''' Filled by New with an empty DataTableFilter and an empty UserSuppliedTableList; many Public
    ''' switches below read and write its CheckFor members directly.
    ''' </summary>
    Private _dataCompareOptions As DataComparisonOptions
    ''' <summary>
    ''' Nothing means "not built yet". GetDataTableRules builds it on demand, and the
    ''' DataCompareOptions setter, ClearTablesToCompareCollection and AddDataTableToCompare
    ''' reset it to Nothing.
    ''' </summary>
    Private _dataTableRules As Dictionary(Of String, DataComparisonOptionsForTables) = Nothing
    Private _objectFilter As String = String.Empty
    Private _version As String = String.Empty
    ''' <summary>
    ''' Like the two lists above, created at construction rather than on first read.
    ''' </summary>
    Private _tablesInsertedInto As List(Of String) = New List(Of String)
    Private _dependantChildObjects As Dictionary(Of String, List(Of String())) = New Dictionary(Of String, List(Of String()))
    Private _OverRideCheckViewsForDifferences As Boolean
    ''' <summary>
    ''' Explicitly False, which is also the default for a Boolean field.
    ''' </summary>
    Private _creatingTargetCopyForDelta As Boolean = False
    Private _TempSettingsFile As String = String.Empty
    Private _IgnoreIndexFillfactor As Boolean
    Private _checkSchemaForAdditionalObjects As Boolean
    Private _checkSchemaForDifferencesWithinObjects As Boolean
    Private _checkSchemaForMissingObjects As Boolean
    ''' <summary>
    ''' No initializer, so TempUniqueKey reads Nothing rather than an empty string until assigned.
    ''' </summary>
    Private _TempUniqueKey As String
    Private _OverwriteReportFileIfExists As Boolean
    Private _ForceKillBuildTarget As Boolean
    ''' <summary>
    ''' Explicit defaults: root derivation and folder recursion off, missing-folder warnings on.
    ''' </summary>
    Private _deriveRootDirectoryFromSettingsFileLocation As Boolean = False
    Private _recurseObjectFolders As Boolean = False
    Private _logMissingBuildFolderWarnings As Boolean = True
    Private _checkUsers As Boolean
    Private _checkRoles As Boolean
    Private _FileTypesLoadAll As Boolean
    Private _FileTypes As String = String.Empty
    Private _dropDBIfExistsForCpyDB As Boolean

    Friend Property Version As String
        Get
            Return _version
        End Get
        Set(value As String)
            _version = value
        End Set
    End Property
    Friend Property ObjectFilter As String
        Get
            Return _objectFilter
        End Get
        Set(value As String)
            _objectFilter = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True and fills tbl when UserSuppliedTableList has a rule for schema.tablename; on a
    ''' miss TryGetValue sets tbl to its default and the result is False. The lookup dictionary is
    ''' built only when needed and rebuilt whenever the requested case sensitivity differs from the
    ''' comparer it was built with, so alternating sensitive and insensitive calls rebuild each
    ''' time.
    ''' </summary>
    Friend Function GetDataTableRules(ByVal schema As String, ByVal tablename As String, ByVal ComparisonIsCaseSensitive As Boolean, ByRef tbl As DataComparisonOptionsForTables) As Boolean
        'Caters for keys which havent been entered with any casing
        If _dataTableRules Is Nothing OrElse (_dataTableRules.Comparer Is StringComparer.InvariantCultureIgnoreCase) = ComparisonIsCaseSensitive Then
            If ComparisonIsCaseSensitive Then
                ' The default String comparer is ordinal and case-sensitive, so [dbo].[Orders] and
                ' [dbo].[orders] are separate keys.
                _dataTableRules = New Dictionary(Of String, DataComparisonOptionsForTables)
            Else
                ' With InvariantCultureIgnoreCase, [dbo].[Orders] and [DBO].[ORDERS] land on one
                ' key.
                _dataTableRules = New Dictionary(Of String, DataComparisonOptionsForTables)(StringComparer.InvariantCultureIgnoreCase)
            End If
            For Each row In _dataCompareOptions.CheckFor.UserSuppliedTableList

                ' Keys use the same [schema].[name] form as GetTablesToCompare. Dictionary.Add
                ' throws ArgumentException when two supplied tables give keys equal under the
                ' chosen comparer, for example one table added twice through
                ' AddDataTableToCompare.
                _dataTableRules.Add(String.Concat("[", row.schema, "].[", row.name, "]"), row)
            Next
        End If
        ' The lookup key is bracketed the same way, so callers pass bare names: dbo and Orders
        ' give [dbo].[Orders].
        Dim k = String.Concat("[", schema, "].[", tablename, "]")
        Return _dataTableRules.TryGetValue(k, tbl)
    End Function
    Friend Property DataCompareOptions() As DataComparisonOptions
        Get
            Return _dataCompareOptions
        End Get
        Set(ByVal value As DataComparisonOptions)
            _dataCompareOptions = value
            If _dataTableRules IsNot Nothing Then
                _dataTableRules.Clear()
                _dataTableRules = Nothing
            End If
        End Set
    End Property
    Friend Property DetectPotentialColumnRenames() As DetectPotentialColumnRenamesStructure
        Get
            ' Creating the list here lets callers add renames without a Nothing check, even when
            ' the structure was never assigned.
            If _renameColumns.ColumnsToRename Is Nothing Then _renameColumns.ColumnsToRename = New List(Of ColumnToRename)
            Return _renameColumns
        End Get
        Set(ByVal value As DetectPotentialColumnRenamesStructure)
            _renameColumns = value
        End Set
    End Property
    Friend Property DoNotDropTables() As Boolean
        Get
            Return _doNotDropTables
        End Get
        Set(ByVal value As Boolean)
            _doNotDropTables = value
        End Set
    End Property
    Friend Property DoNotDropColumns() As Boolean
        Get
            Return _doNotDropColumns
        End Get
        Set(ByVal value As Boolean)
            _doNotDropColumns = value
        End Set
    End Property
    ''' <summary>
    ''' Returned and stored by reference; callers that add to the returned list change the settings
    ''' directly.
    ''' </summary>
    Friend Property TablesThatCanBeRebuilt() As List(Of String)
        Get
            Return _tablesThatCanBeRebuilt
        End Get
        Set(ByVal value As List(Of String))
            _tablesThatCanBeRebuilt = value
        End Set
    End Property

    Friend Property TablesInsertedInto As List(Of String)
        Get
            Return _tablesInsertedInto
        End Get
        Set(value As List(Of String))
            _tablesInsertedInto = value
        End Set
    End Property
    ''' <summary>
    ''' Keyed by string, each entry a list of string arrays; this class only stores the dictionary
    ''' and never reads its contents.
    ''' </summary>
    Friend Property DependantChildObjects() As Dictionary(Of String, List(Of String()))
        Get
            Return _dependantChildObjects
        End Get
        Set(ByVal value As Dictionary(Of String, List(Of String())))
            _dependantChildObjects = value
        End Set
    End Property
    Friend Property OverRideCheckViewsForDifferences As Boolean
        Get
            Return _OverRideCheckViewsForDifferences
        End Get
        Set(value As Boolean)
            _OverRideCheckViewsForDifferences = value
        End Set
    End Property
    Friend Property CreatingTargetCopyForDelta As Boolean
        Get
            Return _creatingTargetCopyForDelta
        End Get
        Set(value As Boolean)
            _creatingTargetCopyForDelta = value
        End Set
    End Property
    ''' <summary>
    ''' Created at construction and returned directly, so callers can add to it without first
    ''' assigning a list.
    ''' </summary>
    Friend Property LoginsThatNeedToBeDropped() As List(Of String)
        Get
            Return _loginsThatNeedToBeDropped
        End Get
        Set(ByVal value As List(Of String))
            _loginsThatNeedToBeDropped = value
        End Set
    End Property
    ''' <summary>
    ''' Stored only; nothing in this class reads or writes the file it names.
    ''' </summary>
    Friend Property TempSettingsFile As String
        Get
            Return _TempSettingsFile
        End Get
        Set(value As String)
            _TempSettingsFile = value
        End Set
    End Property
    Friend Property TempDirPath() As String
        Get
            Return _tempDirPath
        End Get
        Set(ByVal value As String)
            _tempDirPath = value
        End Set
    End Property
    Friend Property EncryptTriggers() As Boolean
        Get
            Return _encryptTriggers
        End Get
        Set(ByVal value As Boolean)
            _encryptTriggers = value
        End Set
    End Property
    Friend Property EncryptFunctions() As Boolean
        Get
            Return _encryptFunctions
        End Get
        Set(ByVal value As Boolean)
            _encryptFunctions = value
        End Set
    End Property
    Friend Property EncryptViews() As Boolean
        Get
            Return _encryptViews
        End Get
        Set(ByVal value As Boolean)
            _encryptViews = value
        End Set
    End Property
    Friend Property EncryptSPs() As Boolean
        Get
            Return _encryptSPs
        End Get
        Set(ByVal value As Boolean)
            _encryptSPs = value
        End Set
    End Property

    ''' <summary>
    ''' Plain stored switches for further object types; like the earlier ones, this class never
    ''' reads them.
    ''' </summary>
    Public Property CheckFullTextCatalogs() As Boolean
        Get
            Return _checkFullTextCatalogs
        End Get
        Set(ByVal value As Boolean)
            _checkFullTextCatalogs = value
        End Set
    End Property
    Public Property CheckSymmetricKeys() As Boolean
        Get
            Return _checkSymmetricKeys
        End Get
        Set(ByVal value As Boolean)
            _checkSymmetricKeys = value
        End Set
    End Property
    Public Property CheckCertificates() As Boolean
        Get
            Return _checkCertificates
        End Get
        Set(ByVal value As Boolean)
            _checkCertificates = value
        End Set
    End Property
    Public Property CheckAsymmetricKeys() As Boolean
        Get
            Return _checkAsymmetricKeys
        End Get
        Set(ByVal value As Boolean)
            _checkAsymmetricKeys = value
        End Set
    End Property
    Public Property CheckAggregateFunctions() As Boolean
        Get
            Return _checkAggregateFunctions
        End Get
        Set(ByVal value As Boolean)
            _checkAggregateFunctions = value
        End Set
    End Property
    Public Property CheckSequences() As Boolean
        Get
            Return _checkSequences
        End Get
        Set(ByVal value As Boolean)
            _checkSequences = value
        End Set
    End Property
    Public Property CheckPartitionFunctionsAndSchemes() As Boolean
        Get
            Return _checkPartitionFunctionsAndSchemes
        End Get
        Set(ByVal value As Boolean)
            _checkPartitionFunctionsAndSchemes = value
        End Set
    End Property
    Public Property CheckSynonyms() As Boolean
        Get
            Return _checkSynonyms
        End Get
        Set(ByVal value As Boolean)
            _checkSynonyms = value
        End Set
    End Property
    Public Property CheckServiceBrokerRemoteServiceBindings() As Boolean
        Get
            Return _checkServiceBrokerRemoteServiceBindings
        End Get
        Set(ByVal value As Boolean)
            _checkServiceBrokerRemoteServiceBindings = value
        End Set
    End Property
    Public Property CheckServiceBrokerRoutes() As Boolean
        Get
            Return _checkServiceBrokerRoutes
        End Get
        Set(ByVal value As Boolean)
            _checkServiceBrokerRoutes = value
        End Set
    End Property
    Public Property CheckServiceBrokerServices() As Boolean
        Get
            Return _checkServiceBrokerServices
        End Get
        Set(ByVal value As Boolean)
            _checkServiceBrokerServices = value
        End Set
    End Property
    Public Property CheckServiceBrokerQueues() As Boolean
        Get
            Return _checkServiceBrokerQueues
        End Get
        Set(ByVal value As Boolean)
            _checkServiceBrokerQueues = value
        End Set
    End Property
    Public Property CheckServiceBrokerContracts() As Boolean
        Get
            Return _checkServiceBrokerContracts
        End Get
        Set(ByVal value As Boolean)
            _checkServiceBrokerContracts = value
        End Set
    End Property
    Public Property CheckServiceBrokerMessageTypes() As Boolean
        Get
            Return _checkServiceBrokerMessageTypes
        End Get
        Set(ByVal value As Boolean)
            _checkServiceBrokerMessageTypes = value
        End Set
    End Property
    Public Property CheckDDLTriggers() As Boolean
        Get
            Return _checkDDLTriggers
        End Get
        Set(ByVal value As Boolean)
            _checkDDLTriggers = value
        End Set
    End Property

    Public Property CheckAssemblies() As Boolean
        Get
            Return _checkAssemblies
        End Get
        Set(ByVal value As Boolean)
            _checkAssemblies = value
        End Set
    End Property

    Public Property CheckSchemas() As Boolean
        Get
            Return _checkSchemas
        End Get
        Set(ByVal value As Boolean)
            _checkSchemas = value
        End Set
    End Property
    Public Property CheckXMLSchemaCollections() As Boolean
        Get
            Return _checkXMLSchemaCollections
        End Get
        Set(ByVal value As Boolean)
            _checkXMLSchemaCollections = value
        End Set
    End Property



    ''' <summary>
    ''' This property and the three after it keep no field of their own: they read and write the
    ''' global defaults in _dataCompareOptions.CheckFor, separate from the per-table values of the
    ''' same names that AddDataTableToCompare records.
    ''' </summary>
    Public Property DisableFKsOnDataActions As Boolean
        Get
            Return _dataCompareOptions.CheckFor.DisableForeignKeys
        End Get
        Set(value As Boolean)
            _dataCompareOptions.CheckFor.DisableForeignKeys = value
        End Set
    End Property

    ''' <summary>
    ''' An empty string by default because New sets it before any caller can read it.
    ''' </summary>
    Public Property DataTableFilter As String
        Get
            Return _dataCompareOptions.CheckFor.DataTableFilter
        End Get
        Set(value As String)
            _dataCompareOptions.CheckFor.DataTableFilter = value
        End Set
    End Property
    Public Property FireTriggersOnDataActions As Boolean
        Get
            Return _dataCompareOptions.CheckFor.FireTriggers
        End Get
        Set(value As Boolean)
            _dataCompareOptions.CheckFor.FireTriggers = value
        End Set
    End Property

    Public Property IgnoreIdentityColumn As Boolean
        Get
            Return _dataCompareOptions.CheckFor.IgnoreIdentityColumn
        End Get
        Set(value As Boolean)
            _dataCompareOptions.CheckFor.IgnoreIdentityColumn = value
        End Set
    End Property
    ''' <summary>
    ''' Stored only, like the compare-behaviour switches that follow.
    ''' </summary>
    Public Property ExcludeExtendedProperties() As Boolean
        Get
            Return _excludeExtendedProperties
        End Get
        Set(ByVal value As Boolean)
            _excludeExtendedProperties = value
        End Set
    End Property

    Public Property StopProcessingOnBuildFailure() As Boolean
        Get
            Return _stopProcessingOnBuildFailure
        End Get
        Set(ByVal value As Boolean)
            _stopProcessingOnBuildFailure = value
        End Set
    End Property

    Public Property ServersAre2000Plus() As Boolean
        Get
            Return _serversAre2000Plus
        End Get
        Set(ByVal value As Boolean)
            _serversAre2000Plus = value
        End Set
    End Property
    Public Property CheckOrdinalPosition() As Boolean
        Get
            Return _checkOrdinalPosition
        End Get
        Set(ByVal value As Boolean)
            _checkOrdinalPosition = value
        End Set
    End Property
    Public Property IgnoreCollations() As Boolean
        Get
            Return _ignoreCollations
        End Get
        Set(ByVal value As Boolean)
            _ignoreCollations = value
        End Set
    End Property
    Public Property IgnoreAnsiPadding() As Boolean
        Get
            Return _ignoreAnsiPadding
        End Get
        Set(ByVal value As Boolean)
            _ignoreAnsiPadding = value
        End Set
    End Property
    Public Property IgnoreIndexFillfactor() As Boolean
        Get
            Return _IgnoreIndexFillfactor
        End Get
        Set(ByVal value As Boolean)
            _IgnoreIndexFillfactor = value
        End Set
    End Property

    ''' <summary>
    ''' Run-time state from here down to ServersAreTheSame: values are stored as given with no
    ''' validation.
    ''' </summary>
    Public Property TestedOSQL() As Boolean
        Get
            Return _testedOSQL
        End Get
        Set(ByVal value As Boolean)
            _testedOSQL = value
        End Set
    End Property
    ''' <summary>
    ''' RetryCurrentCount is not compared with RetryCount here; any pair of values is accepted.
    ''' </summary>
    Public Property RetryCurrentCount() As Integer
        Get
            Return _retryCurrentCount
        End Get
        Set(ByVal value As Integer)
            _retryCurrentCount = value
        End Set
    End Property
    Public Property RetryCount() As Integer
        Get
            Return _retryCount
        End Get
        Set(ByVal value As Integer)
            _retryCount = value
        End Set
    End Property
    Public Property RetryingChanges() As Boolean
        Get
            Return _retryingChanges
        End Get
        Set(ByVal value As Boolean)
            _retryingChanges = value
        End Set
    End Property
    Public Property RowsToUpdate() As Integer
        Get
            Return _rowsToUpdate
        End Get
        Set(ByVal value As Integer)
            _rowsToUpdate = value
        End Set
    End Property
    Public Property RowsUpdated() As Integer
        Get
            Return _rowsUpdated
        End Get
        Set(ByVal value As Integer)
            _rowsUpdated = value
        End Set
    End Property
    Public Property RowsToDelete() As Integer
        Get
            Return _rowsToDelete
        End Get
        Set(ByVal value As Integer)
            _rowsToDelete = value
        End Set
    End Property
    Public Property RowsDeleted() As Integer
        Get
            Return _rowsDeleted
        End Get
        Set(ByVal value As Integer)
            _rowsDeleted = value
        End Set
    End Property
    Public Property RowsInserted() As Integer
        Get
            Return _rowsInserted
        End Get
        Set(ByVal value As Integer)
            _rowsInserted = value
        End Set
    End Property
    Public Property RowsToInsert() As Integer
        Get
            Return _rowsToInsert
        End Get
        Set(ByVal value As Integer)
            _rowsToInsert = value
        End Set
    End Property
    ''' <summary>
    ''' DataComparisonScenarioSet recalculates _serversAreTheSame after resolving local server
    ''' names, overwriting whatever was assigned here.
    ''' </summary>
    Public Property ServersAreTheSame() As Boolean
        Get
            Return _serversAreTheSame
        End Get
        Set(ByVal value As Boolean)
            _serversAreTheSame = value
        End Set
    End Property
    Public Property CaptureBuildSQLFile() As String
        Get
            Return _captureBuildSQLFile
        End Get
        Set(ByVal value As String)
            _captureBuildSQLFile = value
        End Set
    End Property
    Public Property CaptureBuildSQL() As Boolean
        Get
            Return _captureBuildSQL
        End Get
        Set(ByVal value As Boolean)
            _captureBuildSQL = value
        End Set
    End Property
    Public Property SQLCreate() As Boolean
        Get
            Return _sQLCreate
        End Get
        Set(ByVal value As Boolean)
            _sQLCreate = value
        End Set
    End Property
    Public Property SQLCreateFile() As String
        Get
            Return _sQLCreateFile
        End Get
        Set(ByVal value As String)
            _sQLCreateFile = value
        End Set
    End Property
    ''' <summary>
    ''' Any Encoding can be assigned, Nothing included; the Unicode default stands until then.
    ''' </summary>
    Public Property DeltaFileEncoding As System.Text.Encoding
        Get
            Return _deltaFileEncoding
        End Get
        Set(ByVal value As System.Text.Encoding)
            _deltaFileEncoding = value
        End Set
    End Property
    Public Property VisualStudioDatabaseProjectFile() As String
        Get
            Return _visualStudioDatabaseProjectFile
        End Get
        Set(ByVal value As String)
            ' A Nothing value is stored as an empty string, so the getter never returns Nothing
            ' because of an assignment made here.
            _visualStudioDatabaseProjectFile = IIf(String.IsNullOrEmpty(value), String.Empty, value)
            ' For an empty name or a path with no existing file the setter stops after storing the
            ' name, leaving ScriptsRootDir and every script-folder list unchanged.
            If String.IsNullOrEmpty(value) Then Exit Property
            If IO.File.Exists(value) = False Then Exit Property

            ' The whole file is read into memory at once; read errors from ReadAllLines propagate
            ' to the caller after the name has already been stored.
            Dim lines() As String = IO.File.ReadAllLines(value)
            Dim sPath As String = IO.Path.GetDirectoryName(value)

            'Get all types possible
            Dim allPossibleTypes As List(Of DBObject) = New List(Of DBObject)
            Dim sFolderName As String = String.Empty
            ' GetDirectoryName keeps the trailing separator only for a root, such as C:\ for
            ' C:\proj.dbp; trimming it to C: stops folder paths built later as sPath + "\" + name
            ' from doubling the separator.
            If sPath.EndsWith("\") Then sPath = sPath.Substring(0, sPath.Length - 1)
            ' The project's folder becomes the scripts root, replacing any earlier ScriptsRootDir.
            ScriptsRootDir = sPath
            ' Distinct drops repeated enum values, so enum names that share one value yield a
            ' single candidate.
            For Each objType As ScriptingObjectType In [Enum].GetValues(GetType(ScriptingObjectType)).Cast(Of ScriptingObjectType).Distinct
                Select Case objType
                    ' These four types are left out of the candidate list, so no folder line is
                    ' ever matched to them.
                    Case ScriptingObjectType.Unknown, ScriptingObjectType.Server, ScriptingObjectType.Back_UpDevice, ScriptingObjectType.Task_UserGenerated 'Ignore these    
                        Continue For
                End Select
                ' Each candidate supplies TypeAsTextForReading, the folder caption matched below
                ' for every type except Instance.
                allPossibleTypes.Add(New DBObject(objType, objType.ToString))
            Next
            ' The lists are emptied in place through their properties, which also creates any that
            ' were still Nothing, so list references callers already hold see the reset.
            ScriptsAggregateFunctions.Clear()
            ScriptsUsersAndRoles.Clear()
            ScriptsAssemblies.Clear()
            ScriptsServiceBrokerContracts.Clear()
            ScriptsDDLTriggers.Clear()
            ScriptsDefaults.Clear()
            ScriptsFullTextCatalogs.Clear()
            ScriptsLogins.Clear()
            ScriptsServiceBrokerMessageTypes.Clear()
            ScriptsPartitionFunctionsAndSchemes.Clear()
            ScriptsPartitionFunctionsAndSchemes.Clear()
            ScriptsServiceBrokerQueues.Clear()
            ScriptsServiceBrokerRemoteServiceBindings.Clear()
            ScriptsUsersAndRoles.Clear()
            ScriptsServiceBrokerRoutes.Clear()
            ScriptsRules.Clear()
            ScriptsSchemas.Clear()
            ScriptsServiceBrokerServices.Clear()
            ScriptsData.Clear()
            ScriptsStoredProcs.Clear()
            ScriptsSynonyms.Clear()
            ScriptsTables.Clear()
            ScriptsTriggers.Clear()
            ScriptsUserDefinedDataTypes.Clear()
            ScriptsUserDefinedFunctions.Clear()
            ScriptsUserDefinedDataTypes.Clear()
            ScriptsUsersAndRoles.Clear()
            ScriptsViews.Clear()
            ScriptsXMLSchemaCollections.Clear()
            ' Loop state: scriptsCollection is the list for the top-level folder currently open
            ' (Nothing outside one), parentObjectFolder is that folder's full path,
            ' folderCollection maps each nested path seen inside it to its depth, and indentLevel
            ' is the width of one indent step.
            Dim scriptsCollection As List(Of String) = Nothing
            Dim parentObjectFolder As String = String.Empty
            Dim folderCollection As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
            Dim indentLevel As Integer = 0
            Dim bContinue As Boolean
            Dim bMatched As Boolean
            For Each line As String In lines
                'try to infer indent
                If indentLevel = 0 AndAlso line.StartsWith(" ") Then
                    ' IndexOf of the trimmed text gives the count of leading whitespace, for
                    ' example 4 for four spaces before Begin. A line of spaces alone trims to an
                    ' empty string, IndexOf returns 0 and the next indented line is tried; the
                    ' first real value fixes the step for the whole file.
                    indentLevel = line.IndexOf(line.TrimStart)
                End If
                ' Each line is tested against every candidate type. A top-level folder opens only
                ' on a line with exactly one indent step of spaces followed by Begin Folder =
                ' "caption" in any letter case.
                For Each objectType As DBObject In allPossibleTypes
                    bMatched = False
                    If objectType.Type = ScriptingObjectType.Instance Then
                        ' The Instance candidate stands for the data folder and accepts either of
                        ' two captions, stored with fixed casing in sFolderName.
                        If line.ToLowerInvariant = Space(indentLevel) + "begin folder = ""static data""" Then
                            sFolderName = "Static Data"
                            bMatched = True
                        ElseIf line.ToLowerInvariant = Space(indentLevel) + "begin folder = ""lookup (static) data""" Then
                            sFolderName = "Lookup (static) data"
                            bMatched = True
                        End If
                    Else
                        ' Only the line is lowercased and the expected text is built lowercase, so
                        ' any casing of the caption matches, but leading spaces must equal
                        ' indentLevel exactly and trailing spaces make the match fail.
                        If line.ToLowerInvariant = Space(indentLevel) + "begin folder = """ + objectType.TypeAsTextForReading.ToLowerInvariant + """" Then
                            ' The folder name keeps the type's own casing, not the casing found in
                            ' the file, so built paths are consistent whatever the file says.
                            sFolderName = objectType.TypeAsTextForReading
                            bMatched = True
                        End If
                    End If
                    If bMatched Then
                        ' Several types share one list: ApplicationRoles, Roles and Users feed
                        ' ScriptsUsersAndRoles; PartitionFunctions and PartitionSchemes feed
                        ' ScriptsPartitionFunctionsAndSchemes; UserDefinedAliasDataTypes and
                        ' UserDefinedTableType feed ScriptsUserDefinedDataTypes; Instance feeds
                        ' ScriptsData.
                        Select Case objectType.Type
                            Case ScriptingObjectType.AggregateFunction : scriptsCollection = ScriptsAggregateFunctions
                            Case ScriptingObjectType.ApplicationRoles : scriptsCollection = ScriptsUsersAndRoles
                            Case ScriptingObjectType.Assembly : scriptsCollection = ScriptsAssemblies
                            Case ScriptingObjectType.ServiceBrokerContract : scriptsCollection = ScriptsServiceBrokerContracts
                            Case ScriptingObjectType.DDLTrigger : scriptsCollection = ScriptsDDLTriggers
                            Case ScriptingObjectType.Defaults : scriptsCollection = ScriptsDefaults
                            Case ScriptingObjectType.FullTextCatalog : scriptsCollection = ScriptsFullTextCatalogs
                            Case ScriptingObjectType.Login : scriptsCollection = ScriptsLogins
                            Case ScriptingObjectType.ServiceBrokerMessageType : scriptsCollection = ScriptsServiceBrokerMessageTypes
                            Case ScriptingObjectType.PartitionFunctions : scriptsCollection = ScriptsPartitionFunctionsAndSchemes
                            Case ScriptingObjectType.PartitionSchemes : scriptsCollection = ScriptsPartitionFunctionsAndSchemes
                            Case ScriptingObjectType.ServiceBrokerQueue : scriptsCollection = ScriptsServiceBrokerQueues
                            Case ScriptingObjectType.ServiceBrokerRemoteServiceBinding : scriptsCollection = ScriptsServiceBrokerRemoteServiceBindings
                            Case ScriptingObjectType.Roles : scriptsCollection = ScriptsUsersAndRoles
                            Case ScriptingObjectType.ServiceBrokerRoute : scriptsCollection = ScriptsServiceBrokerRoutes
                            Case ScriptingObjectType.Rules : scriptsCollection = ScriptsRules
                            Case ScriptingObjectType.Schema : scriptsCollection = ScriptsSchemas
                            Case ScriptingObjectType.ServiceBrokerService : scriptsCollection = ScriptsServiceBrokerServices
                            Case ScriptingObjectType.Instance : scriptsCollection = ScriptsData
                            Case ScriptingObjectType.StoredProcedures : scriptsCollection = ScriptsStoredProcs
                            Case ScriptingObjectType.Synoyms : scriptsCollection = ScriptsSynonyms
                            Case ScriptingObjectType.Tables : scriptsCollection = ScriptsTables
                            Case ScriptingObjectType.Triggers : scriptsCollection = ScriptsTriggers
                            Case ScriptingObjectType.UserDefinedAliasDataTypes : scriptsCollection = ScriptsUserDefinedDataTypes
                            Case ScriptingObjectType.UserDefinedFunctions : scriptsCollection = ScriptsUserDefinedFunctions
                            Case ScriptingObjectType.UserDefinedTableType : scriptsCollection = ScriptsUserDefinedDataTypes
                            Case ScriptingObjectType.Users : scriptsCollection = ScriptsUsersAndRoles
                            Case ScriptingObjectType.Views : scriptsCollection = ScriptsViews
                            Case ScriptingObjectType.XmlSchemaCollection : scriptsCollection = ScriptsXMLSchemaCollections
                            ' A matched type with no case above leaves scriptsCollection Nothing,
                            ' so neither that folder nor its subfolders are recorded, though the
                            ' line is still consumed.
                            Case Else : scriptsCollection = Nothing
                        End Select
                        If Not scriptsCollection Is Nothing Then
                            ' Example: sPath C:\Proj with the Instance match gives C:\Proj\Static
                            ' Data, which is added to ScriptsData and becomes the base for depth-1
                            ' subfolders.
                            parentObjectFolder = sPath + "\" + sFolderName
                            scriptsCollection.Add(parentObjectFolder)
                        End If
                        ' Set as soon as any candidate matches, so the End and subfolder handling
                        ' below is skipped for this line.
                        bContinue = True
                    End If
                Next

                If bContinue Then
                    bContinue = False
                    Continue For
                End If

                ' Only an End with exactly one indent step of spaces closes the top-level folder;
                ' End lines of nested folders carry more spaces and are ignored. Trailing spaces
                ' are ignored, but the word is case-sensitive, as is the Begin Folder test that
                ' follows.
                If line.TrimEnd = Space(indentLevel) + "End" Then
                    scriptsCollection = Nothing
                    folderCollection.Clear()
                ElseIf line.Contains("Begin Folder = """) AndAlso Not scriptsCollection Is Nothing Then
                    'Look for a subfolder
                    Dim subFolder As String = line.Substring(line.IndexOf("Begin Folder = ") + "Begin Folder = ".Length + 1).Trim
                    ' The start offset skips the opening quote and this step drops the closing
                    ' quote left after Trim, so a line ending in Begin Folder = "Archive" yields
                    ' \Archive.
                    subFolder = "\" + subFolder.Substring(0, subFolder.Length - 1)
                    ' Depth is the column of Begin Folder divided by the indent step, minus one
                    ' for the top-level folder: with a step of 4, column 8 gives depth 1 and
                    ' column 12 gives depth 2. The Double quotient is converted to Integer by
                    ' rounding, so uneven indents land on the nearest depth.
                    Dim valueToAdd As Integer = (line.IndexOf("Begin Folder = ") / indentLevel) - 1
                    ' Depth 1 hangs directly off the open top-level folder, e.g.
                    ' C:\Proj\Tables\Archive.
                    If valueToAdd = 1 Then
                        subFolder = parentObjectFolder + subFolder
                    Else
                        ' Deeper folders take as prefix a recorded folder one level shallower: the
                        ' keys are copied, reversed and scanned for the first with depth
                        ' valueToAdd - 1. If none is found, subFolder keeps only its own \name.
                        Dim listOfkeys As List(Of String) = New List(Of String)
                        For Each k As String In folderCollection.Keys
                            listOfkeys.Add(k)
                        Next
                        listOfkeys.Reverse()
                        For Each sKey As String In listOfkeys
                            If valueToAdd - 1 = folderCollection(sKey) Then
                                subFolder = sKey + subFolder
                                Exit For
                            End If
                        Next
                    End If
                    ' Each nested path is recorded both in folderCollection, as a possible parent
                    ' for deeper folders, and in scriptsCollection beside the top-level path.
                    ' Dictionary.Add throws ArgumentException if one full path appears twice
                    ' inside one top-level folder.
                    folderCollection.Add(subFolder, valueToAdd)
                    scriptsCollection.Add(subFolder)
                End If
            Next
        End Set
    End Property
    Public Property SSDBName() As String
        Get
            Return _sSDbName
        End Get
        Set(ByVal value As String)
            _sSDbName = value
        End Set
    End Property
    ''' <summary>
    ''' This getter, and those for SSUserName and SSDatabaseINI, turn a Nothing value into an empty
    ''' string and store it, so later reads need no check.
    ''' </summary>
    Public Property SSPassword() As String
        Get
            If _sSPassword Is Nothing Then _sSPassword = String.Empty
            Return _sSPassword
        End Get
        Set(ByVal value As String)
            _sSPassword = value
        End Set
    End Property
    Public Property SSUserName() As String
        Get
            If _sSUserName Is Nothing Then _sSUserName = String.Empty
            Return _sSUserName
        End Get
        Set(ByVal value As String)
            _sSUserName = value
        End Set
    End Property
    Public Property SSDatabaseINI() As String
        Get
            If _sSDatabaseINI Is Nothing Then _sSDatabaseINI = String.Empty
            Return _sSDatabaseINI
        End Get
        Set(ByVal value As String)
            _sSDatabaseINI = value
        End Set
    End Property
    ''' <summary>
    ''' Forwards to AutomaticallySelectTables in the shared options, like the switches near
    ''' DisableFKsOnDataActions.
    ''' </summary>
    Public Property DynamicallySelTablesForDataCheck() As Boolean
        Get
            Return _dataCompareOptions.CheckFor.AutomaticallySelectTables
        End Get
        Set(ByVal value As Boolean)
            _dataCompareOptions.CheckFor.AutomaticallySelectTables = value
        End Set
    End Property
    ''' <summary>
    ''' Three load flags, stored only; nothing here sets them automatically.
    ''' </summary>
    Public Property LoadedProcessControl() As Boolean
        Get
            Return _loadedProcessControl
        End Get
        Set(ByVal value As Boolean)
            _loadedProcessControl = value
        End Set
    End Property
    Public Property LoadedSelectServerAndDBTarget() As Boolean
        Get
            Return _loadedSelectServerAndDBTarget
        End Get
        Set(ByVal value As Boolean)
            _loadedSelectServerAndDBTarget = value
        End Set
    End Property
    Public Property LoadedSelectFileForSelections() As Boolean
        Get
            Return _loadedSelectFileForSelections
        End Get
        Set(ByVal value As Boolean)
            _loadedSelectFileForSelections = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at the ProcessTasks value 0 until assigned.
    ''' </summary>
    Public Property Task() As ProcessTasks
        Get
            Return _task
        End Get
        Set(ByVal value As ProcessTasks)
            _task = value
        End Set
    End Property
    Public Property StopProcessing() As Boolean
        Get
            Return _stopProcessing
        End Get
        Set(ByVal value As Boolean)
            _stopProcessing = value
        End Set
    End Property
    Public Property CalledByCommandLine() As Boolean
        Get
            Return _calledByCommandLine
        End Get
        Set(ByVal value As Boolean)
            _calledByCommandLine = value
        End Set
    End Property
    Public Property ProcessControlRun() As Boolean
        Get
            Return _processControlRun
        End Get
        Set(ByVal value As Boolean)
            _processControlRun = value
        End Set
    End Property
    Public Property CheckForPermissions() As Boolean
        Get
            Return _checkForPermissions
        End Get
        Set(ByVal value As Boolean)
            _checkForPermissions = value
        End Set
    End Property
    Public Property CheckForDuplicates() As Boolean
        Get
            Return _checkForDuplicates
        End Get
        Set(ByVal value As Boolean)
            _checkForDuplicates = value
        End Set
    End Property
    ''' <summary>
    ''' Combines the schema and data switches: it reads True only when
    ''' CheckSchemaForAdditionalObjects and CheckDataForAdditionalRows are both True, and assigning
    ''' it writes the same value to both. Example: schema True with data False reads False;
    ''' assigning True then makes both True.
    ''' </summary>
    Public Property CheckForExtra() As Boolean
        Get
            If _checkSchemaForAdditionalObjects And _dataCompareOptions.CheckFor.AdditionalRows Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            _checkSchemaForAdditionalObjects = value
            _dataCompareOptions.CheckFor.AdditionalRows = value
        End Set
    End Property
    ''' <summary>
    ''' Changes only the schema half of CheckForExtra, leaving CheckDataForAdditionalRows as it was.
    ''' </summary>
    Public Property CheckSchemaForAdditionalObjects As Boolean
        Get
            Return _checkSchemaForAdditionalObjects
        End Get
        Set(value As Boolean)
            _checkSchemaForAdditionalObjects = value
        End Set
    End Property
    Public Property CheckSchemaForDifferencesWithinObjects As Boolean
        Get
            Return _checkSchemaForDifferencesWithinObjects
        End Get
        Set(value As Boolean)
            _checkSchemaForDifferencesWithinObjects = value
        End Set
    End Property
    ''' <summary>
    ''' Same pairing as CheckForExtra, over CheckSchemaForDifferencesWithinObjects and
    ''' CheckDataForDifferencesWithinRows.
    ''' </summary>
    Public Property CheckForDifferences() As Boolean
        Get
            If _checkSchemaForDifferencesWithinObjects And _dataCompareOptions.CheckFor.DifferencesWithinRows Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            _checkSchemaForDifferencesWithinObjects = value
            _dataCompareOptions.CheckFor.DifferencesWithinRows = value
        End Set
    End Property
    ''' <summary>
    ''' Schema half of CheckForMissing; setting it alone leaves CheckDataForMissingRows untouched.
    ''' </summary>
    Public Property CheckSchemaForMissingObjects As Boolean
        Get
            Return _checkSchemaForMissingObjects
        End Get
        Set(ByVal value As Boolean)
            _checkSchemaForMissingObjects = value
        End Set
    End Property
    ''' <summary>
    ''' Same pairing again, over CheckSchemaForMissingObjects and CheckDataForMissingRows.
    ''' </summary>
    Public Property CheckForMissing() As Boolean
        Get
            If _checkSchemaForMissingObjects And _dataCompareOptions.CheckFor.MissingRows Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            _checkSchemaForMissingObjects = value
            _dataCompareOptions.CheckFor.MissingRows = value
        End Set
    End Property
    Friend Property TempUniqueKey As String
        Get
            Return _TempUniqueKey
        End Get
        Set(value As String)
            _TempUniqueKey = value
        End Set
    End Property

    ''' <summary>
    ''' Empty until DataComparisonScenarioSet probes this side over distributed queries; it then
    ''' holds the resolved address with GetInstanceNameFromString's result appended, or the plain
    ''' server name when only the name-based retry worked.
    ''' </summary>
    Public ReadOnly Property ServerTargetAsIP() As String
        Get
            Return _serverTargetAsIP
        End Get
    End Property
    Public ReadOnly Property ServerSourceAsIP() As String
        Get
            Return _serverSourceAsIP
        End Get
    End Property

    'Used when Single DB Compare is used in the configuration file
    Public Property DataComparisonDBPassWord() As String
        Get
            Return _dataComparisonDBPassWord
        End Get
        Set(ByVal value As String)
            _dataComparisonDBPassWord = value
        End Set
    End Property
    Public Property DataComparisonDBUserName() As String
        Get
            Return _dataComparisonDBUserName
        End Get
        Set(ByVal value As String)
            _dataComparisonDBUserName = value
        End Set
    End Property
    Public Property DataComparisonDB() As String
        Get
            Return _dataComparisonDB
        End Get
        Set(ByVal value As String)
            _dataComparisonDB = value
        End Set
    End Property
    Public Property DataComparisonServer() As String
        Get
            Return _dataComparisonServer
        End Get
        Set(ByVal value As String)
            _dataComparisonServer = value
        End Set
    End Property
    ''' <summary>
    ''' DataComparisonScenarioSet overwrites whatever is assigned here.
    ''' </summary>
    Public Property DataComparisonScenario() As DataComparisonScenarios
        Get
            Return _dataComparisonScenario
        End Get
        Set(ByVal value As DataComparisonScenarios)
            _dataComparisonScenario = value
        End Set
    End Property
    Public Property UseFileForSelections() As Boolean
        Get
            Return _useFileForSelections
        End Get
        Set(ByVal value As Boolean)
            _useFileForSelections = value
        End Set
    End Property
    ''' <summary>
    ''' Normalises a Nothing file name to an empty string and stores it on read.
    ''' </summary>
    Public Property CurrentSelectionsFileName() As String
        Get
            If _currentSelectionsFileName Is Nothing Then _currentSelectionsFileName = String.Empty
            Return _currentSelectionsFileName
        End Get
        Set(ByVal value As String)
            _currentSelectionsFileName = value
        End Set
    End Property
    Public Property SaveCurrentSelections() As Boolean
        Get
            Return _saveCurrentSelections
        End Get
        Set(ByVal value As Boolean)
            _saveCurrentSelections = value
        End Set
    End Property
    ''' <summary>
    ''' The default already carries its own quotes, so a replacement path with spaces needs them too
    ''' if the command line is built from this text as is.
    ''' </summary>
    Public Property DiffCommand() As String
        Get
            Return _diffCommand
        End Get
        Set(ByVal value As String)
            _diffCommand = value
        End Set
    End Property
    Public Property DiffArgs() As String
        Get
            Return _diffArgs
        End Get
        Set(ByVal value As String)
            _diffArgs = value
        End Set
    End Property
    Public Property UpdateDBAutomatically() As Boolean
        Get
            Return _updateDBAutomatically
        End Get
        Set(ByVal value As Boolean)
            _updateDBAutomatically = value
        End Set
    End Property
    ''' <summary>
    ''' Friend, unlike its neighbours, so only code in this assembly can change the Changes mode.
    ''' </summary>
    Friend Property ChangeSetting() As Changes
        Get
            Return _changeSetting
        End Get
        Set(ByVal value As Changes)
            _changeSetting = value
        End Set
    End Property
    Public Property OverwriteReportFileIfExists As Boolean
        Get
            Return _OverwriteReportFileIfExists
        End Get
        Set(value As Boolean)
            _OverwriteReportFileIfExists = value
        End Set
    End Property
    Public Property ForceKillBuildTarget As Boolean
        Get
            Return _ForceKillBuildTarget
        End Get
        Set(value As Boolean)
            _ForceKillBuildTarget = value
        End Set
    End Property
    Public Property ReportFileName() As String
        Get
            Return _reportFileName
        End Get
        Set(ByVal value As String)
            _reportFileName = value
        End Set
    End Property
    Public Property CreateRpt() As Boolean
        Get
            Return _createRpt
        End Get
        Set(ByVal value As Boolean)
            _createRpt = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults come from the field initializers: root derivation off, recursion off,
    ''' missing-folder warnings on.
    ''' </summary>
    Public Property DeriveRootDirectoryFromSettingsFileLocation() As Boolean
        Get
            Return _deriveRootDirectoryFromSettingsFileLocation
        End Get
        Set(ByVal value As Boolean)
            _deriveRootDirectoryFromSettingsFileLocation = value
        End Set
    End Property
    Public Property RecurseObjectFolders() As Boolean
        Get
            Return _recurseObjectFolders
        End Get
        Set(ByVal value As Boolean)
            _recurseObjectFolders = value
        End Set
    End Property
    Public Property LogMissingBuildFolderWarnings() As Boolean
        Get
            Return _logMissingBuildFolderWarnings
        End Get
        Set(ByVal value As Boolean)
            _logMissingBuildFolderWarnings = value
        End Set
    End Property
    ''' <summary>
    ''' Also assigned by the VisualStudioDatabaseProjectFile setter, which replaces it with the
    ''' project file's folder.
    ''' </summary>
    Public Property ScriptsRootDir() As String
        Get
            Return _scriptsRootDir
        End Get
        Set(ByVal value As String)
            _scriptsRootDir = value
        End Set
    End Property

    Public Property UserLocations() As String
        Get
            Return _userLocations
        End Get
        Set(ByVal value As String)
            _userLocations = value
        End Set
    End Property
    Public Property CheckUserDefinedFunctions() As Boolean
        Get
            Return _checkUserDefinedFunctions
        End Get
        Set(ByVal value As Boolean)
            _checkUserDefinedFunctions = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the shared options' Compare flag rather than a field of this class.
    ''' </summary>
    Public Property CheckData() As Boolean
        Get
            Return _dataCompareOptions.Compare
        End Get
        Set(ByVal value As Boolean)
            _dataCompareOptions.Compare = value
        End Set
    End Property
    ''' <summary>
    ''' These three set only the data half; CheckForExtra, CheckForDifferences and CheckForMissing
    ''' set the schema and data halves together.
    ''' </summary>
    Public Property CheckDataForAdditionalRows() As Boolean
        Get
            Return _dataCompareOptions.CheckFor.AdditionalRows
        End Get
        Set(ByVal value As Boolean)
            _dataCompareOptions.CheckFor.AdditionalRows = value
        End Set
    End Property
    Public Property CheckDataForDifferencesWithinRows() As Boolean
        Get
            Return _dataCompareOptions.CheckFor.DifferencesWithinRows
        End Get
        Set(ByVal value As Boolean)
            _dataCompareOptions.CheckFor.DifferencesWithinRows = value
        End Set
    End Property
    Public Property CheckDataForMissingRows() As Boolean
        Get
            Return _dataCompareOptions.CheckFor.MissingRows
        End Get
        Set(ByVal value As Boolean)
            _dataCompareOptions.CheckFor.MissingRows = value
        End Set
    End Property
    Public Property CheckTriggers() As Boolean
        Get
            Return _checkTriggers
        End Get
        Set(ByVal value As Boolean)
            _checkTriggers = value
        End Set
    End Property
    Public Property CheckViews() As Boolean
        Get
            Return _checkViews
        End Get
        Set(ByVal value As Boolean)
            _checkViews = value
        End Set
    End Property
    Public Property CheckTables() As Boolean
        Get
            Return _checkTables
        End Get
        Set(ByVal value As Boolean)
            _checkTables = value
        End Set
    End Property
    Public Property CheckStoredProcs() As Boolean
        Get
            Return _checkStoredProcs
        End Get
        Set(ByVal value As Boolean)
            _checkStoredProcs = value
        End Set
    End Property
    Public Property CheckRules() As Boolean
        Get
            Return _checkRules
        End Get
        Set(ByVal value As Boolean)
            _checkRules = value
        End Set
    End Property
    Public Property CheckDefaults() As Boolean
        Get
            Return _checkDefaults
        End Get
        Set(ByVal value As Boolean)
            _checkDefaults = value
        End Set
    End Property

    Public Property CheckUserDefinedDataTypes() As Boolean
        Get
            Return _checkUserDefinedDataTypes
        End Get
        Set(ByVal value As Boolean)
            _checkUserDefinedDataTypes = value
        End Set
    End Property
    Public Property CheckUsers() As Boolean
        Get
            Return _checkUsers
        End Get
        Set(ByVal value As Boolean)
            _checkUsers = value
        End Set
    End Property
    Public Property CheckRoles() As Boolean
        Get
            Return _checkRoles
        End Get
        Set(ByVal value As Boolean)
            _checkRoles = value
        End Set
    End Property
    Public Property CheckLogins() As Boolean
        Get
            Return _checkLogins
        End Get
        Set(ByVal value As Boolean)
            _checkLogins = value
        End Set
    End Property
    ''' <summary>
    ''' True by default, unlike the other display or check switches.
    ''' </summary>
    Public Property ShowSchemaGUI() As Boolean
        Get
            Return _showSchemaGUI
        End Get
        Set(ByVal value As Boolean)
            _showSchemaGUI = value
        End Set
    End Property
    ''' <summary>
    ''' Source database name. DataComparisonScenarioSet's local probes read dbSource and dbTarget
    ''' through g_oUserSettings, not through this instance's fields.
    ''' </summary>
    Public Property dbSource() As String
        Get
            Return _databaseSource
        End Get
        Set(ByVal value As String)
            _databaseSource = value
        End Set
    End Property
    Public Property PWDSource() As String
        Get
            Return _passwordSource
        End Get
        Set(ByVal value As String)
            _passwordSource = value
        End Set
    End Property
    Public Property UIDSource() As String
        Get
            Return _userIDSource
        End Get
        Set(ByVal value As String)
            _userIDSource = value
        End Set
    End Property
    ''' <summary>
    ''' The two NT authentication switches choose the Trusted_Connection form of the OPENROWSET
    ''' probe for that side instead of embedding its user and password.
    ''' </summary>
    Public Property UseNTAuthenticationTarget() As Boolean
        Get
            Return _useNTAuthenticationTarget
        End Get
        Set(ByVal value As Boolean)
            _useNTAuthenticationTarget = value
        End Set
    End Property
    Public Property UseNTAuthenticationSource() As Boolean
        Get
            Return _useNTAuthenticationSource
        End Get
        Set(ByVal value As Boolean)
            _useNTAuthenticationSource = value
        End Set
    End Property
    ''' <summary>
    ''' May be replaced with the server's reported name by DataComparisonScenarioSet when given as
    ''' (local) or a dot.
    ''' </summary>
    Public Property ServerSource() As String
        Get
            Return _serverSource
        End Get
        Set(ByVal value As String)
            _serverSource = value
        End Set
    End Property
    Public Property UseScriptsForDB() As Boolean
        Get
            Return _useScriptsForDB
        End Get
        Set(ByVal value As Boolean)
            _useScriptsForDB = value
        End Set
    End Property
    Public Property DynamicallyAssignNewDBName() As Boolean
        Get
            Return _dynamicallyAssignNewDBName
        End Get
        Set(ByVal value As Boolean)
            _dynamicallyAssignNewDBName = value
        End Set
    End Property
    ''' <summary>
    ''' Friend file-type settings, stored only.
    ''' </summary>
    Friend Property FileTypesLoadAll As Boolean
        Get
            Return _FileTypesLoadAll
        End Get
        Set(value As Boolean)
            _FileTypesLoadAll = value
        End Set
    End Property
    Friend Property FileTypes As String
        Get
            Return _FileTypes
        End Get
        Set(value As String)
            _FileTypes = value
        End Set
    End Property
    Public Property DropDBAfterProcessing() As Boolean
        Get
            Return _dropDBAfterProcessing
        End Get
        Set(ByVal value As Boolean)
            _dropDBAfterProcessing = value
        End Set
    End Property

    ''' <summary>
    ''' Will drop the target database if it exist and create a new one from the source database
    ''' It will create just a copy of the source database. No selective objects there afterwards
    ''' </summary>
    Public Property DropDBIfExistsForCpyDB() As Boolean
        Get
            Return _dropDBIfExistsForCpyDB
        End Get
        Set(ByVal value As Boolean)
            _dropDBIfExistsForCpyDB = value
        End Set
    End Property

    ''' <summary>
    ''' Target database name, also embedded bracketed and escaped in the distributed probe that runs
    ''' on the source.
    ''' </summary>
    Public Property dbTarget() As String
        Get
            Return _databaseTarget
        End Get
        Set(ByVal value As String)
            _databaseTarget = value
        End Set
    End Property
    Public Property PWDTarget() As String
        Get
            Return _passwordTarget
        End Get
        Set(ByVal value As String)
            _passwordTarget = value
        End Set
    End Property
    Public Property UIDTarget() As String
        Get
            Return _userIDTarget
        End Get
        Set(ByVal value As String)
            _userIDTarget = value
        End Set
    End Property
    ''' <summary>
    ''' May be replaced with the reported name in the same way as ServerSource.
    ''' </summary>
    Public Property ServerTarget() As String
        Get
            Return _serverTarget
        End Get
        Set(ByVal value As String)
            _serverTarget = value
        End Set
    End Property

    ''' <summary>
    ''' Scripts queued for the target database before changes. CustomScriptsBeforeChanges,
    ''' AddAdhocScript_TargetDB_BeforeChanges and GetAdhocScripts_TargetDB_BeforeChanges share this
    ''' one list and create it on demand; the Clear method swaps in a new list instead.
    ''' </summary>
    Private _adhocScriptsTargetDBBeforeCollection As List(Of String)
    Public Sub ClearAdhocScriptsCollection_TargetDB_BeforeChanges()
        _adhocScriptsTargetDBBeforeCollection = New List(Of String)
    End Sub
    Friend Property CustomScriptsBeforeChanges As List(Of String)
        Get
            If _adhocScriptsTargetDBBeforeCollection Is Nothing Then _adhocScriptsTargetDBBeforeCollection = New List(Of String)
            Return _adhocScriptsTargetDBBeforeCollection
        End Get
        Set(value As List(Of String))
            _adhocScriptsTargetDBBeforeCollection = value
        End Set
    End Property
    ''' <summary>
    ''' sItem is ByRef but only read; it is appended as given, duplicates included.
    ''' </summary>
    Public Sub AddAdhocScript_TargetDB_BeforeChanges(ByRef sItem As String)
        If _adhocScriptsTargetDBBeforeCollection Is Nothing Then _adhocScriptsTargetDBBeforeCollection = New List(Of String)
        _adhocScriptsTargetDBBeforeCollection.Add(sItem)
    End Sub
    Public Function GetAdhocScripts_TargetDB_BeforeChanges() As List(Of String)
        If _adhocScriptsTargetDBBeforeCollection Is Nothing Then _adhocScriptsTargetDBBeforeCollection = New List(Of String)
        Return _adhocScriptsTargetDBBeforeCollection
    End Function
    ''' <summary>
    ''' Same arrangement as the before-changes list, for scripts run after changes.
    ''' </summary>
    Private _adhocScriptsTargetDBAfterCollection As List(Of String)
    Public Sub ClearAdhocScriptsCollection_TargetDB_AfterChanges()
        _adhocScriptsTargetDBAfterCollection = New List(Of String)
    End Sub
    Friend Property CustomScriptsAfterChanges As List(Of String)
        Get
            If _adhocScriptsTargetDBAfterCollection Is Nothing Then _adhocScriptsTargetDBAfterCollection = New List(Of String)
            Return _adhocScriptsTargetDBAfterCollection
        End Get
        Set(value As List(Of String))
            _adhocScriptsTargetDBAfterCollection = value
        End Set
    End Property
    Public Sub AddAdhocScript_TargetDB_AfterChanges(ByRef sItem As String)
        If _adhocScriptsTargetDBAfterCollection Is Nothing Then _adhocScriptsTargetDBAfterCollection = New List(Of String)
        _adhocScriptsTargetDBAfterCollection.Add(sItem)
    End Sub
    Public Function GetAdhocScripts_TargetDB_AfterChanges() As List(Of String)
        If _adhocScriptsTargetDBAfterCollection Is Nothing Then _adhocScriptsTargetDBAfterCollection = New List(Of String)
        Return _adhocScriptsTargetDBAfterCollection
    End Function
    ''' <summary>
    ''' Returns the live list, so callers add views to retry directly on the returned reference.
    ''' </summary>
    Public Function GetViewsToRetry() As List(Of String)
        If _viewsToRetry Is Nothing Then
            _viewsToRetry = New List(Of String)
        End If
        Return _viewsToRetry
    End Function

    Public Sub ClearViewsToRetry()
        _viewsToRetry = New List(Of String)
    End Sub
    ''' <summary>
    ''' Empties the current list in place, unlike ClearViewsToRetry, so references obtained from
    ''' GetViewsToRetry see it empty.
    ''' </summary>
    Public Sub SetViewsToRetryToNothing()
        _viewsToRetry.Clear()
    End Sub

    ''' <summary>
    ''' The probe runs on the source server and reaches the target with the target's credentials;
    ''' _serverTargetAsIP is rewritten through the ByRef argument.
    ''' </summary>
    Private Function CanSourceTalkToTargetDistributed(ByRef oTSQL As TSQL) As Boolean
        Return CanTalkViaDistributedQueries(_serverTarget, _userIDTarget, _passwordTarget, _databaseTarget, _useNTAuthenticationTarget, _serverTargetAsIP, TSQL.Server.Source, oTSQL)
    End Function
    ''' <summary>
    ''' Asks the ExecuteOn server to open an ad hoc OPENROWSET connection to ServerName and query
    ''' INFORMATION_SCHEMA.DOMAINS in DatabaseName, returning True when the statement runs.
    ''' ServerAsIP is always overwritten, first with the resolved address and then with ServerName
    ''' if only the name-based retry succeeds.
    ''' </summary>
    Private Function CanTalkViaDistributedQueries(ServerName As String, UID As String, PWD As String, DatabaseName As String, UsesWindowsAuthentication As Boolean, ByRef ServerAsIP As String, ByVal ExecuteOn As TSQL.Server, ByRef oTSQL As TSQL) As Boolean
        Dim sReturn As Boolean
        Dim sQueryError As String = String.Empty
        Dim queryToExecute As String
        ' The provider depends on the version of the server that runs the query, not of the server
        ' being reached.
        Dim iVersion As Integer = IIf(ExecuteOn = TSQL.Server.Source, oTSQL.SourceServerVersion, oTSQL.TargetServerVersion)
        ' The machine part of ServerName is resolved to an address and the instance part is
        ' appended back, so a named instance keeps its suffix after the address.
        ServerAsIP = Hostname_IP.IPAddress(GetMachineNameFromString(ServerName))
        ServerAsIP = ServerAsIP + GetInstanceNameFromString(ServerName)
        ' DatabaseName sits in brackets inside a quoted string, so ] is doubled for the identifier
        ' and then ' for the literal: Sales]'Q becomes Sales]]''Q.
        Dim safeDatabaseName As String = Replace(Replace(DatabaseName, "]", "]]"), "'", "''")

        If UsesWindowsAuthentication Then
            ' Versions up to 8 use the SQLOLEDB provider and later ones SQLNCLI; the inner
            ' statement is the same in all four variants.
            If iVersion <= 8 Then
                queryToExecute = "select * from OPENROWSET('SQLOLEDB','Server=" + ServerAsIP + ";Trusted_Connection=yes','if exists(select 1 from [" + safeDatabaseName + "].INFORMATION_SCHEMA.DOMAINS)select 1 else select 0')"

            Else
                queryToExecute = "select * from OPENROWSET('SQLNCLI','Server=" + ServerAsIP + ";Trusted_Connection=yes','if exists(select 1 from [" + safeDatabaseName + "].INFORMATION_SCHEMA.DOMAINS)select 1 else select 0')"
            End If
        Else
            ' Quotes are doubled because UID and PWD go inside single-quoted literals; these are
            ' ByVal parameters, so the stored settings keep their original text.
            If UID.Contains("'") Then
                UID = UID.Replace("'", "''")
            End If
            If PWD.Contains("'") Then
                PWD = PWD.Replace("'", "''")
            End If
            If iVersion <= 8 Then
                ' The older form passes data source, user and password as three separate quoted
                ' arguments rather than one connection string.
                queryToExecute = "select * from OPENROWSET('SQLOLEDB','" + ServerAsIP + "';'" + UID + "';'" + PWD + "','if exists(select 1 from [" + safeDatabaseName + "].INFORMATION_SCHEMA.DOMAINS)select 1 else select 0')"
            Else
                queryToExecute = "select * from OPENROWSET('SQLNCLI','Server=" + ServerAsIP + ";UID=" + UID + ";PWD=" + PWD + "','if exists(select 1 from [" + safeDatabaseName + "].INFORMATION_SCHEMA.DOMAINS)select 1 else select 0')"
            End If
        End If
        sReturn = False
        ' Only whether ExecuteNoRs reports success counts; the select 1 or select 0 result is
        ' never read.
        If oTSQL.ExecuteNoRs(ExecuteOn, queryToExecute, sQueryError) Then
            sReturn = True
        Else
            ' When address lookup changed the text, the same query is retried with ServerName in
            ' place of every occurrence of the address; if the two already match there is nothing
            ' different to retry and the result stays False.
            If Not ServerAsIP = ServerName Then
                'An IP was not returned so try the machine name using sql
                queryToExecute = queryToExecute.Replace(ServerAsIP, ServerName)
                If oTSQL.ExecuteNoRs(ExecuteOn, queryToExecute, sQueryError) Then
                    ' Records the name form as the working address for that side, visible through
                    ' the matching AsIP property.
                    ServerAsIP = ServerName
                    sReturn = True
                End If
            End If
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Mirror of CanSourceTalkToTargetDistributed: runs on the target, reaches the source with the
    ''' source's credentials and rewrites _serverSourceAsIP.
    ''' </summary>
    Private Function CanTargetTalkToSourceDistributed(ByRef oTSQL As TSQL) As Boolean
        Return CanTalkViaDistributedQueries(_serverSource, _userIDSource, _passwordSource, _databaseSource, _useNTAuthenticationSource, _serverSourceAsIP, TSQL.Server.Target, oTSQL)
    End Function
    ''' <summary>
    ''' Used when both databases sit on one server: runs a three-part-name probe against sDB on
    ''' ExecuteOnServer. Only ] is doubled since the name is not inside a string literal, and the
    ''' ByRef parameters are left unchanged.
    ''' </summary>
    Private Function CanServerTalkToServerLocal(ByRef ExecuteOnServer As TSQL.Server, ByRef sDB As String, ByRef oTSQL As TSQL) As Boolean
        Dim sQueryError As String
        Dim queryToExecute As String = "if exists(select 1 from [" + Replace(sDB, "]", "]]") + "].INFORMATION_SCHEMA.DOMAINS)select 1 else select 0"
        sQueryError = String.Empty
        Return oTSQL.ExecuteNoRs(ExecuteOnServer, queryToExecute, sQueryError)
    End Function

    ''' <summary>
    ''' Chooses which side runs the data comparison: it resolves (local) and dot server names, then
    ''' tries cross-database access on a shared server or OPENROWSET access across servers, source
    ''' first then target, and falls back to UseDBG. It opens its own TSQL instance and disconnects
    ''' it in the Finally block.
    ''' </summary>
    Public Sub DataComparisonScenarioSet()
        Dim otsql As TSQL = Nothing
        Dim ds As SqlDataReader = Nothing
        Try
            Dim sError As String = String.Empty
            Dim queryToExecute As String
            otsql = New TSQL

            'Make sure that local and . always gets switched to the actual names - then the check for the servers being the same will work
            If LCase(_serverSource) = "(local)" Or _serverSource = "." Then
                'Retrieve the actual name of the local server 
                queryToExecute = "select SERVERPROPERTY('ServerName')"
                ' Only the (local) test ignores case; a dot must match exactly. A failed lookup
                ' throws with the error text from ExecuteWithRs, and when no row comes back the
                ' name stays as given.
                If Not otsql.ExecuteWithRs(TSQL.Server.Source, queryToExecute, sError, ds) Then
                    Throw New Exception(sError)
                End If
                If ds.HasRows Then
                    ds.Read()
                    ' The reported name replaces _serverSource, so ServerSource returns it from
                    ' now on.
                    _serverSource = CStr(ds(0))
                End If
                ' The reader is closed before ds is reused for the target lookup.
                ds.Close()
            End If

            If LCase(_serverTarget) = "(local)" Or _serverTarget = "." Then
                'Retrieve the actual name of the local server 
                queryToExecute = "select SERVERPROPERTY('ServerName')"
                If Not otsql.ExecuteWithRs(TSQL.Server.Target, queryToExecute, sError, ds) Then
                    Throw New Exception(sError)
                End If
                If ds.HasRows Then
                    ds.Read()
                    _serverTarget = CStr(ds(0))
                End If
                ds.Close()
            End If
            ' Plain string equality decides sameness, so one server reached by two spellings, such
            ' as an address and a name, counts as two and goes to the distributed probes.
            If _serverTarget = _serverSource Then
                _serversAreTheSame = True
            Else
                _serversAreTheSame = False
            End If

            'Answer: from the information given by the user, what is the Data Comparison Scenario?
            'we need to know what scenario we are facing so that we can tell whether a test comparisson between source and target will actually work on the tool's behalf
            'If not, then the delta queries will have to run from the DBGhost engine instead
            If _serversAreTheSame Then
                'The Source and Target servers are the same.. so the DBs should be on different instances (flagged when registering a server and checking that the databases are the same, then daisy chaining our Target Database Definitions Combo List; the known database should be the target and the suggested database being selected in the query window being the source
                If CanServerTalkToServerLocal(TSQL.Server.Source, g_oUserSettings.dbTarget, otsql) Then
                    ' Same server: first the source reads the target database by three-part name,
                    ' then the target reads the source database; if neither works the comparison
                    ' falls back to UseDBG.
                    _dataComparisonScenario = DataComparisonScenarios.UseSource
                ElseIf CanServerTalkToServerLocal(TSQL.Server.Target, g_oUserSettings.dbSource, otsql) Then
                    _dataComparisonScenario = DataComparisonScenarios.UseTarget
                Else
                    _dataComparisonScenario = DataComparisonScenarios.UseDBG
                End If
            ElseIf CanSourceTalkToTargetDistributed(otsql) Then
                _dataComparisonScenario = DataComparisonScenarios.UseSource
            ElseIf CanTargetTalkToSourceDistributed(otsql) Then
                _dataComparisonScenario = DataComparisonScenarios.UseTarget
            Else
                _dataComparisonScenario = DataComparisonScenarios.UseDBG
            End If
        Finally
            ' Runs on success and on failure, so the reader and the connection are released even
            ' when a local-name lookup throws.
            If Not ds Is Nothing Then
                If ds.IsClosed = False Then
                    ds.Close()
                End If
            End If
            If Not otsql Is Nothing Then
                otsql.Disconnect()
            End If
        End Try
    End Sub
    Friend Property EnableCustomScripts() As Boolean
        Get
            Return _enableCustomScripts
        End Get
        Set(ByVal value As Boolean)
            _enableCustomScripts = value
        End Set
    End Property
    Private _enableCustomScripts As Boolean

    ''' <summary>
    ''' Scripts run before a build; the getter and AddBeforeBuildScript create the list on demand,
    ''' while ClearBeforeBuildScriptsCollection swaps in a new one.
    ''' </summary>
    Private _beforeBuildScriptsCollection As List(Of String)
    Public Sub ClearBeforeBuildScriptsCollection()
        _beforeBuildScriptsCollection = New List(Of String)
    End Sub
    Friend Property BeforeBuildScripts As List(Of String)
        Get
            If _beforeBuildScriptsCollection Is Nothing Then _beforeBuildScriptsCollection = New List(Of String)
            Return _beforeBuildScriptsCollection
        End Get
        Set(value As List(Of String))
            _beforeBuildScriptsCollection = value
        End Set
    End Property
    Public Sub AddBeforeBuildScript(ByRef sItem As String)
        If _beforeBuildScriptsCollection Is Nothing Then _beforeBuildScriptsCollection = New List(Of String)
        _beforeBuildScriptsCollection.Add(sItem)
    End Sub
    ''' <summary>
    ''' Same arrangement for scripts run after a build.
    ''' </summary>
    Private _afterBuildScriptsCollection As List(Of String)
    Public Sub ClearAfterBuildScriptsCollection()
        _afterBuildScriptsCollection = New List(Of String)
    End Sub
    Friend Property AfterBuildScripts As List(Of String)
        Get
            If _afterBuildScriptsCollection Is Nothing Then _afterBuildScriptsCollection = New List(Of String)
            Return _afterBuildScriptsCollection
        End Get
        Set(value As List(Of String))
            _afterBuildScriptsCollection = value
        End Set
    End Property
    Public Sub AddAfterBuildScript(ByRef sItem As String)
        If _afterBuildScriptsCollection Is Nothing Then _afterBuildScriptsCollection = New List(Of String)
        _afterBuildScriptsCollection.Add(sItem)
    End Sub
    Public Sub ClearTablesToCompareCollection()
        ' This empties the options' table list in place. A cached GetDataTableRules lookup is
        ' dropped too, so the next call rebuilds it from the emptied list.
        _dataCompareOptions.CheckFor.UserSuppliedTableList.Clear()
        _dataTableRules = Nothing
    End Sub
    ''' <summary>
    ''' Adds a table with the default rule set: all three row checks on, foreign keys disabled,
    ''' identity column not ignored, no filter, triggers fired, no column list and UseSourceValue
    ''' for missing columns on insert.
    ''' </summary>
    Public Sub AddTableToCompare(ByVal sItem As String)
        AddDataTableToCompare(sItem, True, True, True, True, False, String.Empty, True, New List(Of String)().ToArray, DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue)
    End Sub
    ''' <summary>
    ''' Builds one per-table rule and appends it to UserSuppliedTableList, which GetDataTableRules
    ''' and GetTablesToCompare read back.
    ''' </summary>
    Public Sub AddDataTableToCompare(ByVal sItem As String, ByVal checkforAdditionalRows As Boolean, ByVal checkforDifferencesWithinRows As Boolean, ByVal checkforMissingRows As Boolean, ByVal DisableForeignKeys As Boolean, ByVal IgnoreIdentityColumn As Boolean, ByVal FilterWhereClause As String, ByVal FireTriggers As Boolean, ByVal SuppliedColumnList() As String, ByVal RuleForMissingColumnsOnInsert As DataComparisonOptionsRulesForMissingColumnsOnInsert)
        Dim schema As String = String.Empty
        Dim tbl As String = String.Empty
        Dim t As DataComparisonOptionsForTables = Nothing
        ' SeperateOwnerNameFromString splits sItem, and its outputs land in schema and tbl, which
        ' become the rule's schema and name.
        SeperateOwnerNameFromString(sItem, schema, tbl)
        t.schema = schema
        t.name = tbl
        t.checkforAdditionalRows = checkforAdditionalRows
        t.checkforDifferencesWithinRows = checkforDifferencesWithinRows
        t.checkforMissingRows = checkforMissingRows
        t.DisableForeignKeys = DisableForeignKeys
        t.IgnoreIdentityColumn = IgnoreIdentityColumn
        t.FilterWhereClause = FilterWhereClause
        t.FireTriggers = FireTriggers
        ' The column array is copied into a fresh list, so later changes to the caller's array do
        ' not reach the stored rule.
        t.SuppliedColumnList = New List(Of String)
        t.SuppliedColumnList.AddRange(SuppliedColumnList)
        t.RuleForMissingColumnsOnInsert = RuleForMissingColumnsOnInsert
        ' No duplicate check here; adding one table twice makes the next GetDataTableRules call
        ' throw on the repeated key.
        _dataCompareOptions.CheckFor.UserSuppliedTableList.Add(t)
        _dataTableRules = Nothing
    End Sub
    ''' <summary>
    ''' Builds a new list on each call, in the order tables were added and with duplicates kept;
    ''' editing the returned list does not change the settings.
    ''' </summary>
    Public Function GetTablesToCompare() As List(Of String)
        Dim tbls As List(Of String) = New List(Of String)
        Dim s As String
        For Each row In _dataCompareOptions.CheckFor.UserSuppliedTableList
            s = String.Concat("[", row.schema, "].[", row.name, "]")
            tbls.Add(s)
        Next
        Return tbls
    End Function
    ''' <summary>
    ''' Each script-folder list follows one pattern: the Clear method swaps in a new empty list, so
    ''' references taken earlier keep the old contents; the Add method and the getter create the
    ''' list if it is Nothing; the setter stores whatever it is given, Nothing included.
    ''' </summary>
    Public Sub ScriptsUserDefinedFunctionsClear()
        _scriptsUserDefinedFunctions = New List(Of String)
    End Sub
    Public Sub ScriptsUserDefinedFunctionsAdd(ByVal vData As String)
        If _scriptsUserDefinedFunctions Is Nothing Then _scriptsUserDefinedFunctions = New List(Of String)
        _scriptsUserDefinedFunctions.Add(vData)
    End Sub
    Public Property ScriptsUserDefinedFunctions() As List(Of String)
        Get
            If _scriptsUserDefinedFunctions Is Nothing Then _scriptsUserDefinedFunctions = New List(Of String)
            Return _scriptsUserDefinedFunctions
        End Get
        Set(ByVal value As List(Of String))
            _scriptsUserDefinedFunctions = value
        End Set
    End Property
    Public Sub ScriptsStoredProcsClear()
        _scriptsStoredProcs = New List(Of String)
    End Sub
    Public Sub ScriptsStoredProcsAdd(ByVal vData As String)
        If _scriptsStoredProcs Is Nothing Then _scriptsStoredProcs = New List(Of String)
        _scriptsStoredProcs.Add(vData)
    End Sub
    Public Property ScriptsStoredProcs() As List(Of String)
        Get
            If _scriptsStoredProcs Is Nothing Then _scriptsStoredProcs = New List(Of String)
            Return _scriptsStoredProcs
        End Get
        Set(ByVal value As List(Of String))
            _scriptsStoredProcs = value
        End Set
    End Property
    Public Sub ScriptsDataClear()
        _scriptsData = New List(Of String)
    End Sub
    Public Sub ScriptsDataAdd(ByVal vData As String)
        If _scriptsData Is Nothing Then _scriptsData = New List(Of String)
        _scriptsData.Add(vData)
    End Sub
    Public Property ScriptsData() As List(Of String)
        Get
            If _scriptsData Is Nothing Then _scriptsData = New List(Of String)
            Return _scriptsData
        End Get
        Set(ByVal value As List(Of String))
            _scriptsData = value
        End Set
    End Property
    ''' <summary>
    ''' These Friend lists use the same lazy pattern with their backing fields declared after them;
    ''' those with no Clear method are reset through the setter or by calling Clear on the returned
    ''' list, as the project-file setter does.
    ''' </summary>
    Friend Property ScriptsXMLSchemaCollections As List(Of String)
        Get
            If XMLSchemaCollections Is Nothing Then XMLSchemaCollections = New List(Of String)
            Return XMLSchemaCollections
        End Get
        Set(ByVal value As List(Of String))
            XMLSchemaCollections = value
        End Set
    End Property
    Friend Sub ScriptsXMLSchemaCollectionsAdd(ByVal item As String)
        If XMLSchemaCollections Is Nothing Then XMLSchemaCollections = New List(Of String)
        XMLSchemaCollections.Add(item)
    End Sub
    Private XMLSchemaCollections As List(Of String)
    Friend Property ScriptsSchemas As List(Of String)
        Get
            If Schemas Is Nothing Then Schemas = New List(Of String)
            Return Schemas
        End Get
        Set(ByVal value As List(Of String))
            Schemas = value
        End Set
    End Property
    Friend Sub ScriptsSchemasAdd(ByVal item As String)
        If Schemas Is Nothing Then Schemas = New List(Of String)
        Schemas.Add(item)
    End Sub
    Private Schemas As List(Of String)
    Friend Property ScriptsAssemblies As List(Of String)
        Get
            If Assemblies Is Nothing Then Assemblies = New List(Of String)
            Return Assemblies
        End Get
        Set(ByVal value As List(Of String))
            Assemblies = value
        End Set
    End Property
    Friend Sub ScriptsAssembliesAdd(ByVal item As String)
        If Assemblies Is Nothing Then Assemblies = New List(Of String)
        Assemblies.Add(item)
    End Sub
    Private Assemblies As List(Of String)
    Friend Property ScriptsDDLTriggers As List(Of String)
        Get
            If DDLTriggers Is Nothing Then DDLTriggers = New List(Of String)
            Return DDLTriggers
        End Get
        Set(ByVal value As List(Of String))
            DDLTriggers = value
        End Set
    End Property
    Friend Sub ScriptsDDLTriggersAdd(ByVal item As String)
        If DDLTriggers Is Nothing Then DDLTriggers = New List(Of String)
        DDLTriggers.Add(item)
    End Sub
    Private DDLTriggers As List(Of String)
    Friend Property ScriptsServiceBrokerMessageTypes As List(Of String)
        Get
            If ServiceBrokerMessageTypes Is Nothing Then ServiceBrokerMessageTypes = New List(Of String)
            Return ServiceBrokerMessageTypes
        End Get
        Set(ByVal value As List(Of String))
            ServiceBrokerMessageTypes = value
        End Set
    End Property
    Private ServiceBrokerMessageTypes As List(Of String)

    Friend Sub ScriptsServiceBrokerMessageTypesAdd(ByVal item As String)
        If ServiceBrokerMessageTypes Is Nothing Then ServiceBrokerMessageTypes = New List(Of String)
        ServiceBrokerMessageTypes.Add(item)
    End Sub

    Friend Property ScriptsServiceBrokerContracts As List(Of String)
        Get
            If ServiceBrokerContracts Is Nothing Then ServiceBrokerContracts = New List(Of String)
            Return ServiceBrokerContracts
        End Get
        Set(ByVal value As List(Of String))
            ServiceBrokerContracts = value
        End Set
    End Property

    Private ServiceBrokerContracts As List(Of String)

    Friend Sub ScriptsServiceBrokerContractsAdd(ByVal item As String)
        If ServiceBrokerContracts Is Nothing Then ServiceBrokerContracts = New List(Of String)
        ServiceBrokerContracts.Add(item)
    End Sub

    Friend Property ScriptsServiceBrokerQueues As List(Of String)
        Get
            If ServiceBrokerQueues Is Nothing Then ServiceBrokerQueues = New List(Of String)
            Return ServiceBrokerQueues
        End Get
        Set(ByVal value As List(Of String))
            ServiceBrokerQueues = value
        End Set
    End Property
    Private ServiceBrokerQueues As List(Of String)
    Friend Sub ScriptsServiceBrokerQueuesAdd(ByVal item As String)
        If ServiceBrokerQueues Is Nothing Then ServiceBrokerQueues = New List(Of String)
        ServiceBrokerQueues.Add(item)
    End Sub

    Friend Property ScriptsServiceBrokerRoutes As List(Of String)
        Get
            If ServiceBrokerRoutes Is Nothing Then ServiceBrokerRoutes = New List(Of String)
            Return ServiceBrokerRoutes
        End Get
        Set(ByVal value As List(Of String))
            ServiceBrokerRoutes = value
        End Set
    End Property
    Private ServiceBrokerRoutes As List(Of String)

    Friend Sub ScriptsServiceBrokerRoutesAdd(ByVal item As String)
        If ServiceBrokerRoutes Is Nothing Then ServiceBrokerRoutes = New List(Of String)
        ServiceBrokerRoutes.Add(item)
    End Sub

    Friend Property ScriptsServiceBrokerServices As List(Of String)
        Get
            If ServiceBrokerServices Is Nothing Then ServiceBrokerServices = New List(Of String)
            Return ServiceBrokerServices
        End Get
        Set(ByVal value As List(Of String))
            ServiceBrokerServices = value
        End Set
    End Property
    Private ServiceBrokerServices As List(Of String)

    Friend Sub ScriptsServiceBrokerServicesAdd(ByVal item As String)
        If ServiceBrokerServices Is Nothing Then ServiceBrokerServices = New List(Of String)
        ServiceBrokerServices.Add(item)
    End Sub

    Friend Property ScriptsServiceBrokerRemoteServiceBindings As List(Of String)
        Get
            If ServiceBrokerRemoteServiceBindings Is Nothing Then ServiceBrokerRemoteServiceBindings = New List(Of String)
            Return ServiceBrokerRemoteServiceBindings
        End Get
        Set(ByVal value As List(Of String))
            ServiceBrokerRemoteServiceBindings = value
        End Set
    End Property
    Private ServiceBrokerRemoteServiceBindings As List(Of String)
    Friend Sub ScriptsServiceBrokerRemoteServiceBindingsAdd(ByVal item As String)
        If ServiceBrokerRemoteServiceBindings Is Nothing Then ServiceBrokerRemoteServiceBindings = New List(Of String)
        ServiceBrokerRemoteServiceBindings.Add(item)
    End Sub

    Friend Property ScriptsAggregateFunctions As List(Of String)
        Get
            If AggregateFunctions Is Nothing Then AggregateFunctions = New List(Of String)
            Return AggregateFunctions
        End Get
        Set(ByVal value As List(Of String))
            AggregateFunctions = value
        End Set
    End Property
    Private AggregateFunctions As List(Of String)
    Friend Sub ScriptsAggregateFunctionsAdd(ByVal item As String)
        If AggregateFunctions Is Nothing Then AggregateFunctions = New List(Of String)
        AggregateFunctions.Add(item)
    End Sub

    Friend Property ScriptsAsymmetricKeys As List(Of String)
        Get
            If AsymmetricKeys Is Nothing Then AsymmetricKeys = New List(Of String)
            Return AsymmetricKeys
        End Get
        Set(ByVal value As List(Of String))
            AsymmetricKeys = value
        End Set
    End Property
    Private AsymmetricKeys As List(Of String)

    Friend Sub ScriptsAsymmetricKeysAdd(ByVal item As String)
        If AsymmetricKeys Is Nothing Then AsymmetricKeys = New List(Of String)
        AsymmetricKeys.Add(item)
    End Sub
    Friend Property ScriptsCertificates As List(Of String)
        Get
            If Certificates Is Nothing Then Certificates = New List(Of String)
            Return Certificates
        End Get
        Set(ByVal value As List(Of String))
            Certificates = value
        End Set
    End Property
    Private Certificates As List(Of String)
    Friend Sub ScriptsCertificatesAdd(ByVal item As String)
        If Certificates Is Nothing Then Certificates = New List(Of String)
        Certificates.Add(item)
    End Sub
    Friend Property ScriptsFullTextCatalogs As List(Of String)
        Get
            If FullTextCatalogs Is Nothing Then FullTextCatalogs = New List(Of String)
            Return FullTextCatalogs
        End Get
        Set(ByVal value As List(Of String))
            FullTextCatalogs = value
        End Set
    End Property
    Private FullTextCatalogs As List(Of String)

    Friend Sub ScriptsFullTextCatalogsAdd(ByVal item As String)
        If FullTextCatalogs Is Nothing Then FullTextCatalogs = New List(Of String)
        FullTextCatalogs.Add(item)
    End Sub
    Friend Property ScriptsPartitionFunctionsAndSchemes As List(Of String)
        Get
            If PartitionFunctionsAndSchemes Is Nothing Then PartitionFunctionsAndSchemes = New List(Of String)
            Return PartitionFunctionsAndSchemes
        End Get
        Set(ByVal value As List(Of String))
            PartitionFunctionsAndSchemes = value
        End Set
    End Property
    Private PartitionFunctionsAndSchemes As List(Of String)

    Friend Sub ScriptsPartitionFunctionsAndSchemesAdd(ByVal item As String)
        If PartitionFunctionsAndSchemes Is Nothing Then PartitionFunctionsAndSchemes = New List(Of String)
        PartitionFunctionsAndSchemes.Add(item)
    End Sub

    Friend Sub ScriptsSymmetricKeysAdd(ByVal item As String)
        If SymmetricKeys Is Nothing Then SymmetricKeys = New List(Of String)
        SymmetricKeys.Add(item)
    End Sub
    Friend Property ScriptsSymmetricKeys As List(Of String)
        Get
            If SymmetricKeys Is Nothing Then SymmetricKeys = New List(Of String)
            Return SymmetricKeys
        End Get
        Set(ByVal value As List(Of String))
            SymmetricKeys = value
        End Set
    End Property
    Private SymmetricKeys As List(Of String)

    Friend Sub ScriptsSynonymsAdd(ByVal item As String)
        If Synonyms Is Nothing Then Synonyms = New List(Of String)
        Synonyms.Add(item)
    End Sub
    Friend Property ScriptsSynonyms As List(Of String)
        Get
            If Synonyms Is Nothing Then Synonyms = New List(Of String)
            Return Synonyms
        End Get
        Set(ByVal value As List(Of String))
            Synonyms = value
        End Set
    End Property
    Private Synonyms As List(Of String)

    ''' <summary>
    ''' Sequences follow the same pattern and also have a Public Clear method.
    ''' </summary>
    Friend Sub ScriptsSequencesAdd(ByVal item As String)
        If _sequences Is Nothing Then _sequences = New List(Of String)
        _sequences.Add(item)
    End Sub
    Public Sub ScriptsSequencesClear()
        _sequences = New List(Of String)
    End Sub
    Friend Property ScriptsSequences() As List(Of String)
        Get
            If _sequences Is Nothing Then _sequences = New List(Of String)
            Return _sequences
        End Get
        Set(ByVal value As List(Of String))
            _sequences = value
        End Set
    End Property
    Private _sequences As List(Of String)

    Public Sub ScriptsTriggersClear()
        _scriptsTriggers = New List(Of String)
    End Sub
    Public Sub ScriptsTriggersAdd(ByVal vData As String)
        If _scriptsTriggers Is Nothing Then _scriptsTriggers = New List(Of String)
        _scriptsTriggers.Add(vData)
    End Sub
    Public Property ScriptsTriggers() As List(Of String)
        Get
            If _scriptsTriggers Is Nothing Then _scriptsTriggers = New List(Of String)
            Return _scriptsTriggers
        End Get
        Set(ByVal value As List(Of String))
            _scriptsTriggers = value
        End Set
    End Property
    Public Sub ScriptsViewsClear()
        _scriptsViews = New List(Of String)
    End Sub
    Public Sub ScriptsViewsAdd(ByVal vData As String)
        If _scriptsViews Is Nothing Then _scriptsViews = New List(Of String)
        _scriptsViews.Add(vData)
    End Sub
    Public Property ScriptsViews() As List(Of String)
        Get
            If _scriptsViews Is Nothing Then _scriptsViews = New List(Of String)
            Return _scriptsViews
        End Get
        Set(ByVal value As List(Of String))
            _scriptsViews = value
        End Set
    End Property
    Public Sub ScriptsTablesClear()
        _scriptsTables = New List(Of String)
    End Sub
    Public Sub ScriptsTablesAdd(ByVal vData As String)
        If _scriptsTables Is Nothing Then _scriptsTables = New List(Of String)
        _scriptsTables.Add(vData)
    End Sub
    Public Property ScriptsTables() As List(Of String)
        Get
            If _scriptsTables Is Nothing Then _scriptsTables = New List(Of String)
            Return _scriptsTables
        End Get
        Set(ByVal value As List(Of String))
            _scriptsTables = value
        End Set
    End Property
    Public Sub ScriptsRulesClear()
        _scriptsRules = New List(Of String)
    End Sub
    Public Sub ScriptsRulesAdd(ByVal vData As String)
        If _scriptsRules Is Nothing Then _scriptsRules = New List(Of String)
        _scriptsRules.Add(vData)
    End Sub
    Public Property ScriptsRules() As List(Of String)
        Get
            If _scriptsRules Is Nothing Then _scriptsRules = New List(Of String)
            Return _scriptsRules
        End Get
        Set(ByVal value As List(Of String))
            _scriptsRules = value
        End Set
    End Property
    Public Sub ScriptsDefaultsClear()
        _scriptsDefaults = New List(Of String)
    End Sub
    Public Sub ScriptsDefaultsAdd(ByVal vData As String)
        If _scriptsDefaults Is Nothing Then _scriptsDefaults = New List(Of String)
        _scriptsDefaults.Add(vData)
    End Sub
    Public Property ScriptsDefaults() As List(Of String)
        Get
            If _scriptsDefaults Is Nothing Then _scriptsDefaults = New List(Of String)
            Return _scriptsDefaults
        End Get
        Set(ByVal value As List(Of String))
            _scriptsDefaults = value
        End Set
    End Property
    Public Sub ScriptsUserDefinedDataTypesClear()
        _scriptsUserDefinedDataTypes = New List(Of String)
    End Sub
    Public Sub ScriptsUserDefinedDataTypesAdd(ByVal vData As String)
        If _scriptsUserDefinedDataTypes Is Nothing Then _scriptsUserDefinedDataTypes = New List(Of String)
        _scriptsUserDefinedDataTypes.Add(vData)
    End Sub
    Public Property ScriptsUserDefinedDataTypes() As List(Of String)
        Get
            If _scriptsUserDefinedDataTypes Is Nothing Then _scriptsUserDefinedDataTypes = New List(Of String)
            Return _scriptsUserDefinedDataTypes
        End Get
        Set(ByVal value As List(Of String))
            _scriptsUserDefinedDataTypes = value
        End Set
    End Property
    Public Sub ScriptsUsersAndRolesClear()
        _scriptsUsersAndRoles = New List(Of String)
    End Sub
    Public Sub ScriptsUsersAndRolesAdd(ByVal vData As String)
        If _scriptsUsersAndRoles Is Nothing Then _scriptsUsersAndRoles = New List(Of String)
        _scriptsUsersAndRoles.Add(vData)
    End Sub
    Public Property ScriptsUsersAndRoles() As List(Of String)
        Get
            If _scriptsUsersAndRoles Is Nothing Then _scriptsUsersAndRoles = New List(Of String)
            Return _scriptsUsersAndRoles
        End Get
        Set(ByVal value As List(Of String))
            _scriptsUsersAndRoles = value
        End Set
    End Property
    Public Sub ScriptsLoginsClear()
        _scriptsLogins = New List(Of String)
    End Sub
    Public Sub ScriptsLoginsAdd(ByVal vData As String)
        If _scriptsLogins Is Nothing Then _scriptsLogins = New List(Of String)
        _scriptsLogins.Add(vData)
    End Sub
    Public Property ScriptsLogins() As List(Of String)
        Get
            If _scriptsLogins Is Nothing Then _scriptsLogins = New List(Of String)
            Return _scriptsLogins
        End Get
        Set(ByVal value As List(Of String))
            _scriptsLogins = value
        End Set
    End Property
    ''' <summary>
    ''' Stored only; unlike the folder lists it is a single string with an empty default.
    ''' </summary>
    Private _scriptsDropCreateDatabaseScript As String = String.Empty
    Public Property ScriptsDropCreateDatabaseScript() As String
        Get
            Return _scriptsDropCreateDatabaseScript
        End Get
        Set(ByVal value As String)
            _scriptsDropCreateDatabaseScript = value
        End Set
    End Property
    ''' <summary>
    ''' Gives _dataCompareOptions a default value and then a non-Nothing table filter and table
    ''' list, so GetDataTableRules, GetTablesToCompare and the table add and clear methods can use
    ''' UserSuppliedTableList straight away.
    ''' </summary>
    Public Sub New()
        _dataComparisonScenarioKnown = False
        ' Assigning Nothing gives the field its default value; the following lines write CheckFor
        ' members directly on it, which relies on these option types being value types.
        _dataCompareOptions = Nothing
        _dataCompareOptions.CheckFor.DataTableFilter = String.Empty
        _dataCompareOptions.CheckFor.UserSuppliedTableList = New List(Of DataComparisonOptionsForTables)
    End Sub
End Class
