' Applies schema differences one object at a time and keeps a shared retry dictionary,
' g_oDicRetryChangingObjects, keyed by full object name, that records every failure with its
' operation type, result and collected messages. ProcessDifferences orders the items, runs a view
' or UDF pre-pass when needed, and then makes repeated passes until a pass makes no progress.
' Items that fail go into the retry dictionary through AddToRetryCollection. Later retry runs
' rebuild their item list from that dictionary through ProcessRetry. In a second retry, or when
' all errors are shown, whatever is left is reported as Failed or Attention and removed from the
' dictionary.
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

Partial Public Class CompAndSync

#Region "Private process methods"

    ''' <summary>
    ''' Replaces the caller's collection with a new one that holds the key of each pending retry
    ''' record, so a retry run works on exactly the objects that failed earlier.
    ''' </summary>
    Private Function ProcessRetry(ByRef colDifferences As Collection) As Boolean
        Dim bRetry As Boolean

        colDifferences = New Collection

        For Each strKey As String In g_oDicRetryChangingObjects.Keys
            colDifferences.Add(strKey)
        Next

        Return bRetry
    End Function

    Private Sub GetChildDependants()
        ' The current list is emptied before it is replaced, so any other holder of that same list
        ' object sees it empty, not stale.
        g_oUserSettings.DependantChildObjects.Clear()
        g_oUserSettings.DependantChildObjects = mvarAddDropChange.GetChildDependants()
    End Sub

    Private Sub DropAllViewsToBeUpdated(ByVal colDifferences As Collection)
        Dim StrSQL As String = String.Empty
        Dim sItem As String
        Dim colItems As New List(Of String)
        Dim arList As New List(Of String)
        Dim DoRepeat As Boolean = True

        ' When views are being encrypted, the pre-pass is skipped entirely.
        If g_oUserSettings.Task = Task.EncryptDatabase And g_oUserSettings.EncryptViews = True Then
            Exit Sub
            'No need to recreate all views if encrypting.
            'No need to recreate all views if syncing...no encrypted views will be updated - would not need to recreate the clear text ones.
        End If

        ' colItems holds the items still pending, and arList is a snapshot of it for each pass, so
        ' items can be removed from colItems while arList is being enumerated.
        For Each sItem In colDifferences
            colItems.Add(sItem)
        Next

        arList.AddRange(colItems)

        ' Passes repeat while a pass removes something and items remain. With A and B where A only
        ' succeeds after B, pass 1 removes B, and pass 2 removes A. A pass with no successes ends
        ' the loop, leaving those items unprocessed here.
        While DoRepeat
            DoRepeat = False
            For Each sItem In _
              arList
                Try
                    ' Exceptions are swallowed, so an item that throws is treated the same as one
                    ' that returns False and is tried again in the next pass.
                    If mvarAddDropChange.AddView(sItem, StrSQL, True, _
                      False, True, True) Then
                        colItems.Remove(sItem)
                        DoRepeat = colItems.Count > 0
                    End If
                Catch ex As Exception
                    'do nothing
                End Try
            Next

            If DoRepeat Then
                arList.Clear()
                arList.AddRange(colItems)
            End If
        End While
    End Sub

    Private Sub DropAllUDFsToBeUpdated(ByVal colDifferences As Collection)
        Dim StrSQL As String = String.Empty
        Dim DoRepeat As Boolean = True
        Dim sItem As String
        Dim colItems As New List(Of String)
        Dim arList As New List(Of String)

        ' Mirrors DropAllViewsToBeUpdated for functions: it is skipped when functions are being
        ' encrypted, and otherwise AddUDF is repeated over shrinking snapshots until nothing
        ' remains or a pass makes no progress.
        If g_oUserSettings.Task = Task.EncryptDatabase And g_oUserSettings.EncryptFunctions = True Then
            Exit Sub
            'No need to recreate all UDFs if encrypting.
            'No need to recreate all UDFs if syncing...no encrypted functions will be updated - would not need to recreate the clear text ones.
        End If

        For Each sItem In colDifferences
            colItems.Add(sItem)
        Next

        arList.AddRange(colItems)

        While DoRepeat
            DoRepeat = False
            For Each sItem In _
              arList
                Try
                    If mvarAddDropChange.AddUDF(sItem, StrSQL, True, True, True) Then
                        colItems.Remove(sItem)
                        DoRepeat = colItems.Count > 0
                    End If
                Catch ex As Exception
                    'do nothing
                End Try
            Next

            If DoRepeat Then
                arList.Clear()
                arList.AddRange(colItems)
            End If
        End While
    End Sub

    Private Sub ProcessDifferences(ByRef colDifferences As Collection, ByVal DBOperation As OperationType, ByRef SubProcessResult As ProcessStatus)
        Dim DoRepeat As Boolean
        Dim colChanged As Collection
        Dim colAttention As Collection
        Dim colEmpty As Collection = Nothing
        Dim sErrorMessage As String = String.Empty
        Dim iLoopCounter, iProgressCount, iTotalDifferences As Integer
        Dim ProcessingOperation As OperationType
        Dim RetryOp, SecondRetryOp As Boolean
        Dim ProcessStatus As ProcessStatus
        Dim sItem, sReportMessage As String
        Dim oRetryRecord As RetryRecord

        colChanged = New Collection
        colAttention = New Collection

        ' The total is taken before any removal, so progress events report against the original
        ' count.
        iTotalDifferences = colDifferences.Count

        FormatCollectionByRunningOrder(colDifferences, DBOperation)

        If DBOperation = OperationType.ViewsDiffer Or _
        DBOperation = OperationType.UDFsDiffer Then
            ' Child dependants are refreshed before the view or UDF pre-pass runs.
            GetChildDependants()
            If DBOperation = OperationType.ViewsDiffer Then
                Call DropAllViewsToBeUpdated(colDifferences)
            Else
                Call DropAllUDFsToBeUpdated(colDifferences)
            End If
        End If

        DoRepeat = True

        ' The outer loop repeats only if some item was removed during the pass and items remain.
        ' For example, with 3 items, pass 1 removes one and pass 2 removes none, so the loop stops
        ' with 2 left.
        While DoRepeat
            DoRepeat = False 'Not sure, so will find out.
            iLoopCounter = colDifferences.Count
            ' The walk runs from the last index down to the first, so Remove(iLoopCounter) never
            ' shifts an item that has not been visited yet in this pass.
            While iLoopCounter >= 1
                If g_oUserSettings.StopProcessing Then
                    ' Leaving here skips the order file and the final error reporting.
                    Exit Sub
                End If

                sItem = colDifferences(iLoopCounter)
                RetryOp = False
                SecondRetryOp = False
                ProcessingOperation = DBOperation
                If DBOperation = OperationType.RetryingChanges Then
                    RetryOp = True
                End If
                If DBOperation = OperationType.RetryingChanges2 Then
                    SecondRetryOp = True
                End If

                If RetryOp Or SecondRetryOp Then
                    ' In retry runs, the operation actually performed is the one stored when the
                    ' item first failed, not the retry operation type.
                    oRetryRecord = g_oDicRetryChangingObjects(sItem)
                    ProcessingOperation = oRetryRecord.ProcessType
                End If

                ProcessStatus = DoAction(ProcessingOperation, sItem, sErrorMessage, SecondRetryOp, RetryOp)

                If ProcessStatus = ProcessStatus.Succeeded Then
                    sReportMessage = GetReportMessage(ProcessingOperation, sItem)
                    If Not String.IsNullOrEmpty(sErrorMessage) Then
                        sReportMessage = sReportMessage & sErrorMessage
                    End If

                    iProgressCount += 1

                    If ProcessingOperation = OperationType.RenameColumns Then
                        ' Renamed columns are reformatted before reporting, and the reformatted
                        ' string is also used for the retry lookup and for colChanged.
                        sItem = FormatRenamingString(sItem)
                    End If

                    ReportCompAndSyncProgressAndRaiseEvent(ProcessingOperation, ProcessStatus.Succeeded, iProgressCount, _
                                iTotalDifferences, sReportMessage, Nothing, _
                                "", GetProcessName(DBOperation), sItem)
                    If g_oDicRetryChangingObjects.ContainsKey(sItem) Then
                        oRetryRecord = g_oDicRetryChangingObjects(sItem)
                        ' The retry record is dropped only if it belongs to the operation that
                        ' just succeeded, so a pending failure of another kind is kept.
                        If oRetryRecord.ProcessType = ProcessingOperation Then
                            g_oDicRetryChangingObjects.Remove(sItem)
                        End If
                    End If
                    colDifferences.Remove(iLoopCounter)
                    colChanged.Add(sItem)
                    If colDifferences.Count > 0 Then
                        DoRepeat = True
                    Else
                        DoRepeat = False
                    End If
                Else
                    ' Only in the second retry is an Attention result taken out of the pass. It is
                    ' counted as changed and kept aside for reporting, while any other failure
                    ' stays in colDifferences for the next pass.
                    If ProcessStatus = ProcessStatus.Attention And _
                       DBOperation = OperationType.RetryingChanges2 Then
                        colAttention.Add(sItem)
                        colDifferences.Remove(iLoopCounter)
                        colChanged.Add(sItem)
                        If colDifferences.Count > 0 Then DoRepeat = True
                    End If

                    ' Every unsuccessful result is recorded, including Attention items that were
                    ' just set aside, so the final report below finds a retry record for them.
                    AddToRetryCollection(sItem, sErrorMessage, ProcessingOperation, ProcessStatus)
                End If
                iLoopCounter -= 1
            End While

            ' The operation of dropping views may enable some previously eroneous scripts
            ' to run later. For example, if two previously erroneous drop view scripts are
            ' run in the wrong order, the second one will succeed on a subsequent run as the
            ' first will be deleted  - just to give you an example.
        End While

        For Each sItem In colAttention
            ' Attention items are put back so the reporting loop below covers them together with
            ' the items that still fail.
            colDifferences.Add(sItem)
        Next

        ' colChanged lists items in the order they were processed.
        Call WriteOutOrderByXML(colChanged, DBOperation)

        If DBOperation = OperationType.RetryingChanges2 Or mvarShowAllErrors Then

            ' Starts at Attention and becomes Failed as soon as any remaining record failed.
            ' SubProcessResult is set only when something is left to report.
            ProcessStatus = ProcessStatus.Attention
            For iLoopCounter = 1 To colDifferences.Count

                sItem = colDifferences(iLoopCounter)
                If g_oDicRetryChangingObjects.ContainsKey(sItem) Then

                    oRetryRecord = g_oDicRetryChangingObjects(sItem)

                    ' The last argument tells GetErrorMessage whether this record is a failure
                    ' rather than an Attention result.
                    sErrorMessage = GetErrorMessage(oRetryRecord.ProcessType, _
                                           sItem, oRetryRecord.Message, _
                                           oRetryRecord.OperationResult = ProcessStatus.Failed)

                    FormatMessagesCollection(colEmpty, sErrorMessage)

                    If oRetryRecord.OperationResult = ProcessStatus.Failed Then
                        ProcessStatus = ProcessStatus.Failed
                        ReportCompAndSyncProgressAndRaiseEvent(DBOperation, ProcessStatus.Failed, _
                            iLoopCounter, iTotalDifferences, CStr(colEmpty(1)), _
                            colEmpty, "", GetProcessName(DBOperation), sItem)
                    Else
                        ReportCompAndSyncProgressAndRaiseEvent(DBOperation, ProcessStatus.Attention, _
                            iLoopCounter, iTotalDifferences, CStr(colEmpty(1)), _
                            colEmpty, "", GetProcessName(DBOperation), sItem)

                    End If

                    ' Reported records are removed, so they do not carry into later runs.
                    g_oDicRetryChangingObjects.Remove(sItem)

                End If

            Next

            If colDifferences.Count > 0 Then
                SubProcessResult = ProcessStatus
            End If

        End If

    End Sub

    Public Sub AddToRetryCollection(ByVal FullObjectName As String, ByVal ErrorMessage As String, ByVal CurrentDBOperation As OperationType, ByVal OperationResult As ProcessStatus)
        Dim oRetryRecord As New RetryRecord

        ' An existing record keeps its original ProcessType. Only its result and message change,
        ' and only when the message is new or the result differs.
        If g_oDicRetryChangingObjects.ContainsKey(FullObjectName) Then

            oRetryRecord = g_oDicRetryChangingObjects(FullObjectName)
            If InStr(1, oRetryRecord.Message, ErrorMessage) = 0 _
            Or oRetryRecord.OperationResult <> OperationResult Then
                'Want to update the message.
                If oRetryRecord.OperationResult <> OperationResult Then
                    'Outcomes are different...overwrite the message
                    oRetryRecord.OperationResult = OperationResult
                    oRetryRecord.Message = ErrorMessage
                Else
                    'These are both the same
                    oRetryRecord.Message &= vbNewLine & ErrorMessage
                End If

                ' Writing the record back keeps the change even if RetryRecord is a value type.
                g_oDicRetryChangingObjects(FullObjectName) = oRetryRecord

            End If

        Else
            oRetryRecord.FullObjectName = FullObjectName
            oRetryRecord.Message = ErrorMessage
            oRetryRecord.ProcessType = CurrentDBOperation
            oRetryRecord.OperationResult = OperationResult
            g_oDicRetryChangingObjects.Add(oRetryRecord.FullObjectName, oRetryRecord)
        End If

    End Sub

    ''' <summary>
    ''' Forwards to the four-argument overload with True, which ProcessDifferences passes when a
    ''' record's result is Failed.
    ''' </summary>
    Public Function GetErrorMessage(ByVal optype As OperationType, ByVal ObjectOwnerName As String, ByVal sError As String) As String

        Dim sReturn As String = GetErrorMessage(optype, ObjectOwnerName, sError, True)

        Return sReturn

    End Function

#End Region

End Class
