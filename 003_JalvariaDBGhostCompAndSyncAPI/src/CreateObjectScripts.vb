' Writes one SQL script file for each chosen database object. Each script drops the object if it
' exists, recreates it from the source database's definitions, and can add extended properties and
' permissions. ScriptObjectsToFile loads the requested DBObjects into a dictionary keyed by
' delimited name and type, then calls one Get...Statements method per object kind in a fixed
' order. Each of those collects the names of its kind, fetches their definitions through CompDB,
' builds the text in a StringBuilder, looks its DBObject up again by key and hands the text to
' SaveScriptToFile. Connection details and options live in the shared g_oUserSettings, table child
' objects are read from shared g_dic dictionaries that CompDB fills, and progress is reported
' through the ScriptsCreated event.
Imports System.IO

Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

''' <summary>
''' There are two construction modes. The parameterless constructor sets single-script mode, which
''' changes how role keys are built and skips the circular foreign key search. The other constructor
''' builds the connection settings itself. The IDisposable implementation holds no resources of its
''' own.
''' </summary>
Public Class CreateObjectScripts
	Implements IDisposable

	''' <summary>
	''' Every statement that must run as its own batch is followed by this word on a line by itself.
	''' SaveScriptToFile adds nothing, so each builder has to append it itself.
	''' </summary>
	Private Const BATCH_TERMINATOR As String = "GO"

	''' <summary>
	''' Set in GetViewStatements when the source returns any index key metadata.
	''' GetViewStatementIntoScriptsList only asks CompDB for a view's indexes when this is True.
	''' </summary>
	Private ViewIndexesExist As Boolean
	''' <summary>
	''' This flag and the three below are recomputed in GetTableStatements from the counts of the
	''' shared g_dic dictionaries, before any table is scripted. This lets each table script skip
	''' dictionary lookups for child kinds the source has none of.
	''' </summary>
	Private FKeyConstraintsExist As Boolean
	Private CheckConstraintsExist As Boolean
	Private TableIndexesExist As Boolean
	Private KeyConstraintsExist As Boolean

	''' <summary>
	''' Holds every requested object, keyed by its FullyQualifiedNameWithDelimiters, a semicolon,
	''' then its Type. Each builder rebuilds the same key to find the DBObject that supplies the
	''' folder and file name, and throws when the key is absent.
	''' </summary>
	Private mvarDBObjects As New Dictionary(Of String, DBObject)

	''' <summary>
	''' Created at the start of GetAllObjects and ScriptObjectsToFile and disconnected in their
	''' Finally blocks. All definition, permission and script-text calls go through it, so the
	''' private Get methods only work during one of those runs.
	''' </summary>
	Private CompDB As CompareDatabases
	Private mvarServerSourceMajorVersion As Integer
	''' <summary>
	''' The visited set for one depth-first search. It is cleared after each starting table so that
	''' a cycle not passing through the start cannot make the search loop forever.
	''' </summary>
	Private TablesCheckedForCircularReferences As List(Of String)
	''' <summary>
	''' Maps each table name to the list of table names it is linked to. Self links are removed
	''' before any search runs.
	''' </summary>
	Private TableRelations As Dictionary(Of String, List(Of String))
	''' <summary>
	''' Bracketed schema.table names whose foreign keys are written to a separate file. The list
	''' stays empty unless CreateListOfTablesWithCircularReferences runs, so in single-script mode
	''' every table keeps its foreign keys inline.
	''' </summary>
	Private TablesWithCircularReferences As New List(Of String)
	''' <summary>
	''' Passed as TotalCount in every progress event. Only the caller sets it, through
	''' TotalNumberOfObjects, and nothing here compares the running count with it.
	''' </summary>
	Private NumberOfObjects As Integer
	''' <summary>
	''' Full-text index definitions grouped first by catalog key. Filled in
	''' GetFullTextCatalogStatements and read by the per-catalog builder, so the builder depends on
	''' that call having happened first.
	''' </summary>
	Private ftc_indexes As Dictionary(Of String, Dictionary(Of String, CompAndSync.FullTextIndexProperties))

	''' <summary>
	''' Passed to File.WriteAllText for every script file. The caller sets it through
	''' ObjectEncoding.
	''' </summary>
	Private mvarObjectEncoding As System.Text.Encoding
	Private mvarOutputPath As String
	''' <summary>
	''' Running number of files written, reported in every event. It starts at zero and
	''' ScriptObjectsToFile does not reset it, so a second run on the same instance keeps counting
	''' up from the first.
	''' </summary>
	Private mvarCurrentCount As Integer = 0

	''' <summary>
	''' Names of object types that have already had their first Info event. SaveScriptToFile uses it
	''' to announce each type once per run, and ScriptObjectsToFile clears it before and after the
	''' run.
	''' </summary>
	Private ObjectTypesScripted As New List(Of String)

	''' <summary>
	''' Checked before each step of ScriptObjectsToFile, at the top of each Get method and in
	''' SaveScriptToFile. Setting it through StopProcess, for example from a ScriptsCreated handler,
	''' ends the run at the next check.
	''' </summary>
	Private mvarStopProcess As Boolean
	Private mvarClassIsDoingSingleScripts As Boolean = False
	''' <summary>
	''' Holds the source connection values while SwitchConnectionSettingsToUseTarget has copied the
	''' target values into the source fields.
	''' </summary>
	Private _SourceConnectionSettings As SourceConnectionSettings

	''' <summary>
	''' Used for scripting single objects. It leaves g_oUserSettings as it is, so connection
	''' settings must already be in place. The license check runs first and throws before any state
	''' is set.
	''' </summary>
	Public Sub New()
		If Allowed.API = False Then Throw New LicenseFeatureException("CompAndSyncAPI: There does not appear to be a license to run this API.")
		Me.mvarClassIsDoingSingleScripts = True
	End Sub

	''' <summary>
	''' Builds fresh shared user settings with one server and database used as both source and
	''' target, since scripting only reads the source. Extended properties start included,
	''' permissions left out and collations included; the Include properties change these
	''' afterwards.
	''' </summary>
	Public Sub New(ByVal ServerName As String, ByVal Database As String, ByVal UseWindowsAuthentication As Boolean, ByVal UID As String, ByVal PWD As String)
		If Allowed.API = False Then Throw New LicenseFeatureException("CompAndSyncAPI: There does not appear to be a license to run this API.")
		g_oUserSettings = New clsUserSettings
		With g_oUserSettings
			.ServerSource = ServerName
			.ServerTarget = .ServerSource 'There can be no target server.
			.dbSource = Database
			.dbTarget = .dbSource
			.UseNTAuthenticationSource = UseWindowsAuthentication
			.UseNTAuthenticationTarget = .UseNTAuthenticationSource
			.UIDSource = UID
			.UIDTarget = .UIDSource
			.PWDSource = PWD
			.PWDTarget = .PWDSource
			.ExcludeExtendedProperties = False
			.CheckForPermissions = False
			.IgnoreCollations = False
		End With
	End Sub
	''' <summary>
	''' Copies back the source fields saved by SwitchConnectionSettingsToUseTarget. Call it only
	''' after that method; otherwise it writes the saved structure's empty defaults (Nothing strings
	''' and False) over the source settings.
	''' </summary>
	Public Sub SwitchConnectionSettingsBackToOriginal()
		With g_oUserSettings
			.ServerSource = _SourceConnectionSettings.ServerSource
			.dbSource = _SourceConnectionSettings.dbSource
			.UseNTAuthenticationSource = _SourceConnectionSettings.UseNTAuthenticationSource
			.UIDSource = _SourceConnectionSettings.UIDSource
			.PWDSource = _SourceConnectionSettings.PWDSource
		End With
	End Sub
	''' <summary>
	''' Saves each source field, then overwrites it with the matching target field. After this, the
	''' Get methods, which always read TSQL.Server.Source, work on the target database. Calling it
	''' twice in a row saves the target values and loses the originals.
	''' </summary>
	Public Sub SwitchConnectionSettingsToUseTarget()
		With g_oUserSettings
			_SourceConnectionSettings.ServerSource = .ServerSource
			.ServerSource = .ServerTarget

			_SourceConnectionSettings.dbSource = .dbSource
			.dbSource = .dbTarget

			_SourceConnectionSettings.UseNTAuthenticationSource = .UseNTAuthenticationSource
			.UseNTAuthenticationSource = .UseNTAuthenticationTarget

			_SourceConnectionSettings.UIDSource = .UIDSource
			.UIDSource = .UIDTarget

			_SourceConnectionSettings.PWDSource = .PWDSource
			.PWDSource = .PWDTarget
		End With
	End Sub
	''' <summary>
	''' Only stored so that events can report it as the total.
	''' </summary>
	Public WriteOnly Property TotalNumberOfObjects() As Integer
		Set(ByVal Value As Integer)
			NumberOfObjects = Value
		End Set
	End Property
	''' <summary>
	''' Prefixed to every folder path in SaveScriptToFile, so it must end with a separator.
	''' </summary>
	Public Property OutputPath() As String
		Get
			Return mvarOutputPath
		End Get
		Set(ByVal Value As String)
			'Must end in "\"
			If Value.EndsWith("\") = True Then
				mvarOutputPath = Value
			Else
				' A value without a trailing backslash gets one, so C:\out becomes C:\out\ and
				' folder names can be appended directly.
				mvarOutputPath = Value & "\"
			End If
		End Set
	End Property
	Public Property ObjectEncoding() As System.Text.Encoding
		Get
			Return mvarObjectEncoding
		End Get
		Set(ByVal Value As System.Text.Encoding)
			mvarObjectEncoding = Value
		End Set
	End Property
	''' <summary>
	''' Stored inverted in the shared IgnoreCollations setting. ScriptObjectsToFile copies it to
	''' CompDB before scripting starts.
	''' </summary>
	Public Property IncludeCollations() As Boolean
		Get
			Return Not g_oUserSettings.IgnoreCollations
		End Get
		Set(ByVal Value As Boolean)
			g_oUserSettings.IgnoreCollations = Not Value
		End Set
	End Property
	''' <summary>
	''' When True, each builder that handles permissions appends the statements CompDB returns for
	''' its object, each followed by GO.
	''' </summary>
	Public Property IncludePermissions() As Boolean
		Get
			Return g_oUserSettings.CheckForPermissions
		End Get
		Set(ByVal Value As Boolean)
			g_oUserSettings.CheckForPermissions = Value
		End Set
	End Property
	''' <summary>
	''' Stored inverted in ExcludeExtendedProperties. Builders test it before appending an object's
	''' extended property statements.
	''' </summary>
	Public Property IncludeExtendedProperties() As Boolean
		Get
			Return Not g_oUserSettings.ExcludeExtendedProperties
		End Get
		Set(ByVal Value As Boolean)
			g_oUserSettings.ExcludeExtendedProperties = Not Value
		End Set
	End Property
	Public Property StopProcess() As Boolean
		Get
			Return Me.mvarStopProcess
		End Get
		Set(ByVal Value As Boolean)
			Me.mvarStopProcess = Value
		End Set
	End Property

	''' <summary>
	''' Lists the objects available in the source database. The flag is set only after
	''' CompareDatabases has been created, so a failing constructor does not lead to Disconnect on
	''' an object that never connected. The array is obtained before the Finally block disconnects.
	''' </summary>
	Public Function GetAllObjects() As DBObject()
		Dim connected As Boolean = False
		Try
			CompDB = New CompareDatabases
			connected = True

			Return CompDB.GetAllObjects
		Finally
			If connected Then CompDB.Disconnect()
		End Try
	End Function
	''' <summary>
	''' Same as the two-argument form with CalledByShowDifferences False, so views, functions and
	''' sequences get no extra comment blocks.
	''' </summary>
	Public Sub ScriptObjectsToFile(ByVal DBObjects() As DBObject)
		ScriptObjectsToFile(DBObjects, False)
	End Sub
	''' <summary>
	''' Runs a whole scripting pass. Logins, roles, users, rules, defaults and types come before
	''' tables; triggers and views come after tables; functions, aggregates and procedures follow;
	''' then synonyms, queues, DDL triggers, schemas and the remaining kinds. A key-not-found
	''' exception from any builder leaves this method, but the Finally block still cleans up.
	''' </summary>
	Public Sub ScriptObjectsToFile(ByVal DBObjects() As DBObject, ByVal CalledByShowDifferences As Boolean)
		Dim objectsLoaded As Boolean = False
		Try
			' Reported before connecting, carrying the current count and the caller's total.
			RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Initializing...")
			CompDB = New CompareDatabases
			' Marks that the connection was opened, so the Finally block disconnects.
			objectsLoaded = True

			' Key matching follows the database's case rules. With a case-insensitive comparison,
			' [dbo].[Orders] and [DBO].[ORDERS] are treated as the same key.
			If CompDB.ComparisonIsCaseSensitive Then
				mvarDBObjects = New Dictionary(Of String, DBObject)
			Else
				mvarDBObjects = New Dictionary(Of String, DBObject)(StringComparer.InvariantCultureIgnoreCase)
			End If

			ObjectTypesScripted.Clear()
			ClearDownObjectDictionaries()

			' Two objects with the same name and type make Add throw. That ends the run through
			' the Finally block before any file is written.
			For Each tmpObj As DBObject In DBObjects
				mvarDBObjects.Add(tmpObj.FullyQualifiedNameWithDelimiters & ";" & tmpObj.Type, tmpObj)
			Next

			' Must be set before any Get method runs, because they choose between the catalog
			' views (major version 9 or later) and the older system tables by this number.
			ServerSourceMajorVersion = CompDB.ServerSourceMajorVersion
			CompDB.IgnoreCollations = Not Me.IncludeCollations

			' Each step is guarded on its own, so StopProcess set during one step skips every
			' later step.
			If mvarStopProcess = False Then GetLoginStatements()

			If mvarStopProcess = False Then GetRoleStatements()

			If mvarStopProcess = False Then GetUserStatements()

			If mvarStopProcess = False Then GetRuleStatements()

			If mvarStopProcess = False Then GetDefaultStatements()

			'Get UDDT statments
			If mvarStopProcess = False Then GetUserDefinedDataTypeStatements()

			'Get Table Statements
			If mvarStopProcess = False Then GetTableStatements()
			If mvarStopProcess = False Then GetFullTextCatalogStatements()

			'Get Trigger and View Statements
			If mvarStopProcess = False Then GetTriggerStatements()
			' The CalledByShowDifferences flag is passed on as ShowColumnOutputAndReferences for
			' views and user defined functions, and as the current-value switch for sequences.
			If mvarStopProcess = False Then GetViewStatements(CalledByShowDifferences)

			'Get User Defined function and stored procedures and functions.
			If mvarStopProcess = False Then GetStoredProcedureFunctionStatements(ScriptingObjectType.USERDEFINED_FUNCTION, CalledByShowDifferences)
			' Aggregates are fetched through their own CompDB call but share the procedure and
			' function builder.
			If mvarStopProcess = False Then GetAggregatedFunctionStatements(ScriptingObjectType.AGGREGATED_FUNCTION)
			If mvarStopProcess = False Then GetStoredProcedureFunctionStatements(ScriptingObjectType.STORED_PROCEDURE, CalledByShowDifferences)

			If mvarStopProcess = False Then GetSynonymStatements()

			If mvarStopProcess = False Then GetServieBrokerQueueStatements()

			If mvarStopProcess = False Then GetDDLTriggerStatements()

			If mvarStopProcess = False Then GetSchemasStatements()

			If mvarStopProcess = False Then GetXMLSchemaCollectionsStatements()

			If mvarStopProcess = False Then GetAssemblyStatements()

			If mvarStopProcess = False Then GetServiceBrokerMessageTypeStatements()

			If mvarStopProcess = False Then GetServiceBrokerContractStatements()

			If mvarStopProcess = False Then GetPartitionFunctionsStatements()

			If mvarStopProcess = False Then GetPartitionSchemaStatements()

			If mvarStopProcess = False Then GetRemoteServiceBindingStatements()

			If mvarStopProcess = False Then GetServiceBrokerRouteStatements()

			If mvarStopProcess = False Then GetServiceBrokerServiceStatements()

			If mvarStopProcess = False Then GetSequenceStatements(CalledByShowDifferences)
		Finally
			' Cleanup runs on success, on stop and on exception, so a later call starts without
			' leftover objects. CompDB is released, so the Get methods cannot be used outside a
			' run.
			mvarDBObjects.Clear()
			ObjectTypesScripted.Clear()
			ClearDownObjectDictionaries()
			If objectsLoaded Then CompDB.Disconnect()
			CompDB = Nothing
		End Try
	End Sub

	''' <summary>
	''' Holds only the five source fields that SwitchConnectionSettingsToUseTarget overwrites.
	''' </summary>
	Private Structure SourceConnectionSettings
		Public ServerSource As String
		Public dbSource As String
		Public UseNTAuthenticationSource As Boolean
		Public UIDSource As String
		Public PWDSource As String
	End Structure


	''' <summary>
	''' Writes one script to the folder named by path under OutputPath, unless StopProcess is set.
	''' Any exception while creating the folder or writing the file is reported as an Error_ event
	''' and not rethrown, so one failed file does not end the run. IncreaseCount False lets extra
	''' files, such as separate foreign key scripts, be written without counting as objects.
	''' </summary>
	Private Sub SaveScriptToFile(ByVal path As String, ByVal filename As String, ByVal contents As String, ByVal ObjectType As ScriptingObjectType, Optional ByVal IncreaseCount As Boolean = True)
		If StopProcess Then Return
		' Example: OutputPath C:\out\ and path \Tables give C:\out\Tables\, and the filename is
		' then added to that.
		If path.StartsWith("\") Then
			path = path.Substring(1)
		End If
		path = Me.OutputPath & path
		If Not path.EndsWith("\") Then path = path & "\"

		Dim FullPath As String = path & filename
		Try
			' The count rises before the write, so an error event reports the number of the file
			' that failed.
			If IncreaseCount Then
				mvarCurrentCount = mvarCurrentCount + 1
			End If

			' Only the first file of each type raises the Scripting Info event. Later files of
			' that type report only success or error.
			If Not ObjectTypesScripted.Contains(ObjectType.ToString) Then
				ObjectTypesScripted.Add(ObjectType.ToString)
				RaiseEvent ScriptsCreated(ObjectType, ScriptingStatus.Info, FullPath, mvarCurrentCount, NumberOfObjects, "Scripting " & FullPath & "....")
			End If

			If Directory.Exists(path) = False Then Directory.CreateDirectory(path)
			' Handles names that differ only by case on a file system that ignores case. If
			' Orders.sql exists and orders.sql is to be written, File.Exists is True and GetFiles
			' returns the stored Orders.sql. The lowercase forms match but the exact strings
			' differ, so the name becomes ordersI.sql and the loop checks again. An exact match
			' leaves the loop and the file is overwritten.
			Do While File.Exists(FullPath)
				Dim files() As String = Directory.GetFiles(path, filename)
				If files(0).ToLower = FullPath.ToLower And files(0) <> FullPath Then
					' Replace changes every occurrence of .sql in the name, not only the
					' extension.
					filename = filename.Replace(".sql", "I.sql")
					FullPath = path & filename
				Else : Exit Do
				End If
			Loop

			File.WriteAllText(FullPath, contents, ObjectEncoding)
			RaiseEvent ScriptsCreated(ObjectType, ScriptingStatus.Success, FullPath, mvarCurrentCount, NumberOfObjects, "File Scripted " & FullPath)

		Catch ex As Exception
			RaiseEvent ScriptsCreated(ObjectType, ScriptingStatus.Error_, FullPath, mvarCurrentCount, NumberOfObjects, "Error scripting " & FullPath & " : " & ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Follows the pattern of the other Get methods. It collects names of this kind, returns
	''' quietly when there are none, fetches their definitions in one CompDB call and scripts each
	''' one returned. Requested names the source does not return are not scripted and raise no
	''' event.
	''' </summary>
	Private Sub GetServiceBrokerServiceStatements()
		Dim ServiceNameList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.SERVICE_BROKER_SERVICE Then ServiceNameList.Add(obj.Name)
		Next

		'services don't need to reference each other... therefore no need to order them in any way
		If ServiceNameList.Count = 0 Then Return
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Service Broker Services...")

		Dim SBServices As Dictionary(Of String, CompAndSync.ServiceBrokerService) = CompDB.GetServiceBrokerServiceDefinitions(TSQL.Server.Source, ServiceNameList)
		If SBServices.Count = 0 Then Return

		For Each SBS As CompAndSync.ServiceBrokerService In SBServices.Values
			GetServiceBrokerServiceStatementIntoScriptsList(SBS)
		Next

		SBServices.Clear()
		ServiceNameList.Clear()
		ServiceNameList.TrimExcess()
	End Sub
	''' <summary>
	''' Each service script drops the service by name if sys.services has it, then runs the stored
	''' definition, each in its own batch. The name has its single quotes doubled only inside the
	''' N'' literal; inside brackets it is used as it is. Services carry no schema, so the key is
	''' the bracketed name alone.
	''' </summary>
	Private Sub GetServiceBrokerServiceStatementIntoScriptsList(ByVal sbs As CompAndSync.ServiceBrokerService)
		Dim stmt As New System.Text.StringBuilder
		Dim key As String = "[" & sbs.ObjectName & "];" & ScriptingObjectType.SERVICE_BROKER_SERVICE
		With stmt
			.AppendLine("IF  EXISTS (SELECT * FROM sys.services WHERE name = N'" & sbs.ObjectName.Replace("'", "''") & "')")
			.AppendLine("DROP SERVICE [" & sbs.ObjectName & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(sbs.ObjectDefinition)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Routes are looked up by name only, so the list holds plain names and the definitions come
	''' from the source server.
	''' </summary>
	Private Sub GetServiceBrokerRouteStatements()
		Dim RouteNameList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.SERVICE_BROKER_ROUTE Then RouteNameList.Add(obj.Name)
		Next

		'Routes don't need to reference each other... therefore no need to order them in any way
		If RouteNameList.Count = 0 Then Return
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Service Broker Routes...")

		Dim SBRoutes As Dictionary(Of String, CompAndSync.ServiceBrokerRoute) = CompDB.GetServiceBrokerRouteDefinitions(TSQL.Server.Source, RouteNameList)
		If SBRoutes.Count = 0 Then Return

		For Each SBR As CompAndSync.ServiceBrokerRoute In SBRoutes.Values
			GetServiceBrokerRouteStatementIntoScriptsList(SBR)
		Next

		SBRoutes.Clear()
		RouteNameList.Clear()
		RouteNameList.TrimExcess()
	End Sub
	''' <summary>
	''' Uses the same drop-then-create layout as services, checked against sys.routes. No extended
	''' properties or permissions are added for routes.
	''' </summary>
	Private Sub GetServiceBrokerRouteStatementIntoScriptsList(ByVal rsb As CompAndSync.ServiceBrokerRoute)
		Dim stmt As New System.Text.StringBuilder
		Dim key As String = "[" & rsb.ObjectName & "];" & ScriptingObjectType.SERVICE_BROKER_ROUTE
		With stmt
			.AppendLine("IF  EXISTS (SELECT * FROM sys.routes WHERE name = N'" & rsb.ObjectName.Replace("'", "''") & "')")
			.AppendLine("DROP ROUTE [" & rsb.ObjectName & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(rsb.ObjectDefinition)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Remote service bindings are handled like routes: plain names, one fetch, then one file per
	''' binding returned.
	''' </summary>
	Private Sub GetRemoteServiceBindingStatements()
		Dim RSBNameList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.REMOTE_SERVICE_BINDING Then RSBNameList.Add(obj.Name)
		Next

		'Remote service bindings don't need to reference each other... therefore no need to order them in any way
		If RSBNameList.Count = 0 Then Return
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Remote Service Bindings...")

		Dim RSBs As Dictionary(Of String, CompAndSync.ServiceBrokerGenericType) = CompDB.GetServiceBrokerRemoteSrvBindingDefinitions(TSQL.Server.Source, RSBNameList)
		If RSBs.Count = 0 Then Return

		For Each RSB As CompAndSync.ServiceBrokerGenericType In RSBs.Values
			GetRemoteServiceBindingStatementIntoScriptsList(RSB)
		Next

		RSBs.Clear()
		RSBNameList.Clear()
		RSBNameList.TrimExcess()
	End Sub
	''' <summary>
	''' Drops the binding if sys.remote_service_bindings lists the name, then runs the stored
	''' definition. Nothing else is appended.
	''' </summary>
	Private Sub GetRemoteServiceBindingStatementIntoScriptsList(ByVal rsb As CompAndSync.ServiceBrokerGenericType)
		Dim stmt As New System.Text.StringBuilder
		Dim key As String = "[" & rsb.ObjectName & "];" & ScriptingObjectType.REMOTE_SERVICE_BINDING
		With stmt
			.AppendLine("IF  EXISTS (SELECT * FROM sys.remote_service_bindings WHERE name = N'" & rsb.ObjectName.Replace("'", "''") & "')")
			.AppendLine("DROP REMOTE SERVICE BINDING [" & rsb.ObjectName & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(rsb.ObjectDefinition)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Partition schemes are fetched by plain name from the source and scripted one file each.
	''' </summary>
	Private Sub GetPartitionSchemaStatements()
		Dim PartitionSchemaList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.PARTITION_SCHEME Then PartitionSchemaList.Add(obj.Name)
		Next

		'Partition Schemes don't need to reference each other... therefore no need to order them in any way
		If PartitionSchemaList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Partition Schemas...")
		Dim PartitionSchemas As Dictionary(Of String, CompAndSync.PartitionSchemeProperties) = CompDB.GetPartitionSchemeDefinitions(TSQL.Server.Source, PartitionSchemaList)

		If PartitionSchemas.Count = 0 Then Return

		For Each ps As CompAndSync.PartitionSchemeProperties In PartitionSchemas.Values
			GetPartitionSchemaStatementIntoScriptsList(ps)
		Next

		PartitionSchemas.Clear()
		PartitionSchemaList.Clear()
		PartitionSchemaList.TrimExcess()
	End Sub
	''' <summary>
	''' The create statement comes complete from the properties object. Only the existence test and
	''' the drop are built here.
	''' </summary>
	Private Sub GetPartitionSchemaStatementIntoScriptsList(ByVal pf As CompAndSync.PartitionSchemeProperties)
		Dim stmt As New System.Text.StringBuilder
		Dim key As String = "[" & pf.PartitionSchemeName & "];" & ScriptingObjectType.PARTITION_SCHEME
		With stmt
			.AppendLine("IF  EXISTS (SELECT * FROM sys.partition_schemes WHERE name = N'" & pf.PartitionSchemeName.Replace("'", "''") & "')")
			.AppendLine("DROP PARTITION SCHEME [" & pf.PartitionSchemeName & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(pf.CreateStatement)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Partition functions are collected and fetched by plain name, like partition schemes.
	''' </summary>
	Private Sub GetPartitionFunctionsStatements()
		Dim PartitionFunctionList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.PARTITION_FUNCTION Then PartitionFunctionList.Add(obj.Name)
		Next

		'Partition Functions don't need to reference each other... therefore no need to order them in any way
		If PartitionFunctionList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Partition Functions...")
		Dim PartitionFunctions As Dictionary(Of String, CompAndSync.PartitionFunctionProperties) = CompDB.GetPartitionFunctionDefinitions(TSQL.Server.Source, PartitionFunctionList)

		If PartitionFunctions.Count = 0 Then Return

		For Each pf As CompAndSync.PartitionFunctionProperties In PartitionFunctions.Values
			GetPartitionFunctionStatementIntoScriptsList(pf)
		Next

		PartitionFunctions.Clear()
		PartitionFunctionList.Clear()
		PartitionFunctionList.TrimExcess()
	End Sub
	''' <summary>
	''' Uses the same layout as partition schemes, checked against sys.partition_functions. The file
	''' holds no extended properties or permissions.
	''' </summary>
	Private Sub GetPartitionFunctionStatementIntoScriptsList(ByVal pf As CompAndSync.PartitionFunctionProperties)
		Dim stmt As New System.Text.StringBuilder
		Dim key As String = "[" & pf.PartitionFunctionName & "];" & ScriptingObjectType.PARTITION_FUNCTION
		With stmt
			.AppendLine("IF  EXISTS (SELECT * FROM sys.partition_functions WHERE name = N'" & pf.PartitionFunctionName.Replace("'", "''") & "')")
			.AppendLine("DROP PARTITION FUNCTION [" & pf.PartitionFunctionName & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(pf.CreateStatement)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Contracts are collected by plain name and fetched in one call.
	''' </summary>
	Private Sub GetServiceBrokerContractStatements()
		Dim ContractNameList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.SERVICE_BROKER_CONTRACT Then ContractNameList.Add(obj.Name)
		Next

		'contracts don't need to reference each other... therefore no need to order them in any way
		If ContractNameList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Service Broker Contracts...")
		Dim SBSContracts As Dictionary(Of String, CompAndSync.ServiceBrokerGenericType) = CompDB.GetServiceBrokerContractDefinitions(TSQL.Server.Source, ContractNameList)

		If SBSContracts.Count = 0 Then Return

		For Each msgtype As CompAndSync.ServiceBrokerGenericType In SBSContracts.Values
			GetServiceBrokerContractStatementIntoScriptsList(msgtype)
		Next

		SBSContracts.Clear()
		ContractNameList.Clear()
		ContractNameList.TrimExcess()
	End Sub
	''' <summary>
	''' Message types are collected by plain name and fetched in one call. Their builder is the only
	''' Service Broker one here that appends extended properties.
	''' </summary>
	Private Sub GetServiceBrokerMessageTypeStatements()
		Dim MessageTypeList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.SERVICE_BROKER_MESSAGE_TYPE Then MessageTypeList.Add(obj.Name)
		Next

		'message types don't need to reference each other... therefore no need to order them in any way
		If MessageTypeList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Service Broker Message Types...")
		Dim SBSMessageTypes As Dictionary(Of String, CompAndSync.ServiceBrokerGenericType) = CompDB.GetServiceBrokerMessageTypeDefinitions(TSQL.Server.Source, MessageTypeList)

		If SBSMessageTypes.Count = 0 Then Return

		For Each msgtype As CompAndSync.ServiceBrokerGenericType In SBSMessageTypes.Values
			GetServiceBrokerMessageTypeStatementIntoScriptsList(msgtype)
		Next

		SBSMessageTypes.Clear()
		MessageTypeList.Clear()
		MessageTypeList.TrimExcess()
	End Sub
	''' <summary>
	''' Drops the contract if sys.service_contracts has the name, then runs the stored definition.
	''' </summary>
	Private Sub GetServiceBrokerContractStatementIntoScriptsList(ByVal msgtype As CompAndSync.ServiceBrokerGenericType)
		Dim stmt As New System.Text.StringBuilder
		Dim key As String = "[" & msgtype.ObjectName & "];" & ScriptingObjectType.SERVICE_BROKER_CONTRACT
		With stmt
			.AppendLine("IF  EXISTS (SELECT * FROM sys.service_contracts WHERE name = N'" & msgtype.ObjectName.Replace("'", "''") & "')")
			.AppendLine("DROP CONTRACT [" & msgtype.ObjectName & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(msgtype.ObjectDefinition)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub
	Private Sub GetServiceBrokerMessageTypeStatementIntoScriptsList(ByVal msgtype As CompAndSync.ServiceBrokerGenericType)
		Dim stmt As New System.Text.StringBuilder
		Dim key As String = "[" & msgtype.ObjectName & "];" & ScriptingObjectType.SERVICE_BROKER_MESSAGE_TYPE
		With stmt
			.AppendLine("IF  EXISTS (SELECT * FROM sys.service_message_types WHERE name = N'" & msgtype.ObjectName.Replace("'", "''") & "')")
			.AppendLine("DROP MESSAGE TYPE [" & msgtype.ObjectName & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(msgtype.ObjectDefinition)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			' Count is used as a Boolean here, so any nonzero count is True and an empty list adds
			' nothing, not even the blank line.
			If Me.IncludeExtendedProperties AndAlso msgtype.extended_properties.Count Then
				For Each xprop As String In msgtype.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub


	''' <summary>
	''' Assemblies are fetched by plain name, with their binary file contents, in one call.
	''' </summary>
	Private Sub GetAssemblyStatements()
		Dim AssNameList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.ASSEMBLY Then AssNameList.Add(obj.Name)
		Next

		'Assemblies don't need to reference each other... therefore no need to order them in any way
		If AssNameList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Assemblies...")
		Dim ASMs As Dictionary(Of String, CompAndSync.AssemblyProperties) = CompDB.GetAssemblies(TSQL.Server.Source, AssNameList)

		If ASMs.Count = 0 Then Return

		For Each sbasm As CompAndSync.AssemblyProperties In ASMs.Values
			GetAssemblyStatementIntoScriptsList(sbasm)
		Next

		ASMs.Clear()
		AssNameList.Clear()
		AssNameList.TrimExcess()
	End Sub
	''' <summary>
	''' Recreates an assembly from its stored bytes written out as hex, so the script needs no file
	''' on the target machine. Any extra files, extended properties and assembly-class permissions
	''' follow the create batch.
	''' </summary>
	Private Sub GetAssemblyStatementIntoScriptsList(ByVal assembly As CompAndSync.AssemblyProperties)
		Dim stmt As New System.Text.StringBuilder
		Dim key As String = "[" & assembly.Name & "];" & ScriptingObjectType.ASSEMBLY
		With stmt
			.AppendLine("IF  EXISTS (SELECT * FROM sys.assemblies asms WHERE asms.name = N'" & assembly.Name.Replace("'", "''") & "')")
			.AppendLine("DROP ASSEMBLY [" & assembly.Name & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine("CREATE ASSEMBLY [" & assembly.Name & "] AUTHORIZATION [" & assembly.AUTHORIZATION & "]")
			.Append("FROM ")
			' FileContents is read at index 1 for the main file, and the loop below runs from 2 to
			' Count, so it is treated as a 1-based list. FileNames is read at i - 1, so the name
			' for file 2 is FileNames(1).
			.AppendLine(BinaryToHex(assembly.FileContents(1)))
			.Append("WITH PERMISSION_SET = ")
			' PermissionSet 1 gives SAFE and 2 gives EXTERNAL_ACCESS; any other value, such as 3,
			' falls through to UNSAFE.
			Select Case assembly.PermissionSet
				Case 1
					.AppendLine("SAFE")
				Case 2
					.AppendLine("EXTERNAL_ACCESS")
				Case Else
					.AppendLine("UNSAFE")
			End Select
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			' Each further file is added with its own ALTER ASSEMBLY batch after the assembly
			' exists.
			If assembly.FileContents.Count > 1 Then
				For i As Integer = 2 To assembly.FileContents.Count
					.AppendLine()
					.AppendLine("ALTER ASSEMBLY [" & assembly.Name & "]")
					.AppendLine("ADD FILE FROM " & BinaryToHex(assembly.FileContents(i)))
					.AppendLine("AS N'" & assembly.FileNames(i - 1) & "'")
					.AppendLine(BATCH_TERMINATOR)
					.AppendLine()
				Next
			End If

			If Me.IncludeExtendedProperties AndAlso assembly.extended_properties.Count Then
				For Each xprop As String In assembly.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
				For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.ASSEMBLY, CompareDatabases.DatabaseObjectTypes.NotApplicable, assembly.Name, String.Empty, TSQL.Server.Source)
					.AppendLine(permission)
					.AppendLine(BATCH_TERMINATOR)
				Next
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' XML schema collections are schema-scoped, so both schema and name are passed to the fetch.
	''' </summary>
	Private Sub GetXMLSchemaCollectionsStatements()
		Dim XSCNameList As New List(Of SchemaObjectNameType)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.XML_SCHEMA_COLLECTION Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				XSCNameList.Add(tmpObjNameType)
			End If
		Next

		'XML SCHEMA COLLECTIONS don't need to reference each other... therefore no need to order them in any way

		If XSCNameList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting XML Schema Collections...")
		Dim XSCs As Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties) = CompDB.GetXMLSchemaCollections(TSQL.Server.Source, XSCNameList)

		If XSCs.Count = 0 Then Return

		For Each xmlsc As CompAndSync.XmlSchemaCollectionProperties In XSCs.Values
			GetXmlSchemaCollectionStatementIntoScriptsList(xmlsc)
		Next

		XSCs.Clear()
		XSCNameList.Clear()
		XSCNameList.TrimExcess()
	End Sub
	Private Sub GetXmlSchemaCollectionStatementIntoScriptsList(ByVal xmlsc As CompAndSync.XmlSchemaCollectionProperties)
		Dim stmt As New System.Text.StringBuilder(500)
		Dim key As String = "[" & xmlsc.schema & "].[" & xmlsc.name & "];" & ScriptingObjectType.XML_SCHEMA_COLLECTION

		With stmt
			'Drop if exists
			.AppendLine("IF  EXISTS (SELECT * FROM sys.xml_schema_collections c, sys.schemas s WHERE c.schema_id = s.schema_id AND (quotename(s.name) + '.' + quotename(c.name)) = N'[" & xmlsc.schema.Replace("'", "''") & "].[" & xmlsc.name.Replace("'", "''") & "]')")
			.AppendLine("DROP XML SCHEMA COLLECTION  [" & xmlsc.schema & "].[" & xmlsc.name & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			'Create XSC here.
			.Append("CREATE XML SCHEMA COLLECTION [" & xmlsc.schema & "].[" & xmlsc.name & "] AS N'")
			' The whole schema text goes inside one N'' literal, so every single quote in it is
			' doubled.
			.Append(xmlsc.xml_schema_namespace.Replace("'", "''"))
			.AppendLine("'")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If Me.IncludeExtendedProperties AndAlso xmlsc.extended_properties.Count Then
				For Each xprop As String In xmlsc.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
				For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.XML_SCHEMA_COLLECTION, CompareDatabases.DatabaseObjectTypes.NotApplicable, xmlsc.name, xmlsc.schema, TSQL.Server.Source)
					.AppendLine(permission)
					.AppendLine(BATCH_TERMINATOR)
				Next
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Schemas are fetched by plain name and scripted with their owner.
	''' </summary>
	Private Sub GetSchemasStatements()
		Dim SchemaNameList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.SCHEMA Then SchemaNameList.Add(obj.Name)
		Next

		'Schemas don't need to reference each other... therefore no need to order them in any way
		If SchemaNameList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Schemas...")
		Dim Schemas As Dictionary(Of String, CompAndSync.SchemaProperties) = CompDB.GetSchemaDefinitions(TSQL.Server.Source, SchemaNameList)

		If Schemas.Count = 0 Then Return

		For Each sbasch As CompAndSync.SchemaProperties In Schemas.Values
			GetSchemasStatementIntoScriptsList(sbasch)
		Next

		Schemas.Clear()
		SchemaNameList.Clear()
		SchemaNameList.TrimExcess()
	End Sub
	''' <summary>
	''' Drops the schema if it exists and recreates it with the source owner, followed by extended
	''' properties and schema-class permissions. The drop will only work on a schema that holds no
	''' objects.
	''' </summary>
	Private Sub GetSchemasStatementIntoScriptsList(ByVal Schema As CompAndSync.SchemaProperties)
		Dim stmt As New System.Text.StringBuilder(500)
		Dim key As String = "[" & Schema.SchemaName & "];" & ScriptingObjectType.SCHEMA

		With stmt
			'Drop if exists
			.AppendLine("IF  EXISTS (SELECT * FROM sys.schemas WHERE name = N'" & Schema.SchemaName.Replace("'", "''") & "')")
			.AppendLine("DROP SCHEMA [" & Schema.SchemaName & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine("CREATE SCHEMA [" & Schema.SchemaName & "] AUTHORIZATION [" & Schema.AUTHORIZATION & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If Me.IncludeExtendedProperties AndAlso Schema.extended_properties.Count Then
				For Each xprop As String In Schema.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
				For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.SCHEMA, CompareDatabases.DatabaseObjectTypes.NotApplicable, Schema.SchemaName, String.Empty, TSQL.Server.Source)
					.AppendLine(permission)
					.AppendLine(BATCH_TERMINATOR)
				Next
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' DDL triggers are database-level, so they are collected by plain name.
	''' </summary>
	Private Sub GetDDLTriggerStatements()
		Dim DDLTriggerList As New List(Of String)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.DDL_TRIGGER Then DDLTriggerList.Add(obj.Name)
		Next

		'DDLTriggers don't need to reference each other... therefore no need to order them in any way
		If DDLTriggerList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting DDL Triggers...")
		Dim DDLTriggers As Dictionary(Of String, CompAndSync.DDLTriggerProperties) = CompDB.GetDDLTriggerDefinitions(TSQL.Server.Source, DDLTriggerList)

		If DDLTriggers.Count = 0 Then Return

		For Each DDLT As CompAndSync.DDLTriggerProperties In DDLTriggers.Values
			GetDDLTriggerStatementIntoScriptsList(DDLT)
		Next

		DDLTriggers.Clear()
		DDLTriggerList.Clear()
		DDLTriggerList.TrimExcess()
	End Sub
	''' <summary>
	''' The existence test uses parent_class = 0 and the drop is ON DATABASE, with the name left
	''' unbracketed. The create batch from CompDB is appended as it is returned, with no terminator
	''' added here.
	''' </summary>
	Private Sub GetDDLTriggerStatementIntoScriptsList(ByVal trigger As CompAndSync.DDLTriggerProperties)
		Dim stmt As New System.Text.StringBuilder(500)
		Dim key As String = "[" & trigger.Name & "];" & ScriptingObjectType.DDL_TRIGGER

		With stmt
			.AppendLine("IF EXISTS(SELECT 1 FROM sys.triggers WHERE [name] = N'" & trigger.Name.Replace("'", "''") & "' AND parent_class=0)")
			.AppendLine("DROP TRIGGER " & trigger.Name & " ON DATABASE")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.Append(CompDB.GetDDLTriggerCreateBatch(trigger))

			If Me.IncludeExtendedProperties AndAlso trigger.extended_properties.Count Then
				For Each xprop As String In trigger.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Queues are schema-scoped, so both parts go into the name list.
	''' </summary>
	Private Sub GetServieBrokerQueueStatements()
		Dim QNameList As New List(Of SchemaObjectNameType)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.SERVICE_BROKER_QUEUE Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				QNameList.Add(tmpObjNameType)
			End If
		Next

		'QUEUES don't need to reference each other... therefore no need to order them in any way

		If QNameList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Service Broker Queues...")
		Dim SBQs As Dictionary(Of String, CompAndSync.ServiceBrokerGenericType) = CompDB.GetServiceBrokerQDefinitions(TSQL.Server.Source, QNameList)

		If SBQs.Count = 0 Then Return

		For Each sbq As CompAndSync.ServiceBrokerGenericType In SBQs.Values
			GetServieBrokerQueueStatementIntoScriptsList(sbq)
		Next

		SBQs.Clear()
		QNameList.Clear()
		QNameList.TrimExcess()
	End Sub
	Private Sub GetServieBrokerQueueStatementIntoScriptsList(ByVal queue As CompAndSync.ServiceBrokerGenericType)
		Dim stmt As New System.Text.StringBuilder(500)
		' No brackets are added here, so the lookup only succeeds when ObjectName already carries
		' the same delimited schema.name form that the dictionary key was built from.
		Dim key As String = queue.ObjectName & ";" & ScriptingObjectType.SERVICE_BROKER_QUEUE

		With stmt
			'Drop if exists
			.AppendLine("IF  EXISTS (SELECT * FROM sys.service_queues WHERE object_id = object_id(N'" & queue.ObjectName.Replace("'", "''") & "'))")
			.AppendLine("DROP QUEUE " & queue.ObjectName)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			'Create Queue here.
			.AppendLine(queue.ObjectDefinition)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If Me.IncludeExtendedProperties AndAlso queue.extended_properties.Count Then
				For Each xprop As String In queue.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Synonyms are schema-scoped and fetched with both name parts.
	''' </summary>
	Private Sub GetSynonymStatements()
		Dim SynNameList As New List(Of SchemaObjectNameType)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.SYNONYM Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				SynNameList.Add(tmpObjNameType)
			End If
		Next
		'Synonnyms don't need to reference each other... therefore no need to order them in any way

		If SynNameList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Synonyms...")
		Dim Synonyms As Dictionary(Of String, CompAndSync.SynonymProperties) = CompDB.GetSynonymDefinitions(TSQL.Server.Source, SynNameList)

		If Synonyms.Count = 0 Then Return

		For Each sbsyn As CompAndSync.SynonymProperties In Synonyms.Values
			GetSynonymStatementIntoScriptsList(sbsyn)
		Next

		Synonyms.Clear()
		SynNameList.Clear()
		SynNameList.TrimExcess()
	End Sub
	''' <summary>
	''' Drops the synonym if sys.synonyms resolves it, then runs the stored create statement.
	''' Extended properties and object-level permissions follow.
	''' </summary>
	Private Sub GetSynonymStatementIntoScriptsList(ByVal syn As CompAndSync.SynonymProperties)
		Dim stmt As New System.Text.StringBuilder(500)
		Dim key As String = "[" & syn.SynonymSchema & "].[" & syn.SynonymName & "];" & ScriptingObjectType.SYNONYM

		With stmt
			'Drop if exists
			.AppendLine("IF  EXISTS (SELECT * FROM sys.synonyms WHERE object_id = object_id(N'[" & syn.SynonymSchema.Replace("'", "''") & "].[" & syn.SynonymName.Replace("'", "''") & "]'))")
			.AppendLine("DROP SYNONYM [" & syn.SynonymSchema & "].[" & syn.SynonymName & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			'Create Synonyms here.
			.AppendLine(syn.CreateStatement)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If Me.IncludeExtendedProperties AndAlso syn.extended_properties.Count Then
				For Each xprop As String In syn.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
				For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.OBJECT_OR_COLUMN, CompareDatabases.DatabaseObjectTypes.db_Synonym, syn.SynonymName, syn.SynonymSchema, TSQL.Server.Source)
					.AppendLine(permission)
					.AppendLine(BATCH_TERMINATOR)
				Next
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Index definitions are loaded only when at least one catalog comes back. They are kept in
	''' ftc_indexes for the per-catalog builder.
	''' </summary>
	Private Sub GetFullTextCatalogStatements()
		Dim ftcatalogs As Dictionary(Of String, CompAndSync.FullTextCatalogProperties)
		Dim ftcatlist As New List(Of String)

		If Me.StopProcess Then Exit Sub
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.FULL_TEXT_CATALOG Then
				ftcatlist.Add(obj.Name)
			End If
		Next

		If ftcatlist.Count = 0 Then Exit Sub
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Full Text Catalogs...")
		ftcatalogs = CompDB.SourceDatabaseFullTextCatalogDefinitions(ftcatlist)
		If ftcatalogs.Count Then
			ftc_indexes = CompDB.SourceDatabaseFullTextIndexDefinitions(ftcatlist)

			For Each ftc As CompAndSync.FullTextCatalogProperties In ftcatalogs.Values
				GetFullTextCatalogStatementIntoScriptsList(ftc)
			Next

			ftcatalogs.Clear()
			ftcatlist.Clear()
			ftcatlist.TrimExcess()
		End If
	End Sub
	''' <summary>
	''' Builds one script per catalog in this order: disable and drop each index in it, drop the
	''' catalog, create the catalog, recreate the indexes, then add permissions. The indexes go
	''' first so that the catalog drop does not meet indexes still placed in it, and they are
	''' rebuilt only after the new catalog exists.
	''' </summary>
	Private Sub GetFullTextCatalogStatementIntoScriptsList(ByVal ftc As CompAndSync.FullTextCatalogProperties)
		Dim key As String = "[" & ftc.name & "];" & ScriptingObjectType.FULL_TEXT_CATALOG
		' ftc_indexes is read with the catalog name lowercased when comparison ignores case. The
		' mvarDBObjects key needs no lowering because that dictionary's comparer already handles
		' case.
		Dim indexKey As String = IIf(CompDB.ComparisonIsCaseSensitive, ftc.name, ftc.name.ToLowerInvariant())
		Dim catName As String
		Dim stmt As New System.Text.StringBuilder(500)

		If ftc.name.Contains("'") Then
			catName = ftc.name.Replace("'", "''")
		Else
			catName = ftc.name
		End If

		stmt.AppendLine()

		'Drop the all the indexes for the catalog, and then drop the catalog if it exists.
		If ftc_indexes.ContainsKey(indexKey) Then
			stmt.AppendLine("-- De-activate and then drop the indexes.")
			stmt.AppendLine()

			Dim fti As CompAndSync.FullTextIndexProperties
			For Each fti In ftc_indexes(indexKey).Values
				stmt.AppendLine("-- [" & fti.table_schema & "].[" & fti.table_name & "]")
				stmt.Append(CompDB.GetFullTextIndexDisableStatement(fti.table_schema, fti.table_name))
				stmt.AppendLine(BATCH_TERMINATOR)
				stmt.Append(CompDB.GetFullTextIndexDropStatement(fti.table_schema, fti.table_name))
				stmt.AppendLine(BATCH_TERMINATOR)
				stmt.AppendLine()
			Next
		End If
		stmt.AppendLine("-- Drop the full text catalog if it exists.")
		stmt.Append(CompDB.GetFullTextCatalogDropStatement(ftc.name))
		stmt.AppendLine(BATCH_TERMINATOR)
		stmt.AppendLine()
		stmt.AppendLine("-- Create the full text catalog.")
		stmt.Append(CompDB.GetFullTextCatalogCreateStatement(ftc))
		stmt.AppendLine(BATCH_TERMINATOR)
		stmt.AppendLine()

		'Create the full text indexes.
		If ftc_indexes.ContainsKey(indexKey) Then
			Dim s As String
			Dim str() As String
			Dim sti As Integer
			Dim fti As CompAndSync.FullTextIndexProperties

			stmt.AppendLine("-- Create the full text indexes.")
			stmt.AppendLine()
			For Each fti In ftc_indexes(indexKey).Values
				stmt.AppendLine("-- [" & fti.table_schema & "].[" & fti.table_name & "]")
				' Each statement CompDB returns for an index gets its own GO.
				str = CompDB.GetFullTextIndexCreateStatements(fti)
				For sti = 0 To str.Length - 1
					s = str(sti)
					stmt.Append(s)
					stmt.AppendLine(BATCH_TERMINATOR)
				Next
				stmt.AppendLine()
			Next
		End If

		' Catalog permissions are only scripted for major version 9 or later.
		If Me.IncludePermissions AndAlso mvarServerSourceMajorVersion >= 9 Then
			For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.FULLTEXT_CATALOG, CompareDatabases.DatabaseObjectTypes.NotApplicable, ftc.name, String.Empty, TSQL.Server.Source)
				stmt.AppendLine(permission)
				stmt.AppendLine(BATCH_TERMINATOR)
			Next
		End If

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Logins are fetched by plain name; the statements for each come entirely from CompDB.
	''' </summary>
	Private Sub GetLoginStatements()
		Dim logins As Dictionary(Of String, CompAndSync.LoginProperties)
		Dim loginList As New List(Of String)

		If mvarStopProcess Then Return

		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.LOGIN Then loginList.Add(obj.Name)
		Next
		'Logins don't need to reference each other... therefore no need to order them in any way

		If loginList.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Logins...")
		logins = CompDB.SourceDatabaseLoginDefinitions(loginList)

		If logins.Count = 0 Then Return

		For Each sblogin As CompAndSync.LoginProperties In logins.Values
			GetLoginStatementIntoScriptsList(sblogin)
		Next

		logins.Clear()
		loginList.Clear()
		loginList.TrimExcess()
	End Sub
	Private Sub GetLoginStatementIntoScriptsList(ByVal Login As CompAndSync.LoginProperties)
		Dim stmt As New System.Text.StringBuilder(200)
		Dim key As String = "[" & Login.name & "];" & ScriptingObjectType.LOGIN
		Dim loginName As String

		If Login.name.Contains("'") Then
			loginName = Login.name.Replace("'", "''")
		Else
			loginName = Login.name
		End If

		' Each returned statement becomes its own batch. The drop-then-create lines seen for other
		' kinds are not built here; whatever CompDB returns is written as it is.
		For Each s As String In CompDB.GetLoginCreateStatements(Login, ServerSourceMajorVersion)
			stmt.AppendLine(s)
			stmt.AppendLine(BATCH_TERMINATOR)
			stmt.AppendLine()
		Next

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Database users are fetched by plain name.
	''' </summary>
	Private Sub GetUserStatements()
		Dim users As Dictionary(Of String, CompAndSync.UserProperties)
		Dim userlist As New List(Of String)

		If mvarStopProcess Then Return

		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.DATABASE_USER Then userlist.Add(obj.Name)
		Next
		'Users don't need to reference each other... therefore no need to order them in any way

		If userlist.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Users...")
		users = CompDB.SourceDatabaseUserDefinitions(userlist)

		If users.Count = 0 Then Return

		For Each sbuser As CompAndSync.UserProperties In users.Values
			GetUserStatementIntoScriptsList(sbuser)
		Next

		users.Clear()
		userlist.Clear()
		userlist.TrimExcess()
	End Sub
	''' <summary>
	''' Builds the user script according to version. Major version 9 or later uses the
	''' database_principals view and CREATE USER; older versions use sysusers and the
	''' sp_grantdbaccess or sp_revokedbaccess procedures.
	''' </summary>
	Private Sub GetUserStatementIntoScriptsList(ByVal user As CompAndSync.UserProperties)
		Dim stmt As New System.Text.StringBuilder(200)
		Dim key As String = "[" & user.name & "];" & ScriptingObjectType.DATABASE_USER
		Dim UserIsOrphaned As Boolean = False
		Dim userName As String

		If user.name.Contains("'") Then
			userName = user.name.Replace("'", "''")
		Else
			userName = user.name
		End If

		' guest is never dropped; its connect right is granted or revoked below instead. Before
		' major version 9, users are removed with sp_revokedbaccess rather than DROP USER.
		If user.name <> "guest" Then
			If mvarServerSourceMajorVersion >= 9 Then
				stmt.AppendLine("IF  EXISTS (SELECT * FROM sys.database_principals WHERE name = N'" & userName & "')")
				stmt.AppendLine("DROP USER [" & user.name & "]")
			Else
				stmt.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysusers WHERE name = N'" & userName & "')")
				stmt.AppendLine("EXEC sp_revokedbaccess N'" & userName & "'")
			End If
			stmt.AppendLine(BATCH_TERMINATOR)
			stmt.AppendLine()
		End If

		If mvarServerSourceMajorVersion >= 9 Then
			If user.name = "guest" Then
				If user.hasdbaccess Then
					stmt.AppendLine("GRANT CONNECT TO [guest]")
				Else
					stmt.AppendLine("REVOKE CONNECT TO [guest]")
				End If
			Else
				' The first non-empty value among login, certificate and asymmetric key picks the
				' FOR clause. With none of them, the user is created WITHOUT LOGIN, and a default
				' schema is added only when one is set.
				stmt.Append("CREATE USER [" & user.name & "] ")
				If user.login.Length Then
					stmt.Append("FOR LOGIN [" & user.login & "]")
				ElseIf user.certificate.Length Then
					stmt.Append("FOR CERTIFICATE [" & user.certificate & "]")
				ElseIf user.asymmetric_key.Length Then
					stmt.Append("FOR ASYMMETRIC KEY [" & user.asymmetric_key & "]")
				Else
					stmt.Append("WITHOUT LOGIN")
				End If
				If user.default_schema.Length Then
					stmt.Append(" WITH DEFAULT_SCHEMA = [" & user.default_schema & "]")
				End If
				stmt.AppendLine()
			End If
		Else
			'Server 2000...........
			If user.name = "guest" Then
				' The older guest statements check hasdbaccess first, so they only run when the
				' access actually changes.
				If user.hasdbaccess Then
					stmt.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysusers WHERE name = N'guest' and hasdbaccess=0)")
					stmt.AppendLine("EXEC dbo.sp_grantdbaccess 'guest'")
				Else
					stmt.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysusers WHERE name = N'guest' and hasdbaccess=1)")
					stmt.AppendLine("EXEC dbo.sp_revokedbaccess 'guest'")
				End If
			ElseIf user.login.Length = 0 Then
				stmt.AppendLine("--the user cannot be scripted correctly as there is no related login.")
				stmt.AppendLine("--EXEC dbo.sp_grantdbaccess @loginame = N'" & userName & "', @name_in_db = N'" & userName & "'")
				UserIsOrphaned = True
			Else
				stmt.AppendLine("EXEC dbo.sp_grantdbaccess @loginame = N'" & user.login.Replace("'", "''") & "', @name_in_db = N'" & userName & "'")
			End If
		End If

		stmt.AppendLine(BATCH_TERMINATOR)
		stmt.AppendLine()

		If Me.IncludeExtendedProperties AndAlso user.extended_properties.Count Then
			For Each xprop As String In user.extended_properties
				If UserIsOrphaned Then stmt.Append("--")
				stmt.AppendLine(xprop)
				stmt.AppendLine(BATCH_TERMINATOR)
			Next

			stmt.AppendLine()
		End If

		' sp_addrolemember takes the role first and the member second, so each entry of
		' role_membership is a role the user joins.
		If user.role_membership.Count Then
			For Each role As String In user.role_membership
				If UserIsOrphaned Then stmt.Append("--")
				stmt.AppendLine("EXEC sp_addrolemember N'" & role.Replace("'", "''") & "', N'" & userName & "'")
				stmt.AppendLine(BATCH_TERMINATOR)
			Next

			stmt.AppendLine()
		End If

		If Me.IncludePermissions Then
			For Each permission As String In CompDB.GetUserOrDBRolePermissions(user.name, TSQL.Server.Source)
				' In VB, And binds tighter than Or, so the second test reads: GRANT CONNECT, or
				' DENY CONNECT on a version before 9. For guest on version 9, a GRANT CONNECT
				' permission is dropped because connect was scripted above, while DENY CONNECT is
				' kept. Before version 9, both are dropped for every user.
				If (user.name = "guest" Or mvarServerSourceMajorVersion < 9) _
				AndAlso (permission.StartsWith("GRANT CONNECT") Or permission.StartsWith("DENY CONNECT") And mvarServerSourceMajorVersion < 9) Then permission = String.Empty
				' Permissions set to empty strings above are skipped here.
				If permission.Length Then
					If UserIsOrphaned Then stmt.Append("--")
					stmt.AppendLine(permission)
					stmt.AppendLine(BATCH_TERMINATOR)
				End If
			Next
		End If

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Application and database roles are collected together and fetched in one call.
	''' </summary>
	Private Sub GetRoleStatements()
		Dim roles As Dictionary(Of String, CompAndSync.DbRoleProperties)
		Dim rolelist As New List(Of String)

		If StopProcess Then Return

		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.APPLICATION_ROLE Or obj.Type = ScriptingObjectType.DATABASE_ROLE Then rolelist.Add(obj.Name)
		Next
		'Roles don't need to reference each other... therefore no need to order them in any way

		If rolelist.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Roles...")
		roles = CompDB.SourceDatabaseRoleDefinitions(rolelist)

		If roles.Count = 0 Then Return

		For Each sbrole As CompAndSync.DbRoleProperties In roles.Values
			GetRoleStatementIntoScriptsList(sbrole)
		Next

		roles.Clear()
		rolelist.Clear()
		rolelist.TrimExcess()
	End Sub
	Private Sub GetRoleStatementIntoScriptsList(ByVal role As CompAndSync.DbRoleProperties)
		Dim stmt As New System.Text.StringBuilder(200)
		Dim key As String
		Dim roleName As String

		' In single-script mode the key always uses DATABASE_ROLE. Otherwise it uses
		' APPLICATION_ROLE or DATABASE_ROLE according to the role's flag.
		If mvarClassIsDoingSingleScripts Then
			key = "[" & role.name & "];" & ScriptingObjectType.DATABASE_ROLE
		Else
			key = "[" & role.name & "];" & IIf(role.is_application_role, ScriptingObjectType.APPLICATION_ROLE, ScriptingObjectType.DATABASE_ROLE)
		End If

		' When the application-role key is missing, the database-role key is tried instead. This
		' way an application role listed under DATABASE_ROLE is still found.
		If mvarDBObjects.ContainsKey(key) = False Then
			If role.is_application_role Then key = "[" & role.name & "];" & ScriptingObjectType.DATABASE_ROLE
		End If

		If role.name.Contains("'") Then
			roleName = role.name.Replace("'", "''")
		Else
			roleName = role.name
		End If

		' The existence test filters on principal type A or R on major version 9 or later, so a
		' role is only dropped by the statement that matches its kind.
		If mvarServerSourceMajorVersion >= 9 Then
			If role.is_application_role Then
				stmt.AppendLine("IF  EXISTS (SELECT * FROM sys.database_principals WHERE name = N'" & roleName & "' AND type = 'A')")
				stmt.AppendLine("DROP APPLICATION ROLE [" & role.name & "]")
			Else
				stmt.AppendLine("IF  EXISTS (SELECT * FROM sys.database_principals WHERE name = N'" & roleName & "' AND type = 'R')")
				stmt.AppendLine("DROP ROLE [" & role.name & "]")
			End If
		Else
			stmt.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysusers WHERE name = N'" & roleName & "')")
			If role.is_application_role Then
				stmt.AppendLine("EXEC sp_dropapprole N'" & roleName & "'")
			Else
				stmt.AppendLine("EXEC sp_droprole N'" & roleName & "'")
			End If
		End If
		stmt.AppendLine(BATCH_TERMINATOR)
		stmt.AppendLine()

		If mvarServerSourceMajorVersion >= 9 Then
			If role.is_application_role Then
				' No password is taken from the source. Instead the script builds a new
				' 64-character one each time it runs. One byte of a new GUID modulo 83 is 0 to
				' 82, and plus 43 it is a character code from 43 to 125. The recreated role
				' therefore never has the source role's password.
				stmt.AppendLine("/* To avoid disclosure of passwords, the password is generated in script. */")
				stmt.AppendLine("declare @idx as int")
				stmt.AppendLine("declare @randomPwd as nvarchar(64)")
				stmt.AppendLine("declare @rnd as float")
				stmt.AppendLine("select @idx = 0")
				stmt.AppendLine("select @randomPwd = N''")
				stmt.AppendLine("select @rnd = cast(cast(newid() as binary(1)) as int) % 83")
				stmt.AppendLine("while @idx < 64")
				stmt.AppendLine("begin")
				stmt.AppendLine(vbTab & "select @randomPwd = @randomPwd + char((cast(@rnd as int) + 43))")
				stmt.AppendLine(vbTab & "select @idx = @idx + 1")
				stmt.AppendLine(vbTab & "select @rnd = cast(cast(newid() as binary(1)) as int) % 83")
				stmt.AppendLine("end")
				stmt.AppendLine("declare @statement nvarchar(4000)")
				stmt.Append("select @statement = N'CREATE APPLICATION ROLE [" & role.name & "] WITH ")
				If role.default_schema.Length Then
					stmt.Append("DEFAULT_SCHEMA = [" & role.default_schema & "],")
				End If
				stmt.AppendLine(" ' + N'PASSWORD = N' + QUOTENAME(@randomPwd,'''')")
				stmt.AppendLine("EXEC dbo.sp_executesql @statement")
			Else
				' A database role keeps its source owner only when one is recorded.
				stmt.Append("CREATE ROLE [" & role.name & "]")
				If role.owner.Length Then
					stmt.Append(" AUTHORIZATION [" & role.owner & "]")
				End If
				stmt.AppendLine()
			End If
		Else
			' The older-version branch builds the random password the same way and passes it to
			' sp_addapprole.
			If role.is_application_role Then
				stmt.AppendLine("/* To avoid disclosure of passwords, the password is generated in script. */")
				stmt.AppendLine("declare @idx as int")
				stmt.AppendLine("declare @randomPwd as nvarchar(64)")
				stmt.AppendLine("declare @rnd as float")
				stmt.AppendLine("select @idx = 0")
				stmt.AppendLine("select @randomPwd = N''")
				stmt.AppendLine("select @rnd = cast(cast(newid() as binary(1)) as int) % 83")
				stmt.AppendLine("while @idx < 64")
				stmt.AppendLine("begin")
				stmt.AppendLine(vbTab & "select @randomPwd = @randomPwd + char((cast(@rnd as int) + 43))")
				stmt.AppendLine(vbTab & "select @idx = @idx + 1")
				stmt.AppendLine(vbTab & "select @rnd = cast(cast(newid() as binary(1)) as int) % 83")
				stmt.AppendLine("end")
				stmt.AppendLine("EXEC sp_addapprole N'" & roleName & "',@randomPwd")
			Else
				stmt.AppendLine("EXEC sp_addrole N'" & roleName & "'")
			End If
		End If
		stmt.AppendLine(BATCH_TERMINATOR)
		stmt.AppendLine()

		If Me.IncludeExtendedProperties AndAlso role.extended_properties.Count Then
			For Each xprop As String In role.extended_properties
				stmt.AppendLine(xprop)
				stmt.AppendLine(BATCH_TERMINATOR)
			Next

			stmt.AppendLine()
		End If

		' Each entry is passed as the role argument with this role as the member, so the list
		' holds roles that this role joins. When sp_addrolemember returns 1, the role just created
		' is dropped again. Each entry ends with GO, which is why @return can be declared again
		' for the next entry.
		If role.role_membership.Count Then
			For Each muser As String In role.role_membership
				stmt.AppendLine("DECLARE @return int")
				stmt.AppendLine("EXEC @return=sp_addrolemember N'" & muser.Replace("'", "''") & "', N'" & roleName & "'")
				If mvarServerSourceMajorVersion >= 9 Then
					If role.is_application_role Then
						stmt.AppendLine("IF @return = 1 DROP APPLICATION ROLE [" & role.name & "]")
					Else
						stmt.AppendLine("IF @return = 1 DROP ROLE [" & role.name & "]")
					End If
				Else
					If role.is_application_role Then
						stmt.AppendLine("IF @return = 1 EXEC sp_dropapprole N'" & roleName & "'")
					Else
						stmt.AppendLine("IF @return = 1 EXEC sp_droprole N'" & roleName & "'")
					End If
				End If

				stmt.AppendLine(BATCH_TERMINATOR)
			Next

			stmt.AppendLine()
		End If

		If Me.IncludePermissions Then
			For Each permission As String In CompDB.GetUserOrDBRolePermissions(role.name, TSQL.Server.Source)
				stmt.AppendLine(permission)
				stmt.AppendLine(BATCH_TERMINATOR)
			Next
		End If

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Clears both shared sequence dictionaries even if the run is stopping. It then looks up each
	''' requested sequence in CompDB's source sequence map by bracketed name, lowercased when
	''' comparison ignores case. Example: [Sales].[OrderNo] on a case-insensitive database is looked
	''' up as [sales].[orderno]. Sequences missing from the map are skipped without any event.
	''' </summary>
	Private Sub GetSequenceStatements(ByVal CalledByShowDifferences As Boolean)
		Dim sequNameList As New List(Of SchemaObjectNameType)
		Dim ComparisonKey As String

		g_dicSequencesTarget.Clear()
		g_dicSequencesSource.Clear()

		If Me.StopProcess Then Exit Sub
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.SEQUENCE Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				sequNameList.Add(tmpObjNameType)
			End If
		Next
		'There are no references between sequence objects.

		If sequNameList.Count = 0 Then Exit Sub
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Sequence Objects...")

		For Each tmpSequObjNameType As SchemaObjectNameType In sequNameList
			ComparisonKey = IIf(CompDB.ComparisonIsCaseSensitive, _
				(String.Concat("[", tmpSequObjNameType.Schema, "].[", tmpSequObjNameType.ObjectName, "]")), _
				(String.Concat("[", tmpSequObjNameType.Schema, "].[", tmpSequObjNameType.ObjectName, "]").ToLowerInvariant()))

			' GetSequenceStructures is called once for the test and again for the read, both
			' against the source server.
			If CompDB.GetSequenceStructures(TSQL.Server.Source).ContainsKey(ComparisonKey) = True Then
				Dim tmpsequ As CompAndSync.SequenceProperties = CompDB.GetSequenceStructures(TSQL.Server.Source)(ComparisonKey)
				GetSequenceStatementIntoScriptsList(tmpsequ, CalledByShowDifferences)
			End If
		Next

		sequNameList.Clear()
		sequNameList.TrimExcess()
	End Sub
	''' <summary>
	''' When CalledByShowDifferences is set, a comment with the source's current value is added
	''' before the GO. This records the value without changing the sequence that gets created.
	''' </summary>
	Private Sub GetSequenceStatementIntoScriptsList(ByVal sequ As CompAndSync.SequenceProperties, ByVal CalledByShowDifferences As Boolean)
		Dim stmt As New System.Text.StringBuilder(200)
		Dim key As String = "[" & sequ.schemaName & "].[" & sequ.name & "];" & ScriptingObjectType.SEQUENCE
		With stmt
			.AppendLine("IF EXISTS( SELECT * FROM sys.sequences WHERE object_id = OBJECT_ID(N'[" & sequ.schemaName.Replace("'", "''") & "].[" & sequ.name.Replace("'", "''") & "]'))")
			.AppendLine("DROP SEQUENCE [" & sequ.schemaName & "].[" & sequ.name & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(CompDB.GetCreateSequenceSQL(sequ))

			If CalledByShowDifferences Then
				.AppendLine("/* Current value " & sequ.current_value.ToString & " */")
			End If

			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If Me.IncludeExtendedProperties AndAlso sequ.extended_properties.Count Then
				For Each xprop As String In sequ.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
				For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.OBJECT_OR_COLUMN, CompareDatabases.DatabaseObjectTypes.db_SequenceObject, sequ.name, sequ.schemaName, TSQL.Server.Source)
					.AppendLine(permission)
					.AppendLine(BATCH_TERMINATOR)
				Next
			End If
		End With
		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Rules are schema-scoped and fetched with both name parts.
	''' </summary>
	Private Sub GetRuleStatements()
		Dim rules As Dictionary(Of String, CompAndSync.DefaultRuleProperties)
		Dim rulelist As New List(Of SchemaObjectNameType)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.RULE Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				rulelist.Add(tmpObjNameType)
			End If
		Next
		'Rules don't need to reference each other... therefore no need to order them in any way

		If rulelist.Count = 0 Then Return

		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Rules...")
		rules = CompDB.SourceDatabaseRuleDefinitions(rulelist)

		If rules.Count = 0 Then Return

		For Each sbrule As CompAndSync.DefaultRuleProperties In rules.Values
			GetRuleStatementIntoScriptsList(sbrule)
		Next

		rules.Clear()
		rulelist.Clear()
		rulelist.TrimExcess()
	End Sub
	''' <summary>
	''' The existence test uses sys.objects with IsRule on major version 9 or later, and
	''' dbo.sysobjects before that. The create text is the stored definition, written as its own
	''' batch.
	''' </summary>
	Private Sub GetRuleStatementIntoScriptsList(ByVal rule As CompAndSync.DefaultRuleProperties)
		Dim stmt As New System.Text.StringBuilder(200)
		Dim key As String = "[" & rule.schema & "].[" & rule.name & "];" & ScriptingObjectType.RULE
		With stmt
			If mvarServerSourceMajorVersion >= 9 Then
				.AppendLine("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[" & rule.schema.Replace("'", "''") & "].[" & rule.name.Replace("'", "''") & "]') AND OBJECTPROPERTY(object_id, N'IsRule') = 1)")
			Else
				.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[" & rule.schema.Replace("'", "''") & "].[" & rule.name.Replace("'", "''") & "]') AND OBJECTPROPERTY(id, N'IsRule') = 1)")
			End If
			.AppendLine("DROP RULE [" & rule.schema & "].[" & rule.name & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(rule.definition)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If Me.IncludeExtendedProperties AndAlso rule.extended_properties.Count Then
				For Each xprop As String In rule.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
			End If
		End With
		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Defaults are schema-scoped and fetched with both name parts.
	''' </summary>
	Private Sub GetDefaultStatements()
		Dim defaults As Dictionary(Of String, CompAndSync.DefaultRuleProperties)
		Dim defaultlist As New List(Of SchemaObjectNameType)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.DEFAULT Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				defaultlist.Add(tmpObjNameType)
			End If
		Next
		'Default Values do not need to reference each other... therefore no need to order them in any way

		If defaultlist.Count = 0 Then Return
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Defaults...")
		defaults = CompDB.SourceDatabaseDefaultDefinitions(defaultlist)

		If defaults.Count = 0 Then Return
		For Each sbdefault As CompAndSync.DefaultRuleProperties In defaults.Values
			GetDefaultStatementIntoScriptsList(sbdefault)
		Next

		defaults.Clear()
		defaultlist.Clear()
		defaultlist.TrimExcess()
	End Sub
	''' <summary>
	''' Same layout as rules, checked with IsDefault. Its error message lists name and type
	''' separated by a dash rather than showing the lookup key.
	''' </summary>
	Private Sub GetDefaultStatementIntoScriptsList(ByVal def As CompAndSync.DefaultRuleProperties)
		Dim stmt As New System.Text.StringBuilder(200)
		Dim key As String = "[" & def.schema & "].[" & def.name & "];" & ScriptingObjectType.DEFAULT
		With stmt
			If mvarServerSourceMajorVersion >= 9 Then
				.AppendLine("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[" & def.schema.Replace("'", "''") & "].[" & def.name.Replace("'", "''") & "]') AND OBJECTPROPERTY(object_id, N'IsDefault') = 1)")
			Else
				.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[" & def.schema.Replace("'", "''") & "].[" & def.name.Replace("'", "''") & "]') AND OBJECTPROPERTY(id, N'IsDefault') = 1)")
			End If
			.AppendLine("DROP DEFAULT [" & def.schema & "].[" & def.name & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.AppendLine(def.definition)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If Me.IncludeExtendedProperties AndAlso def.extended_properties.Count Then
				For Each xprop As String In def.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
			End If
		End With
		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & "[" & def.schema & "].[" & def.name & "] - " & ScriptingObjectType.DEFAULT)
		End If
	End Sub

	''' <summary>
	''' Plain and CLR user defined types are collected together. The builder sorts them apart again
	''' by is_assembly_type.
	''' </summary>
	Private Sub GetUserDefinedDataTypeStatements()
		Dim types As Dictionary(Of String, CompAndSync.UserDefinedDataTypeProperties)
		Dim typeList As New List(Of SchemaObjectNameType)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.USER_DEFINED_DATATYPE Or obj.Type = ScriptingObjectType.USER_DEFINED_DATATYPE_CLR Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				typeList.Add(tmpObjNameType)
			End If
		Next

		If typeList.Count = 0 Then Return
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting User Defined Data Types...")
		types = CompDB.SourceDatabaseUserDefinedDataTypeDefinitions(typeList)

		If types.Count = 0 Then Return

		For Each sbtype As CompAndSync.UserDefinedDataTypeProperties In types.Values
			GetUserDefinedDataTypeStatementIntoScriptsList(sbtype)
		Next

		types.Clear()
		typeList.Clear()
		typeList.TrimExcess()
	End Sub
	Private Sub GetUserDefinedDataTypeStatementIntoScriptsList(ByVal uddt As CompAndSync.UserDefinedDataTypeProperties)
		Dim stmt As New System.Text.StringBuilder(500)
		' The key picks the CLR type when is_assembly_type is set, so it matches whichever of the
		' two types the object was requested under.
		Dim key As String = "[" & uddt.schema & "].[" & uddt.name & "];" & IIf(uddt.is_assembly_type, ScriptingObjectType.USER_DEFINED_DATATYPE_CLR, ScriptingObjectType.USER_DEFINED_DATATYPE)
		With stmt
			If mvarServerSourceMajorVersion >= 9 Then
				'Drop if exists
				.AppendLine("IF  EXISTS (SELECT * FROM sys.types st JOIN sys.schemas ss ON st.schema_id = ss.schema_id WHERE st.name = N'" & uddt.name.Replace("'", "''") & "' AND ss.name = N'" & uddt.schema.Replace("'", "''") & "')")
				.AppendLine("DROP TYPE [" & uddt.schema & "].[" & uddt.name & "]")
			Else
				'Drop if exists
				.AppendLine("IF  EXISTS (SELECT * FROM systypes WHERE name = N'" & uddt.name.Replace("'", "''") & "')")
				.AppendLine("EXEC sp_droptype @typename=N'" & uddt.name.Replace("'", "''") & "'")
			End If
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			' A table type is created from its stored syntax as one batch. Other types use the
			' list CompDB builds, one batch per statement.
			If uddt.is_table_type Then
				.AppendLine(uddt.table_type_syntax)
				.AppendLine(BATCH_TERMINATOR)
			Else
				'Create here.
				For Each sql As String In CompDB.GetCreateUserDefinedDataTypeSQL(uddt)
					.AppendLine(sql)
					.AppendLine(BATCH_TERMINATOR)
				Next
			End If
			.AppendLine()

			If Me.IncludeExtendedProperties AndAlso uddt.extended_properties.Count Then
				For Each xprop As String In uddt.extended_properties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			' Type permissions are only scripted on major version 9 or later.
			If Me.IncludePermissions AndAlso mvarServerSourceMajorVersion >= 9 Then
				For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.TYPE, CompareDatabases.DatabaseObjectTypes.NotApplicable, uddt.name, uddt.schema, TSQL.Server.Source)
					.AppendLine(permission)
					.AppendLine(BATCH_TERMINATOR)
				Next
			End If
		End With
		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Fills CompDB's source table map and then, in order, column metadata, check constraints, key
	''' constraints, indexes and foreign keys into the shared g_dic dictionaries. It then runs the
	''' circular reference search, sets the existence flags and scripts each table. The dictionaries
	''' are cleared at the end so the next run starts empty.
	''' </summary>
	Private Sub GetTableStatements()
		Dim tables As Dictionary(Of String, CompAndSync.TableProperties)
		Dim tablelist As New List(Of SchemaObjectNameType)

		If StopProcess Then Return
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.TABLE Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				tablelist.Add(tmpObjNameType)
			End If
		Next

		If tablelist.Count = 0 Then Return
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Tables...")

		CompDB.FillSourceTablesDictionary(tablelist)
		tables = CompDB.SourceTableProperties

		If tables.Count = 0 Then Return
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Table properties...")
		FillSourceTableMetaData(tablelist)
		FillSourceCheckConstraintDefinitions(tablelist)
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Table key and index properties...")
		FillSourceTableKeyDefinitions(tablelist)
		FillSourceTableIndexDefinitions(tablelist)
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Table foreign key properties...")
		FillSourceFKDefinitions(tablelist)

		'Determine which tables have circular references.
		If Me.mvarClassIsDoingSingleScripts = False Then CreateListOfTablesWithCircularReferences()

		' Computed once for the whole batch, so every table script can skip lookups for child
		' kinds that are empty.
		KeyConstraintsExist = Not (g_dicTableKeyConstraintsSource.Count = 0)
		TableIndexesExist = Not (g_dicTableIndexesSource.Count = 0)
		CheckConstraintsExist = Not (g_dicCheckConstraintsSource.Count = 0)
		FKeyConstraintsExist = Not (g_dicForeignKeysSource.Count = 0)

		For Each sbTbl As CompAndSync.TableProperties In tables.Values
			GetTblStatementIntoScriptsList(sbTbl)
		Next

		CompDB.SourceTableProperties.Clear()
		g_dicTableKeyConstraintsSource.Clear()
		g_dicTableIndexesSource.Clear()
		g_dicCheckConstraintsSource.Clear()
		g_dicForeignKeysSource.Clear()
		tablelist.Clear()
		tablelist.TrimExcess()
	End Sub
	''' <summary>
	''' Finds every table that can reach itself through TableRelations. Self links are removed
	''' first, so a table whose foreign key points only to itself is not counted. Tables found
	''' already in a cycle are not searched again.
	''' </summary>
	Private Sub CreateListOfTablesWithCircularReferences()
		TablesWithCircularReferences = New List(Of String)
		TablesCheckedForCircularReferences = New List(Of String)
		' The relation map is taken from CompDB's default member called with False.
		TableRelations = CompDB(False)
		For Each parentTable As String In TableRelations.Keys
			If TableRelations(parentTable).Contains(parentTable) Then
				TableRelations(parentTable).Remove(parentTable)
			End If
		Next
		For Each tname As String In TableRelations.Keys
			If TablesWithCircularReferences.Contains(tname) = False Then
				If TableHasCircularReferences(tname, tname) Then
					TablesWithCircularReferences.Add(tname)
				End If
			End If
			' Clearing the visited list after each start gives every table a fresh search.
			TablesCheckedForCircularReferences.Clear()
		Next
	End Sub
	''' <summary>
	''' Depth-first search from key that looks for parent among the reachable tables. Example: A
	''' lists B and B lists A. Starting at A, B is not A, so B is visited; B's list contains A, so
	''' True comes back. Tables already visited are skipped, and names that are not keys in the map
	''' end that branch.
	''' </summary>
	Private Function TableHasCircularReferences(ByVal parent As String, ByVal key As String) As Boolean
		Dim circularRefFound As Boolean = False
		For Each tname As String In TableRelations(key)
			If tname = parent Then
				circularRefFound = True
				Exit For
			End If
		Next

		If circularRefFound = False Then
			For Each tname As String In TableRelations(key)
				If TablesCheckedForCircularReferences.Contains(tname) = False Then
					TablesCheckedForCircularReferences.Add(tname)
					If TableRelations.ContainsKey(tname) Then
						circularRefFound = TableHasCircularReferences(parent, tname)
					End If
				End If
				If circularRefFound = True Then Exit For
			Next
		End If

		Return circularRefFound
	End Function
	''' <summary>
	''' Builds the full script for one table. The order is: drop the old table, SET options, create
	''' statement, table options, extended properties, primary key, other key constraints, indexes,
	''' change tracking, check constraints, foreign keys, then permissions. Foreign keys of tables
	''' in a cycle go to their own file instead.
	''' </summary>
	Private Sub GetTblStatementIntoScriptsList(ByVal tbl As CompAndSync.TableProperties)
		Dim stmt As New System.Text.StringBuilder(1000)
		Dim columns As New Collection
		Dim CreateCWS As String = String.Empty
		Dim IsFullDescription As Boolean
		Dim script As String
		Dim key As String = "[" & tbl.schema & "].[" & tbl.name & "];" & ScriptingObjectType.TABLE
		Dim tablename As String
		Dim SetArithAbort As Boolean
		Dim IncludeFileStreamOptions As Boolean

		' tablename is the lookup key for the g_dic dictionaries. It is lowercased when comparison
		' ignores case; the mvarDBObjects key below keeps the original case.
		If CompDB.ComparisonIsCaseSensitive Then
			tablename = String.Concat("[", tbl.schema, "].[", tbl.name, "]")
		Else
			tablename = String.Concat("[", tbl.schema, "].[", tbl.name, "]").ToLowerInvariant()
		End If

		CompDB.GetTableColumnProperties(tbl.schema, tbl.name, TSQL.Server.Source, columns, False)

		' CreateCWS starts empty and is written just before the create script, so whatever
		' GetCreateTableSQL leaves in it ends up there.
		script = CompDB.GetCreateTableSQL(columns, tbl.schema, tbl.name, IsFullDescription, 1, CreateCWS)

		'The drop table script is moved to the top of every .sql file now.
		Dim sb As New System.Text.StringBuilder

		'If SQL 2016 and SystemVersioned Temporal table, turn OFF SystemVersioning before dropping.
		If ServerSourceMajorVersion >= 13 And tbl.temporal_type = CompAndSync.TemporalType.SystemVersioned Then
			' temporal_type is read on the server that runs the script, so versioning is only
			' switched off where the table is still versioned there.
			sb.AppendLine("IF ((SELECT temporal_type FROM SYS.TABLES WHERE object_id = OBJECT_ID(N'[" & tbl.schema.Replace("'", "''") & "].[" & tbl.name.Replace("'", "''") & "]', 'U')) = 2)")
			sb.AppendLine("ALTER TABLE [" & tbl.schema & "].[" & tbl.name & "] SET (SYSTEM_VERSIONING = OFF)")
			sb.AppendLine(BATCH_TERMINATOR)
			sb.AppendLine()
		End If

		'No need to drop the table if it doesn't exist in the target
		If ServerSourceMajorVersion >= 9 Then
			sb.AppendLine("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[" & tbl.schema.Replace("'", "''") & "].[" & tbl.name.Replace("'", "''") & "]') AND type in (N'U'))")
		Else
			sb.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[" & tbl.schema.Replace("'", "''") & "].[" & tbl.name.Replace("'", "''") & "]') AND OBJECTPROPERTY(id, N'IsTable') = 1)")
		End If

		sb.AppendLine("DROP TABLE [" & tbl.schema & "].[" & tbl.name & "]")
		sb.AppendLine(BATCH_TERMINATOR)
		sb.AppendLine()

		stmt.Append(sb.ToString)

		If tbl.uses_ansi_nulls Then
			stmt.AppendLine("SET ANSI_NULLS ON")
		Else
			stmt.AppendLine("SET ANSI_NULLS OFF")
		End If
		stmt.AppendLine(BATCH_TERMINATOR)

		If tbl.is_quoted_ident_on Then
			stmt.AppendLine("SET QUOTED_IDENTIFIER ON")
		Else
			stmt.AppendLine("SET QUOTED_IDENTIFIER OFF")
		End If
		stmt.AppendLine(BATCH_TERMINATOR)

		stmt.AppendLine(CreateCWS)
		stmt.AppendLine(BATCH_TERMINATOR)

		' FILESTREAM and system-versioned tables skip the primary and unique key definitions
		' below; only those constraints' extended properties are still written.
		IncludeFileStreamOptions = tbl.uses_filestream Or tbl.temporal_type = CompAndSync.TemporalType.SystemVersioned

		' ARITHABORT is set once for the whole file here. SetArithAbort then lets the index loop
		' skip its computed-column check.
		If IncludeFileStreamOptions = True AndAlso tbl.has_index_or_stat_on_computed_column Then
			stmt.AppendLine("SET ARITHABORT ON")
			stmt.AppendLine(BATCH_TERMINATOR)
			SetArithAbort = True
		End If
		stmt.AppendLine()

		'Create table here.
		stmt.AppendLine(script)
		stmt.AppendLine(BATCH_TERMINATOR)

		'Has the table got large value types out of row.
		If tbl.large_value_types_out_of_row Then
			stmt.AppendLine("EXEC sp_tableoption '[" & tbl.schema & "].[" & tbl.name & "]', 'large value types out of row', 1")
			stmt.AppendLine(BATCH_TERMINATOR)
		End If

		'Does this table have table lock on bulk load.
		If tbl.lock_on_bulk_load Then
			stmt.AppendLine("EXEC sp_tableoption '[" & tbl.schema & "].[" & tbl.name & "]', 'table lock on bulk load', 1")
			stmt.AppendLine(BATCH_TERMINATOR)
		End If

		'Does this table have text in row limit.
		If tbl.text_in_row_limit Then
			stmt.AppendLine("EXEC sp_tableoption '[" & tbl.schema & "].[" & tbl.name & "]', 'text in row', " & tbl.text_in_row_limit)
			stmt.AppendLine(BATCH_TERMINATOR)
		End If

		If Me.IncludeExtendedProperties Then
			For Each xprop As String In tbl.extended_properties
				stmt.AppendLine(xprop)
				stmt.AppendLine(BATCH_TERMINATOR)
			Next
		End If
		stmt.AppendLine()

		' The primary key is written first, on its own, then every other key constraint. Both
		' loops read the same per-table dictionary.
		If KeyConstraintsExist Then
			If g_dicTableKeyConstraintsSource.ContainsKey(tablename) Then
				For Each [cstr] As CompAndSync.IndexProperties In g_dicTableKeyConstraintsSource.Item(tablename).Values
					If [cstr].is_primary_key Then

						If IncludeFileStreamOptions = False Then
							stmt.AppendLine(CompDB.GetPKandUQDefinition([cstr], True))
							stmt.AppendLine(BATCH_TERMINATOR)
						End If

						If Me.IncludeExtendedProperties Then
							For Each xprop As String In [cstr].extended_properties
								stmt.AppendLine(xprop)
								stmt.AppendLine(BATCH_TERMINATOR)
							Next

						End If
						If IncludeFileStreamOptions = False Then
							stmt.AppendLine()
						End If

						' Only the first primary key found is scripted.
						Exit For
					End If
				Next
			End If

			If g_dicTableKeyConstraintsSource.ContainsKey(tablename) Then
				Dim IndNeedsANSIPaddingON As Boolean

				For Each [cstr] As CompAndSync.IndexProperties In g_dicTableKeyConstraintsSource.Item(tablename).Values
					If [cstr].is_primary_key = False Then
						If IncludeFileStreamOptions = False Then
							' Reset for each constraint so that one computed column does not set
							' the options for the next constraint.
							IndNeedsANSIPaddingON = False
							' When the table has an index or statistic on a computed column and
							' one of this constraint's columns is computed, ANSI_PADDING and
							' ARITHABORT are switched on before the definition.
							If tbl.has_index_or_stat_on_computed_column Then
								For Each columnname As String In [cstr].column_list
									If CompDB.GetSourceTableColumnAsStructure(tbl.schema, tbl.name, columnname).is_computed Then
										IndNeedsANSIPaddingON = True
										Exit For
									End If
								Next
							End If
							If IndNeedsANSIPaddingON Then
								stmt.AppendLine("SET ANSI_PADDING ON")
								stmt.AppendLine(BATCH_TERMINATOR)
								stmt.AppendLine("SET ARITHABORT ON")
								stmt.AppendLine(BATCH_TERMINATOR)
							End If
							stmt.AppendLine(CompDB.GetPKandUQDefinition([cstr], True))
							stmt.AppendLine(BATCH_TERMINATOR)
						End If

						If Me.IncludeExtendedProperties Then
							For Each xprop As String In [cstr].extended_properties
								stmt.AppendLine(xprop)
								stmt.AppendLine(BATCH_TERMINATOR)
							Next

						End If
						If IncludeFileStreamOptions = False Then
							stmt.AppendLine()
						End If
					End If
				Next
			End If
		End If

		If TableIndexesExist Then
			If g_dicTableIndexesSource.ContainsKey(tablename) Then
				For Each ind As CompAndSync.IndexProperties In g_dicTableIndexesSource.Item(tablename).Values
					Dim IndNeedsANSIPaddingON As Boolean

					IndNeedsANSIPaddingON = False
					' A filtered index always gets ANSI_PADDING and ARITHABORT on, even when
					' ARITHABORT was already set for the table.
					If ind.filter_definition.Length Then IndNeedsANSIPaddingON = True

					' The computed-column check looks at key columns first and included columns
					' only if no key column matched. It is skipped when ARITHABORT was already set
					' at the top of the file.
					If tbl.has_index_or_stat_on_computed_column And SetArithAbort = False Then
						'Does this index reference a computed column. If yes then set ANSI_PADDING ON
						For Each columnname As String In ind.column_list
							If CompDB.GetSourceTableColumnAsStructure(tbl.schema, tbl.name, columnname).is_computed Then
								IndNeedsANSIPaddingON = True
								Exit For
							End If
						Next
						If IndNeedsANSIPaddingON = False Then
							For Each columnname As String In ind.included_columns_list
								If CompDB.GetSourceTableColumnAsStructure(tbl.schema, tbl.name, columnname).is_computed Then
									IndNeedsANSIPaddingON = True
									Exit For
								End If
							Next
						End If
					End If

					If IndNeedsANSIPaddingON Then
						stmt.AppendLine("SET ANSI_PADDING ON")
						stmt.AppendLine(BATCH_TERMINATOR)
						stmt.AppendLine("SET ARITHABORT ON")
						stmt.AppendLine(BATCH_TERMINATOR)
					End If
					stmt.AppendLine(CompDB.GetIndexDefinition(ind))
					stmt.AppendLine(BATCH_TERMINATOR)
					If Me.IncludeExtendedProperties Then
						For Each xprop As String In ind.extended_properties
							stmt.AppendLine(xprop)
							stmt.AppendLine(BATCH_TERMINATOR)
						Next

					End If
					stmt.AppendLine()
				Next
			End If
		End If
		' Column tracking is written as ON or OFF from the source setting.
		If tbl.change_tracking_enabled Then
			stmt.AppendLine("ALTER TABLE [" & tbl.schema & "].[" & tbl.name & "] ENABLE CHANGE_TRACKING WITH(TRACK_COLUMNS_UPDATED = " & IIf(tbl.is_track_columns_updated_on, "ON", "OFF") & ")")
			stmt.AppendLine(BATCH_TERMINATOR)
			stmt.AppendLine()
		End If

		If CheckConstraintsExist Then
			If g_dicCheckConstraintsSource.ContainsKey(tablename) Then
				For Each [cstr] As CompAndSync.CheckConstraintProperties In g_dicCheckConstraintsSource.Item(tablename).Values
					stmt.AppendLine(CompDB.GetCheckDefinitionAsSQL([cstr]))
					stmt.AppendLine(BATCH_TERMINATOR)
					If Me.IncludeExtendedProperties Then
						For Each xprop As String In [cstr].extended_properties
							stmt.AppendLine(xprop)
							stmt.AppendLine(BATCH_TERMINATOR)
						Next

					End If
					stmt.AppendLine()
				Next
			End If
		End If

		'Pull all the constraints for this table out of the Dictionary.
		If FKeyConstraintsExist Then
			If g_dicForeignKeysSource.ContainsKey(tablename) Then
				' Foreign keys are collected in their own builder so the text can go either inline
				' or into a separate file.
				Dim str As New System.Text.StringBuilder
				For Each [cstr] As CompAndSync.FKProperties In g_dicForeignKeysSource.Item(tablename).Values
					str.AppendLine(CompDB.GetFKDefinition([cstr]))
					str.AppendLine(BATCH_TERMINATOR)
					If Me.IncludeExtendedProperties Then
						For Each xprop As String In [cstr].extended_properties
							str.AppendLine(xprop)
							str.AppendLine(BATCH_TERMINATOR)
						Next

					End If
					str.AppendLine()
				Next
				' A table in a foreign key cycle keeps its foreign keys out of the table script.
				' This way each table can be created before the constraints that point at tables
				' created later.
				If Not TablesWithCircularReferences.Contains("[" & tbl.schema & "].[" & tbl.name & "]") Then
					stmt.Append(str.ToString)
				Else
					' The separate file is named after the table with _ForeignKeys appended, under
					' the table folder. It is written without raising the object count.
					Dim FKScriptName As New DBObject(ScriptingObjectType.TABLE, tbl.schema, String.Concat(tbl.name, "_ForeignKeys"))
					str.Insert(0, "-- Foreign Keys are scripted to a seperate file due to circular references." & vbNewLine)
					SaveScriptToFile(FKScriptName.TypeAsTextForReading, FKScriptName.Filename, str.ToString(), FKScriptName.Type, False)
				End If
			End If
		End If

		If Me.IncludePermissions Then
			For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.OBJECT_OR_COLUMN, CompareDatabases.DatabaseObjectTypes.db_Table, tbl.name, tbl.schema, TSQL.Server.Source)
				stmt.AppendLine(permission)
				stmt.AppendLine(BATCH_TERMINATOR)
			Next
		End If

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub
	''' <summary>
	''' Routes each fill request to the matching CompDB method, which fills the shared source
	''' dictionaries. It does nothing once StopProcess is set.
	''' </summary>
	Private Sub FillSourceTableChildObjectDefinitions(ByVal ChildObject As TableChildObjects, ByVal Filter As List(Of SchemaObjectNameType))
		If StopProcess Then Exit Sub
		Select Case ChildObject
			Case TableChildObjects.CheckConstraint
				CompDB.FillSourceCheckConstraintDefinitions(Filter)
			Case TableChildObjects.ForeignKey
				CompDB.FillSourceFKDefinitions(Filter)
			Case TableChildObjects.Index
				CompDB.FillSourceTableIndexDefinitions(Filter)
			Case TableChildObjects.KeyConstraint
				CompDB.FillSourceTableKeyDefinitions(Filter)
			Case TableChildObjects.Column
				CompDB.FillSourceTableMetaData(Filter)
		End Select
	End Sub

	''' <summary>
	''' Values start at 1, so the five kinds are numbered 1 to 5.
	''' </summary>
	Private Enum TableChildObjects
		CheckConstraint = 1
		ForeignKey
		Index
		KeyConstraint
		Column
	End Enum

	Private Sub FillSourceCheckConstraintDefinitions(ByVal FilterObj As List(Of SchemaObjectNameType))
		FillSourceTableChildObjectDefinitions(TableChildObjects.CheckConstraint, FilterObj)
	End Sub
	Private Sub FillSourceFKDefinitions(ByVal FilterObj As List(Of SchemaObjectNameType))
		FillSourceTableChildObjectDefinitions(TableChildObjects.ForeignKey, FilterObj)
	End Sub
	Private Sub FillSourceTableIndexDefinitions(ByVal FilterObj As List(Of SchemaObjectNameType))
		FillSourceTableChildObjectDefinitions(TableChildObjects.Index, FilterObj)
	End Sub
	Private Sub FillSourceTableKeyDefinitions(ByVal FilterObj As List(Of SchemaObjectNameType))
		FillSourceTableChildObjectDefinitions(TableChildObjects.KeyConstraint, FilterObj)
	End Sub
	Private Sub FillSourceTableMetaData(ByVal FilterObj As List(Of SchemaObjectNameType))
		FillSourceTableChildObjectDefinitions(TableChildObjects.Column, FilterObj)
	End Sub


	''' <summary>
	''' Views are schema-scoped. ShowColumnOutputAndReferences is passed to the fetch so that column
	''' and reference lists come back when they will be shown.
	''' </summary>
	Private Sub GetViewStatements(ByVal ShowColumnOutputAndReferences As Boolean)
		Dim views As Dictionary(Of String, CompAndSync.ViewProperties)
		Dim viewlist As New List(Of SchemaObjectNameType)

		If Me.StopProcess Then Exit Sub
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.VIEW Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				viewlist.Add(tmpObjNameType)
			End If
		Next

		If viewlist.Count = 0 Then Exit Sub
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Views...")

		' Only a nonzero count sets the flag; no branch here sets it back to False.
		If CompDB.GetIndexKeyMetaData(TSQL.Server.Source, False, False).Count Then
			ViewIndexesExist = True
		End If

		views = CompDB.SourceDatabaseViewDefinitions(viewlist, ShowColumnOutputAndReferences)
		If views.Count Then
			For Each sbVw As CompAndSync.ViewProperties In views.Values
				'Determine if encrypted here.
				If sbVw.IsEncrypted Then
					RaiseEvent ScriptsCreated(ScriptingObjectType.VIEW, ScriptingStatus.WARNING, String.Empty, mvarCurrentCount, NumberOfObjects, "WARNING View [" & sbVw.Schema & "].[" & sbVw.Name & "] is ENCRYPTED. The definition is not available and no script file will be created.")
				Else
					GetViewStatementIntoScriptsList(sbVw, ShowColumnOutputAndReferences)
				End If
			Next
			views.Clear()
			viewlist.Clear()
			viewlist.TrimExcess()
		End If
	End Sub
	''' <summary>
	''' Kept in mvarServerSourceMajorVersion, which the builders read directly.
	''' </summary>
	Private Property ServerSourceMajorVersion() As Integer
		Get
			Return mvarServerSourceMajorVersion
		End Get
		Set(ByVal Value As Integer)
			mvarServerSourceMajorVersion = Value
		End Set
	End Property
	''' <summary>
	''' Builds the view script: drop if present, the view's own ANSI_NULLS and QUOTED_IDENTIFIER
	''' settings, the stored text, then any indexes, extended properties, permissions and optional
	''' information blocks.
	''' </summary>
	Private Sub GetViewStatementIntoScriptsList(ByVal vw As CompAndSync.ViewProperties, ByVal ShowColumnOutputAndReferences As Boolean)
		Dim stmt As New System.Text.StringBuilder(1000)
		Dim key As String = "[" & vw.Schema & "].[" & vw.Name & "];" & ScriptingObjectType.VIEW
		With stmt
			If mvarServerSourceMajorVersion >= 9 Then
				.AppendLine("IF  EXISTS (SELECT * FROM sys.views WHERE object_id = OBJECT_ID(N'[" & vw.Schema.Replace("'", "''") & "].[" & vw.Name.Replace("'", "''") & "]'))")
			Else
				.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[" & vw.Schema.Replace("'", "''") & "].[" & vw.Name.Replace("'", "''") & "]') AND OBJECTPROPERTY(id, N'IsView') = 1)")
			End If
			.AppendLine("DROP VIEW [" & vw.Schema & "].[" & vw.Name & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If vw.ExecIsAnsiNullsOn Then
				.AppendLine("SET ANSI_NULLS ON")
			Else
				.AppendLine("SET ANSI_NULLS OFF")
			End If
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If vw.ExecIsQuotedIdentOn Then
				.AppendLine("SET QUOTED_IDENTIFIER ON")
			Else
				.AppendLine("SET QUOTED_IDENTIFIER OFF")
			End If
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			' The stored text may not end with a newline, and GO must begin a line, so
			' CheckBatchEndsCorrectly adds one when needed.
			.Append(vw.SQLText.ToString)
			'Check if the last characters in the sqltext string ends with a CR/LF
			Me.CheckBatchEndsCorrectly(stmt)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If ViewIndexesExist Then
				Dim dicViewIndexes As Dictionary(Of String, CompAndSync.IndexProperties)

				dicViewIndexes = CompDB.GetTableViewIndexMetaData(TSQL.Server.Source, vw.Schema, vw.Name, False, False)
				If dicViewIndexes.Count Then
					' Indexes on views need these session options on, and NUMERIC_ROUNDABORT off,
					' before they can be created.
					.AppendLine("SET ARITHABORT, CONCAT_NULL_YIELDS_NULL, QUOTED_IDENTIFIER, ANSI_NULLS, ANSI_PADDING, ANSI_WARNINGS ON")
					.AppendLine(BATCH_TERMINATOR)
					.AppendLine("SET NUMERIC_ROUNDABORT OFF")
					.AppendLine(BATCH_TERMINATOR)
					.AppendLine()
					For Each ind As CompAndSync.IndexProperties In dicViewIndexes.Values
						.AppendLine(CompDB.GetIndexDefinition(ind))
						.AppendLine(BATCH_TERMINATOR)
						.AppendLine()
					Next
				End If

				dicViewIndexes.Clear()
			End If

			If Me.IncludeExtendedProperties AndAlso vw.ExtendedProperties.Count Then
				For Each xprop As String In vw.ExtendedProperties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
				For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.OBJECT_OR_COLUMN, CompareDatabases.DatabaseObjectTypes.db_View, vw.Name, vw.Schema, TSQL.Server.Source)
					.AppendLine(permission)
					.AppendLine(BATCH_TERMINATOR)
				Next
			End If

			' The two banners form a SQL block comment around the lists. sl is a slash followed by
			' 99 asterisks and sr is 99 asterisks followed by a slash, each 100 characters long.
			If ShowColumnOutputAndReferences Then
				Dim sl As String = "/"
				Dim sr As String = "/"
				Dim strCol As String
				Dim strRef As String

				sl = sl.PadRight(100, "*"c)
				sr = sr.PadLeft(100, "*"c)

				If vw.Columns.Count Then
					.AppendLine(sl)
					.AppendLine()
					.AppendLine(vbTab & "Column output:")
					For Each strCol In vw.Columns.Keys
						.AppendLine(vbTab & vbTab & strCol)
					Next
					.AppendLine()
					.AppendLine(sr)
					.AppendLine()
				End If

				If vw.ObjectsThatTheViewReference.Count Then
					.AppendLine(sl)
					.AppendLine()
					.AppendLine(vbTab & "Objects on which this view depends:")
					For Each strRef In vw.ObjectsThatTheViewReference
						.AppendLine(vbTab & vbTab & strRef)
					Next
					.AppendLine()
					.AppendLine(sr)
					.AppendLine()
				End If
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & "[" & vw.Schema & "].[" & vw.Name & "] - " & ScriptingObjectType.VIEW)
		End If
	End Sub


	''' <summary>
	''' Triggers are schema-scoped and fetched with both name parts.
	''' </summary>
	Private Sub GetTriggerStatements()
		Dim triggers As Dictionary(Of String, CompAndSync.TriggerProperties)
		Dim triggerlist As New List(Of SchemaObjectNameType)

		'Triggers don't need to reference each other... therefore no need to order them in any way
		If StopProcess Then Exit Sub
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = ScriptingObjectType.TRIGGER Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				triggerlist.Add(tmpObjNameType)
			End If
		Next

		If triggerlist.Count = 0 Then Exit Sub
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Triggers...")
		triggers = CompDB.SourceDatabaseTriggerDefinitions(triggerlist)

		If triggers.Count Then
			For Each sbTrigger As CompAndSync.TriggerProperties In triggers.Values
				GetTriggerStatementIntoScriptsList(sbTrigger)
			Next

			triggers.Clear()
			triggerlist.Clear()
			triggerlist.TrimExcess()
		End If
	End Sub
	''' <summary>
	''' Aggregates are passed to the shared builder with IsAggregateFunction True and no column
	''' output. Unlike procedures and functions, they get no encryption check here.
	''' </summary>
	Private Sub GetAggregatedFunctionStatements(ByVal objType As ScriptingObjectType)
		Dim udfs As Dictionary(Of String, CompAndSync.SPProperties)
		Dim udflist As New List(Of SchemaObjectNameType)
		Dim count As Integer

		If StopProcess Then Exit Sub
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = objType Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				udflist.Add(tmpObjNameType)
			End If
		Next

		If udflist.Count = 0 Then Exit Sub
		RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Aggregate Functions...")
		udfs = CompDB.SourceDatabaseAggregateFunctionDefinitions(udflist)
		count = udfs.Count
		If count Then
			For Each sbSP As CompAndSync.SPProperties In udfs.Values
				If objType = ScriptingObjectType.STORED_PROCEDURE Then sbSP.IsStoredProcedure = True
				GetStoredProcedureFunctionStatementIntoScriptsList(sbSP, False, True)
			Next

			udfs.Clear()
			udflist.Clear()
			udflist.TrimExcess()
		End If
	End Sub
	''' <summary>
	''' One method serves both procedures and user defined functions; objType picks the fetch and
	''' the event text. Only the function fetch receives ShowColumnOutputAndReferences.
	''' </summary>
	Private Sub GetStoredProcedureFunctionStatements(ByVal objType As ScriptingObjectType, ByVal ShowColumnOutputAndReferences As Boolean)
		Dim udfs As Dictionary(Of String, CompAndSync.SPProperties)
		Dim udflist As New List(Of SchemaObjectNameType)
		Dim count As Integer

		If StopProcess Then Exit Sub
		For Each obj As DBObject In mvarDBObjects.Values
			If obj.Type = objType Then
				Dim tmpObjNameType As SchemaObjectNameType
				tmpObjNameType.Schema = obj.Schema
				tmpObjNameType.ObjectName = obj.Name
				udflist.Add(tmpObjNameType)
			End If
		Next

		If udflist.Count Then
			If objType = ScriptingObjectType.STORED_PROCEDURE Then
				RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting Stored Procedures...")
				udfs = CompDB.SourceDatabaseStoredProcedureDefinitions(udflist)
				count = udfs.Count
			Else
				RaiseEvent ScriptsCreated(ScriptingObjectType.All, ScriptingStatus.Info, String.Empty, mvarCurrentCount, NumberOfObjects, "Getting User Defined Functions...")
				udfs = CompDB.SourceDatabaseFunctionDefinitions(udflist, ShowColumnOutputAndReferences)
				count = udfs.Count
			End If
		Else : Exit Sub
		End If

		If count Then
			For Each sbSP As CompAndSync.SPProperties In udfs.Values
				If objType = ScriptingObjectType.STORED_PROCEDURE Then sbSP.IsStoredProcedure = True
				'Determine if encrypted here.
				If sbSP.IsEncrypted Then
					' Encrypted objects have no readable text, so they get a WARNING event naming
					' procedure or function, and no file.
					RaiseEvent ScriptsCreated(objType, ScriptingStatus.WARNING, String.Empty, mvarCurrentCount, NumberOfObjects, "WARNING " & If(sbSP.IsStoredProcedure, "Stored Procedure [", "Function [") & sbSP.Schema & "].[" & sbSP.SPName & "] is ENCRYPTED. The definition is not available and no script file will be created.")
				Else
					GetStoredProcedureFunctionStatementIntoScriptsList(sbSP, ShowColumnOutputAndReferences, False)
				End If
			Next

			udfs.Clear()
			udflist.Clear()
			udflist.TrimExcess()
		End If
	End Sub

	''' <summary>
	''' Adds a newline only when the builder's text ends with none of CR LF, CR, LF or
	''' Environment.NewLine. The GO appended next then starts on a fresh line.
	''' </summary>
	Private Sub CheckBatchEndsCorrectly(ByRef ScriptBuilder As System.Text.StringBuilder)
		Dim script As String = ScriptBuilder.ToString
		Dim addnewline As Boolean = True
		'Check if the last characters in the sqltext string ends with a CR/LF
		If script.EndsWith(vbCrLf) Then addnewline = False
		If addnewline Then If script.EndsWith(vbCr) Then addnewline = False
		If addnewline Then If script.EndsWith(vbLf) Then addnewline = False
		If addnewline Then If script.EndsWith(Environment.NewLine) Then addnewline = False
		If addnewline Then ScriptBuilder.AppendLine()
	End Sub
	''' <summary>
	''' Builds a DML trigger script. It restores the trigger's ANSI_NULLS and QUOTED_IDENTIFIER
	''' settings around its stored text, then disables the trigger if it was disabled in the source,
	''' and adds any firing order statements.
	''' </summary>
	Private Sub GetTriggerStatementIntoScriptsList(ByVal tr As CompAndSync.TriggerProperties)
		Dim stmt As New System.Text.StringBuilder(1000)
		Dim FiringOrderDef As String = String.Empty
		Dim key As String = "[" & tr.Schema & "].[" & tr.Name & "];" & ScriptingObjectType.TRIGGER

		With stmt
			If mvarServerSourceMajorVersion >= 9 Then
				.AppendLine("IF  EXISTS (SELECT * FROM sys.triggers WHERE object_id = OBJECT_ID(N'[" & tr.Schema.Replace("'", "''") & "].[" & tr.Name.Replace("'", "''") & "]'))")
			Else
				.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[" & tr.Schema.Replace("'", "''") & "].[" & tr.Name.Replace("'", "''") & "]') AND OBJECTPROPERTY(id, N'IsTrigger') = 1)")
			End If
			.AppendLine("DROP TRIGGER [" & tr.Schema & "].[" & tr.Name & "]")
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If tr.ExecIsAnsiNullsOn Then
				.AppendLine("SET ANSI_NULLS ON")
			Else
				.AppendLine("SET ANSI_NULLS OFF")
			End If
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If tr.ExecIsQuotedIdentOn Then
				.AppendLine("SET QUOTED_IDENTIFIER ON")
			Else
				.AppendLine("SET QUOTED_IDENTIFIER OFF")
			End If
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.Append(tr.SQLText.ToString)
			'Check if the last characters in the sqltext string ends with a CR/LF
			Me.CheckBatchEndsCorrectly(stmt)
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If tr.ExecIsTriggerDisabled Then
				' The trigger is created enabled, so a trigger disabled in the source needs this
				' extra ALTER TABLE on its parent table.
				.AppendLine("ALTER TABLE [" & tr.Schema & "].[" & tr.ParentName & "] DISABLE TRIGGER [" & tr.Name & "]")
				.AppendLine(BATCH_TERMINATOR)
				.AppendLine()
			End If

			' CompDB receives the batch terminator and returns firing order text that already
			' includes it; an empty string means no order is set.
			FiringOrderDef = CompDB.GetTriggerFiringOrderDef(tr.Schema, tr.Name, TSQL.Server.Source, BATCH_TERMINATOR)
			If FiringOrderDef.Length Then
				.Append(FiringOrderDef)
				.AppendLine()
			End If

			If Me.IncludeExtendedProperties AndAlso tr.ExtendedProperties.Count Then
				For Each xprop As String In tr.ExtendedProperties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub
	Private Sub GetStoredProcedureFunctionStatementIntoScriptsList(ByVal sp As CompAndSync.SPProperties, ByVal ShowColumnOutputAndReferences As Boolean, ByVal IsAggregateFunction As Boolean)
		Dim stmt As New System.Text.StringBuilder(1000)

		Dim key As String
		' Aggregates use their own key type; otherwise IsStoredProcedure decides between procedure
		' and function.
		If IsAggregateFunction Then
			key = "[" & sp.Schema & "].[" & sp.SPName & "];" & ScriptingObjectType.AGGREGATED_FUNCTION
		Else
			key = "[" & sp.Schema & "].[" & sp.SPName & "];" & IIf(sp.IsStoredProcedure, ScriptingObjectType.STORED_PROCEDURE, ScriptingObjectType.USERDEFINED_FUNCTION)
		End If

		With stmt
			If sp.IsStoredProcedure Then
				If mvarServerSourceMajorVersion >= 9 Then
					.AppendLine("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[" & sp.Schema.Replace("'", "''") & "].[" & sp.SPName.Replace("'", "''") & "]') AND type in (N'P', N'PC'))")
				Else
					.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[" & sp.Schema.Replace("'", "''") & "].[" & sp.SPName.Replace("'", "''") & "]') AND OBJECTPROPERTY(id,N'IsProcedure') = 1)")
				End If
				.AppendLine("DROP PROCEDURE [" & sp.Schema & "].[" & sp.SPName & "]")
			Else
				If IsAggregateFunction Then
					' Aggregates are only looked up through sys.objects with type AF, so this
					' branch has no older-version form.
					.AppendLine("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[" & sp.Schema.Replace("'", "''") & "].[" & sp.SPName.Replace("'", "''") & "]') AND type = N'AF')")
					.AppendLine("DROP AGGREGATE [" & sp.Schema & "].[" & sp.SPName & "]")
				Else
					If mvarServerSourceMajorVersion >= 9 Then
						' On version 9 or later the function types checked include FS and FT; the
						' older test covers only FN, IF and TF.
						.AppendLine("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[" & sp.Schema.Replace("'", "''") & "].[" & sp.SPName.Replace("'", "''") & "]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT'))")
					Else
						.AppendLine("IF  EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[" & sp.Schema.Replace("'", "''") & "].[" & sp.SPName.Replace("'", "''") & "]') AND xtype in (N'FN', N'IF', N'TF'))")
					End If
					.AppendLine("DROP FUNCTION [" & sp.Schema & "].[" & sp.SPName & "]")
				End If
			End If
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If sp.ExecIsAnsiNullsOn Then
				.AppendLine("SET ANSI_NULLS ON")
			Else
				.AppendLine("SET ANSI_NULLS OFF")
			End If
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			If sp.ExecIsQuotedIdentOn Then
				.AppendLine("SET QUOTED_IDENTIFIER ON")
			Else
				.AppendLine("SET QUOTED_IDENTIFIER OFF")
			End If
			.AppendLine(BATCH_TERMINATOR)
			.AppendLine()

			.Append(sp.SQLText.ToString)
			'Check if the last characters in the sqltext string ends with a CR/LF
			Me.CheckBatchEndsCorrectly(stmt)
			' No GO is appended after a CLR object's text here, so a CLR object's stored text is
			' written without a terminator from this method.
			If sp.IsCLR = False Then
				.AppendLine(BATCH_TERMINATOR)
				.AppendLine()
			End If

			If Me.IncludeExtendedProperties AndAlso sp.ExtendedProperties.Count Then
				For Each xprop As String In sp.ExtendedProperties
					.AppendLine(xprop)
					.AppendLine(BATCH_TERMINATOR)
				Next

				.AppendLine()
			End If

			If Me.IncludePermissions Then
				If sp.IsStoredProcedure Then
					For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.OBJECT_OR_COLUMN, CompareDatabases.DatabaseObjectTypes.db_StoredProcedure, sp.SPName, sp.Schema, TSQL.Server.Source)
						.AppendLine(permission)
						.AppendLine(BATCH_TERMINATOR)
					Next
				Else
					If IsAggregateFunction Then
						For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.OBJECT_OR_COLUMN, CompareDatabases.DatabaseObjectTypes.db_AggregateFunction, sp.SPName, sp.Schema, TSQL.Server.Source)
							.AppendLine(permission)
							.AppendLine(BATCH_TERMINATOR)
						Next
					Else
						For Each permission As String In CompDB.GetPermissionsAsList(CompareDatabases.PermissionClass.OBJECT_OR_COLUMN, CompareDatabases.DatabaseObjectTypes.db_UserDefinedFunction, sp.SPName, sp.Schema, TSQL.Server.Source)
							.AppendLine(permission)
							.AppendLine(BATCH_TERMINATOR)
						Next
					End If
				End If
			End If

			' The column output block is added only when requested and when the object has
			' columns, using the same 100-character banners as views.
			If ShowColumnOutputAndReferences AndAlso sp.Columns.Count Then
				Dim sl As String = "/"
				Dim sr As String = "/"
				Dim strCol As String

				sl = sl.PadRight(100, "*"c)
				sr = sr.PadLeft(100, "*"c)

				.AppendLine(sl)
				.AppendLine()
				.AppendLine(vbTab & "Column output:")
				For Each strCol In sp.Columns.Keys
					.AppendLine(vbTab & vbTab & strCol)
				Next
				.AppendLine()
				.AppendLine(sr)
				.AppendLine()
			End If
		End With

		If mvarDBObjects.ContainsKey(key) Then
			Dim obj As DBObject = mvarDBObjects(key)
			SaveScriptToFile(obj.TypeAsTextForReading, obj.Filename, stmt.ToString, obj.Type)
		Else
			Throw New Exception("The key wasn't found in the DBObjects array." & vbNewLine & key)
		End If
	End Sub

	''' <summary>
	''' Raised for progress, warnings and errors. filename is empty for step messages, and
	''' CurrentCount and TotalCount are the running count and the caller's total.
	''' </summary>
	Public Event ScriptsCreated(ByVal ObjectType As ScriptingObjectType, ByVal Status As ScriptingStatus, ByVal filename As String, ByVal CurrentCount As Integer, ByVal TotalCount As Integer, ByVal message As String)

	''' <summary>
	''' Only suppresses finalization; no state is released, so the instance can still be used after
	''' Dispose.
	''' </summary>
	Private Overloads Sub Dispose(ByVal finalize As Boolean)
		If finalize Then
			GC.SuppressFinalize(Me)
		End If
	End Sub

	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
	End Sub

	''' <summary>
	''' Schema and name pair passed to the CompDB fetches for schema-scoped kinds.
	''' </summary>
	Friend Structure SchemaObjectNameType
		Public Schema As String
		Public ObjectName As String
	End Structure
End Class
