' Two private checks decide whether a table may be rebuilt. One queries the target server's
' catalog to find whether any computed column of a table depends on a given column. The other uses
' user settings and the schema comparison to permit a rebuild. Neither calls the other here.
Option Strict Off
Option Explicit On

Partial Friend Class AddDropOrChange

    Private Function ColumnHasComputedColumnDependant(ByVal Schema As String, ByVal TableName As String, ByVal ColumnName As String) As Boolean

        Dim oRs As SqlClient.SqlDataReader = Nothing
        Try
            ' Targets of version 8 or below skip the query and report no dependant.
            If g_oTSQL.TargetServerVersion <= 8 Then
                ColumnHasComputedColumnDependant = False
                Exit Function
            End If

            Dim sError As String = String.Empty
            Dim sSQL As String
            ' Single quotes are doubled so the names can sit inside the query's quoted literals;
            ' for example, O'Brien becomes O''Brien.
            Dim sSchema As String = Replace(Schema, "'", "''")
            Dim sTableName As String = Replace(TableName, "'", "''")
            Dim sColumnName As String = Replace(ColumnName, "'", "''")
            ' Azure reads sys.sql_expression_dependencies keyed by referencing id and minor id,
            ' while other editions read sys.sql_dependencies keyed by object_id and column_id.
            ' Both queries return a single row holding 1 or 0.
            If g_oTSQL.TargetServerEdition = TSQL.ServerEdition.SQLAzure Then
                sSQL = "if exists(select sc2.name from sys.sql_expression_dependencies sd join " & _
                    "sys.columns sc1 on sc1.[object_id]=sd.[referencing_id] and " & _
                    "sd.referenced_minor_id=sc1.column_id join sys.columns sc2 on " & _
                    "sc2.[object_id]=sd.[referencing_id] and sd.referencing_minor_id=" & _
                    "sc2.column_id where " & _
                    "sd.[referencing_id]=object_id('[" & sSchema & "].[" & sTableName & _
                    "]') and sc1.name=N'" & sColumnName & "' and sd.referencing_class=1) select 1 " & _
                    "else select 0"
            Else
                sSQL = "if exists(select sc2.name from sys.sql_dependencies sd join sys.columns " & _
                    "sc1 on sc1.[object_id]=sd.[object_id] and sd.referenced_minor_id=sc1.column_id " & _
                    "join sys.columns sc2 on sc2.[object_id]=sd.[object_id] and " & _
                    "sd.column_id=sc2.column_id where " & _
                    "sd.[object_id]=object_id('[" & sSchema & "].[" & sTableName & "]') and " & _
                    "sc1.name=N'" & sColumnName & "' and sd.class=1) select 1 else select 0"
            End If

            ' A failed execution throws with the returned error text, and the Finally block still
            ' closes any open reader.
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sError, oRs) Then
                Throw New Exception(sError)
            End If
            ' The if-exists query yields exactly one row, so the result of Read is not checked.
            oRs.Read()
            ColumnHasComputedColumnDependant = CBool(oRs(0))
        Finally
            If oRs IsNot Nothing AndAlso Not oRs.IsClosed Then
                oRs.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' The result stays False unless a branch sets it to True.
    ''' </summary>
    Private Function TableCanBeRebuilt(ByVal Schema As String, ByVal TableName As String) As Boolean

        If g_oUserSettings.CheckSchemaForMissingObjects Then
            If g_oUserSettings.UpdateDBAutomatically Then
                TableCanBeRebuilt = True
            Else
                Dim sObject As String
                ' The name is bracketed but not escaped, and it must match the form stored in
                ' TablesThatCanBeRebuilt.
                sObject = "[" & Schema & "].[" & TableName & "]"
                If g_oUserSettings.TablesThatCanBeRebuilt.Contains(sObject) Then
                    Dim MissingColumns As New Collection
                    ' MissingColumns is passed to NoColumnsMissing and is not read afterwards.
                    If g_oCompareDBs.NoColumnsMissing(MissingColumns, True, sObject) Then
                        TableCanBeRebuilt = True
                    End If
                End If
            End If
        End If
    End Function

End Class
