' Holds the process-wide state used by the schema compare and sync code. This state is
' per-object-type dictionaries and collections for the source and target databases, plus the
' report log writer. ClearDownObjectDictionaries empties the dictionaries between runs. The rest
' are string helpers: hex formatting of binary values, splitting owner/name and machine/instance
' strings, removing GO separators and control characters, and rewriting control characters inside
' a T-SQL literal as char() concatenations. WriteToReport and CloseLog share one private writer,
' so the log file stays open until CloseLog runs; a later WriteToReport reopens it in append mode.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text

Friend Module modServers
#Region " Global Declarations "

    ''' <summary>
    ''' WriteToReport and CloseLog read CreateRpt and ReportFileName from this object. Until it is
    ''' assigned, both hit a NullReferenceException that their empty Catch swallows, so nothing is
    ''' logged and nothing is closed.
    ''' </summary>
    Public g_oUserSettings As clsUserSettings
    Public g_oCompareDatabases As CompareDatabases

    ''' <summary>
    ''' Opening and closing markers come in pairs, so a message can be wrapped as start marker,
    ''' text, end marker and found again by searching for both tags.
    ''' </summary>
    Public Const gERROR_START As String = "<ERROR>"
    Public Const gERROR_END As String = "</ERROR>"
    Public Const gWARNING_START As String = "<WARNING>"
    Public Const gWARNING_END As String = "</WARNING>"

    ' When set to true, triggers recheck for Missing Foriegn Key Constraints
    ' Set to recheck when any FK activity take places which would cause the FK Chain to change
    Public g_bRecheckForMissingFKs As Boolean


    ''' <summary>
    ''' Created when the module loads. ClearDownObjectDictionaries does not clear it, so its entries
    ''' survive that call.
    ''' </summary>
    Public g_oDicRetryChangingObjects As New Dictionary(Of String, CompAndSync.RetryRecord)

    ''' <summary>
    ''' The Collection fields have no New, so each is Nothing until some code assigns it.
    ''' ClearDownObjectDictionaries does not touch them, so they keep their contents across that
    ''' call.
    ''' </summary>
    Public g_colServiceBrokerServicesTarget As Collection
    Public g_colServiceBrokerServicesSource As Collection
    Public g_colServiceBrokerRoutesTarget As Collection
    Public g_colServiceBrokerRoutesSource As Collection
    Public g_colServiceBrokerRemoteSrvBindingsTarget As Collection
    Public g_colServiceBrokerRemoteSrvBindingsSource As Collection
    Public g_colPartitionFunctionsTarget As Collection
    Public g_colPartitionFunctionsSource As Collection
    ''' <summary>
    ''' Both statement lists are also Nothing until assigned, and ClearDownObjectDictionaries leaves
    ''' them alone.
    ''' </summary>
    Public g_EnableTriggerStatements As List(Of String)
    Public g_EnableForeignKeyStatements As List(Of String)
    ''' <summary>
    ''' Unlike the two lists above, this one is created at load time, and it is not cleared by
    ''' ClearDownObjectDictionaries.
    ''' </summary>
    Public g_ForeignKeysInDeltaDBCpyNonTrusted As New List(Of String)

    ''' <summary>
    ''' Despite the col prefix, these two are Dictionary instances created at load time, and
    ''' ClearDownObjectDictionaries clears them.
    ''' </summary>
    Public g_colServiceBrokerMessageTypesTarget As New Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
    Public g_colServiceBrokerMessageTypesSource As New Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)

    ''' <summary>
    ''' Source and Target dictionaries come in pairs holding the same record type, so one string key
    ''' can be looked up on each side.
    ''' </summary>
    Public g_dicSchemasTarget As New Dictionary(Of String, CompAndSync.SchemaProperties)
    Public g_dicSchemasSource As New Dictionary(Of String, CompAndSync.SchemaProperties)

    Public g_dicXMLSchemaCollectionsTarget As New Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties)
    Public g_dicXMLSchemaCollectionsSource As New Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties)

    Public g_dicSynonymsTarget As New Dictionary(Of String, CompAndSync.SynonymProperties)
    Public g_dicSynonymsSource As New Dictionary(Of String, CompAndSync.SynonymProperties)

    Public g_dicServiceBrokerQueueTarget As New Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
    Public g_dicServiceBrokerQueueSource As New Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)

    Public g_dicDDLTriggerTarget As New Dictionary(Of String, CompAndSync.DDLTriggerProperties)
    Public g_dicDDLTriggerSource As New Dictionary(Of String, CompAndSync.DDLTriggerProperties)

    Public g_dicAssembliesSource As New Dictionary(Of String, CompAndSync.AssemblyProperties)
    Public g_dicAssembliesTarget As New Dictionary(Of String, CompAndSync.AssemblyProperties)
    ' New to 2005
    Public g_dicTriggersSource As New Dictionary(Of String, CompAndSync.TriggerProperties)
    Public g_dicStoredProcsSource As New Dictionary(Of String, CompAndSync.SPProperties)

    Public g_dicFunctionsSource As New Dictionary(Of String, CompAndSync.SPProperties)
    Public g_dicAggregateFunctionsSource As New Dictionary(Of String, CompAndSync.SPProperties)
    Public g_dicViewsSource As New Dictionary(Of String, CompAndSync.ViewProperties)
    ''' <summary>
    ''' These nested dictionaries map an outer string key to an inner dictionary of per-item
    ''' records, such as columns, indexes, constraints or foreign keys.
    ''' </summary>
    Public g_dicTablesColumnSource As New Dictionary(Of String, Dictionary(Of String, CompAndSync.ColumnProperties))
    Public g_dicUserDefinedDataTypesSource As New Dictionary(Of String, CompAndSync.UserDefinedDataTypeProperties)
    Public g_dicTableIndexesSource As New Dictionary(Of String, Dictionary(Of String, CompAndSync.IndexProperties))
    Public g_dicTableKeyConstraintsSource As New Dictionary(Of String, Dictionary(Of String, CompAndSync.IndexProperties))
    Public g_dicViewIndexesSource As New Dictionary(Of String, Dictionary(Of String, CompAndSync.IndexProperties))
    Public g_dicForeignKeysSource As New Dictionary(Of String, Dictionary(Of String, CompAndSync.FKProperties))
    Public g_dicCheckConstraintsSource As New Dictionary(Of String, Dictionary(Of String, CompAndSync.CheckConstraintProperties))
    Public g_dicTablesSource As New Dictionary(Of String, CompAndSync.TableProperties)
    Public g_dicDefaultsSource As New Dictionary(Of String, CompAndSync.DefaultRuleProperties)
    Public g_dicRulesSource As New Dictionary(Of String, CompAndSync.DefaultRuleProperties)
    Public g_dicRolesSource As New Dictionary(Of String, CompAndSync.DbRoleProperties)
    Public g_dicUsersSource As New Dictionary(Of String, CompAndSync.UserProperties)
    Public g_dicLoginsSource As New Dictionary(Of String, CompAndSync.LoginProperties)
    Public g_dicFullTextCatalogsSource As New Dictionary(Of String, CompAndSync.FullTextCatalogProperties)
    Public g_dicFullTextCatalogsTarget As New Dictionary(Of String, CompAndSync.FullTextCatalogProperties)
    Public g_dicFullTextsIndexesSource As New Dictionary(Of String, Dictionary(Of String, CompAndSync.FullTextIndexProperties))
    Public g_dicFullTextsIndexesTarget As New Dictionary(Of String, Dictionary(Of String, CompAndSync.FullTextIndexProperties))
    ''' <summary>
    ''' These permission dictionaries hold a list of records per key, so one key can carry several
    ''' permission entries.
    ''' </summary>
    Public g_dicTableSourcePermissions As New Dictionary(Of String, List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicTableTargetPermissions As New Dictionary(Of String, List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicStoredProcedureSourcePermissions As New Dictionary(Of String, List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicStoredProcedureTargetPermissions As New Dictionary(Of String, List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicViewSourcePermissions As New Dictionary(Of String, List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicViewTargetPermissions As New Dictionary(Of String, List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicFunctionSourcePermissions As New Dictionary(Of String, List(Of CompAndSync.ObjectPremissionProperties))
    Public g_dicFunctionTargetPermissions As New Dictionary(Of String, List(Of CompAndSync.ObjectPremissionProperties))
    ''' <summary>
    ''' The 2005 permission dictionaries, and the ones below them that use PermissionRecord, hold
    ''' exactly one record per key instead of a list.
    ''' </summary>
    Public g_dicTable2005SourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicTable2005TargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicStoredProcedure2005SourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicStoredProcedure2005TargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicView2005SourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicView2005TargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicFunction2005SourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicFunction2005TargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAggFunction2005SourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAggFunction2005TargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSynonymSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSynonymTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicUserSourcePermissions As New Dictionary(Of String, List(Of CompAndSync.UserAndRolePermissionProperties))
    Public g_dicUserTargetPermissions As New Dictionary(Of String, List(Of CompAndSync.UserAndRolePermissionProperties))
    Public g_dicRoleSourcePermissions As New Dictionary(Of String, List(Of CompAndSync.UserAndRolePermissionProperties))
    Public g_dicRoleTargetPermissions As New Dictionary(Of String, List(Of CompAndSync.UserAndRolePermissionProperties))
    Public g_dicAssemblySourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAssemblyTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAsymmetricKeySourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicAsymmetricKeyTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicCertificateSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicCertificateTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabaseSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabaseTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabasePrincipalSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicDatabasePrincipalTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicFullTextCatalogSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicFullTextCatalogTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicMessageTypeSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicMessageTypeTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicRemoteServiceBindingSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicRemoteServiceBindingTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicRouteSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicRouteTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSchemaSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSchemaTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicServiceSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicServiceTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicServiceContractSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicServiceContractTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSymmetricKeySourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicSymmetricKeyTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicTypeSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicTypeTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicXmlSchemaCollectionSourcePermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    Public g_dicXmlSchemaCollectionTargetPermissions As New Dictionary(Of String, CompareDatabases.PermissionRecord)
    ''' <summary>
    ''' Row counts are stored as Long, so the tallies are not limited to the Integer range.
    ''' </summary>
    Public g_dicSourceTableRowCounts As New Dictionary(Of String, Long)
    Public g_dicTargetTableRowCounts As New Dictionary(Of String, Long)
    ''' <summary>
    ''' Not emptied by ClearDownObjectDictionaries, unlike the permission dictionaries around it.
    ''' </summary>
    Public g_dicPermissionParentType As New Dictionary(Of String, CompAndSync.ParentInformationFor2005PlusPermisions)

    ''' <summary>
    ''' Stays Nothing until WriteToReport first runs with CreateRpt set. It is reset to Nothing by
    ''' CloseLog.
    ''' </summary>
    Private _mvarLogFileHandle As StreamWriter = Nothing

#End Region

#Region " Global Enumerations "
    ''' <summary>
    ''' The members start at 1, so a value of zero is not a defined member of this enum.
    ''' </summary>
    Public Enum TableProperty
        TableHasUniqueCnst = 1
        TableHasPrimaryKey = 2
        TableHasIdentity = 3
        TableHasUniqueIndex = 4
    End Enum
#End Region

#Region " Global Functions "

    ''' <summary>
    ''' Empties every object and permission dictionary declared with New above. It leaves untouched
    ''' the Collection fields, the two statement lists, the retry dictionary, the non-trusted
    ''' foreign key list and g_dicPermissionParentType. All dictionaries it clears are created at
    ''' load, so none of these Clear calls meets Nothing.
    ''' </summary>
    Friend Sub ClearDownObjectDictionaries()
        g_dicSourceTableRowCounts.Clear()
        g_dicTargetTableRowCounts.Clear()
        g_colServiceBrokerMessageTypesTarget.Clear()
        g_colServiceBrokerMessageTypesSource.Clear()
        g_dicAssembliesSource.Clear()
        g_dicAssembliesTarget.Clear()
        ' New to 2005
        g_dicSynonymSourcePermissions.Clear()
        g_dicSynonymTargetPermissions.Clear()
        g_dicTable2005SourcePermissions.Clear()
        g_dicTable2005TargetPermissions.Clear()
        g_dicStoredProcedure2005SourcePermissions.Clear()
        g_dicStoredProcedure2005TargetPermissions.Clear()
        g_dicView2005SourcePermissions.Clear()
        g_dicView2005TargetPermissions.Clear()
        g_dicFunction2005SourcePermissions.Clear()
        g_dicFunction2005TargetPermissions.Clear()
        g_dicAggFunction2005SourcePermissions.Clear()
        g_dicAggFunction2005TargetPermissions.Clear()
        g_dicXmlSchemaCollectionSourcePermissions.Clear()
        g_dicXmlSchemaCollectionTargetPermissions.Clear()
        g_dicTypeSourcePermissions.Clear()
        g_dicTypeTargetPermissions.Clear()
        g_dicSymmetricKeySourcePermissions.Clear()
        g_dicSymmetricKeyTargetPermissions.Clear()
        g_dicServiceContractSourcePermissions.Clear()
        g_dicServiceContractTargetPermissions.Clear()
        g_dicServiceSourcePermissions.Clear()
        g_dicServiceTargetPermissions.Clear()
        g_dicSchemaSourcePermissions.Clear()
        g_dicSchemaTargetPermissions.Clear()
        g_dicRouteSourcePermissions.Clear()
        g_dicRouteTargetPermissions.Clear()
        g_dicRemoteServiceBindingSourcePermissions.Clear()
        g_dicRemoteServiceBindingTargetPermissions.Clear()
        g_dicMessageTypeSourcePermissions.Clear()
        g_dicMessageTypeTargetPermissions.Clear()
        g_dicFullTextCatalogSourcePermissions.Clear()
        g_dicFullTextCatalogTargetPermissions.Clear()
        g_dicDatabasePrincipalSourcePermissions.Clear()
        g_dicDatabasePrincipalTargetPermissions.Clear()
        g_dicDatabaseSourcePermissions.Clear()
        g_dicDatabaseTargetPermissions.Clear()
        g_dicCertificateSourcePermissions.Clear()
        g_dicCertificateTargetPermissions.Clear()
        g_dicAsymmetricKeySourcePermissions.Clear()
        g_dicAsymmetricKeyTargetPermissions.Clear()
        g_dicTriggersSource.Clear()
        g_dicStoredProcsSource.Clear()
        g_dicFunctionsSource.Clear()
        g_dicAggregateFunctionsSource.Clear()
        g_dicViewsSource.Clear()
        g_dicTablesColumnSource.Clear()
        g_dicUserDefinedDataTypesSource.Clear()
        g_dicTableIndexesSource.Clear()
        g_dicTableKeyConstraintsSource.Clear()
        g_dicViewIndexesSource.Clear()
        g_dicForeignKeysSource.Clear()
        g_dicCheckConstraintsSource.Clear()
        g_dicTablesSource.Clear()
        g_dicDefaultsSource.Clear()
        g_dicRulesSource.Clear()
        g_dicRolesSource.Clear()
        g_dicUsersSource.Clear()
        g_dicLoginsSource.Clear()
        g_dicFullTextCatalogsSource.Clear()
        g_dicFullTextCatalogsTarget.Clear()
        g_dicFullTextsIndexesSource.Clear()
        g_dicFullTextsIndexesTarget.Clear()
        g_dicSynonymsTarget.Clear()
        g_dicSynonymsSource.Clear()
        g_dicServiceBrokerQueueTarget.Clear()
        g_dicServiceBrokerQueueSource.Clear()
        g_dicDDLTriggerTarget.Clear()
        g_dicDDLTriggerSource.Clear()
        g_dicSchemasTarget.Clear()
        g_dicSchemasSource.Clear()
        g_dicXMLSchemaCollectionsTarget.Clear()
        g_dicXMLSchemaCollectionsSource.Clear()
        g_dicTableSourcePermissions.Clear()
        g_dicTableTargetPermissions.Clear()
        g_dicStoredProcedureSourcePermissions.Clear()
        g_dicStoredProcedureTargetPermissions.Clear()
        g_dicViewSourcePermissions.Clear()
        g_dicViewTargetPermissions.Clear()
        g_dicFunctionSourcePermissions.Clear()
        g_dicFunctionTargetPermissions.Clear()
        g_dicUserSourcePermissions.Clear()
        g_dicUserTargetPermissions.Clear()
        g_dicRoleSourcePermissions.Clear()
        g_dicRoleTargetPermissions.Clear()
        g_dicAssemblySourcePermissions.Clear()
        g_dicAssemblyTargetPermissions.Clear()

    End Sub
    '****************************************
    'Purpose:  want a Global function in here to convert BINARY data to HEX data
    '
    'Inputs:   The binary data value
    'Returns:  The converted hex value
    '
    '****************************************
    Public Function BinaryToHex(ByVal Binary_value As System.Array) As String
        ' Option Strict Off lets each element of the untyped array be converted to Byte as the
        ' loop reads it.
        Dim x As Byte
        ' 8000 is only the starting capacity; the builder grows past it for longer arrays.
        Dim BinArray As New StringBuilder("0x", 8000)
        For Each x In Binary_value
            ' X2 gives two uppercase hex digits per byte, so the bytes 1 and 171 become "0x01AB".
            ' An empty array returns just "0x".
            BinArray.Append(x.ToString("X2"))
        Next

        BinaryToHex = BinArray.ToString()
    End Function

    '****************************************
    'Purpose:  want a Global procedure in here to add text to the report log
    ' if the user selected this option
    '
    'Inputs:   The message to write to the log
    '
    '****************************************
    Public Sub WriteToReport(ByVal sMsg As String)

        ' The empty Catch below discards every failure, so a bad report path or missing settings
        ' drops the message without telling the caller.
        Dim ex As Exception
        Try

            If g_oUserSettings.CreateRpt Then

                If _mvarLogFileHandle Is Nothing Then

                    ' The second argument True opens the file in append mode, so reopening after
                    ' CloseLog adds to the existing report instead of overwriting it. The file
                    ' name is read only when the writer opens; changing ReportFileName afterwards
                    ' has no effect until CloseLog runs.
                    _mvarLogFileHandle = New StreamWriter(g_oUserSettings.ReportFileName, True)
                    ' AutoFlush pushes each line to disk as it is written, so the report holds
                    ' everything written so far even if CloseLog is never reached.
                    _mvarLogFileHandle.AutoFlush = True

                End If

                ' Each line starts with the current date and time, then "...", then the message.
                _mvarLogFileHandle.WriteLine(Now() & "..." & sMsg)

            End If

        Catch ex
        End Try

    End Sub

    '****************************************
    'Purpose:  want a Global procedure in here to close the report log
    '
    'Inputs:   
    '
    '****************************************
    Public Sub CloseLog()

        ' Failures here are swallowed as well, so a close error leaves no trace.
        Dim ex As Exception
        Try

            If g_oUserSettings.CreateRpt Then

                If (Not _mvarLogFileHandle Is Nothing) Then
                    _mvarLogFileHandle.Close()
                    _mvarLogFileHandle.Dispose()
                    ' Resetting the handle to Nothing is what lets the next WriteToReport open a
                    ' fresh writer. Without it, later writes would go to a closed stream and be
                    ' lost in the Catch.
                    _mvarLogFileHandle = Nothing
                End If

            End If

        Catch ex
        End Try

    End Sub

    '****************************************
    'Purpose:  This function is designed to strip out the table/view name including the 
    '          index/foreign key constraint names if only selecting partial text objects.
    Public Function GetOwnerTableName(ByVal FullString As String) As String

        ' InStr returns the 1-based position or 0, and any nonzero position counts as True.
        ' "dbo.Orders (IX_Date)" becomes "dbo.Orders" after the text before the parenthesis is
        ' trimmed. A string with no "(" is returned unchanged.
        If InStr(1, FullString, "(") Then
            GetOwnerTableName = Trim(Mid(FullString, 1, InStr(1, FullString, "(") - 1))
        Else
            GetOwnerTableName = FullString
        End If

    End Function

    '****************************************
    'Purpose:  This function is designed to strip out the machine name from the string
    '          containing the standard machine name & instance name.
    Public Function GetMachineNameFromString(ByVal MachineInstance As String) As String

        ' The position is held in an Int16, so a backslash beyond position 32767 would not fit.
        Dim i As Int16

        If InStr(1, MachineInstance, "\") Then
            i = InStr(1, MachineInstance, "\")
            ' For "SERVER\INST", i is 7 and the result is "SERVER". A name with no backslash is
            ' returned whole.
            GetMachineNameFromString = Mid(MachineInstance, 1, i - 1)
        Else
            GetMachineNameFromString = MachineInstance
        End If

    End Function
    '****************************************
    'Purpose:  This function is designed to strip out the instance name from the string
    '          containing the standard machine name & instance name.
    Public Function GetInstanceNameFromString(ByVal MachineInstance As String) As String

        Dim i As Int16

        If InStr(1, MachineInstance, "\") Then
            i = InStr(1, MachineInstance, "\")
            ' Mid starts at the backslash itself, so "SERVER\INST" yields "\INST" with the
            ' separator kept. A string with no backslash yields Nothing, not an empty string.
            GetInstanceNameFromString = Mid(MachineInstance, i)
        Else
            GetInstanceNameFromString = Nothing
        End If

    End Function

    '****************************************
    'Purpose:  This function is designed trim the GO back off the string if
    '          it is the very last line of the object.
    Public Function TrimOffGo(ByVal ToTrim As String) As String

        ' Replace removes every CRLF GO CRLF in the string, not only a trailing one. It also
        ' removes the surrounding line breaks, so "A", CRLF, "GO", CRLF, "B" becomes "AB".
        If InStr(1, ToTrim, vbCrLf & "GO" & vbCrLf) Then
            TrimOffGo = Replace(ToTrim, vbCrLf & "GO" & vbCrLf, "")
        Else
            TrimOffGo = ToTrim
        End If

    End Function


    ''' <summary>
    ''' Trims from both ends the characters whose code is 31 or lower, keeping spaces and everything
    ''' printable in between.
    ''' </summary>
    Public Function TrimOffCrapCharacters(ByVal ToTrim As String) As String

        Dim FirstCharPos As Int32
        Dim LastCharPos As Int32
        Dim StrLen As Int32

        StrLen = Len(ToTrim)

        If StrLen = 0 Then

            TrimOffCrapCharacters = ToTrim

        Else

            For FirstCharPos = 1 To StrLen
                ' The loop stops at the first character with a code above 31. If none is found,
                ' the loop ends with FirstCharPos equal to StrLen + 1.
                If Asc(Mid(ToTrim, FirstCharPos, 1)) > 31 Then
                    Exit For
                End If
            Next FirstCharPos

            For LastCharPos = StrLen To 1 Step -1
                If Asc(Mid(ToTrim, LastCharPos, 1)) > 31 Then
                    Exit For
                End If
            Next LastCharPos

            ' FirstCharPos past StrLen means every character was a control character, so the
            ' result is Nothing.
            If FirstCharPos > StrLen Then
                TrimOffCrapCharacters = Nothing
            Else
                ' This turns the last kept position into a length for Mid. For CR, LF, "AB ", tab
                ' (six characters), the first kept position is 3 and the last is 5, so the length
                ' is 3. Mid gives "AB ", which Trim reduces to "AB".
                LastCharPos = LastCharPos - (FirstCharPos - 1)
                ' This holds only when nothing was trimmed. The original is then returned as is,
                ' including any edge spaces, which the other branch would have removed with Trim.
                If FirstCharPos = 1 And LastCharPos = StrLen Then
                    TrimOffCrapCharacters = ToTrim
                Else
                    TrimOffCrapCharacters = Trim(Mid(ToTrim, FirstCharPos, LastCharPos))
                End If

            End If

        End If

    End Function

    '****************************************
    'Purpose:  want a Global procedure in here to seperate the Owner from
    '          the Index/Foreign Key/Table/View name
    'Inputs:   The Owner & Name passed by reference
    '          The name in Owner.name format
    'Returns:  The Owner & Name
    '****************************************
    Public Sub SeperateOwnerNameFromString(ByVal OwnerName As String, ByRef Owner As String, ByRef Name As String)

        Dim i As Integer

        If InStr(1, OwnerName, "].[") Then
            i = InStr(1, OwnerName, "].[")
            ' For "[dbo].[Orders]" the separator is at 5, so Owner is the 3 characters from
            ' position 2, "dbo".
            Owner = Mid(OwnerName, 2, i - 2)
            ' The length leaves off the closing bracket: here Name is Mid(s, 8, 14 - 8), which is
            ' "Orders".
            Name = Mid(OwnerName, i + 3, Len(OwnerName) - (i + 3))
            If InStr(1, Name, "].[") Then
                ' For a three-part name like "[dbo].[T].[IX]", Name comes out as "T].[IX".
                ' Wrapping it restores "[T].[IX]" as a bracketed pair.
                Name = "[" & Name & "]"
            End If
        Else
            ' The unbracketed form needs a dot. "dbo.Orders" gives i = 4, Owner "dbo" and Name
            ' "Orders". With no dot, i is 0 and Left receives -1, which raises an exception.
            i = InStr(1, OwnerName, ".")
            Owner = Left(OwnerName, i - 1)
            Name = Mid(OwnerName, i + 1)
        End If

    End Sub

    '****************************************
    'Purpose:  want a Global function in here to remove the spurios characters
    '          that seem to beset 2000/2005 schemas/definitions
    '
    'Inputs:   The string to remove the caracters from
    '          
    'Returns:  The unspurious string
    '
    '****************************************
    Public Function RemoveSpuriosCharactersFromString(ByVal InputString_Renamed As String) As String

        Dim RTNVal As String

        ' GO separators go first, then control characters at the edges. Trim turns a Nothing
        ' result from TrimOffCrapCharacters into an empty string, so the InStr checks below get a
        ' string.
        RTNVal = Trim(TrimOffCrapCharacters(TrimOffGo(InputString_Renamed)))

        If InStr(1, RTNVal, Chr(10)) Then
            ' Line feeds, carriage returns, tabs and backspaces are deleted everywhere, not
            ' replaced with spaces, so "SELECT 1", CRLF, "FROM T" becomes "SELECT 1FROM T".
            RTNVal = Replace(RTNVal, Chr(10), "")
        End If

        If InStr(1, RTNVal, Chr(13)) Then
            RTNVal = Replace(RTNVal, Chr(13), "")
        End If

        If InStr(1, RTNVal, Chr(9)) Then
            RTNVal = Replace(RTNVal, Chr(9), "")
        End If

        If InStr(1, RTNVal, Chr(8)) Then
            RTNVal = Replace(RTNVal, Chr(8), "")
        End If

        ' A second pass is needed because deleting those characters can leave new control or space
        ' characters at the ends.
        RTNVal = TrimOffCrapCharacters(Trim(RTNVal))

        RemoveSpuriosCharactersFromString = Trim(RTNVal)

    End Function

    Public Function ReplaceNonDisplayableChars(ByVal sValue As String) As String
        ' A nonzero Length counts as True. Passing Nothing raises a NullReferenceException here,
        ' because Length is read before any check.
        If sValue.Length Then
            ' The value is treated as a quoted T-SQL literal. A leading N means the reopened
            ' pieces must also use N' so they stay Unicode literals.
            Dim bIsNChar As Boolean = sValue.StartsWith("N")
            Dim bytaValues As Byte() = {127, 129, 141, 143, 144, 157, 173}

            For icount As Byte = 0 To 31
                If sValue.Contains(Chr(icount)) Then
                    Dim sValueForI As String
                    If bIsNChar Then
                        ' Each control character closes the current literal, adds char(n) and
                        ' reopens a literal. So an apostrophe, "A", tab, "B" and an apostrophe
                        ' become 'A' + char(9) + 'B'.
                        sValueForI = "' + char(" & icount & ") + N'"
                    Else
                        sValueForI = "' + char(" & icount & ") + '"
                    End If
                    ' The inserted text holds only printable ASCII characters, so later passes of
                    ' this loop and the next one never rewrite what an earlier pass inserted.
                    sValue = sValue.Replace(Chr(icount), sValueForI)
                End If
            Next

            ' These extra code points get the same char(n) treatment as codes 0 to 31.
            For Each byValue As Byte In bytaValues
                If sValue.Contains(Chr(byValue)) Then
                    Dim sValueForI As String
                    If bIsNChar Then
                        sValueForI = "' + char(" & byValue & ") + N'"
                    Else
                        sValueForI = "' + char(" & byValue & ") + '"
                    End If
                    sValue = sValue.Replace(Chr(byValue), sValueForI)
                End If
            Next

            ' Two adjacent replaced characters leave an empty literal between them, such as '' or
            ' N'', joined by plus signs.
            Dim sConcatenationStr As String
            If bIsNChar Then
                sConcatenationStr = " + N'' + "
            Else
                sConcatenationStr = " + '' + "
            End If

            If sValue.Contains(sConcatenationStr) Then
                ' Collapsing that pattern turns 'A' + char(13) + '' + char(10) + 'B' into 'A' +
                ' char(13) + char(10) + 'B'.
                sValue = sValue.Replace(sConcatenationStr, " + ")
            End If

            Return sValue
        Else
            ' An empty string is returned unchanged.
            Return sValue
        End If
    End Function

#End Region

End Module
