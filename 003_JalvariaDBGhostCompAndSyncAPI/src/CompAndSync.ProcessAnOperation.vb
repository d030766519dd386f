' Runs one database comparison operation and turns the differences it finds into progress
' messages, events and, where allowed, applied changes. It also holds helpers that fetch capped
' row samples for data comparison and build tags for listed items. ProcessAnOperation drives the
' flow: it announces the operation, asks CompareOperationFindsDifferences for a collection of item
' names, then does one of three things with them. It reports them as warnings, hands them to
' ProcessDifferences, or strips out error items and raises ComparisonResults. Progress lines go
' through ReportCompAndSyncProgressAndRaiseEvent, which filters and formats them, remembers the
' last starting message so a plain repeat of it is not reported again, and raises the two status
' events. State is shared through g_oUserSettings, mvarCurrentOperation, _colDifferences and
' mvarCompareDatabases.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Xml.Schema
Imports Jalvaria.DBGhost.Features
Imports Jalvaria.DBGhost.Lib
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Classes

Partial Public Class CompAndSync

    ''' <summary>
    ''' Writes one progress entry to the message or error output and then raises both status events
    ''' with the same values. Status picks the output: Executing is written only as a plain starting
    ''' line with zero counts, Succeeded as a line ending in " complete.", Attention inside WARNING
    ''' tags and Failed inside ERROR tags through ReportError. The extra lines in MessageCollection
    ''' follow the headline.
    ''' </summary>
    Private Sub ReportCompAndSyncProgressAndRaiseEvent(ByVal DBOperation As OperationType, ByVal Status As ProcessStatus, ByVal CurrentCount As Integer, ByVal TotalCount As Integer, ByVal Message As String, ByVal MessageCollection As Collection, ByVal Tag As String, ByVal ProcessName As String, ByVal FullObjectName As String)
        ' Static, so it keeps its value across calls on the same instance. It is only set by an
        ' Executing call with zero counts, which means it holds the most recent starting message.
        Static LastMessage As String = ""

        ' Trimming comes before the empty check and the repeat check, so stray spaces cannot
        ' defeat either one. Message must not be Nothing, because Trim is called on it directly.
        Message = Message.Trim

        ' In fast copy mode some messages are dropped entirely. These early exits also skip the
        ' events, so listeners never see those messages.
        If g_oUserSettings.CreatingTargetCopyForDelta = True Then
            If Message = "" Then Exit Sub 'Do not show empty messages.

            If Message.Contains("Retrying") Then Exit Sub

            ' "Delta file updated" lines are hidden only for routine statuses; a failed or
            ' attention entry with that text still gets through.
            If Status <> ProcessStatus.Failed And Status <> ProcessStatus.Attention Then
                If Message.Contains("Delta file updated") Then
                    Exit Sub 'Do not show Delta file updated.  If there is an error or a warning then show.
                End If
            End If

            ' In fast copy mode, failures are shown as warnings rather than errors.
            If Status = ProcessStatus.Failed Then Status = ProcessStatus.Attention

            ' The prefix is added before the repeat check. As a result, LastMessage and every
            ' later comparison both carry "FAST COPY... ", and they still match.
            Message = "FAST COPY... " & Message
        End If

        Dim ShouldReport As Boolean = True

        ' Hides a success line that repeats the stored starting message when it brings no extra
        ' lines. Example: ProcessAnOperation sends "Comparing tables" as Executing, then sends it
        ' again as Succeeded with Nothing; the second call writes nothing, though the events are
        ' still raised.
        If Not String.IsNullOrEmpty(LastMessage) And Message = LastMessage And Status = ProcessStatus.Succeeded Then
            If MessageCollection Is Nothing Then
                ShouldReport = False
            Else
                If MessageCollection.Count = 0 Then
                    ShouldReport = False
                End If
            End If
        End If

        ' " complete." is appended after the repeat check, so LastMessage never holds the suffix.
        ' The suffixed text is also what the events receive.
        If ShouldReport = True Then
            If Status = ProcessStatus.Succeeded Then
                Message &= " complete."
            End If
            Select Case Status
                Case ProcessStatus.Executing
                    ' Executing calls that carry item counts write nothing here and only raise the
                    ' events below.
                    If CurrentCount = 0 And TotalCount = 0 Then
                        ReportMessage(Message)
                        LastMessage = Message
                    End If
                Case ProcessStatus.Succeeded
                    ReportMessage(Message)
                    If Not MessageCollection Is Nothing Then
                        If MessageCollection.Count <> 0 Then
                            ' Collection indexes start at 1. An entry equal to the headline is
                            ' skipped so the same line is not written twice; the comparison is
                            ' late-bound because Option Strict is Off.
                            For i As Integer = 1 To MessageCollection.Count
                                If MessageCollection(i) <> Message Then
                                    ReportMessage(CType(MessageCollection(i), String))
                                End If
                            Next
                        End If
                    End If
                Case ProcessStatus.Attention
                    ReportMessage("<WARNING>")
                    ReportMessage(Message)
                    If Not MessageCollection Is Nothing Then
                        If MessageCollection.Count <> 0 Then
                            For i As Integer = 1 To MessageCollection.Count
                                If MessageCollection(i) <> Message Then
                                    ReportMessage(CType(MessageCollection(i), String))
                                End If
                            Next
                        End If
                    End If
                    ReportMessage("</WARNING>")
                Case ProcessStatus.Failed
                    ' Failures use ReportError instead of ReportMessage, with the same shape as
                    ' the warning block above.
                    ReportError("<ERROR>")
                    ReportError(Message)
                    If Not MessageCollection Is Nothing Then
                        If MessageCollection.Count <> 0 Then
                            For i As Integer = 1 To MessageCollection.Count
                                If MessageCollection(i) <> Message Then
                                    ReportError(CType(MessageCollection(i), String))
                                End If
                            Next
                        End If
                    End If
                    ReportError("</ERROR>")
            End Select
        End If

        ' A stop request blocks only the events. Anything written above has already been output.
        If g_oUserSettings.StopProcessing = True Then
            Exit Sub
        End If
        ' DatabaseBuildStatus gets everything except FullObjectName, which only
        ' DatabaseComparisonStatus receives.
        RaiseEvent DatabaseBuildStatus(DBOperation, Status, CurrentCount, TotalCount, Message, MessageCollection, Tag, ProcessName)
        RaiseEvent DatabaseComparisonStatus(DBOperation, Status, CurrentCount, TotalCount, Message, MessageCollection, Tag, ProcessName, FullObjectName)
    End Sub

    ''' <summary>
    ''' Processes one operation from start to end and folds its result into
    ''' CurrentOverallProcessStatus, which the caller passes ByRef. CurrentStatus starts as
    ''' Succeeded and only changes when differences are found, so an operation with no differences
    ''' counts as succeeded.
    ''' </summary>
    Private Sub ProcessAnOperation(ByVal DBOperation As OperationType, ByRef CurrentOverallProcessStatus As ProcessStatus)
        Dim colDifferences As Collection = Nothing
        Dim TotalCount As Integer
        Dim CurrentStatus As ProcessStatus
        Dim SourceName As String
        Dim TargetName As String
        Dim CurrentItem As String
        Dim MessageCollection As String
        SourceName = String.Empty
        TargetName = String.Empty
        MessageCollection = String.Empty

        ' Returns before anything is reported, so a stopped run or an operation that is not
        ' required leaves the overall status untouched.
        If g_oUserSettings.StopProcessing = True Then Exit Sub

        If OperationIsRequired(DBOperation) = False Then
            Exit Sub
        End If

        ' Records the operation being processed in the field so other members can read it during
        ' this run.
        mvarCurrentOperation = DBOperation

        Dim StartingMessage As String

        CurrentStatus = ProcessStatus.Succeeded
        StartingMessage = GetStartingMessages(DBOperation)
        ' Sent as Executing with zero counts so the reporter stores it as LastMessage. That lets
        ' the matching success call at the end be recognised as a repeat.
        ReportCompAndSyncProgressAndRaiseEvent(DBOperation, ProcessStatus.Executing, 0, 0, StartingMessage, Nothing, "", GetProcessName(DBOperation), String.Empty)

        ' colDifferences is only read after this returns True, because it starts as Nothing.
        If CompareOperationFindsDifferences(DBOperation, colDifferences) = True Then
            If colDifferences.Count > 0 Then

                ' The report-only branch covers four cases: the run only reports differences, the
                ' operation is never applied (rename detection, duplicated indexes or foreign
                ' keys), or the user has turned off dropping tables or columns.
                ' CompAndSync.DBOperation is qualified with the class name because the parameter
                ' named DBOperation hides the nested enum inside this method.
                If ChangeSetting = CompAndSync.DBOperation.RptDifferencesOnly Or DBOperation = OperationType.DetectPotentialColumnRenames Or DBOperation = OperationType.IndexesDuplicated Or DBOperation = OperationType.ForeignKeysDuplicated _
                    Or (DBOperation = OperationType.TableDrop And g_oUserSettings.DoNotDropTables = True) _
                    Or (DBOperation = OperationType.ColumnDrop And g_oUserSettings.DoNotDropColumns = True) Then

                    Dim DeltaDatabaseShowTheseDirectlyWithoutDetailMessages As Boolean = False

                    ' The summary form is used only when changes are otherwise being made. In a
                    ' report-only run, every operation instead gets per-item lines with the prefix
                    ' from GetOperationTypeMessages.
                    If ChangeSetting <> CompAndSync.DBOperation.RptDifferencesOnly Then
                        If (DBOperation = OperationType.TableDrop And g_oUserSettings.DoNotDropTables = True) _
            Or (DBOperation = OperationType.ColumnDrop And g_oUserSettings.DoNotDropColumns = True) _
            Or (DBOperation = OperationType.DetectPotentialColumnRenames) _
            Or DBOperation = OperationType.IndexesDuplicated _
            Or DBOperation = OperationType.ForeignKeysDuplicated Then

                            DeltaDatabaseShowTheseDirectlyWithoutDetailMessages = True
                        End If
                    End If

                    ' MessageCollection here is a single string: a fixed summary sentence, or a
                    ' prefix filled in by GetOperationTypeMessages.
                    If DeltaDatabaseShowTheseDirectlyWithoutDetailMessages = True Then
                        If DBOperation = OperationType.TableDrop And g_oUserSettings.DoNotDropTables = True Then
                            MessageCollection = "Extra tables have been found in the target database."
                        ElseIf DBOperation = OperationType.ColumnDrop And g_oUserSettings.DoNotDropColumns = True Then
                            MessageCollection = "Extra columns have been found in the target database."
                        ElseIf DBOperation = OperationType.IndexesDuplicated Then
                            MessageCollection = "Duplicated indexes found in the target database."
                        ElseIf DBOperation = OperationType.ForeignKeysDuplicated Then
                            MessageCollection = "Duplicated foreign keys found in the target database."
                        ElseIf DBOperation = OperationType.DetectPotentialColumnRenames Then
                            MessageCollection = "Potential column renames found in the target database."
                        End If

                    Else
                        GetOperationTypeMessages(DBOperation, MessageCollection, SourceName, TargetName)
                    End If

                    ' Found differences that are not applied are reported as warnings.
                    CurrentStatus = ProcessStatus.Attention

                    ' Potential column renames become a failure only when the user has asked for
                    ' errors and the run is making changes.
                    If DBOperation = OperationType.DetectPotentialColumnRenames Then
                        If g_oUserSettings.DetectPotentialColumnRenames.RaiseErrors = True Then
                            If ChangeSetting = CompAndSync.DBOperation.MakeChanges Then
                                CurrentStatus = ProcessStatus.Failed
                            End If
                        End If
                    End If

                    If DeltaDatabaseShowTheseDirectlyWithoutDetailMessages = True Then
                        Dim CleanedUpName As String
                        ' A new collection is built in the field on each pass, so listeners read
                        ' only this operation's names.
                        _colDifferences = New Collection
                        For Each Result As String In colDifferences
                            CleanedUpName = Result
                            ' Brackets are removed from each name, so "[dbo].[Orders]" is listed
                            ' as "dbo.Orders".
                            CleanedUpName = CleanedUpName.Replace("[", String.Empty).Replace("]", String.Empty)
                            _colDifferences.Add(CleanedUpName)
                        Next
                        ' All the names go out in one Attention or Failed entry. The reporter
                        ' writes the summary first and then each name as a separate line.
                        ReportCompAndSyncProgressAndRaiseEvent(DBOperation, CurrentStatus, 1, 1, MessageCollection, _colDifferences, String.Empty, GetProcessName(DBOperation), MessageCollection)
                    Else
                        ' Each item gets its own entry numbered from 1. Example: three differences
                        ' are reported as 1 of 3, 2 of 3 and 3 of 3, each message being the prefix
                        ' followed by the item name.
                        TotalCount = 0
                        For Each CurrentItem In colDifferences
                            TotalCount = TotalCount + 1
                            ReportCompAndSyncProgressAndRaiseEvent(DBOperation, CurrentStatus, TotalCount, colDifferences.Count, MessageCollection & CurrentItem, Nothing, GetTag(DBOperation, CurrentItem), GetProcessName(DBOperation), CurrentItem)
                        Next
                    End If
                Else
                    ' Retry operations always go to ProcessDifferences, even when the user has not
                    ' chosen to update the database automatically.
                    If UpdateDBAutomatically = True Or DBOperation = OperationType.RetryingChanges Or DBOperation = OperationType.RetryingChanges2 Then
                        CurrentStatus = ProcessStatus.Succeeded
                        ProcessDifferences(colDifferences, DBOperation, CurrentStatus)

                    Else
                        ' Reorders the items before they are checked for errors and passed on to
                        ' listeners.
                        FormatCollectionByRunningOrder(colDifferences, DBOperation)

                        ' Items that carry error messages are removed and reported one by one as
                        ' failures. What is left are the items that can still be shown or applied.
                        If RemoveErrorMessagesFromCollection(colDifferences, DBOperation) = True Then
                            CurrentStatus = ProcessStatus.Failed
                        Else
                            CurrentStatus = ProcessStatus.Succeeded
                        End If

                        ' ComparisonResults is raised only when something remains. If every item
                        ' was an error, listeners get only the failure entries.
                        If colDifferences.Count <> 0 Then

                            GetOperationTypeMessages(DBOperation, MessageCollection, SourceName, TargetName)

                            RaiseEvent ComparisonResults(colDifferences, DBOperation, SourceName, TargetName, GetProcessName(DBOperation), CurrentStatus)
                        End If
                    End If
                End If
            End If
        End If

        ' Closing entry for the operation. For a Succeeded status with no extra lines, the repeat
        ' check in the reporter suppresses the written line but still raises the events.
        ReportCompAndSyncProgressAndRaiseEvent(DBOperation, CurrentStatus, 0, 0, StartingMessage, Nothing, "", GetProcessName(DBOperation), String.Empty)
        ' Combines this operation's status with the running overall status through
        ' GetOverallProcessStatus.
        CurrentOverallProcessStatus = GetOverallProcessStatus(CurrentStatus, CurrentOverallProcessStatus)
    End Sub

    ''' <summary>
    ''' This retrieves the parent object name and type for filtering when finding user and role permissions.
    ''' </summary>
    Public Function GetParentInformationFor2005PlusPermissions(ByVal key As String, ByRef ParentObjectName As String, ByRef ObjectType As SqlObjectType) As Boolean

        ' On a miss, both ByRef outputs are left as the caller passed them, so callers should
        ' check the returned value.
        If g_dicPermissionParentType.ContainsKey(key) Then
            ParentObjectName = g_dicPermissionParentType(key).ParentObjectName
            ObjectType = g_dicPermissionParentType(key).ObjectType
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Walks the differences, removes every item that carries an error message and reports each one
    ''' as a failure. It returns True if at least one item was removed. The caller's collection is
    ''' changed in place.
    ''' </summary>
    Private Function RemoveErrorMessagesFromCollection(ByRef colDifferences As Collection, ByVal DBOperation As OperationType) As Boolean
        Dim MessageCollection As Collection
        Dim CurrentIndex As Integer
        Dim CurrentItem As String
        Dim DataChangeWithMessage As Boolean
        Dim CurrentMessage As String
        CurrentMessage = String.Empty
        MessageCollection = Nothing

        ' Runs backwards so that removing an item never shifts an item that has not been visited
        ' yet. Example: with five items, removing item 3 moves only items 4 and 5, which were
        ' already checked.
        For CurrentIndex = colDifferences.Count To 1 Step -1
            CurrentItem = colDifferences(CurrentIndex)

            If DataItemHasErrorMessage(CurrentItem, CurrentMessage) = True Then
                colDifferences.Remove(CurrentIndex)
                ' CurrentMessage is reused across iterations. GetErrorMessage builds the full text
                ' for this item from the operation, the item and its raw message.
                CurrentMessage = GetErrorMessage(DBOperation, CurrentItem, CurrentMessage)

                ' The same MessageCollection variable is used for every removed item across the
                ' loop.
                FormatMessagesCollection(MessageCollection, CurrentMessage)

                ' The total is read after the removal, so removing item 3 of 5 is reported as 3 of
                ' 4.
                ReportCompAndSyncProgressAndRaiseEvent(DBOperation, ProcessStatus.Failed, CurrentIndex, colDifferences.Count, CurrentItem, MessageCollection, "", GetProcessName(DBOperation), CurrentItem)
                DataChangeWithMessage = True
            End If
        Next

        Return DataChangeWithMessage
    End Function

    ''' <summary>
    ''' Returns up to 1000 rows of a configured table that are missing from, or extra in, one side,
    ''' with InTarget choosing the side. It throws when the table has no comparison rules or the
    ''' query fails.
    ''' </summary>
    Public Function GetDataMissingExtra(ByVal TableSchema As String, ByVal TableName As String, ByVal InTarget As Boolean) As System.Data.DataSet
        Dim strErrMsg As String
        Dim DS As System.Data.DataSet
        Dim SQL As String
        DS = Nothing
        strErrMsg = String.Empty
        Dim blnIsConnected As Boolean
        ' Keeps the existing comparison object only if it reports a live connection; otherwise a
        ' new CompareDatabases replaces it.
        If Not mvarCompareDatabases Is Nothing Then
            blnIsConnected = mvarCompareDatabases.IsConnected
        End If
        If blnIsConnected = False Then
            mvarCompareDatabases = New CompareDatabases
        End If
        Dim Server As TSQL.Server
        Dim DataComparisonOptions As DataComparisonOptionsForTables
        DataComparisonOptions = Nothing
        ' Looks up the table's comparison rules using the case sensitivity of the global
        ' comparison. A table that is not in the data comparison list stops the call with an
        ' exception.
        If g_oUserSettings.GetDataTableRules(TableSchema, TableName, g_oCompareDatabases.ComparisonIsCaseSensitive, DataComparisonOptions) = False Then
            Throw New Exception("Table not found in the list of tables to compare data.")
        End If
        ' In the UseDBG scenario the data comes from the comparison object. Otherwise SQL is run
        ' on the source server when the scenario is UseSource, and on the target server in every
        ' other case.
        Select Case g_oUserSettings.DataComparisonScenario
            Case clsUserSettings.DataComparisonScenarios.UseDBG
                DS = mvarCompareDatabases.GetDataViaDBGAsDataSet(InTarget, DataComparisonOptions)
            Case Else
                Server = IIf(g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource, TSQL.Server.Source, TSQL.Server.Target)
                ' "set rowcount 1000" caps each statement at 1000 rows. The trailing "set rowcount
                ' 0" removes the cap again so later work on the same connection is not limited.
                SQL = "set rowcount 1000" & vbCrLf
                SQL &= mvarCompareDatabases.GetMissingRowsSQL(DataComparisonOptions, InTarget, False, False, True)
                SQL &= vbCrLf & "set rowcount 0"
                ' On failure, the error text from the call becomes the exception message.
                If mvarTSQL.ExecuteWithDataSet(Server, SQL, strErrMsg, DS) = False Then
                    Throw New Exception(strErrMsg)
                End If
        End Select

        Return DS
    End Function

    ''' <summary>
    ''' Retrieves all of the rows that are different between the two database HOWEVER it only brings back 1000 per db
    ''' </summary>
    Public Sub GetDataDifferences(ByRef SourceDS As System.Data.DataSet, ByRef TargetDS As System.Data.DataSet, ByVal TableSchema As String, ByVal TableName As String, ByRef SourceServerName As String, ByRef SourceDatabaseName As String, ByRef TargetServerName As String, ByRef TargetDatabaseName As String)
        Dim strErrMsg As String
        Dim Server As TSQL.Server
        Dim SQL As String
        Dim DataComparisonOptions As DataComparisonOptionsForTables
        DataComparisonOptions = Nothing

        strErrMsg = String.Empty

        ' Same rules lookup and exception as for missing or extra rows.
        If g_oUserSettings.GetDataTableRules(TableSchema, TableName, g_oCompareDatabases.ComparisonIsCaseSensitive, DataComparisonOptions) = False Then
            Throw New Exception("Table not found in the list of tables to compare data.")
        End If

        Select Case g_oUserSettings.DataComparisonScenario
            Case clsUserSettings.DataComparisonScenarios.UseDBG
                ' One dictionary instance is passed to both calls, source (True) first. Anything
                ' the first call stores in it is therefore visible to the second.
                Dim dicTargetDataTypes As New Dictionary(Of String, String)
                SourceDS = mvarCompareDatabases.GetDataViaDBGForUpdateAsDataSet(DataComparisonOptions, True, dicTargetDataTypes)
                TargetDS = mvarCompareDatabases.GetDataViaDBGForUpdateAsDataSet(DataComparisonOptions, False, dicTargetDataTypes)
            Case Else
                ' Both queries run on the same server, chosen the same way as for missing or extra
                ' rows. Only the third argument changes between the source query and the target
                ' query.
                Server = IIf(g_oUserSettings.DataComparisonScenario = clsUserSettings.DataComparisonScenarios.UseSource, TSQL.Server.Source, TSQL.Server.Target)
                SQL = mvarCompareDatabases.GetCountOfRowsThatDifferSQL(DataComparisonOptions, False, True, True)
                ' Places the 1000-row cap just before the final select from #a, so the temporary
                ' table is filled without a limit and only the returned rows are capped. If the
                ' generated SQL does not contain that exact text, Replace changes nothing and no
                ' cap is applied. The leading "set rowcount 0" clears any cap left on the
                ' connection.
                SQL = " set rowcount 0 " & SQL.Replace("select * from #a order by ", "set rowcount 1000 select * from #a order by ") & " set rowcount 0"
                If mvarTSQL.ExecuteWithDataSet(Server, SQL, strErrMsg, SourceDS) = False Then
                    Throw New Exception(strErrMsg)
                End If
                SQL = mvarCompareDatabases.GetCountOfRowsThatDifferSQL(DataComparisonOptions, False, False, True)
                SQL = " set rowcount 0 " & SQL.Replace("select * from #a order by ", "set rowcount 1000 select * from #a order by ") & " set rowcount 0"
                If mvarTSQL.ExecuteWithDataSet(Server, SQL, strErrMsg, TargetDS) = False Then
                    Throw New Exception(strErrMsg)
                End If
        End Select

        ' Returns the stored server and database names through the ByRef parameters so the caller
        ' can label both result sets.
        SourceServerName = ServerSource
        SourceDatabaseName = dbSource
        TargetServerName = ServerTarget
        TargetDatabaseName = dbTarget
    End Sub

    ''' <summary>
    ''' Builds a tag of the form "[schema].[name]|" followed by the operation's numeric value, for
    ''' operations whose items are separate database objects. Any other case returns an empty
    ''' string. Example: "dbo.Orders" under TablesDiffer becomes "[dbo].[Orders]|" and then the
    ''' number of TablesDiffer.
    ''' </summary>
    Private Function GetTag(ByVal DBOperation As OperationType, ByVal CurrentItem As String) As String
        Dim ReturnDefaultTag As Boolean
        Dim Result As String
        Result = String.Empty

        ' An item that contains ";" never gets a tag, whatever the operation.
        If CurrentItem.Contains(";") = True Then
            ReturnDefaultTag = True
        End If

        If ReturnDefaultTag = False Then
            Select Case DBOperation
                ' These "differ" operations are tagged using the item text as it stands.
                Case OperationType.DefaultsDiffer _
    , OperationType.UserDefinedDataTypesDiffer _
                     , OperationType.RulesDiffer _
                    , OperationType.TablesDiffer _
                     , OperationType.ColumnsDiffer _
      , OperationType.ChecksDiffer _
                     , OperationType.IndexesDiffer _
                     , OperationType.ForeignKeysDiffer _
                     , OperationType.TriggersDiffer _
                     , OperationType.SPsDiffer _
     , OperationType.UDFsDiffer _
                     , OperationType.ViewsDiffer _
                     , OperationType.KeysDiffer _
                     , OperationType.IndexOnViewDiffer _
                     , OperationType.PermissionsTable _
                     , OperationType.PermissionsView _
                     , OperationType.PermissionsStoredProc _
                     , OperationType.PermissionsUDF _
      , OperationType.SchemaDiffer _
      , OperationType.DDLTriggersDiffer _
      , OperationType.ServiceBrokerMessageTypesDiffer _
      , OperationType.ServiceBrokerContractsDiffer _
      , OperationType.ServiceBrokerQsDiffer _
      , OperationType.ServiceBrokerServicesDiffer _
      , OperationType.ServiceBrokerRoutesDiffer _
      , OperationType.ServiceBrokerRemoteSrvBindingsDiffer _
      , OperationType.SynonymsDiffer _
      , OperationType.PartitionSchemasDiffer _
      , OperationType.PartitionFunctionsDiffer _
      , OperationType.FullTextCatalogAlter _
      , OperationType.FullTextIndexesAlter _
      , OperationType.AggregateFunctionsAlter _
      , OperationType.UserPermissionsDiffer _
      , OperationType.RolePermissionsDiffer _
      , OperationType.SequenceObjectDiffer
                    ReturnDefaultTag = True
                Case OperationType.DataCreate _
                    , OperationType.DataDrop _
                    , OperationType.DataDiffer
                    ' Data items are first turned into their owner table name by
                    ' GetOwnerTableName, and the tag is built from that name.
                    CurrentItem = GetOwnerTableName(CurrentItem)
                    ReturnDefaultTag = True
                ' The operations listed here get an empty tag, the same as any operation not
                ' listed at all.
                Case OperationType.UserDefinedDataTypesCreate _
    , OperationType.UserDefinedDataTypesdrop _
                     , OperationType.RuleCreate _
                    , OperationType.RuleDrop _
                    , OperationType.TableCreate _
                    , OperationType.TableDrop _
                     , OperationType.ColumnCreate _
                     , OperationType.ColumnDrop _
                     , OperationType.CheckCreate _
                     , OperationType.CheckDrop _
                     , OperationType.IndexCreate _
                     , OperationType.IndexDrop _
                        , OperationType.IndexesDuplicated _
                         , OperationType.ForeignKeyDrop _
                         , OperationType.ForeignKeysDuplicated _
                     , OperationType.TriggerDrop _
                     , OperationType.SPCreate _
                     , OperationType.SPDrop _
                      , OperationType.UDFCreate _
                     , OperationType.UDFDrop _
                     , OperationType.ViewCreate _
                     , OperationType.ViewDrop _
                     , OperationType.KeyCreate _
                     , OperationType.KeyDrop _
                      , OperationType.IndexOnViewCreate _
                     , OperationType.IndexOnViewDrop _
                     , OperationType.KeysNeedRenaming _
                    , OperationType.TableExtPropCreate _
      , OperationType.TableExtPropDiffer _
                    , OperationType.TableSubObjExtPropCreate _
                    , OperationType.TableSubObjExtPropDrop _
                    , OperationType.TableSubObjExtPropDiffer _
       , OperationType.DBExtPropCreate _
                    , OperationType.DBExtPropDrop _
                    , OperationType.DBExtPropDiffer _
       , OperationType.UDDTExtPropCreate _
                    , OperationType.UDDTExtPropDrop _
                    , OperationType.UDDTExtPropDiffer _
       , OperationType.DefaultExtPropCreate _
                    , OperationType.DefaultExtPropDrop _
                    , OperationType.DefaultExtPropDiffer _
      , OperationType.RuleExtPropCreate _
                    , OperationType.RuleExtPropDrop _
                    , OperationType.RuleExtPropDiffer _
      , OperationType.ViewExtPropCreate _
                    , OperationType.ViewExtPropDrop _
                    , OperationType.ViewExtPropDiffer _
       , OperationType.UDFExtPropCreate _
                    , OperationType.UDFExtPropDrop _
                    , OperationType.UDFExtPropDiffer _
       , OperationType.SPExtPropCreate _
                    , OperationType.SPExtPropDrop _
                    , OperationType.SPExtPropDiffer _
       , OperationType.UserAndRolePermissionsDiffer _
                    , OperationType.CheckingCaseSensitivity _
                    , OperationType.MessagesOnly _
                    , OperationType.RunningBeforeScripts _
                    , OperationType.RunningAfterScripts _
                    , OperationType.RetryingChanges _
                    , OperationType.RetryingChanges2 _
                     , OperationType.SchemaCreate _
                     , OperationType.SchemaDrop _
      , OperationType.AssemblyDiffer _
      , OperationType.AssemblyDrop _
                       , OperationType.XMLSchemaCollectionCreate _
                       , OperationType.XMLSchemaCollectionDiffer _
                       , OperationType.XMLSchemaCollectionDrop _
                      , OperationType.DDLTriggerCreate _
                     , OperationType.DDLTriggerDrop _
      , OperationType.ServiceBrokerMessageTypesDrop _
      , OperationType.ServiceBrokerMessageTypesCreate _
      , OperationType.ServiceBrokerContractsDrop _
      , OperationType.ServiceBrokerContractsCreate _
      , OperationType.ServiceBrokerQsDrop _
      , OperationType.ServiceBrokerQsCreate _
      , OperationType.ServiceBrokerServicesDrop _
      , OperationType.ServiceBrokerServicesCreate _
      , OperationType.ServiceBrokerRoutesDrop _
      , OperationType.ServiceBrokerRoutesCreate _
      , OperationType.ServiceBrokerRemoteSrvBindingsCreate _
      , OperationType.SynonymsDrop _
      , OperationType.SynonymsCreate _
                      , OperationType.PartitionSchemasDrop _
                       , OperationType.PartitionSchemasCreate _
      , OperationType.PartitionFunctionsDrop _
                     , OperationType.PartitionFunctionsCreate _
                    , OperationType.PermissionsAll _
                    , OperationType.FullTextCatalogCreate _
                    , OperationType.FullTextCatalogDrop _
                               , OperationType.FullTextIndexesCreate _
                               , OperationType.FullTextIndexesDrop _
                                , OperationType.DataCreate_RowByRow _
                                , OperationType.DataDiffer_RowByRow _
                                 , OperationType.LoginCreate _
                      , OperationType.RenameColumns _
      , OperationType.DetectPotentialColumnRenames _
                                , OperationType.AggregateFunctionsCreate _
                                , OperationType.AggregateFunctionsDrop _
                                , OperationType.AggFuncExtPropCreate _
                                , OperationType.AggFuncExtPropDiffer _
                                , OperationType.SequenceObjectCreate _
                                , OperationType.SequenceObjectDrop

                    ReturnDefaultTag = False
                Case Else
                    ReturnDefaultTag = False
            End Select

            If ReturnDefaultTag = True Then
                ' Text that already contains "].[" is assumed to be bracketed and is left alone.
                If CurrentItem.Contains("].[") = False Then
                    Select Case DBOperation
                        ' For schema, DDL trigger and Service Broker differences the name is not
                        ' split on dots, so it is kept as it is.
                        Case OperationType.SchemaDiffer, OperationType.DDLTriggersDiffer _
      , OperationType.ServiceBrokerMessageTypesDiffer _
      , OperationType.ServiceBrokerContractsDiffer _
      , OperationType.ServiceBrokerQsDiffer _
      , OperationType.ServiceBrokerServicesDiffer _
      , OperationType.ServiceBrokerRoutesDiffer _
      , OperationType.ServiceBrokerRemoteSrvBindingsDiffer

                        Case Else
                            ' Each dot becomes a bracket boundary. Example: "dbo.Orders" becomes
                            ' "[dbo].[Orders]", and "a.b.c" becomes "[a].[b].[c]".
                            CurrentItem = "[" & CurrentItem.Replace(".", "].[") & "]"
                    End Select
                End If

                ' Because Option Strict is Off, the enum is joined to the string as its numeric
                ' value.
                Result = CurrentItem & "|" & DBOperation

            End If
        End If

        Return Result
    End Function


End Class
