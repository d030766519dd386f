' Drops schema objects on the target database by building T-SQL that first tests whether the
' object exists, then issues DROP or ALTER TABLE ... DROP CONSTRAINT. The statement runs through
' g_oTSQL, and CaptureSQL records it only after it succeeds. Most drop methods split a bracketed
' owner-qualified name with SeperateOwnerNameFromString, report errors through a ByRef string, and
' call ResetSetOptions in Finally. DropKey calls DropRelatedFKs, the full-text helper, DropFK and
' DropIndex in that order, so referencing foreign keys are removed first. Update methods delegate
' to Add routines, and two private helpers read column definitions from the target and prepend
' re-create statements to a caller's list.
Imports System.Data.SqlClient
Imports System.Text

Partial Friend Class AddDropOrChange

   ''' <summary>
   ''' Asks the given server whether an object of the requested kind exists, using query text built
   ''' by SQL_Functions.ObjectExists. The third argument is the OBJECTPROPERTY name to test, or
   ''' Nothing for functions and sequences. An ExecuteWithRs failure is rethrown as an exception.
   ''' When the reader has no rows, the function keeps its default value of False.
   ''' </summary>
   Private Function ObjectExists(ByVal RunOnServer As TSQL.Server _
                                  , ByVal ObjectOwner As String _
                                  , ByVal ObjectName As String _
                                  , ByVal ObjectType As AddDropOrChange.ObjectExistsType) As Boolean

      Dim oSQLFunctions As New SQL_Functions
      Dim SqlDataReader As SqlDataReader
      Dim SQLStmt As String = String.Empty
      Dim sErr As String = String.Empty

      SqlDataReader = Nothing

      Try
         ' An ObjectType with no matching Case leaves SQLStmt as String.Empty, and that empty text
         ' is what gets executed.
         Select Case ObjectType
            Case AddDropOrChange.ObjectExistsType.StoredProcedure
               SQLStmt = oSQLFunctions.ObjectExists(ObjectName, ObjectOwner, "IsProcedure")
            Case AddDropOrChange.ObjectExistsType.UserDefinedFunction
               SQLStmt = oSQLFunctions.ObjectExists(ObjectName, ObjectOwner, Nothing)
            Case AddDropOrChange.ObjectExistsType.View
               SQLStmt = oSQLFunctions.ObjectExists(ObjectName, ObjectOwner, "IsView")
            Case AddDropOrChange.ObjectExistsType.Trigger
               SQLStmt = oSQLFunctions.ObjectExists(ObjectName, ObjectOwner, "IsTrigger")
            Case AddDropOrChange.ObjectExistsType.Sequence
               SQLStmt = oSQLFunctions.ObjectExists(ObjectName, ObjectOwner, Nothing)
         End Select

         If g_oTSQL.ExecuteWithRs(RunOnServer, SQLStmt, sErr, SqlDataReader) = False Then
            Throw New Exception(sErr)
         End If

         If SqlDataReader.HasRows Then
            SqlDataReader.Read()
            ' Only the first column of the first row is read, and any nonzero value counts as
            ' existing.
            ObjectExists = (SqlDataReader(0) <> 0)
         End If
         SqlDataReader.Close()

      Finally
         ' The normal path has already closed the reader, so this only closes a reader that an
         ' exception left open.
         If SqlDataReader IsNot Nothing AndAlso Not SqlDataReader.IsClosed Then
            SqlDataReader.Close()
         End If
      End Try

   End Function

   ''' <summary>
   ''' Updating a foreign key, trigger or key reuses the matching Add routine unchanged, with the
   ''' same arguments and result.
   ''' </summary>
   Public Function UpdateFK(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
      UpdateFK = AddFK(sOwnerName, sErr)
   End Function

   Public Function UpdateTrigger(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
      UpdateTrigger = AddTrigger(sOwnerName, sErr)
   End Function

   Public Function UpdateKey(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
      UpdateKey = AddKey(sOwnerName, sErr)
   End Function

   Public Function UpdateIndex(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
      ' Index updates read from the Source server; the trailing "" and False arguments are passed
      ' through for AddIndex to interpret.
      UpdateIndex = AddIndex(TSQL.Server.Source, sOwnerName, sErr, False, "", False)
   End Function

   Private Function GetDropStoredProcedureSQL(ByVal Schema As String, ByVal ProcedureName As String) As String
      ' Inside OBJECT_ID the name is a string literal, so single quotes are doubled there, while
      ' the DROP uses bracketed identifiers. ISNULL turns the NULL from a missing object into 0,
      ' so the DROP is skipped. Example: dbo and usp_A give "IF
      ' ISNULL(OBJECTPROPERTY(OBJECT_ID('[dbo].[usp_A]'),'IsProcedure'),0)=1", a newline, then
      ' "DROP PROCEDURE [dbo].[usp_A]".
      Return "IF ISNULL(OBJECTPROPERTY(OBJECT_ID('[" + Schema.Replace("'", "''") + "].[" + ProcedureName.Replace("'", "''") + "]'),'IsProcedure'),0)=1" + Environment.NewLine + _
      "DROP PROCEDURE [" + Schema + "].[" + ProcedureName + "]"
   End Function

   ''' <summary>
   ''' Splits the owner-qualified name and runs the guarded drop on the Target server. An executor
   ''' failure returns False with sErr filled by the executor, and an exception returns False with
   ''' its message. Finally calls ResetSetOptions on every path, including Exit Function.
   ''' </summary>
   Public Function DropSP(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
      Try
         Dim Schema As String = String.Empty
         Dim spName As String = String.Empty

         SeperateOwnerNameFromString(sOwnerName, Schema, spName)

         Dim sSQL = GetDropStoredProcedureSQL(Schema, spName)

         If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
            DropSP = False
            Exit Function
         End If
         ' Logging happens only after the server accepted the statement, so the captured script
         ' holds only drops that actually ran.
         CaptureSQL("Dropping Stored Procedure " & sOwnerName, sSQL, True)
         DropSP = True

      Catch myEx As Exception
         sErr = myEx.Message
         DropSP = False
      Finally
         ResetSetOptions()
      End Try

   End Function

   Private Function GetDropAggregateFunctionSQL(ByVal schema As String, ByVal aggfunction As String) As String
      ' Aggregates are checked in sys.objects with type AF, which is not among the sysobjects
      ' types tested by GetDropFunctionSQL, so a separate drop is needed.
      Return "IF EXISTS(SELECT 1 FROM sys.objects WHERE [object_id]=object_id('[" + schema.Replace("'", "''") + "].[" + aggfunction.Replace("'", "''") + "]') AND [type] = N'AF')" + Environment.NewLine + _
          "DROP AGGREGATE [" + schema + "].[" + aggfunction + "]"
   End Function
   ''' <summary>
   ''' Same pattern as DropSP: split the schema-qualified name, run the guarded DROP AGGREGATE on
   ''' Target, capture it on success, and reset SET options in Finally.
   ''' </summary>
   Friend Function DropAggregateFunction(ByVal SchemaObjectName As String, ByRef sErr As String) As Boolean
      Try
         Dim schema As String = String.Empty
         Dim aggfunctionname As String = String.Empty

         SeperateOwnerNameFromString(SchemaObjectName, schema, aggfunctionname)

         Dim sSQL = GetDropAggregateFunctionSQL(schema, aggfunctionname)

         If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
            DropAggregateFunction = False
            Exit Function
         End If
         CaptureSQL("Dropping Aggregate Function " & SchemaObjectName, sSQL, True)
         DropAggregateFunction = True

      Catch myEx As Exception
         sErr = myEx.Message
         DropAggregateFunction = False
      Finally
         ResetSetOptions()
      End Try

   End Function

   Private Function GetDropFunctionSQL(ByVal Schema As String, ByVal FunctionName As String) As String
      ' The type list covers CLR scalar (FS), CLR table-valued (FT), scalar (FN), inline
      ' table-valued (IF) and multi-statement table-valued (TF) functions, so any of these kinds
      ' under the name is dropped.
      Return "IF EXISTS(SELECT 1 FROM sysobjects WHERE [id]=object_id('[" + Schema.Replace("'", "''") + "].[" + FunctionName.Replace("'", "''") + "]')AND [type] IN ('FS','FT','FN','IF','TF'))" + Environment.NewLine + _
      "DROP FUNCTION [" + Schema + "].[" + FunctionName + "]"
   End Function
   ''' <summary>
   ''' Drops a user-defined function of any kind listed in GetDropFunctionSQL. It follows the same
   ''' split, execute, capture and reset flow as DropSP.
   ''' </summary>
   Public Function DropUDF(ByVal sOwnerName As String, ByRef sErr As String) As Boolean

      Try

         Dim Schema As String = String.Empty
         Dim udfName As String = String.Empty

         SeperateOwnerNameFromString(sOwnerName, Schema, udfName)

         Dim sSQL = GetDropFunctionSQL(Schema, udfName)

         If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
            DropUDF = False
            Exit Function
         End If
         CaptureSQL("Dropping User Defined Function " & sOwnerName, sSQL, True)
         DropUDF = True

      Catch myEx As Exception
         sErr = myEx.Message
         DropUDF = False
      Finally
         ResetSetOptions()
      End Try

   End Function

   ''' <summary>
   ''' Database-scoped DDL triggers have no schema, so the name is used whole. parent_class=0 limits
   ''' the existence check to database-level triggers, which matches the ON DATABASE form of the
   ''' DROP.
   ''' </summary>
   Public Function DropDDLTrigger(ByVal sTrigger As String, ByRef sErr As String) As Boolean

      Try
         ' Removes one outer pair of brackets, so "[trg_Audit]" becomes "trg_Audit". A name
         ' lacking either bracket is left unchanged.
         If Left$(sTrigger, 1) = "[" And Right$(sTrigger, 1) = "]" Then
            sTrigger = Mid$(sTrigger, 2, Len(sTrigger) - 2)
         End If

         Dim sSQL As String = "IF EXISTS(SELECT 1 FROM sys.triggers WHERE [name] = N'" & sTrigger.Replace("'", "''") & "' AND parent_class=0)" & _
               ControlChars.CrLf
         sSQL = sSQL & "DROP TRIGGER [" & sTrigger & "] ON DATABASE"

         If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
            DropDDLTrigger = False
            Exit Function
         End If
         CaptureSQL("Dropping DDL Trigger " & sTrigger, sSQL, True)
         DropDDLTrigger = True

      Catch myEx As Exception
         sErr = myEx.Message
         DropDDLTrigger = False
      Finally
         ResetSetOptions()
      End Try

   End Function

   ''' <summary>
   ''' Drops a schema-qualified DML trigger. Without ISNULL, a missing trigger makes OBJECTPROPERTY
   ''' return NULL, and NULL=1 is not true, so the IF skips the DROP instead of raising an error.
   ''' </summary>
   Public Function DropTrigger(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
      Dim sSQL As String
      Dim sTemp As String

      Try

         Dim sTriggerOwner As String = String.Empty
         Dim sTriggerName As String = String.Empty

         SeperateOwnerNameFromString(sOwnerName, sTriggerOwner, sTriggerName)

         sTemp = "IF OBJECTPROPERTY(OBJECT_ID('[" & sTriggerOwner.Replace("'", "''") & "].[" & sTriggerName.Replace("'", "''") & "]'),'IsTrigger')=1 " & vbNewLine
         sSQL = "DROP TRIGGER [" & sTriggerOwner & "].[" & sTriggerName & "]"
         sSQL = sTemp & sSQL

         If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
            DropTrigger = False
            Exit Function
         End If
         CaptureSQL("Dropping Trigger " & sOwnerName, sSQL, True)
         DropTrigger = True

      Catch myEx As Exception
         sErr = myEx.Message
         DropTrigger = False
      Finally
         ResetSetOptions()
      End Try

   End Function

   ''' <summary>
   ''' Drops a view with the same guarded pattern. A missing view makes the IsView test NULL, so
   ''' nothing is dropped and the call still succeeds.
   ''' </summary>
   Public Function DropView(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
      Dim sSQL As String
      Dim sTemp As String

      Try

         Dim sSchema As String = String.Empty
         Dim sViewName As String = String.Empty

         SeperateOwnerNameFromString(sOwnerName, sSchema, sViewName)

         sTemp = "IF OBJECTPROPERTY(OBJECT_ID('[" & sSchema.Replace("'", "''") & "].[" & sViewName.Replace("'", "''") & "]'),'IsView')=1" & Environment.NewLine
         sSQL = "DROP VIEW [" & sSchema & "].[" & sViewName & "]"
         sSQL = sTemp & sSQL

         If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
            DropView = False
            Exit Function
         End If
         CaptureSQL("Dropping View " & sOwnerName, sSQL, True)
         DropView = True

      Catch myEx As Exception
         sErr = myEx.Message
         DropView = False
      Finally
         ResetSetOptions()
      End Try

   End Function

   ''' <summary>
   ''' Returns Succeeded when the script ran, Attention when the executor reported a server error,
   ''' and Failed when an exception was thrown. The script drops every foreign key that references
   ''' the table, switches off system versioning when the table is temporal, drops the table, and
   ''' wraps it all in a transaction only when foreign keys were found.
   ''' </summary>
   Public Function DropTable(ByVal OwnerName As String _
                              , ByRef ErrMessage As String) As CompAndSync.ProcessStatus
      Try
         Dim sOwnerName As String = String.Empty
         Dim sTableName As String = String.Empty

         SeperateOwnerNameFromString(OwnerName, sOwnerName, sTableName)

         Dim sFKName As String
         Dim fkTableName As String = String.Empty
         Dim fkOwnerName As String = String.Empty
         Dim fkTemp As String = String.Empty
         Dim fkConstraintName As String = String.Empty

         'v5.1 always check for and drop any dependent FK
         Dim FKList As List(Of String) = GetAllFKsReferencingTable(sOwnerName, sTableName)

         Dim sDropOnlySQL As Text.StringBuilder = New Text.StringBuilder
         With sDropOnlySQL
            ' Each entry is split twice: first the owner comes off, then the remainder splits into
            ' the referencing table and the constraint name.
            For Each sFKName In FKList
               SeperateOwnerNameFromString(sFKName, fkOwnerName, fkTemp)
               SeperateOwnerNameFromString(fkTemp, fkTableName, fkConstraintName)
               ' Each statement tests the constraint by owner and constraint name with
               ' IsForeignKey, then drops it from the referencing table.
               .AppendLine("IF OBJECTPROPERTY(OBJECT_ID('[" & fkOwnerName.Replace("'", "''") & "].[" & fkConstraintName.Replace("'", "''") & "]'),'IsForeignKey')=1 ALTER TABLE [" & fkOwnerName & "].[" & fkTableName & "] DROP CONSTRAINT [" & fkConstraintName & "]")
            Next
         End With

         Dim hist_table_txt As String = String.Empty

'System-versioned history may not need to be dropped but should keep the temporal setting and preserve the orphaned history table as a table.
         If mvarServerTargetMajorVersion >= 13 Then 'SQL 2016 or higher
            ' The temporal setting comes from g_oCompareDBs's view of the target table, and the
            ' generated script checks temporal_type = 2 again when it runs.
            Dim tblProps As CompAndSync.TableProperties = g_oCompareDBs.GetTargetTableProperties(sOwnerName, sTableName)
            If tblProps.temporal_type = CompAndSync.TemporalType.SystemVersioned Then
               With sDropOnlySQL
                  ' SQL Server will not drop a table while system versioning is on, so versioning
                  ' is switched off first. The history table stays behind as an ordinary table and
                  ' is only reported through hist_table_txt.
                  .AppendLine("IF ((SELECT temporal_type FROM SYS.TABLES WHERE object_id = OBJECT_ID(N'[" & sOwnerName.Replace("'", "''") & "].[" & sTableName.Replace("'", "''") & "]', 'U')) = 2)")
                  .AppendLine("BEGIN")
                  .AppendLine("    ALTER TABLE [" & sOwnerName & "].[" & sTableName & "] SET (SYSTEM_VERSIONING = OFF)")
                  .AppendLine("END")
                  .AppendLine()
               End With
               hist_table_txt = " Note orphaned history [" & tblProps.history_table_schema & "].[" & tblProps.history_table_name & "]."
            End If
         End If

         With sDropOnlySQL
            .Append("IF OBJECTPROPERTY(OBJECT_ID('" & "[" & sOwnerName.Replace("'", "''") & "].[" & sTableName.Replace("'", "''") & "]" & "'),'IsTable')=1 DROP TABLE [" & sOwnerName & "].[" & sTableName & "]")
         End With

         ' FullSQL keeps the unwrapped script. CaptureSQL records this text, while the server
         ' receives the transaction-wrapped form whenever foreign keys exist.
         Dim FullSQL As String = sDropOnlySQL.ToString

         ' The count acts as a Boolean: zero foreign keys sends the script without BEGIN/COMMIT
         ' TRANSACTION.
         If FKList.Count Then
            With sDropOnlySQL
               ' Setting Length to 0 empties the builder so it can be refilled around the saved
               ' FullSQL.
               .Length = 0
               .AppendLine("BEGIN TRANSACTION")
               .Append(FullSQL)
               .AppendLine()
               .Append("COMMIT TRANSACTION")
            End With
         End If

         ' A failed execution returns Attention with the server message in ErrMessage. Only a thrown
         ' exception returns Failed.
         If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sDropOnlySQL.ToString, ErrMessage) = False Then
            Return CompAndSync.ProcessStatus.Attention
         Else
            CaptureSQL("Dropping Table " & OwnerName, FullSQL, True)
            ' On success, ErrMessage is overwritten with the history note, so a non-temporal table
            ' returns an empty string.
            ErrMessage = hist_table_txt 'repurposing the ErrMessage property to send back a message - in this case an FYI that history may be orphaned.
            Return CompAndSync.ProcessStatus.Succeeded
         End If

      Catch myEx As Exception
         ErrMessage = myEx.Message
         Return CompAndSync.ProcessStatus.Failed
      Finally
         ResetSetOptions()
      End Try

   End Function
   ''' <summary>
   ''' Expects "[schema].[table].[key]". Foreign keys that reference the key are dropped first, then
   ''' any full-text index for which this key is the full-text key, then the constraint itself
   ''' through DropFK. If an index with the key's name still exists afterwards, DropIndex's result
   ''' becomes the result.
   ''' </summary>
   Friend Function DropKey(ByVal SchemaTableNameKeyName As String, ByRef sErr As String) As Boolean
      Try
         Dim sKey As String = String.Empty
         Dim sTable As String = String.Empty
         Dim sOwner As String = String.Empty

         SeperateOwnerNameFromString(SchemaTableNameKeyName, sOwner, sTable)
         SeperateOwnerNameFromString(sTable, sTable, sKey)

         If DropRelatedFKs(sOwner, sTable, sKey, sErr) = False Then
            DropKey = False
            Exit Function
         End If

         ' Any text in sErr counts as failure, even when DropRelatedFKs returned True.
         If Len(sErr) Then
            DropKey = False
            Exit Function
         End If


         ' The return value is ignored, so this step cannot stop the drop.
         DropRelatedFullTextIndex_WhenIsFulltextKey(sOwner, sTable, sKey)

         If DropFK(SchemaTableNameKeyName, sErr) = False Then
            DropKey = False
            Exit Function
         End If

         If IndexExists(sOwner, sTable, sKey) Then
            DropKey = DropIndex(SchemaTableNameKeyName, sErr)
            Exit Function
         End If
         DropKey = True

      Catch myEx As Exception
         sErr = myEx.Message
         DropKey = False
      End Try

   End Function
   ''' <summary>
   ''' Reads the foreign keys that reference the given key into a list and closes the reader before
   ''' any drop runs. It then drops them one by one, setting g_bRecheckForMissingFKs after each
   ''' success. The first failure throws and skips the rest, but keys already dropped stay dropped.
   ''' </summary>
   Private Function DropRelatedFKs(ByVal sOwner As String, ByVal sTable As String, ByVal sKey As String, ByRef sError As String) As Boolean
      Dim RSFKs As SqlDataReader = Nothing

      Try
         Dim SQLFKList As New List(Of String)
         Dim oSQLFunctions As New SQL_Functions
         Dim sSQLCommand As String

         sSQLCommand = oSQLFunctions.Get_FKsReferencingTable(sOwner, sTable, sKey, mvarServerTargetMajorVersion)

         If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSQLCommand, sError, RSFKs) = False Then
            Throw New Exception(sError)
         Else
            Do While RSFKs.Read
               ' The sKey parameter is reused as scratch space once the query has been built. Each
               ' entry takes the "[owner].[table].[fk]" form that DropFK splits.
               sKey = "[" & RSFKs("owner_table_name") & "].[" & RSFKs("table_name") & "].[" & RSFKs("fk_name") & "]"
               SQLFKList.Add(sKey)
            Loop
            RSFKs.Close()

            For Each sKey In SQLFKList
               If DropFK(sKey, sError) = False Then
                  Throw New Exception(sError)
               Else
                  If g_bRecheckForMissingFKs = False Then g_bRecheckForMissingFKs = True
               End If
            Next

            DropRelatedFKs = True
         End If

      Catch myEx As Exception
         sError = myEx.Message
         DropRelatedFKs = False
      Finally
         If RSFKs IsNot Nothing AndAlso Not RSFKs.IsClosed Then
            RSFKs.Close()
         End If
      End Try
   End Function


   ''' <summary>
   ''' Drops any constraint that matches schema, table and name in
   ''' INFORMATION_SCHEMA.TABLE_CONSTRAINTS, not only foreign keys, which is why DropKey also uses
   ''' it for key constraints. An executor failure returns False without throwing.
   ''' </summary>
   Public Function DropFK(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
      Try
         Dim sSQL As String
         Dim sFKName As String = String.Empty
         Dim sTableName As String = String.Empty
         Dim FKOwner As String = String.Empty

         SeperateOwnerNameFromString(sOwnerName, FKOwner, sTableName)
         SeperateOwnerNameFromString(sTableName, sTableName, sFKName)

         sSQL = "IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS WHERE TABLE_SCHEMA='" & FKOwner.Replace("'", "''") & _
            "' AND TABLE_NAME='" & sTableName.Replace("'", "''") & "' AND CONSTRAINT_NAME='" & sFKName.Replace("'", "''") & "')" & _
            ControlChars.CrLf & "ALTER TABLE [" & FKOwner & "].[" & _
            sTableName & "] DROP CONSTRAINT [" & sFKName & "]"

         If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = True Then
            CaptureSQL("Dropping Key " & sOwnerName, sSQL, True)
         Else
            DropFK = False
            Exit Function
         End If

         DropFK = True

      Catch myEx As Exception
         sErr = myEx.Message
         DropFK = False
      Finally
         ResetSetOptions()
      End Try

   End Function

   Public Function UpdateCheck(ByVal sOwnerName As String, ByRef sErr As String) As Boolean

      ' Check constraints are re-added from the Source server with an empty third argument.
      UpdateCheck = AddCheckConstraint(sOwnerName, sErr, "", TSQL.Server.Source)

   End Function

   ''' <summary>
   ''' Unlike the other drops, an executor failure is rethrown, so sErr is reassigned from the
   ''' exception message, which is the same text.
   ''' </summary>
   Public Function DropCheck(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
      Dim sSQL As String
      Dim sOwner As String = String.Empty
      Dim sTable As String = String.Empty
      Dim sCheck As String = String.Empty

      Try

         SeperateOwnerNameFromString(sOwnerName, sOwner, sTable)
         SeperateOwnerNameFromString(sTable, sTable, sCheck)

         sSQL = "IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS WHERE TABLE_SCHEMA='" & sOwner.Replace("'", "''") & "' AND TABLE_NAME='" & _
         sTable.Replace("'", "''") & "' AND CONSTRAINT_NAME='" & sCheck.Replace("'", "''") & "')" & ControlChars.CrLf & _
         "ALTER TABLE [" & sOwner & "].[" & sTable & "] DROP CONSTRAINT [" & sCheck & "]"

         If g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSQL, sErr) = False Then
            Throw New Exception(sErr)
         End If
         CaptureSQL("Dropping Check constraint " & sOwnerName, sSQL, True)
         DropCheck = True
      Catch myEx As Exception
         sErr = myEx.Message
         DropCheck = False
      Finally
         ResetSetOptions()
      End Try

   End Function

   'get default definition
   Private Sub GetColumnWithDRIDefaultDefinition(ByRef CreateStatements As List(Of String) _
                                                 , ByVal Schema As String _
                                                 , ByVal TableName As String _
                                                 , ByVal DefaultName As String _
                                                 , ByVal ColumnName As String)

      ' Fetches the default's text from the target with sp_helptext and builds "IF NOT EXISTS ...
      ' ALTER TABLE ... ADD CONSTRAINT ... DEFAULT ... FOR [column]". It inserts that statement at
      ' the front of CreateStatements. There is no Catch, so errors reach the caller.
      Dim sbSQL As New System.Text.StringBuilder
      Dim SqlDataReader As SqlDataReader = Nothing
      Dim sErr As String = String.Empty

      Try
         sbSQL.Append("exec sp_helptext '[" & Schema.Replace("'", "''") & "].[" & DefaultName.Replace("'", "''") & "]'")

         If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sbSQL.ToString, sErr, SqlDataReader) Then
            Throw New Exception(sErr)
         End If

         sbSQL.Length = 0

         ' Major version 8 has no sys.objects catalog view, so the guard uses sysobjects with
         ' xtype 'D' there.
         If mvarServerTargetMajorVersion = 8 Then
            sbSQL.Append("IF NOT EXISTS(SELECT * FROM sysobjects WHERE xtype='D' AND id=OBJECT_ID('[" & Schema.Replace("'", "''") & "].[" & DefaultName.Replace("'", "''") & "]'))")
         Else
            sbSQL.Append("IF NOT EXISTS(SELECT * FROM sys.objects WHERE [type]='D' AND [object_id]=OBJECT_ID('[" & Schema.Replace("'", "''") & "].[" & DefaultName.Replace("'", "''") & "]'))")
         End If

         sbSQL.AppendLine()
         sbSQL.Append("ALTER TABLE [" + Schema + "].[" + TableName + "] ADD CONSTRAINT [" + DefaultName + "] DEFAULT ")
         ' sp_helptext can return a definition across several rows, which are joined in order.
         ' Example: one row "((0))" for column Qty yields "... DEFAULT ((0)) FOR [Qty]".
         While SqlDataReader.Read
            sbSQL.Append(SqlDataReader(0))
         End While
         SqlDataReader.Close()

         sbSQL.Append(" FOR [" & ColumnName & "]")
         CreateStatements.Insert(0, sbSQL.ToString)


      Finally
         If SqlDataReader IsNot Nothing AndAlso Not SqlDataReader.IsClosed Then
            SqlDataReader.Close()
         End If
      End Try

   End Sub

   'get computed
   Private Sub GetComputedColumnDropAndCreateStatementsFromTarget(ByRef DropStatements As List(Of String) _
                                                            , ByRef CreateStatements As List(Of String) _
                                                            , ByVal Schema As String _
                                                            , ByVal TableName As String _
                                                            , ByVal ColumnName As String)


      ' Reads a computed column's definition from the target, appends its DROP COLUMN to
      ' DropStatements, and inserts the ADD ... AS statement at the front of CreateStatements.
      ' Exceptions propagate to the caller.
      Dim SQLBuilder As New StringBuilder
      Dim ErrMsg As String = String.Empty
      Dim PC As Boolean = False
      Dim SqlDataReader As SqlDataReader = Nothing

      Try
         ' Before version 9, the text comes from syscomments rows tied to the column by
         ' sco.number=colid and concatenated in colid order. That path has no persisted flag, so
         ' PC stays False.
         If g_oTSQL.TargetServerVersion < 9 Then
            SQLBuilder.Append("select sco.text" & _
                              " from syscomments sco" & _
                              " join syscolumns sc on sc.id=sco.id and sco.number=sc.colid" & _
                              " where sco.id=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')" & _
                              " and sc.name='" & ColumnName.Replace("'", "''") & "' order by sco.colid")
         Else
            SQLBuilder.Append("select definition,is_persisted from sys.computed_columns" & _
                              " where object_id=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')" & _
                              " and name='" & ColumnName.Replace("'", "''") & "'")
         End If

         If g_oTSQL.ExecuteWithRs(TSQL.Server.Target, SQLBuilder.ToString, ErrMsg, SqlDataReader) = False Then
            Throw New Exception(ErrMsg)
         Else
            SQLBuilder.Length = 0
            While SqlDataReader.Read
               SQLBuilder.Append(SqlDataReader(0))
               If g_oTSQL.TargetServerVersion >= 9 Then
                  PC = CBool(SqlDataReader(1))
               End If

            End While
            SqlDataReader.Close()
            DropStatements.Add("ALTER TABLE [" & Schema & "].[" & TableName & "] DROP COLUMN [" & ColumnName & "]")
            'need to note if create with original required drop
            CreateStatements.Insert(0 _
                                     , "ALTER TABLE [" & Schema & "].[" & TableName & "] ADD [" & ColumnName & "] AS " & _
                                        SQLBuilder.ToString & IIf(PC, " PERSISTED", String.Empty))
            ' Persisted computed columns require these SET options. Both inserts use index 0, so
            ' the SET line ends up ahead of the ADD. Example: ([Qty]*[Price]) persisted gives the
            ' SET line first, then "ALTER TABLE [dbo].[Order] ADD [Total] AS ([Qty]*[Price])
            ' PERSISTED".
            If PC Then
               'special processing for the SET requirements that SQL Server has for certain operations
               CreateStatements.Insert(0, "SET QUOTED_IDENTIFIER,ARITHABORT,CONCAT_NULL_YIELDS_NULL,ANSI_NULLS,ANSI_PADDING,ANSI_WARNINGS ON SET NUMERIC_ROUNDABORT OFF")
            End If
         End If
      Finally
         If SqlDataReader IsNot Nothing AndAlso Not SqlDataReader.IsClosed Then
            SqlDataReader.Close()
         End If
      End Try

   End Sub


End Class
