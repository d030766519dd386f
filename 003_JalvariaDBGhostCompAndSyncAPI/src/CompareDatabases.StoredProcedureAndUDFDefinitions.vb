Partial Friend Class CompareDatabases

#Region " Stored Procedures and User Defined Functions "

    Friend Function GetSPorUDFDefinitions(ByVal IsFunction As Boolean, ByVal Server As TSQL.Server) As Dictionary(Of String, CompAndSync.SPProperties)
        Return GetSPorUDFDefinitions(IsFunction, Server, New List(Of CreateObjectScripts.SchemaObjectNameType))
    End Function

    ''' <summary>
    ''' Reads the T-SQL stored procedures, or with IsFunction the scalar and table-valued functions,
    ''' keyed as ObjectKey gives. CLR objects and extended properties are left to the callers, and
    ''' Columns starts empty. An empty Filter means every object.
    ''' </summary>
    Friend Function GetSPorUDFDefinitions(ByVal IsFunction As Boolean, ByVal Server As TSQL.Server, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, CompAndSync.SPProperties)
        Dim ors As SqlClient.SqlDataReader = Nothing
        Dim ErrMsg As String = String.Empty
        Dim sp As New CompAndSync.SPProperties
        Dim Key As String
        Dim ServerVersion As Integer = IIf(Server = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion)
        Dim Id As String = IIf(ServerVersion >= SQL2005_VN, "o.[object_id]", "o.id")
        Dim SQL As String
        Dim colDefinitions As New Dictionary(Of String, CompAndSync.SPProperties)

        ' From version 9 each object has one row in sys.sql_modules (no text when encrypted). Earlier
        ' servers split the text into syscomments rows numbered by colid.
        If ServerVersion >= SQL2005_VN Then
            SQL = "select [schema]=schema_name(o.[schema_id]),o.[name],[text]=isnull(m.definition,''),colid=1"
        Else
            SQL = "select [schema]=user_name(o.uid),o.[name],[text]=isnull(c.[text],''),c.colid"
        End If
        SQL &= ",startup=isnull(objectproperty(" & Id & ",'ExecIsStartup'),0),encrypted=isnull(objectproperty(" & Id & ",'IsEncrypted'),0)" & _
            ",ansi=isnull(objectproperty(" & Id & ",'ExecIsAnsiNullsOn'),0),quoted=isnull(objectproperty(" & Id & ",'ExecIsQuotedIdentOn'),0)" & _
            ",bound=isnull(objectproperty(" & Id & ",'IsSchemaBound'),0)" & _
            IIf(ServerVersion >= SQL2005_VN, " from sys.objects o left join sys.sql_modules m on m.[object_id]=o.[object_id]", " from sysobjects o join syscomments c on c.id=o.id") & _
            " where " & SPorUDFWhereClause(IsFunction, ServerVersion)
        ' For the encrypt task, objects that are already encrypted are left out.
        If g_oUserSettings.Task = CompAndSync.ProcessTasks.EncryptDatabase Then SQL &= " and objectproperty(" & Id & ",'IsEncrypted')=0"

        Try
            For Each Batch In FilterBatches(Id, QuotedNames(Filter), True)
                If Not mvarTSQL.ExecuteWithRs(Server, SQL & " and " & Batch.Key & " order by 1,2,4", ErrMsg, ors, Batch.Value) Then
                    Throw New Exception(ErrMsg)
                End If
                Do While ors.Read()
                    Key = ObjectKey(ors("schema"), ors("name"))
                    If colDefinitions.ContainsKey(Key) Then
                        ' A later syscomments chunk of the same object.
                        colDefinitions(Key).SQLText.Append(ors("text"))
                    Else
                        sp = New CompAndSync.SPProperties
                        sp.Schema = CStr(ors("schema"))
                        sp.SPName = CStr(ors("name"))
                        sp.SQLText = New Text.StringBuilder(CStr(ors("text")))
                        sp.colid = CInt(ors("colid"))
                        sp.IsStartUp = CBool(ors("startup"))
                        sp.IsEncrypted = CBool(ors("encrypted"))
                        sp.ExecIsAnsiNullsOn = CBool(ors("ansi"))
                        sp.ExecIsQuotedIdentOn = CBool(ors("quoted"))
                        sp.IsSchemaBound = CBool(ors("bound"))
                        sp.IsStoredProcedure = Not IsFunction
                        sp.ExtendedProperties = New List(Of String)
                        ' Column name lookups follow the database's case sensitivity.
                        If mvarDBIsCaseSensitive Then
                            sp.Columns = New Dictionary(Of String, Integer)
                        Else
                            sp.Columns = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
                        End If
                        colDefinitions.Add(Key, sp)
                    End If
                Loop
                ors.Close()
            Next
        Finally
            If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
        End Try

        ' Once the whole text is in, the CREATE line is given the object's own schema and name.
        For Each def As CompAndSync.SPProperties In colDefinitions.Values
            Dim Definition As String = def.SQLText.ToString
            def.SQLText.Length = 0
            If IsFunction Then
                def.SQLText.Append(Common.FunctionDefinitionParser.Instance.Parse(Definition, def.Schema, def.SPName))
            Else
                def.SQLText.Append(Common.SprocDefinitionParser.Instance.Parse(Definition, def.Schema, def.SPName))
            End If
        Next
        Return colDefinitions
    End Function

    ''' <summary>
    ''' Loads only the schema and name of each target procedure or function, for the encrypt tasks
    ''' that need no more than the names.
    ''' </summary>
    Private Function GetSPsUDFs(ByVal IsFunction As Boolean) As Dictionary(Of String, CompAndSync.SPProperties)
        Dim ors As SqlClient.SqlDataReader = Nothing
        Dim ErrMsg As String = String.Empty
        Dim sp As New CompAndSync.SPProperties
        Dim colDefinitions As New Dictionary(Of String, CompAndSync.SPProperties)
        Try
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, _
                IIf(mvarServerTargetMajorVersion >= SQL2005_VN, "select schema_name(o.[schema_id]),o.[name] from sys.objects o", "select user_name(o.uid),o.[name] from sysobjects o") & _
                " where " & SPorUDFWhereClause(IsFunction, mvarServerTargetMajorVersion), ErrMsg, ors) Then
                Throw New Exception(ErrMsg)
            End If
            Do While ors.Read()
                sp.Schema = CStr(ors(0))
                sp.SPName = CStr(ors(1))
                colDefinitions.Add(ObjectKey(sp.Schema, sp.SPName), sp)
            Loop
            ors.Close()
        Finally
            If ors IsNot Nothing AndAlso Not ors.IsClosed Then ors.Close()
        End Try
        Return colDefinitions
    End Function

    ''' <summary>
    ''' The objects that GetDatabaseObjects lists as procedures or functions, less the CLR ones:
    ''' user objects only, without those tagged microsoft_database_tools_support and, for
    ''' procedures, without replication procedures.
    ''' </summary>
    Private Shared Function SPorUDFWhereClause(ByVal IsFunction As Boolean, ByVal ServerVersion As Integer) As String
        Dim Clause As String
        If ServerVersion >= SQL2005_VN Then
            Clause = "o.is_ms_shipped=0 and o.[type] in (" & IIf(IsFunction, "'FN','IF','TF'", "'P'") & ")" & _
                " and not exists(select 1 from sys.extended_properties e where e.major_id=o.[object_id] and e.minor_id=0 and e.[name]='microsoft_database_tools_support')"
            If Not IsFunction Then Clause &= " and objectproperty(o.[object_id],'IsReplProc')=0 and o.[name] not like 'sp_MSupd_%' and o.[name] not like 'sp_MSdel_%'" & _
                " and o.[name] not like 'sp_MSins_%' and o.[name] not like 'sp_MSsync_%' and o.[name] not like 'sp_MScft_%'"
        Else
            Clause = "objectproperty(o.id,'IsMSShipped')=0 and o.xtype in (" & IIf(IsFunction, "'FN','IF','TF'", "'P'") & ")"
            If Not IsFunction Then Clause &= " and objectproperty(o.id,'IsReplProc')=0 and o.[name] not like 'sp_MSupd_%' and o.[name] not like 'sp_MSdel_%' and o.[name] not like 'sp_MSins_%'"
        End If
        Return Clause
    End Function

#End Region

End Class
