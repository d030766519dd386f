Imports Jalvaria.DBGhost.Common
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Holds one connection and one reusable command each for a source and a target SQL Server, and
''' runs every statement through one of those pairs. Most Execute methods report failure as a
''' Boolean plus a message, while ExecuteWithRsThrowingAnyErrors throws instead. The constructors
''' connect through MakeConnection, which builds the connection string from g_oUserSettings, tries
''' an encrypted connection and then an unencrypted one, and stores the first working string for
''' each server. Before each query, CheckConnectionAndDatabase uses that stored string to rebuild a
''' closed connection and switches back to the expected database. ExecuteBulkCopy loads a query
''' result into memory, writes it into a target table and forwards progress through BCP_Progress.
''' </summary>
Friend Class TSQL
    Private mvarSourceSqlConnection As SqlConnection
    Private mvarSourceCmd As SqlCommand
    ''' <summary>
    ''' WithEvents so g_cnTarget_InfoMessage collects the target's info messages; the source
    ''' connection has no such handler.
    ''' </summary>
    Private WithEvents mvarTargetSqlConnection As SqlConnection
    Private mvarTargetCmd As SqlCommand
    Private mvarGetInfoMessages As Boolean
    Private mvarInfoMessage As String
    ''' <summary>
    ''' Major version taken from the text before the first dot of ServerVersion, or 1000 once the
    ''' edition query marks the server as SQLAzure; it stays 0 for a server the constructor did not
    ''' connect.
    ''' </summary>
    Private mvarSourceServerVersion As Integer
    Private mvarTargetServerVersion As Integer
    Private mvarTargetServerEdition As ServerEdition = ServerEdition.NotApplicable
    Private mvarSourceServerEdition As ServerEdition = ServerEdition.NotApplicable
    ''' <summary>
    ''' One string per Server, added by MakeConnection only the first time that key connects, and
    ''' read by CheckConnectionAndDatabase to reopen a closed connection.
    ''' </summary>
    Private mvarConnectionStrings As New Generic.Dictionary(Of Server, String)
    ''' <summary>
    ''' While False, every query first returns the connection to the database from g_oUserSettings.
    ''' While True, the connection stays in whatever database earlier statements switched to.
    ''' </summary>
    Private mvarDatabaseCanChange As Boolean
    ''' <summary>
    ''' Applied only by ExecuteNonQuery; readers and datasets keep the timeout of 0 set in
    ''' TestConnection.
    ''' </summary>
    Private mvarCommandTimeout As Integer = 0
    Private mvarHasSQLTimedOut As Boolean
    ''' <summary>
    ''' Holds the running bulk copy so its SqlRowsCopied event can be forwarded as BCP_Progress.
    ''' </summary>
    Private WithEvents mvarBCP As SqlBulkCopy
    Friend Event BCP_Progress(ByVal Rows As Long)

    Public Enum Server
        Target = 1
        Source = 2
    End Enum
    Friend ReadOnly Property TargetConnectionState() As ConnectionState
        Get
            If mvarTargetSqlConnection IsNot Nothing Then
                Return mvarTargetSqlConnection.State
            Else
                Return ConnectionState.Closed
            End If
        End Get
    End Property
    Friend ReadOnly Property SourceConnectionState() As ConnectionState
        Get
            If mvarSourceSqlConnection IsNot Nothing Then
                Return mvarSourceSqlConnection.State
            Else
                Return ConnectionState.Closed
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns an open reader on the shared command. The connection strings built here do not
    ''' enable MARS, so the caller must close the reader before another command runs on the same
    ''' connection.
    ''' </summary>
    Private Function GetRs(ByRef SQL As String, _
    ByRef cn As SqlConnection, _
    ByRef cmd As SqlCommand, _
    ByVal Database As String, _
    ByVal ServerRef As Server) As SqlDataReader
        ' Passed ByRef, so a connection and command rebuilt after a drop replace the caller's
        ' fields, not just local copies.
        CheckConnectionAndDatabase(cn, cmd, Database, ServerRef)
        If cmd Is Nothing Then
            Throw New Exception("cmd is Nothing.")
        End If
        cmd.CommandText = SQL
        Return cmd.ExecuteReader()
    End Function
    ''' <summary>
    ''' A regular server switches the open connection in place. SQLAzure gets a fresh connection
    ''' opened straight into dbname with the same user settings, which also replaces the command.
    ''' </summary>
    Friend Sub ChangeDatabaseConnection(ByVal server As TSQL.Server, ByVal dbname As String)
        If server = TSQL.Server.Source Then
            'During a DB update it is not possible to change database on SQL Azure
            If SourceServerEdition = TSQL.ServerEdition.SQLAzure Then
                DisconnectSource()
                mvarSourceSqlConnection = New SqlConnection
                With g_oUserSettings
                    Me.MakeConnection(.ServerSource, .UseNTAuthenticationSource, .UIDSource, .PWDSource, dbname, mvarSourceSqlConnection, mvarSourceCmd, TSQL.Server.Source)
                End With
            Else
                mvarSourceSqlConnection.ChangeDatabase(dbname)
            End If
        Else
            'During a DB update it is not possible to change database on SQL Azure
            If TargetServerEdition = TSQL.ServerEdition.SQLAzure Then
                DisconnectTarget()
                mvarTargetSqlConnection = New SqlConnection
                With g_oUserSettings
                    Me.MakeConnection(.ServerTarget, .UseNTAuthenticationTarget, .UIDTarget, .PWDTarget, dbname, mvarTargetSqlConnection, mvarTargetCmd, TSQL.Server.Target)
                End With
            Else
                mvarTargetSqlConnection.ChangeDatabase(dbname)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills a DataSet with every result set the batch returns and leaves the connection open for
    ''' the next call.
    ''' </summary>
    Private Function GetDs(ByRef SQL As String, _
ByRef cn As SqlConnection, _
ByRef cmd As SqlCommand, _
ByVal Database As String, _
ByVal ServerRef As Server) As DataSet
        CheckConnectionAndDatabase(cn, cmd, Database, ServerRef)
        cmd.CommandText = SQL
        Dim da As New SqlDataAdapter(cmd)
        Dim ds As New DataSet
        da.Fill(ds)
        da.Dispose()
        Return ds
    End Function

    ''' <summary>
    ''' On failure the ByRef ds is disposed if it is not Nothing, which includes a DataSet the
    ''' caller passed in.
    ''' </summary>
    Friend Function ExecuteWithDataSet(ByVal Server As Server, ByRef SQL As String, ByRef ErrorMessage As String, ByRef ds As DataSet) As Boolean
        Dim ret As Boolean = True
        Try
            ErrorMessage = String.Empty
            If Server = Server.Target Then
                ds = Me.GetDs(SQL, mvarTargetSqlConnection, mvarTargetCmd, g_oUserSettings.dbTarget, Server)
            Else
                ds = Me.GetDs(SQL, mvarSourceSqlConnection, mvarSourceCmd, g_oUserSettings.dbSource, Server)
            End If
        Catch sqe As SqlException
            ErrorMessage = GetErrorMessageFromSQLException(sqe)
            ret = False
            If ds IsNot Nothing Then
                ds.Dispose()
            End If

        Catch ex As Exception
            ErrorMessage = ex.Message
            ret = False
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' On success rs is left open for the caller to read and close; on failure it is closed and the
    ''' message carries the SQL text.
    ''' </summary>
    Friend Function ExecuteWithRs(ByVal Server As Server, ByRef SQL As String, ByRef ErrorMessage As String, ByRef rs As SqlDataReader) As Boolean
        Dim ret As Boolean = True
        Try
            ErrorMessage = String.Empty
            If Server = Server.Target Then
                rs = Me.GetRs(SQL, mvarTargetSqlConnection, mvarTargetCmd, g_oUserSettings.dbTarget, Server)
            Else
                rs = Me.GetRs(SQL, mvarSourceSqlConnection, mvarSourceCmd, g_oUserSettings.dbSource, Server)
            End If
        Catch sqe As SqlException
            ErrorMessage = GetErrorMessageFromSQLException(sqe) & "SQL:" & System.Environment.NewLine
            ' Long SQL is cut to keep the message readable: a 1005-character statement is shown
            ' whole, while a 1500-character one shows its first 1000 characters followed by "...".
            If SQL.Length > 1010 Then
                ErrorMessage &= Left(SQL, 1000) & "..."
            Else
                ErrorMessage &= SQL
            End If

            ret = False
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then
                rs.Close()
            End If
        Catch ex As Exception
            ErrorMessage = ex.Message
            ret = False
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then
                rs.Close()
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' A SqlException is rethrown as a plain Exception whose message adds the SQL text. An
    ''' exception thrown inside a Catch block is not caught by the next Catch, so that wrapped
    ''' exception leaves the method. Any other exception is rethrown as it is.
    ''' </summary>
    Friend Sub ExecuteWithRsThrowingAnyErrors(ByVal Server As Server, ByRef SQL As String, ByRef rs As SqlDataReader)
        Try
            If Server = Server.Target Then
                rs = Me.GetRs(SQL, mvarTargetSqlConnection, mvarTargetCmd, g_oUserSettings.dbTarget, Server)
            Else
                rs = Me.GetRs(SQL, mvarSourceSqlConnection, mvarSourceCmd, g_oUserSettings.dbSource, Server)
            End If
        Catch sqe As SqlException
            Dim ErrorMessage As String = GetErrorMessageFromSQLException(sqe) & "SQL:" & System.Environment.NewLine
            If SQL.Length > 1010 Then
                ErrorMessage &= Left(SQL, 1000) & "..."
            Else
                ErrorMessage &= SQL
            End If

            If rs IsNot Nothing AndAlso Not rs.IsClosed Then
                rs.Close()
            End If
            Throw New Exception(ErrorMessage)
        Catch ex As Exception
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then
                rs.Close()
            End If
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' The query runs on DataFromServer, and its whole result is read into memory before anything
    ''' is written. The rows always go to the target connection, so source and target can be the
    ''' same server.
    ''' </summary>
    Friend Function ExecuteBulkCopy(ByRef ErrorMessage As String, _
                                    ByRef SQL As String, _
                                    ByVal DestinationTableName As String, _
                                    ByVal DeleteBeforeInsert As Boolean, _
                                    ByVal DataFromServer As Server) As Boolean
        Dim ret As Boolean = True
        Dim bcp As SqlBulkCopy = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim OpenTrx As SqlTransaction = Nothing

        Try
            ErrorMessage = String.Empty
            If DataFromServer = Server.Source Then
                ds = Me.GetDs(SQL, mvarSourceSqlConnection, mvarSourceCmd, g_oUserSettings.dbSource, DataFromServer)
            Else
                ds = Me.GetDs(SQL, mvarTargetSqlConnection, mvarTargetCmd, g_oUserSettings.dbTarget, DataFromServer)
            End If
            ' Only the first result set is copied; later ones from the same batch are ignored.
            dt = ds.Tables(0)

            ' Each flag is added exactly once and the flags are distinct bits, so += gives the
            ' same value as Or.
            Dim options As SqlBulkCopyOptions = SqlBulkCopyOptions.KeepIdentity
            options += SqlBulkCopyOptions.CheckConstraints
            options += SqlBulkCopyOptions.KeepNulls
            options += SqlBulkCopyOptions.TableLock

            If DeleteBeforeInsert Then
                ' The transaction is set on the shared target command so the delete run by
                ' ExecuteNoRs joins it, and the same transaction is handed to SqlBulkCopy below.
                ' As a result, the delete and the insert commit or roll back together.
                OpenTrx = mvarTargetSqlConnection.BeginTransaction
                mvarTargetCmd.Transaction = OpenTrx
                ' On a SqlException, ExecuteNoRs itself rolls back any open transaction and
                ' returns False, which skips the copy and leads to the rollback in Finally.
                ret = Me.ExecuteNoRs(TSQL.Server.Target, "delete " & DestinationTableName, ErrorMessage)
            Else
                ' Without the delete, each batch commits on its own. SqlBulkCopy rejects
                ' UseInternalTransaction together with an external transaction, which is why the
                ' flag is only added here.
                options += SqlBulkCopyOptions.UseInternalTransaction
            End If

            If ret Then
                bcp = New SqlBulkCopy(mvarTargetSqlConnection, options, OpenTrx)
                mvarBCP = bcp
                bcp.DestinationTableName = DestinationTableName
                ' With BatchSize 1000 and NotifyAfter set to the same value, BCP_Progress fires
                ' after 1000, 2000, 3000 rows and so on. A timeout of 0 lets the copy run without
                ' a time limit.
                bcp.BatchSize = 1000
                bcp.BulkCopyTimeout = 0

                ' Columns are mapped by name, so every result column must exist under the same
                ' name in the destination table, in any order.
                For I As Integer = 0 To dt.Columns.Count - 1
                    bcp.ColumnMappings.Add(dt.Columns(I).ColumnName, dt.Columns(I).ColumnName)
                Next

                bcp.NotifyAfter = bcp.BatchSize
                bcp.WriteToServer(dt)

                If DeleteBeforeInsert Then
                    OpenTrx.Commit()
                End If
            End If

        Catch sqe As SqlException
            ErrorMessage = GetErrorMessageFromSQLException(sqe)
            ret = False
        Catch ex As Exception
            ErrorMessage = ex.Message
            ret = False
        Finally
            ' The rollback is wrapped because the transaction may already have been rolled back by
            ' ExecuteNoRs or ended by the failed copy.
            If DeleteBeforeInsert AndAlso Not ret Then
                Try
                    OpenTrx.Rollback()
                Catch exRollback As Exception
                End Try
            End If

            If bcp IsNot Nothing Then
                bcp.Close()
                bcp = Nothing
            End If
            If dt IsNot Nothing Then
                dt.Dispose()
            End If
            If ds IsNot Nothing Then
                ds.Dispose()
            End If

            If OpenTrx IsNot Nothing Then
                OpenTrx.Dispose()
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Throws if the connection is Nothing, or if it is closed and the command is Nothing. A closed
    ''' connection is cleared from the pool and replaced, and its command is recreated by
    ''' TestConnection from the string stored for ServerRef.
    ''' </summary>
    Private Sub CheckConnectionAndDatabase(ByRef cn As SqlConnection, ByRef cmd As SqlCommand, _
    ByVal Database As String, _
    ByVal ServerRef As Server)
        If cn Is Nothing Then
            Throw New Exception("connection is Nothing.")
        End If
        If cn.State = ConnectionState.Closed Then
            If cmd Is Nothing Then
                Throw New Exception("command is Nothing.")
            End If
            cmd.Dispose()
            SqlConnection.ClearPool(cn)
            cn.Dispose()
            cn = New SqlConnection

            If Not Me.TestConnection(cn, mvarConnectionStrings.Item(ServerRef), cmd) Then
                Throw New Exception("Failed to reconnect to the database.")
            End If
        End If
        If Not Me.mvarDatabaseCanChange Then
            If cn.Database <> Database Then
                ' Only runs when the current database differs from the one in the user settings.
                ' On SQLAzure this reconnects rather than switching.
                Me.ChangeDatabaseConnection(ServerRef, Database)

            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies mvarCommandTimeout to the shared command, so the setting also stays in place for
    ''' later readers and datasets on that command.
    ''' </summary>
    Private Function ExecuteNonQuery(ByVal SQL As String, ByRef cn As SqlConnection, ByRef cmd As SqlCommand, _
        ByVal Database As String, _
        ByVal ServerRef As Server) As Boolean

        CheckConnectionAndDatabase(cn, cmd, Database, ServerRef)
        If cmd.CommandTimeout <> mvarCommandTimeout Then
            cmd.CommandTimeout = Me.mvarCommandTimeout
        End If
        cmd.CommandText = SQL
        cmd.ExecuteNonQuery()
    End Function
    ''' <summary>
    ''' Joins each SqlError message on its own line. A message already contained in the text built
    ''' so far is skipped, so repeated errors appear once.
    ''' </summary>
    Private Function GetErrorMessageFromSQLException(ByVal ex As SqlException) As String
        Dim builder As New StringBuilder
        Dim ret As String = String.Empty
        For Each sqlerror As SqlError In ex.Errors
            If Not builder.ToString.Contains(sqlerror.Message) Then
                builder.Append(sqlerror.Message)
                builder.AppendLine()
            End If
        Next
        ret = builder.ToString
        builder.Length = 0
        builder = Nothing
        Return ret
    End Function
    Friend ReadOnly Property SQLHasTimedOut() As Boolean
        Get
            Return mvarHasSQLTimedOut
        End Get
    End Property
    Friend WriteOnly Property DatabaseCanChange() As Boolean
        Set(ByVal value As Boolean)
            mvarDatabaseCanChange = value
        End Set
    End Property
    Friend WriteOnly Property CommandTimeout() As Integer
        Set(ByVal value As Integer)
            mvarCommandTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' On success ErrorMessage is empty unless info messages are enabled, in which case it carries
    ''' the collected target messages, so a non-empty message does not by itself mean failure.
    ''' </summary>
    Friend Function ExecuteNoRs(ByVal Server As Server, ByVal SQL As String, ByRef ErrorMessage As String) As Boolean
        Dim ret As Boolean = True
        Try
            ErrorMessage = String.Empty
            If Me.mvarGetInfoMessages Then
                Me.mvarInfoMessage = String.Empty
            End If
            If Server = Server.Target Then
                Me.ExecuteNonQuery(SQL, mvarTargetSqlConnection, mvarTargetCmd, g_oUserSettings.dbTarget, Server)
            Else
                Me.ExecuteNonQuery(SQL, mvarSourceSqlConnection, mvarSourceCmd, g_oUserSettings.dbSource, Server)
            End If
            If Me.mvarGetInfoMessages Then
                ErrorMessage = Me.mvarInfoMessage
            End If

        Catch sqe As SqlException
            ' A message starting with "TRACE:" (compared in upper case) is passed back as the
            ' result text while the call still returns True and nothing is rolled back.
            If sqe.Message.ToUpperInvariant.StartsWith("TRACE:") Then
                ErrorMessage = sqe.Message
            Else
                ' Set True only when both codes match; any other SqlException resets it to False,
                ' and a successful call leaves it unchanged.
                mvarHasSQLTimedOut = (sqe.Number = -2 And sqe.ErrorCode = -2146232060)
                ErrorMessage = GetErrorMessageFromSQLException(sqe) & "SQL:" & System.Environment.NewLine
                If SQL.Length > 1010 Then
                    ErrorMessage &= Left(SQL, 1000) & "..."
                Else
                    ErrorMessage &= SQL
                End If

                ret = False
                Dim strRollBack As String = "if @@trancount<>0 rollback transaction"
                ' Runs through this same method on the same server, so any transaction the failed
                ' batch left open is rolled back before the error is returned.
                Me.ExecuteNoRs(Server, strRollBack, String.Empty)
            End If
        Catch ex As Exception
            ErrorMessage = ex.Message
            ret = False
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Connects to one server, then reads its major version. For example, a ServerVersion of
    ''' "12.00.2000" gives Left("12.00.2000", 3 - 1) = "12", so the version is 12. A version string
    ''' without a dot would make Left receive -1 and throw.
    ''' </summary>
    Private Sub Class_Initialize_Renamed(ByVal connectTo As Server)
        Dim rs As SqlDataReader = Nothing
        Dim ErrorMessage As String = String.Empty
        Dim strServerEdition As String = "select serverproperty('EngineEdition')"

        Try
            With g_oUserSettings
                If connectTo = Server.Target Then
                    mvarTargetSqlConnection = New SqlConnection
                    MakeConnection(.ServerTarget, .UseNTAuthenticationTarget, _
                          .UIDTarget, .PWDTarget, .dbTarget, mvarTargetSqlConnection, mvarTargetCmd, Server.Target)

                    mvarTargetServerVersion = CInt(Left(mvarTargetSqlConnection.ServerVersion(), InStr(1, mvarTargetSqlConnection.ServerVersion(), ".") - 1))

                    mvarTargetServerEdition = ServerEdition.NotApplicable
                    ' The edition query is only sent to version 11 and above; older servers keep
                    ' NotApplicable.
                    If mvarTargetServerVersion >= 11 Then
                        If Not Me.ExecuteWithRs(Server.Target, strServerEdition, ErrorMessage, rs) Then
                            Throw New Exception(ErrorMessage)
                        Else
                            rs.Read()
                            ' An EngineEdition result of 5 is what marks the server as SQLAzure
                            ' here.
                            If rs(0).ToString = "5" Then
                                mvarTargetServerEdition = ServerEdition.SQLAzure
                                'Assume a high version number of 3 digits for SQL Azure
                                mvarTargetServerVersion = 1000
                            End If
                        End If
                    End If
                Else
                    mvarSourceSqlConnection = New SqlConnection
                    MakeConnection(.ServerSource, .UseNTAuthenticationSource, _
                                  .UIDSource, .PWDSource, .dbSource, mvarSourceSqlConnection, mvarSourceCmd, Server.Source)

                    mvarSourceServerVersion = CInt(Left(mvarSourceSqlConnection.ServerVersion(), InStr(1, mvarSourceSqlConnection.ServerVersion(), ".") - 1))

                    mvarSourceServerEdition = ServerEdition.NotApplicable
                    If mvarSourceServerVersion >= 11 Then
                        If Not Me.ExecuteWithRs(Server.Source, strServerEdition, ErrorMessage, rs) Then
                            Throw New Exception(ErrorMessage)
                        Else
                            rs.Read()
                            If rs(0).ToString = "5" Then
                                mvarSourceServerEdition = ServerEdition.SQLAzure
                                'Assume a high version number of 3 digits for SQL Azure
                                mvarSourceServerVersion = 1000
                            End If
                        End If
                    End If
                End If
            End With
        Finally
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then
                rs.Close()
            End If
        End Try
    End Sub
    Friend Sub New(ByVal connectTo As Server)
        Class_Initialize_Renamed(connectTo)
    End Sub
    ''' <summary>
    ''' Connects the target first and then the source. A failure on either throws out of the
    ''' constructor.
    ''' </summary>
    Friend Sub New()
        Class_Initialize_Renamed(Server.Target)
        Class_Initialize_Renamed(Server.Source)
    End Sub
    ''' <summary>
    ''' Disposes the command, clears the pool for an open connection, closes it and disposes it. All
    ''' errors are swallowed so disconnecting never throws.
    ''' </summary>
    Private Sub DisconnectSource()
        Try
            If mvarSourceCmd IsNot Nothing Then
                mvarSourceCmd.Dispose()
            End If
            If mvarSourceSqlConnection IsNot Nothing Then
                If mvarSourceSqlConnection.State <> ConnectionState.Closed Then
                    SqlConnection.ClearPool(mvarSourceSqlConnection)
                    mvarSourceSqlConnection.Close()
                End If
                mvarSourceSqlConnection.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub DisconnectTarget()
        Try
            If mvarTargetCmd IsNot Nothing Then
                mvarTargetCmd.Dispose()
            End If
            If mvarTargetSqlConnection IsNot Nothing Then
                If mvarTargetSqlConnection.State <> ConnectionState.Closed Then

                    SqlConnection.ClearPool(mvarTargetSqlConnection)
                    mvarTargetSqlConnection.Close()
                End If
                mvarTargetSqlConnection.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Friend Sub Disconnect()
        DisconnectSource()
        DisconnectTarget()
    End Sub
    ''' <summary>
    ''' Disconnects both servers and ignores any error.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        Me.Disconnect()
    End Sub
    ''' <summary>
    ''' Any error jumps to L0, so a failed open or setup returns False instead of throwing. Errors
    ''' are kept as exceptions rather than routed to InfoMessage. The command gets no timeout, and
    ''' "set nocount on" stops row-count messages for the session.
    ''' </summary>
    Private Function TestConnection(ByRef cn As SqlConnection, ByVal sConnectionString As String, ByRef cmd As SqlCommand) As Boolean
        On Error GoTo L0
        cn.FireInfoMessageEventOnUserErrors = False
        cn.ConnectionString = sConnectionString
        cn.Open()
        If cn.State = ConnectionState.Closed Then
            Return False
        End If
        cmd = cn.CreateCommand
        cmd.CommandTimeout = 0
        cmd.CommandType = CommandType.Text
        cmd.UpdatedRowSource = UpdateRowSource.None
        cmd.CommandText = "set nocount on"
        cmd.ExecuteNonQuery()
        Return True
L0:
        Return False
    End Function
    Private Sub MakeConnection(ByVal ServerName As String, ByVal UseNT As Boolean, ByVal UID As String, ByVal PWD As String, _
    ByVal DBName As String, _
    ByRef cn As SqlConnection, _
    ByRef cmd As SqlCommand, _
    ByVal ServerRef As Server)
        Dim sb As New SqlConnectionStringBuilder()

        ' "." is rewritten so the data source reads "(local)".
        If Trim(ServerName) = "." Then
            ServerName = "(local)"
        End If
        sb.DataSource = ServerName
        sb.ApplicationName = "DBGCompAndSync"
        sb.ConnectTimeout = 120
        If UseNT Then
            sb.IntegratedSecurity = UseNT
        Else
            sb.Password = PWD
            sb.UserID = UID
        End If
        ' With PersistSecurityInfo off, the password is not kept in the ConnectionString of an
        ' opened connection.
        sb.PersistSecurityInfo = False
        sb.TypeSystemVersion = "Latest"
        sb.InitialCatalog = DBName
        'Always try to trust the severs certificate
        sb.TrustServerCertificate = True
        'Always force an encrypted connection using the 
        'servers certificate, but if the subject of the certificate doesn’t match 
        'the actual server then it will fall over – that is when you get the TrustServerCertificate needed.
        sb.Encrypt = True
        ' The second attempt drops both encryption and certificate trust. The string stored below
        ' is whichever attempt succeeded.
        If Not Me.TestConnection(cn, sb.ConnectionString, cmd) Then
            'Let's try to connect without trusting the servers certificate
            sb.TrustServerCertificate = False
            sb.Encrypt = False
            If Not TestConnection(cn, sb.ConnectionString, cmd) Then
                Dim sbDisplay As New SqlConnectionStringBuilder(sb.ConnectionString)
                ' The password is removed so the error text shows the connection string without
                ' it.
                sbDisplay.Remove("Password")
                Dim fbresult As String = "ADO failed to connect to the database using the connection string: " & sbDisplay.ConnectionString & Chr(13) & Chr(10)
                Throw New Exception(fbresult)
            End If
        End If
        If Not mvarConnectionStrings.ContainsKey(ServerRef) Then
            mvarConnectionStrings.Add(ServerRef, sb.ConnectionString)
        End If
    End Sub
    Friend WriteOnly Property GetInfoMessages() As Boolean
        Set(ByVal Value As Boolean)
            mvarGetInfoMessages = Value
        End Set
    End Property
    Friend ReadOnly Property SourceServerVersion() As Integer
        Get
            Return mvarSourceServerVersion
        End Get
    End Property

    Friend ReadOnly Property TargetServerVersion() As Integer
        Get
            Return mvarTargetServerVersion
        End Get
    End Property
    Friend ReadOnly Property TargetServerEdition() As ServerEdition
        Get
            Return mvarTargetServerEdition
        End Get
    End Property
    Friend ReadOnly Property SourceServerEdition() As ServerEdition
        Get
            Return mvarSourceServerEdition
        End Get
    End Property

    ''' <summary>
    ''' Only collects while mvarGetInfoMessages is True. Messages that are empty or start with
    ''' "Warning: " are skipped, and the rest are appended to mvarInfoMessage, which ExecuteNoRs
    ''' clears before each statement.
    ''' </summary>
    Private Sub g_cnTarget_InfoMessage(ByVal sender As Object, ByVal e As System.Data.SqlClient.SqlInfoMessageEventArgs) Handles mvarTargetSqlConnection.InfoMessage
        If Me.mvarGetInfoMessages Then
            If e.Errors.Count Then
                Dim builder As StringBuilder = New StringBuilder()
                For Each sqlerror As SqlError In e.Errors
                    If sqlerror.Message.Length AndAlso Left(sqlerror.Message, "Warning: ".Length) <> "Warning: " Then
                        builder.Append(sqlerror.Message)
                        builder.AppendLine()
                    End If
                Next
                If builder.Length Then
                    Me.mvarInfoMessage &= builder.ToString()
                End If
                builder.Length = 0
                builder = Nothing
            End If
        End If
    End Sub
    Private Sub _bcp_SqlRowsCopied(ByVal sender As Object, ByVal e As System.Data.SqlClient.SqlRowsCopiedEventArgs) Handles mvarBCP.SqlRowsCopied
        RaiseEvent BCP_Progress(e.RowsCopied)
    End Sub

    Public Enum ServerEdition
        NotApplicable = 1
        SQLAzure = 2
    End Enum
    ''' <summary>
    ''' Major version numbers as returned in the version properties, for comparison against
    ''' SourceServerVersion and TargetServerVersion.
    ''' </summary>
    Public Enum ServerVersionMajor
        SQL7 = 7
        SQL2000 = 8
        SQL2005 = 9
        SQL2008 = 10
        SQL2012 = 11
        SQL2014 = 12
        SQL2016 = 13
    End Enum
End Class
