Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Partial Friend Class AddDropOrChange

#Region "Private methods"
#Region "Relationships"

    ''' <summary>
    ''' Lists every enabled foreign key that touches the given table, either because the table holds
    ''' the key or because the key points at it. Each entry is a bracketed three-part name built
    ''' from the key's own table. A failed query raises an exception rather than returning an empty
    ''' list, and the reader is always closed.
    ''' </summary>
    Private Function GetAllFKsReferencingTable(TableOwner As String, TableName As String) As List(Of String)
        Dim retval As New List(Of String)
        Dim dr As SqlDataReader = Nothing
        Dim sErr As String = String.Empty
        Try
            ' Single quotes are doubled because both names are placed inside T-SQL string literals
            ' below.
            Dim sOwner As String = Replace(TableOwner, "'", "''")
            Dim sTable As String = Replace(TableName, "'", "''")
            Dim SQL As String
            SQL = " select"
            SQL &= " ctu.TABLE_SCHEMA"
            SQL &= ",ctu.TABLE_NAME"
            SQL &= ",rc.CONSTRAINT_NAME"
            SQL &= " from"
            SQL &= " INFORMATION_SCHEMA.CONSTRAINT_TABLE_USAGE ctu"
            ' The joins go from the constraint's own table (ctu) to its referential row (rc). From
            ' there they reach the unique or primary key it points at (tc), whose table is the
            ' referenced one.
            SQL &= " join INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS rc on rc.CONSTRAINT_SCHEMA=ctu.CONSTRAINT_SCHEMA and rc.CONSTRAINT_NAME=ctu.CONSTRAINT_NAME"
            SQL &= " join INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc on tc.CONSTRAINT_SCHEMA=rc.UNIQUE_CONSTRAINT_SCHEMA and tc.CONSTRAINT_NAME=rc.UNIQUE_CONSTRAINT_NAME"
            SQL &= " where"
            ' Only enabled constraints are kept. The object name is rebuilt from the referencing
            ' table's schema and the constraint name, since OBJECT_ID needs a schema-qualified
            ' name.
            SQL &= " objectproperty(object_id('['+ ctu.TABLE_SCHEMA +'].['+ rc.CONSTRAINT_NAME +']'),'CnstIsDisabled')=0"
            SQL &= " and"
            SQL &= "("
            ' The first test matches keys that point at the given table. The second test below
            ' matches keys defined on the given table itself.
            SQL &= "(tc.TABLE_SCHEMA='" & sOwner & "' and tc.TABLE_NAME='" & sTable & "')"
            SQL &= "or"
            SQL &= "(ctu.TABLE_SCHEMA='" & sOwner & "' and ctu.TABLE_NAME='" & sTable & "')"
            SQL &= ")"
            ' UNION also removes duplicate rows, so a key found by both halves is listed once.
            SQL &= " union"
            SQL &= " select ctu.TABLE_SCHEMA,ctu.TABLE_NAME,rc.CONSTRAINT_NAME "
            SQL &= " from INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS rc"
            SQL &= " join INFORMATION_SCHEMA.CONSTRAINT_TABLE_USAGE ctu on rc.CONSTRAINT_SCHEMA=ctu.CONSTRAINT_SCHEMA and rc.CONSTRAINT_NAME=ctu.CONSTRAINT_NAME "
            ' The second half covers keys whose referenced name is a unique index on the given
            ' table. INDEXPROPERTY returns 1 for IsUnique only when that name is an index on this
            ' table, and NULL when it is not found there.
            SQL &= " where indexproperty(OBJECT_ID('[" & sOwner & "].[" & sTable & "]'),rc.UNIQUE_CONSTRAINT_NAME,'IsUnique')=1"
            SQL &= " and objectproperty(object_id('['+ ctu.TABLE_SCHEMA +'].['+ rc.CONSTRAINT_NAME +']'),'CnstIsDisabled')=0"

            ' A False result from ExecuteWithRs leaves its message in sErr, and that message is
            ' rethrown so the caller gets an exception.
            If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, dr) Then
                While dr.Read
                    ' Each row becomes a three-part name. For example, schema dbo, table Orders
                    ' and constraint FK_Cust give [dbo].[Orders].[FK_Cust].
                    retval.Add("[" & dr(0) & "].[" & dr(1) & "].[" & dr(2) & "]")
                End While
                dr.Close()
            Else
                Throw New Exception(sErr)
            End If

            Return retval
        Finally
            ' Closes the reader if an exception left it open, for example when Read fails partway
            ' through.
            If dr IsNot Nothing Then
                If dr.IsClosed = False Then
                    dr.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists the enabled foreign keys whose referencing and referenced table are both the given
    ''' table. The catalog used depends on mvarServerTargetMajorVersion: sysforeignkeys for 8 and
    ''' below, sys.foreign_keys otherwise. The result uses the same three-part format as
    ''' GetAllFKsReferencingTable.
    ''' </summary>
    Private Function GetAllSelfReferencingFKs(TableSchema As String, TableName As String) As List(Of String)
        Dim retval As New List(Of String)
        Dim dr As SqlDataReader = Nothing
        Dim sErr As String = String.Empty
        Try
            If mvarServerTargetMajorVersion <= 8 Then
                ' sysforeignkeys has one row per column pair of a key, so DISTINCT is needed for a
                ' two-column key to appear once.
                Dim SQL As String = "select distinct"
                SQL &= " object_name(constid)"
                SQL &= " from"
                SQL &= " sysforeignkeys"
                SQL &= " where"
                SQL &= " fkeyid = rkeyid"
                SQL &= " and objectproperty(constid,'CnstIsDisabled')=0"
                SQL &= " and fkeyid=object_id('[" & Replace(TableSchema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')"
                If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, dr) Then
                    While dr.Read
                        ' Schema and table come from the parameters as passed; only the constraint
                        ' name comes from the row.
                        retval.Add("[" & TableSchema & "].[" & TableName & "].[" & dr(0) & "]")
                    End While
                    dr.Close()
                Else
                    Throw New Exception(sErr)
                End If
            Else
                ' sys.foreign_keys has one row per constraint, so no DISTINCT is needed here.
                Dim SQL As String = "select"
                SQL &= " [name]"
                SQL &= " from"
                SQL &= " sys.foreign_keys"
                SQL &= " where"
                SQL &= " parent_object_id = referenced_object_id"
                SQL &= " and is_disabled=0"
                SQL &= " and parent_object_id=object_id('[" & Replace(TableSchema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')"
                If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQL, sErr, dr) Then
                    While dr.Read
                        retval.Add("[" & TableSchema & "].[" & TableName & "].[" & dr(0) & "]")
                    End While
                    dr.Close()
                Else
                    Throw New Exception(sErr)
                End If
            End If

            Return retval
        Finally
            If dr IsNot Nothing Then
                If dr.IsClosed = False Then
                    dr.Close()
                End If
            End If
        End Try
    End Function

#End Region

#End Region

#Region "CLR Assemblies"

    ''' <summary>
    ''' Brings a target CLR assembly in line with the source. A missing target assembly, or one
    ''' whose first file name differs, is rebuilt through AddAssembly. Otherwise the main file's
    ''' bytes are compared and replaced if needed. Ancillary files, visibility, permission set and
    ''' owner are then reconciled through queued ALTER statements. Every queued statement is
    ''' attempted, and the result is False if any of them fails.
    ''' </summary>
    Public Function UpdateAssembly(AssemblyName As String, ByRef sErr As String) As Boolean
        Dim done As Boolean = True
        Dim FilesDropped As Boolean
        Try
            Dim SQL As New System.Text.StringBuilder
            Dim SQL_MESSAGES As New System.Text.StringBuilder
            Dim NewFiles As New Dictionary(Of String, Integer)
            Dim ModifiedFiles As New Dictionary(Of String, Integer)
            Dim ExcessFiles As New List(Of String)
            Dim DropStatements As New List(Of String)
            Dim FileSize As Integer
            Dim AsmFileValue, TargetFileValue As Byte()
            Dim DiffInContents As Boolean
            Dim B As Byte
            Dim FileIdx As Integer
            Dim SrcIdx, TgtIdx As Short
            Dim sFile As String = String.Empty
            Dim ExecErr As String = String.Empty

            Dim srcAsm As CompAndSync.AssemblyProperties
            Dim tgtAsm As CompAndSync.AssemblyProperties
            ' FileNames is read from index 0 and FileContents from index 1, so FileNames(n) pairs
            ' with FileContents(n + 1) throughout this method.
            If g_oCompareDBs.AssemblyInTargetExists(AssemblyName) Then
                tgtAsm = g_oCompareDBs.GetAssembly(AssemblyName, TSQL.Server.Target)
                srcAsm = g_oCompareDBs.GetAssembly(AssemblyName, TSQL.Server.Source)
                'An assembly can be considered totally different.Check if the assembly had a first file and the file name is the same.
                If tgtAsm.FileNames(0) <> srcAsm.FileNames(0) Then
                    'not the same so drop and re-add
                    Return AddAssembly(AssemblyName, sErr)
                End If
            Else
                'Assembly does not exist. create it.
                Return AddAssembly(AssemblyName, sErr)
            End If

            'Check if first file contents has changed
            DiffInContents = False
            ' Equal upper bounds mean equal lengths, so the byte loop below cannot run past the
            ' end of the target array. FileSize serves only as the running index.
            If UBound(srcAsm.FileContents(1)) <> UBound(tgtAsm.FileContents(1)) Then
                DiffInContents = True
            Else
                AsmFileValue = srcAsm.FileContents(1)
                TargetFileValue = tgtAsm.FileContents(1)
                FileSize = 0
                ' Example: source {1,2,3} against target {1,9,3}. This stops at index 1 with
                ' DiffInContents True.
                For Each B In AsmFileValue
                    If B <> TargetFileValue(FileSize) Then
                        'different 
                        DiffInContents = True
                        Exit For
                    Else
                        FileSize += 1
                    End If
                Next
            End If

            If DiffInContents Then
                ' A Count above 1 means the target has ancillary files, and those are all removed
                ' before the main file is replaced. If that drop fails, the whole assembly is
                ' rebuilt. If it succeeds, FilesDropped makes every source ancillary file count as
                ' new below.
                If tgtAsm.FileContents.Count > 1 Then
                    SQL.Length = 0
                    SQL.AppendLine("ALTER ASSEMBLY [" & AssemblyName & "]")
                    SQL.Append("DROP FILE ALL")
                    If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL.ToString(), ExecErr) Then
                        'Drop all files failed. Drop and recreate the assembly
                        Return AddAssembly(AssemblyName, sErr)
                    Else
                        ' The first call records a heading with no SQL, and the second records the
                        ' executed statement.
                        CaptureSQL("Altering Assembly " & AssemblyName, String.Empty, False)
                        CaptureSQL(String.Empty, SQL.ToString, True)
                        FilesDropped = True
                    End If
                End If

                SQL.Length = 0
                SQL.AppendLine("ALTER ASSEMBLY [" & AssemblyName & "]")
                SQL.Append("FROM ")
                ' The source's main file is sent in the text returned by BinaryToHex, directly
                ' after FROM.
                SQL.Append(BinaryToHex(srcAsm.FileContents(1)))
                ' If the main file cannot be replaced in place, the assembly is dropped and
                ' rebuilt from the source instead.
                If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL.ToString, ExecErr) Then
                    'Could not add the first file. Drop and recreate the assembly
                    Return AddAssembly(AssemblyName, sErr)
                Else
                    CaptureSQL("Altering Assembly " & AssemblyName, String.Empty, False)
                    CaptureSQL(String.Empty, SQL.ToString, True)
                End If
            End If

            'Check ancillary files
            If Not FilesDropped Then
                'The files will be checked 
                For FileIdx = 1 To UBound(tgtAsm.FileNames)
                    ' Index 0 is the main file and is skipped. Every other target file name starts
                    ' as a drop candidate, and names also present in the source are taken off the
                    ' list below.
                    DropStatements.Add(tgtAsm.FileNames(FileIdx))
                Next

            End If

            'create collection of new & existing
            For FileIdx = 1 To UBound(srcAsm.FileNames)
                ' Example: target files {main, a, b} and source files {main, b, c}. Here b moves
                ' to ModifiedFiles with value 2, c goes to NewFiles with value 3, and a is left to
                ' drop. A repeated source name makes Dictionary.Add throw, which the Catch turns
                ' into False.
                If DropStatements.Contains(srcAsm.FileNames(FileIdx)) Then
                    DropStatements.Remove(srcAsm.FileNames(FileIdx))
                    ModifiedFiles.Add(srcAsm.FileNames(FileIdx), FileIdx + 1)
                Else
                    NewFiles.Add(srcAsm.FileNames(FileIdx), FileIdx + 1)
                End If
            Next

            'Drop Extra files from target assembly
            For Each F As String In DropStatements
                ' Statements are only queued in ExcessFiles at this point. They run later in this
                ' order: drops, adds, changed files, visibility, permission set, owner.
                SQL.Length = 0
                SQL.AppendLine("ALTER ASSEMBLY [" & AssemblyName & "]")
                SQL.Append("DROP FILE N'" & F & "'")
                ExcessFiles.Add(SQL.ToString())
            Next


            For Each F As KeyValuePair(Of String, Integer) In NewFiles
                'Add new file into assembly
                SQL.Length = 0
                SQL.AppendLine("ALTER ASSEMBLY [" & AssemblyName & "]")
                SQL.Append("ADD FILE FROM ")
                ' The dictionary value is already the FileContents index of that source file.
                SQL.AppendLine(BinaryToHex(srcAsm.FileContents(F.Value)))
                SQL.Append("AS N'" & F.Key & "'")
                ExcessFiles.Add(SQL.ToString())
            Next

            ' The matching target index is always found, because ModifiedFiles only holds names
            ' taken from the target's own list. FI + 1 converts it to the FileContents index.
            For Each F As KeyValuePair(Of String, Integer) In ModifiedFiles
                DiffInContents = False
                sFile = F.Key
                SrcIdx = CShort(F.Value)
                TgtIdx = 0
                For FI As Integer = LBound(tgtAsm.FileNames) To UBound(tgtAsm.FileNames)
                    If tgtAsm.FileNames(FI) = sFile Then
                        TgtIdx = CShort(FI + 1)
                        Exit For
                    End If
                Next
                ' The same length-then-byte comparison as for the main file decides whether this
                ' file changed.
                If UBound(srcAsm.FileContents(SrcIdx)) <> UBound(tgtAsm.FileContents(TgtIdx)) Then
                    DiffInContents = True
                End If
                If Not DiffInContents Then
                    AsmFileValue = srcAsm.FileContents(SrcIdx)
                    TargetFileValue = tgtAsm.FileContents(TgtIdx)
                    FileSize = 0
                    For Each B In AsmFileValue
                        If B <> TargetFileValue(FileSize) Then
                            'different 
                            DiffInContents = True
                            Exit For
                        Else
                            FileSize += 1
                        End If
                    Next
                End If
                ' A changed file is replaced in one batch that drops it and adds it again under
                ' the same name.
                If DiffInContents Then
                    'drop and re-add file
                    SQL.Length = 0
                    SQL.AppendLine("ALTER ASSEMBLY [" & AssemblyName & "]")
                    SQL.AppendLine("DROP FILE N'" & sFile & "'")
                    SQL.Append("ADD FILE FROM ")
                    SQL.AppendLine(BinaryToHex(srcAsm.FileContents(SrcIdx)))
                    SQL.Append("AS N'" & sFile & "'")
                    ExcessFiles.Add(SQL.ToString())
                End If
            Next

            If srcAsm.Visibility <> tgtAsm.Visibility Then
                SQL.Length = 0
                SQL.AppendLine("ALTER ASSEMBLY [" & AssemblyName & "]")
                If srcAsm.Visibility Then
                    SQL.Append("WITH VISIBILITY = ON")
                Else
                    SQL.Append("WITH VISIBILITY = OFF")
                End If
                ExcessFiles.Add(SQL.ToString())
            End If
            If srcAsm.PermissionSet <> tgtAsm.PermissionSet Then
                SQL.Length = 0
                SQL.AppendLine("ALTER ASSEMBLY [" & AssemblyName & "]")
                SQL.Append("WITH PERMISSION_SET = ")
                ' Any value other than SAFE or EXTERNAL_ACCESS is written as UNSAFE.
                Select Case srcAsm.PermissionSet
                    Case CompAndSync.PermissionSetType.SAFE
                        SQL.Append("SAFE")
                    Case CompAndSync.PermissionSetType.EXTERNAL_ACCESS
                        SQL.Append("EXTERNAL_ACCESS")
                    Case Else
                        SQL.Append("UNSAFE")
                End Select
                ExcessFiles.Add(SQL.ToString())
            End If
            ' The owner is changed through ALTER AUTHORIZATION rather than ALTER ASSEMBLY.
            If srcAsm.AUTHORIZATION <> tgtAsm.AUTHORIZATION Then
                ExcessFiles.Add("ALTER AUTHORIZATION ON ASSEMBLY::[" & AssemblyName & "] TO [" & srcAsm.AUTHORIZATION & "]")
            End If

            Dim FirstMessage As Boolean = True
            ' A failure does not stop the loop. Each error message is collected, and only the
            ' first successful statement is recorded under the heading.
            For Each ExcessFile As String In ExcessFiles
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, ExcessFile, ExecErr) = False Then
                    done = False
                    SQL_MESSAGES.AppendLine(ExecErr)
                Else
                    If FirstMessage Then
                        CaptureSQL("Altering Assembly " & AssemblyName, ExcessFile, True)
                        FirstMessage = False
                    Else
                        CaptureSQL("", ExcessFile, True)
                    End If
                End If
            Next

            ' sErr is empty when every queued statement succeeded; otherwise it holds one line per
            ' failure.
            sErr = SQL_MESSAGES.ToString
            Return done
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ' Runs on every exit, including the early AddAssembly returns, to restore the
            ' connection's SET options.
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Drops the named target assembly if it exists, so an absent assembly is not an error. A
    ''' failed execute returns False with sErr filled by ExecuteNoRs.
    ''' </summary>
    Public Function DropAssembly(AssemblyName As String, ByRef sErr As String) As Boolean
        Try
            ' One pair of surrounding brackets is stripped. For example, [MyAsm] becomes MyAsm.
            If AssemblyName.StartsWith("[") And AssemblyName.EndsWith("]") Then
                AssemblyName = AssemblyName.Substring(1, AssemblyName.Length - 2)
            End If
            Dim escapedName As String
            If AssemblyName.Contains("'") Then
                escapedName = AssemblyName.Replace("'", "''")
            Else
                escapedName = AssemblyName
            End If

            ' The quote-doubled name goes into the string literal, and the plain name goes inside
            ' brackets.
            Dim SQL As String = "IF EXISTS (SELECT * FROM sys.assemblies asms WHERE asms.name = N'" & escapedName & "')" & Environment.NewLine &
            "DROP ASSEMBLY [" & AssemblyName & "] WITH NO DEPENDENTS"

            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL, sErr) Then
                Return False
            End If
            CaptureSQL("Dropping Assembly " & escapedName, SQL, True)
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds an assembly on the target from the source definition. It first drops any existing
    ''' copy, then creates the assembly with its owner, main file and permission set, adding further
    ''' files in the same batch. Extended properties are applied last.
    ''' </summary>
    Public Function AddAssembly(AssemblyName As String, ByRef sErr As String) As Boolean
        Try
            If AssemblyName.StartsWith("[") And AssemblyName.EndsWith("]") Then
                AssemblyName = AssemblyName.Substring(1, AssemblyName.Length - 2)
            End If
            ' The drop must succeed before creation. It also strips brackets again, which is
            ' harmless once they are already gone.
            If DropAssembly(AssemblyName, sErr) = False Then Return False

            Dim FileIdx As Integer

            Dim asm As CompAndSync.AssemblyProperties = g_oCompareDBs.GetAssembly(AssemblyName, TSQL.Server.Source)

            Dim SQL As New System.Text.StringBuilder

            SQL.AppendLine("CREATE ASSEMBLY [" & AssemblyName & "] AUTHORIZATION [" & asm.AUTHORIZATION & "]")
            SQL.Append("FROM ")
            SQL.AppendLine(BinaryToHex(asm.FileContents(1)))
            SQL.Append("WITH PERMISSION_SET = ")
            Select Case asm.PermissionSet
                Case CompAndSync.PermissionSetType.SAFE
                    SQL.AppendLine("SAFE")
                Case CompAndSync.PermissionSetType.EXTERNAL_ACCESS
                    SQL.AppendLine("EXTERNAL_ACCESS")
                Case Else
                    SQL.AppendLine("UNSAFE")
            End Select
            If asm.FileContents.Count > 1 Then
                ' Example: Count 3 adds FileContents(2) as FileNames(1) and FileContents(3) as
                ' FileNames(2).
                For FileIdx = 2 To asm.FileContents.Count
                    SQL.AppendLine()
                    SQL.AppendLine("ALTER ASSEMBLY [" & AssemblyName & "]")
                    SQL.AppendLine("ADD FILE FROM " & BinaryToHex(asm.FileContents(FileIdx)))
                    SQL.AppendLine("AS N'" & asm.FileNames(FileIdx - 1) & "'") '1-based index
                Next FileIdx
            End If

            Dim sSQL As String = SQL.ToString
            ' If creation fails, the existing copy has already been dropped by this point. The
            ' exception is caught below and returned as False.
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
                Throw New Exception(sErr)
            Else
                CaptureSQL("Creating Assembly " & AssemblyName, sSQL, True)
            End If

            'Extended Properties
            For Each S As String In asm.extended_properties
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, S, sErr) Then
                    CaptureSQL(String.Empty, S, True)
                End If
            Next

            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region

#Region "Schemas"

    ''' <summary>
    ''' Creates a schema on the target from the source definition, then adds its extended properties
    ''' and, when enabled, its permissions. Every batch is guarded by the same existence test, so a
    ''' rerun does not fail on an existing schema. Only the CREATE batch can make the result False.
    ''' </summary>
    Friend Function AddSchema(SchemaName As String, ByRef sErr As String) As Boolean
        Try
            If SchemaName.StartsWith("[") And SchemaName.EndsWith("]") Then
                SchemaName = SchemaName.Substring(1, SchemaName.Length - 2)
            End If
            Dim sp As CompAndSync.SchemaProperties = g_oCompareDBs.GetSchemaDefinition(SchemaName, TSQL.Server.Source)

            ' This predicate is reused by every later batch, so properties and permissions are
            ' applied only where the schema exists.
            Dim SchemaExists As String = "EXISTS(SELECT * FROM sys.schemas WHERE [name]='" & Replace(sp.SchemaName, "'", "''") & "')"

            Dim sSQL As String = "CREATE SCHEMA [" & sp.SchemaName & "] AUTHORIZATION [" & sp.AUTHORIZATION & "]"

            Dim SQL As New System.Text.StringBuilder()
            SQL.AppendLine("IF NOT " & SchemaExists)
            SQL.AppendLine("BEGIN")
            SQL.AppendLine("  PRINT 'Creating Schema " & SchemaName.Replace("'", "''") & ".'")
            SQL.AppendLine("  DECLARE @sql NVARCHAR(1000)")
            ' CREATE SCHEMA must be the first statement in its batch, so it is run through
            ' sp_executesql inside the IF. Its quotes are doubled a second time to fit within the
            ' @sql literal.
            SQL.AppendLine("  SET @sql = '" & sSQL.Replace("'", "''") & "'")
            SQL.AppendLine("  EXEC sp_executesql @sql")
            SQL.AppendLine("END")

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL.ToString, sErr) = False Then
                Throw New Exception(sErr)
            Else
                CaptureSQL(String.Empty, SQL.ToString, True)
            End If

            For Each sCreateEP As String In sp.extended_properties
                SQL = New System.Text.StringBuilder
                SQL.AppendLine("IF " & SchemaExists)
                Dim EPName As String = ""
                ' Takes the property name from the script. For example, @name=N'Desc' gives Desc.
                ' Without a match, EPName stays empty and no duplicate test is added.
                Dim m As Match = Regex.Match(sCreateEP, "@name=N'([^']*)")
                If m.Success Then
                    EPName = m.Groups(1).Value
                    ' Skips a property that already exists on the schema, so adding it again does
                    ' not raise a duplicate error.
                    SQL.AppendLine("  AND NOT EXISTS(select 1 from  fn_listextendedproperty('" & EPName & "','SCHEMA','" & Replace(sp.SchemaName, "'", "''") & "',null,null,null,null))")
                End If
                SQL.AppendLine("BEGIN")
                SQL.AppendLine("  PRINT 'Adding extended property " & EPName & " for Schema " & SchemaName.Replace("'", "''") & ".'")
                SQL.AppendLine("  " & sCreateEP)
                SQL.AppendLine("END")
                ' A failed property batch is ignored, and only successful ones are recorded.
                If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL.ToString, sErr) Then
                    CaptureSQL(String.Empty, SQL.ToString, True)
                End If
            Next

            ' Permissions are read from the source only when the user setting asks for them.
            If g_oUserSettings.CheckForPermissions Then
                'Permissions 
                For Each sGrant As String In g_oCompareDBs.GetPermissionsAsList(CompareDatabases.PermissionClass.SCHEMA, CompareDatabases.DatabaseObjectTypes.db_Schema, SchemaName, String.Empty, TSQL.Server.Source)
                    SQL = New System.Text.StringBuilder
                    SQL.AppendLine("IF " & SchemaExists)
                    SQL.AppendLine("BEGIN")
                    SQL.AppendLine("  PRINT 'Setting permission for Schema " & SchemaName.Replace("'", "''") & ".'")
                    SQL.AppendLine("  " & sGrant)
                    SQL.AppendLine("END")
                    If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, SQL.ToString, sErr) Then
                        CaptureSQL(String.Empty, SQL.ToString, True)
                    End If
                Next
            End If
            ' Returns True even when some property or permission batches failed.
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

    ''' <summary>
    ''' Brings a schema's owner in line with the source by running the source's ALTER AUTHORIZATION
    ''' statement. No other part of the schema is changed.
    ''' </summary>
    Friend Function UpdateSchema(SchemaName As String, ByRef sErr As String) As Boolean
        Try
            If SchemaName.StartsWith("[") And SchemaName.EndsWith("]") Then
                SchemaName = SchemaName.Substring(1, SchemaName.Length - 2)
            End If
            Dim sp As CompAndSync.SchemaProperties = g_oCompareDBs.GetSchemaDefinition(SchemaName, TSQL.Server.Source)

            ' A failed statement becomes an exception, which the Catch turns into False with the
            ' message in sErr.
            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sp.AlterAuthorizationStatement, sErr) = False Then
                Throw New Exception(sErr)
            Else
                CaptureSQL("Altering Schema " & SchemaName, sp.AlterAuthorizationStatement, True)
            End If
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>
    ''' Drops the named target schema if it exists. SQL Server refuses to drop a schema that still
    ''' contains objects, and that error comes back as False through sErr.
    ''' </summary>
    Friend Function DropSchema(SchemaName As String, ByRef sErr As String) As Boolean
        Try
            If SchemaName.StartsWith("[") And SchemaName.EndsWith("]") Then
                SchemaName = SchemaName.Substring(1, SchemaName.Length - 2)
            End If
            Dim sEscapedSchemaName As String
            If SchemaName.Contains("'") Then
                sEscapedSchemaName = SchemaName.Replace("'", "''")
            Else
                sEscapedSchemaName = SchemaName
            End If

            ' As in DropAssembly, the quote-doubled name is used in the literal and the plain name
            ' inside brackets.
            Dim sqlDropSchema As String = "IF EXISTS(SELECT * FROM sys.schemas WHERE [name]='" & sEscapedSchemaName & "')" & Environment.NewLine &
             "DROP SCHEMA [" & SchemaName & "]"

            If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sqlDropSchema, sErr) = False Then
                Return False
            End If
            CaptureSQL("Dropping Schema " & sEscapedSchemaName, sqlDropSchema, True)
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        Finally
            ResetSetOptions()
        End Try
    End Function

#End Region

End Class
