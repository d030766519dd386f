' Reads column lists and per-table row counts for one side of the comparison, and runs the main
' compare-and-sync process. The lookup methods temporarily overwrite one set of connection fields
' in the shared g_oUserSettings with the other set, create a CompareDatabases object while the
' values are swapped, and restore them in a Finally block whether or not the call throws. Process
' checks the licence, writes a report header, sends the work to the delta, copy or general
' routine, and logs the full exception chain. Its Finally block then disconnects, closes the SQL
' writer, and rewrites a delta file that did not grow; that order matters.
Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports System.Reflection
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common

Partial Public Class CompAndSync

#Region " Public Methods "
    ''' <summary>
    ''' Copies every source connection field onto the matching target field before CompareDatabases
    ''' is created, so that object is built while the target fields hold source values. The settings
    ''' are restored before returning, even on failure.
    ''' </summary>
    Private Function GetDatabaseColumnListFromSource(schema As String, tblname As String) As List(Of String)
        'Get the list of columns.

        'Swap target settings with source settings temporarily.

        Dim SaveTargetServer As String = g_oUserSettings.ServerTarget
        ' These five saved values, with the server name above, are the complete target connection
        ' settings that the Finally block puts back.
        Dim SaveTargetDB As String = g_oUserSettings.dbTarget
        Dim SaveTargetUseNT As Boolean = g_oUserSettings.UseNTAuthenticationTarget
        Dim SaveTargetUID As String = g_oUserSettings.UIDTarget
        Dim SaveTargetPWD As String = g_oUserSettings.PWDTarget

        Dim oComp As CompareDatabases = Nothing
        ' Set only after the constructor returns, so a failed construction never reaches
        ' Disconnect while oComp is still Nothing.
        Dim connected As Boolean
        Dim msg As String = String.Empty
        Dim result As List(Of String)
        Try
            ' The swap must come before New CompareDatabases below; after the Finally block, other
            ' code sees the settings unchanged.
            g_oUserSettings.ServerTarget = g_oUserSettings.ServerSource
            g_oUserSettings.dbTarget = g_oUserSettings.dbSource
            g_oUserSettings.UseNTAuthenticationTarget = g_oUserSettings.UseNTAuthenticationSource
            g_oUserSettings.UIDTarget = g_oUserSettings.UIDSource
            g_oUserSettings.PWDTarget = g_oUserSettings.PWDSource

            oComp = New CompareDatabases()
            connected = True

            ' msg receives any message from GetColumnList. Only the column list leaves this
            ' method.
            result = oComp.GetColumnList(TSQL.Server.Source, schema, tblname, msg)

        Finally
            'Revert target settings
            g_oUserSettings.ServerTarget = SaveTargetServer
            g_oUserSettings.dbTarget = SaveTargetDB
            g_oUserSettings.UseNTAuthenticationTarget = SaveTargetUseNT
            g_oUserSettings.UIDTarget = SaveTargetUID
            ' Restoration runs before Disconnect, so the settings are back even if Disconnect
            ' throws.
            g_oUserSettings.PWDTarget = SaveTargetPWD
            'Can't disconnect now unless we are sure we're OK
            If connected Then
                ' The connection is released only after a successful construction, whether or not
                ' GetColumnList succeeded.
                oComp.Disconnect()
            End If
        End Try
        ' If the Try block throws, the exception passes through the Finally block and this line is
        ' never reached.
        Return result
    End Function

    ''' <summary>
    ''' Returns a collection of per table row counts of source database
    ''' </summary>
    ''' <returns>SortedDictionary where the key holds per table row counts
    ''' The key is the table name and the value is the number of rows. Schemas are reported as the first part of the table name split by a period.
    ''' </returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Function GetSourceRowCounts() As SortedDictionary(Of String, Long)

        'Swap target settings with source settings temporarily.

        Dim SaveTargetServer As String = g_oUserSettings.ServerTarget
        ' Same save, swap and restore pattern as the column lookup, applied to the target fields.
        Dim SaveTargetDB As String = g_oUserSettings.dbTarget
        Dim SaveTargetUseNT As Boolean = g_oUserSettings.UseNTAuthenticationTarget
        Dim SaveTargetUID As String = g_oUserSettings.UIDTarget
        Dim SaveTargetPWD As String = g_oUserSettings.PWDTarget

        Dim oComp As CompareDatabases = Nothing
        Dim connected As Boolean
        Try
            g_oUserSettings.ServerTarget = g_oUserSettings.ServerSource
            g_oUserSettings.dbTarget = g_oUserSettings.dbSource
            g_oUserSettings.UseNTAuthenticationTarget = g_oUserSettings.UseNTAuthenticationSource
            g_oUserSettings.UIDTarget = g_oUserSettings.UIDSource
            g_oUserSettings.PWDTarget = g_oUserSettings.PWDSource

            oComp = New CompareDatabases()
            connected = True

            ' Copying into a SortedDictionary orders the keys with the default string comparer.
            ' For example, counts returned for "dbo.B" and "dbo.A" come back as dbo.A first. The
            ' Finally block still runs after this Return has built the dictionary.
            Return New SortedDictionary(Of String, Long)(oComp.GetTableRowCounts(TSQL.Server.Source))


        Finally
            'Revert target settings
            g_oUserSettings.ServerTarget = SaveTargetServer
            g_oUserSettings.dbTarget = SaveTargetDB
            g_oUserSettings.UseNTAuthenticationTarget = SaveTargetUseNT
            g_oUserSettings.UIDTarget = SaveTargetUID
            g_oUserSettings.PWDTarget = SaveTargetPWD
            'Can't disconnect now unless we are sure we're OK
            If connected Then
                oComp.Disconnect()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns a collection of per table row counts of target database
    ''' </summary>
    ''' <returns>SortedDictionary where the key holds per table row counts
    ''' The key is the table name and the value is the number of rows. Schemas are reported as the first part of the table name split by a period.
    ''' </returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Function GetTargetRowCounts() As SortedDictionary(Of String, Long)

        'Swap source settings with target settings temporarily.

        Dim SaveTargetServer As String = g_oUserSettings.ServerSource
        ' This is the mirror case. These variables are named Target but hold the current source
        ' settings, because here the source fields are the ones overwritten with target values.
        Dim SaveTargetDB As String = g_oUserSettings.dbSource
        Dim SaveTargetUseNT As Boolean = g_oUserSettings.UseNTAuthenticationSource
        Dim SaveTargetUID As String = g_oUserSettings.UIDSource
        Dim SaveTargetPWD As String = g_oUserSettings.PWDSource

        Dim oComp As CompareDatabases = Nothing
        Dim connected As Boolean
        Try
            g_oUserSettings.ServerSource = g_oUserSettings.ServerTarget
            g_oUserSettings.dbSource = g_oUserSettings.dbTarget
            g_oUserSettings.UseNTAuthenticationSource = g_oUserSettings.UseNTAuthenticationTarget
            g_oUserSettings.UIDSource = g_oUserSettings.UIDTarget
            g_oUserSettings.PWDSource = g_oUserSettings.PWDTarget

            oComp = New CompareDatabases()
            connected = True

            ' After the swap, both source and target fields describe the target database when this
            ' object is constructed.
            Return New SortedDictionary(Of String, Long)(oComp.GetTableRowCounts(TSQL.Server.Target))

        Finally
            'Revert source settings
            g_oUserSettings.ServerSource = SaveTargetServer
            g_oUserSettings.dbSource = SaveTargetDB
            g_oUserSettings.UseNTAuthenticationSource = SaveTargetUseNT
            g_oUserSettings.UIDSource = SaveTargetUID
            g_oUserSettings.PWDSource = SaveTargetPWD
            'Can't disconnect now unless we are sure we're OK
            If connected Then
                ' As in the other lookups, this runs after the source settings have already been
                ' restored.
                oComp.Disconnect()
            End If
        End Try

    End Function

    Public Function Process() As ProcessStatus
        ' Stays False until the report header has been written. Errors are only written to the
        ' report once this has happened.
        Dim bsucc As Boolean
        ' The licence is checked before any file or connection work. Without it, a
        ' LicenseFeatureException is thrown and the Finally block below is never entered.
        If Not Global.Jalvaria.DBGhost.Features.Allowed.API Then
            Throw New Global.Jalvaria.DBGhost.Features.LicenseFeatureException("CompAndSyncAPI: There does not appear to be a licence for this API.")
        End If

        Try
            If Me.CreateRpt Then
                If Me.OverwriteReportFileIfExists Then
                    ' Tasks that build or encrypt a database keep an existing report file even
                    ' when overwriting is requested. Every other task deletes the file before the
                    ' header is written.
                    Select Case Me.Task
                        Case ProcessTasks.BuildDatabase, _
                        ProcessTasks.BuildDatabaseAndCompare, _
                        ProcessTasks.BuildDatabaseAndCompareAndSynchronize, _
                        ProcessTasks.EncryptDatabase, _
                        ProcessTasks.BuildDatabaseAndCompareAndCreateDelta, _
                        ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompare, _
                         ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndSynchronize, _
                         ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta
                            'No deletion
                        Case Else
                            If File.Exists(Me.ResolvedReportFileName) Then
                                File.Delete(Me.ResolvedReportFileName)
                            End If
                    End Select
                End If

                'Tell them who we are
                Dim DBGhostCompAndSyncName As AssemblyName = Assembly.GetExecutingAssembly().GetName()

                ReportMessage("**************** START COMPARE *****************")
                ' Records both the entry program's name and version and this library's version, so
                ' a report shows which builds produced it.
                ReportMessage("Running (" & FileUtils.GetSanitizedEntryAssemblyName().Name & ") version " & FileUtils.GetSanitizedEntryAssemblyName().Version.ToString)
                ReportMessage("Using   (" & DBGhostCompAndSyncName.Name & ") version " & DBGhostCompAndSyncName.Version.ToString)
                ReportMessage("")
                ' Names the target first and the source second, matching the direction of the
                ' comparison.
                ReportMessage("Comparing Databases [" & Me.ServerTarget & "].[" & Me.dbTarget & _
                    "] (the target) against [" & Me.ServerSource & "].[" & Me.dbSource & "] (the source)")
                ReportMessage("")

                If Not String.IsNullOrEmpty(Me.ObjectFilter) Then
                    ReportMessage("Using object name filter: " & Me.ObjectFilter)
                    ReportMessage("")
                End If
                If Not String.IsNullOrEmpty(DataTableFilter) Then
                    ReportMessage("Using data table name filter: " & Me.DataTableFilter)
                    ReportMessage("")
                End If
                bsucc = True
            End If

            Dim res As ProcessStatus

            ' The three delta tasks go to Process_DoWorkForDelta and copying goes to
            ' Process_DoWorkForDBCopy. Every other task needs SetProcessVariables and then
            ' ProcessInitialize before Process_DoWork, in that order.
            If Me.Task = ProcessTasks.BuildDatabaseAndCompareAndCreateDelta Or Me.Task = ProcessTasks.CompareAndCreateDelta Or Me.Task = ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta Then
                res = Me.Process_DoWorkForDelta
            ElseIf Me.Task = ProcessTasks.CopyDatabase Then
                res = Process_DoWorkForDBCopy()
            Else
                Me.SetProcessVariables()
                Me.ProcessInitialize()
                res = Me.Process_DoWork
            End If

            'Park the cursor
            ReportMessage("")
            ReportMessage(FileUtils.GetSanitizedEntryAssemblyName().Name & "  - process complete")
            ReportMessage("")

            Return res

        Catch ex As System.Exception
            'catch errors, for reporting purposes

            If bsucc Then
                ' Reporting errors are swallowed here, so a failure while logging cannot replace
                ' the original exception rethrown below.
                Try
                    ReportError("<ERROR>")
                    ReportError(ex.Message)
                    ReportError(ex.StackTrace)
                    Dim innerEx As Exception = ex
                    ' Walks the whole InnerException chain. An exception wrapped twice produces
                    ' three message and stack-trace pairs between the ERROR markers.
                    While (innerEx.InnerException IsNot Nothing)
                        innerEx = innerEx.InnerException
                        ReportError(innerEx.Message)
                        ReportError(innerEx.StackTrace)
                    End While
                    ReportError("</ERROR>")
                Catch
                End Try
            End If
            ' A bare Throw rethrows the original exception with its stack trace intact.
            Throw
        Finally
            ' Disconnects only when changes were to be made and the task is not one of the three
            ' delta tasks.
            If Me.ChangeSetting = DBOperation.MakeChanges AndAlso _
                (Not Me.Task = ProcessTasks.BuildDatabaseAndCompareAndCreateDelta And _
                Not Me.Task = ProcessTasks.CompareAndCreateDelta And _
                Not Me.Task = ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta) Then
                Me.Disconnect()
            End If
            ' The writer must be closed first so that buffered output is flushed before the next
            ' call measures the file's length.
            CloseSQLFile()
            CheckToSeeIfChangesWereMadeAndAlterDeltaFile()
        End Try
    End Function

    ''' <summary>
    ''' If the delta file's byte length still equals mvarSQLDeltaFileSize, the file is overwritten
    ''' with a single placeholder comment in the configured encoding. Equal length is this method's
    ''' only test for "no changes". Any error, such as a locked file, is ignored.
    ''' </summary>
    Private Sub CheckToSeeIfChangesWereMadeAndAlterDeltaFile()
        Try
            If Me.mvarAddDropChange IsNot Nothing AndAlso _
                Me.SQLCreate AndAlso _
                File.Exists(Me.ResolvedSQLCreateFile) AndAlso _
                File.ReadAllBytes(Me.ResolvedSQLCreateFile).Length = mvarSQLDeltaFileSize Then
                File.WriteAllText(Me.ResolvedSQLCreateFile, "/* No differences detected by DB Ghost */", Me.DeltaFileEncoding)
            End If
        Catch ex As Exception
            'sink
        End Try
    End Sub

    ''' <summary>
    ''' Close and then Dispose the delta writer. Exceptions are swallowed so the Finally block in
    ''' Process still goes on to check the delta file.
    ''' </summary>
    Private Sub CloseSQLFile()
        Try
            If Me.mvarAddDropChange IsNot Nothing AndAlso _
            Me.SQLCreate Then
                Me.mvarAddDropChange.SQLWriter.Close()
                Me.mvarAddDropChange.SQLWriter.Dispose()
            End If
        Catch ex As Exception
            'sink
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when checking for additional objects is enabled and tables or triggers are being
    ''' checked.
    ''' </summary>
    Private Sub FillExtraTablesDictionary()
        If g_oUserSettings.CheckSchemaForAdditionalObjects And (g_oUserSettings.CheckTables Or g_oUserSettings.CheckTriggers) Then
            Dim missingTables As New Microsoft.VisualBasic.Collection
            Dim tableName As String
            ' The dictionary's comparer follows the comparison's case sensitivity. In a
            ' case-insensitive comparison, "dbo.T" and "DBO.t" are one key.
            If Me.mvarCompareDatabases.ComparisonIsCaseSensitive Then
                Me.mvarCompareDatabases.ExtraTablesNeedToDropThingsFrom = New Dictionary(Of String, Boolean)
            Else
                Me.mvarCompareDatabases.ExtraTablesNeedToDropThingsFrom = New Dictionary(Of String, Boolean)(StringComparer.InvariantCultureIgnoreCase)
            End If
            ' The names are only walked when NoneMissing returns False. The False argument and
            ' db_Table select which of NoneMissing's cases this is.
            If Not mvarCompareDatabases.NoneMissing(missingTables, CompareDatabases.DatabaseObjectTypes.db_Table, False) Then

                ' A table is skipped only if it appears in the type dictionary as a history table
                ' in the source. Tables absent from that dictionary are always added. Add throws
                ' if two names are equal under the chosen comparer.
                For Each tableName In missingTables
                    'Only get stuff if table is NOT history
                    If Me.mvarCompareDatabases.TablesTypesInSourceAndTargetDictionary.ContainsKey(tableName) Then
                        Dim tableTypeInst As CompareDatabases.TableTypeInSourceAndTarget = Me.mvarCompareDatabases.TablesTypesInSourceAndTargetDictionary(tableName)
                        'Skip tables that are history tables in the source
                        If tableTypeInst.Source = CompareDatabases.TemporalType.History Then
                            'Do not process!
                            Continue For
                        End If
                    End If

                    'Anything else we are all interested in.
                    Me.mvarCompareDatabases.ExtraTablesNeedToDropThingsFrom.Add(tableName, False)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Wraps the single message in a one-item collection and reports it with Attention status and a
    ''' progress of 1 of 1.
    ''' </summary>
    Private Sub HandleSQLAzureMessages(ByVal op As OperationType, ByVal msg As String)
        Dim formattedMsgs As New Microsoft.VisualBasic.Collection
        formattedMsgs.Add(msg)
        Me.ReportCompAndSyncProgressAndRaiseEvent(op, ProcessStatus.Attention, 1, 1, msg, _
                                           formattedMsgs, String.Empty, _
                                           Me.GetProcessName(op), msg)

    End Sub

#End Region

End Class
