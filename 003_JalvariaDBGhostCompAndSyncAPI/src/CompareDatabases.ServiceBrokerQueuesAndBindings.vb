Partial Friend Class CompareDatabases

#Region " Service Broker Queues "

    ''' <summary>
    ''' Returns the CREATE QUEUE statement of one queue, or with CreateStatement False the ALTER QUEUE
    ''' statement that gives an existing queue the same settings.
    ''' </summary>
    Friend Function GetServiceBrokerQDefinition(ByVal Schema As String, ByVal QName As String, ByVal Server As TSQL.Server, ByVal CreateStatement As Boolean) As String
        Dim f As New List(Of CreateObjectScripts.SchemaObjectNameType)
        Dim n As CreateObjectScripts.SchemaObjectNameType
        n.Schema = Schema
        n.ObjectName = QName
        f.Add(n)
        ' Item(0) throws ArgumentOutOfRangeException when no queue has the name.
        With New List(Of CompAndSync.ServiceBrokerGenericType)(GetServiceBrokerQDefinitions(Server, f).Values)
            Return IIf(CreateStatement, .Item(0).ObjectDefinition, .Item(0).AlterStatement)
        End With
    End Function

    ''' <summary>
    ''' Returns each user queue keyed as ObjectKey gives. ObjectName is "[schema].[name]",
    ''' ObjectDefinition the CREATE QUEUE statement and AlterStatement the matching ALTER QUEUE. An
    ''' empty Filter means every queue. Extended properties are read for the source only.
    ''' </summary>
    Friend Function GetServiceBrokerQDefinitions(ByVal Server As TSQL.Server, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
        Dim ors As SqlClient.SqlDataReader = Nothing
        Dim ErrMsg As String = String.Empty
        Dim oQueue As CompAndSync.ServiceBrokerGenericType
        Dim Options As New Text.StringBuilder
        Dim Activation As String
        Dim colDefinitions As New Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
        ' POISON_MESSAGE_HANDLING came with 2008 R2, which shares major version 10 with 2008.
        Dim HasPoisonHandling As Boolean = IIf(Server = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion) >= SQL2012_VN
        Try
            For Each Batch In FilterBatches("q.[object_id]", QuotedNames(Filter), True)
                ' parsename gives the bare schema and name of the activation procedure, leaving out
                ' the database part that activation_procedure holds.
                If Not mvarTSQL.ExecuteWithRs(Server, _
                    "select [schema]=schema_name(q.[schema_id]),q.[name],q.is_enqueue_enabled,q.is_retention_enabled,q.is_activation_enabled" & _
                    ",p_schema=parsename(q.activation_procedure,2),p_name=parsename(q.activation_procedure,1),q.max_readers" & _
                    ",q.execute_as_principal_id,exec_as=user_name(q.execute_as_principal_id)" & _
                    IIf(HasPoisonHandling, ",q.is_poison_message_handling_enabled", String.Empty) & _
                    " from sys.service_queues q where q.is_ms_shipped=0 and " & Batch.Key, _
                    ErrMsg, ors, Batch.Value) Then
                    Throw New Exception(ErrMsg)
                End If
                Do While ors.Read()
                    oQueue.ObjectName = "[" & CStr(ors("schema")) & "].[" & CStr(ors("name")) & "]"
                    With Options
                        .Length = 0
                        .Append(" WITH STATUS = " & IIf(ors("is_enqueue_enabled"), "ON", "OFF"))
                        .Append(", RETENTION = " & IIf(ors("is_retention_enabled"), "ON", "OFF"))
                        If IsDBNull(ors("p_name")) Then
                            Activation = String.Empty
                        Else
                            Activation = ", ACTIVATION (STATUS = " & IIf(ors("is_activation_enabled"), "ON", "OFF") & _
                                ", PROCEDURE_NAME = " & QuotedIdentifier(ors("p_schema")) & "." & QuotedIdentifier(ors("p_name")) & _
                                ", MAX_QUEUE_READERS = " & ors("max_readers")
                            ' -2 is EXECUTE AS OWNER; SELF is stored as the user it stood for.
                            If IsDBNull(ors("execute_as_principal_id")) Then
                            ElseIf ors("execute_as_principal_id") = -2 Then
                                Activation &= ", EXECUTE AS OWNER"
                            Else
                                Activation &= ", EXECUTE AS N'" & CStr(ors("exec_as")).Replace("'", "''") & "'"
                            End If
                            Activation &= ")"
                        End If
                        Dim QueueName As String = QuotedIdentifier(ors("schema")) & "." & QuotedIdentifier(ors("name"))
                        ' The options keep the order of the CREATE QUEUE syntax, with
                        ' POISON_MESSAGE_HANDLING after ACTIVATION.
                        Dim Poison As String = String.Empty
                        If HasPoisonHandling Then Poison = ", POISON_MESSAGE_HANDLING (STATUS = " & IIf(ors("is_poison_message_handling_enabled"), "ON", "OFF") & ")"
                        oQueue.ObjectDefinition = "CREATE QUEUE " & QueueName & .ToString & Activation & Poison
                        ' An ALTER for a queue without activation drops any activation the other
                        ' queue has.
                        oQueue.AlterStatement = "ALTER QUEUE " & QueueName & .ToString & IIf(Activation.Length = 0, ", ACTIVATION (DROP)", Activation) & Poison
                    End With
                    oQueue.extended_properties = New List(Of String)
                    colDefinitions.Add(ObjectKey(ors("schema"), ors("name")), oQueue)
                Loop
                ors.Close()
            Next
        Finally
            If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
        End Try

        If Server = TSQL.Server.Source AndAlso Not g_oUserSettings.ExcludeExtendedProperties Then
            For Each EP In GetExtendedProperties(DatabaseObjectTypes.db_ServiceBrokerQ, String.Empty, String.Empty, String.Empty)
                Dim Key As String = IIf(mvarDBIsCaseSensitive, EP.Key, EP.Key.ToLowerInvariant)
                If colDefinitions.ContainsKey(Key) Then colDefinitions(Key).extended_properties.AddRange(EP.Value)
            Next
        End If
        Return colDefinitions
    End Function

    ''' <summary>
    ''' Only queues present on both sides are compared, by their CREATE statement. A queue on one side
    ''' only is never reported. Leaving through StopProcessing returns False.
    ''' </summary>
    Friend Function NoServiceBrokerQsDiffer(ByRef ServiceBrokerQsDiffer As Collection) As Boolean
        Dim SourceQueues As Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
        ServiceBrokerQsDiffer = New Collection
        If g_oUserSettings.StopProcessing Then Return False

        SourceQueues = GetServiceBrokerQDefinitions(TSQL.Server.Source, New List(Of CreateObjectScripts.SchemaObjectNameType))
        If SourceQueues.Count = 0 Then Return True
        If g_oUserSettings.StopProcessing Then Return False

        For Each kvpTargetPair In GetServiceBrokerQDefinitions(TSQL.Server.Target, New List(Of CreateObjectScripts.SchemaObjectNameType))
            If SourceQueues.ContainsKey(kvpTargetPair.Key) AndAlso _
                SourceQueues(kvpTargetPair.Key).ObjectDefinition <> kvpTargetPair.Value.ObjectDefinition Then
                ServiceBrokerQsDiffer.Add(kvpTargetPair.Value.ObjectName)
            End If
        Next

        ServiceBrokerQsDiffer = SortOutCollection(ServiceBrokerQsDiffer)
        Return (ServiceBrokerQsDiffer.Count = 0)
    End Function

#End Region

#Region " Service Broker Remote Service Bindings "

    Friend Function GetServiceBrokerRemoteSrvBindingDefinition(ByVal BindingName As String, ByVal ExecuteOnServer As TSQL.Server) As CompAndSync.ServiceBrokerGenericType
        Dim f As New List(Of String)
        f.Add(BindingName)
        ' Item(0) throws ArgumentOutOfRangeException when no binding has the name.
        With New List(Of CompAndSync.ServiceBrokerGenericType)(GetServiceBrokerRemoteSrvBindingDefinitions(ExecuteOnServer, f).Values)
            Return .Item(0)
        End With
    End Function

    ''' <summary>
    ''' Replaces colDefinitions with a new Collection of every binding, keyed by name.
    ''' </summary>
    Friend Sub GetServiceBrokerRemoteSrvBindingDefinitions(ByVal ExecuteOnServer As TSQL.Server, ByRef colDefinitions As Collection)
        colDefinitions = New Collection
        For Each rsb As CompAndSync.ServiceBrokerGenericType In GetServiceBrokerRemoteSrvBindingDefinitions(ExecuteOnServer, New List(Of String)).Values
            ' Collection keys ignore case, so two names differing only by case make Add throw.
            colDefinitions.Add(rsb, rsb.ObjectName, Nothing, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Returns the CREATE REMOTE SERVICE BINDING statement of each binding, keyed by name as
    ''' stored. An empty Filter means every binding.
    ''' </summary>
    Friend Function GetServiceBrokerRemoteSrvBindingDefinitions(ByVal ExecuteOnServer As TSQL.Server, ByVal Filter As List(Of String)) As Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
        Dim ors As SqlClient.SqlDataReader = Nothing
        Dim ErrMsg As String = String.Empty
        Dim oBinding As New CompAndSync.ServiceBrokerGenericType
        Dim colDefinitions As New Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
        Try
            For Each Batch In FilterBatches("rsb.[name]", Filter, False)
                If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, _
                    "select rsb.[name],auth=dp.[name],rsb.remote_service_name,usr=u.[name],rsb.is_anonymous_on from sys.remote_service_bindings rsb" & _
                    " left join sys.database_principals dp on dp.principal_id=rsb.principal_id" & _
                    " left join sys.database_principals u on u.principal_id=rsb.remote_principal_id where " & Batch.Key, _
                    ErrMsg, ors, Batch.Value) Then
                    Throw New Exception(ErrMsg)
                End If
                Do While ors.Read()
                    oBinding.ObjectName = CStr(ors("name"))
                    oBinding.ObjectDefinition = "CREATE REMOTE SERVICE BINDING " & QuotedIdentifier(oBinding.ObjectName) & _
                        IIf(IsDBNull(ors("auth")), String.Empty, " AUTHORIZATION " & QuotedIdentifier(ors("auth").ToString)) & _
                        " TO SERVICE N'" & CStr(ors("remote_service_name")).Replace("'", "''") & "'" & _
                        " WITH USER = " & QuotedIdentifier(ors("usr").ToString) & ", ANONYMOUS = " & IIf(ors("is_anonymous_on"), "ON", "OFF")
                    colDefinitions.Add(oBinding.ObjectName, oBinding)
                Loop
                ors.Close()
            Next
        Finally
            If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
        End Try
        Return colDefinitions
    End Function

#End Region

End Class
