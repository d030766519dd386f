' Finds objects on the target server that depend on a table about to be altered, so that they can
' be dropped first and re-created afterwards. GetRelatedViewsAndUDFsToDrop gathers schema-bound
' views and functions, appends a guarded DROP statement for each to the caller's statement list,
' and records a RetryRecord marked Failed with a matching create operation.
' AddDroppedRelatedObjects later walks those records and re-creates each object; any that cannot
' be created go into the shared g_oDicRetryChangingObjects dictionary, keyed by full name. The
' dependency lookups throw instead of returning when a dependent object cannot be re-created from
' the source, so the caller receives an exception rather than a list.
Partial Friend Class AddDropOrChange

    ''' <summary>
    ''' Gets all user defined functions that are schema bound and related to the given table.
    ''' </summary>
    ''' <param name="Schema">The schema for the target table.</param>
    ''' <param name="TableName">The name of the table to get the related user defined functions for.</param>
    ''' <returns>A list of found user defined functions if successful, otherwise an exception will be thrown.</returns>
    Private Function GetRelatedSchemaBoundFunctions(ByVal Schema As String, ByVal TableName As String) As List(Of String())
        Dim l_oReturn As New List(Of String())
        Dim l_sDependencySQL As String
        Dim l_sDescription As String
        Dim l_oDR As Data.SqlClient.SqlDataReader = Nothing
        ' Holds the schema at index 0 and the name at index 1; the one buffer is reused for every
        ' row.
        Dim stack(1) As String
        Dim l_sTSQL As String
        Dim l_bAddError As Boolean

        Try
            l_sDescription = String.Empty
            ' Versions above 8 query the sys catalog views; the others fall back to sysobjects and
            ' sysdepends.
            If g_oTSQL.TargetServerVersion > 8 Then
                ' Azure uses sys.sql_expression_dependencies, which links through referencing_id
                ' and referenced_id instead of object_id and referenced_major_id.
                If g_oTSQL.TargetServerEdition = TSQL.ServerEdition.SQLAzure Then
                    ' Single quotes are doubled for the string literal and the names are bracketed
                    ' for object_id, e.g. schema dbo and table O'Brien give
                    ' object_id('[dbo].[O''Brien]').
                    l_sDependencySQL = "select distinct schema_name(so.[schema_id]),so.[name] from sys.objects so join sys.sql_expression_dependencies sd on sd.[referencing_id]=so.[object_id] where so.[type] in ('AF','FN','FS','FT','IF','TF') and objectproperty(so.[object_id],'IsSchemaBound')=1 and sd.referenced_id=object_id('[" + Replace(Schema, "'", "''") + "].[" + Replace(TableName, "'", "''") + "]')"
                Else
                    l_sDependencySQL = "select distinct schema_name(so.[schema_id]),so.[name] from sys.objects so join sys.sql_dependencies sd on sd.[object_id]=so.[object_id] where so.[type] in ('AF','FN','FS','FT','IF','TF') and objectproperty(so.[object_id],'IsSchemaBound')=1 and sd.referenced_major_id=object_id('[" + Replace(Schema, "'", "''") + "].[" + Replace(TableName, "'", "''") + "]')"
                End If
            Else
                ' user_name(uid) supplies the owner, which serves as the schema on these older
                ' versions.
                l_sDependencySQL = "select distinct user_name(so.uid),so.name from sysobjects so join sysdepends sd on sd.id=so.id where so.[xtype] in ('AF','FN','FS','FT','IF','TF') and objectproperty(so.id,'IsSchemaBound')=1 and sd.depid=object_id('[" + Replace(Schema, "'", "''") + "].[" + Replace(TableName, "'", "''") + "]')"
            End If

            ' When the query fails, the description filled in by ExecuteWithRs becomes the
            ' exception message.
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, l_sDependencySQL, l_sDescription, l_oDR) Then
                Do While l_oDR.Read
                    stack(0) = CType(l_oDR.Item(0), String)
                    stack(1) = CType(l_oDR.Item(1), String)
                    ' The clone is required because stack is overwritten on the next row; without
                    ' it every entry would be the same array holding the last row.
                    l_oReturn.Add(CType(stack.Clone, String()))
                Loop
                l_oDR.Close()
            Else
                Throw New Exception(l_sDescription)
            End If
            ' A function passes only when both settings are on and it exists unencrypted in the
            ' source; the first one that fails ends the loop with an exception.
            For Each stack In l_oReturn
                l_sTSQL = "[" + stack(0) + "].[" + stack(1) + "]"
                l_bAddError = True
                ' And and AndAlso share precedence and bind left to right, so the source lookup
                ' runs only when both settings are True.
                If g_oUserSettings.CheckUserDefinedFunctions And g_oUserSettings.CheckSchemaForMissingObjects AndAlso _
                ObjectExistsInSourceAndIsNotEncrypted(stack(0), stack(1)) Then
                    l_bAddError = False
                End If
                If l_bAddError Then
                    l_sTSQL = "Change cannot be made due to a dependency on the user defined function " + l_sTSQL + "."
                    Throw New Exception(l_sTSQL)
                End If
            Next
        Finally
            ' Closes the reader when an exception left it open partway through reading.
            If (l_oDR IsNot Nothing AndAlso l_oDR.IsClosed = False) Then
                l_oDR.Close()
            End If
        End Try
        ' Each element is a two-item array of schema and name; the list is empty when nothing
        ' depends on the table.
        Return l_oReturn
    End Function
    ''' <summary>
    ''' Gets all triggers that are related to the given table.
    ''' </summary>
    ''' <param name="Schema">The schema for the target table.</param>
    ''' <param name="TableName">The name of the table to get the related triggers for.</param>
    ''' <returns>A list of found triggers if successful, otherwise an exception will be thrown.</returns>
    Private Function GetRelatedTriggers(ByVal Schema As String, ByVal TableName As String) As List(Of String())
        Dim l_oReturn As New List(Of String())
        Dim l_sDependencySQL As String
        Dim l_sDescription As String
        Dim l_oDR As Data.SqlClient.SqlDataReader = Nothing
        Dim stack(1) As String
        Dim l_sTSQL As String
        Dim l_bAddError As Boolean

        Try
            l_sDescription = String.Empty
            If g_oTSQL.TargetServerVersion > 8 Then
                ' Triggers are matched by their parent table rather than through a dependency
                ' view.
                l_sDependencySQL = "select schema_name([schema_id]),name from sys.objects where type='TR' and parent_object_id=object_id('[" + Replace(Schema, "'", "''") + "].[" + Replace(TableName, "'", "''") + "]')"
            Else
                l_sDependencySQL = "select user_name(uid),name from sysobjects where type='TR' and parent_obj=object_id('[" + Replace(Schema, "'", "''") + "].[" + Replace(TableName, "'", "''") + "]')"
            End If

            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, l_sDependencySQL, l_sDescription, l_oDR) Then
                Do While l_oDR.Read
                    stack(0) = CType(l_oDR.Item(0), String)
                    stack(1) = CType(l_oDR.Item(1), String)
                    l_oReturn.Add(CType(stack.Clone, String()))
                Loop
                l_oDR.Close()
            Else
                Throw New Exception(l_sDescription)
            End If
            For Each stack In l_oReturn
                l_sTSQL = "[" + stack(0) + "].[" + stack(1) + "]"
                l_bAddError = True
                ' Unlike functions, a trigger only has to exist on the source server; encryption
                ' is not checked.
                If g_oUserSettings.CheckTriggers And g_oUserSettings.CheckSchemaForMissingObjects AndAlso _
                ObjectExists(TSQL.Server.Source, stack(0), stack(1), ObjectExistsType.Trigger) Then
                    l_bAddError = False
                End If
                If l_bAddError Then
                    l_sTSQL = "Column cannot be changed due to a dependency on the trigger " + l_sTSQL + "."
                    Throw New Exception(l_sTSQL)
                End If
            Next
        Finally
            If (l_oDR IsNot Nothing AndAlso l_oDR.IsClosed = False) Then
                l_oDR.Close()
            End If
        End Try
        Return l_oReturn
    End Function
    ''' <summary>
    ''' Appends to Statements and retryitems without clearing them, so records from several tables
    ''' can build up in the same lists.
    ''' </summary>
    Private Sub GetRelatedViewsAndUDFsToDrop(ByVal Schema As String, ByVal TableName As String, ByRef Statements As List(Of String), ByRef retryitems As List(Of CompAndSync.RetryRecord))
        Dim r As CompAndSync.RetryRecord
        Dim lsFullName As String
        Dim lsQuotedName As String
        Dim asDependency() As String
        ' Views are handled before functions; if a lookup throws, the statements already appended
        ' stay in the list.
        For Each asDependency In GetRelatedSchemaBoundViews(Schema, TableName)
            lsFullName = "[" + asDependency(0) + "].[" + asDependency(1) + "]"
            ' lsFullName is used in messages and as the retry key, while lsQuotedName, built by
            ' BracketIdentifier, is what goes into the SQL.
            lsQuotedName = BracketIdentifier(asDependency(0)) + "." + BracketIdentifier(asDependency(1))
            ' The OBJECTPROPERTY guard turns the drop into a no-op when the object is no longer a
            ' view at run time.
            Statements.Add("IF OBJECTPROPERTY(OBJECT_ID('" + Replace(lsQuotedName, "'", "''") + "'),'IsView')=1 DROP VIEW " + lsQuotedName)
            r.FullObjectName = lsFullName
            ' Failed marks the object as still needing re-creation until AddDroppedRelatedObjects
            ' succeeds with it.
            r.OperationResult = CompAndSync.ProcessStatus.Failed
            r.Message = "The view " + lsFullName + " has to be re-created as it has been dropped due to the dependence on the table [" + Schema + "].[" + TableName + "] where the table required updating."
            r.ProcessType = CompAndSync.OperationType.ViewCreate
            retryitems.Add(r)
        Next
        For Each asDependency In GetRelatedSchemaBoundFunctions(Schema, TableName)
            lsFullName = "[" + asDependency(0) + "].[" + asDependency(1) + "]"
            lsQuotedName = BracketIdentifier(asDependency(0)) + "." + BracketIdentifier(asDependency(1))
            ' The guard repeats the function type list from the lookup, so the drop runs only if
            ' the object is still a function.
            Statements.Add("IF EXISTS(SELECT 1 FROM sysobjects WHERE [id]=object_id('" + Replace(lsQuotedName, "'", "''") + "')AND [type] IN ('AF','FN','FS','FT','IF','TF')) DROP FUNCTION " + lsQuotedName)
            r.FullObjectName = lsFullName
            r.OperationResult = CompAndSync.ProcessStatus.Failed
            r.Message = "The user defined function " + lsFullName + " has to be re-created as it has been dropped due to the dependence on the table [" + Schema + "].[" + TableName + "] where the table required updating."
            r.ProcessType = CompAndSync.OperationType.UDFCreate
            retryitems.Add(r)
        Next
    End Sub
    ''' <summary>
    ''' Re-creates the objects recorded by GetRelatedViewsAndUDFsToDrop, and by any other caller,
    ''' once the table change is done; this call order matters, since the objects cannot be
    ''' re-created from these records before their drop statements have been collected.
    ''' </summary>
    Private Sub AddDroppedRelatedObjects(ByVal retryitems As List(Of CompAndSync.RetryRecord))
        Dim l_sDescription As String = String.Empty
        Dim l_bDone As Boolean
        For Each r As CompAndSync.RetryRecord In retryitems
            l_bDone = False
            ' Any process type other than these three leaves l_bDone False and so goes straight to
            ' the retry dictionary.
            If r.ProcessType = CompAndSync.OperationType.ViewCreate Then
                l_bDone = AddView(r.FullObjectName, l_sDescription, False, False, False, True)
            ElseIf r.ProcessType = CompAndSync.OperationType.UDFCreate Then
                l_bDone = AddUDF(r.FullObjectName, l_sDescription, False, False, True)
            ElseIf r.ProcessType = CompAndSync.OperationType.TriggerCreate Then
                l_bDone = AddTrigger(r.FullObjectName, l_sDescription)
            End If
            ' The ContainsKey check keeps Add from throwing on a duplicate key; the first record
            ' stored for a name is the one kept.
            If l_bDone = False AndAlso g_oDicRetryChangingObjects.ContainsKey(r.FullObjectName) = False Then
                g_oDicRetryChangingObjects.Add(r.FullObjectName, r)
            End If
        Next
    End Sub
End Class
