' Reads foreign-key metadata from the source or target SQL Server database, caches the source set,
' scripts single constraints as ALTER TABLE statements and reports constraints whose definitions
' differ between the two databases. GetFKDefinitionsWorker runs a catalog query suited to the
' server's version. It folds the rows, one per key column, into a dictionary keyed by bracketed
' table name and then by constraint name, both lower-cased when the database is not case
' sensitive. The source result is kept in g_dicForeignKeysSource. It is filled either by
' FillSourceFKDefinitions, which also attaches extended properties, or lazily on first lookup,
' while the target is re-read on every request. NoFKsDiffer and GetFKStructure read through
' GetFKDefinitions, and GetFKDefinition turns one FKProperties value into script text.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text
Imports Jalvaria.DBGhost.Common

Partial Friend Class CompareDatabases

#Region "     mvarT-SQL Rowle"


#End Region

#Region "Foreign Key Support Functions"

    ''' <summary>
    ''' Builds the script from the structure alone, with no database access: one ALTER TABLE ... ADD
    ''' CONSTRAINT statement, plus a second NOCHECK CONSTRAINT statement when the key is disabled.
    ''' For a key on [dbo].[Orders](CustId) referencing [dbo].[Customers](Id) with delete action 1,
    ''' the text is the ADD CONSTRAINT line, then each column list inside tab-indented parentheses,
    ''' ending in ") ON DELETE CASCADE".
    ''' </summary>
    Friend Function GetFKDefinition(ByVal tFK As CompAndSync.FKProperties) As String

        Dim tTempStr As New StringBuilder
        Dim objSB As StringBuilder = tTempStr
        Dim tmpCol As String
        Dim First As Boolean

        objSB.Append("ALTER TABLE [" & tFK.fk_schema & "].[" & tFK.fk_table & "]")

        ' An untrusted key is recreated WITH NOCHECK, so existing rows are not validated when the
        ' constraint is added and it stays untrusted.
        If tFK.is_not_trusted Then : objSB.Append(" WITH NOCHECK") : End If
        objSB.AppendLine(" ADD CONSTRAINT [" & tFK.fk_name & "] FOREIGN KEY")
        objSB.Append(vbTab) : objSB.AppendLine("(")

        'enumerates collection    
        First = False
        ' First only controls the line break: the first column follows the line holding the
        ' opening parenthesis, and every later one starts a new line. Each entry is emitted as
        ' [name] with a trailing comma.
        For Each tmpCol In tFK.fk_column_list

            If First = True Then
                objSB.AppendLine()
            Else
                First = True
            End If
            objSB.Append(vbTab, 2)
            objSB.Append("[")
            objSB.Append(tmpCol)
            objSB.Append("],")
        Next

        ' Every entry ended with a comma, so dropping the final character leaves commas only
        ' between columns; this relies on the list holding at least one name.
        objSB.Length -= 1    'remove last comma
        objSB.AppendLine()
        objSB.Append(vbTab) : objSB.AppendLine(")")
        objSB.Append(vbTab) : objSB.AppendLine("REFERENCES [" & tFK.rk_schema & "].[" & tFK.rk_table & "]")
        objSB.Append(vbTab) : objSB.AppendLine("(")

        First = False
        ' Referenced columns were collected in the same rows as the key columns, so position n
        ' here pairs with position n of the key list.
        For Each tmpCol In tFK.rk_column_list

            If First = True Then
                objSB.AppendLine()
            Else
                First = True
            End If
            objSB.Append(vbTab, 2)
            objSB.Append("[")
            objSB.Append(tmpCol)
            objSB.Append("],")
        Next
        objSB.Length -= 1    'remove last comma
        objSB.AppendLine()
        objSB.Append(vbTab) : objSB.Append(") ")
        ' now create any referential action 
        ' on delete
        Select Case tFK.delete_referential_action
            ' Codes follow sys.foreign_keys: 1 is cascade, 2 set null and 3 set default, while 0
            ' (no action) or any other value adds no clause. On SQL Server 2000 the query returns
            ' CnstIsDeleteCascade instead, so only 1 or 0 arrive.
            Case 1 : objSB.Append("ON DELETE CASCADE ")
            Case 2 : objSB.Append("ON DELETE SET NULL ")
            Case 3 : objSB.Append("ON DELETE SET DEFAULT ")
        End Select
        ' on update
        Select Case tFK.update_referential_action
            ' Update actions use the same codes; the delete clause ends in a space so both clauses
            ' can follow the closing parenthesis on one line.
            Case 1 : objSB.Append("ON UPDATE CASCADE")
            Case 2 : objSB.Append("ON UPDATE SET NULL")
            Case 3 : objSB.Append("ON UPDATE SET DEFAULT")
        End Select

        ' A disabled key is scripted as created and then switched off by a second statement on its
        ' own line.
        If tFK.is_disabled = True Then
            'Disable the FK constraint
            objSB.AppendLine()
            objSB.Append("ALTER TABLE [" & tFK.fk_schema & "].[" & tFK.fk_table & "] NOCHECK CONSTRAINT [" & tFK.fk_name & "]")
        End If

        GetFKDefinition = objSB.ToString

    End Function

    ''' <summary>
    ''' Returns the source-database keys whose referencing table is the given one, or an empty list
    ''' when it has none. The lookup key is built as the worker builds it, so on a case-insensitive
    ''' database [DBO].[Orders] finds the entry stored as [dbo].[orders].
    ''' </summary>
    Friend ReadOnly Property GetFKDefinitionsForTable(ByVal fkSchema As String, ByVal FKTableName As String) As List(Of CompAndSync.FKProperties)
        Get
            Dim colFK As CompAndSync.FKProperties
            Dim tmpFKDef As New List(Of CompAndSync.FKProperties)
            Dim tmpFullTableName As String = IIf(mvarDBIsCaseSensitive, "[" & fkSchema & "].[" & FKTableName & "]", ("[" & fkSchema & "].[" & FKTableName & "]").ToLowerInvariant)

            ' An empty cache counts as not loaded and is filled with every source key, without
            ' extended properties, so a source with no keys is queried again on each call.
            If g_dicForeignKeysSource.Count = 0 Then
                g_dicForeignKeysSource = GetFKDefinitionsWorker(String.Empty, String.Empty, String.Empty, TSQL.Server.Source)
            End If

            If g_dicForeignKeysSource.ContainsKey(tmpFullTableName) Then
                'FK exists!!
                For Each colFK In g_dicForeignKeysSource(tmpFullTableName).Values
                    tmpFKDef.Add(colFK)
                Next
            End If

            Return tmpFKDef
        End Get
    End Property

    ''' <summary>
    ''' Replaces the source cache with the keys of the tables in Filter, or of all tables when
    ''' Filter is empty. It then attaches extended properties unless the user settings exclude them
    ''' or the source is Azure SQL Database.
    ''' </summary>
    Friend Sub FillSourceFKDefinitions(ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType))

        g_dicForeignKeysSource = GetFKDefinitionsWorker(String.Empty, String.Empty, String.Empty, TSQL.Server.Source, Filter)

        If Not g_oUserSettings.ExcludeExtendedProperties And Not ServerSourceEdition = TSQL.ServerEdition.SQLAzure Then
            'Get FKs extended properties
            Dim tmpFullFKName As String
            Dim tmpString As String = String.Empty
            Dim TableName As String = String.Empty
            Dim FKName As String = String.Empty

            For Each fkExProp As KeyValuePair(Of String, List(Of String)) In GetExtendedProperties(DatabaseObjectTypes.db_ForeignKeyConstraint, String.Empty, String.Empty, String.Empty)
                'Get the Table and the constraint's name
                tmpFullFKName = IIf(mvarDBIsCaseSensitive, fkExProp.Key, fkExProp.Key.ToLowerInvariant)
                ' The property key was lower-cased first on a case-insensitive database, so the
                ' parts split from it match the cache keys. It is split twice, into owner and
                ' remainder and then the remainder into table and constraint, and the table part
                ' is rebuilt as [owner].[table].
                SeperateOwnerNameFromString(tmpFullFKName, tmpString, TableName)
                SeperateOwnerNameFromString(TableName, TableName, FKName)
                'The qualified table name
                tmpFullFKName = "[" & tmpString & "].[" & TableName & "]"

                ' Properties whose table or constraint is not in the cache, for example one left
                ' out by Filter, are discarded.
                If g_dicForeignKeysSource.ContainsKey(tmpFullFKName) Then
                    If g_dicForeignKeysSource(tmpFullFKName).ContainsKey(FKName) Then
                        g_dicForeignKeysSource(tmpFullFKName)(FKName).extended_properties.AddRange(fkExProp.Value)
                    End If
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Runs the worker with an empty filter, so no temporary table is created.
    ''' </summary>
    Private Function GetFKDefinitionsWorker(ByVal fkSchema As String, ByVal FKTableName As String, ByVal fkname As String, ByVal ExecuteOnServer As TSQL.Server) As Dictionary(Of String, Dictionary(Of String, CompAndSync.FKProperties))

        Return GetFKDefinitionsWorker(fkSchema, FKTableName, fkname, ExecuteOnServer, New List(Of CreateObjectScripts.SchemaObjectNameType))

    End Function

    ''' <summary>
    ''' Queries the chosen server and maps table key, then constraint key, to FKProperties. When
    ''' schema and table are both non-empty, only that table is read, and fkname narrows it to one
    ''' constraint. Otherwise a non-empty Filter limits the rows to tables listed in the temporary
    ''' table #a, and failing both, every key is read. A failed query raises an Exception carrying
    ''' the server's message.
    ''' </summary>
    Private Function GetFKDefinitionsWorker(ByVal fkSchema As String, ByVal FKTableName As String, ByVal fkname As String, ByVal ExecuteOnServer As TSQL.Server, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, Dictionary(Of String, CompAndSync.FKProperties))

        Dim BlnSpecFilterTmpTblExists As Boolean
        Dim rsFK As SqlDataReader = Nothing
        Dim Message As String = String.Empty

        Try
            ' Source and target may run different versions, so the catalog query is chosen from
            ' the version of the server actually queried.
            Dim ServerVersion As Integer = IIf(ExecuteOnServer = TSQL.Server.Source, ServerSourceMajorVersion, ServerTargetMajorVersion)
            Dim tmpFK As CompAndSync.FKProperties = Nothing
            Dim tmpTblName As String
            Dim tmpFKName As String
            Dim tmpColName, tmpRKColName As String
            Dim tSQLstring As String
            Dim bIsNewFK As Boolean
            Dim Cmd As New Text.StringBuilder
            Dim mvarFKDefinitions As New Dictionary(Of String, Dictionary(Of String, CompAndSync.FKProperties))

            ' The filter tables are loaded into #a on the same server, and the flag makes the
            ' Finally block drop it even if the query or the read fails.
            If Filter.Count <> 0 Then
                CreateTempTableForTableFilter(ExecuteOnServer, ServerVersion, Filter)
                BlnSpecFilterTmpTblExists = True
            End If

            ' SQL Server 2000 and older expose only sysforeignkeys and syscolumns, and the
            ' referential actions come from object properties that report cascade as 1 and
            ' anything else as 0.
            If ServerVersion <= SQL2000_VN Then
                tSQLstring = "select fkschema=user_name(objectproperty(fkeyid,'OwnerID'))," & _
                "fktable=object_name(fkeyid)," & _
                "fkname=object_name(constid)," & _
                "rkschema=user_name(objectproperty(rkeyid,'OwnerID'))," & _
                "rktable=object_name(rkeyid)," & _
                "fkcol=sc.name," & _
                "rkcol=sc1.name," & _
                "delete_referential_action=objectproperty(constid,'CnstIsDeleteCascade')," & _
                "update_referential_action=objectproperty(constid,'CnstIsUpdateCascade')," & _
                "is_not_trusted=objectproperty(constid,'CnstIsNotTrusted')," & _
                "is_disabled=objectproperty(constid,'CnstIsDisabled')" & _
                " from sysforeignkeys sfk" & _
                " join syscolumns sc on sc.id=sfk.fkeyid and sfk.fkey=sc.colid" & _
                " join syscolumns sc1 on sc1.id=sfk.rkeyid and sfk.rkey=sc1.colid"

                Cmd.Append(tSQLstring)

                ' Names go into an object_id string literal, so ] is doubled for the bracketed
                ' identifier and ' for the literal. The schema and table test wins over Filter,
                ' though #a is still created and later dropped.
                If fkSchema.Length <> 0 And FKTableName.Length <> 0 Then
                    Cmd.Append(" where fkeyid=object_id( '[" & fkSchema.Replace("]", "]]").Replace("'", "''") & "].[" & FKTableName.Replace("]", "]]").Replace("'", "''") & "]')")
                    'Check if a spec. FK is requested
                    If Not fkname.Length = 0 Then : Cmd.Append(" and object_name(constid)='" & fkname.Replace("'", "''") & "'")
                    End If
                ElseIf Filter.Count <> 0 Then
                    Cmd.Append(" join #a on #a.id=sfk.fkeyid")
                End If

                ' Sorting by constraint and then by key column position keeps each constraint's
                ' rows together and in key order, which the merge loop depends on.
                Cmd.Append(" order by fkschema,fktable,fkname,sfk.keyno")
            Else
                ' Later versions read sys.foreign_keys, whose referential action columns hold the
                ' 0 to 3 codes that GetFKDefinition maps.
                tSQLstring = "select fkschema=schema_name(sfk.schema_id)," & _
               "fktable=object_name(sfk.parent_object_id)," & _
               "fkname=sfk.[name]," & _
               "rkschema=schema_name(convert(int,objectpropertyex(sfk.referenced_object_id,'SchemaId')))," & _
               "rktable=object_name(sfk.referenced_object_id)," & _
               "fkcol=sc1.[name]," & _
               "rkcol=sc2.[name]," & _
               "sfk.delete_referential_action," & _
               "sfk.update_referential_action," & _
               "sfk.is_not_trusted," & _
               "sfk.is_disabled" & _
               " from sys.foreign_keys sfk" & _
               " join sys.foreign_key_columns fkc on sfk.[object_id]=fkc.constraint_object_id" & _
               " join sys.columns sc1 on sc1.[object_id]=fkc.parent_object_id and sc1.column_id=fkc.parent_column_id" & _
               " join sys.columns sc2 on sc2.[object_id]=fkc.referenced_object_id and sc2.column_id=fkc.referenced_column_id"

                Cmd.Append(tSQLstring)

                If fkSchema.Length <> 0 And FKTableName.Length <> 0 Then
                    Cmd.Append(" where sfk.parent_object_id=object_id( '[" & fkSchema.Replace("]", "]]").Replace("'", "''") & "].[" & FKTableName.Replace("]", "]]").Replace("'", "''") & "]')")
                    'Check if a spec. FK is requested
                    If Not fkname.Length = 0 Then : Cmd.Append(" and sfk.[name]='" & fkname.Replace("'", "''") & "'")
                    End If
                ElseIf Filter.Count <> 0 Then
                    Cmd.Append(" join #a on #a.id=sfk.parent_object_id")
                End If

                Cmd.Append(" order by fkschema,fktable,fkname,fkc.constraint_column_id")
            End If

            tSQLstring = Cmd.ToString

            If Not mvarTSQL.ExecuteWithRs(ExecuteOnServer, tSQLstring, Message, rsFK) Then
                Throw New Exception(Message)
            End If

            ' With no rows, the empty dictionary is returned; the reader is closed here, so the
            ' Finally block finds it already closed.
            If rsFK.HasRows = False Then
                'We are done
                rsFK.Close()
                Return mvarFKDefinitions
            End If

            ' Each row describes one column pair of one constraint, so a two-column key arrives as
            ' two rows that are merged into one entry.
            Do While rsFK.Read()
                ' collect foreign-key information
                tmpTblName = IIf(mvarDBIsCaseSensitive, "[" & rsFK("fkschema") & "].[" & rsFK("fktable") & "]", ("[" & rsFK("fkschema") & "].[" & rsFK("fktable") & "]").ToString.ToLowerInvariant)
                tmpFKName = IIf(mvarDBIsCaseSensitive, rsFK("fkname"), rsFK("fkname").ToString.ToLowerInvariant)
                bIsNewFK = True
                'Now, look-up the FK Name, if the FK Exists (i.e. in the dictionary) then append the columns
                'otherwise create a new dictionary item...
                If mvarFKDefinitions.ContainsKey(tmpTblName) Then
                    ' A constraint already stored is the one handled on the previous row, because
                    ' the ORDER BY keeps its rows consecutive. The variable therefore still holds
                    ' its column lists, and the new pair is appended to them.
                    If mvarFKDefinitions(tmpTblName).ContainsKey(tmpFKName) Then bIsNewFK = False
                End If

                ' A new constraint gets fresh lists and builders so the previous constraint's
                ' columns are not carried over.
                If bIsNewFK = True Then
                    tmpFK.fk_column_list = New List(Of String)
                    tmpFK.rk_column_list = New List(Of String)
                    tmpFK.fk_columns = New StringBuilder
                    tmpFK.rk_columns = New StringBuilder
                    tmpFK.extended_properties = New List(Of String)

                End If

                ' first the foreign key stuff...
                tmpFK.fk_schema = rsFK("fkschema")
                tmpFK.fk_table = rsFK("fktable")
                tmpFK.rk_schema = rsFK("rkschema")
                tmpFK.rk_table = rsFK("rktable")
                tmpFK.fk_name = rsFK("fkname")
                tmpFK.delete_referential_action = rsFK("delete_referential_action")
                tmpFK.update_referential_action = rsFK("update_referential_action")
                tmpFK.is_not_trusted = rsFK("is_not_trusted")
                tmpFK.is_disabled = rsFK("is_disabled")

                ' then the columns...

                If tmpFK.fk_column_list.Count Then
                    ' NoFKsDiffer compares these comma-joined strings. For columns CustId then
                    ' Region, the first row leaves [CustId] and the second adds a comma first,
                    ' giving [CustId],[Region].
                    tmpFK.fk_columns.Append(",")
                    tmpFK.rk_columns.Append(",")
                End If

                tmpColName = rsFK("fkcol")
                tmpRKColName = rsFK("rkcol")
                tmpFK.fk_column_list.Add(tmpColName)
                tmpFK.fk_columns.Append("[" & tmpColName & "]")
                tmpFK.rk_column_list.Add(tmpRKColName)
                tmpFK.rk_columns.Append("[" & tmpRKColName & "]")
                'return the populated structure
                If bIsNewFK = True Then

                    If mvarFKDefinitions.ContainsKey(tmpTblName) = False Then _
                        mvarFKDefinitions.Add(tmpTblName, New Dictionary(Of String, CompAndSync.FKProperties))
                    mvarFKDefinitions(tmpTblName).Add(tmpFKName, tmpFK)


                Else

                    ' Writing the variable back keeps the stored entry equal to the merged state,
                    ' scalar fields and columns alike.
                    mvarFKDefinitions(tmpTblName)(tmpFKName) = tmpFK

                End If

            Loop

            Return mvarFKDefinitions

        Finally
            ' Runs on success and failure alike. It closes the reader if it is still open, then
            ' drops #a when this call created it, without checking the result of the drop.
            If Not rsFK Is Nothing Then
                If rsFK.IsClosed = False Then rsFK.Close()
            End If

            If BlnSpecFilterTmpTblExists Then : mvarTSQL.ExecuteNoRs(ExecuteOnServer, "if object_id('tempdb..#a')is not null drop table #a", Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Fetches one constraint by schema, table and name, from the source cache or from a fresh read
    ''' of the target. Names are normalised as the keys were, and a missing table or constraint
    ''' makes the dictionary indexer throw KeyNotFoundException.
    ''' </summary>
    Friend ReadOnly Property GetFKStructure(ByVal fkSchema As String, ByVal FKTableName As String, ByVal fkname As String, ByVal ExecuteOnServer As TSQL.Server) As CompAndSync.FKProperties
        Get
            Dim FullTblName As String = IIf(mvarDBIsCaseSensitive, "[" & fkSchema & "].[" & FKTableName & "]", ("[" & fkSchema & "].[" & FKTableName & "]").ToLowerInvariant)
            Dim FullFKName As String = IIf(mvarDBIsCaseSensitive, fkname, fkname.ToLowerInvariant)
            Dim FKStore As Dictionary(Of String, Dictionary(Of String, CompAndSync.FKProperties)) = Me.GetFKDefinitions(ExecuteOnServer)

            GetFKStructure = FKStore(FullTblName)(FullFKName)
        End Get
    End Property


#End Region


#Region "Foreign Key Definitions"

    Private ReadOnly Property GetFKDefinitions(ByVal ExecuteOnServer As TSQL.Server) As Dictionary(Of String, Dictionary(Of String, CompAndSync.FKProperties))
        Get
            ' Source definitions are loaded once, with extended properties, and then served from
            ' g_dicForeignKeysSource. Target definitions are read from the server on every call
            ' and are never cached.
            If ExecuteOnServer = TSQL.Server.Source Then
                If g_dicForeignKeysSource.Count = 0 Then : FillSourceFKDefinitions(New List(Of CreateObjectScripts.SchemaObjectNameType))
                End If
                Return g_dicForeignKeysSource
            Else
                Return Me.GetFKDefinitionsWorker(String.Empty, String.Empty, String.Empty, TSQL.Server.Target)
            End If
        End Get
    End Property


#End Region

#Region "Compare FK Definitions"

    ''' <summary>
    ''' Returns True when no constraint present on both sides differs, and fills FKsDiffer with
    ''' [schema].[table].[name] for each one that does. Only constraints with the same table key and
    ''' name in both databases are compared, so keys on one side alone are not reported here.
    ''' Checking stops at the first mismatch among referenced schema and table, delete and update
    ''' actions, trust, disabled state, column count and the ordered column strings.
    ''' </summary>
    Friend Function NoFKsDiffer(ByRef FKsDiffer As Collection) As Boolean
        Dim FKS As CompAndSync.FKProperties
        Dim tmpFK As CompAndSync.FKProperties
        Dim FKSource As Dictionary(Of String, Dictionary(Of String, CompAndSync.FKProperties))
        Dim FKTarget As Dictionary(Of String, Dictionary(Of String, CompAndSync.FKProperties))

        'Compare foreign keys on source and target:
        Dim Found As Boolean

        FKsDiffer = New Collection

        FKSource = Me.GetFKDefinitions(TSQL.Server.Source)
        ' If either side has no keys at all, the result is True with an empty collection, since no
        ' pair can be compared.
        If FKSource.Count = 0 Then
            'Source database does not contain foreign keys or an error occurred during DB scan.
            Return True
        End If

        FKTarget = Me.GetFKDefinitions(TSQL.Server.Target)
        If FKTarget.Count = 0 Then
            'The Target datbase does not contain foreign keys or an error occurred ...
            Return True
        End If

        For Each uSchemaTable As KeyValuePair(Of String, Dictionary(Of String, CompAndSync.FKProperties)) In FKTarget

            If FKSource.ContainsKey(uSchemaTable.Key) Then

                For Each uFK As KeyValuePair(Of String, CompAndSync.FKProperties) In uSchemaTable.Value
                    'Foreign key exists in the target database: now check if it is also defined in the source
                    If FKSource(uSchemaTable.Key).ContainsKey(uFK.Key) Then
                        ' FK exists
                        FKS = FKSource(uSchemaTable.Key)(uFK.Key)
                        tmpFK = uFK.Value

                        Found = True

                        If mvarDBIsCaseSensitive Then
                            Found = (FKS.rk_schema = tmpFK.rk_schema)
                        Else
                            Found = (FKS.rk_schema.ToLowerInvariant = tmpFK.rk_schema.ToLowerInvariant)
                        End If

                        If Found Then
                            If mvarDBIsCaseSensitive Then
                                Found = (FKS.rk_table = tmpFK.rk_table)
                            Else
                                Found = (FKS.rk_table.ToLowerInvariant = tmpFK.rk_table.ToLowerInvariant)
                            End If
                        End If

                        If Found Then Found = (FKS.delete_referential_action = tmpFK.delete_referential_action)
                        If Found Then Found = (FKS.update_referential_action = tmpFK.update_referential_action)
                        If Found Then
                            Found = (FKS.is_not_trusted = tmpFK.is_not_trusted)
                            If Not Found Then
                                ' A differing trust flag is tolerated when
                                ' g_ForeignKeysInDeltaDBCpyNonTrusted lists the constraint as
                                ' [schema].[constraint name], a form that does not include the
                                ' table.
                                If Not g_ForeignKeysInDeltaDBCpyNonTrusted.Count = 0 Then
                                    If g_ForeignKeysInDeltaDBCpyNonTrusted.Contains("[" & FKS.fk_schema & "].[" & FKS.fk_name & "]") = True Then
                                        Found = True
                                    End If
                                End If
                            End If
                        End If
                        If Found Then Found = (FKS.is_disabled = tmpFK.is_disabled)
                        ' The strings keep key order, so the same columns listed in a different
                        ' order still count as a difference.
                        If Found Then Found = (FKS.fk_column_list.Count = tmpFK.fk_column_list.Count)
                        If Found Then
                            If mvarDBIsCaseSensitive Then
                                Found = (FKS.fk_columns.ToString = tmpFK.fk_columns.ToString)
                            Else
                                Found = (FKS.fk_columns.ToString.ToLowerInvariant = tmpFK.fk_columns.ToString.ToLowerInvariant)
                            End If
                        End If
                        If Found Then
                            If mvarDBIsCaseSensitive Then
                                Found = (FKS.rk_columns.ToString = tmpFK.rk_columns.ToString)
                            Else
                                Found = (FKS.rk_columns.ToString.ToLowerInvariant = tmpFK.rk_columns.ToString.ToLowerInvariant)
                            End If
                        End If

                        If Not Found Then
                            ' The entry uses the source's names in their original case, not the
                            ' possibly lower-cased dictionary keys.
                            FKsDiffer.Add(Item:="[" & FKS.fk_schema & "].[" & FKS.fk_table & "].[" & FKS.fk_name & "]")
                        End If

                    End If

                Next
            End If
        Next

        'OK return the result/report
        NoFKsDiffer = (FKsDiffer.Count = 0)

    End Function

#End Region

End Class
