' Runs configured SQL script files against the target database before or after the synchronization
' changes, and supplies the progress texts, status merging and per-run setup the run depends on.
' RunCustomScripts announces the phase. ExecuteCustomScriptFiles takes the list from
' AdhocFilesToRun, turns "folder\*.sql" entries into that folder's sorted .sql files, and hands
' each file to ExecuteFile. ExecuteFile splits each file into statements through SharedVB, swaps
' in instance and database names, and runs them on the target. The steps share the mvarContinue
' flag, the user's StopProcessing setting, and the mvarTSQL executor and mvarAddDropChange
' recorder that ProcessInitialize creates, and failures are collected as messages rather than
' stopping the remaining files.
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.CommonVB
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

Partial Public Class CompAndSync

    'Custom SQL 

#Region "Private Declarations"

#End Region

#Region "Class Initialize and Terminate"

    ''' <summary>
    ''' Maps an operation to the text shown when its check starts, as a plain lookup with no side
    ''' effects. Operations with no Case, such as RunningBeforeScripts, and the special-permission
    ''' cases below end with strMessage still String.Empty, so callers get an empty message for
    ''' them.
    ''' </summary>
    Private Function GetStartingMessages(ByVal DBOperation As OperationType) As String

        Dim strMessage As String = String.Empty

        Select Case DBOperation
            Case OperationType.AggregateFunctionsAlter
                strMessage = "Checking for differences with Aggregate Functions"
            Case OperationType.AggregateFunctionsCreate
                strMessage = "Checking for missing Aggregate Functions"
            Case OperationType.AggregateFunctionsDrop
                strMessage = "Checking for extra Aggregate Functions"
            Case OperationType.AggFuncExtPropDiffer
                strMessage = "Checking for differences with extended properties on Aggregate Functions"
            Case OperationType.AggFuncExtPropCreate
                strMessage = "Checking for missing extended properties on Aggregate Functions"
            Case OperationType.AggFuncExtPropDrop
                strMessage = "Checking for extra extended properties on Aggregate Functions"
            Case OperationType.DetectPotentialColumnRenames
                strMessage = "Detecting Potential Column Renames"
            Case OperationType.RenameColumns
                strMessage = "Checking configured Column Renames list"
            Case OperationType.LoginCreate
                strMessage = "Checking for missing Logins"
            Case OperationType.FullTextIndexesAlter
                strMessage = "Checking for differences with Full Text Indexes"
            Case OperationType.FullTextIndexesCreate
                strMessage = "Checking for missing Full Text Indexes"
            Case OperationType.FullTextIndexesDrop
                strMessage = "Checking for extra Full Text Indexes"
            Case OperationType.FullTextCatalogAlter
                strMessage = "Checking for differences with Full Text Catalogs"
            Case OperationType.FullTextCatalogCreate
                strMessage = "Checking for missing Full Text Catalogs"
            Case OperationType.FullTextCatalogDrop
                strMessage = "Checking for extra Full Text Catalogs"
            Case OperationType.PartitionFunctionsCreate
                strMessage = "Checking for missing Partition Functions"
            Case OperationType.PartitionFunctionsDiffer
                strMessage = "Checking for differences with Partition Functions"
            Case OperationType.PartitionFunctionsDrop
                strMessage = "Checking for extra Partition Functions"
            Case OperationType.PartitionSchemasCreate
                strMessage = "Checking for missing Partition Schemes"
            Case OperationType.PartitionSchemasDiffer
                strMessage = "Checking for differences with Partition Schemes"
            Case OperationType.PartitionSchemasDrop
                strMessage = "Checking for extra Partition Schemes"
            Case OperationType.SynonymsCreate
                strMessage = "Checking for missing Synonyms"
            Case OperationType.SynonymsDiffer
                strMessage = "Checking for differences with Synonyms"
            Case OperationType.SynonymsDrop
                strMessage = "Checking for extra Synonyms"
            Case OperationType.ServiceBrokerRemoteSrvBindingsCreate
                strMessage = "Checking for missing Service Broker Remote Service Bindings"
            Case OperationType.ServiceBrokerRemoteSrvBindingsDiffer
                strMessage = "Checking for differences with Service Broker Remote Service Bindings"
            Case OperationType.ServiceBrokerRemoteSrvBindingsDrop
                strMessage = "Checking for extra Service Broker Remote Service Bindings"
            Case OperationType.ServiceBrokerRoutesCreate
                strMessage = "Checking for missing Service Broker Routes"
            Case OperationType.ServiceBrokerRoutesDiffer
                strMessage = "Checking for differences with Service Broker Routes"
            Case OperationType.ServiceBrokerRoutesDrop
                strMessage = "Checking for extra Service Broker Routes"
            Case OperationType.ServiceBrokerServicesCreate
                strMessage = "Checking for missing Service Broker Services"
            Case OperationType.ServiceBrokerServicesDiffer
                strMessage = "Checking for differences with Service Broker Services"
            Case OperationType.ServiceBrokerServicesDrop
                strMessage = "Checking for extra Service Broker Services"
            Case OperationType.ServiceBrokerQsCreate
                strMessage = "Checking for missing Service Broker Queues"
            Case OperationType.ServiceBrokerQsDiffer
                strMessage = "Checking for differences with Service Broker Queues"
            Case OperationType.ServiceBrokerQsDrop
                strMessage = "Checking for extra Service Broker Queues"
            Case OperationType.ServiceBrokerContractsCreate
                strMessage = "Checking for missing Service Broker Contracts"
            Case OperationType.ServiceBrokerContractsDiffer
                strMessage = "Checking for differences with Service Broker Contracts"
            Case OperationType.ServiceBrokerContractsDrop
                strMessage = "Checking for extra Service Broker Contracts"
            Case OperationType.ServiceBrokerMessageTypesCreate
                strMessage = "Checking for missing Service Broker Message Types"
            Case OperationType.ServiceBrokerMessageTypesDiffer
                strMessage = "Checking for differences with Service Broker Message Types"
            Case OperationType.ServiceBrokerMessageTypesDrop
                strMessage = "Checking for extra Service Broker Message Types"
            Case OperationType.AssemblyDrop
                strMessage = "Checking for extra Assemblies"
            Case OperationType.AssemblyCreate
                strMessage = "Checking for missing Assemblies"
            Case OperationType.AssemblyDiffer
                strMessage = "Checking for differences with Assemblies"
            Case OperationType.UserDelete
                strMessage = "Checking for extra Users"
            Case OperationType.UserCreate
                strMessage = "Checking for missing Users"
            Case OperationType.UserDeleteFromRole
                strMessage = "Checking for extra Users within Roles"
            Case OperationType.UserCreateWithinRole
                strMessage = "Checking for missing Users within Roles"
            Case OperationType.RoleDelete
                strMessage = "Checking for extra Roles"
            Case OperationType.RoleCreate
                strMessage = "Checking for missing Roles"
            Case OperationType.UserDefinedDataTypesdrop
                strMessage = "Checking for extra User Defined Data Types"
            Case OperationType.UserDefinedDataTypesCreate
                strMessage = "Checking for missing User Defined Data Types"
            Case OperationType.UserDefinedDataTypesDiffer
                strMessage = "Checking for differences with User Defined Data Types"
            Case OperationType.UDDTExtPropCreate
                strMessage = "Checking for missing extended properties on User Defined Data Types"
            Case OperationType.UDDTExtPropDiffer
                strMessage = "Checking for differences with extended properties on User Defined Data Types"
            Case OperationType.UDDTExtPropDrop
                strMessage = "Checking for extra extended properties on User Defined Data Types"
            Case OperationType.SequenceObjectDrop
                strMessage = "Checking for extra Sequence Objects"
            Case OperationType.SequenceObjectCreate
                strMessage = "Checking for missing Sequence Objects"
            Case OperationType.SequenceObjectDiffer
                strMessage = "Checking for differences with Sequence Objects"
            Case OperationType.SequenceObjectExtPropCreate
                strMessage = "Checking for missing extended properties on Sequence Objects"
            Case OperationType.SequenceObjectExtPropDiffer
                strMessage = "Checking for differences with extended properties on Sequence Objects"
            Case OperationType.SequenceObjectExtPropDrop
                strMessage = "Checking for extra extended properties on Sequence Objects"
            Case OperationType.DefaultDelete
                strMessage = "Checking for extra Defaults"
            Case OperationType.DefaultCreate
                strMessage = "Checking for missing Defaults"
            Case OperationType.DefaultsDiffer
                strMessage = "Checking for differences with Defaults"
            Case OperationType.DefaultExtPropCreate
                strMessage = "Checking for missing extended properties on Defaults"
            Case OperationType.DefaultExtPropDiffer
                strMessage = "Checking for differences with extended properties on Defaults"
            Case OperationType.DefaultExtPropDrop
                strMessage = "Checking for extra extended properties on Defaults"
            Case OperationType.RuleDrop
                strMessage = "Checking for extra Rules"
            Case OperationType.RuleCreate
                strMessage = "Checking for missing Rules"
            Case OperationType.RulesDiffer
                strMessage = "Checking for differences with Rules"
            Case OperationType.RuleExtPropCreate
                strMessage = "Checking for missing extended properties on Rules"
            Case OperationType.RuleExtPropDiffer
                strMessage = "Checking for differences with extended properties on Rules"
            Case OperationType.RuleExtPropDrop
                strMessage = "Checking for extra extended properties on Rules"
            Case OperationType.TableDrop
                strMessage = "Checking for extra Tables"
            Case OperationType.TableCreate
                strMessage = "Checking for missing Tables"
            Case OperationType.TablesDiffer
                strMessage = "Checking for differences with Tables"
            Case OperationType.TableExtPropCreate
                strMessage = "Checking for missing extended properties on Tables"
            Case OperationType.TableSubObjExtPropCreate
                strMessage = "Checking for missing extended properties on columns, indexes, constraints and triggers"
            Case OperationType.TableExtPropDiffer
                strMessage = "Checking for differences with extended properties on Tables"
            Case OperationType.TableSubObjExtPropDiffer
                strMessage = "Checking for differences with extended properties on columns, indexes, constraints and triggers"
            Case OperationType.TableExtPropDrop
                strMessage = "Checking for extra extended properties on Tables"
            Case OperationType.TableSubObjExtPropDrop
                strMessage = "Checking for extra extended properties on columns, indexes, constraints and triggers"
            Case OperationType.KeysNeedRenaming
                strMessage = "Checking for constraints that are the same, with different names"
            Case OperationType.CheckDrop
                strMessage = "Checking for extra Check constraints"
            Case OperationType.ChecksDiffer
                strMessage = "Checking for differences with Check constraints"
            Case OperationType.CheckCreate
                strMessage = "Checking for missing Check constraints"
            Case OperationType.ForeignKeyDrop
                strMessage = "Checking for extra Foreign Keys"
            Case OperationType.ForeignKeysDiffer
                strMessage = "Checking for differences with Foreign Keys"
            Case OperationType.ForeignKeyCreate
                strMessage = "Checking for missing Foreign Keys"
            Case OperationType.KeyDrop
                strMessage = "Checking for extra Primary or Unique Keys"
            Case OperationType.KeysDiffer
                strMessage = "Checking for differences with Primary and Unique Keys"
            Case OperationType.KeyCreate
                strMessage = "Checking for missing Primary or Unique Keys"
            Case OperationType.IndexDrop
                strMessage = "Checking for extra Indexes"
            Case OperationType.IndexesDiffer
                strMessage = "Checking for differences with Indexes"
            Case OperationType.IndexCreate
                strMessage = "Checking for missing Indexes"
            Case OperationType.ColumnDrop
                strMessage = "Checking for extra Columns"
            Case OperationType.ColumnsDiffer
                strMessage = "Checking for differences with Columns"
            Case OperationType.ColumnCreate
                strMessage = "Checking for missing Columns"
            Case OperationType.ViewDrop
                strMessage = "Checking for extra Views"
            Case OperationType.ViewCreate
                strMessage = "Checking for missing Views"
            Case OperationType.ViewsDiffer
                strMessage = "Checking for differences with Views"
            Case OperationType.ViewExtPropCreate
                strMessage = "Checking for missing extended properties on Views"
            Case OperationType.ViewExtPropDiffer
                strMessage = "Checking for differences with extended properties on Views"
            Case OperationType.ViewExtPropDrop
                strMessage = "Checking for extra extended properties on Views"
            Case OperationType.IndexOnViewDrop
                strMessage = "Checking for extra Indexes on Views"
            Case OperationType.IndexOnViewDiffer
                strMessage = "Checking for differences with Indexes on Views"
            Case OperationType.IndexOnViewCreate
                strMessage = "Checking for missing Indexes on Views"
            Case OperationType.UDFDrop
                strMessage = "Checking for extra User Defined Functions"
            Case OperationType.UDFsDiffer
                strMessage = "Checking for differences with User Defined Functions"
            Case OperationType.UDFCreate
                strMessage = "Checking for missing User Defined Functions"
            Case OperationType.UDFExtPropCreate
                strMessage = "Checking for missing extended properties on User Defined Functions"
            Case OperationType.UDFExtPropDiffer
                strMessage = "Checking for differences with extended properties on User Defined Functions"
            Case OperationType.UDFExtPropDrop
                strMessage = "Checking for extra extended properties on User Defined Functions"
            Case OperationType.SPDrop
                strMessage = "Checking for extra Stored Procedures"
            Case OperationType.SPsDiffer
                strMessage = "Checking for differences with Stored Procedures"
            Case OperationType.SPCreate
                strMessage = "Checking for missing Stored Procedures"
            Case OperationType.SPExtPropCreate
                strMessage = "Checking for missing extended properties on Stored Procedures"
            Case OperationType.SPExtPropDiffer
                strMessage = "Checking for differences with extended properties on Stored Procedures"
            Case OperationType.SPExtPropDrop
                strMessage = "Checking for extra extended properties on Stored Procedures"
            Case OperationType.TriggerDrop
                strMessage = "Checking for extra Triggers"
            Case OperationType.TriggersDiffer
                strMessage = "Checking for differences with Triggers"
            Case OperationType.TriggerCreate
                strMessage = "Checking for missing Triggers"
            Case OperationType.DDLTriggerDrop
                strMessage = "Checking for extra DDL Triggers"
            Case OperationType.DDLTriggersDiffer
                strMessage = "Checking for differences with DDL Triggers"
            Case OperationType.DDLTriggerCreate
                strMessage = "Checking for missing DDL Triggers"
            ' Both retry operation values share one Case, so either pass produces the same text.
            Case OperationType.RetryingChanges, OperationType.RetryingChanges2
                strMessage = "Retrying failed change propagations"

                'Permissions
            Case OperationType.UserAndRolePermissionsDiffer
                strMessage = "Checking permissions for Users and Roles"
            Case OperationType.UserPermissionsDiffer
                strMessage = "Checking permissions for Users"
            Case OperationType.RolePermissionsDiffer
                strMessage = "Checking permissions for Roles"
            Case OperationType.PermissionsTable
                strMessage = "Checking Table permissions"
            Case OperationType.PermissionsView
                strMessage = "Checking View permissions"
            Case OperationType.PermissionsStoredProc
                strMessage = "Checking Stored Procedure permissions"
            Case OperationType.PermissionsUDF
                strMessage = "Checking User Defined Function permissions"
            Case OperationType.PermissionsAll
                strMessage = "Checking Permissions"

                'Special Permissions Only
            Case OperationType.SpecialPermissionsTable
            ' This Case and its special-permission neighbours have no statements, so they match
            ' and leave the message empty, which gives the same result as Case Else.
            Case OperationType.SpecialPermissionsView
            Case OperationType.SpecialPermissionsUDF
            Case OperationType.SpecialPermissionsStoredProc
            Case OperationType.SpecialPermissionsIndex

                'Schema Changes
            Case OperationType.SchemaCreate
                strMessage = "Checking for missing Schemas"
            Case OperationType.SchemaDiffer
                strMessage = "Checking for differences with Schemas"
            Case OperationType.SchemaDrop
                strMessage = "Checking for extra Schemas"
            Case OperationType.XMLSchemaCollectionCreate
                strMessage = "Checking for missing XML Schema Collections"
            Case OperationType.XMLSchemaCollectionDiffer
                strMessage = "Checking for differences with XML Schema Collections"
            Case OperationType.XMLSchemaCollectionDrop
                strMessage = "Checking for extra XML Schema Collections"
            Case OperationType.IndexesDuplicated
                strMessage = "Checking for duplicated Indexes"
            Case OperationType.ForeignKeysDuplicated
                strMessage = "Checking for duplicated Foreign Keys"
                'Data Changes
            Case OperationType.DataDrop
                strMessage = "Checking data for extra rows"
            Case OperationType.DataDiffer
                strMessage = "Checking data for differences"
            Case OperationType.DataCreate
                strMessage = "Checking data for missing rows"
            Case OperationType.DataRelated
                strMessage = "Checking for related data"
            Case OperationType.DBExtPropCreate
                strMessage = "Checking for missing database extended properties"
            Case OperationType.DBExtPropDiffer
                strMessage = "Checking for differences with database extended properties"
            Case OperationType.DBExtPropDrop
                strMessage = "Checking for extra database extended properties"
            ' RunCustomScripts does not use this text for the same operation; it reports its own
            ' "Running custom scripts after making changes" wording.
            Case OperationType.RunningAfterScripts
                strMessage = "Running scripts after making changes"
            ' Any operation not listed lands here and returns String.Empty rather than raising an
            ' error.
            Case Else

        End Select

        Return strMessage

    End Function

    ''' <summary>
    ''' Folds one sub-step's result into the running status of the whole process, keeping the more
    ''' severe outcome: Failed outranks Attention, which outranks Succeeded. A sub-step status
    ''' outside these three never changes the running value.
    ''' </summary>
    Private Function GetOverallProcessStatus(ByVal SubProcessResult As ProcessStatus, ByVal CurrentOverallProcessStatus As ProcessStatus) As ProcessStatus

        Dim enumReturnProcessStatus As ProcessStatus

        ' Equal inputs need no ranking, e.g. Attention and Attention gives Attention.
        If SubProcessResult = CurrentOverallProcessStatus Then
            enumReturnProcessStatus = SubProcessResult
        Else
            Select Case SubProcessResult
                ' A success never lowers the overall state: current Failed with sub-step Succeeded
                ' stays Failed.
                Case ProcessStatus.Succeeded
                    enumReturnProcessStatus = CurrentOverallProcessStatus

                ' Attention replaces only Succeeded: current Succeeded plus sub-step Attention
                ' gives Attention, while current Failed plus sub-step Attention stays Failed. Any
                ' other current value, such as Executing, is also kept.
                Case ProcessStatus.Attention
                    If CurrentOverallProcessStatus = ProcessStatus.Succeeded Then
                        enumReturnProcessStatus = SubProcessResult
                    Else
                        enumReturnProcessStatus = CurrentOverallProcessStatus
                    End If

                ' Failed always wins, e.g. current Attention with sub-step Failed gives Failed.
                Case ProcessStatus.Failed
                    enumReturnProcessStatus = SubProcessResult

                ' Any other sub-step status, such as Executing, leaves the running status
                ' unchanged.
                Case Else
                    enumReturnProcessStatus = CurrentOverallProcessStatus
            End Select
        End If

        Return enumReturnProcessStatus

    End Function

#End Region

#Region "Custom SQL Methods"

    ''' <summary>
    ''' Runs the before-change or after-change script phase and returns Succeeded or Failed for it.
    ''' It sends an Executing progress event before ExecuteCustomScriptFiles and a final-status
    ''' event after it, both with the same operation and message text. colScripts is only tested for
    ''' being empty; the file list actually executed is fetched again through AdhocFilesToRun.
    ''' </summary>
    Private Function RunCustomScripts(ByVal OperationType As CustomScripts, ByVal colScripts As List(Of String)) As ProcessStatus

        Dim strMessage As String

        Dim enumProcessStatus As ProcessStatus = ProcessStatus.Succeeded
        Dim enumDBOperation As CompAndSync.OperationType

        'Exit if USER STOPPED
        If g_oUserSettings.StopProcessing Then Exit Function

        'reset the db connection
        Disconnect()

        ' An empty list returns Succeeded without any progress event, after the connection has
        ' already been reset.
        If colScripts.Count <= 0 Then Return enumProcessStatus
        ' A stop requested by this point leaves through Exit Function, which returns the enum's
        ' default value rather than enumProcessStatus, as the earlier stop check does.
        If g_oUserSettings.StopProcessing Then Exit Function

        ' Any value other than Before, including After, is treated as the after phase.
        If OperationType = CustomScripts.Before Then
            strMessage = "Running custom scripts before making changes"
            enumDBOperation = CompAndSync.OperationType.RunningBeforeScripts
        Else
            strMessage = "Running custom scripts after making changes"
            enumDBOperation = CompAndSync.OperationType.RunningAfterScripts
        End If

        ReportCompAndSyncProgressAndRaiseEvent(enumDBOperation, ProcessStatus.Executing, 0, 0, strMessage, Nothing,
                                               "", GetProcessName(enumDBOperation), String.Empty)

        ' Only the overall Boolean from ExecuteCustomScriptFiles decides the phase result.
        ' Per-file failures are already reported inside that call, so this second event carries
        ' just the summary status.
        If Not ExecuteCustomScriptFiles(OperationType) Then enumProcessStatus = ProcessStatus.Failed
        ReportCompAndSyncProgressAndRaiseEvent(enumDBOperation, enumProcessStatus, 0, 0, strMessage, Nothing,
                                               "", GetProcessName(enumDBOperation), String.Empty)

        Return enumProcessStatus

    End Function

    ''' <summary>
    ''' Builds the list of script files for one phase and runs each in order. It returns True only
    ''' if every listed file existed, executed without a failed statement, and processing was not
    ''' stopped. A missing file or a failed statement is reported as a Failed event and the loop
    ''' carries on with the next file. A missing wildcard directory only raises an Attention event
    ''' and does not affect the result, and any exception returns False.
    ''' </summary>
    Private Function ExecuteCustomScriptFiles(ByVal ObjectType As CustomScripts) As Boolean

        Try

            Dim strFile As String
            Dim ReturnResult As Boolean
            Dim intFileCounter As Integer = 0
            Dim colMessages As Collection = Nothing
            Dim boolOK As Boolean = True
            ' IIf returns Object, so the chosen OperationType is converted back on assignment.
            ' Before maps to RunningBeforeScripts and any other value maps to RunningAfterScripts.
            Dim enumObjectType As OperationType = IIf(ObjectType = CustomScripts.After, OperationType.RunningAfterScripts, OperationType.RunningBeforeScripts)
            'Merging lists with wildcarded directories handling
            Dim colFilesToRun As List(Of String) = AdhocFilesToRun(ObjectType)
            Dim colFilesToProcess As New List(Of String)
            Dim customScriptFiles As New List(Of String)

            ' Entries are either single file paths or a directory followed by "*.sql". Only the
            ' latter are expanded here; plain entries pass through untouched, and the
            ' relative-path handling in the second loop applies to them later.
            For Each script As String In colFilesToRun
                If script.EndsWith("*.sql") Then
                    ' Removing the last five characters drops the "*.sql" mask and keeps the
                    ' trailing separator, so "Before\*.sql" becomes "Before\", which
                    ' Directory.Exists and GetFiles accept as a folder.
                    script = script.Substring(0, script.Length - 5)

                    'if we have a scripts root directory specified and given path is relative
                    'combine with scripts root directory
                    If Not String.IsNullOrEmpty(g_oUserSettings.ScriptsRootDir) AndAlso Not IO.Path.IsPathRooted(script) Then
                        script = IO.Path.Combine(g_oUserSettings.ScriptsRootDir, script)
                        ' GetFullPath resolves ".." segments so the path used in messages and in
                        ' GetFiles is absolute; e.g. a root of "C:\Scripts" with "..\Shared\"
                        ' gives "C:\Shared\".
                        script = IO.Path.GetFullPath(script)
                    End If

                    If IO.Directory.Exists(script) Then
                        ' Only the folder's own .sql files are taken, not those in subfolders.
                        ' Sorting by name fixes the run order, so prefixes such as "01_" and "02_"
                        ' decide execution order. The default string sort compares character by
                        ' character, so "10_a.sql" comes before "2_b.sql".
                        Dim files() As String = IO.Directory.GetFiles(script, "*.sql", IO.SearchOption.TopDirectoryOnly)
                        Array.Sort(files)
                        colFilesToProcess.AddRange(files)
                    Else
                        Dim message As New Collection
                        message.Add("Directory not found (" & script & ")")
                        ' A missing folder only produces an Attention event naming the path. It
                        ' does not clear boolOK, so the phase can still succeed.
                        ReportCompAndSyncProgressAndRaiseEvent(enumObjectType, ProcessStatus.Attention, 1, 1, "Discovering Custom Scripts...", message, "", GetProcessName(enumObjectType), script)
                    End If
                Else
                    colFilesToProcess.Add(script)
                End If
            Next

            ' The total is fixed after expansion, so progress reads e.g. "Processing file 3 of 7",
            ' and files that turn out to be missing are counted too.
            Dim filesToProcessCount As Integer = colFilesToProcess.Count

            For Each strFile In colFilesToProcess
                ' The counter advances before the stop and existence checks, so missing files
                ' still take a number. When mvarContinue is False, the next line leaves with Exit
                ' Function, which returns False, the Boolean default, even if every earlier file
                ' succeeded.
                intFileCounter += 1

                'jump out if continue flag is false
                If Not mvarContinue Then Exit Function

                'if we have a scripts root directory specified and given path is relative
                'combine with scripts root directory
                If Not String.IsNullOrEmpty(g_oUserSettings.ScriptsRootDir) AndAlso Not IO.Path.IsPathRooted(strFile) Then
                    Dim tempScript As String = IO.Path.Combine(g_oUserSettings.ScriptsRootDir, strFile)
                    ' Directory-expanded entries are already absolute when a root is set, so this
                    ' combine only changes plain relative entries. With no root set, a relative
                    ' path is resolved against the process's current directory when File.Exists
                    ' checks it.
                    strFile = IO.Path.GetFullPath(tempScript)
                End If

                'only process if file or folder found
                If IO.File.Exists(strFile) Then

                    Dim strMessage As String = "Processing file " & intFileCounter & " of " & filesToProcessCount & " - " & strFile
                    ReportCompAndSyncProgressAndRaiseEvent(enumObjectType, ProcessStatus.Executing, 0, 0, strMessage, Nothing,
                        "", GetProcessName(enumObjectType), strFile)

                    'replace placeholders for batch files if any
                    ReturnResult = ExecuteFile(strFile, colMessages, enumObjectType)

                Else
                    ' A missing file gets a fresh collection, so the Failed event below shows only
                    ' this reason and no messages left over from the previous file.
                    colMessages = New Collection
                    colMessages.Add("File not found.")
                    ReturnResult = False
                End If

                ' ExecuteFile replaces colMessages itself, so the messages attached here always
                ' belong to the current file. One failure marks the whole phase failed, but the
                ' loop continues.
                If Not ReturnResult Then
                    boolOK = False
                    Dim strMessage As String = "Errors in " & strFile
                    ReportCompAndSyncProgressAndRaiseEvent(enumObjectType, ProcessStatus.Failed, 1, 0, strMessage, colMessages,
                        "", GetProcessName(enumObjectType), strFile)
                End If

            Next

            ' True when the expanded list was empty or every file ran without a failure.
            Return boolOK

        Catch ex As Exception
            ' Any exception, such as GetFiles being denied access to a folder, ends the whole
            ' phase with False and no event of its own; files not yet reached are not run.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Splits an in-memory batch into statements by writing it to a temporary file and passing that
    ''' file to the shared splitter for the given server major version. The Finally deletes the
    ''' temporary file whether the split succeeds or throws, and it ignores delete errors so they
    ''' cannot replace the result or the original exception. Unlike the private file wrapper below,
    ''' it passes False as the splitter's last argument.
    ''' </summary>
    Public Function ReadInBatchAndSeperateIntoSQLStatements(ByVal Batch As String, ByVal ServerMajorVersion As Integer) As String()
        Dim sFileName As String = System.IO.Path.GetTempFileName()

        Try
            Dim colSQLStatements As New List(Of String)

            System.IO.File.WriteAllText(sFileName, Batch)

            SharedVB.ReadInBatchFileAndSeperateIntoSQLStatements(colSQLStatements, sFileName, ServerMajorVersion, False)

            Return colSQLStatements.ToArray()

        Finally
            Try
                System.IO.File.Delete(sFileName)
            Catch ex As Exception

            End Try
        End Try
    End Function

    ''' <summary>
    ''' Wraps the shared splitter with True as its last argument for files run by ExecuteFile; the
    ''' statements are added to the caller's list.
    ''' </summary>
    Private Sub ReadInBatchFileAndSeperateIntoSQLStatements(ByRef colSQLStatements As List(Of String), ByVal sFileName As String, ByVal ServerVersion As Integer)
        SharedVB.ReadInBatchFileAndSeperateIntoSQLStatements(colSQLStatements, sFileName, ServerVersion, True)
    End Sub

    ''' <summary>
    ''' Runs one script file on the target. It splits the file into statements, substitutes
    ''' placeholders, executes each statement, reports progress per statement, and records
    ''' successful statements with mvarAddDropChange. A failed statement adds its server message to
    ''' colMessages and makes the result False, but later statements still run. colMessages is
    ''' replaced with a new collection on entry, so the caller sees only this file's messages.
    ''' </summary>
    Private Function ExecuteFile(ByVal sFileName As String, ByRef colMessages As Collection, ByVal CurrentProcessType As OperationType) As Boolean

        Dim strMessage As String = String.Empty
        Dim colSQLStatements As New List(Of String)
        Dim blnReturnStatus As Boolean
        Dim ph() As String
        Dim rp() As String
        Dim boolOK As Boolean
        Dim strMessageBoxMsg As String
        Dim strSQL As String
        Dim intStatementCounter As Integer

        'placholders and replacements
        ph = {"<!--!$sourceinstance$!--!>", "<!--!$sourcedatabase$!--!>", "<!--!$targetinstance$!--!>", "<!--!$targetdatabase$!--!>"}
        ' The two arrays are matched by index: the first placeholder becomes ServerSource, the
        ' second dbSource, the third ServerTarget and the fourth dbTarget.
        rp = {g_oUserSettings.ServerSource, g_oUserSettings.dbSource, g_oUserSettings.ServerTarget, g_oUserSettings.dbTarget}

        Try
            colMessages = New Collection
            boolOK = True

            ' Statements are split for the target server's version, since the target is where they
            ' run.
            ReadInBatchFileAndSeperateIntoSQLStatements(colSQLStatements, sFileName, mvarTSQL.TargetServerVersion)

            ' Both flags are switched on only while this file runs. Finally switches them back
            ' off, even after an exception or an early Exit Try.
            mvarTSQL.GetInfoMessages = True
            mvarTSQL.DatabaseCanChange = True

            For Each strSQL In colSQLStatements
                Dim counter As Integer
                ' Reset for each statement so a server message from the previous statement is not
                ' repeated in this statement's progress event. The stop check that follows leaves
                ' through Exit Try with boolOK as it stands, so a file stopped before any failure
                ' returns True.
                strMessageBoxMsg = "Executing SQL statements"

                'jump out if continue flag is false
                If Not mvarContinue Then Exit Try
                ' Counts from 1 and is paired with colSQLStatements.Count in progress events, e.g.
                ' 4 of 12.
                intStatementCounter += 1


                'but do a replacement for current db compare
                If Not DoingDeltaForPackagerPlus Then
                    ' Placeholders are replaced only when DoingDeltaForPackagerPlus is False;
                    ' otherwise the tokens stay in the statement as it is executed and captured.
                    ' Replace covers every occurrence, so a statement naming the target database
                    ' twice gets both swapped.
                    For counter = ph.GetLowerBound(0) To ph.GetUpperBound(0)
                        If strSQL.Contains(ph(counter)) Then strSQL = strSQL.Replace(ph(counter), rp(counter))
                    Next
                End If

                ' A True return counts as success even when strMessage holds server text; that
                ' text then becomes the progress message and is passed to ReportMessage. On a
                ' False return the same text is kept as the failure reason.
                If mvarTSQL.ExecuteNoRs(TSQL.Server.Target, strSQL, strMessage) Then
                    If strMessage.Length <> 0 Then
                        strMessageBoxMsg = strMessage
                        ReportMessage(strMessageBoxMsg)
                    End If

                    ' Per-statement progress goes out as MessagesOnly rather than as the phase
                    ' operation, carrying the phase's process name. After reporting, the executed
                    ' statement, with placeholders already replaced, is captured as a change.
                    ReportCompAndSyncProgressAndRaiseEvent(OperationType.MessagesOnly, ProcessStatus.Executing, intStatementCounter, colSQLStatements.Count, strMessageBoxMsg, Nothing,
                        "", GetProcessName(CurrentProcessType), String.Empty)

                    'Add the changes made to the incremental for this object
                    mvarAddDropChange.CaptureSQL(String.Empty, strSQL, True)
                Else
                    'failed
                    boolOK = False

                    'failed 
                    colMessages.Add(strMessage)
                End If

            Next

        Catch ex As Exception
            ' An exception, such as a failure while reading or splitting the file, marks the file
            ' failed and keeps its text in colMessages; statements after that point are not run.
            boolOK = False
            colMessages.Add(ex.Message)
        Finally
            ' Reset here so work after this file does not run with these flags still on.
            mvarTSQL.GetInfoMessages = False
            mvarTSQL.DatabaseCanChange = False
        End Try

        ' True only if no statement failed and no exception occurred.
        Return boolOK

    End Function

    ''' <summary>
    ''' Picks the configured script list for the phase: After gives CustomScriptsAfterChanges and
    ''' Before gives CustomScriptsBeforeChanges. For any other value it returns Nothing; the For
    ''' Each in ExecuteCustomScriptFiles would then throw, and its Catch would return False.
    ''' </summary>
    Private Function AdhocFilesToRun(ByVal ObjectType As CustomScripts) As List(Of String)

        Dim colCol As Dictionary(Of String, String) = Nothing
        Dim colConfiguredFilesToRun As List(Of String) = Nothing

        Select Case ObjectType
            Case CustomScripts.After
                colCol = mvarAdhocScriptsAfterChangesDic
                colConfiguredFilesToRun = Me.CustomScriptsAfterChanges
            Case CustomScripts.Before
                colCol = mvarAdhocScriptsBeforeChangesDic
                colConfiguredFilesToRun = Me.CustomScriptsBeforeChanges
        End Select

        Return colConfiguredFilesToRun

    End Function

#End Region

#Region "Initialization and Clean Up"

    ''' <summary>
    ''' Resets per-run state before a compare or sync. It sets mvarContinue so later processing
    ''' errors do not stop the run, creates a fresh executor and database info, and clears retry
    ''' tracking, object dictionaries and the SQL file. ExecuteFile records successful statements
    ''' through mvarAddDropChange, which this method creates only when ChangeSetting is MakeChanges.
    ''' </summary>
    Private Sub ProcessInitialize()

        'Continue processing after a processing error occurs unless user stops
        mvarContinue = True

        'TSQL execution class
        mvarTSQL = New TSQL

        'Get info about the source and target databases
        g_oCompareDatabases = New CompareDatabases()

        ' In any other mode the field keeps whatever object it already held.
        If Me.ChangeSetting = DBOperation.MakeChanges Then mvarAddDropChange = New AddDropOrChange

        GetLowestDBCompatibility()

        CheckCaseSensitivity()

        'flag for retries
        g_bRecheckForMissingFKs = False
        'clear any left over retries
        g_oDicRetryChangingObjects.Clear()

        'reset all dictionaries
        ClearDownObjectDictionaries()

        'Reset the SQL file to blank
        ClearDownSQLFile()

    End Sub

#End Region

End Class
