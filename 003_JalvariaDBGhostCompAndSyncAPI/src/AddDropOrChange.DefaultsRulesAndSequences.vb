' Drops user-defined data types, defaults and rules on the target database, and drops and
' recreates sequences there. Each method builds T-SQL text, runs it against the target through
' g_oTSQL and records what ran with CaptureSQL. For defaults and rules, the GetColumnsBoundTo and
' GetDataTypesBoundTo queries list the target columns and types still bound to the object.
' GetDropDefaultStatements and GetDropRuleStatements turn those lists into unbind statements
' followed by the drop, and the public Drop method wraps them in a type check and, when unbinds
' exist, a transaction. Public methods report failure by returning False with the message in sErr,
' and call ResetSetOptions in Finally. Statement syntax branches on g_oTSQL.TargetServerVersion:
' version 9 or higher uses catalog views and schema-qualified names.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Imports Jalvaria.DBGhost.Common.AnalysisServices
Imports Jalvaria.DBGhost.ProgressNotifier


Partial Friend Class AddDropOrChange

#Region " Helper functions for Dropping User Defined Data Types "
#Region " Drop User Defined Data Types "

  ''' <summary>
  ''' Drop User Defined Data Type
  ''' </summary>
  ''' <param name="SchemaUDDTName">Name of schema and User Defined Data Type to be dropped. Sample value: [dbo].[udtDateOnly]</param>
  ''' <param name="sErr">String to store error info. This should be blank on entry.</param>
  ''' <returns>TRUE if success, else FALSE</returns>
  ''' <remarks></remarks>
  Public Function DropUDDT(ByVal SchemaUDDTName As String, ByRef sErr As String) As Boolean
    ' Declared outside the Try so the Finally block can close it if an exception leaves it open.
    Dim dataReader As SqlDataReader = Nothing
    Try

      Dim SQL As String = Nothing
      Dim Schema As String = String.Empty
      Dim Name As String = String.Empty
      Dim SQLBuildUp As String = Nothing
      Dim UserDefinedDataTypeExists As Boolean
      Dim UserDefinedDataTypeInfo As CompAndSync.UserDefinedDataTypeProperties
      Dim RequiresTransaction As Boolean
      Dim SQLList As New List(Of String)
      Dim SQLPart As String

      ' Splits the qualified name into its schema and name parts, which every statement built
      ' below reuses.
      SeperateOwnerNameFromString(SchemaUDDTName, Schema, Name)

      ' SQLBuildUp is an IF EXISTS guard placed before each generated statement, so any part
      ' becomes a no-op if the type is already gone. Doubling single quotes lets names containing
      ' ' sit inside the string literals.
      SQLBuildUp = "IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.DOMAINS WHERE DOMAIN_SCHEMA='" & Replace(Schema, "'", "''") & "' AND DOMAIN_NAME='" & Replace(Name, "'", "''") & "') "
      SQL = SQLBuildUp & "select 1 else select 0"

      ' The guard query returns a single 0 or 1 row. If ExecuteWithRs fails, the method returns
      ' False with sErr already filled. The reader is closed and cleared here so the Finally block
      ' skips it.
      If (g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, dataReader) = True) Then
        dataReader.Read()
        UserDefinedDataTypeExists = (dataReader(0) = 1)
        dataReader.Close()
        dataReader = Nothing
      Else
        Return False
      End If

      ' The type's bindings are looked up only when it exists; otherwise the list holds just the
      ' guarded drop statement.
      If UserDefinedDataTypeExists = True Then

        UserDefinedDataTypeInfo = g_oCompareDBs.GetTargetUserDefinedDataTypeAsStructure(Schema, Name)

        ' Only types that are not table types have their default_name and rule_name checked. A
        ' non-zero Length counts as True and adds the matching unbind call.
        If UserDefinedDataTypeInfo.is_table_type = False Then
          If UserDefinedDataTypeInfo.default_name.Length Then
            ' Version 9 or higher passes the schema-qualified type name to sp_unbindefault; lower
            ' versions pass the bare name.
            If g_oTSQL.TargetServerVersion >= 9 Then
              SQLList.Add(SQLBuildUp & "EXEC sp_unbindefault N'[" & Replace(UserDefinedDataTypeInfo.schema, "'", "''") & "].[" & Replace(UserDefinedDataTypeInfo.name, "'", "''") & "]'")
            Else
              SQLList.Add(SQLBuildUp & "EXEC sp_unbindefault N'[" & Replace(UserDefinedDataTypeInfo.name, "'", "''") & "]'")
            End If
          End If
          If UserDefinedDataTypeInfo.rule_name.Length Then
            If g_oTSQL.TargetServerVersion >= 9 Then
              SQLList.Add(SQLBuildUp & "EXEC sp_unbindrule N'[" & Replace(UserDefinedDataTypeInfo.schema, "'", "''") & "].[" & Replace(UserDefinedDataTypeInfo.name, "'", "''") & "]'")
            Else
              SQLList.Add(SQLBuildUp & "EXEC sp_unbindrule N'[" & Replace(UserDefinedDataTypeInfo.name, "'", "''") & "]'")
            End If
          End If
        End If
      End If

      ' Version 9 or higher drops with DROP TYPE on the bracketed schema and name; lower versions
      ' call sp_droptype with the name alone.
      If g_oTSQL.TargetServerVersion >= 9 Then
        SQLList.Add(SQLBuildUp & "DROP TYPE [" & Schema & "].[" & Name & "]")
      Else
        SQLList.Add(SQLBuildUp & "EXEC sp_droptype '" & Replace(Name, "'", "''") & "'")
      End If

      ' More than one statement means at least one unbind precedes the drop, so the list is
      ' wrapped in BEGIN and COMMIT TRANSACTION. For example, a type with both a default and a
      ' rule yields 3 statements, which become 5. The parts are then sent one ExecuteNoRs call at
      ' a time.
      If SQLList.Count > 1 Then
        SQLList.Insert(0, "BEGIN TRANSACTION")
        SQLList.Add("COMMIT TRANSACTION")
        RequiresTransaction = True
      End If

      ' The first failing part throws, and Catch returns False with its message. CaptureSQL runs
      ' only after this loop, so nothing from a failed attempt is recorded.
      For Each SQLPart In SQLList
        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQLPart, sErr) = False Then
          Throw New Exception(sErr)
        End If
      Next

      ' Removes the first and last entries, which are the BEGIN and COMMIT lines added above, so
      ' only the unbind and drop statements are captured.
      If RequiresTransaction Then
        'This is done here in case the comments title bar has several things added to it.
        SQLList.RemoveAt(0)
        SQLList.RemoveAt(SQLList.Count - 1)
      End If

      'We only want the parts of the script in the comments section that are required. So we removes the 'BEGIN TRANSACTION' and the 'COMMIT TRANSACTION' stuff.
      CaptureSQL("Dropping User Defined Data Type " & SchemaUDDTName, String.Empty, False)
      ' Each statement is captured as its own entry under the single heading written just above.
      For Each SQLPart In SQLList
        CaptureSQL(String.Empty, SQLPart, True)
      Next

      Return True

    Catch ex As Exception
      sErr = ex.Message
      Return False
    Finally
      ' Covers an exception thrown while the existence-check reader was still open.
      If dataReader IsNot Nothing Then
        If dataReader.IsClosed = False Then dataReader.Close()
      End If
      ' Discard the variables, return to default values
      ResetSetOptions()
    End Try
  End Function

#End Region

#End Region

#Region " Helper functions for Dropping and Adding Defaults and Rules "

#Region " GetColumnsBoundToDefault "

  ''' <summary>
  ''' Returns one {schema, table, column} array for each target column whose default is the named
  ''' default object. Version 9 or higher reads sys.columns.default_object_id; lower versions read
  ''' syscolumns.cdefault. A query failure throws, which callers turn into a False result through
  ''' their own Catch.
  ''' </summary>
  Private Function GetColumnsBoundToDefault(ByVal Schema As String, ByVal DefaultName As String) As List(Of String())
    Dim sErr As String = String.Empty
    Dim sqlString(2) As String
    Dim lsColumnsBoundToDefault As New List(Of String())
    Dim dataReader As SqlDataReader = Nothing
    Try
      Dim SQL As String
      If g_oTSQL.TargetServerVersion >= 9 Then
        'Rewritten for SQL Server 2005 compatibility
        SQL = "select schema_name(objectproperty([object_id],'SchemaId')),object_name([object_id]),[name] from sys.columns where default_object_id=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(DefaultName, "'", "''") & "]')"
      Else
        SQL = "select user_name(objectproperty(id,'OwnerId')),object_name(id),[name] from syscolumns where cdefault=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(DefaultName, "'", "''") & "]')"
      End If

      If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, dataReader) = False Then
        Throw New Exception(sErr)
      End If

      Do While dataReader.Read()
        ' Each row is written into the same three-slot buffer. Clone gives every list entry its
        ' own array, so later rows do not overwrite earlier entries.
        sqlString(0) = dataReader(0)
        sqlString(1) = dataReader(1)
        sqlString(2) = dataReader(2)
        lsColumnsBoundToDefault.Add(sqlString.Clone)
      Loop

      ' The list is empty when no column is bound, and the drop statement builder then emits no
      ' column unbinds.
      Return lsColumnsBoundToDefault
    Finally
      If dataReader IsNot Nothing Then
        If dataReader.IsClosed = False Then dataReader.Close()
      End If
    End Try
  End Function

#End Region

#Region " GetColumnsBoundToRule "

  ''' <summary>
  ''' Rule counterpart of GetColumnsBoundToDefault. Version 9 or higher matches
  ''' sys.columns.rule_object_id; lower versions match syscolumns.domain. It returns the same
  ''' {schema, table, column} triples.
  ''' </summary>
  Private Function GetColumnsBoundToRule(ByVal Schema As String, ByVal RuleName As String) As List(Of String())
    Dim sErr As String = String.Empty
    Dim sqlString(2) As String
    Dim lsColumnsBoundToDefault As New List(Of String())
    Dim dataReader As SqlDataReader = Nothing
    Try
      Dim SQL As String
      If g_oTSQL.TargetServerVersion >= 9 Then
        'Rewritten for SQL Server 2005 compatibility
        SQL = "select schema_name(objectproperty([object_id],'SchemaId')),object_name([object_id]),[name] from sys.columns where rule_object_id=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(RuleName, "'", "''") & "]')"
      Else
        SQL = "select user_name(objectproperty(id,'OwnerId')),object_name(id),[name] from syscolumns where domain=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(RuleName, "'", "''") & "]')"
      End If

      If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, dataReader) = False Then
        Throw New Exception(sErr)
      End If

      Do While dataReader.Read()
        sqlString(0) = dataReader(0)
        sqlString(1) = dataReader(1)
        sqlString(2) = dataReader(2)
        lsColumnsBoundToDefault.Add(sqlString.Clone)
      Loop

      Return lsColumnsBoundToDefault
    Finally
      If dataReader IsNot Nothing Then
        If dataReader.IsClosed = False Then dataReader.Close()
      End If
    End Try
  End Function

#End Region

#Region " GetDatatypesBoundToDefault "

  ''' <summary>
  ''' Returns one {schema, type name} pair for each user type bound to the named default, read from
  ''' sys.types on version 9 or higher and from systypes otherwise. Each row is cloned out of the
  ''' two-slot buffer, as in the column queries.
  ''' </summary>
  Private Function GetDataTypesBoundToDefault(ByVal Schema As String, ByVal DefaultName As String) As List(Of String())
    Dim sErr As String = String.Empty
    Dim sqlString(1) As String
    Dim lsColumnsBoundToDefault As New List(Of String())
    Dim dataReader As SqlDataReader = Nothing
    Try

      Dim SQL As String
      If g_oTSQL.TargetServerVersion >= 9 Then
        'Rewritten for SQL Server 2005 compatibility
        SQL = "select schema_name([schema_id]),[name]from sys.types where default_object_id=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(DefaultName, "'", "''") & "]')"
      Else
        SQL = "select user_name([uid]),[name]from systypes where tdefault=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(DefaultName, "'", "''") & "]')"
      End If

      If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, dataReader) = False Then
        Throw New Exception(sErr)
      End If

      Do While dataReader.Read()
        sqlString(0) = dataReader(0)
        sqlString(1) = dataReader(1)
        lsColumnsBoundToDefault.Add(sqlString.Clone)
      Loop

      Return lsColumnsBoundToDefault
    Finally
      If dataReader IsNot Nothing Then
        If dataReader.IsClosed = False Then dataReader.Close()
      End If
    End Try
  End Function

#End Region

#Region " GetDatatypesBoundToRule "

  ''' <summary>
  ''' Rule counterpart of GetDataTypesBoundToDefault; lower versions match systypes.domain instead
  ''' of tdefault.
  ''' </summary>
  Private Function GetDataTypesBoundToRule(ByVal Schema As String, ByVal RuleName As String) As List(Of String())
    Dim sErr As String = String.Empty
    Dim sqlString(1) As String
    Dim lsColumnsBoundToDefault As New List(Of String())
    Dim dataReader As SqlDataReader = Nothing
    Try

      Dim SQL As String
      If g_oTSQL.TargetServerVersion >= 9 Then
        'Rewritten for SQL Server 2005 compatibility
        SQL = "select schema_name([schema_id]),[name]from sys.types where rule_object_id=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(RuleName, "'", "''") & "]')"
      Else
        SQL = "select user_name([uid]),[name]from systypes where domain=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(RuleName, "'", "''") & "]')"
      End If

      If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, dataReader) = False Then
        Throw New Exception(sErr)
      End If

      Do While dataReader.Read()
        sqlString(0) = dataReader(0)
        sqlString(1) = dataReader(1)
        lsColumnsBoundToDefault.Add(sqlString.Clone)
      Loop

      Return lsColumnsBoundToDefault

    Finally
      If dataReader IsNot Nothing Then
        If dataReader.IsClosed = False Then dataReader.Close()
      End If
    End Try
  End Function

#End Region

#Region " GetDropDefaultStatements "

  ''' <summary>
  ''' Builds the statements in a fixed order: column unbinds, then type unbinds, then DROP DEFAULT
  ''' last, so the drop runs after every binding found has been removed. RequiresTransaction is only
  ''' ever set to True here, so the caller's False survives only when both lists are empty. UseTab
  ''' indents each line for placement inside the caller's BEGIN and END block.
  ''' </summary>
  Private Function GetDropDefaultStatements(ByVal Schema As String, ByVal DefaultName As String, ByRef RequiresTransaction As Boolean, ByVal ColumnsBoundToDefault As List(Of String()), ByVal DataTypesBoundToDefault As List(Of String()), ByVal UseTab As Boolean) As String()
    Dim sqlBuilder As New List(Of String)
    Dim sqlStringString As New System.Text.StringBuilder
    For Each item As String() In ColumnsBoundToDefault
      RequiresTransaction = True
      ' Setting Length to 0 clears the shared builder before each statement is assembled.
      sqlStringString.Length = 0
      If UseTab Then sqlStringString.Append(ControlChars.Tab)
      ' The guard also requires COLUMN_DEFAULT IS NOT NULL, so a column whose default has already
      ' been removed is skipped at run time.
      sqlStringString.AppendLine("IF EXISTS(SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='" & Replace(item(0), "'", "''") & "' AND TABLE_NAME='" & Replace(item(1), "'", "''") & "' AND COLUMN_NAME='" & Replace(item(2), "'", "''") & "' AND COLUMN_DEFAULT IS NOT NULL)")
      If UseTab Then sqlStringString.Append(ControlChars.Tab)
      sqlStringString.Append("EXEC sp_unbindefault @objname = '[" & Replace(item(0), "'", "''") & "].[" & Replace(item(1), "'", "''") & "].[" & Replace(item(2), "'", "''") & "]'")
      sqlBuilder.Add(sqlStringString.ToString())
    Next
    For Each item As String() In DataTypesBoundToDefault
      RequiresTransaction = True
      sqlStringString.Length = 0
      If UseTab Then sqlStringString.Append(ControlChars.Tab)
      sqlStringString.AppendLine("IF EXISTS(SELECT 1 FROM INFORMATION_SCHEMA.DOMAINS WHERE DOMAIN_SCHEMA='" & Replace(item(0), "'", "''") & "' AND DOMAIN_NAME='" & Replace(item(1), "'", "''") & "')")
      If UseTab Then sqlStringString.Append(ControlChars.Tab)
      ' Version 9 or higher unbinds the type by schema-qualified name; lower versions use the bare
      ' type name.
      If g_oTSQL.TargetServerVersion >= 9 Then
        sqlStringString.Append("EXEC sp_unbindefault @objname = '[" & Replace(item(0), "'", "''") & "].[" & Replace(item(1), "'", "''") & "]'")
      Else
        sqlStringString.Append("EXEC sp_unbindefault @objname = '[" & Replace(item(1), "'", "''") & "]'")
      End If
      sqlBuilder.Add(sqlStringString.ToString())
    Next
    ' The drop is always appended, so empty binding lists yield a one-element array holding only
    ' DROP DEFAULT.
    sqlStringString.Length = 0
    If UseTab Then sqlStringString.Append(ControlChars.Tab)
    sqlStringString.Append("DROP DEFAULT [" & Schema & "].[" & DefaultName & "]")
    sqlBuilder.Add(sqlStringString.ToString())
    Return sqlBuilder.ToArray()
  End Function

#End Region

#Region " GetDropRuleStatements "

  ''' <summary>
  ''' Same shape and ordering as GetDropDefaultStatements, ending with DROP RULE. The column guard
  ''' here checks only that the column exists, with no test on its default.
  ''' </summary>
  Private Function GetDropRuleStatements(ByVal Schema As String, ByVal RuleName As String, ByRef RequiresTransaction As Boolean, ByVal ColumnsBoundToRule As List(Of String()), ByVal DataTypesBoundToRule As List(Of String()), ByVal UseTab As Boolean) As String()
    Dim sqlBuilder As New List(Of String)
    Dim sqlStringString As New System.Text.StringBuilder
    For Each item As String() In ColumnsBoundToRule
      RequiresTransaction = True
      sqlStringString.Length = 0
      If UseTab Then sqlStringString.Append(ControlChars.Tab)
      sqlStringString.AppendLine("IF EXISTS(SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='" & Replace(item(0), "'", "''") & "' and TABLE_NAME='" & Replace(item(1), "'", "''") & "' and COLUMN_NAME='" & Replace(item(2), "'", "''") & "')")
      If UseTab Then sqlStringString.Append(ControlChars.Tab)
      sqlStringString.Append("EXEC sp_unbindrule @objname = '[" & Replace(item(0), "'", "''") & "].[" & Replace(item(1), "'", "''") & "].[" & Replace(item(2), "'", "''") & "]'")
      sqlBuilder.Add(sqlStringString.ToString())
    Next
    For Each item As String() In DataTypesBoundToRule
      RequiresTransaction = True
      sqlStringString.Length = 0
      If UseTab Then sqlStringString.Append(ControlChars.Tab)
      sqlStringString.AppendLine("IF EXISTS(SELECT 1 FROM INFORMATION_SCHEMA.DOMAINS WHERE DOMAIN_SCHEMA='" & Replace(item(0), "'", "''") & "' and DOMAIN_NAME='" & Replace(item(1), "'", "''") & "')")
      If UseTab Then sqlStringString.Append(ControlChars.Tab)
      ' Version 9 or higher unbinds the type by schema-qualified name; lower versions use the bare
      ' name.
      If g_oTSQL.TargetServerVersion >= 9 Then
        sqlStringString.Append("EXEC sp_unbindrule @objname = '[" & Replace(item(0), "'", "''") & "].[" & Replace(item(1), "'", "''") & "]'")
      Else
        sqlStringString.Append("EXEC sp_unbindrule @objname = '[" & Replace(item(1), "'", "''") & "]'")
      End If
      sqlBuilder.Add(sqlStringString.ToString())
    Next
    sqlStringString.Length = 0
    If UseTab Then sqlStringString.Append(ControlChars.Tab)
    sqlStringString.Append("DROP RULE [" & Schema & "].[" & RuleName & "]")
    sqlBuilder.Add(sqlStringString.ToString())
    Return sqlBuilder.ToArray()
  End Function

#End Region

#End Region

#Region "Drop Default"

  ''' <summary>
  ''' Drop Default
  ''' </summary>
  ''' <param name="SchemaDefaultName">Name of schema and default to be dropped. Sample value: [dbo].[DefaultXYZ]</param>
  ''' <param name="sErr">String to store error info. This should be blank on entry.</param>
  ''' <returns>TRUE if success, else FALSE</returns>
  ''' <remarks></remarks>
  Public Function DropDefault(ByVal SchemaDefaultName As String, ByRef sErr As String) As Boolean
    ' Sends the whole drop as one batch in a single ExecuteNoRs call. The IF
    ' OBJECTPROPERTY(...,'IsDefault')=1 guard wraps a BEGIN...END block, so nothing inside runs
    ' unless the target object is a default.
    Try
      Dim RequiresTransaction As Boolean
      Dim oSb As New System.Text.StringBuilder
      Dim SchemaString As String = String.Empty
      Dim DefaultName As String = String.Empty
      'Check if object is a default
      GlobalsAndUtilsModule.SeperateOwnerNameFromString(SchemaDefaultName, SchemaString, DefaultName)
      oSb.AppendLine("IF OBJECTPROPERTY(OBJECT_ID('[" & Replace(SchemaString, "'", "''") & "].[" & Replace(DefaultName, "'", "''") & "]'),'IsDefault')=1")
      oSb.AppendLine("BEGIN")
      Dim s As String
      ' Both binding queries run against the target before the batch is built; a query error
      ' throws into Catch. For example, a default bound to one column and no types gives an
      ' unbind, then DROP DEFAULT, and sets RequiresTransaction.
      For Each s In GetDropDefaultStatements(SchemaString, DefaultName, RequiresTransaction, GetColumnsBoundToDefault(SchemaString, DefaultName), GetDataTypesBoundToDefault(SchemaString, DefaultName), True)
        oSb.AppendLine(s)
      Next
      oSb.Append("END")
      ' The text is copied before the transaction lines are added, so CaptureSQL records the
      ' guarded block without BEGIN or COMMIT TRANSACTION.
      s = oSb.ToString
      If RequiresTransaction Then
        oSb.Insert(0, "BEGIN TRANSACTION" & ControlChars.CrLf)
        oSb.AppendLine()
        oSb.Append("COMMIT TRANSACTION")
      End If

      ' On failure sErr is filled by ExecuteNoRs, and the method returns without capturing
      ' anything.
      If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, oSb.ToString(), sErr) = False Then
        'FATAL
        Return False
      Else
        CaptureSQL("Dropping Default " & SchemaDefaultName, s, True)
      End If

      Return True
    Catch ex As Exception
      sErr = ex.Message
      Return False
    Finally
      ' Discard the variables, return to default values
      ResetSetOptions()
    End Try
  End Function

#End Region

#Region "Drop Rule"

  ''' <summary>
  ''' Drop Rule
  ''' </summary>
  ''' <param name="SchemaRuleName">Name of schema and rule to be dropped. Sample value: [dbo].[RuleXYZ]</param>
  ''' <param name="sErr">String to store error info. This should be blank on entry.</param>
  ''' <returns>TRUE if success, else FALSE</returns>
  ''' <remarks></remarks>
  Public Function DropRule(ByVal SchemaRuleName As String, ByRef sErr As String) As Boolean
    ' Rule counterpart of DropDefault: one batch guarded by OBJECTPROPERTY 'IsRule'. Unbinds for
    ' bound columns and types come before DROP RULE, wrapped in a transaction only when any unbind
    ' exists.
    Try
      Dim RequiresTransaction As Boolean
      Dim oSb As New System.Text.StringBuilder
      Dim SchemaString As String = String.Empty
      Dim RuleName As String = String.Empty
      'Check if object is a rule
      GlobalsAndUtilsModule.SeperateOwnerNameFromString(SchemaRuleName, SchemaString, RuleName)
      oSb.AppendLine("IF OBJECTPROPERTY(OBJECT_ID('[" & Replace(SchemaString, "'", "''") & "].[" & Replace(RuleName, "'", "''") & "]'),'IsRule')=1")
      oSb.AppendLine("BEGIN")
      Dim s As String
      For Each s In GetDropRuleStatements(SchemaString, RuleName, RequiresTransaction, GetColumnsBoundToRule(SchemaString, RuleName), GetDataTypesBoundToRule(SchemaString, RuleName), True)
        oSb.AppendLine(s)
      Next
      oSb.Append("END")
      ' Saved before the transaction wrapper is added, so the captured script excludes BEGIN and
      ' COMMIT TRANSACTION.
      s = oSb.ToString
      If RequiresTransaction Then
        oSb.Insert(0, "BEGIN TRANSACTION" & ControlChars.CrLf)
        oSb.AppendLine()
        oSb.Append("COMMIT TRANSACTION")
      End If

      ' A failed batch returns False with sErr filled and leaves the capture untouched.
      If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, oSb.ToString(), sErr) = False Then
        'FATAL
        Return False
      Else
        CaptureSQL("Dropping Rule " & SchemaRuleName, s, True)
      End If

      Return True
    Catch ex As Exception
      sErr = ex.Message
      Return False
    Finally
      ' Discard the variables, return to default values
      ResetSetOptions()
    End Try
  End Function

#End Region

  Private Function GetCreateUserDefinedDataTypeSQL(ByVal UDDT As CompAndSync.UserDefinedDataTypeProperties) As List(Of String)
    ' Passes the UDDT structure to g_oCompareDBs, which produces the create statements.
    Return g_oCompareDBs.GetCreateUserDefinedDataTypeSQL(UDDT)
  End Function

#Region "Drop Sequence"
  ''' <summary>
  ''' Drop Sequence object
  ''' </summary>
  ''' <param name="SchemaSequenceName">Name of SEQUENCE object to be dropped. Sample value: [dbo].[SequenceXYZ]</param>
  ''' <param name="sErr">String to store error info. This should be blank on entry.</param>
  ''' <returns>TRUE if success, else FALSE</returns>
  ''' <remarks></remarks>
  Public Function DropSequence(ByVal SchemaSequenceName As String, ByRef sErr As String) As Boolean
    ' Runs a single statement guarded by a sys.sequences lookup, with no version branch. The name
    ' is quote-doubled inside the OBJECT_ID literal and used as given in DROP SEQUENCE, so it must
    ' arrive already bracketed.
    Try
      Dim SQL As String
      SQL = "IF EXISTS( " & _
      "SELECT * FROM sys.sequences WHERE object_id = OBJECT_ID(N'" & SchemaSequenceName.Replace("'", "''") & "'))" & _
      "DROP SEQUENCE " & SchemaSequenceName
      If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) = False Then
        'FATAL
        Return False
      Else
        CaptureSQL("Dropping Sequence " & SchemaSequenceName, SQL, True)
      End If
      Return True
    Catch ex As Exception
      sErr = ex.Message
      Return False
    Finally
      ' Discard the variables, return to default values
      ResetSetOptions()
    End Try
  End Function

#End Region

#Region " Add Sequence "

  ''' <summary>
  ''' Add Sequence
  ''' </summary>
  ''' <param name="SchemaSequenceName">Name of schema and sequence to be created. Sample value: [dbo].[SequenceXYZ]</param>
  ''' <param name="sErr">String to store error info. This should be blank on entry.</param>
  ''' <returns>TRUE if success, else FALSE</returns>
  ''' <remarks></remarks>
  Public Function AddSequence(ByVal SchemaSequenceName As String, ByRef sErr As String) As Boolean
    ' Recreates a sequence on the target from its source definition. It drops any existing copy,
    ' creates it from the source structure, restarts it at the source's current value when that
    ' differs from the start value, then applies the extended property statements.
    Try
      Dim SQL As String
      Dim Schema As String = String.Empty
      Dim Name As String = String.Empty
      GlobalsAndUtilsModule.SeperateOwnerNameFromString(SchemaSequenceName, Schema, Name)
      'Drop Sequence if exists
      If DropSequence(SchemaSequenceName, sErr) = False Then
        Return False
      End If
      'Get sequence properties
      Dim SEQUENCE As CompAndSync.SequenceProperties
      ' When the source has no such sequence, the method returns False with a message; the target
      ' sequence has already been dropped by this point.
      If g_oCompareDBs.SourceSequenceStructuresContain(Schema, Name) = True Then
        SEQUENCE = g_oCompareDBs.GetSourceSequenceStructure(Schema, Name)
      Else
        sErr = "Sequence structure not found in source db (" & SchemaSequenceName & ")"
        Return False
      End If
      'Create sequence
      SQL = g_oCompareDBs.GetCreateSequenceSQL(SEQUENCE)
      If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) = False Then
        Throw New Exception(sErr)
      End If
      CaptureSQL("Creating Sequence " & SchemaSequenceName, SQL, True)
      'Skip to source sequences next value if its not equal to the starting value
      If SEQUENCE.current_value <> SEQUENCE.start_value Then
        SQL = "ALTER SEQUENCE " & SchemaSequenceName & " " & _
        "RESTART WITH " & SEQUENCE.current_value.ToString
        If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) = False Then
          Throw New Exception(sErr)
        End If
        CaptureSQL("Restarting Sequence to match source next value " & SchemaSequenceName, SQL, True)
      End If
      'Capture extended properties for sequence
      If SEQUENCE.extended_properties.Count <> 0 Then
        ' Each extended property statement is captured only if it runs. A failing statement is
        ' skipped and does not change the True result, though sErr keeps its message.
        For Each SQL In SEQUENCE.extended_properties
          If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) = True Then
            CaptureSQL(String.Empty, SQL, True)
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      sErr = ex.Message
      Return False
    Finally
      ' Discard the variables, return to default values
      ResetSetOptions()
    End Try
  End Function

#End Region

End Class
