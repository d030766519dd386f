' Drops and re-creates triggers on the target database and clears away the schema-bound objects
' and view triggers that block a change, recording each removed object as a retry entry so it can
' be created again. AddTrigger reads a trigger from the cached source definitions in
' g_dicTriggersSource, or queries the source server when it is not cached. It then replays the
' trigger on the target inside one transaction and captures the statements it ran.
' FindTriggersRelatedToViewAndAddToRetry and DropRelatedSchemaBoundObjects share
' g_oDicRetryChangingObjects and g_dicTriggersSource with the rest of the class. Their effect is
' to make sure that whatever is dropped has a source definition ready for re-creation.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.CompAndSync

Partial Friend Class AddDropOrChange

       Private Property AlreadyDroppedView() As List(Of String)
           Get
               ' The list is created on first read, so callers can call Contains or Add without
               ' checking for Nothing.
               If mvarAlreadyDroppedView Is Nothing Then
                   mvarAlreadyDroppedView = New List(Of String)
               End If
               Return mvarAlreadyDroppedView
           End Get
           Set(ByVal value As List(Of String))
               mvarAlreadyDroppedView = value
           End Set
       End Property

#Region " Add or Drop Procedures"
       ''' <summary>
       ''' Returns True on success and False with the message in sErr on any failure. Statements
       ''' meant for the target are collected in oDBOpsTarget and then replayed in order. The list
       ''' starts with BEGIN TRANSACTION and ends with COMMIT TRANSACTION; those two are removed
       ''' before the rest is captured.
       ''' </summary>
       Public Function AddTrigger(ByVal sOwnerName As String, ByRef sErr As String) As Boolean
           Dim bIsA_CLR_Type As Boolean
           Dim bInSource As Boolean
           Dim bIsDisabled As Boolean
           Dim bIsEncrypted As Boolean
           Dim iId As Integer
           Dim oRs As SqlDataReader
           Dim sOwner As String = String.Empty
           Dim sSCRIPT As String
           Dim sSourceSQL As String
           Dim oSB As System.Text.StringBuilder
           Dim oDBOpsTarget As System.Collections.Generic.List(Of String)
           Dim sTriggerName As String = String.Empty
           Dim ParentName As String
           Dim sEncryptionBegin As String
           Dim sFiringDef As String
           Dim sTName As String
           Dim oTriggerDefinition As TriggerProperties

           Try
               oTriggerDefinition = Nothing
               oRs = Nothing
               oSB = New System.Text.StringBuilder
               oDBOpsTarget = New System.Collections.Generic.List(Of String)

               SeperateOwnerNameFromString(sOwnerName, sOwner, sTriggerName)

               ' When the comparison is not case sensitive, the key is lower-cased so it matches
               ' the way the source dictionary is keyed; "[dbo].[TrgA]" is looked up as
               ' "[dbo].[trga]".
               sTName = CType(IIf(g_oCompareDBs.ComparisonIsCaseSensitive, _
                                   sOwnerName, sOwnerName.ToLowerInvariant()), String)

               If g_dicTriggersSource.ContainsKey(sTName) Then
                   oTriggerDefinition = g_dicTriggersSource(sTName)
                   bInSource = True
               Else
                   bInSource = False
               End If

               ' We should not drop an obeject from the target and then attempt to load it from the source DB if it was NOT there to begin with.
               oDBOpsTarget.Add("BEGIN TRANSACTION")
               ' The drop is guarded by OBJECTPROPERTY, so running it when the trigger is absent
               ' changes nothing.
               sSCRIPT = "IF OBJECTPROPERTY(OBJECT_ID('" & "[" & sOwner & "].[" & sTriggerName & "]'),'IsTrigger')=1 DROP TRIGGER [" & sOwner & "].[" & sTriggerName & "]"

               ' If the operation task is to encrypt the database we don't want to change the target here for the trigger
               ' as there are will be encrypted but all other jobs just want to drop the trigger so that it can be re-created
               ' later.
               If g_oUserSettings.Task = ProcessTasks.EncryptDatabase And g_oUserSettings.EncryptTriggers = True Then
                   ' DON"T drop the trigger on the target, check to see if it is encrypted
                   oDBOpsTarget.Add(sSCRIPT)
                   ' In the encrypt task the drop is only queued, not executed. An early return
                   ' below therefore leaves the target trigger untouched, and no transaction has
                   ' been opened yet.
                   If bInSource Then
                       bIsEncrypted = oTriggerDefinition.IsEncrypted
                   Else

                       sSCRIPT = "select objectproperty(object_id('" & "[" & sOwner & "].[" & sTriggerName & "]'),'IsEncrypted')"
                       If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSCRIPT, sErr, oRs) Then
                           Throw New System.Exception(sErr)
                       End If

                       oRs.Read()
                       If oRs.IsDBNull(0) Then
                           bIsEncrypted = False
                       Else
                           ' Non-null values are compared with 1, so only a property value of 1
                           ' counts as encrypted.
                           bIsEncrypted = (oRs(0) = 1)
                       End If
                       oRs.Close()
                   End If

                   ' An already encrypted trigger is left as it is and reported as a success.
                   If bIsEncrypted Then Return True

               Else
                   ' If the trigger exists it is dropped immediately, outside the queued
                   ' transaction. Its name is recorded so later calls do not drop it again.
                   If ObjectExists(TSQL.Server.Target, sOwner, sTriggerName, ObjectExistsType.Trigger) Then
                       If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSCRIPT, sErr) Then
                           Throw New System.Exception(sErr)
                       End If
                       CaptureSQL(String.Empty, sSCRIPT, True)

                       If Not AlreadyDroppedTrigger.Contains(sOwnerName) Then
                           AlreadyDroppedTrigger.Add(sOwnerName)
                       End If

                   ElseIf Not Me.AlreadyDroppedTrigger.Contains(sOwnerName) Then
                       ' Even when the trigger was not found, the guarded drop still runs once per
                       ' name and is recorded in AlreadyDroppedTrigger.
                       If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSCRIPT, sErr) Then
                           Throw New System.Exception(sErr)
                       End If
                       CaptureSQL(String.Empty, sSCRIPT, True)

                       Me.AlreadyDroppedTrigger.Add(sOwnerName)
                   End If
               End If

               If bInSource Then
                   bIsA_CLR_Type = oTriggerDefinition.IsCLR
               Else
                   ' Triggers that are not cached are checked for CLR status on the source server.
                   bIsA_CLR_Type = Trigger_IsA_CLR_Type(sOwner, sTriggerName)
               End If

               If bIsA_CLR_Type Then
                   ' NOTE: As the exec part in the trigger is a 2005 specific feature (so it is not in the header table)
                   ' the isDISABLED property cannot be gotten unless you do a sysobjects lookup. Alternativly instruct
                   ' the user to keep a SQL file of the trigger and use the new sync option to sync from a file location

                   If bInSource Then
                       sSCRIPT = oTriggerDefinition.SQLText.ToString()
                   Else
                       If g_oUserSettings.Task = ProcessTasks.EncryptDatabase And g_oUserSettings.EncryptTriggers = True Then
                           ' In the encrypt task, a CLR trigger with no cached definition is
                           ' skipped before any queued statement has run.
                           Return True
                       End If
                       sSCRIPT = Get2005TriggerCLRDefinition(sOwner, sTriggerName)
                   End If

                   ' Each piece split on carriage return is sent as its own batch; the line feeds
                   ' stay at the start of the following piece. For example, "A" & vbCrLf & "B"
                   ' becomes "A" and vbLf & "B".
                   Dim arstr() As String = sSCRIPT.Split(ControlChars.Cr)

                   ' The CLR path runs the queued BEGIN TRANSACTION and, in the encrypt task, the
                   ' queued drop first; the BEGIN is still removed before capture.
                   For Each sSCRIPT In oDBOpsTarget
                       If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSCRIPT, sErr) Then
                           Throw New System.Exception(sErr)
                       End If
                   Next

                   For Each sSCRIPT In arstr
                       If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSCRIPT, sErr) Then
                           Throw New System.Exception(sErr)
                       End If
                       oDBOpsTarget.Add(sSCRIPT)
                   Next

               Else
                   ' Run the scripts in TargetSchemaCollection and create the objects on the Target.

                   ' Get the Firing Definition script from the function
                   sFiringDef = g_oCompareDBs.GetTriggerFiringOrderDef(sOwner, sTriggerName, TSQL.Server.Source, String.Empty)

                   ' The SET statement reproduces the source trigger's ANSI_NULLS and
                   ' QUOTED_IDENTIFIER options. SQL Server stores these with a module when it is
                   ' created. For example, ANSI_NULLS on with QUOTED_IDENTIFIER off gives "SET
                   ' ANSI_NULLS ON SET QUOTED_IDENTIFIER OFF".
                   If bInSource Then
                       bIsDisabled = oTriggerDefinition.ExecIsTriggerDisabled
                       sEncryptionBegin = "SET ANSI_NULLS " & CType(IIf(oTriggerDefinition.ExecIsAnsiNullsOn = True, "ON", "OFF"), String) & " SET QUOTED_IDENTIFIER " & CType(IIf(oTriggerDefinition.ExecIsQuotedIdentOn = True, "ON", "OFF"), String)
                       ParentName = oTriggerDefinition.ParentName
                   Else
                       ' One round trip returns the disabled flag, the object id and both SET
                       ' options. A null disabled flag is turned into 0 by isnull.
                       sSCRIPT = "declare @id int set @id=object_id('" & "[" & sOwner & "].[" & sTriggerName & "]') select isnull(objectproperty(@id,'ExecIsTriggerDisabled'),0),@id,objectproperty(@id,'ExecIsAnsiNullsOn'),objectproperty(@id,'ExecIsQuotedIdentOn')"
                       If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSCRIPT, sErr, oRs) Then
                           Throw New System.Exception(sErr)
                       End If
                       oRs.Read()
                       bIsDisabled = (oRs(0) = 1)
                       iId = CType(oRs(1), Integer)
                       sEncryptionBegin = "SET ANSI_NULLS " & CType(IIf(oRs(2) = 1, "ON", "OFF"), String) & " SET QUOTED_IDENTIFIER " & CType(IIf(oRs(3) = 1, "ON", "OFF"), String)
                       oRs.Close()

                       'The creation of this trigger is standard and not CLR.
                       If mvarServerSourceMajorVersion >= 9 Then
                           sSCRIPT = "select object_name(parent_id) from sys.triggers where object_id=" & iId
                       Else
                           sSCRIPT = "select object_name(parent_obj) from sysobjects where id=" & iId
                       End If
                       If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSCRIPT, sErr, oRs) Then
                           Throw New System.Exception(sErr)
                       End If
                       oRs.Read()
                       ParentName = oRs(0)
                       oRs.Close()
                   End If
                   ' The parent table or view must already exist on the target. This check comes
                   ' before the queued BEGIN TRANSACTION runs, so failing here leaves no
                   ' transaction open.
                   sSCRIPT = "select object_id('" & "[" & sOwner & "].[" & ParentName & "]')"
                   If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSCRIPT, sErr, oRs) Then
                       Throw New System.Exception(sErr)
                   End If
                   oRs.Read()
                   If oRs.IsDBNull(0) Then
                       sErr = "Parent [" & sOwner & "].[" & ParentName & "] of trigger [" & sTriggerName & "] does not exist."
                       Throw New System.Exception(sErr)
                   End If
                   oRs.Close()

                   If bInSource Then
                       sSourceSQL = oTriggerDefinition.SQLText.ToString()
                   Else
                       ' From version 9 the full text comes from object_definition. Older servers
                       ' return it from sp_helptext in rows, which are joined back together in
                       ' order.
                       If g_oTSQL.SourceServerVersion >= 9 Then
                           sSCRIPT = "select object_definition(object_id('" & "[" & sOwner & "].[" & sTriggerName & "]'))"
                           If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSCRIPT, sErr, oRs) Then
                               Throw New System.Exception(sErr)
                           End If
                           oRs.Read()
                           sSourceSQL = oRs(0)
                           oRs.Close()
                       Else
                           sSCRIPT = "exec sp_helptext '[" & sOwner & "].[" & sTriggerName & "]'"
                           If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSCRIPT, sErr, oRs) Then
                               Throw New System.Exception(sErr)
                           End If
                           ' The string builder is shared with the extended-properties step, so it
                           ' is emptied before reuse.
                           oSB.Length = 0
                           While oRs.Read
                               oSB.Append(oRs(0))
                           End While
                           oRs.Close()
                           sSourceSQL = oSB.ToString
                       End If
                   End If
                   ' And now add them all in a block to the target database.
                   For Each sSCRIPT In oDBOpsTarget
                       If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSCRIPT, sErr) Then
                           Throw New System.Exception(sErr)
                       End If
                   Next

                   ' The session options must be set before the CREATE statement, because that
                   ' statement picks up whatever options are current.
                   If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sEncryptionBegin, sErr) Then
                       Throw New System.Exception(sErr)
                   End If
                   oDBOpsTarget.Add(sEncryptionBegin)
                   ' finally, the create/alter trigger script.
                   If g_oUserSettings.EncryptTriggers Then
                       ' Encryption is handled by AddTriggerAsEncryptedProcess, which is given the
                       ' source text, the parent name and the running statement list.
                       AddTriggerAsEncryptedProcess(sOwner, sTriggerName, sSourceSQL, ParentName, oDBOpsTarget)
                   Else
                       If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSourceSQL, sErr) Then
                           Throw New System.Exception(sErr)
                       End If
                       oDBOpsTarget.Add(sSourceSQL)
                   End If

                   ' A trigger is enabled when it is created, so a trigger disabled on the source
                   ' has to be disabled again after creation.
                   If bIsDisabled Then
                       ' Add a SCRIPT to disable the trigger.
                       sSCRIPT = "ALTER TABLE [" & sOwner & "].[" & ParentName & "] DISABLE TRIGGER [" & sTriggerName & "]"

                       If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSCRIPT, sErr) Then
                           Throw New System.Exception(sErr)
                       End If
                       oDBOpsTarget.Add(sSCRIPT)
                   End If

                   ' Place the firing properties SCRIPT at the end of the trigger processing
                   If sFiringDef.Length Then
                       If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sFiringDef, sErr) Then
                           Throw New System.Exception(sErr)
                       End If
                       oDBOpsTarget.Add(sFiringDef)
                   End If

               End If

               sSCRIPT = "COMMIT TRANSACTION"
               If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, sSCRIPT, sErr) Then
                   Throw New System.Exception(sErr)
               End If
               oDBOpsTarget.Add(sSCRIPT)

               ' We don't need to return all of the tran statements.
               oDBOpsTarget.RemoveAt(0)
               oDBOpsTarget.RemoveAt(oDBOpsTarget.Count - 1)

               ' ************** Capture the SQL if requested. ****************
               CaptureSQL("Creating Trigger " & sOwnerName, String.Empty, False)
               For Each sSCRIPT In oDBOpsTarget
                   CaptureSQL(String.Empty, sSCRIPT, True)
               Next

               ' Lastly lets add the extended properties
               ' we need to do this as a before step though as adding them within the tran
               ' causes an inability to do a trigger rollback for non-clr triggers on STD tables because
               ' of the extended proc/sysusers reference within the SP.
               If bInSource And (Not g_oUserSettings.ExcludeExtendedProperties Or _
                           g_oUserSettings.Task = ProcessTasks.EncryptDatabase) Then
                   ' Add extended properties for the trigger.
                   oSB.Length = 0
                   ' All cached extended-property statements for the trigger are joined with line
                   ' breaks and sent as one batch after the commit. If there are none, nothing is
                   ' executed or captured.
                   For Each sSCRIPT In oTriggerDefinition.ExtendedProperties
                       oSB.AppendLine(sSCRIPT)
                   Next
                   If oSB.Length Then
                       If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, oSB.ToString(), sErr) Then
                           Throw New System.Exception(sErr)
                       End If
                       CaptureSQL(String.Empty, oSB.ToString, True)
                   End If
               End If

               Return True
           Catch ex As Exception
               ' Errors are turned into a False result with the message, rather than being thrown
               ' to the caller.
               sErr = ex.Message
               Return False
           Finally
               ' An exception can leave a reader open partway through a read, so it is closed
               ' here. ResetSetOptions runs on every exit, including after the SET statement above
               ' has changed the session.
               If (oRs IsNot Nothing) AndAlso (Not oRs.IsClosed) Then
                   oRs.Close()
               End If
               ResetSetOptions()
           End Try
       End Function

       ''' <summary>
       ''' Picks the permission query by the version of the chosen server. Version 8 or lower uses
       ''' the 2000-style list; for example, version 9 goes to GetPermissionsAsList with the
       ''' OBJECT_OR_COLUMN class.
       ''' </summary>
       Friend Function GetPermissionsForObject(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal ObjectName As String, _
           ByVal ObjectType As CompareDatabases.DatabaseObjectTypes) As Generic.List(Of String)
           If IIf(Server = TSQL.Server.Source, g_oTSQL.SourceServerVersion, g_oTSQL.TargetServerVersion) <= 8 Then
               Return g_oCompareDBs.GetPermissionsList2000(Server, Schema, ObjectName, ObjectType)
           Else
               Return g_oCompareDBs.GetPermissionsAsList(CompareDatabases.PermissionClass.OBJECT_OR_COLUMN, ObjectType, ObjectName, Schema, Server)
           End If
       End Function

       ''' <summary>
       ''' Passes the call straight to g_oCompareDBs with the same arguments.
       ''' </summary>
       Private Function GetAnsiNullsQuotedIdentifier(ByVal Server As TSQL.Server, ByVal Schema As String, ByVal ObjectName As String) As String
           Return g_oCompareDBs.GetAnsiNullsQuotedIdentifier(Server, Schema, ObjectName)
       End Function


       ''' <summary>
       ''' Finds the target triggers whose parent is the given view and records each one as a failed
       ''' TriggerCreate retry entry. It also makes sure g_dicTriggersSource holds a source
       ''' definition for each of them, so they can be recreated once the view is back.
       ''' </summary>
       Private Sub FindTriggersRelatedToViewAndAddToRetry(ByVal Schema As String, ByVal ViewName As String)
           Dim oTriggerDefinition As TriggerProperties
           Dim oRetryRecord As RetryRecord
           Dim oRs As SqlDataReader
           Dim sExecErr As String = String.Empty
           Dim sSCRIPT As String
           Dim sTriggerName As String
           Dim dicTempTriggers As Dictionary(Of String, TriggerProperties)
           Dim oExtendedProperties As Collection = Nothing
           Dim ExtProp As String
           Dim oOrderExtProp As KeyValuePair(Of String, Generic.List(Of String))
           Dim oTriggerPair As KeyValuePair(Of String, TriggerProperties)


           dicTempTriggers = New Dictionary(Of String, TriggerProperties)
           oRetryRecord = Nothing
           oRs = Nothing
           oTriggerDefinition = Nothing
           oExtendedProperties = Nothing

           Try
               ' Before version 9, view triggers are found in sysobjects by type TR and
               ' parent_obj. Later versions join sys.triggers to sys.views.
               If g_oTSQL.TargetServerVersion < 9 Then
                   ' This script checks for objects in the target database that are related to table triggers in the same
                   ' target database.
                   sSCRIPT = "select name,objectproperty(id,'IsEncrypted') from sysobjects " & _
                        "where type='TR' and parent_obj=object_id('" & "[" & Schema & "].[" & ViewName & "]')"

               Else
                   sSCRIPT = "select tr.[name],objectproperty(tr.object_id,'IsEncrypted') " _
                       & "from sys.triggers tr join sys.views v on v.object_id=tr.parent_id " _
                       & "where v.object_id=object_id('" & "[" & Schema & "].[" & ViewName & "]')"
               End If
               ' This method has no Catch, so any failure reaches the caller after the reader is closed.
               If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSCRIPT, sExecErr, oRs) Then
                   Throw New System.Exception(sExecErr)
               End If
               While oRs.Read
                   ' The retry key uses the form "[schema].[name]". When the comparison is not
                   ' case sensitive, the same text lower-cased becomes the dictionary key.
                   oRetryRecord.FullObjectName = "[" & Schema & "].[" & oRs(0) & "]"
                   sTriggerName =
                       CType(IIf(g_oCompareDBs.ComparisonIsCaseSensitive,
                                           oRetryRecord.FullObjectName, oRetryRecord.FullObjectName.ToLowerInvariant()), String)

                   oTriggerDefinition.Name = oRs(0)
                   oTriggerDefinition.Schema = Schema
                   oTriggerDefinition.IsEncrypted = oRs(1)

                   ' If there are any triggers on the target related to this view AND they are
                   ' encrypted in the target and not in the source then exit this stage with an exception
                   If oTriggerDefinition.IsEncrypted And
                       g_oUserSettings.Task = ProcessTasks.EncryptDatabase Then
                       ' In the encrypt task, an encrypted target trigger with no cached source
                       ' definition cannot be scripted again, so the whole method stops with this
                       ' message.
                       If Not g_dicTriggersSource.ContainsKey(sTriggerName) Then
                           Throw New System.Exception("The trigger [" & oTriggerDefinition.Name & "] related to the view cannot be dropped as it is encrypted and therefore cannot be replaced.")
                       End If
                   End If
                   ' Get tables effected by trigger and trigger definition from Target.   
                   dicTempTriggers.Add(sTriggerName, oTriggerDefinition)
                   ' An object already waiting for retry keeps its existing entry, so each name
                   ' gets only one retry record.
                   If Not g_oDicRetryChangingObjects.ContainsKey(oRetryRecord.FullObjectName) Then
                       oRetryRecord.Message = "Trigger has been dropped as it's parent was dropped."
                       oRetryRecord.OperationResult = ProcessStatus.Failed
                       oRetryRecord.ProcessType = OperationType.TriggerCreate
                       g_oDicRetryChangingObjects.Add(oRetryRecord.FullObjectName, oRetryRecord)
                   End If
               End While
               oRs.Close()
               ' Source definitions are loaded only after the target reader is closed. Triggers
               ' already cached are skipped, so calling this for several views does not add
               ' duplicate keys.
               For Each oTriggerPair In dicTempTriggers
                   ' Encrypted triggers can not be scripted out.
                   If Not g_dicTriggersSource.ContainsKey(oTriggerPair.Key) Then
                       If g_oCompareDBs.Trigger_IsA_CLR_Type(oTriggerPair.Value.Schema, oTriggerPair.Value.Name, TSQL.Server.Source) Then
                           g_oCompareDBs.GetCLRTriggerDefinitions(oTriggerPair.Value.Schema, oTriggerPair.Value.Name, TSQL.Server.Source, oExtendedProperties)
                           ' For CLR triggers the definition comes back in a VB Collection, and
                           ' its first item (index 1) is the trigger's properties.
                           g_dicTriggersSource.Add(oTriggerPair.Key, CType(oExtendedProperties(1), TriggerProperties))
                       Else
                           ' The non-CLR lookup returns a dictionary keyed the same way, so it is
                           ' indexed with the same key.
                           g_dicTriggersSource.Add(oTriggerPair.Key,
                               g_oCompareDBs.GetTriggerDefinitions(TSQL.Server.Source, oTriggerPair.Value.Schema,
                               oTriggerPair.Value.Name).Item(oTriggerPair.Key))
                       End If

                       ' Extended properties come back grouped by object name. Each group is
                       ' normalised to the dictionary key, and its statements are appended to the
                       ' cached definition if one exists.
                       For Each oOrderExtProp In g_oCompareDBs.GetExtendedProperties(CompareDatabases.DatabaseObjectTypes.db_Trigger,
                           oTriggerPair.Value.Schema,
                           oTriggerPair.Value.Name)
                           sTriggerName = CType(IIf(g_oCompareDBs.ComparisonIsCaseSensitive,
                                               oOrderExtProp.Key, oOrderExtProp.Key.ToLowerInvariant()), String)
                           For Each ExtProp In oOrderExtProp.Value
                               If g_dicTriggersSource.ContainsKey(sTriggerName) Then
                                   oTriggerDefinition = g_dicTriggersSource(sTriggerName)
                                   oTriggerDefinition.ExtendedProperties.Add(ExtProp)
                               End If
                           Next
                       Next
                   End If
               Next

           Finally
               If (oRs IsNot Nothing) AndAlso (Not oRs.IsClosed) Then
                   oRs.Close()
               End If
           End Try
       End Sub

       ''' <summary>
       ''' Returns one [schema, name, type] array for each schema-bound view or function on the
       ''' target that references the given object, or an empty list if there are none. Single
       ''' quotes are doubled so the names fit inside the SQL literal; for example, O'Brien becomes
       ''' O''Brien.
       ''' </summary>
       Private Function GetRelatedSchemaBoundObjects(ByVal schema As String, ByVal objectname As String) As List(Of String())
           Dim sSCRIPT As String
           Dim oRs As SqlDataReader = Nothing

           Try
               Dim sErr As String = String.Empty
               Dim arrObjectReference(2) As String
               Dim oRealatedObjects As New List(Of String())
               Select Case mvarServerTargetMajorVersion
                   ' Versions 7 and 8 use sysdepends with an explicit IsSchemaBound filter and
                   ' only recognise SQL views and functions (V, FN, IF, TF).
                   Case 7, 8
                       sSCRIPT = "select distinct su.name,so.name,so.type from sysdepends sd" _
                               & " join sysobjects so on so.id=sd.id" _
                               & " join sysusers su on su.uid=so.uid" _
                           & " where objectproperty(sd.id,'IsSchemaBound')=1 and object_id('[" _
                           & schema.Replace("'", "''") & "].[" _
                           & objectname.Replace("'", "''") _
                           & "]')=sd.depid and so.type in('V','FN','IF','TF')"
                   ' In sys.sql_dependencies, class 1 holds only schema-bound references, so no
                   ' extra IsSchemaBound filter is needed. CLR aggregate and function types (AF,
                   ' FS, FT) are added to the type list.
                   Case 9
                       sSCRIPT = "select distinct sch.name,so.name,so.type from sys.sql_dependencies sd" _
                           & " join sys.objects so on so.[object_id]=sd.[object_id]" _
                           & " join sys.schemas sch on sch.[schema_id]=so.[schema_id]" _
                           & " where sd.class=1 and object_id('[" _
                           & schema.Replace("'", "''") & "].[" _
                           & objectname.Replace("'", "''") _
                           & "]')=sd.referenced_major_id and so.type in('V','AF','FN','FS','FT','IF','TF')"

                   ' sys.sql_expression_dependencies also lists references that are not
                   ' schema-bound, so IsSchemaBound is checked explicitly here.
                   Case Else
                       ' 10, 11, Katmai, Denali etc.
                       sSCRIPT = "select distinct sch.name,so.name,so.type from sys.sql_expression_dependencies sd" _
                           & " join sys.objects so on so.[object_id]=sd.referencing_id " _
                           & " join sys.schemas sch on sch.[schema_id]=so.[schema_id]" _
                           & " where sd.referenced_class=1 " _
                           & " and object_id('[" _
                           & schema.Replace("'", "''") & "].[" _
                           & objectname.Replace("'", "''") _
                           & "]')=sd.referenced_id and so.type in('V','AF','FN','FS','FT','IF','TF')" _
                           & " and objectproperty(so.[object_id],'IsSchemaBound')=1"

               End Select


               If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Target, sSCRIPT, sErr, oRs) Then
                   Throw New System.Exception(sErr)
               End If
               While oRs.Read
                   arrObjectReference(0) = CType(oRs(0), String)
                   arrObjectReference(1) = CType(oRs(1), String)
                   arrObjectReference(2) = CType(oRs(2), String)
                   ' The same array is refilled for every row, so each entry stores a clone.
                   ' Without the clone, every entry would end up holding the last row.
                   oRealatedObjects.Add(CType(arrObjectReference.Clone, String()))
               End While
               oRs.Close()

               Return oRealatedObjects
           Finally
               If (oRs IsNot Nothing) AndAlso (Not oRs.IsClosed) Then
                   oRs.Close()
               End If
           End Try
       End Function

       ''' <summary>
       ''' Drops, depth first, every schema-bound object that depends on the given object, because
       ''' SQL Server will not drop or alter an object while a schema-bound object references it.
       ''' Each dependent must exist unencrypted in the source so it can be recreated; otherwise the
       ''' method throws. Each dependent that is dropped gets a retry entry with the create
       ''' operation that matches its type.
       ''' </summary>
       Private Sub DropRelatedSchemaBoundObjects(ByVal schema As String, ByVal objectname As String)
           Dim sError As String = String.Empty
           Dim oRetryRecord As New RetryRecord
           Dim arrObjectReference() As String
           Dim oRealatedObjects As List(Of String())

           oRealatedObjects = GetRelatedSchemaBoundObjects(schema, objectname)
           For Each arrObjectReference In oRealatedObjects
               oRetryRecord.FullObjectName = "[" & arrObjectReference(0) & "].[" & arrObjectReference(1) & "]"
               If Not ObjectExistsInSourceAndIsNotEncrypted(arrObjectReference(0), arrObjectReference(1)) Then
                   Throw New System.Exception("The related object " & _
                                   oRetryRecord.FullObjectName & _
                                   " cannot be dropped and replaced from the source database as it either doesn't exist or is encrypted.")
               Else
                   ' Drop related schema bounded objects in database to allow changes/drops to the schema bound object or its related/schema bound objects.
                   DropRelatedSchemaBoundObjects(arrObjectReference(0), arrObjectReference(1))
                   oRetryRecord.OperationResult = ProcessStatus.Failed
                   oRetryRecord.Message = "The object " & oRetryRecord.FullObjectName & " has to be re-created as it has been dropped due to the dependence on the object [" & schema & "].[" & objectname & "] where the object required re-creating."
                   ' Type codes are padded, for example "V ", so they are trimmed before
                   ' comparing. AF goes to the aggregate path, and every other function code (FN,
                   ' IF, TF, FS, FT) goes to DropUDF.
                   Select Case arrObjectReference(2).Trim
                       Case "V"
                           If Not DropView(oRetryRecord.FullObjectName, sError) Then
                               Throw New System.Exception(sError)
                           End If
                           oRetryRecord.ProcessType = OperationType.ViewCreate
                       Case "AF"
                           If Not DropAggregateFunction(oRetryRecord.FullObjectName, sError) Then
                               Throw New System.Exception(sError)
                           End If
                           oRetryRecord.ProcessType = OperationType.AggregateFunctionsCreate
                       Case Else
                           If Not DropUDF(oRetryRecord.FullObjectName, sError) Then
                               Throw New System.Exception(sError)
                           End If
                           oRetryRecord.ProcessType = OperationType.UDFCreate
                   End Select
                   ' An existing retry entry for the same name is kept rather than replaced.
                   If Not g_oDicRetryChangingObjects.ContainsKey(oRetryRecord.FullObjectName) Then
                       g_oDicRetryChangingObjects.Add(oRetryRecord.FullObjectName, oRetryRecord)
                   End If
               End If
           Next
       End Sub

#End Region


   End Class
