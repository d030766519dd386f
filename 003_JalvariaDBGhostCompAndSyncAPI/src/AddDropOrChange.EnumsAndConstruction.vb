' Builds the foreign-key analysis and statement-execution helpers for this class. The constructor
' creates the TSQL helper, records source and target server major versions and captures the
' current SET options. TableHasCircularReferences asks TableHasReferencingTables for incoming
' keys, reads outgoing keys through GetReferencedTablesRecordset, and calls the recursive
' CircularReferenceExists to find keys that lie on a cycle. It returns those keys as pairs of
' disable and enable scripts. ExecuteSQLWithMessages runs a batch against the target and inspects
' the messages it returns for missing-object dependency errors, while SplitStatements cuts a
' script into batches at GO separators.
Option Strict Off
Option Explicit On
Imports System.Text
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

Partial Friend Class AddDropOrChange

    Private ListOfTablesRecreated As New List(Of String)
    Private dicSP_Permissions As New Dictionary(Of String, List(Of String))
    Private dicUDF_Permissions As New Dictionary(Of String, List(Of String))
    Private dicAggFunction_Permissions As New Dictionary(Of String, List(Of String))
    Private dicSequence_Permissions As New Dictionary(Of String, List(Of String))
    Private dicView_Permissions As New Dictionary(Of String, List(Of String))
    Private _DependantChildObjectsWorkingCopy As New Dictionary(Of String, List(Of String()))
    Private _ViewStatements As New List(Of String)
    Private _UDFStatements As New List(Of String)

    Private mvarFullTextInstalledQueryRan As Boolean = False

    ''' <summary>
    ''' Values start at 1. The progress handler further down raises the event with Inserting.
    ''' </summary>
    Public Enum DataOperation As Integer
        Deleting = 1
        Inserting = 2
        Updating = 3
        RelatedDataInsert = 4
    End Enum
    ''' <summary>
    ''' The operation is passed ByRef. When the raiser passes an enum constant, as the BCP progress
    ''' handler does, VB passes a temporary copy, so any value the handler assigns is not seen by
    ''' the raiser.
    ''' </summary>
    Public Delegate Sub DataStatementExecutingEventHandler(ByRef Operation As AddDropOrChange.DataOperation)

    Private Enum ColumnInfo As Integer
        ColumnName = 0
        Value = 1
        Datatype = 2
    End Enum

    ''' <summary>
    ''' Numbered 1 to 3 even though the member names run from level0 to level2, so the numeric value
    ''' is one more than the level in each name.
    ''' </summary>
    Public Enum ExtPropLevel As Integer
        level0 = 1
        level1 = 2
        level2 = 3
    End Enum

    ''' <summary>
    ''' Both parameters are ByRef, so anything a handler assigns to them flows back to the code that
    ''' raised the event.
    ''' </summary>
    Public Delegate Sub AppRoleRequiresPasswordEventHandler(ByRef sPWD As String, ByRef RoleName As String)

#Region "Initialisation"

    ''' <summary>
    ''' The order matters. The TSQL helper must exist before its SourceServerVersion and
    ''' TargetServerVersion are read into the version fields that the query builders below branch
    ''' on.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        g_oTSQL = New TSQL
        g_oCompareDBs = g_oCompareDatabases

        Me.mvarServerSourceMajorVersion = g_oTSQL.SourceServerVersion
        Me.mvarServerTargetMajorVersion = g_oTSQL.TargetServerVersion

        Me.mvarConnectionSetOptions = Me.GetCurrentSetOptions
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

#End Region

#Region "Misc functions"

    Private Enum ObjectExistsType As Integer
        View = 0
        StoredProcedure = 1
        UserDefinedFunction = 2
        Trigger = 3
        Sequence = 4
    End Enum

    Private Enum SequenceUpdateType As Integer
        alter = 1
        dropcreate = 2
    End Enum

    ''' <summary>
    ''' Returns an open reader with one row per enabled foreign key that this table holds on another
    ''' table. Each row has ReferencedTable as "[schema].[table]" and key as the constraint name.
    ''' Self-references are excluded. The caller owns the reader and must close it. A failed query
    ''' is rethrown as an exception carrying the server's message.
    ''' </summary>
    Private Function GetReferencedTablesRecordset(ByVal ExecOnServer As TSQL.Server, ByVal TableSchema As String, ByVal TableName As String) As SqlClient.SqlDataReader

        Dim sSQL As String, sErrorMessage As String, rs As SqlClient.SqlDataReader

        sErrorMessage = String.Empty
        rs = Nothing

        Dim CurrentServerVersion As Integer
        If ExecOnServer = TSQL.Server.Source Then
            CurrentServerVersion = Me.mvarServerSourceMajorVersion
        Else
            CurrentServerVersion = Me.mvarServerTargetMajorVersion
        End If

        ' Version 8 or lower uses the legacy sysforeignkeys table with objectproperty and
        ' user_name. Version 9 and above uses sys.foreign_keys. For example, a target at version
        ' 10 takes the Else branch.
        If CurrentServerVersion <= 8 Then
            sSQL = "select"
            sSQL = sSQL & " ReferencedTable = '[' + user_name(objectproperty(rkeyid,'OwnerId')) + '].[' + object_name(rkeyid) + ']'"
            sSQL = sSQL & ",[key]=object_name(constid)"
            sSQL = sSQL & " from"
            sSQL = sSQL & " sysforeignkeys"
            sSQL = sSQL & " where"
            sSQL = sSQL & " objectproperty(constid,'CnstIsDisabled')=0"
            sSQL = sSQL & " and fkeyid <> rkeyid"
            ' Single quotes are doubled because the names sit inside a T-SQL string literal. For
            ' example, O'Brien becomes O''Brien.
            sSQL = sSQL & " and fkeyid = object_id('[" & Replace(TableSchema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')"
        Else
            sSQL = "select"
            sSQL = sSQL & " ReferencedTable = '[' + schema_name(objectproperty(referenced_object_id,'SchemaId')) + '].[' + object_name(referenced_object_id) + ']'"
            sSQL = sSQL & ",[key]=[name]"
            sSQL = sSQL & " from"
            sSQL = sSQL & " sys.foreign_keys"
            sSQL = sSQL & " where"
            sSQL = sSQL & " is_disabled = 0"
            sSQL = sSQL & " and parent_object_id <> referenced_object_id"
            sSQL = sSQL & " and parent_object_id = object_id('[" & Replace(TableSchema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')"
        End If

        If g_oTSQL.ExecuteWithRs(ExecOnServer, sSQL, sErrorMessage, rs) = False Then
            Throw New Exception(sErrorMessage)
        End If

        GetReferencedTablesRecordset = rs

    End Function

    ''' <summary>
    ''' Depth-first search from sReferencedTable along outgoing foreign keys. It returns True as
    ''' soon as a path leads back to the original table. The same dicCheckedTables list object is
    ''' shared by every recursive call and acts as the visited set.
    ''' </summary>
    Private Function CircularReferenceExists(ByVal sOriginalOwner As String, ByVal sOriginalTableName As String, ByVal sReferencedTable As String, ByRef dicCheckedTables As List(Of String), ByVal ExecOnServer As TSQL.Server) As Boolean

        Dim ReferencingTables As List(Of String) = Nothing, rs As SqlClient.SqlDataReader = Nothing

        Try

            ' A table already visited is not expanded again. This stops recursion on cycles that
            ' don't include the original table, for example A to B to C to B.
            If dicCheckedTables.Contains(sReferencedTable) Then
                Return False
            End If

            dicCheckedTables.Add(sReferencedTable)

            Dim sTableSchema As String, sTableName As String

            ' For example, "[dbo].[Order]" splits into "[dbo" and "Order]". The first opening
            ' bracket is stripped from the schema and every closing bracket from the name.
            Dim SchemaAndTable As String() = Split(sReferencedTable, "].[")
            sTableSchema = Replace(SchemaAndTable(0), "[", "", 1, 1)
            sTableName = Replace(SchemaAndTable(1), "]", "")

            CircularReferenceExists = False

            ' Outgoing keys are only followed for a table that some other table references. Every
            ' table reached here is referenced by the previous table in the path, so this mainly
            ' reflects whether that key is visible to the INFORMATION_SCHEMA query.
            If TableHasReferencingTables(sTableSchema, sTableName, ReferencingTables, ExecOnServer) Then
                rs = GetReferencedTablesRecordset(ExecOnServer, sTableSchema, sTableName)
                Dim ReferencedTables As New List(Of String)
                Do While rs.Read
                    ReferencedTables.Add(rs.Item("ReferencedTable"))
                Loop
                ' The referenced names are buffered into a list and the reader is closed before
                ' recursing, so no reader stays open while the nested calls open their own.
                rs.Close()
                For Each sTableName In ReferencedTables
                    Select Case sTableName
                        ' The match is against the exact bracketed form "[owner].[table]" that
                        ' GetReferencedTablesRecordset builds.
                        Case "[" & sOriginalOwner & "].[" & sOriginalTableName & "]"
                            Return True
                        Case Else
                            If CircularReferenceExists(sOriginalOwner, sOriginalTableName, sTableName, dicCheckedTables, ExecOnServer) Then
                                Return True
                            End If
                    End Select
                Next
            End If
        Finally
            ' Covers exceptions and the early Return paths, which can leave the reader open.
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Fills DisableEnableFKs with a fresh map whose key is a disable script and whose value is the
    ''' matching enable script. Phase one covers this table's outgoing keys that lie on a cycle.
    ''' Phase two then covers other tables' keys pointing at this table. Returns False without any
    ''' further query when no other table references this one, since a cycle through it needs an
    ''' incoming key.
    ''' </summary>
    Private Function TableHasCircularReferences(ByVal TableOwner As String, ByVal TableName As String, ByRef DisableEnableFKs As Dictionary(Of String, String), ByVal ExecOnServer As TSQL.Server) As Boolean

        Dim ReferencingTables As List(Of String) = Nothing

        TableHasCircularReferences = False

        Dim AdHocTableSchema As String, AdHocTableName As String, rs As SqlClient.SqlDataReader = Nothing

        Try

            DisableEnableFKs = New Dictionary(Of String, String)

            If TableHasReferencingTables(TableOwner, TableName, ReferencingTables, ExecOnServer) Then
                rs = GetReferencedTablesRecordset(ExecOnServer, TableOwner, TableName)
                ' Rows are deduplicated by referenced table, so when two keys point at the same
                ' table only the first constraint name read is kept.
                If rs.HasRows Then
                    Dim _ReferencedTables As New Dictionary(Of String, String)
                    While rs.Read
                        If Not _ReferencedTables.ContainsKey(rs.Item("ReferencedTable")) Then
                            _ReferencedTables.Add(rs.Item("ReferencedTable"), rs.Item("key"))
                        End If
                    End While
                    rs.Close()

                    For Each kvp As KeyValuePair(Of String, String) In _ReferencedTables

                        Dim CircularReferencesCheckedTables As New List(Of String)

                        If CircularReferenceExists(TableOwner, TableName, kvp.Key, CircularReferencesCheckedTables, ExecOnServer) Then
                            Dim sDisableFK As String, sEnableFK As String
                            ' When both settings are on, the key is dropped and the enable script
                            ' is empty. Otherwise the key is switched to NOCHECK, with a CHECK
                            ' script to restore it.
                            If g_oUserSettings.CheckTables And g_oUserSettings.CheckSchemaForMissingObjects Then
                                sDisableFK = "/* Foreign key is being removed temporarily as it is part of a circular reference */" & vbNewLine
                                ' The OBJECTPROPERTY guard makes the script do nothing when the
                                ' constraint no longer exists as a foreign key under this schema.
                                sDisableFK = sDisableFK & "IF OBJECTPROPERTY(OBJECT_ID('[" & TableOwner & "].[" & kvp.Value & "]'),'IsForeignKey')=1" & vbNewLine
                                sDisableFK = sDisableFK & "ALTER TABLE [" & TableOwner & "].[" & TableName & "] DROP CONSTRAINT [" & kvp.Value & "]"
                                sEnableFK = String.Empty
                            Else
                                sDisableFK = "/* Foreign key is being disabled as it is part of a circular reference */" & vbNewLine
                                sDisableFK = sDisableFK & "IF OBJECTPROPERTY(OBJECT_ID('[" & TableOwner & "].[" & kvp.Value & "]'),'IsForeignKey')=1" & vbNewLine
                                sDisableFK = sDisableFK & "ALTER TABLE [" & TableOwner & "].[" & TableName & "] NOCHECK CONSTRAINT [" & kvp.Value & "]"
                                sEnableFK = "IF OBJECTPROPERTY(OBJECT_ID('[" & TableOwner & "].[" & kvp.Value & "]'),'IsForeignKey')=1" & vbNewLine
                                sEnableFK = sEnableFK & "ALTER TABLE [" & TableOwner & "].[" & TableName & "] CHECK CONSTRAINT [" & kvp.Value & "]"
                            End If
                            ' The map is keyed by the disable script, so the same constraint
                            ' reached twice is added only once.
                            If Not DisableEnableFKs.ContainsKey(sDisableFK) Then
                                DisableEnableFKs.Add(sDisableFK, sEnableFK)
                            End If
                        End If
                    Next

                    ' The result set here acts as the gate for phase two below.
                    TableHasCircularReferences = DisableEnableFKs.Count <> 0

                Else
                    rs.Close()
                End If

                ' Walks the referencing tables collected by TableHasReferencingTables above and
                ' considers only their keys that point back at this table.
                If TableHasCircularReferences Then

                    'check all referencing tables and add their foreign keys to be recreated
                    For Each sTable As String In ReferencingTables

                        Dim ReferencedSchemaTable As String() = Split(sTable, "].[")
                        AdHocTableSchema = Replace(ReferencedSchemaTable(0), "[", "", 1, 1)
                        AdHocTableName = Replace(ReferencedSchemaTable(1), "]", "")

                        rs = GetReferencedTablesRecordset(ExecOnServer, AdHocTableSchema, AdHocTableName)

                        If rs.HasRows Then
                            Dim _ReferencedTables As New Dictionary(Of String, String)
                            While rs.Read
                                If Not _ReferencedTables.ContainsKey(rs.Item("ReferencedTable")) Then
                                    _ReferencedTables.Add(rs.Item("ReferencedTable"), rs.Item("key"))
                                End If
                            End While
                            rs.Close()
                            For Each kvp As KeyValuePair(Of String, String) In _ReferencedTables
                                Select Case kvp.Key
                                    ' Unlike phase one, these keys are always disabled and
                                    ' re-enabled with NOCHECK and CHECK, whatever the user
                                    ' settings are.
                                    Case "[" & TableOwner & "].[" & TableName & "]"
                                        Dim CircularReferencesCheckedTables As New List(Of String)
                                        ' The cycle is tested from the referencing table's side,
                                        ' so only keys that are themselves part of a loop are
                                        ' added.
                                        If CircularReferenceExists(AdHocTableSchema, AdHocTableName, kvp.Key, CircularReferencesCheckedTables, ExecOnServer) Then
                                            Dim sDisableFK As String, sEnableFK As String
                                            sDisableFK = "/* Foreign key is being disabled as it is part of a circular reference */" & vbNewLine
                                            sDisableFK = sDisableFK & "IF OBJECTPROPERTY(OBJECT_ID('[" & AdHocTableSchema & "].[" & kvp.Value & "]'),'IsForeignKey')=1" & vbNewLine
                                            sDisableFK = sDisableFK & "ALTER TABLE [" & AdHocTableSchema & "].[" & AdHocTableName & "] NOCHECK CONSTRAINT [" & kvp.Value & "]"
                                            sEnableFK = "IF OBJECTPROPERTY(OBJECT_ID('[" & AdHocTableSchema & "].[" & kvp.Value & "]'),'IsForeignKey')=1" & vbNewLine
                                            sEnableFK = sEnableFK & "ALTER TABLE [" & AdHocTableSchema & "].[" & AdHocTableName & "] CHECK CONSTRAINT [" & kvp.Value & "]"
                                            If Not DisableEnableFKs.ContainsKey(sDisableFK) Then
                                                DisableEnableFKs.Add(sDisableFK, sEnableFK)
                                            End If
                                        End If
                                End Select
                            Next
                        Else
                            rs.Close()
                        End If
                    Next
                End If

                ' Recomputed so that keys added in phase two are counted. Without any referencing
                ' tables the function keeps its initial False.
                TableHasCircularReferences = DisableEnableFKs.Count <> 0

            End If

        Finally
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Lists the distinct other tables, as "[schema].[table]", that hold a foreign key pointing at
    ''' this table, and returns whether there was at least one. ReferencingTables is replaced with a
    ''' new list on every call. A query failure throws.
    ''' </summary>
    Private Function TableHasReferencingTables(ByVal TableOwner As String, ByVal TableName As String, ByRef ReferencingTables As List(Of String), ByVal ExecOnServer As TSQL.Server) As Boolean

        Dim sError As String, rs As SqlClient.SqlDataReader

        sError = String.Empty
        rs = Nothing

        Dim sSQL As String

        Try

            ReferencingTables = New List(Of String)

            sSQL = "select distinct"
            sSQL = sSQL & " ctu.TABLE_SCHEMA"
            sSQL = sSQL & ",ctu.TABLE_NAME"
            sSQL = sSQL & " from"
            sSQL = sSQL & " INFORMATION_SCHEMA.CONSTRAINT_TABLE_USAGE ctu"
            sSQL = sSQL & " join"
            sSQL = sSQL & "("
            sSQL = sSQL & " select"
            sSQL = sSQL & " rc.CONSTRAINT_SCHEMA"
            sSQL = sSQL & ",rc.CONSTRAINT_NAME"
            sSQL = sSQL & " from"
            sSQL = sSQL & " INFORMATION_SCHEMA.CONSTRAINT_TABLE_USAGE ctu"
            ' First branch: keys whose referenced primary key or unique constraint belongs to this
            ' table, found through CONSTRAINT_TABLE_USAGE.
            sSQL = sSQL & " join INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS rc on rc.UNIQUE_CONSTRAINT_SCHEMA=ctu.CONSTRAINT_SCHEMA and rc.UNIQUE_CONSTRAINT_NAME=ctu.CONSTRAINT_NAME"
            sSQL = sSQL & " where"
            sSQL = sSQL & " TABLE_SCHEMA='" & Replace(TableOwner, "'", "''") & "'"
            sSQL = sSQL & " and TABLE_NAME='" & Replace(TableName, "'", "''") & "'"
            sSQL = sSQL & " union"
            sSQL = sSQL & " select rc.CONSTRAINT_SCHEMA,rc.CONSTRAINT_NAME"
            sSQL = sSQL & " from INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS rc"
            ' Second branch: keys that reference a unique index on this table by name. Such an
            ' index is not a constraint, so the first branch cannot find it.
            sSQL = sSQL & " where indexproperty(OBJECT_ID('[" & Replace(TableOwner, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]'),rc.UNIQUE_CONSTRAINT_NAME,'IsUnique')=1"
            sSQL = sSQL & ")r"
            ' The outer join maps each of those foreign key names back to the table that owns the
            ' key.
            sSQL = sSQL & " on r.CONSTRAINT_SCHEMA=ctu.CONSTRAINT_SCHEMA and r.CONSTRAINT_NAME=ctu.CONSTRAINT_NAME"
            sSQL = sSQL & " where"
            ' Excludes the table itself, so self-referencing keys do not count.
            sSQL = sSQL & " '[' + ctu.TABLE_SCHEMA + '].[' + ctu.TABLE_NAME + ']' <> '[" & Replace(TableOwner, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]'"

            If g_oTSQL.ExecuteWithRs(ExecOnServer, sSQL, sError, rs) Then

                ' HasRows is taken before the loop reads the rows into the list.
                TableHasReferencingTables = rs.HasRows

                While rs.Read()
                    ReferencingTables.Add("[" & rs.Item(0) & "].[" & rs.Item(1) & "]")
                End While

                rs.Close()

            Else
                Throw New Exception(sError)
            End If
        Finally
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs SQL on the target and returns False on any failure, with the reason in sErrorMessages.
    ''' A batch that succeeds but reports a dependency error naming an object that really is absent
    ''' sets IsSysDependsError and returns False, and on a first attempt it also rolls back. Returns
    ''' True with sErrorMessages untouched when the messages contain no such error.
    ''' </summary>
    Private Function ExecuteSQLWithMessages(ByVal SQL As String, ByRef sErrorMessages As String, ByVal IsRetry As Boolean, ByVal sOwner As String, ByVal sObjName As String, ByRef IsSysDependsError As Boolean) As Boolean

        Dim ErrMsg As String = String.Empty, DependsError As String = String.Empty
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim lErrors As New List(Of String)
        Dim bRollbackTxn As Boolean
        Try
            Dim sMissingObject As String, bObjectMissing As Boolean
            Dim sObjectErrText As String
            ' The wording of the dependency error depends on the target version:
            ' sys.sql_dependencies from version 9 onward, sysdepends before that.
            If g_oTSQL.TargetServerVersion >= 9 Then
                sObjectErrText = "Cannot add rows to sys.sql_dependencies for the stored procedure because it depends on the missing "
            Else
                sObjectErrText = "Cannot add rows to sysdepends for the current stored procedure because it depends on the missing object "
            End If
            ExecuteSQLWithMessages = True
            ' Info messages are requested unless a target copy for delta is being built. With them
            ' on, ErrMsg can carry statement-level errors even when the batch succeeds.
            If Not mvarCreatingTargetCopyForDelta Then
                'This will return messages such as statement-terminating error messages which do not cause the batch to terminate
                g_oTSQL.GetInfoMessages = True
            End If
            IsSysDependsError = False
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, ErrMsg) Then
                Throw New Exception(ErrMsg)
            Else
                'Check whether any errors were returned, regardless of whether the batch was terminated (aborted) due to the error
                If ErrMsg.Length <> 0 Then
                    If ErrMsg.Contains(sObjectErrText) Then
                        ' Each line of the returned messages, split on carriage return, is checked
                        ' on its own. ErrMsg is reused as the loop variable.
                        For Each ErrMsg In ErrMsg.Split(ChrW(13))
                            If ErrMsg.Contains(sObjectErrText) Then
                                'Retrieve missing object
                                sMissingObject = ErrMsg.Substring(ErrMsg.IndexOf("'") + 1)
                                sMissingObject = sMissingObject.Substring(0, sMissingObject.IndexOf("'"))

                                'Check if missing object actually is missing!
                                SQL = "select isnull(object_id('" & sMissingObject & "'),0)"
                                If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, DependsError, rs) Then
                                    Throw New Exception(DependsError)
                                End If
                                rs.Read()
                                bObjectMissing = rs.Item(0) = 0
                                rs.Close()
                                ' A message naming an object that does exist is ignored. Only
                                ' confirmed absences fail the call.
                                If bObjectMissing Then
                                    If Not IsRetry Then
                                        'Deferred name resolution, so rollback
                                        bRollbackTxn = True
                                    End If
                                    IsSysDependsError = True
                                    ExecuteSQLWithMessages = False
                                End If
                            Else
                                ' Lines without the dependency text clear the flag, so they are
                                ' not collected into lErrors.
                                bObjectMissing = False
                            End If
                            If bObjectMissing Then
                                If Not lErrors.Contains(ErrMsg) Then
                                    'NB. Avoid over reporting
                                    'any error which does not stop the batch, but where the statement is terminated
                                    lErrors.Add(ErrMsg)
                                End If
                            End If
                        Next
                        ' The rollback is issued once, after all lines are scanned, and only on a
                        ' non-retry call that found a missing object.
                        If bRollbackTxn Then
                            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, "rollback transaction", ErrMsg) Then
                                Throw New Exception(ErrMsg)
                            End If
                        End If
                        ' Duplicate lines were skipped above, so each distinct error appears once
                        ' in sErrorMessages.
                        If lErrors.Count <> 0 Then
                            Dim sbErrorMessages As New System.Text.StringBuilder
                            For Each ErrMsg In lErrors
                                sbErrorMessages.AppendLine(ErrMsg)
                            Next
                            sErrorMessages = sbErrorMessages.ToString
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            sErrorMessages = ex.Message
            ExecuteSQLWithMessages = False
        Finally
            If Not rs Is Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
            ' Reset on every exit path, including calls where it was never switched on.
            g_oTSQL.GetInfoMessages = False
        End Try
    End Function

    ''' <summary>
    ''' Splits on CRLF GO CRLF without regard to case and drops pieces that are only whitespace. For
    ''' example, "A" CRLF "GO" CRLF "B" CRLF "go" CRLF yields "A" and "B". A GO with no line break
    ''' before it is not treated as a separator.
    ''' </summary>
    Private Function SplitStatements(ByVal SQL As String) As Collection
        SplitStatements = New Collection
        For Each SQL In Split(SQL, vbCrLf & "GO" & vbCrLf, , CompareMethod.Text)
            If Trim(SQL) <> "" Then
                SplitStatements.Add(SQL)
            End If
        Next
    End Function

    ''' <summary>
    ''' Each helper is disconnected only if it has been created.
    ''' </summary>
    Friend Sub Disconnect()
        If Not g_oTSQL Is Nothing Then
            g_oTSQL.Disconnect()
        End If
        If Not g_oTSQL2 Is Nothing Then
            g_oTSQL2.Disconnect()
        End If
        If Not g_oCompareDBs Is Nothing Then
            g_oCompareDBs.Disconnect()
        End If
        If Not Me.BCPExec Is Nothing Then
            Me.BCPExec.Disconnect()
        End If
    End Sub

#End Region

#Region "Data copy related routines"

    Friend Property BCP_RowsCopied() As Long
        Get
            BCP_RowsCopied = mvarBCP_RowsCopied
        End Get
        Set(ByVal value As Long)
            mvarBCP_RowsCopied = value
        End Set
    End Property

    ''' <summary>
    ''' Each progress event stores the latest row count, replacing the previous one rather than
    ''' adding to it, then signals an insert to listeners.
    ''' </summary>
    Private Sub BCPExec_BCP_Progress(ByVal Rows As Long) Handles BCPExec.BCP_Progress
        mvarBCP_RowsCopied = Rows
        RaiseEvent DataStatementExecuting(DataOperation.Inserting)
    End Sub

#End Region

#Region "Structures"

    Private Structure UpdateDataRecord
        Dim Declaration As String
        Dim Statements As String()
    End Structure

#End Region

End Class
