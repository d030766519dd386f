' Finds schema objects that are missing from, or differ between, a source and a target SQL Server
' database. Each check returns True when nothing is missing or different, and otherwise fills a
' ByRef Collection with bracketed names. Most missing-object checks hand an object type to
' NoneMissing. Some then strip entries tied to EXTRA tables being dropped, to history tables, or
' to constraints recorded as the same under another name. The difference checks compare only
' objects present on both sides and store the differing target definitions in shared dictionaries
' such as g_dicXMLSchemaCollectionsTarget, and they return False early on
' g_oUserSettings.StopProcessing before their output collection is reset.
Imports System.Data.SqlClient
Imports System.Text
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

Partial Friend Class CompareDatabases

#Region "Declarations"
#Region "Variables"
#End Region

#Region "Friend Functions"

    'Before returning a list of XML schema collections, do some filtering if the user has not opted to include any
    Friend Function GetXMLSchemaCollections(ByVal Server As TSQL.Server, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties)
        ' Returns XML schema collections keyed by "[schema].[name]", lowercased when
        ' mvarDBIsCaseSensitive is False, so dbo and Orders give "[dbo].[orders]". A non-empty
        ' Filter limits the result to the listed names, while an empty one takes every collection
        ' outside the sys schema. All work goes through the temp table #a on the chosen server,
        ' which the Finally block drops on every exit, including early returns and exceptions.
        Dim sErrorMessage As String = String.Empty
        Dim sSQLText As String
        Dim sKey As String
        Dim sLookupKey As String
        Dim oSqlReader As SqlDataReader = Nothing
        Dim dicXSC As Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties)
        Dim oXSC As CompAndSync.XmlSchemaCollectionProperties
        Dim iCount As Integer
        Dim sb As New StringBuilder

        Try

            'do we have the XML schema collections already retrieved?
            If Server = TSQL.Server.Source Then
                If g_dicXMLSchemaCollectionsSource.Count <> 0 Then
                    Return g_dicXMLSchemaCollectionsSource
                End If
            Else
                If g_dicXMLSchemaCollectionsTarget.Count <> 0 Then
                    Return g_dicXMLSchemaCollectionsTarget
                End If
            End If

            'we need to get the XML schema collections
            dicXSC = New Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties)

            ' Drop any #a left on this connection, since the SELECT INTO below fails if the table
            ' already exists.
            If mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sErrorMessage) = False Then
                Throw New Exception(sErrorMessage)
            End If

            'does the source db have any XML schema collections?

            sSQLText = "select xsc.[schema_id],xsc.name into #a from sys.xml_schema_collections xsc join sys.schemas sch on xsc.[schema_id] = sch.[schema_id] where sch.name != 'sys'"
            ' Both statements run as one batch: #a is filled with every user collection and the
            ' count comes back as the single row read below, so iCount is zero when the database
            ' has none.
            sb.Append(sSQLText)
            sb.AppendLine()
            sb.Append("select count(*) from #a")
            sSQLText = sb.ToString
            If mvarTSQL.ExecuteWithRs(Server, sSQLText, sErrorMessage, oSqlReader) = False Then
                Throw New Exception(sErrorMessage)
            Else
                oSqlReader.Read()
                iCount = CInt(oSqlReader.Item(0))
                oSqlReader.Close()
            End If

            ' The filter is applied whenever it is non-empty. Otherwise the unfiltered rows already
            ' in #a are kept.
            If Filter.Count <> 0 Then
                'yes we need to filter before populating the temp table
                If mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sErrorMessage) = False Then
                    Throw New Exception(sErrorMessage)
                End If

                ' #a is recreated empty with the same column types through a WHERE 1=2 select, so
                ' it holds only the filter names instead of the unfiltered rows.
                sSQLText = "select xsc.[schema_id],xsc.name into #a from sys.xml_schema_collections xsc where 1=2"
                If mvarTSQL.ExecuteNoRs(Server, sSQLText, sErrorMessage) = False Then
                    Throw New Exception(sErrorMessage)
                End If

                iCount = 0
                sb.Length = 0
                ' Each filter entry becomes one select row that resolves the schema name with
                ' schema_id. Single quotes are doubled so a name like O'Brien stays inside its
                ' literal, and the rows are joined by UNION ALL into one INSERT.
                For Each sov As CreateObjectScripts.SchemaObjectNameType In Filter
                    If iCount = 0 Then
                        sb.Append("insert into #a([schema_id],[name])")
                    Else
                        sb.Append(" union all")
                    End If
                    sb.Append(" select schema_id(N'" & sov.Schema.Replace("'", "''") & "'),N'" & sov.ObjectName.Replace("'", "''") & "'")
                    iCount += 1
                    ' Every 1000 rows the INSERT is sent and the builder and counter reset, so
                    ' 2500 entries go out as 1000 and 1000 here, and the remaining 500 after the
                    ' loop.
                    If iCount = 1000 Then
                        sSQLText = sb.ToString
                        If mvarTSQL.ExecuteNoRs(Server, sSQLText, sErrorMessage) = False Then
                            Throw New Exception(sErrorMessage)
                        Else
                            sb.Length = 0
                            iCount = 0
                        End If
                    End If
                Next
                If sb.Length <> 0 Then
                    sSQLText = sb.ToString
                    If mvarTSQL.ExecuteNoRs(Server, sSQLText, sErrorMessage) = False Then
                        Throw New Exception(sErrorMessage)
                    End If
                End If

                ' The per-batch counter is replaced by the filter size, so the early return below
                ' depends only on whether Filter had entries, not on how many of them matched.
                iCount = Filter.Count
            End If

            ' With no user collections and no filter, an empty dictionary is returned; because
            ' this comes before the assignment further down, the source cache stays empty.
            If iCount = 0 Then
                Return dicXSC
            End If

            ' The unique index speeds the join and also rejects duplicates, so a Filter that lists
            ' the same schema and name twice makes this statement fail and the method throw.
            sSQLText = "create unique clustered index ix on #a([schema_id],[name])"
            If mvarTSQL.ExecuteNoRs(Server, sSQLText, sErrorMessage) = False Then
                Throw New Exception(sErrorMessage)
            End If

            ' The join with #a keeps only collections whose schema_id and name match a row there;
            ' a filter name in a schema that does not exist got a NULL from schema_id and matches
            ' nothing. xml_schema_namespace returns the collection's schema content, which is the
            ' text NoXMLSchemaCollectionsDiffer compares.
            sSQLText = "select sch.name,xsc.name,xml_schema_namespace(sch.name, xsc.name) from sys.xml_schema_collections xsc join sys.schemas sch on xsc.[schema_id] = sch.[schema_id] join #a on #a.schema_id=xsc.schema_id and #a.name=xsc.name"

            If mvarTSQL.ExecuteWithRs(Server, sSQLText, sErrorMessage, oSqlReader) = False Then
                Throw New Exception(sErrorMessage)
            End If

            Do While oSqlReader.Read
                ' Each row gets its own new extended_properties list, so entries never share a
                ' list and the AddRange below fills only the matching entry.
                oXSC.schema = CStr(oSqlReader.Item(0))
                oXSC.name = CStr(oSqlReader.Item(1))
                oXSC.xml_schema_namespace = CStr(oSqlReader.Item(2))
                oXSC.extended_properties = New List(Of String)
                sKey = "[" & oXSC.schema & "].[" & oXSC.name & "]"
                sLookupKey = CStr(IIf(mvarDBIsCaseSensitive, sKey, sKey.ToLowerInvariant))
                dicXSC.Add(sLookupKey, oXSC)
            Loop
            oSqlReader.Close()
            If Server = TSQL.Server.Source Then
                ' Get extended properties (only for source database. Target comparisons are done by name)
                If g_oUserSettings.ExcludeExtendedProperties = False Then
                    ' Extended-property keys are normalized with the same case rule as the
                    ' dictionary keys, and properties for collections not in the dictionary, such
                    ' as ones left out by Filter, are ignored.
                    For Each kvp As KeyValuePair(Of String, List(Of String)) In GetExtendedProperties(DatabaseObjectTypes.db_XMLSchemaCollection, String.Empty, String.Empty, String.Empty)
                        sKey = CStr(IIf(mvarDBIsCaseSensitive, kvp.Key, kvp.Key.ToLowerInvariant))
                        If dicXSC.ContainsKey(sKey) Then
                            dicXSC(sKey).extended_properties.AddRange(kvp.Value)
                        End If
                    Next
                End If
                ' The returned dictionary itself is stored, so later source calls get this same
                ' object with its extended properties already attached.
                g_dicXMLSchemaCollectionsSource = dicXSC
            End If

            Return dicXSC
        Finally
            ' Closing an open reader here covers exceptions thrown while it was being read. The
            ' drop's result is not checked, so cleanup never throws over the original error.
            If oSqlReader Is Nothing = False Then
                If oSqlReader.IsClosed = False Then
                    oSqlReader.Close()
                End If
            End If
            mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", sErrorMessage)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when every XML schema collection present in both databases has the same
    ''' xml_schema_namespace text; collections on only one side are left to
    ''' NoXMLSchemaCollectionsMissing. Differing names are listed as "[schema].[name]" in the source
    ''' spelling, and the target properties are added to g_dicXMLSchemaCollectionsTarget under the
    ''' same lookup key.
    ''' </summary>
    Friend Function NoXMLSchemaCollectionsDiffer(ByRef XMLSchemaCollectionsDiffer As Collection) As Boolean

        Dim dicSourceXMLSchemaCollections As Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties)
        Dim oXSC As CompAndSync.XmlSchemaCollectionProperties

        ' Returning here leaves the caller's collection untouched, since it is only replaced on
        ' the next line.
        If g_oUserSettings.StopProcessing Then Return False

        XMLSchemaCollectionsDiffer = New Collection

        'get the two collections
        dicSourceXMLSchemaCollections = GetXMLSchemaCollections(TSQL.Server.Source)

        If g_oUserSettings.StopProcessing Then Return False

        ' The source dictionary is fetched before the target one is enumerated. Keys match because
        ' both sides are built with the same case rule.
        For Each kvpXSCtarget As KeyValuePair(Of String, CompAndSync.XmlSchemaCollectionProperties) In GetXMLSchemaCollections(TSQL.Server.Target)
            If dicSourceXMLSchemaCollections.ContainsKey(kvpXSCtarget.Key) Then
                ' We test the xml_schema_namespace properties as well as the schema and name when comparing XML schema collections
                oXSC = dicSourceXMLSchemaCollections(kvpXSCtarget.Key)
                If oXSC.xml_schema_namespace <> kvpXSCtarget.Value.xml_schema_namespace Then

                    XMLSchemaCollectionsDiffer.Add("[" & oXSC.schema & "].[" & oXSC.name & "]")
                    g_dicXMLSchemaCollectionsTarget.Add(kvpXSCtarget.Key, kvpXSCtarget.Value)
                End If
            End If
        Next

        ' The collection passes through SortOutCollection before its count decides the result.
        XMLSchemaCollectionsDiffer = SortOutCollection(XMLSchemaCollectionsDiffer)

        Return XMLSchemaCollectionsDiffer.Count = 0

    End Function

    Friend Function NoXMLSchemaCollectionsMissing(ByRef MissingXMLSchemaCollections As Collection, _
        ByVal InTarget As Boolean) As Boolean

        ' Like the other one-line checks below, this only picks the object type for NoneMissing,
        ' which fills the collection and gives the result; InTarget is passed through unchanged.
        Return NoneMissing(MissingXMLSchemaCollections, DatabaseObjectTypes.db_XMLSchemaCollection, InTarget)

    End Function

    ''' <summary>
    ''' Lists triggers missing on one side as "[owner].[name]" entries after dropping those tied to
    ''' history tables, and on the InTarget False side also those tied to EXTRA tables being
    ''' dropped; True means nothing remains.
    ''' </summary>
    Friend Function NoTriggersMissing(ByRef MissingTriggers As Collection, ByVal InTarget As _
        Boolean) As Boolean
        Dim MissingTriggersBeforeStrip As Collection = New Collection
        Dim sTriggerNameAndTable As String
        Dim sTriggerName As String
        Dim sParentObject As String
        Dim sParentOwner As String
        Dim iTriggerCount As Integer
        Dim sExtraTableKey As String
        sParentOwner = String.Empty
        sParentObject = String.Empty
        sTriggerName = String.Empty

        'First put any missing triggers to do with EXTRA tables in a collection
        MissingTriggers = New Collection
        ' NoneMissing's own result is ignored, and the answer comes from what is left after the
        ' stripping below. The caller's collection was already replaced, so an empty outcome
        ' returns an empty collection.
        NoneMissing(MissingTriggersBeforeStrip, DatabaseObjectTypes.db_Trigger, InTarget)

        'Remove any trigger that is an EXTRA object,
        If InTarget = True Then
            ' On the InTarget side nothing is stripped; for the tasks listed here, the source
            ' trigger dictionary is filled as a side effect.
            Select Case g_oUserSettings.Task
                Case CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize, CompAndSync.ProcessTasks.CompareAndSynchronize, CompAndSync.ProcessTasks.EncryptDatabase
                    FillSourceTriggersDictionary()
            End Select

        Else

            ' Stripping happens only when additional-object checking is on together with table or
            ' trigger checking.
            If g_oUserSettings.CheckSchemaForAdditionalObjects = True And _
                (g_oUserSettings.CheckTables = True Or _
                g_oUserSettings.CheckTriggers = True) Then

                ' The loop runs backwards so that removing by index does not shift entries not yet
                ' visited: with 5 entries, removing index 3 leaves indexes 1 and 2 where they
                ' were.
                For iTriggerCount = MissingTriggersBeforeStrip.Count To 1 Step -1
                    sTriggerNameAndTable = CStr(MissingTriggersBeforeStrip(iTriggerCount))
                    ' The two splits give sParentOwner, sParentObject and sTriggerName. The key
                    ' pairs the owner with the last part, held in sTriggerName, and that pairing
                    ' is what is matched against ExtraTablesNeedToDropThingsFrom.
                    SeperateOwnerNameFromString(sTriggerNameAndTable, sParentOwner, sParentObject)
                    SeperateOwnerNameFromString(sParentObject, sParentObject, sTriggerName)
                    sExtraTableKey = "[" & sParentOwner & "].[" & sTriggerName & "]"

                    If ExtraTablesNeedToDropThingsFrom.ContainsKey(sExtraTableKey) = True Then
                        MissingTriggersBeforeStrip.Remove(iTriggerCount)
                    End If
                Next
            End If
        End If

        ' History-table entries are removed in both directions, before the final reformatting.
        MissingTriggersBeforeStrip = RemoveChildObjectsToDoWithAnyPossibleHistoryTables(MissingTriggersBeforeStrip)

        'this function needs to get rid of triggers for tables that are in fact formatted history tables that have
        'been analysed earlier.
        For Each sTriggerNameAndTable In MissingTriggersBeforeStrip
            ' Each surviving entry is cut down to its owner and middle part, so its last part does
            ' not appear in what the caller gets.
            SeperateOwnerNameFromString(sTriggerNameAndTable, sParentOwner, sParentObject)
            SeperateOwnerNameFromString(sParentObject, sParentObject, sTriggerName)

            MissingTriggers.Add("[" & sParentOwner & "].[" & sParentObject & "]")
        Next

        Return (MissingTriggers.Count = 0)

    End Function

    Friend Function NoDDLTriggersMissing(ByRef MissingTriggers As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingTriggers, DatabaseObjectTypes.db_DDLTrigger, InTarget)

    End Function

    Friend Function NoServiceBrokerMessageTypesMissing(ByRef MissingServiceBrokerMessageTypes As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingServiceBrokerMessageTypes, DatabaseObjectTypes.db_ServiceBrokerMessageType, InTarget)

    End Function

    Friend Function NoServiceBrokerContractsMissing(ByRef MissingServiceBrokerContracts As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingServiceBrokerContracts, DatabaseObjectTypes.db_ServiceBrokerContract, InTarget)

    End Function
    Friend Function NoServiceBrokerQsMissing(ByRef MissingServiceBrokerQs As Collection, _
           ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingServiceBrokerQs, DatabaseObjectTypes.db_ServiceBrokerQ, InTarget)

    End Function

    Friend Function NoServiceBrokerServicesMissing(ByRef MissingServiceBrokerServices As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingServiceBrokerServices, DatabaseObjectTypes.db_ServiceBrokerService, InTarget)

    End Function

    Friend Function NoServiceBrokerRoutesMissing(ByRef MissingServiceBrokerRoutes As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingServiceBrokerRoutes, DatabaseObjectTypes.db_ServiceBrokerRoute, InTarget)

    End Function

    ''' <summary>
    ''' Returns True when each full-text index present in both databases under the same catalog and
    ''' key matches on change tracking, enabled flag, key index and column set, with each column's
    ''' LCID and type name. Source definitions come from SourceDatabaseFullTextIndexDefinitions and
    ''' target ones from GetFullTextIndexDefinitions, both nested as catalog and then index.
    ''' </summary>
    Friend Function NoFullTextIndexesDiffer(ByRef DifferentFullTextIndexes As Collection) As Boolean

        Dim oFTIsource As CompAndSync.FullTextIndexProperties
        Dim oFTItarget As CompAndSync.FullTextIndexProperties
        Dim sIndexKey As String = String.Empty
        Dim sCatalogKey As String
        Dim blnSame As Boolean
        Dim dicSourceColumns As Dictionary(Of String, CompAndSync.FullTextIndexColumnInfo)
        Dim dicTargetColumns As Dictionary(Of String, CompAndSync.FullTextIndexColumnInfo)
        Dim tableKey As String
        '
        'build a list of different full text indexes (pre server2008 style)
        '
        If g_oUserSettings.StopProcessing Then Return False

        DifferentFullTextIndexes = New Collection

        ' If either side has no indexes, nothing can differ, so True is returned with an empty
        ' collection.
        If SourceDatabaseFullTextIndexDefinitions(New List(Of String)).Count = 0 Then
            'no source database full-text-indexes?
            Return True
        End If

        If g_oUserSettings.StopProcessing Then Return False

        'Get the target indexes
        Dim dicTargetIndexes As Dictionary(Of String, Dictionary(Of String, CompAndSync.FullTextIndexProperties)) = _
            GetFullTextIndexDefinitions(TSQL.Server.Target, New List(Of String))

        If g_oUserSettings.StopProcessing Then Return False
        If dicTargetIndexes.Count = 0 Then
            'no target database full-text-indexes?
            Return True
        End If

        Dim targetColumn As String

        ' The column dictionaries are created once and cleared for each index rather than
        ' reallocated.
        dicSourceColumns = New Dictionary(Of String, CompAndSync.FullTextIndexColumnInfo)
        dicTargetColumns = New Dictionary(Of String, CompAndSync.FullTextIndexColumnInfo)

        'For each catalog in the target...
        For Each kvpCatalogInTarget As KeyValuePair(Of String, Dictionary(Of String, CompAndSync.FullTextIndexProperties)) In dicTargetIndexes
            If SourceDatabaseFullTextIndexDefinitions(New List(Of String)).ContainsKey(kvpCatalogInTarget.Key) Then

                'for each index in the target catalog...
                For Each kvpIndexInTarget As KeyValuePair(Of String, CompAndSync.FullTextIndexProperties) In kvpCatalogInTarget.Value
                    If SourceDatabaseFullTextIndexDefinitions(New List(Of String))(kvpCatalogInTarget.Key).ContainsKey(kvpIndexInTarget.Key) Then

                        'check the index definition, first at the top level
                        oFTIsource = SourceDatabaseFullTextIndexDefinitions(New List(Of String))(kvpCatalogInTarget.Key).Item(kvpIndexInTarget.Key)
                        oFTItarget = kvpIndexInTarget.Value

                        ' Headline properties are checked in order and stop at the first mismatch.
                        ' Equal column counts are required so that the later check, which only
                        ' asks whether each target column exists in the source, also proves the
                        ' source has no extra columns.
                        blnSame = oFTIsource.change_tracking_state = oFTItarget.change_tracking_state
                        If blnSame = True Then blnSame = oFTIsource.is_enabled = oFTItarget.is_enabled
                        If blnSame = True Then blnSame = oFTIsource.key_index_name = oFTItarget.key_index_name
                        If blnSame = True Then blnSame = oFTIsource.column_list.Count = oFTItarget.column_list.Count

                        'ok all headline properties are the same.
                        'now at the column level, for all columns in the target index...
                        If blnSame = True Then
                            dicSourceColumns.Clear()
                            dicTargetColumns.Clear()

                            For Each ci As CompAndSync.FullTextIndexColumnInfo In oFTIsource.column_list
                                ' Column names are lowercased with ToLowerInvariant when
                                ' comparison is not case sensitive, so Title and title share a
                                ' key.
                                sIndexKey = CStr(IIf(ComparisonIsCaseSensitive, ci.column_name, ci.column_name.ToLowerInvariant))
                                dicSourceColumns.Add(sIndexKey, ci)
                            Next

                            For Each ci As CompAndSync.FullTextIndexColumnInfo In oFTItarget.column_list
                                targetColumn = CStr(IIf(ComparisonIsCaseSensitive, ci.column_name, ci.column_name.ToLowerInvariant))
                                ' Only if there is a column with same name proceed with column by column comparison
                                If dicSourceColumns.ContainsKey(targetColumn) Then
                                    ' A target column found by name must also match on LCID and
                                    ' type name, with type names compared without case when
                                    ' ComparisonIsCaseSensitive is False. In that mode source
                                    ' {Title, Body} against target {title, Body} passes, while
                                    ' target {Title, Summary} fails at Summary.
                                    If blnSame = True Then blnSame = ci.lcid = dicSourceColumns(targetColumn).lcid
                                    If blnSame = True Then
                                        If ComparisonIsCaseSensitive Then
                                            blnSame = ci.column_type_name = dicSourceColumns(targetColumn).column_type_name
                                        Else
                                            blnSame = ci.column_type_name.ToLowerInvariant = dicSourceColumns(targetColumn).column_type_name.ToLowerInvariant
                                        End If
                                    End If
                                    If blnSame = False Then Exit For
                                Else
                                    blnSame = False
                                    Exit For
                                End If
                            Next
                        End If

                        ' For a differing index, the target properties are stored in
                        ' g_dicFullTextsIndexesTarget under the catalog key and a
                        ' "[schema].[table]" key, both lowercased when comparison is
                        ' case-insensitive. The reported "[catalog].[schema].[table]" uses the
                        ' source spelling.
                        If blnSame = False Then
                            sCatalogKey = CStr(IIf(ComparisonIsCaseSensitive, oFTIsource.full_text_catalog_name, oFTIsource.full_text_catalog_name.ToLowerInvariant))
                            tableKey = CStr(IIf(ComparisonIsCaseSensitive, "[" & oFTIsource.table_schema & "].[" & oFTIsource.table_name & "]", ("[" & oFTIsource.table_schema & "].[" & oFTIsource.table_name & "]").ToLowerInvariant))
                            If g_dicFullTextsIndexesTarget.ContainsKey(sCatalogKey) = False Then
                                g_dicFullTextsIndexesTarget.Add(sCatalogKey, New Dictionary(Of String, CompAndSync.FullTextIndexProperties))
                            End If
                            g_dicFullTextsIndexesTarget(sCatalogKey).Add(tableKey, oFTItarget)
                            DifferentFullTextIndexes.Add("[" & oFTIsource.full_text_catalog_name & "].[" & oFTIsource.table_schema & "].[" & oFTIsource.table_name & "]")
                        End If
                    End If
                Next

            End If

        Next

        DifferentFullTextIndexes = SortOutCollection(DifferentFullTextIndexes)

        Return (DifferentFullTextIndexes.Count = 0)

    End Function

    ''' <summary>
    ''' Returns True when each full-text catalog present in both databases has the same
    ''' authorization and accent sensitivity, and is not default in the source while non-default in
    ''' the target.
    ''' </summary>
    Friend Function NoFullTextCatalogsDiffer(ByRef DifferentFullTextCatalogs As Collection) As Boolean

        Dim oFTC As CompAndSync.FullTextCatalogProperties

        If g_oUserSettings.StopProcessing Then Return False

        DifferentFullTextCatalogs = New Collection

        ' Both major versions must reach SQL2005_VN; otherwise nothing is compared and the new,
        ' empty collection gives True.
        If ServerSourceMajorVersion >= SQL2005_VN And ServerTargetMajorVersion >= SQL2005_VN Then

            If SourceDatabaseFullTextCatalogDefinitions(New List(Of String)).Count = 0 Then
                'no source database full-text-catalogs?
                Return True
            End If

            If g_oUserSettings.StopProcessing Then Return False

            With GetFullTextCatalogDefinitions(TSQL.Server.Target, New List(Of String))
                If g_oUserSettings.StopProcessing Then Return False
                If .Count = 0 Then
                    'no target database full-text-catalogs?
                    Return True
                End If

                ' .ToList enumerates a copy of the target entries.
                For Each kvp As KeyValuePair(Of String, CompAndSync.FullTextCatalogProperties) In .ToList
                    If SourceDatabaseFullTextCatalogDefinitionExists(kvp.Key) = True Then
                        oFTC = SourceDatabaseFullTextCatalogDefinition(kvp.Key)

                        Dim sameCatalog As Boolean = True

                        sameCatalog = kvp.Value.authorization = oFTC.authorization
                        If sameCatalog Then
                            sameCatalog = kvp.Value.is_accent_sensitivity_on = oFTC.is_accent_sensitivity_on
                        End If
                        If sameCatalog Then
                            ' Only one direction of the default flag counts. A default source
                            ' catalog against a non-default target differs, while a default target
                            ' against a non-default source, or equal flags, passes.
                            sameCatalog = Not (oFTC.is_default And Not kvp.Value.is_default)
                        End If

                        If Not sameCatalog Then
                            ' Differing target properties are stored under the target's key, and
                            ' the reported name is the source catalog name in brackets.
                            g_dicFullTextCatalogsTarget.Add(kvp.Key, kvp.Value)
                            DifferentFullTextCatalogs.Add("[" & oFTC.name & "]")
                        End If
                    End If
                Next
            End With

            DifferentFullTextCatalogs = SortOutCollection(DifferentFullTextCatalogs)

        End If

        Return (DifferentFullTextCatalogs.Count = 0)

    End Function

    ''' <summary>
    ''' Lists full-text indexes missing on one side. On the InTarget False side it then drops
    ''' entries whose table is in ExtraTablesNeedToDropThingsFrom and returns True if none remain.
    ''' </summary>
    Friend Function NoFullTextIndexesMissing(ByRef MissingFullTextIndexes As Collection, ByVal InTarget As Boolean) As Boolean

        Dim TextCatalogChildObjectName As String
        Dim tempMissingFullTextIndexes As Collection
        Dim sTempString As String = String.Empty
        Dim sTempOwner As String = String.Empty
        Dim sTempTableName As String = String.Empty
        Dim tableKey As String

        Dim blnNoMissing As Boolean = NoneMissing(MissingFullTextIndexes, DatabaseObjectTypes.db_FullTextIndex, InTarget)

        'need to remove entries for indexes on tables that are EXTRA and that
        'are about to be dropped.
        If InTarget = False AndAlso _
            blnNoMissing = False Then
            ' With no EXTRA tables there is nothing to strip, so NoneMissing's result and list
            ' stand.
            If ExtraTablesNeedToDropThingsFrom.Count = 0 Then Return blnNoMissing
            sTempString = String.Empty
            sTempOwner = String.Empty
            sTempTableName = String.Empty

            tempMissingFullTextIndexes = New Collection

            For Each TextCatalogChildObjectName In MissingFullTextIndexes
                ' The first split puts the leading part in sTempString, where it is not used
                ' again; the second splits the rest into owner and table, which form the
                ' "[owner].[table]" key, used as built with no case folding.
                SeperateOwnerNameFromString(TextCatalogChildObjectName, sTempString, sTempOwner)
                SeperateOwnerNameFromString(sTempOwner, sTempOwner, sTempTableName)
                tableKey = "[" & sTempOwner & "].[" & sTempTableName & "]"

                ' Kept entries are copied to a new collection that then replaces the caller's,
                ' rather than being removed in place.
                If ExtraTablesNeedToDropThingsFrom.ContainsKey(tableKey) = False Then
                    tempMissingFullTextIndexes.Add(TextCatalogChildObjectName)
                End If
            Next
            MissingFullTextIndexes = tempMissingFullTextIndexes
            blnNoMissing = (MissingFullTextIndexes.Count = 0)
        End If

        Return blnNoMissing

    End Function

    Friend Function NoFullTextCatalogsMissing(ByRef MissingFullTextCatalogs As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingFullTextCatalogs, DatabaseObjectTypes.db_FullTextCatalog, InTarget)

    End Function

    Friend Function NoPartitionFunctionsMissing(ByRef MissingPartitionFunctions As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingPartitionFunctions, DatabaseObjectTypes.db_PartitionFunction, InTarget)

    End Function

    Friend Function NoPartitionSchemasMissing(ByRef MissingPartitionSchemas As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingPartitionSchemas, DatabaseObjectTypes.db_PartitionSchema, InTarget)

    End Function

    Friend Function NoSynonymsMissing(ByRef MissingSynonyms As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingSynonyms, DatabaseObjectTypes.db_Synonym, InTarget)

    End Function

    Friend Function NoServiceBrokerRemoteSrvBindingsMissing(ByRef MissingServiceBrokerRemoteSrvBindings As Collection, _
        ByVal InTarget As Boolean) As Boolean

        Return NoneMissing(MissingServiceBrokerRemoteSrvBindings, DatabaseObjectTypes.db_ServiceBrokerRemoteSrvBinding, InTarget)

    End Function

    Friend Function NoFKsMissing(ByRef MissingFKs As Collection, ByVal InTarget As Boolean) As Boolean

        ' The child-object check for foreign keys comes first. Only when it finds some missing
        ' does RemoveKeysToBeRenamed drop constraints recorded as the same under another name, and
        ' its count then decides the result.
        If NotMissingForChildObjectsOfTables(MissingFKs, InTarget, CompAndSync.SqlObjectType.SQLObjFKey, "CONSTRAINT_NAME", KeyTypes.ForeignKey, "") = True Then Return True

        'if below returns true then ok
        Return RemoveKeysToBeRenamed(MissingFKs, InTarget)

    End Function

    Public Function NoIndexesMissing(ByRef MissingIndexes As Collection, ByVal InTarget As Boolean, Optional ByVal IsTable As Boolean = True) As Boolean
        Dim result As Boolean

        'need to store EXTRA indexes (as well as missing ones) so that they can work out how to
        'resolve index problems on HISTORY, version and temporal tables.
        Dim sourceSide As Boolean = InTarget = False

        ' Table indexes and view indexes take different paths. Only for tables on the InTarget
        ' False side are entries for EXTRA tables and EXTRA history tables removed, and the result
        ' then comes from what remains rather than from NoneMissing.
        If IsTable Then
            NoneMissing(MissingIndexes, DatabaseObjectTypes.db_TableIndex, InTarget)
            If sourceSide Then
                'remove any oustanding child object todos for any EXTRA indexes
                'otherwise drop index statement will be added (we will be dropping the entire table anyway)
                ' Notice that indexes are the only schema objects for wich recreate by default is drop + create
                ' i.e. they can be recreated even just for the diferences under certain conditions.
                ' So this will not work if index level sync is selected.
                MissingIndexes = RemoveChildObjectsToDoWithExtraTables(MissingIndexes)
                MissingIndexes = RemoveChildObjectsToDoWithEXTRAHistoryTables(MissingIndexes)
            End If
            result = MissingIndexes.Count = 0
        Else
            ' View indexes use NoneMissing's result directly, with no stripping.
            result = NoneMissing(MissingIndexes, DatabaseObjectTypes.db_ViewIndex, InTarget)
        End If

        Return result
    End Function

    Public Function NoChecksMissing(ByRef MissingChecks As Collection, ByVal InTarget As Boolean) As Boolean

        ' Same flow as NoFKsMissing, for check constraints, which have no key type.
        If NotMissingForChildObjectsOfTables(MissingChecks, InTarget, CompAndSync.SqlObjectType.SQLObjCheck, "CONSTRAINT_NAME", KeyTypes.NotApplicable, "") = True Then Return True

        'if below returns true then ok
        Return RemoveKeysToBeRenamed(MissingChecks, InTarget)

    End Function


#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Removes entries for constraints found in the "constraints the same" dictionaries and returns
    ''' True when the list ends up empty; an empty list returns True at once.
    ''' </summary>
    Private Function RemoveKeysToBeRenamed(ByRef MissingKeys As Collection, ByVal InTarget As Boolean) As Boolean

        Dim dicSameConstraints As Dictionary(Of String, String)
        Dim iMissingKeyCount As Integer
        Dim sParentOwner As String = String.Empty
        Dim sParentObject As String = String.Empty
        Dim sKeyName As String = String.Empty
        Dim sKey As String
        Dim sNewKey As String
        '
        'remove any "constraints-the-same" constraints from missing check and FK lists
        If MissingKeys.Count <= 0 Then Return True

        ' A backward loop, so removals by index leave the entries still to be visited in place.
        For iMissingKeyCount = MissingKeys.Count To 1 Step -1

            SeperateOwnerNameFromString(CStr(MissingKeys(iMissingKeyCount)), sParentOwner, sParentObject)
            SeperateOwnerNameFromString(sParentObject, sParentObject, sKeyName)

            ' The lookup key pairs the owner with the constraint name, leaving out the parent
            ' object, and is lowercased when the database is case-insensitive.
            sKey = "[" & sParentOwner & "].[" & sKeyName & "]"
            If mvarDBIsCaseSensitive = False Then sKey = sKey.ToLowerInvariant

            ' InTarget picks the source dictionary; otherwise the target one is used.
            If InTarget Then
                dicSameConstraints = mvarSourceConstraintsTheSameDic
            Else
                dicSameConstraints = mvarTargetConstraintsTheSameDic
            End If

            If dicSameConstraints.ContainsKey(sKey) Then
                ' On the InTarget side the dictionary value is another owner-qualified name, and
                ' the entry is removed only if CheckExists returns True for that owner and name
                ' with the parent object. On the other side a dictionary hit alone removes it.
                If InTarget Then
                    sNewKey = dicSameConstraints(sKey)
                    SeperateOwnerNameFromString(sNewKey, sParentOwner, sKeyName)
                    If CheckExists(sParentOwner, sParentObject, sKeyName) Then
                        MissingKeys.Remove(iMissingKeyCount)
                    End If
                Else
                    MissingKeys.Remove(iMissingKeyCount)
                End If
            End If
        Next

        Return (MissingKeys.Count = 0)

    End Function

#End Region

#End Region


End Class
