' Builds and runs T-SQL batches that write text, ntext and image values into a row of a target
' table through TEXTPTR and UPDATETEXT, and disables or drops foreign keys on the target before
' data is changed. FormatBatch turns a list of column updates into separate statement strings and
' merges the variable declarations they need into a caller-owned DECLARE string. ExecuteBatch
' takes that DECLARE string, an initial statement and the same kind of update list, and sends them
' to the target in chunks of about 200,000 characters. The foreign-key routines execute against
' the target, queue re-enable statements in g_EnableForeignKeyStatements, pass each executed
' statement to CaptureSQL, and call ResetSetOptions in their Finally blocks. The remaining
' functions are thin pass-throughs to g_oCompareDBs.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

Partial Friend Class AddDropOrChange

#Region "Module Variables"
#End Region 'Module Variables

#Region "Copy data methods"

    ''' <summary>
    ''' Each update array holds the column name at index 0, an already-formatted T-SQL value at
    ''' index 1 and the column type at index 2. The result starts with InitialStatement and then has
    ''' one string per update. A type other than text, ntext or image yields only the TEXTPTR lookup
    ''' line.
    ''' </summary>
    Private Function FormatBatch(ByVal InitialStatement As String _
                                 , ByRef colUpdateData As List(Of String()) _
                                 , ByVal Schema As String _
                                 , ByVal TableName As String _
                                 , ByVal SQL_WHERE As String _
                                 , ByRef sDeclareStatement As String) As String()

        Dim DeclareStatement As String
        Dim DeclareStatements As New List(Of String)
        Dim Batch As StringBuilder
        Dim Lines As List(Of String)

        ' @txtPointer is always needed, but it reaches sDeclareStatement only when colUpdateData
        ' has at least one entry.
        DeclareStatements.Add("DECLARE @txtPointer varbinary(16)")

        Batch = New StringBuilder(8384)
        Lines = New List(Of String)

        Lines.Add(InitialStatement)

        For Each Update As String() In colUpdateData
            Batch.Length = 0

            ' The Contains check keeps one declaration per type. Three text columns still produce
            ' a single "DECLARE @text varchar(8000)".
            Select Case Update(2)
                Case "text"
                    If Not DeclareStatements.Contains("DECLARE @text varchar(8000)") Then
                        DeclareStatements.Add("DECLARE @text varchar(8000)")
                    End If
                Case "ntext"
                    If Not DeclareStatements.Contains("DECLARE @ntext nvarchar(4000)") Then
                        DeclareStatements.Add("DECLARE @ntext nvarchar(4000)")
                    End If
                Case "image"
                    If Not DeclareStatements.Contains("DECLARE @image varbinary(8000)") Then
                        DeclareStatements.Add("DECLARE @image varbinary(8000)")
                    End If
            End Select

            ' SQL_WHERE is concatenated straight after the closing bracket, so it must carry its
            ' own leading space and keyword, or be empty.
            Batch.Append("SELECT @txtPointer = TEXTPTR([" & Update(0) & "]) FROM [" & Schema & "].[" & TableName & "]" & SQL_WHERE)

            Select Case Update(2)
                Case "text"
                    Batch.AppendLine()
                    Batch.Append("SET @text=")
                    ' Update(1) is inserted verbatim, so it must already be a valid T-SQL
                    ' expression. Each piece has to fit the variable's declared size of 8000 bytes
                    ' or 4000 nvarchar characters.
                    Batch.Append(Update(1))
                    Batch.AppendLine()

                    ' A NULL insert offset and a NULL delete length make UPDATETEXT append @text
                    ' to the end of the current value. Several updates for the same column
                    ' therefore concatenate in list order.
                    Batch.Append("UPDATETEXT [" & Schema & "].[" & TableName & "].[" & Update(0) & "] @txtPointer NULL NULL @text")
                    Batch.AppendLine()
                Case "ntext"
                    Batch.AppendLine()
                    Batch.Append("SET @ntext=")
                    Batch.Append(Update(1))
                    Batch.AppendLine()

                    Batch.Append("UPDATETEXT [" & Schema & "].[" & TableName & "].[" & Update(0) & "] @txtPointer NULL NULL @ntext")
                    Batch.AppendLine()
                Case "image"
                    Batch.AppendLine()
                    Batch.Append("SET @image=")
                    Batch.Append(Update(1))
                    Batch.AppendLine()

                    Batch.Append("UPDATETEXT [" & Schema & "].[" & TableName & "].[" & Update(0) & "] @txtPointer NULL NULL @image")
                    Batch.AppendLine()
            End Select

            Lines.Add(Batch.ToString)

        Next

        ' Count is used as a Boolean: zero skips the merge entirely.
        If colUpdateData.Count Then
            For Each DeclareStatement In DeclareStatements
                ' The substring check lets repeated calls share one sDeclareStatement without
                ' duplicating declarations.
                If Not sDeclareStatement.Contains(DeclareStatement) Then
                    sDeclareStatement &= DeclareStatement & vbCrLf
                End If
            Next
        End If

        Return Lines.ToArray
    End Function

    ''' <summary>
    ''' Returns the result of the last execution. With an empty colUpdateData nothing is sent, not
    ''' even sBatch, and the function returns False. ExecutedStatements is replaced and receives
    ''' each chunk that ran successfully.
    ''' </summary>
    Private Function ExecuteBatch(ByRef sBatch As String _
                                  , ByRef colUpdateData As List(Of String()) _
                                  , ByRef sErr As String _
                                  , ByVal Schema As String _
                                  , ByVal TableName As String _
                                  , ByVal SQL_WHERE As String _
                                  , ByVal sDeclareStatement As String _
                                  , ByRef ExecutedStatements As List(Of String)) As Boolean

        ' One comma-joined DECLARE grows as new types appear. It is prefixed to every chunk
        ' because each ExecuteNoRs call is a separate batch and must declare its own variables.
        Dim DeclareStatement As String = "DECLARE @txtPointer varbinary(16)"
        Dim Batch As New StringBuilder(210000)
        Dim IsFirstRun As Boolean = True
        Dim Result As Boolean

        ExecutedStatements = New List(Of String)

        For Each Update As String() In colUpdateData

            ' Only the first chunk gets sDeclareStatement and the delete-then-sBatch prefix. The
            ' later TEXTPTR lookups therefore see the row as sBatch leaves it.
            If IsFirstRun Then
                If sDeclareStatement.Length Then
                    Batch.Append(sDeclareStatement)
                    Batch.AppendLine()
                End If

                If sBatch.Length Then
                    Batch.Append("IF EXISTS(SELECT 1 FROM [" & Schema & "].[" & TableName & "]" & SQL_WHERE & ")")
                    Batch.AppendLine()
                    Batch.Append("DELETE [" & Schema & "].[" & TableName & "]" & SQL_WHERE)
                    Batch.AppendLine()
                    Batch.Append(sBatch)
                    Batch.AppendLine()
                End If

                IsFirstRun = False
            End If

            Select Case Update(2)
                Case "text"
                    If Not DeclareStatement.Contains(",@text varchar(8000)") Then
                        DeclareStatement &= ",@text varchar(8000)"
                    End If
                Case "ntext"
                    If Not DeclareStatement.Contains(",@ntext nvarchar(4000)") Then
                        DeclareStatement &= ",@ntext nvarchar(4000)"
                    End If
                Case "image"
                    If Not DeclareStatement.Contains(",@image varbinary(8000)") Then
                        DeclareStatement &= ",@image varbinary(8000)"
                    End If
            End Select

            Batch.Append("SELECT @txtPointer = TEXTPTR([" & Update(0) & "]) FROM [" & Schema & "].[" & TableName & "]" & SQL_WHERE)

            Select Case Update(2)
                Case "text"
                    Batch.AppendLine()
                    Batch.Append("SET @text=")
                    Batch.Append(Update(1))
                    Batch.AppendLine()

                    Batch.Append("UPDATETEXT [" & Schema & "].[" & TableName & "].[" & Update(0) & "] @txtPointer NULL NULL @text")
                    Batch.AppendLine()
                Case "ntext"
                    Batch.AppendLine()
                    Batch.Append("SET @ntext=")
                    Batch.Append(Update(1))
                    Batch.AppendLine()

                    Batch.Append("UPDATETEXT [" & Schema & "].[" & TableName & "].[" & Update(0) & "] @txtPointer NULL NULL @ntext")
                    Batch.AppendLine()
                Case "image"
                    Batch.AppendLine()
                    Batch.Append("SET @image=")
                    Batch.Append(Update(1))
                    Batch.AppendLine()

                    Batch.Append("UPDATETEXT [" & Schema & "].[" & TableName & "].[" & Update(0) & "] @txtPointer NULL NULL @image")
                    Batch.AppendLine()
            End Select

            ' The size check runs only after a full SELECT/SET/UPDATETEXT group has been appended,
            ' so a group never spans two chunks. The builder's 210,000 capacity leaves room for
            ' the group that crosses the threshold.
            If Batch.Length >= 200000 Then 'just to be on the safe side
                If DeclareStatement.Length Then
                    Batch.Insert(0, DeclareStatement & vbCrLf)
                End If

                ' On failure the function returns at once. Chunks already sent stay applied and
                ' remain listed in ExecutedStatements.
                Result = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, Batch.ToString, sErr)

                If Result = False Then
                    Return False
                End If

                ExecutedStatements.Add(Batch.ToString)

                ' After a flush, the next chunk starts without the delete prefix. Its declaration
                ' lists every type seen so far, not only the types in that chunk.
                Batch.Length = 0
            End If
        Next

        ' When the final update triggered a flush, Batch is empty here and Result keeps that
        ' flush's value.
        If Batch.Length Then
            If DeclareStatement.Length Then
                Batch.Insert(0, DeclareStatement & vbCrLf)
            End If

            Result = g_oTSQL.ExecuteNoRs(TSQL.Server.Target, Batch.ToString, sErr)

            If Result Then
                ExecutedStatements.Add(Batch.ToString)
            End If
        End If

        Return Result
    End Function
#End Region 'Copy data methods

#Region "GetDataViaDBG"

    ''' <summary>
    ''' dicKeys is passed by reference, so whatever g_oCompareDBs stores in it reaches the caller.
    ''' </summary>
    Private Function GetDataViaDBGForUpdate(ByVal tableRules As CompAndSync.DataComparisonOptionsForTables, ByVal UseSource As Boolean, ByRef dicKeys As Dictionary(Of String, String)) As SqlDataReader
        Return g_oCompareDBs.GetDataViaDBGForUpdateAsDataReader(tableRules, UseSource, dicKeys)
    End Function

    Private Function GetDataViaDBG_AsDS(ByVal InTarget As Boolean, ByVal tableRules As CompAndSync.DataComparisonOptionsForTables) As DataSet
        Return g_oCompareDBs.GetDataViaDBGAsDataSet(InTarget, tableRules)
    End Function

    Private Function GetDataViaDBG(ByVal InTarget As Boolean, ByVal tableRules As CompAndSync.DataComparisonOptionsForTables) As SqlDataReader
        Return g_oCompareDBs.GetDataViaDBGAsDataReader(InTarget, tableRules)
    End Function

#End Region 'GetDataViaDBG

#Region "DisableFKsOnDataActions"

    ''' <summary>
    ''' The SelfReferencing flag chooses between the table's self-referencing foreign keys and every
    ''' foreign key that references the table. Any failure throws and stops the loop, leaving keys
    ''' already handled disabled or dropped. ResetSetOptions still runs.
    ''' </summary>
    Private Sub DisableFKsOnDataActions(ByVal sOwner As String, ByVal sName As String, ByVal SelfReferencing As Boolean)
        Dim g_colFKs As List(Of String)

        Try
            Dim FKOwner, FKname, sDisable, sEnable, sErr As String
            Dim FK_Owner_Ref As String

            FKOwner = String.Empty
            FK_Owner_Ref = String.Empty
            FKname = String.Empty
            sErr = String.Empty

            'build a list of statements to disable/enable the FKs
            If SelfReferencing Then
                g_colFKs = GetAllSelfReferencingFKs(sOwner, sName)
            Else
                'get a list of all FKs referencing this table
                g_colFKs = GetAllFKsReferencingTable(sOwner, sName)
            End If

            For Each fk As String In g_colFKs
                'split results
                SeperateOwnerNameFromString(fk, FKOwner, FK_Owner_Ref)
                SeperateOwnerNameFromString(FK_Owner_Ref, FK_Owner_Ref, FKname)

                ' When both settings are on, the constraint is dropped rather than disabled. Only
                ' g_bRecheckForMissingFKs is set and no enable statement is queued. Both operands
                ' of And are always evaluated.
                If g_oUserSettings.CheckTables And g_oUserSettings.CheckSchemaForMissingObjects Then
                    '****************************************
                    'DROP FKs
                    '****************************************
                    sDisable = "IF OBJECTPROPERTY(OBJECT_ID('[" & FKOwner & "].[" & FKname & "]'),'IsForeignKey')=1" & vbCrLf &
                        "ALTER TABLE [" & FKOwner & "].[" & FK_Owner_Ref & "] DROP CONSTRAINT [" & FKname & "]"

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sDisable, sErr) Then
                        g_bRecheckForMissingFKs = True
                        'capture this SQL for later
                        CaptureSQL(String.Empty, sDisable, True)
                    Else
                        Throw New Exception(sErr)
                    End If
                Else
                    '****************************************
                    'DISABLE/ENABLE FKs (don't drop)
                    '****************************************
                    sDisable = "IF OBJECTPROPERTY(OBJECT_ID('[" & FKOwner & "].[" & FKname & "]'),'IsForeignKey')=1" & vbCrLf &
                        "ALTER TABLE [" & FKOwner & "].[" & FK_Owner_Ref & "] NOCHECK CONSTRAINT [" & FKname & "]"

                    ' The CHECK statement is queued only after NOCHECK succeeds, so the queue
                    ' holds re-enables for keys this code actually disabled.
                    sEnable = "IF OBJECTPROPERTY(OBJECT_ID('[" & FKOwner & "].[" & FKname & "]'),'IsForeignKey')=1" & vbCrLf &
                        "ALTER TABLE [" & FKOwner & "].[" & FK_Owner_Ref & "] CHECK CONSTRAINT [" & FKname & "]"

                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sDisable, sErr) Then
                        g_EnableForeignKeyStatements.Add(sEnable)
                        'capture this SQL for later
                        CaptureSQL(String.Empty, sDisable, True)
                    Else
                        Throw New Exception(sErr)
                    End If
                End If
            Next
        Finally
            ResetSetOptions()
        End Try

    End Sub

    Private Sub DisableCircularReferencingFKs(ByVal sOwner As String, ByVal sName As String)
        Dim dicFKsThatNeedToGoAwayWhileWeAddData As Dictionary(Of String, String)
        Dim kvpFK As KeyValuePair(Of String, String)
        Dim sErr As String

        Try
            'the table has circular references - we need to remove the FK from one of the tables
            dicFKsThatNeedToGoAwayWhileWeAddData = Nothing
            sErr = String.Empty

            ' TableHasCircularReferences fills the dictionary, keyed by disable statement, with
            ' the matching enable statement as the value.
            If TableHasCircularReferences(sOwner, sName, dicFKsThatNeedToGoAwayWhileWeAddData, TSQL.Server.Target) Then
                For Each kvpFK In dicFKsThatNeedToGoAwayWhileWeAddData
                    'KVP contains: KEY=DisableStatement, value=enable statement
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, kvpFK.Key, sErr) Then
                        ' An empty enable statement means nothing is queued to restore that key.
                        If kvpFK.Value.Length Then
                            g_EnableForeignKeyStatements.Add(kvpFK.Value)
                        End If
                        'capture this SQL for later
                        CaptureSQL(String.Empty, kvpFK.Key, True)
                    Else
                        Throw New Exception(sErr)
                    End If
                Next
            End If
        Finally
            ResetSetOptions()
        End Try

    End Sub

#End Region 'DisableFKsOnDataActions

#Region "PrivateSharedMethods"

    ''' <summary>
    ''' Uses the default of False for GettingKeyForInsertingData.
    ''' </summary>
    Private Function GetKeyColListFromSource(ByVal Schema As String, ByVal TableName As String) As List(Of String)
        Return GetKeyColListFromSource(Schema, TableName, False)
    End Function

    ''' <summary>
    ''' Runs the key-column query on the source server, whose SQL depends on the source major
    ''' version, and collects the c_name values in reader order. The result is an empty list when
    ''' there are no rows. The Finally block closes the reader even after the Return or when a query
    ''' failure throws.
    ''' </summary>
    Private Function GetKeyColListFromSource(ByVal Schema As String, ByVal TableName As String, ByVal GettingKeyForInsertingData As Boolean) As List(Of String)
        Dim sResultSet As List(Of String)
        Dim sErr As String = String.Empty
        Dim oResult As SqlDataReader = Nothing

        sResultSet = New List(Of String)

        Try
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, g_oCompareDBs.GetTableKeyColumnsSQL(Schema, TableName, mvarServerSourceMajorVersion, GettingKeyForInsertingData), sErr, oResult) Then Throw New Exception(sErr)

            With oResult
                While .Read
                    sResultSet.Add(CStr(.Item("c_name")))
                End While
            End With

            Return sResultSet

        Finally
            If oResult IsNot Nothing AndAlso (oResult.IsClosed = False) Then oResult.Close()
        End Try

    End Function

    ''' <summary>
    ''' Delegates to g_oCompareDBs for whichever server is passed.
    ''' </summary>
    Private Function TableHasData(ByVal Schema As String, ByVal TableName As String, ByVal Server As TSQL.Server) As Boolean
        Return g_oCompareDBs.TableHasData(Schema, TableName, Server)
    End Function

#End Region 'PrivateSharedMethods


End Class
