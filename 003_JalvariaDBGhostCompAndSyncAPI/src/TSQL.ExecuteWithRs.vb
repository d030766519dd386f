Partial Friend Class TSQL

    ''' <summary>
    ''' ExecuteWithRs for SQL whose values travel as parameters (@n0, @n1, ...). The parameters are put
    ''' on the command the four-argument overload then runs, in the same session, and are taken off
    ''' again once the reader is open.
    ''' </summary>
    Friend Function ExecuteWithRs(ByVal Server As Server, ByVal SQL As String, ByRef ErrorMessage As String, ByRef rs As SqlClient.SqlDataReader, ByVal Values() As SqlClient.SqlParameter) As Boolean
        Dim cmd As SqlClient.SqlCommand
        Try
            ' The connection is checked first, because a closed one gets a new command.
            If Server = TSQL.Server.Target Then
                CheckConnectionAndDatabase(mvarTargetSqlConnection, mvarTargetCmd, g_oUserSettings.dbTarget, Server)
                cmd = mvarTargetCmd
            Else
                CheckConnectionAndDatabase(mvarSourceSqlConnection, mvarSourceCmd, g_oUserSettings.dbSource, Server)
                cmd = mvarSourceCmd
            End If
        Catch ex As Exception
            ErrorMessage = ex.Message
            Return False
        End Try
        cmd.Parameters.AddRange(Values)
        Try
            Return ExecuteWithRs(Server, SQL, ErrorMessage, rs)
        Finally
            cmd.Parameters.Clear()
        End Try
    End Function

End Class
