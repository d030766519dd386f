' Declares the structures and enums that hold database object properties, comparison options,
' operation codes and status values, plus thin public entry points on the class. Settings XML
' reads and writes each create a new ReadInSelections and return its Boolean result, so this class
' keeps no settings state between those calls. The object and count listings each open a
' CompareDatabases, return its result and disconnect it in a Finally block. ClearDownSQLFile
' writes the delta file header and then leaves an appending writer on mvarAddDropChange for later
' output.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.Functions.ConfigurationSettings
Imports Jalvaria.DBGhost.Common.Functions.ConfigurationSettings.ExcludeObjects
Imports Jalvaria.DBGhost.Common.Functions
Imports System.Xml
Imports Jalvaria.DBGhost.Common.TSQL
Imports Jalvaria.DBGhost.CompAndSyncAPI.GlobalsAndUtilsModule
Imports Jalvaria.DBGhost.Common.Functions.ConfigurationSettings.SchemaObjectScripting
Imports Jalvaria.DBGhost.Common.Functions.DataMigrationHelpers
Imports Jalvaria.DBGhost.Common.Helpers
Imports Jalvaria.DBGhost.Common.SqlObjects
Imports System.Security.Cryptography
Imports Jalvaria.DBGhost.Features

Partial Public Class CompAndSync

	''' <summary>
	''' Flat holder for one column's attributes. Because it is a Structure, assignment copies it, so
	''' changing a field on a copy taken from a collection leaves the stored element unchanged.
	''' </summary>
	Friend Structure ColumnProperties
		Public schema As String
		Public tblname As String
		Public name As String
		Public max_length As Integer
		Public data_type As String
		Public data_type_based_on As String
		Public data_type_schema As String
		Public is_user_defined As Boolean
		Public precision As Integer
		Public scale As Integer
		Public is_nullable As Boolean
		Public is_identity As Boolean
		Public is_computed As Boolean
		Public default_schema As String
		Public default_name As String
		Public default_def As String
		Public is_default_cnst As Boolean
		Public is_rowguidcol As Boolean
		Public id_not_for_repl As Boolean
		Public rule_schema As String
		Public rule_name As String
		Public collation_name As String
		''' <summary>
		''' The identity increment and seed are Long rather than Integer, so values beyond the
		''' 32-bit range fit.
		''' </summary>
		Public ident_incr As Long
		Public ident_seed As Long
		Public xml_collection_schema As String
		Public xml_collection_name As String
		Public cc_def As String
		Public is_persisted As Boolean
		Public ordinal_position As Integer
		Public uses_ansi_trim As Boolean
		Public data_type_has_default As Boolean
		Public def_colid As Integer
		Public cc_colid As Integer
		Public is_sparse As Boolean
		Public is_column_set As Boolean
		Public is_filestream As Boolean
		Public is_uddt_column As Boolean
		Public uses_ansi_trim_is_null As Boolean
		''' <summary>
		''' This field is a plain Integer. GeneratedAlwaysType names 0, 1 and 2, so comparing the
		''' two needs a cast.
		''' </summary>
		Public generated_always_type As Integer
		Public is_hidden As Boolean
	End Structure

	''''' Declare the structure for ddl triggers
	Friend Structure DDLTriggerProperties
		Public Name As String
		Public SQLText As String
		Public ExecIsTriggerDisabled As Boolean
		Public IsCLR As Boolean
		Public FireFirstDef As String
		Public FireLastDef As String
		''' <summary>
		''' This list is Nothing in a newly declared structure and must be assigned before Add is
		''' called. Copies of the structure share the same list object.
		''' </summary>
		Public extended_properties As List(Of String)
	End Structure

	''''' Declare the structure for assemblies
	Friend Structure AssemblyProperties
		Public Name As String
		Public AUTHORIZATION As String
		Public Visibility As Boolean
		Public PermissionSet As Byte
		''' <summary>
		''' FileContents is a Visual Basic Collection indexed from 1, while FileNames is a
		''' zero-based array. Pairing them by position therefore needs an offset of one.
		''' </summary>
		Public FileContents As Collection
		Public FileNames() As String
		Public extended_properties As List(Of String)
	End Structure

	''''' Declare the structure for service broker services
	Friend Structure ServiceBrokerService
		Public ObjectName As String
		Public ObjectDefinition As String
		Public Queue As String
		Public AUTHORIZATION As String
		''' <summary>
		''' The array is Nothing until assigned, so test it, or HasContracts, before indexing or
		''' looping over it.
		''' </summary>
		Public Contracts() As String
		Public HasContracts As Boolean
	End Structure

	''' <summary>
	''' ComVisible(False) keeps this public structure out of the COM type library while leaving it
	''' usable from .NET callers.
	''' </summary>
	<ComVisible(False)>
	Public Structure ColumnToRename
		Public Schema As String
		Public TableName As String
		Public OldColumnName As String
		Public NewColumnName As String
		Public Applicable As Boolean
	End Structure
	''''' Declare the structure for detection of potential column name change
	<ComVisible(False)>
	Public Structure DetectPotentialColumnRenamesStructure
		Public Execute As Boolean
		Public UseExactMatch As Boolean
		Public RaiseErrors As Boolean
		Public StopOnError As Boolean
		''' <summary>
		''' The list starts as Nothing, so it must be created before renames are added.
		''' </summary>
		Public ColumnsToRename As List(Of ColumnToRename)
	End Structure

	''''' Log In details
	Friend Structure LoginProperties
		Public name As String 'Not in scope...
		Public password_hash As String
		Public credential As String
		Public default_database_name As String
		Public default_language_name As String	 'N/A
		Public is_expiration_checked As Boolean 'N/A
		Public is_policy_checked As Boolean 'N/A
		Public is_windows As Boolean 'N/A
		Public is_disabled As Boolean
		''' <summary>
		''' This list is Nothing until assigned. Copies of a LoginProperties value share it.
		''' </summary>
		Public role_membership As List(Of String)

	End Structure
	''''' Declare the structure for partition functions and schemes
	Friend Structure PartitionFunctionProperties
		Public PartitionFunctionName As String
		''' <summary>
		''' RangeValues is a 1-based Visual Basic Collection.
		''' </summary>
		Public RangeValues As Collection
		Public CreateStatement As String
		''' <summary>
		''' In T-SQL terms, True corresponds to RANGE RIGHT, where each boundary value belongs to
		''' the partition on its right, and False corresponds to RANGE LEFT.
		''' </summary>
		Public BoundaryValueOnRight As Boolean
	End Structure

	''''' Declare structure that hold information on partition schemes
	Friend Structure PartitionSchemeProperties
		Public PartitionSchemeName As String
		Public PartitionFunctionName As String
		''' <summary>
		''' FileGroups is a 1-based Collection and is Nothing until assigned.
		''' </summary>
		Public FileGroups As Collection
		Public CreateStatement As String
	End Structure
	''' <summary>
	''' The explicit values start at 1, so a variable left at its default of 0 matches neither
	''' member.
	''' </summary>
	Friend Enum CustomScripts
		Before = 1
		After = 2
	End Enum
	''' <summary>
	''' The explicit values start at 1. ClearDownSQLFile writes only when ChangeSetting differs from
	''' RptDifferencesOnly, so an unset value of 0 also lets it write.
	''' </summary>
	Friend Enum DBOperation
		RptDifferencesOnly = 1
		MakeChanges = 2
	End Enum
	''' <summary>
	''' Runs only when SQLCreate() is true and the operation is not report-only. It truncates the
	''' delta file and writes a banner. It points mvarAddDropChange at the writer and calls
	''' SetCurrentSetOptions, then closes the file and records its byte length. Finally it reopens
	''' the same file for appending and leaves that writer on mvarAddDropChange. Any failure is
	''' rethrown with the file path and the innermost message, and the original exception is kept as
	''' the inner exception.
	''' </summary>
	Private Sub ClearDownSQLFile()
		If SQLCreate() Then
			If ChangeSetting <> DBOperation.RptDifferencesOnly Then
				Try
					Dim SQLCreateFile As StreamWriter

					'Overwrite the file rather than append, otherwise the 0xef,0xbb,0xbf characters that indicate UTF8 will be added at the start of the file potentially later in the operation.
					

					SQLCreateFile = New StreamWriter(ResolvedSQLCreateFile, False, DeltaFileEncoding)
					' With AutoFlush off, output stays buffered, so the file on disk is incomplete
					' until the writer is flushed or closed.
					SQLCreateFile.AutoFlush = False


					SQLCreateFile.WriteLine("/*******************************************************************************************************************************")
					SQLCreateFile.WriteLine("*")
					SQLCreateFile.WriteLine("*            File created by DB Ghost " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision & " - " & Now())
					SQLCreateFile.WriteLine("*")
					SQLCreateFile.WriteLine("*******************************************************************************************************************************/")
					SQLCreateFile.WriteLine()

					' This assignment must come before SetCurrentSetOptions, so that anything it
					' writes through SQLWriter lands in this file after the banner.
					mvarAddDropChange.SQLWriter = SQLCreateFile
					mvarAddDropChange.SetCurrentSetOptions()

					' ReadAllBytes opens the file afresh, so the buffered header has to be written
					' out first. The recorded size includes any preamble bytes the encoding
					' emitted.
					CloseSQLFile()
					mvarSQLDeltaFileSize = System.IO.File.ReadAllBytes(ResolvedSQLCreateFile).Length

					' Append mode continues after the header. Because the stream no longer starts
					' at position zero, StreamWriter writes no second preamble.
					mvarAddDropChange.SQLWriter = New StreamWriter(ResolvedSQLCreateFile, True, DeltaFileEncoding)
					mvarAddDropChange.SQLWriter.AutoFlush = False
				Catch ex As Exception
					' GetBaseException supplies the innermost message for readability, while
					' passing ex keeps the full chain.
					Throw New Exception("Error initializing SQL delta file:" & Environment.NewLine & "(" & ResolvedSQLCreateFile & ")" & Environment.NewLine & ex.GetBaseException().Message, ex)
				End Try
			End If
		End If
	End Sub

	''''' Create variables to expose public functions
	<ComVisible(False)>
	Public Function WriteOutSettingsXML() As Boolean
		Dim oReadInSettings As New ReadInSelections
		' Assigning to the function name sets the return value. No state is kept here after the
		' helper object goes out of scope.
		WriteOutSettingsXML = oReadInSettings.WriteTempSettingsXML()
	End Function
	Public Function WriteLastSession() As Boolean
		Dim oReadInSettings As New ReadInSelections
		' Delegates directly to ReadInSelections.WriteLastSession and passes its Boolean result
		' back unchanged.
		WriteLastSession = oReadInSettings.WriteLastSession()
	End Function

	Public Function WriteOutSettingsXML(FilePathName As String) As Boolean
		Dim oReadInSettings As New ReadInSelections
		' Same as the parameterless overload except that the caller chooses the destination path.
		WriteOutSettingsXML = oReadInSettings.WriteOutSettingsXML(FilePathName)
	End Function

	<ComVisible(False)>
	Public Function ReadInSettingsXML(ByRef LastSessionExists As Boolean) As Boolean
		Dim oReadSelectionSettings As New ReadInSelections
		' LastSessionExists is passed ByRef straight through, so whatever ReadTempSettingsXML sets
		' reaches the caller.
		ReadInSettingsXML = oReadSelectionSettings.ReadTempSettingsXML(LastSessionExists)
	End Function
	<ComVisible(False)>
	Public Function ReadInSettingsXML() As Boolean
		Dim oReadSelectionSettings As New ReadInSelections
		ReadInSettingsXML = oReadSelectionSettings.ReadTempSettingsXML()
	End Function

	Public Function ReadInSettingsXML(ParentFileName As String) As Boolean
		Dim oReadSelectionSettings As New ReadInSelections
		' Reads from the named file through ReadSettingsXML instead of the temporary settings
		' file.
		ReadInSettingsXML = oReadSelectionSettings.ReadSettingsXML(ParentFileName)
	End Function
	Public Sub ReadDataSplicingOptions(ByRef xmlDoc As XmlDocument)
		Dim oReadSelectionSettings As New ReadInSelections
		' Any result of TryLoadingDataSplicingOptions is not returned, so a caller cannot tell
		' from this method whether loading succeeded.
		oReadSelectionSettings.TryLoadingDataSplicingOptions(xmlDoc)
	End Sub

	Private Sub DeleteAllinFolderIncludingFolder(ByVal sFolder As String)
		' With On Error Resume Next, each failing statement is skipped silently. A locked file can
		' therefore leave the folder partly deleted with no error raised.
		On Error Resume Next
		' Both an empty string and Nothing give Len 0, so nothing is touched for either.
		If Len(sFolder) <> 0 Then
			Dim sFile As String
			For Each sFile In Directory.GetFiles(sFolder, "*.*", SearchOption.AllDirectories)
				' Clearing attributes to Normal removes read-only flags, which would otherwise
				' make the recursive Directory.Delete throw.
				File.SetAttributes(sFile, FileAttributes.Normal)
			Next
			Directory.Delete(sFolder, True)
		End If
	End Sub
	Private Sub CleanTempDirs()
		Try
			' The Try also covers reading TempDirPath from g_oUserSettings, which happens before
			' the callee's error handler is active.
			DeleteAllinFolderIncludingFolder(g_oUserSettings.TempDirPath)
		Catch ex As Exception
			'do nothing
		End Try

	End Sub

	''' <summary>
	'''  Returns all objects from the source database
	''' </summary>
	''' <returns></returns>
	Public Function GetAllSourceObjects() As DBObject()
		' Starts as Nothing so the Finally can tell whether construction succeeded. Disconnect
		' then runs after Return or an exception, but only on an object that was actually created.
		Dim comp As CompareDatabases = Nothing
		Try
			comp = New CompareDatabases()
			Return comp.GetAllSourceObjects()
		Finally
			If comp IsNot Nothing Then
				comp.Disconnect()
			End If
		End Try
	End Function

	''' <summary>
	'''  Returns all objects from the target database
	''' </summary>
	''' <returns></returns>
	Public Function GetAllTargetObjects() As DBObject()
		' Same open, query and Disconnect-in-Finally pattern as GetAllSourceObjects, applied to
		' the target database.
		Dim comp As CompareDatabases = Nothing
		Try
			comp = New CompareDatabases()
			Return comp.GetAllTargetObjects()
		Finally
			If comp IsNot Nothing Then
				comp.Disconnect()
			End If
		End Try
	End Function

	''' <summary>
	'''  Returns all from both the source and target database
	''' </summary>
	''' <returns></returns>
	Public Function GetAllObjects() As DBObject()
		' Same pattern again. The combined source and target listing comes from
		' CompareDatabases.GetAllObjects.
		Dim comp As CompareDatabases = Nothing
		Try
			comp = New CompareDatabases()
			Return comp.GetAllObjects()
		Finally
			If comp IsNot Nothing Then
				comp.Disconnect()
			End If
		End Try
	End Function

	''' <summary>
	''' Returns a list of object types and the respective count of those objects in a
	'''  database. - SourceServer, UseSourceServer and TargetServer, UseTargetServer
	'''  must be set before calling this method.
	''' </summary>
	''' <returns></returns>
	Public Function GetAllObjectsTypesByCount(ByVal UseSourceServer As Boolean) As ObjectsTypeByCount()
		Dim comp As CompareDatabases = Nothing
		Try
			comp = New CompareDatabases()
			' IIf returns Object and is converted to the server type. True selects
			' TSQL.Server.Source and False selects TSQL.Server.Target.
			Return comp.GetAllObjectsTypesByCount(IIf(UseSourceServer, TSQL.Server.Source, TSQL.Server.Target))
		Finally
			If comp IsNot Nothing Then
				comp.Disconnect()
			End If
		End Try
	End Function

	''' <summary>
	''' Returns a list of object types and the respective count of those objects in a
	'''  pair of databases. - SourceServer and TargetServer must be set before
	'''  calling this method.
	''' </summary>
	''' <returns></returns>
	Public Function GetAllObjectsTypesByCountFromBothDatabases() As ObjectsTypeByCountFromBothDatabases()
		Dim comp As CompareDatabases = Nothing
		Try
			comp = New CompareDatabases()

			' No server choice is passed here, so the counts cover both databases in one call.
			Return comp.GetAllObjectsTypesByCountFromBothDatabases()
		Finally
			If comp IsNot Nothing Then
				comp.Disconnect()
			End If
		End Try
	End Function

	''' <summary>
	''' Adding for use during Screen Scraping and taking into account multiple instances of the object.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property ShowSchemaGUI() As Boolean
		Get
			' The value lives on g_oUserSettings rather than on this instance. Reading and writing
			' it goes straight through to that object.
			ShowSchemaGUI = g_oUserSettings.ShowSchemaGUI
		End Get
		Set
			g_oUserSettings.ShowSchemaGUI = Value
		End Set
	End Property

	''' <summary>
	''' 	 Sets all the Schema checks to false so APIs do not have to call each property at a time.
	''' </summary>
	''' <remarks></remarks>
	Public Sub TurnAllSchemaChecksOff()
		' One local value drives every assignment. Turning checks back on means setting each
		' property individually, because no counterpart here does it in one call.
		Dim boolValue As Boolean
		boolValue = False

		CheckLogins = boolValue
		CheckUsers = boolValue
		CheckRoles = boolValue
		CheckUserDefinedDataTypes = boolValue
		CheckDefaults = boolValue
		CheckRules = boolValue
		CheckTables = boolValue
		CheckViews = boolValue
		CheckTriggers = boolValue
		CheckUserDefinedFunctions = boolValue
		CheckStoredProcs = boolValue
		CheckFullTextCatalogs = boolValue
		CheckSchemas = boolValue
		CheckPartitionFunctionsAndSchemes = boolValue
		CheckAssemblies = boolValue
		CheckSynonyms = boolValue
		CheckSequences = boolValue
		CheckXMLSchemaCollections = boolValue
		CheckDDLTriggers = boolValue

' ------------------------------
' --  New in 2008R2
' ------------------------------
		CheckAggregateFunctions = boolValue

		CheckServiceBrokerServices = boolValue
		CheckServiceBrokerMessageTypes = boolValue
		CheckServiceBrokerContracts = boolValue
		CheckServiceBrokerQueues = boolValue
		CheckServiceBrokerRoutes = boolValue
		CheckServiceBrokerRemoteServiceBindings = boolValue

		CheckCertificates = boolValue
		CheckSymmetricKeys = boolValue
		CheckAsymmetricKeys = boolValue


		' Permission and duplicate checks are switched off as well, even though they are not
		' object types.
		CheckForPermissions = boolValue
		CheckForDuplicates = boolValue
		' This flag has the opposite sense to the others, so setting it to True here excludes
		' extended properties.
		ExcludeExtendedProperties = Not boolValue
	End Sub

	''' <summary>
	''' Represents the method that will handle the exceptions when a user/application
	'''  role is being created.  DBGhost will fail as there is no way to obtain the
	'''  password from any of the sources (source/target) across the network.</summary>
	''' <param name="sPWD">The password that will be used when creating the application
	'''  role.</param>
	''' <param name="RoleName">The name of the application role to be created.</param>
	''' <remarks></remarks>
	Public Delegate Sub AppRoleRequiresPasswordEventHandler _
	 (ByRef sPWD As String, ByRef RoleName As String)

	''' <summary>
	''' ProcessResult is ByRef, so a handler can send a status back to the code that raised the
	''' event.
	''' </summary>
	Public Delegate Sub ComparisonResultsEventHandler(ByVal ObjectDifferences As Collection, ByVal CurrentProcessType As OperationType, ByVal ScreenTitle As String, ByVal ScreenMessage As String, ByVal ProcessName As String, ByRef ProcessResult As ProcessStatus)

	Public Delegate Sub DatabaseBuildStatusEventHandler(ByVal CurrentProcessType As OperationType, ByVal Status As ProcessStatus, ByVal CurrentCount As Integer, ByVal TotalCount As Integer, ByVal Message As String, ByVal MessageCollection As Collection, ByVal TagContent As String, ByVal ProcessName As String)

	''' <summary>
	''' Same parameters as DatabaseBuildStatusEventHandler, plus FullObjectName at the end.
	''' </summary>
	Public Delegate Sub DatabaseComparisonStatusEventHandler(ByVal CurrentProcessType As OperationType, ByVal Status As ProcessStatus, ByVal CurrentCount As Integer, ByVal TotalCount As Integer, ByVal Message As String, ByVal MessageCollection As Collection, ByVal TagContent As String, ByVal ProcessName As String, ByVal FullObjectName As String)

	Public Delegate Sub PotentialColumnRenamesFoundEventHandler _
		(ByRef keepGoing As Boolean, ByVal messages As List(Of String))

	Private Structure DBFileGroup
		Public name As String
		Public type As String
	End Structure

	Friend Structure SynonymProperties
		Public SynonymSchema As String
		Public SynonymName As String
		Public CreateStatement As String
		Public extended_properties As List(Of String)
	End Structure
	Friend Structure TableProperties
		Public schema As String
		Public name As String
		Public lob_data_space As String
		Public lock_on_bulk_load As Boolean
		Public uses_ansi_nulls As Boolean
		''' <summary>
		''' Held as Long rather than Integer, as the identity fields in ColumnProperties are.
		''' </summary>
		Public text_in_row_limit As Long
		Public large_value_types_out_of_row As Boolean
		Public is_quoted_ident_on As Boolean
		Public data_space As String
		Public data_space_is_file_group As Boolean
		Public has_index_or_stat_on_computed_column As Boolean
		Public extended_properties As List(Of String)
		Public uses_filestream As Boolean
		Public filestream_file_group As String
		Public filestream_data_space_is_file_group As Boolean
		Public change_tracking_enabled As Boolean
		Public is_track_columns_updated_on As Boolean
		''' <summary>
		''' A new instance has NotTemporal, because that member is 0.
		''' </summary>
		Public temporal_type As TemporalType
		Public history_table_name As String
		Public history_table_schema As String
		Public property_retrieve_failed As Boolean
	End Structure

	Friend Structure FKProperties
		Public fk_schema As String
		Public fk_table As String
		Public fk_name As String
		Public rk_schema As String
		Public rk_table As String
		Public fk_column_list As List(Of String)
		Public rk_column_list As List(Of String)
		''' <summary>
		''' The column text exists both as a List and as a StringBuilder, and both are Nothing by
		''' default. Copies of the structure share these objects, so appending through a copy
		''' changes the original's builder too.
		''' </summary>
		Public fk_columns As StringBuilder
		Public rk_columns As StringBuilder
		Public delete_referential_action As Byte
		Public update_referential_action As Byte
		Public is_not_trusted As Boolean
		Public is_disabled As Boolean
		Public extended_properties As List(Of String)
	End Structure

	Friend Structure CheckConstraintProperties
		Public schema As String
		Public table_name As String
		Public name As String
		Public is_not_trusted As Boolean
		Public is_disabled As Boolean
		Public is_not_for_replication As Boolean
		Public definition As String
		Public extended_properties As List(Of String)
		Public colid As Integer
	End Structure

	Friend Structure IndexProperties
		''' <summary>
		''' IndexType has no 0 member, so an index_type that was never assigned matches no named
		''' kind.
		''' </summary>
		Public index_type As IndexType
		Public schema As String
		Public table_view_name As String
		Public name As String
		Public is_unique As Boolean
		Public is_statistics As Boolean
		Public fill_factor As Byte
		Public columns As StringBuilder
		Public data_space_name As String
		Public is_primary_key As Boolean
		Public no_recompute As Boolean
		Public included_columns As StringBuilder
		Public included_columns_list As List(Of String)
		Public is_xml As Boolean
		Public ignore_dup_key As Boolean
		Public is_padded As Boolean
		Public is_disabled As Boolean
		Public allow_row_locks As Boolean
		Public allow_page_locks As Boolean
		Public xml_secondary_type As String
		Public xml_primary_index As String
		Public partitioning_columns As StringBuilder
		Public column_list As List(Of String)
		Public extended_properties As List(Of String)
		Public filter_definition As String
		Public compression_delay As String
		Public data_compression_desc As String
	End Structure

	Friend Structure DRIConstraintProperties
		Public Schema As String
		Public TableName As String
		Public ColumnName As String
		Public ConstraintName As String
		Public SQLText As String
		Public colid As Integer
		Public is_system_named As Boolean
	End Structure


	Friend Structure DefaultRuleProperties
		Public schema As String
		Public name As String
		Public definition As String
		Public extended_properties As List(Of String)
		Public colid As Integer
	End Structure

	Friend Structure ObjectPremissionProperties
		Public schema As String
		Public object_name As String
		Public grantee As String
		Public protect_type As String
		Public action As String
		Public column As String
	End Structure


	Friend Structure DbRoleProperties
		Public name As String
		Public is_application_role As Boolean
		Public default_schema As String
		Public owner As String
		Public extended_properties As List(Of String)
		Public role_membership As List(Of String)
	End Structure

	''' <summary>
	''' No explicit values are given, so Unknown is 0 and the others follow in order. Inserting a
	''' member shifts every later value, unlike OperationType.
	''' </summary>
	Public Enum SqlObjectType
		Unknown
		SQLObjUser
		SQLObjUserDefinedFunction
		SQLObjUserDefinedDatatype
		SQLObjView
		SQLObjTrigger
		SQLObjCheck
		SQLObjColumn
		SQLObjIndex
		SQLObjKey
		SQLObjStoredProcedure
		SQLObjDefault
		SQLObjRule
		SQLObjUserTable
		SQLObjXMLSchemaCollection
		SQLObjDDLTrigger
		SQLObjServiceBrokerMessageType
		SQLObjServiceBrokerContract
		SQLObjServiceBrokerQ
		SQLObjServiceBrokerService
		SQLObjServiceBrokerRoute
		SQLObjServiceBrokerRemoteServiceBinding
		SQLObjSchema
		SQLObjFKey
		SQLObjSynonym
		SQLObjPartitionFunction
		SQLObjAggregateFunctions
		SQLObjAssemblies
		SQLObjAsymmetricKeys
		SQLObjCertificates
		SQLObjFullTextCatalogs
		SQLObjLogins
		SQLObjStaticData
		SQLObjSymmetricKeys
		SQLObjFullTextIndexes
		SQLObjDatabase
		SQLObjPermissions
		SQLObjExtendedProperty
		SQLObjRole
		SQLObjSequence
	End Enum

	Friend Structure FullTextIndexColumnInfo
		Public column_name As String
		Public column_type_name As String
		Public language As String
		Public lcid As Integer
	End Structure

	Friend Structure FullTextIndexProperties
		Public full_text_catalog_name As String
		Public table_schema As String
		Public table_name As String
		Public is_enabled As Boolean
		Public change_tracking_state As String
		Public key_index_name As String
		Public column_list As List(Of FullTextIndexColumnInfo)
	End Structure
	Friend Structure FullTextCatalogProperties
		Public name As String
		Public path As String
		Public is_accent_sensitivity_on As Boolean
		Public is_default As Boolean
		Public authorization As String
	End Structure

	''' <summary>
	''' UserSuppliedTableList is Nothing until assigned and holds one DataComparisonOptionsForTables
	''' entry per listed table.
	''' </summary>
	Public Structure DataComparisonOptionsAllTables
		Public MissingRows As Boolean
		Public DifferencesWithinRows As Boolean
		Public AdditionalRows As Boolean
		Public AutomaticallySelectTables As Boolean
		Public DataTableFilter As String
		Public FireTriggers As Boolean
		Public DisableForeignKeys As Boolean
		Public IgnoreIdentityColumn As Boolean
		Public UserSuppliedTableList As List(Of DataComparisonOptionsForTables)
	End Structure

	Public Structure DataComparisonOptions
		Public Compare As Boolean
		''' <summary>
		''' CheckFor is a nested structure held by value. Changing one of its fields through a copy,
		''' for example one returned by a property, leaves the original untouched, so assign the
		''' whole structure or work on a variable.
		''' </summary>
		Public CheckFor As DataComparisonOptionsAllTables
	End Structure

	Public Structure DataComparisonOptionsForTables
		Public schema As String
		Public name As String
		Public checkforMissingRows As Boolean
		Public checkforDifferencesWithinRows As Boolean
		Public checkforAdditionalRows As Boolean
		Public FireTriggers As Boolean
		Public DisableForeignKeys As Boolean
		Public IgnoreIdentityColumn As Boolean
		Public FilterWhereClause As String
		Public SuppliedColumnList As List(Of String)
		''' <summary>
		''' The enum starts at 0 with UseSourceValue, so that is the rule a new instance gets unless
		''' it is set.
		''' </summary>
		Public RuleForMissingColumnsOnInsert As DataComparisonOptionsRulesForMissingColumnsOnInsert
	End Structure

	Public Enum DataComparisonOptionsRulesForMissingColumnsOnInsert
		UseSourceValue
		ExcludeFromStatement
	End Enum


	Friend Structure ServiceBrokerGenericType
		Public ObjectName As String
		Public ObjectDefinition As String
		Public AlterStatement As String
		Public extended_properties As List(Of String)
	End Structure

	Friend Structure ServiceBrokerRoute
		Public ObjectName As String
		Public ObjectDefinition As String
		Public AUTHORIZATION As String
		Public SERVICE_NAME As String
		Public BROKER_INSTANCE As String
		Public LIFETIME As String
		Public ADDRESS As String
		Public MIRROR_ADDRESS As String
		Public HasExpired As Boolean
	End Structure

	Friend Structure SchemaProperties
		Public SchemaName As String
		Public AUTHORIZATION As String
		Public AlterAuthorizationStatement As String
		Public extended_properties As List(Of String)

	End Structure

	''' <summary>
	''' Values 0 to 2 are explicit. NOT_APPLICABLE is the default of an Integer field left unset.
	''' </summary>
	Friend Enum GeneratedAlwaysType
		NOT_APPLICABLE = 0
		AS_ROW_START = 1
		AS_ROW_END = 2
	End Enum
	Friend Enum TemporalType
		NotTemporal = 0
		HistoryTable = 1
		SystemVersioned = 2
	End Enum
	''' <summary>
	''' The values match sys.assemblies.permission_set, as stored in AssemblyProperties.PermissionSet.
	''' </summary>
	Friend Enum PermissionSetType
		SAFE = 1
		EXTERNAL_ACCESS = 2
	End Enum
	''' <summary>
	''' Values run from 1 to 7 with no gaps. SPATIAL is bracketed so it is read as a plain
	''' identifier.
	''' </summary>
	Friend Enum IndexType
		CLUSTERED = 1
		NONCLUSTERED = 2
		XML = 3
		[SPATIAL] = 4
		COLUMNSTORE_CLUSTERED = 5
		COLUMNSTORE_NONCLUSTERED = 6
		HASH_NONCLUSTERED = 7
	End Enum
	''' <summary>
	''' The explicit values start at 1, so 0 names no scenario.
	''' </summary>
	Public Enum DBGDataComparisonScenarios
		DBGDataComparisonUseSource = 1
		DBGDataComparisonUseTarget = 2
		DBGDataComparisonUseDBG = 3
	End Enum
	''' <summary>
	''' Bundles an object name, its operation type, status, message and SQL text in one value.
	''' </summary>
	Friend Structure RetryRecord
		Public FullObjectName As String
		Public ProcessType As OperationType
		Public Message As String
		Public OperationResult As ProcessStatus
		Public SQLtoExecute As String
	End Structure

	Friend Structure SPProperties
		Public Schema As String
		Public SPName As String
		''' <summary>
		''' Short limits this field to the range -32768 to 32767.
		''' </summary>
		Public LineNumber As Short
		Public SQLText As StringBuilder
		Public IsStartUp As Boolean
		Public IsExtendedProc As Boolean
		Public ExecIsAnsiNullsOn As Boolean
		Public ExecIsQuotedIdentOn As Boolean
		Public IsSchemaBound As Boolean
		Public IsCLR As Boolean
		Public IsEncrypted As Boolean
		Public ExtendedProperties As List(Of String)
		Public IsStoredProcedure As Boolean
		Public colid As Integer
		''' <summary>
		''' The dictionary is Nothing until created. Copies of the structure share the same
		''' dictionary instance.
		''' </summary>
		Public Columns As Dictionary(Of String, Integer)
	End Structure

	Friend Structure ParentInformationFor2005PlusPermisions
		Public ParentObjectName As String
		Public ObjectType As SqlObjectType
	End Structure

	''' <summary>
	''' The explicit values run from 1 to 3. A default of 0 selects none of them.
	''' </summary>
	Friend Enum CompareFor
		MissingItems = 1
		ExtraItems = 2
		DifferentItems = 3
	End Enum

	''' <summary>
	''' Values 1 to 4 are explicit, so a ProcessStatus left at 0 is not a named state.
	''' </summary>
	Public Enum ProcessStatus
		Executing = 1
		Failed = 2
		Succeeded = 3
		Attention = 4
	End Enum

	''' <summary>
	''' Values are implicit, running from Unknown at 0 to
	''' ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta at 14. Inserting a member changes the
	''' numbers of every member after it.
	''' </summary>
	Public Enum ProcessTasks
		Unknown
		BuildDatabase
		BuildDatabaseAndCompare
		BuildDatabaseAndCompareAndSynchronize
		CompareOnly
		CompareAndSynchronize
		EncryptDatabase
		CompareAndCreateDelta
		BuildDatabaseAndCompareAndCreateDelta
		CopyDatabase
		ScriptDatabase
		ScriptDatabaseAndBuildDatabase
		ScriptDatabaseAndBuildDatabaseAndCompare
		ScriptDatabaseAndBuildDatabaseAndCompareAndSynchronize
		ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta
	End Enum


	''' <summary>
	''' Numbers are explicit and public, running from 1 to 164 with no gaps. A new operation should
	''' take the next number rather than reuse or shift existing ones.
	''' </summary>
	Public Enum OperationType
		UserCreate = 1
		UserDelete = 2
		RoleCreate = 3
		RoleDelete = 4
		UserCreateWithinRole = 5
		UserDeleteFromRole = 6
		DefaultCreate = 7
		DefaultDelete = 8
		DefaultsDiffer = 9
		UserDefinedDataTypesCreate = 10
		UserDefinedDataTypesdrop = 11
		UserDefinedDataTypesDiffer = 12
		RuleCreate = 13
		RuleDrop = 14
		RulesDiffer = 15
		TableCreate = 16
		TableDrop = 17
		TablesDiffer = 18
		ColumnCreate = 19
		ColumnDrop = 20
		ColumnsDiffer = 21
		CheckCreate = 22
		CheckDrop = 23
		ChecksDiffer = 24
		IndexCreate = 25
		IndexDrop = 26
		IndexesDiffer = 27
		IndexesDuplicated = 28
		ForeignKeyCreate = 29
		ForeignKeyDrop = 30
		ForeignKeysDiffer = 31
		ForeignKeysDuplicated = 32
		TriggerCreate = 33
		TriggerDrop = 34
		TriggersDiffer = 35
		SPCreate = 36
		SPDrop = 37
		SPsDiffer = 38
		UDFCreate = 39
		UDFDrop = 40
		UDFsDiffer = 41
		ViewCreate = 42
		ViewDrop = 43
		ViewsDiffer = 44
		DataCreate = 45
		DataDrop = 46
		DataDiffer = 47
		KeyCreate = 48
		KeyDrop = 49
		KeysDiffer = 50
		IndexOnViewCreate = 51
		IndexOnViewDrop = 52
		IndexOnViewDiffer = 53
		KeysNeedRenaming = 54
		PermissionsTable = 55
		PermissionsView = 56
		PermissionsStoredProc = 57
		PermissionsUDF = 58
		TableExtPropCreate = 59
		TableExtPropDrop = 60
		TableExtPropDiffer = 61
		TableSubObjExtPropCreate = 62
		TableSubObjExtPropDrop = 63
		TableSubObjExtPropDiffer = 64
		DBExtPropCreate = 65
		DBExtPropDrop = 66
		DBExtPropDiffer = 67
		UDDTExtPropCreate = 68
		UDDTExtPropDrop = 69
		UDDTExtPropDiffer = 70
		DefaultExtPropCreate = 71
		DefaultExtPropDrop = 72
		DefaultExtPropDiffer = 73
		RuleExtPropCreate = 74
		RuleExtPropDrop = 75
		RuleExtPropDiffer = 76
		ViewExtPropCreate = 77
		ViewExtPropDrop = 78
		ViewExtPropDiffer = 79
		UDFExtPropCreate = 80
		UDFExtPropDrop = 81
		UDFExtPropDiffer = 82
		SPExtPropCreate = 83
		SPExtPropDrop = 84
		SPExtPropDiffer = 85
		UserAndRolePermissionsDiffer = 86
		CheckingCaseSensitivity = 87
		MessagesOnly = 88
		RunningBeforeScripts = 89
		RunningAfterScripts = 90
		RetryingChanges = 91
		RetryingChanges2 = 92
		SchemaCreate = 93
		SchemaDiffer = 94
		SchemaDrop = 95
		AssemblyCreate = 96
		AssemblyDiffer = 97
		AssemblyDrop = 98
		XMLSchemaCollectionCreate = 99
		XMLSchemaCollectionDiffer = 100
		XMLSchemaCollectionDrop = 101
		DDLTriggerCreate = 102
		DDLTriggerDrop = 103
		DDLTriggersDiffer = 104
		ServiceBrokerMessageTypesDrop = 105
		ServiceBrokerMessageTypesCreate = 106
		ServiceBrokerMessageTypesDiffer = 107
		ServiceBrokerContractsDrop = 108
		ServiceBrokerContractsCreate = 109
		ServiceBrokerContractsDiffer = 110
		ServiceBrokerQsDrop = 111
		ServiceBrokerQsCreate = 112
		ServiceBrokerQsDiffer = 113
		ServiceBrokerServicesDrop = 114
		ServiceBrokerServicesCreate = 115
		ServiceBrokerServicesDiffer = 116
		ServiceBrokerRoutesDrop = 117
		ServiceBrokerRoutesCreate = 118
		ServiceBrokerRoutesDiffer = 119
		ServiceBrokerRemoteSrvBindingsDiffer = 120
		ServiceBrokerRemoteSrvBindingsCreate = 121
		ServiceBrokerRemoteSrvBindingsDrop = 122
		SynonymsDrop = 123
		SynonymsCreate = 124
		SynonymsDiffer = 125
		PartitionSchemasDrop = 126
		PartitionSchemasCreate = 127
		PartitionSchemasDiffer = 128
		PartitionFunctionsDrop = 129
		PartitionFunctionsCreate = 130
		PartitionFunctionsDiffer = 131
		PermissionsAll = 132
		DataRelated = 133
		FullTextCatalogCreate = 134
		FullTextCatalogDrop = 135
		FullTextCatalogAlter = 136
		FullTextIndexesCreate = 137
		FullTextIndexesDrop = 138
		FullTextIndexesAlter = 139
		DataCreate_RowByRow = 140
		DataDrop_RowByRow = 141
		DataDiffer_RowByRow = 142
		LoginCreate = 143
		RenameColumns = 144
		DetectPotentialColumnRenames = 145
		AggregateFunctionsCreate = 146
		AggregateFunctionsDrop = 147
		AggregateFunctionsAlter = 148
		UserPermissionsDiffer = 149
		RolePermissionsDiffer = 150
		AggFuncExtPropCreate = 151
		AggFuncExtPropDrop = 152
		AggFuncExtPropDiffer = 153
		SequenceObjectCreate = 154
		SequenceObjectDrop = 155
		SequenceObjectDiffer = 156
		SequenceObjectExtPropCreate = 157
		SequenceObjectExtPropDrop = 158
		SequenceObjectExtPropDiffer = 159
		SpecialPermissionsTable = 160
		SpecialPermissionsView = 161
		SpecialPermissionsUDF = 162
		SpecialPermissionsStoredProc = 163
		SpecialPermissionsIndex = 164
	End Enum

	''' <summary>
	''' Element type of the array returned by GetAllObjectsTypesByCount. It gives a single count for
	''' the chosen server.
	''' </summary>
	Public Structure ObjectsTypeByCount
		Public ObjectType As ScriptingObjectType
		Public Count As Integer
	End Structure

	''' <summary>
	''' Element type of the array returned by GetAllObjectsTypesByCountFromBothDatabases. It holds
	''' separate source and target counts for each object type.
	''' </summary>
	Public Structure ObjectsTypeByCountFromBothDatabases
		Public ObjectType As ScriptingObjectType
		Public SourceCount As Integer
		Public TargetCount As Integer
	End Structure

	Friend Structure SequenceProperties
		Public name As String
		Public schemaName As String
		Public typeName As String
		Public precision As Integer
		''' <summary>
		''' The value fields are typed Object, so each may hold any boxed value or Nothing. Compare
		''' them with Object.Equals or after conversion rather than by reference.
		''' </summary>
		Public start_value As Object
		Public current_value As Object
		Public increment As Object
		Public minimum_value As Object
		Public maximum_value As Object
		''' <summary>
		''' These flags are Integer rather than Boolean, so tests must compare against numbers.
		''' </summary>
		Public is_cycling As Integer
		Public is_cached As Integer
		Public cache_size As Integer
		Public extended_properties As List(Of String)
	End Structure

End Class
