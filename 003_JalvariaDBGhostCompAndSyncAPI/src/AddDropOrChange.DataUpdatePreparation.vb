#If Not MSSQL_DBG_LITE Then
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions

Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features
#End If

Partial Friend Class AddDropOrChange

#Region " Declarations "

    Private g_oTSQL As TSQL
    ''' <summary>
    ''' Created on first use in GetRecordSetsForUpdate, so that a second reader can be open
    ''' alongside one from g_oTSQL.
    ''' </summary>
    Private g_oTSQL2 As TSQL
    
    Private g_oCompareDBs As CompareDatabases
    
    ' series of variables storing the major version of each read/write connection
    ' so that we don't need to constantly check the connection server version
    ' via the g_oTSQL object
    Private mvarServerTargetMajorVersion    As Integer
    ''' <summary>
    ''' Read by GetAllColumnsInPKUQ, DisableTriggersForUpdate and GetVarbinaryMaxColumns.
    ''' GetXMLandLargeNVarcharColumns asks g_oTSQL.TargetServerVersion instead.
    ''' </summary>
    Private mvarServerSourceMajorVersion    As Integer

    Private mvarReservedValue As Integer

#End Region ' "Declarations"

#Region " Functions and Subs to create statements (to access through the GUI, without executing statements) "

#Region " Tables "

#Region " Primary/Unique Keys "

    ''' <summary>
    ''' Retrieves all columns in a PK or UQ constraint
    ''' </summary>
    Private Function GetAllColumnsInPKUQ(ByVal Schema As String, ByVal TableName As String, _
                ByVal KeyName As String, ByVal Server As TSQL.Server) As List(Of String)
        Dim i As Integer

        Dim sTempSQL As String
        Dim vTempVar As String = String.Empty
        Dim rs As SqlClient.SqlDataReader = Nothing

        ' Names are escaped twice: "]" is doubled for the bracketed identifier, then "'" is
        ' doubled because the identifier sits inside the object_id string literal. Example: a
        ' table named o'b] becomes [o''b]]] inside the quotes.
        sTempSQL = "declare @table_id int " & _
                            "set @table_id=object_id('[" & Replace(Replace(Schema, "]", "]]"), "'", "''") & _
                            "].[" & Replace(Replace(TableName, "]", "]]"), "'", "''") & "]')"
        Dim Result As New List(Of String)
        Try
            ' Major version 9 is SQL Server 2005, the first with the sys catalog views, so earlier
            ' servers take the sysindexes branch.
            i = IIf(Server = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion)

            If i < 9 Then   ' SQL 2000
                sTempSQL &= " select"
                sTempSQL &= " sc.[name]"
                sTempSQL &= " from"
                sTempSQL &= " sysindexes si"
                sTempSQL &= " join sysindexkeys ik on si.[id]=ik.[id] and ik.indid=si.indid"
                sTempSQL &= " join syscolumns sc on sc.[id]=ik.[id] and sc.colid=ik.colid"
                sTempSQL &= " where"
                sTempSQL &= " si.[id]=@table_id"
                ' On SQL 2000 the index behind a PK or UQ constraint carries the constraint's
                ' name, so the key is looked up by index name.
                sTempSQL &= " and si.[name]='" & Replace(KeyName, "'", "''") & "'"
            Else            ' SQL 2005 onwards
                sTempSQL &= " select"
                sTempSQL &= " sc.[name]"
                sTempSQL &= " from"
                sTempSQL &= " sys.key_constraints kc"
                sTempSQL &= " join sys.index_columns ic on ic.[object_id]=kc.parent_object_id and kc.unique_index_id=ic.index_id"
                sTempSQL &= " join sys.columns sc on sc.[object_id]=ic.[object_id] and sc.column_id=ic.column_id"
                sTempSQL &= " where"
                sTempSQL &= " kc.parent_object_id=@table_id"
                sTempSQL &= " and kc.[name]='" & Replace(KeyName, "'", "''") & "'"
            End If

            If Not g_oTSQL.ExecuteWithRs(Server, sTempSQL, vTempVar, rs) Then _
                Throw New Exception(vTempVar)

            ' There is no ORDER BY, so column order in the result is not guaranteed. A key name
            ' that is not found yields an empty list.
            Do While rs.Read
                Result.Add(CStr(rs.Item(0)))
            Loop
            Return Result
        Finally
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then _
                rs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes a given key (PK or UQ) name on the Target and iterates through all
    ''' PKs and UQs on the same table on the target, looking for a key that has
    ''' the exact same columns as the key we're looking for. Note that Byte order
    ''' of columns is not taken into consideration; nor is data type. We're
    ''' concentrating on identifying keys with the same columns.
    ''' </summary>
    ''' <param name="KeyColumnList">A list of column names on the key in question</param>
    ''' <param name="Schema">The schema of the table in question</param>
    ''' <param name="TableName">The table name of the table in question</param>
    Private Sub FindAndDropAllKeysAndRelatedFKs(ByVal KeyColumnList() As String, _
                                                ByVal Schema As String, ByVal TableName As String)

        Dim ColName As String
        Dim TempColList As List(Of String)
        Dim matchFound As Boolean
        Dim KeyName As String
        Dim ListOfKeysOnTarget As List(Of String)
        Dim ExclusiveListOfColumnsInKeyOnSource As List(Of String)
        Dim ListOfColumnsInKeyOnTarget As List(Of String)
        Dim FoundKeyName As String = String.Empty
        Dim sTempSQL As String = String.Empty

        ' improvement for times there are no differences; exit early
        If Not GlobalsAndUtilsModule.g_oUserSettings.CheckSchemaForMissingObjects Or _
                Not GlobalsAndUtilsModule.g_oUserSettings.CheckTables Then _
            Exit Sub

        ' Target keys are fetched once. Each one is then queried for its columns, one round trip
        ' per key.
        ListOfKeysOnTarget = GetAllPKsUQsForTable(Schema, TableName, TSQL.Server.Target)
        ExclusiveListOfColumnsInKeyOnSource = New List(Of String)
        ListOfColumnsInKeyOnTarget = New List(Of String)

        ' populate ExclusiveListOfColumnsInKeyOnSource
        For Each ColName In KeyColumnList
            ' When the comparison is case-insensitive, both sides are lower-cased with the
            ' invariant culture, here and in the target loop below, so Contains and Remove compare
            ' like with like.
            ExclusiveListOfColumnsInKeyOnSource.Add(IIf( _
                        g_oCompareDBs.ComparisonIsCaseSensitive, ColName, ColName.ToLowerInvariant()))
        Next ColName

        ' loop through keys on the target
        For Each KeyName In ListOfKeysOnTarget
            ' get the column names that correspond to the key name on the target
            TempColList = GetAllColumnsInPKUQ(Schema, TableName, KeyName, TSQL.Server.Target)

            ' add the source columns names for this PK/UQ to the target column
            ' list. Along the way, remove duplicates. Clear both lists afterwards.
            ListOfColumnsInKeyOnTarget.AddRange(ExclusiveListOfColumnsInKeyOnSource)

            ' this var will be set to false if an mismatch is encountered
            matchFound = True

            ' remove col from target col list if present
            For Each ColName In TempColList
                If g_oCompareDBs.ComparisonIsCaseSensitive = False Then _
                    ColName = ColName.ToLowerInvariant()
                ' Remove takes out one occurrence only, so a column repeated on the target uses up
                ' one source copy each time and fails once the copies run out.
                If ListOfColumnsInKeyOnTarget.Contains(ColName) Then
                    ' key is possibly a match
                    ' remove column from source column list (takes care of 'dupes')
                    ListOfColumnsInKeyOnTarget.Remove(ColName)
                Else
                    ' the key on the target doesn't correspond to the key on
                    ' the source; exit the loop as soon as we can (don't compare
                    ' additional columns)
                    matchFound = False
                    Exit For
                End If
            Next ColName

            ' A key matches only when every target column was found in the source list and nothing
            ' is left over. Example: source (A, B) against target (B, A) leaves 0 and matches.
            ' Target (A) leaves B behind, and target (A, B, C) stops at C. Column order never
            ' matters.
            If matchFound = True And ListOfColumnsInKeyOnTarget.Count = 0 Then
                ' we've come to a match!
                FoundKeyName = KeyName
                ' drop out of routine and go on to the next key on the source
                ' (no need to compare for this key)
                Exit For
            End If

            ' clear ListOfColumnsInKeyOnTarget so we can re-copy in
            ' the next iteration.
            ListOfColumnsInKeyOnTarget.Clear()
        Next

        ' If PK found on target is the same as the PK on the source then we
        ' leave the key - otherwise we remove the found key from the collection
        ' so we don't drop it
        ListOfKeysOnTarget.Remove(FoundKeyName)

        ' Only the first matching key is spared. Every other PK or UQ on the target table is
        ' dropped, including a second key with the same columns. A failed drop throws and leaves
        ' the remaining keys in place.
        For Each KeyName In ListOfKeysOnTarget
            If Not DropKey("[" & Schema & "].[" & TableName & "].[" & KeyName & "]", _
                            sTempSQL) Then
                Throw New Exception(sTempSQL)
            End If
        Next KeyName
    End Sub

#End Region ' "PK/UQ"

#Region " Triggers "

    ''' <summary>
    ''' This needs to be called before we insert or update data. Any triggers
    ''' on table on TARGET server has to be disabled.
    ''' </summary>
    Private Sub DisableTriggersForUpdate(ByVal TableSchema As String, _
                                         ByVal TableName As String)

        Dim sTempSQL As String = String.Empty
        Dim sExecSQL As String
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim TriggerName As String
        Dim sSchemaIdent As String = Replace(TableSchema, "]", "]]")
        Dim sTableIdent As String = Replace(TableName, "]", "]]")

        ' need to use a dictionary to ensure there are no duplicate entries
        ' for the following two types, even though it isn't strictly required
        ' for the global list dim'd at the class level for triggers
        Dim dicTriggersToDisable As New Dictionary(Of String, String)
        Dim TriggerKeyValuePair As KeyValuePair(Of String, String)

        Try
            ' Only triggers that are enabled now are listed, so the re-enable list never turns on
            ' a trigger that was already disabled before the sync. Version 8 and below read
            ' sysobjects, and later versions read sys.triggers.
            If mvarServerTargetMajorVersion <= 8 Then
                ' get a list of all triggers that need to be disabled *STILL*, and
                ' populate a global list of SQL statements that will be needed to
                ' re-enable the triggers we just disabled (if the option to re-enable
                ' is set)
                sExecSQL = "select" & _
                            " [name]" & _
                            " from" & _
                            " sysobjects" & _
                            " where" & _
                            " xtype='TR'" & _
                            " and objectproperty([id],'ExecIsTriggerDisabled')=0" & _
                            " and parent_obj=object_id('[" & Replace(sSchemaIdent, "'", "''") & "].[" & Replace(sTableIdent, "'", "''") & "]')"
            Else
                sExecSQL = "select" & _
                            " [name]" & _
                            " from" & _
                            " sys.triggers" & _
                            " where" & _
                            " is_disabled=0" & _
                            " and parent_id=object_id('[" & Replace(sSchemaIdent, "'", "''") & "].[" & Replace(sTableIdent, "'", "''") & "]')"
            End If

            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sExecSQL, sTempSQL, rs) Then _
                Throw New Exception(sTempSQL)

            ' loop and create two SQL statements.
            ' One set will be used to disable triggers, and the other
            ' will be used to re-enable triggers
            While rs.Read
                Dim sTriggerIdent As String = Replace(CStr(rs(0)), "]", "]]")
                ' The IF OBJECTPROPERTY guard makes the statement do nothing if the trigger is
                ' gone by the time it runs. The trigger is looked up under the table's schema,
                ' since a trigger lives in its parent table's schema.
                TriggerName = "IF OBJECTPROPERTY(OBJECT_ID('[" & Replace(sSchemaIdent, "'", "''") & "].[" & Replace(sTriggerIdent, "'", "''") & "]'),'IsTrigger')=1 " & vbCrLf
                TriggerName &= "ALTER TABLE [" & sSchemaIdent & "].[" & sTableIdent & "] DISABLE TRIGGER [" & sTriggerIdent & "]"
                Dim TriggerNameEnable As String = "IF OBJECTPROPERTY(OBJECT_ID('[" & Replace(sSchemaIdent, "'", "''") & "].[" & Replace(sTriggerIdent, "'", "''") & "]'),'IsTrigger')=1 " & vbCrLf
                TriggerNameEnable &= "ALTER TABLE [" & sSchemaIdent & "].[" & sTableIdent & "] ENABLE TRIGGER [" & sTriggerIdent & "]"
                ' The dictionary is keyed on the full disable statement, so each trigger is
                ' disabled and queued for re-enabling only once.
                If Not dicTriggersToDisable.ContainsKey(TriggerName) Then _
                    dicTriggersToDisable.Add(TriggerName, TriggerNameEnable)
                ' We don't do this inside of the while loop, because
                ' the DataReader object will have an active connection
                ' to the database, and with no MARS, if we fire adhoc
                ' SQL, an exception will be thrown.
            End While
            ' The reader must be closed before the statements below run on the target, as the
            ' comment above explains.
            rs.Close()

            For Each TriggerKeyValuePair In dicTriggersToDisable
                ' The enable statement is queued only after its disable succeeded. On the first
                ' failure the exception leaves earlier triggers disabled, with their enable
                ' statements already in g_EnableTriggerStatements.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, TriggerKeyValuePair.Key, sTempSQL) Then
                    ' add the trigger to the global list
                    g_EnableTriggerStatements.Add(TriggerKeyValuePair.Value)
                    ' save the statement we just executed if user wants 'em
                    CaptureSQL(String.Empty, TriggerKeyValuePair.Key, True)
                Else
                    Throw New Exception(sTempSQL)
                End If
            Next

        Finally
            ' ensure the DataReader object is always closed
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then _
                rs.Close()

            ' turn off whatever options we set, and re-set the original setting
            ResetSetOptions()
        End Try
    End Sub

#End Region ' "Triggers"

#End Region ' "Tables"

#Region " Views "

#End Region ' "Views"

#Region " Functions "

#End Region ' "Functions"

#Region " Sprocs (Storedprocs) "

#End Region ' "Sprocs"

#End Region ' "Functions and Subs to create statements"

#Region " Functions (Sql Variant) "

    ''' <summary>
    ''' Retrieves a fully qualified list of SQL Variant column names within
    ''' a table on a given server.
    ''' </summary>
    ''' <param name="TableSchema">The schema of the table to be tested.</param>
    ''' <param name="TableName">The name of the table to be tested.</param>
    ''' <param name="Server">Which server to execute against</param>
    ''' <returns>A list object containing the included column names.</returns>
    Private Function GetSQLVariantColumns(ByVal TableSchema As String, _
                                    ByVal TableName As String, _
                                    ByVal Server As TSQL.Server) As List(Of String)
        GetSQLVariantColumns = g_oCompareDBs.GetVariantColumnsNames( _
                                TableSchema, TableName, Server)
    End Function

    ' create a dictionary collection that stores identity columns - which
    ' in most cases will be an empty collection. We'll add identity columns
    ' to the collection as needed (when we run the CreateTableInsertSQL()
    ' function we'll add the column to the list)
    ' the dic object will be passed ByRef to the routine below so we aren't
    ' building the object at every call to this function
    ' col will pass in all columns in the table that are part fo the pk/uq/fk
    ' as well as any other columns that have changed their data and so need
    ' to be updated
    ' we'll populate the DIC with the columns that need to be handled separately
    ' we'll return a string to be able to update the SQL statement variable
    ' that changes the options to allow identity inserts and the 'templated'
    ' columns that need to be utilised in the 'run once for each row' section
    ' of the update script, executes for each new row to be inserted
    ' The sDeclareStatement string variable will be used to populate the
    ' statement that variables will be defined in.
    ' We need to declare all statements either inside the conditional block
    ' that code will execute in (if create required) or below the exists() if the
    ' table exists but needs to be updated
    ''' <summary>
    ''' Populates the a collection and an SQL statement string with SQL
    ''' Server variables that need to be declared in order to utilise some
    ''' more complex datatypes. (i.e: Images, Binary/Varbinary(max) and Xml)
    ''' </summary>
    ''' <param name="dicColumnsAsVariables">An ordinal dictionary of columns
    '''        names to variable names (that is passed around to all functions
    '''        that require such info). (used to pass a string var ByRef)</param>
    ''' <param name="TableSchema">The table schema</param>
    ''' <param name="TableName">The name of the table that this applies to.</param>
    ''' <param name="ExecOnServer">The server that the SQL statement should
    '''        execute against.</param>
    ''' <param name="sDeclareStatement">A string containing the series of 
    '''        DECLARE statements needed to create the variables used.
    '''        (used to pass a string var ByRef)</param>
    Private Sub GetVarbinaryMaxColumns(ByRef dicColumnsAsVariables As _
            Dictionary(Of String, String), ByVal TableSchema As String, _
            ByVal TableName As String, ByVal ExecOnServer As TSQL.Server, _
            ByRef sDeclareStatement As String)
        Dim sTempSQL As String = String.Empty
        Dim sExecSQL As String
        Dim rs As SqlClient.SqlDataReader = Nothing

        Try
            ' The dictionary is created here only when the caller passes Nothing, with the
            ' comparer chosen by case sensitivity. Because it is ByRef, the caller receives it.
            If dicColumnsAsVariables Is Nothing Then
                If g_oCompareDBs.ComparisonIsCaseSensitive Then
                    dicColumnsAsVariables = New Dictionary( _
                        Of String, String)(StringComparer.InvariantCulture)
                Else
                    dicColumnsAsVariables = New Dictionary( _
                        Of String, String)(StringComparer.InvariantCultureIgnoreCase)
                End If
            End If

            Dim ServerMajorVers As Short
            If ExecOnServer = TSQL.Server.Source Then _
                ServerMajorVers = mvarServerSourceMajorVersion _
            Else ServerMajorVers = mvarServerTargetMajorVersion
            ' varbinary(max) exists only from SQL 2005 onward, so older servers add no variables.
            If ServerMajorVers < 9 Then Exit Sub ' skip if SQL 2000

            ' varbinary(max) columns of the table
            sExecSQL = "select" & _
                        " sc.[name]" & _
                        " ,st.[name]" & _
                        " from" & _
                        " sys.columns sc" & _
                        " join sys.types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id" & _
                        " where" & _
                        " st.[name]='varbinary'" & _
                        " and sc.max_length<=0" & _
                        " and sc.[object_id]=object_id('[" & Replace(Replace(TableSchema, "]", "]]"), "'", "''") & _
                        "].[" & Replace(Replace(TableName, "]", "]]"), "'", "''") & "]')"

            ' max_length is -1 for (max) types, which is why the filter uses max_length<=0.
            If Not g_oTSQL.ExecuteWithRs(ExecOnServer, sExecSQL, sTempSQL, rs) Then _
                Throw New Exception(sTempSQL)

            ' Declarations are appended to whatever sDeclareStatement already holds. This Sub
            ' never clears it.
            Dim tempList As New List(Of String)
            Dim sDeclaredVar As String
            Dim IncrementalNoIfSameVarFound As Integer

            While rs.Read
                ' to avoid name collision with schema names in SQL 2005
                ' e.g: table that uses the "event" schema and has an XML type
                ' column named "event" as well
                sDeclaredVar = "@" & RemoveInvalidCharacters(CStr(rs(0)))
                ' remove spaces if any column names have spaces
                If InStr(1, sDeclaredVar, " ") Then _
                    sDeclaredVar = Replace(sDeclaredVar, " ", "")

                ' if var name already exists, add incremental no to back of var name
                IncrementalNoIfSameVarFound = 0
                ' Clashes are resolved by appending the counter to the already suffixed name. If
                ' @Data is taken it becomes @Data1, and if that is taken too it becomes @Data12.
                ' tempList is local, so names are unique only within one call.
                While tempList.Contains(sDeclaredVar)
                    IncrementalNoIfSameVarFound += 1
                    sDeclaredVar &= IncrementalNoIfSameVarFound
                End While

                ' We have to add a column to the dictionary as the insert row
                ' statement is going to need to populate this column with 
                ' the specified file contents.
                tempList.Add(sDeclaredVar)
                ' Add throws if the column is already a key. With the case-insensitive comparer,
                ' that includes names differing only by case.
                dicColumnsAsVariables.Add(CStr(rs(0)), sDeclaredVar)

                ' we need to build the variable into the declaration list
                sDeclareStatement &= "DECLARE " & sDeclaredVar & " " & _
                    CStr(rs(1)) & "(max)" & vbCrLf
            End While
        Finally
            ' ensure the DataReader object is always closed
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then _
                rs.Close()
        End Try
    End Sub

    ' add any large nvarchar length columns to the collection (including XML)
    ''' <summary>
    ''' Takes the datatype from the field on the target server if the
    ''' scripts will be run to update existing tables, or from the 
    ''' source if a routine will be added to create a table (at present,
    ''' in the future a variable length nvarchar type could be altered only
    ''' and not dropped/created) and captures and XML or nvarchar(max/4000)
    ''' column. Always use the 2nd parameter for the target server to ensure
    ''' that we are using the most limiting scenario. (we will assume the
    ''' source server is capable of holding data of max lengths at all times.
    ''' </summary>
    ''' <param name="dicColumnsAsVariables">An ordinal dictionary of columns
    '''        names to variable names (that is passed around to all functions
    '''        that require such info). (used to pass a string var ByRef)</param>
    ''' <param name="TableSchema">The table schema</param>
    ''' <param name="TableName">The name of the table that this applies to.</param>
    ''' <param name="sDeclareStatement">A string containing the series of 
    '''        DECLARE statements needed to create the variables used.
    '''        (used to pass a string var ByRef)</param>
    Private Sub GetXMLandLargeNVarcharColumns(ByRef dicColumnsAsVariables As _
            Dictionary(Of String, String), ByVal TableSchema As String, _
            ByVal TableName As String, ByRef sDeclareStatement As String)
        Dim sTempSQL As String = String.Empty
        Dim sExecSQL As String
        Dim IncrementalNoIfSameVarFound As Integer
        Dim tempList As New List(Of String)
        Dim rs As SqlClient.SqlDataReader = Nothing

        Try
            If dicColumnsAsVariables Is Nothing Then
                If g_oCompareDBs.ComparisonIsCaseSensitive Then
                    dicColumnsAsVariables = New Dictionary( _
                        Of String, String)(StringComparer.InvariantCulture)
                Else
                    dicColumnsAsVariables = New Dictionary( _
                        Of String, String)(StringComparer.InvariantCultureIgnoreCase)
                End If
            End If

            ' The declaration string is reset here, so DECLAREs built before this call are
            ' discarded. GetVarbinaryMaxColumns appends instead, so only its calls made after this
            ' one keep their text.
            sDeclareStatement = String.Empty

            Dim sObjectLiteral As String = Replace(Replace(TableSchema, "]", "]]"), "'", "''") & _
                "].[" & Replace(Replace(TableName, "]", "]]"), "'", "''")

            ' This always reads the target, using g_oTSQL.TargetServerVersion rather than the
            ' cached version field. On SQL 2000 only 8000-byte character columns qualify, and the
            ' st2 join resolves user types to their base type.
            If g_oTSQL.TargetServerVersion <= 8 Then
                sExecSQL = "select sc.[name],sc.length,st2.[name] from syscolumns sc join systypes st on st.xtype=sc.xtype and st.xusertype=sc.xusertype join systypes st2 on st2.xtype=st.xtype and st2.xusertype=st2.xtype where sc.[id]=object_id('[" & sObjectLiteral & "]') and sc.length=8000 and st2.name in ('nvarchar','varchar','char','nchar')"
            Else
                ' can use master.sys.system_types instead of user's version again
                sExecSQL = "select sc.[name],sc.max_length,st2.[name] from sys.columns sc join sys.types st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id join sys.types st2 on st2.system_type_id=st.system_type_id and st2.is_user_defined=0 where sc.[object_id]=object_id('[" & sObjectLiteral & "]') and (sc.max_length<=0 or sc.max_length=8000) and st2.name in ('xml','nvarchar','varchar','char','nchar')" & IIf(g_oTSQL.TargetServerVersion >= 10, " and sc.is_column_set=0", String.Empty)
            End If

            ' From SQL 2005, max_length<=0 catches (max) columns and xml, while 8000 catches
            ' full-width char/varchar and nchar/nvarchar(4000). is_column_set exists only from SQL
            ' 2008 (version 10), so that filter is added only there.
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sExecSQL, sTempSQL, rs) Then _
                Throw New Exception(sTempSQL)

            While rs.Read
                ' to avoid name collision with schema names in SQL 2005
                ' e.g: table that uses the "event" schema and has an XML type
                ' column named "event" as well
                Dim sDeclaredVar As String
                sDeclaredVar = "@" & RemoveInvalidCharacters(CStr(rs(0)))
                ' remove spaces if any col have spaces in name
                If sDeclaredVar.Contains(" ") Then _
                    sDeclaredVar = sDeclaredVar.Replace(" ", String.Empty)

                ' if var name already exists, add incremental no to back of var name
                IncrementalNoIfSameVarFound = 0
                While tempList.Contains(sDeclaredVar)
                    IncrementalNoIfSameVarFound += 1
                    sDeclaredVar &= IncrementalNoIfSameVarFound
                End While

                ' We have to add a column to the dictionary as the insert row
                ' statement is going to need to populate this column with 
                ' the specified file contents.
                tempList.Add(sDeclaredVar)
                ' An existing mapping for the column is kept, but a DECLARE is still written for
                ' the newly generated name.
                If Not dicColumnsAsVariables.ContainsKey(CStr(rs(0))) Then _
                    dicColumnsAsVariables.Add(CStr(rs(0)), sDeclaredVar)

                ' xml is tested first because its max_length is also -1, and "xml(max)" is not
                ' valid T-SQL.
                If rs(2) = "xml" Then
                    sDeclareStatement &= "DECLARE " & sDeclaredVar & " " & _
                        CStr(rs(2)) & vbCrLf
                ElseIf rs(1) <= 0 Then ' if < 0 or -1, then value is max
                    ' we need to build the variable into the declaration list
                    sDeclareStatement &= "DECLARE " & sDeclaredVar & " " & _
                        CStr(rs(2)) & "(max)" & vbCrLf
                ElseIf rs(2) = "nvarchar" Or rs(2) = "nchar" Then
                    ' 8000 bytes of nchar/nvarchar hold 4000 characters, so an nvarchar column
                    ' with max_length 8000 is declared nvarchar(4000). char/varchar keep 8000.
                    sDeclareStatement &= "DECLARE " & sDeclaredVar & " " & _
                        CStr(rs(2)) & "(4000)" & vbCrLf
                Else
                    sDeclareStatement &= "DECLARE " & sDeclaredVar & " " & _
                        CStr(rs(2)) & "(8000)" & vbCrLf
                End If
            End While
        Finally
            ' ensure the DataReader object is always closed
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then _
                rs.Close()
        End Try
    End Sub

#End Region ' "SqlVariant"

#Region " Data "

    ' in the event of a all records updated, we need to get the data
    ''' <summary>
    ''' Returns two recordsets, one for the source, and one for the target,
    ''' containing a list of records that are different, including any
    ''' new records on the source that differ to any existing records on
    ''' the target.
    ''' </summary>
    ''' <param name="rsSource">Recordset that will contain target records
    '''        on source.</param>
    ''' <param name="rsTarget">Recordset that will contain target records
    '''        on target.</param>
    ''' <param name="tableRules">The rules for this table comparison</param>
    Private Sub GetRecordSetsForUpdate(ByRef rsSource As SqlClient.SqlDataReader, _
            ByRef rsTarget As SqlClient.SqlDataReader, _
            ByVal tableRules As CompAndSync.DataComparisonOptionsForTables)

        Dim blnTempBool As Boolean
        Dim sSQL As String
        ' ReSharper disable TooWideLocalVariableScope
        Dim dColumns As Dictionary(Of String, String)
        ' ReSharper restore TooWideLocalVariableScope
        Dim sTempSQL As String = String.Empty

        ' rsSource is still open when rsTarget is fetched, so the second query goes through a
        ' second TSQL instance. It is created on first use and kept for later calls.
        If g_oTSQL2 Is Nothing Then _
            g_oTSQL2 = New TSQL

        ' Both readers are returned open, and closing them is left to the caller.
        Select Case GlobalsAndUtilsModule.g_oUserSettings.DataComparisonScenario
            Case clsUserSettings.DataComparisonScenarios.UseSource, _
                clsUserSettings.DataComparisonScenarios.UseTarget
                ' Both queries run on the same server: the source for UseSource, the target for
                ' UseTarget. They differ only in the third argument to
                ' GetCountOfRowsThatDifferSQL.
                sSQL = g_oCompareDBs.GetCountOfRowsThatDifferSQL( _
                    tableRules, False, True, False)

                If GlobalsAndUtilsModule.g_oUserSettings.DataComparisonScenario = _
                        clsUserSettings.DataComparisonScenarios.UseSource Then

                    blnTempBool = g_oTSQL.ExecuteWithRs( _
                        TSQL.Server.Source, sSQL, sTempSQL, rsSource)
                Else
                    ' In the UseTarget case the target's rows still arrive in rsSource.
                    blnTempBool = g_oTSQL.ExecuteWithRs( _
                        TSQL.Server.Target, sSQL, sTempSQL, rsSource)
                End If
                If Not blnTempBool Then _
                    Throw New Exception(sTempSQL)

                sSQL = g_oCompareDBs.GetCountOfRowsThatDifferSQL( _
                    tableRules, False, False, False)

                If GlobalsAndUtilsModule.g_oUserSettings.DataComparisonScenario = _
                    clsUserSettings.DataComparisonScenarios.UseSource Then

                    blnTempBool = g_oTSQL2.ExecuteWithRs( _
                        TSQL.Server.Source, sSQL, sTempSQL, rsTarget)
                Else
                    blnTempBool = g_oTSQL2.ExecuteWithRs( _
                        TSQL.Server.Target, sSQL, sTempSQL, rsTarget)
                End If
                If Not blnTempBool Then _
                    Throw New Exception(sTempSQL)
            Case Else ' default route
                ' One dictionary instance is shared by both calls.
                dColumns = New Dictionary(Of String, String)
                rsSource = Me.GetDataViaDBGForUpdate(tableRules, True, dColumns)
                rsTarget = Me.GetDataViaDBGForUpdate(tableRules, False, dColumns)
        End Select
    End Sub

    ''' <summary>
    ''' Compares two field values in 2 data readers
    ''' </summary>
    ''' <param name="RS1">Data reader object from DB one</param>
    ''' <param name="RS2">Data reader object from DB two</param>
    ''' <param name="Field">The ordinal number of the column in a reader
    '''        object.</param>
    Private Function FieldValuesEqual(ByRef RS1 As SqlClient.SqlDataReader, _
                                      ByRef RS2 As SqlClient.SqlDataReader, _
                                      ByVal Field As Integer) As Boolean
        Dim fieldType As String
        ' These starting values are overwritten on every path that reaches the comparison.
        Dim src As String = "a"
        Dim trg As String = "z"

        ' Two NULLs count as equal, and one NULL against a value counts as different. Example:
        ' NULL vs NULL gives True, NULL vs 0 gives False.
        If IsDBNull(RS1(Field)) Or IsDBNull(RS2(Field)) Then
            ' if we got here, row lengths are equal - just not the content.
            ' Therefore, the column lengths will be of the same type
            ' in both instances. Essentially, if the data in these columns
            ' are different, return False, else True.
            FieldValuesEqual = IsDBNull(RS1(Field)) And IsDBNull(RS2(Field))
            Exit Function
        End If

        ' The type name is read from RS1 only, so both readers must hold the same type at this
        ' ordinal.
        fieldType = RS1.GetDataTypeName(Field)
        Select Case fieldType
            ' if TEXT or NTEXT, read the values as strings
            Case "text", "ntext"
                src = RS1.GetString(Field)
                trg = RS2.GetString(Field)
            Case "binary", "varbinary", "image"
                ' we can't get the string for these data types (so we convert)
                src = BinaryToHex(CType(RS1(Field), Array))
                trg = BinaryToHex(CType(RS2(Field), Array))
            Case Else
                ' Other types compare by their ToString text, so two values are equal here exactly
                ' when they format identically in the current culture.
                src = RS1(Field).ToString()
                trg = RS2(Field).ToString()
        End Select
        FieldValuesEqual = (src = trg)
    End Function

#End Region ' "Data"

End Class
