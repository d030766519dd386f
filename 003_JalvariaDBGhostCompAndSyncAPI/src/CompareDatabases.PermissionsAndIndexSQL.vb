' Compares object permissions between a source and a target database, and builds the SQL that
' lists indexes and user-created statistics on each side. NoPermissionsDiffer2000 compares
' per-object permission lists. NoPermissionsDiffer2005 sends each enabled permission class through
' NoPermissionsDiffer2005_SortOutDifferences, which adds each differing securable once to the
' error collection and to g_dicPermissionParentType. Both return True only when no difference was
' collected, and each also records its differences in shared dictionaries. GetIndexSQL builds
' three query shapes per side and picks one by each server's major version, while
' GetIndexDefinition renders one index read from a chosen server.
Imports System.Data.SqlClient
Imports System.Text
Imports CompAndSync

Partial Friend Class CompareDatabases

#Region "Private Constants"
#End Region

#Region "Internal fields"

#End Region

#Region "Internal Functions"

#Region "Permisssions Functions"

    ''' <summary>
    ''' Compares every object that has a permission key on either side. A key missing on one side
    ''' counts as an empty list there. Returns False when processing is stopped,
    ''' leaving oErrors unassigned if it stops before the first check.
    ''' </summary>
    Friend Function NoPermissionsDiffer2000(ByRef oErrors As Collection, ByVal ObjectType As ObjectWithPermissions) As Boolean
        If g_oUserSettings.StopProcessing Then
            Exit Function
        End If
        Dim strObjIdentifier As String = String.Empty
        oErrors = New Collection
        Dim Dic2000SourcePermissions As Dictionary(Of String, List(Of ObjectPremissionProperties))
        Dic2000SourcePermissions = GetPermissions(ObjectType, TSQL.Server.Source)
        ' Stopping here, after the source fetch but before the target fetch, returns the default
        ' False with oErrors already set to an empty collection.
        If g_oUserSettings.StopProcessing = True Then
            Exit Function
        End If
        Dim blnFound As Boolean
        Dim objPermProperty As ObjectPremissionProperties
        Dim objBasePermProperty As ObjectPremissionProperties
        ' Copies the dictionary with its own comparer, so the padding keys below go into a private
        ' copy and key matching keeps the same case rule; the lists inside are the ones
        ' GetPermissions returned.
        Dic2000SourcePermissions = New Dictionary(Of String, List(Of ObjectPremissionProperties))(Dic2000SourcePermissions, Dic2000SourcePermissions.Comparer)
        Dim Dic2000TargetPermissions As Dictionary(Of String, List(Of ObjectPremissionProperties))
        Dic2000TargetPermissions = GetPermissions(ObjectType, TSQL.Server.Target)
        Dic2000TargetPermissions = New Dictionary(Of String, List(Of ObjectPremissionProperties))(Dic2000TargetPermissions, Dic2000TargetPermissions.Comparer)
        ' Padding both sides with empty lists makes their key sets equal, so the loop over target
        ' keys also covers objects present only in the source; e.g. source {A, B} and target {B}
        ' leave the target as {A: empty, B}.
        For Each strKey As String In Dic2000SourcePermissions.Keys
            If Dic2000TargetPermissions.ContainsKey(strKey) = False Then
                Dic2000TargetPermissions.Add(strKey, New List(Of ObjectPremissionProperties))
            End If
        Next
        For Each strKey As String In Dic2000TargetPermissions.Keys
            If Dic2000SourcePermissions.ContainsKey(strKey) = False Then
                Dic2000SourcePermissions.Add(strKey, New List(Of ObjectPremissionProperties))
            End If
        Next

        ' After the padding the ContainsKey test below always succeeds; each key is compared first
        ' by list length and then entry by entry.
        For Each BaseObject As KeyValuePair(Of String, List(Of ObjectPremissionProperties)) In Dic2000TargetPermissions
            If Dic2000SourcePermissions.ContainsKey(BaseObject.Key) Then
                ' Lists of different length differ at once; equal-length lists are compared
                ' position by position, so the same permissions in a different order count as a
                ' difference.
                blnFound = (Dic2000SourcePermissions(BaseObject.Key).Count = BaseObject.Value.Count)
                If blnFound = True Then
                    Dim i As Integer
                    i = 0
                    For Each objPermProperty In BaseObject.Value
                        objBasePermProperty = Dic2000SourcePermissions(BaseObject.Key)(i)
                        ' An entry matches only when action, column, grantee and protect_type all
                        ' agree; column and grantee are lowercased before comparing unless
                        ' mvarDBIsCaseSensitive is set, while action and protect_type are compared
                        ' the same way in both modes.
                        blnFound = objPermProperty.action = objBasePermProperty.action
                        If blnFound Then
                            If mvarDBIsCaseSensitive Then
                                blnFound = objPermProperty.column = objBasePermProperty.column
                                If blnFound Then
                                    blnFound = objPermProperty.grantee = objBasePermProperty.grantee
                                End If
                            Else
                                blnFound = objPermProperty.column.ToLowerInvariant = objBasePermProperty.column.ToLowerInvariant
                                If blnFound Then
                                    blnFound = objPermProperty.grantee.ToLowerInvariant = objBasePermProperty.grantee.ToLowerInvariant
                                End If
                            End If
                        End If
                        If blnFound Then
                            blnFound = (objPermProperty.protect_type = objBasePermProperty.protect_type)
                        End If
                        If blnFound = False Then
                            ' The name comes from the source entry at the first mismatching
                            ' position, and the loop stops there, so each key is reported at most
                            ' once.
                            strObjIdentifier = "[" & objBasePermProperty.schema & "].[" & objBasePermProperty.object_name & "]"
                            Exit For
                        End If
                        i += 1
                    Next
                Else
                    ' On a length mismatch the name comes from the first source entry, or from the
                    ' first target entry when the source list is empty (a target-only object); the
                    ' For Each with Exit For just takes the first element.
                    If Dic2000SourcePermissions(BaseObject.Key).Count <> 0 Then
                        For Each objBasePermProperty In Dic2000SourcePermissions(BaseObject.Key)
                            strObjIdentifier = "[" & objBasePermProperty.schema & "].[" & objBasePermProperty.object_name & "]"
                            Exit For
                        Next
                    Else
                        For Each objPermProperty In BaseObject.Value
                            strObjIdentifier = "[" & objPermProperty.schema & "].[" & objPermProperty.object_name & "]"
                            Exit For
                        Next
                    End If
                End If
                ' strObjIdentifier is not reset per key, but every path that leaves blnFound False
                ' sets it first.
                If blnFound = False Then
                    oErrors.Add(strObjIdentifier)
                    ' The differing target list goes into the shared dictionary for this object
                    ' type. Add throws if the key is already present from an earlier call, so
                    ' these dictionaries have to start without it. Other object types store
                    ' nothing.
                    Select Case ObjectType
                        Case ObjectWithPermissions.StoredProcedures
                            g_dicStoredProcedureTargetPermissions.Add(BaseObject.Key, BaseObject.Value)
                        Case ObjectWithPermissions.Views
                            g_dicViewTargetPermissions.Add(BaseObject.Key, BaseObject.Value)
                        Case ObjectWithPermissions.Tables
                            g_dicTableTargetPermissions.Add(BaseObject.Key, BaseObject.Value)
                        Case ObjectWithPermissions.UserDefinedFunctions
                            g_dicFunctionTargetPermissions.Add(BaseObject.Key, BaseObject.Value)
                    End Select
                End If
            End If
        Next
        ' The collection returned by SortOutCollection replaces oErrors, and its count decides the
        ' result.
        oErrors = SortOutCollection(oErrors)
        Return (oErrors.Count = 0)
    End Function

    ''' <summary>
    ''' Returns the system-shipped flag of the named object on the given server. From major version
    ''' SQL2005_VN up it reads sys.all_objects, and below that it reads sysobjects. An empty or null
    ''' schema returns False without querying. A name that object_id cannot resolve also gives
    ''' False, because the query then returns no rows.
    ''' </summary>
    Private Function ObjectIsSystemCreated(ByVal schema As String, ByVal objectName As String, ByVal server As TSQL.Server) As Boolean
        If String.IsNullOrEmpty(schema) = True Then
            Return False
        End If
        Dim myReader As SqlDataReader = Nothing
        Try
            Dim iSQLVersion As Integer = CInt(IIf(server = TSQL.Server.Source, ServerSourceMajorVersion, ServerTargetMajorVersion))
            Dim ErrMsg As String = String.Empty
            Dim strSQL As String
            If iSQLVersion >= SQL2005_VN Then
                ' Single quotes are doubled because schema and name are placed inside a T-SQL
                ' string literal passed to object_id.
                strSQL = "select convert(bit,is_ms_shipped) from sys.all_objects where object_id=object_id('[" & Replace(schema, "'", "''") & "].[" & Replace(objectName, "'", "''") & "]')"
            Else
                strSQL = "select convert(bit,objectproperty(id,'IsMSShipped')) from sysobjects where id=object_id('[" & Replace(schema, "'", "''") & "].[" & Replace(objectName, "'", "''") & "]')"
            End If
            ' A failed execution becomes an exception carrying the message from ExecuteWithRs, and
            ' the Finally block still closes any reader that was opened.
            If mvarTSQL.ExecuteWithRs(server, strSQL, ErrMsg, myReader) = False Then
                Throw New Exception(ErrMsg)
            End If
            ' Only the first row is read, and its single column is converted with CBool.
            If myReader.HasRows() = True Then
                myReader.Read()
                Return CBool(myReader.Item(0))
            Else
                Return False
            End If
        Finally
            ' Runs on every exit, including the Return statements inside Try and a thrown
            ' exception, so the reader is closed either way.
            If Not (myReader Is Nothing) Then
                If myReader.IsClosed = False Then
                    myReader.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Compares one permission class, narrowed by ObjSubType, between the two databases and adds
    ''' one entry per differing securable, not one per permission row. A key present on both sides
    ''' differs when its state differs. A key present on only one side differs unless its object is
    ''' system shipped. PermissionParentType is stored with the parent name in
    ''' g_dicPermissionParentType for each newly found securable.
    ''' </summary>
    Private Sub NoPermissionsDiffer2005_SortOutDifferences(ByVal ObjPermissionClass As PermissionClass, _
                                                           ByVal ObjSubType As DatabaseObjectTypes, _
                                                           ByRef oErrors As Collection,
                                                           ByVal PermissionParentType As SqlObjectType)

        Dim Difference As Boolean
        Dim DicDifferences As New Dictionary(Of String, String)(StringComparer.Ordinal) 'Possible different users or column names
        Dim strIdentifier As String 'This will have a lowercase comparisonstring or the actual comparison string in case sensitive environments
        Dim strComparison As String
        Dim TargetPermissions As Dictionary(Of String, PermissionRecord)
        Dim SourzePermissions As Dictionary(Of String, PermissionRecord)

        SourzePermissions = GetPermissionsDictionaryForObjectType(ObjPermissionClass, ObjSubType, TSQL.Server.Source)
        TargetPermissions = GetPermissionsDictionaryForObjectType(ObjPermissionClass, ObjSubType, TSQL.Server.Target)

        ' ParentInformation must be a structure, since its field is set without New; Add stores a
        ' copy of its current value, so later changes to ParentObjectName do not alter entries
        ' already added.
        Dim ParentInformation As ParentInformationFor2005PlusPermisions
        ParentInformation.ObjectType = PermissionParentType

        For Each PermissionIdentifier As KeyValuePair(Of String, CompareDatabases.PermissionRecord) In TargetPermissions
            If SourzePermissions.ContainsKey(PermissionIdentifier.Key) Then
                ' Present on both sides: only state is compared, so records with equal keys and
                ' states count as equal whatever their other fields hold.
                Difference = (PermissionIdentifier.Value.state <> SourzePermissions(PermissionIdentifier.Key).state)
            Else
                ' Present only in the target: a difference unless the object is system shipped.
                Difference = (PermissionIdentifier.Value.is_object_ms_shipped = False)
            End If
            If Difference Then
                ' Builds the parent as [schema].[object] and drops either part when it is empty;
                ' e.g. schema dbo and object Orders give [dbo].[Orders], and schema dbo with no
                ' object gives [dbo]. with the trailing dot.
                ParentInformation.ParentObjectName = CStr(IIf(PermissionIdentifier.Value.schema.Length = 0, String.Empty, "[" & _
                                                      PermissionIdentifier.Value.schema & "].")) & _
                                                      CStr(IIf(PermissionIdentifier.Value.objectName.Length = 0, String.Empty, "[" & _
                                                      PermissionIdentifier.Value.objectName & "]"))

                ' The text is class_desc, plus '::' and the parent when there is one; e.g.
                ' OBJECT_OR_COLUMN with parent [dbo].[Orders] gives
                ' OBJECT_OR_COLUMN::[dbo].[Orders], and a permission with no parent gives just its
                ' class_desc.
                strComparison = PermissionIdentifier.Value.class_desc & _
                    CStr(IIf(ParentInformation.ParentObjectName.Length = 0, String.Empty, "::" & ParentInformation.ParentObjectName))

                'Check if we have already picked up anomaly on this permission
                strIdentifier = CStr(IIf(ComparisonIsCaseSensitive, strComparison, strComparison.ToLowerInvariant))
                ' Several permission rows on one securable (different grantees or columns)
                ' collapse into one entry. The key is lowercased unless ComparisonIsCaseSensitive
                ' is set, so [dbo].[Orders] and [DBO].[orders] count once in a case-insensitive
                ' comparison. The first spelling seen is kept as the display text.
                If DicDifferences.ContainsKey(strIdentifier) = False Then
                    DicDifferences.Add(strIdentifier, strComparison)
                    ' g_dicPermissionParentType is keyed by the original spelling and outlives
                    ' this call; the guard avoids a duplicate-key exception when another class or
                    ' pass yields the same text, and the first ParentInformation stored for that
                    ' text is kept.
                    If g_dicPermissionParentType.ContainsKey(strComparison) = False Then
                        g_dicPermissionParentType.Add(strComparison, ParentInformation)
                    End If
                End If
            End If
        Next

        ' The second pass covers permissions found only in the source, again skipping
        ' system-shipped objects; keys on both sides were settled in the first pass.
        For Each PermissionIdentifier As KeyValuePair(Of String, PermissionRecord) In SourzePermissions
            If TargetPermissions.ContainsKey(PermissionIdentifier.Key) = False Then
                If PermissionIdentifier.Value.is_object_ms_shipped = False Then
                    ParentInformation.ParentObjectName = CStr(IIf(PermissionIdentifier.Value.schema.Length = 0, String.Empty, "[" & _
                                                          PermissionIdentifier.Value.schema & "].")) & _
                                                          CStr(IIf(PermissionIdentifier.Value.objectName.Length = 0, String.Empty, "[" & _
                                                          PermissionIdentifier.Value.objectName & "]"))

                    strComparison = PermissionIdentifier.Value.class_desc & _
                        CStr(IIf(ParentInformation.ParentObjectName.Length = 0, String.Empty, "::" & ParentInformation.ParentObjectName))

                    'Check if we have already picked up anomaly on this permission
                    strIdentifier = CStr(IIf(ComparisonIsCaseSensitive, strComparison, strComparison.ToLowerInvariant))
                    If DicDifferences.ContainsKey(strIdentifier) = False Then
                        DicDifferences.Add(strIdentifier, strComparison)
                        If g_dicPermissionParentType.ContainsKey(strComparison) = False Then
                            g_dicPermissionParentType.Add(strComparison, ParentInformation)
                        End If
                    End If
                End If
            End If
        Next
        'Now add the errors to the collection
        For Each sComp As KeyValuePair(Of String, String) In DicDifferences
            ' The caller's collection grows only here, by one item per distinct securable text
            ' found in this call.
            oErrors.Add(sComp.Value)
        Next
    End Sub

    ''' <summary>
    ''' Runs the per-class comparison for each object kind enabled in g_oUserSettings and collects
    ''' all results in one collection. Returns True when nothing differs. When either server is SQL
    ''' Azure, the classes inside the SQLAzure guards are skipped for both sides.
    ''' </summary>
    Friend Function NoPermissionsDiffer2005(ByRef oErrors As Collection) As Boolean
        Dim ComparisonEdition As TSQL.ServerEdition
        ' Azure on either side is enough to select the reduced set of classes.
        If (ServerSourceEdition = TSQL.ServerEdition.SQLAzure) Or
            (ServerTargetEdition = TSQL.ServerEdition.SQLAzure) Then
            ComparisonEdition = TSQL.ServerEdition.SQLAzure
        Else
            ComparisonEdition = TSQL.ServerEdition.NotApplicable
        End If

        ' Assigned before any comparison runs, and g_dicPermissionParentType is cleared so it
        ' holds only the parents found in this run.
        oErrors = New Microsoft.VisualBasic.Collection
        g_dicPermissionParentType.Clear()

        If ComparisonEdition <> TSQL.ServerEdition.SQLAzure Then
            If g_oUserSettings.CheckAssemblies = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.ASSEMBLY, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjAssemblies)
            End If

            If g_oUserSettings.CheckAsymmetricKeys = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.ASYMMETRIC_KEY, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjAsymmetricKeys)
            End If

            If g_oUserSettings.CheckCertificates = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.CERTIFICATE, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjCertificates)
            End If
        End If

        ' Users and roles are each compared under both the DATABASE and DATABASE_PRINCIPAL
        ' classes, told apart by ObjSubType, and all four calls pass SQLObjUser as the parent
        ' type.
        If g_oUserSettings.CheckUsers = True Then
            ' User Defined Permissions
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.DATABASE, DatabaseObjectTypes.db_User, oErrors, SqlObjectType.SQLObjUser)
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.DATABASE_PRINCIPAL, DatabaseObjectTypes.db_User, oErrors, SqlObjectType.SQLObjUser)
        End If

        If g_oUserSettings.CheckRoles = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.DATABASE, DatabaseObjectTypes.db_DatabaseRole, oErrors, SqlObjectType.SQLObjUser)
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.DATABASE_PRINCIPAL, DatabaseObjectTypes.db_DatabaseRole, oErrors, SqlObjectType.SQLObjUser)
        End If

        If ComparisonEdition <> TSQL.ServerEdition.SQLAzure Then
            If g_oUserSettings.CheckFullTextCatalogs = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.FULLTEXT_CATALOG, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjFullTextCatalogs)
            End If

            If g_oUserSettings.CheckServiceBrokerMessageTypes = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.MESSAGE_TYPE, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjServiceBrokerMessageType)
            End If
        End If

        ' Object-level permissions share the OBJECT_OR_COLUMN class and are split per kind of
        ' object by ObjSubType.
        If g_oUserSettings.CheckTables = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.OBJECT_OR_COLUMN, DatabaseObjectTypes.db_Table, oErrors, SqlObjectType.SQLObjUserTable)
        End If

        If g_oUserSettings.CheckUserDefinedFunctions = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.OBJECT_OR_COLUMN, DatabaseObjectTypes.db_UserDefinedFunction, oErrors, SqlObjectType.SQLObjUserDefinedFunction)
        End If

        If g_oUserSettings.CheckAggregateFunctions = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.OBJECT_OR_COLUMN, DatabaseObjectTypes.db_AggregateFunction, oErrors, SqlObjectType.SQLObjAggregateFunctions)
        End If

        If g_oUserSettings.CheckViews = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.OBJECT_OR_COLUMN, DatabaseObjectTypes.db_View, oErrors, SqlObjectType.SQLObjView)
        End If

        If g_oUserSettings.CheckStoredProcs = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.OBJECT_OR_COLUMN, DatabaseObjectTypes.db_StoredProcedure, oErrors, SqlObjectType.SQLObjStoredProcedure)
        End If

        If g_oUserSettings.CheckSynonyms = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.OBJECT_OR_COLUMN, DatabaseObjectTypes.db_Synonym, oErrors, SqlObjectType.SQLObjSynonym)
        End If

        If g_oUserSettings.CheckSequences = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.OBJECT_OR_COLUMN, DatabaseObjectTypes.db_SequenceObject, oErrors, SqlObjectType.SQLObjSequence)
        End If

        If ComparisonEdition <> TSQL.ServerEdition.SQLAzure Then
            If g_oUserSettings.CheckServiceBrokerRemoteServiceBindings = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.REMOTE_SERVICE_BINDING, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjServiceBrokerRemoteServiceBinding)
            End If

            If g_oUserSettings.CheckServiceBrokerRoutes = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.ROUTE, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjServiceBrokerRoute)
            End If
        End If

        If g_oUserSettings.CheckSchemas = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.SCHEMA, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjSchema)
        End If

        If ComparisonEdition <> TSQL.ServerEdition.SQLAzure Then
            If g_oUserSettings.CheckServiceBrokerServices = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.SERVICE, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjServiceBrokerService)
            End If

            If g_oUserSettings.CheckServiceBrokerContracts = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.SERVICE_CONTRACT, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjServiceBrokerContract)
            End If

            If g_oUserSettings.CheckSymmetricKeys = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.SYMMETRIC_KEY, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjSymmetricKeys)
            End If
        End If

        If g_oUserSettings.CheckUserDefinedDataTypes = True Then
            NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.TYPE, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjUserDefinedDatatype)
        End If

        If ComparisonEdition <> TSQL.ServerEdition.SQLAzure Then
            If g_oUserSettings.CheckXMLSchemaCollections = True Then
                NoPermissionsDiffer2005_SortOutDifferences(PermissionClass.XML_SCHEMA_COLLECTION, DatabaseObjectTypes.NotApplicable, oErrors, SqlObjectType.SQLObjXMLSchemaCollection)
            End If
        End If

        ' True only when no enabled class added an entry.
        oErrors = SortOutCollection(oErrors)
        Return (oErrors.Count = 0)
    End Function

#End Region

    ''' <summary>
    ''' Builds, for source and target, a query that lists a table's or view's indexes and
    ''' user-created statistics as schema, obj_name, child_name and IsStatistics, wrapped in an
    ''' outer select of ColumnList. Three variants are built per side: one on sysindexes below
    ''' SQL2005_VN, one on catalog views from SQL2005_VN, and from SQL2012_VN the catalog form with
    ''' file tables removed from the index rows. Each side gets the variant for its own major
    ''' version. A non-empty SchemaObjectNameChildName filters to one name; otherwise an ordering is
    ''' added.
    ''' </summary>
    Friend Sub GetIndexSQL(ByRef SQL_Target As String, ByRef SQL_Source As String, ByVal ObjType As CompareDatabases.DatabaseObjectTypes, ByVal SchemaObjectNameChildName As String, ByVal ColumnList As String)
        Dim strTableSchema As String
        Dim strTableName As String
        Dim strIndexName As String

        ' Each builder opens a derived table, which a later section closes with ')r', so the outer
        ' filter and ordering can use the inner column aliases.
        Dim SQL_Target_old As New StringBuilder("select " & ColumnList & " from (")
        Dim SQL_Source_old As New StringBuilder("select " & ColumnList & " from (")

        Dim SQL_Target_080 As New StringBuilder("select " & ColumnList & " from (")
        Dim SQL_Source_080 As New StringBuilder("select " & ColumnList & " from (")

        Dim SQL_Target_110_V11 As New StringBuilder("select " & ColumnList & " from (")
        Dim SQL_Source_110_V11 As New StringBuilder("select " & ColumnList & " from (")

        ' Scratch builder: its text is copied into the variants and then emptied with Length = 0
        ' before the next section is written.
        Dim SQLSectionTables080 As New StringBuilder
        SQLSectionTables080.Append("select [schema]=sch.name,obj_name=so.[name],child_name=si.[name],IsStatistics=0")
        SQLSectionTables080.Append(" from sys.indexes si join sys.objects so on so.[object_id]=si.[object_id] join sys.schemas sch on sch.[schema_id]=so.[schema_id]")
        SQL_Target_080.Append(SQLSectionTables080.ToString)
        SQL_Source_080.Append(SQLSectionTables080.ToString)
        SQL_Target_110_V11.Append(SQLSectionTables080.ToString)
        SQL_Source_110_V11.Append(SQLSectionTables080.ToString)
        ' The catalog variants now hold only the first select and its FROM, and each gets its own
        ' WHERE before the shared conditions are appended.
        SQLSectionTables080.Length = 0

        SQL_Target_080.Append(" where so.[type]='U'")
        SQL_Source_080.Append(" where so.[type]='U'")

        ' The 2012-and-later variants left join sys.tables and drop rows whose is_filetable is 1;
        ' isnull keeps rows without a sys.tables match, such as view indexes.
        SQL_Target_110_V11.Append(" left join sys.tables st on st.object_id = si.object_id")
        SQL_Target_110_V11.Append(" where so.[type]='U' and isnull(st.is_filetable,0)=0")

        SQL_Source_110_V11.Append(" left join sys.tables st on st.object_id = si.object_id")
        SQL_Source_110_V11.Append(" where so.[type]='U' and isnull(st.is_filetable,0)=0")


        ' These conditions start with 'and', so they extend whichever WHERE each variant already
        ' has.
        SQLSectionTables080.Append(" and so.is_ms_shipped=0")
        SQLSectionTables080.Append(" and si.is_hypothetical=0")
        SQLSectionTables080.Append(" and si.[type]in (1,2,3,5,6)") 'Indexes, Not Statistics
        SQLSectionTables080.Append(" and si.is_unique_constraint=0")
        SQLSectionTables080.Append(" and si.is_primary_key=0")
        ' Drops indexes named MSmerge_index_ followed by a suffix that isnumeric accepts; other
        ' names fall to else 0 and stay. E.g. MSmerge_index_123 is dropped, while
        ' MSmerge_index_abc and IX_Orders are kept.
        SQLSectionTables080.Append(" and 0 = case when left(si.[name],len('MSmerge_index_'))='MSmerge_index_' then")
        SQLSectionTables080.Append(" isnumeric(substring(si.[name],len('MSmerge_index_')+1,len(si.[name])))")
        SQLSectionTables080.Append(" else 0 end")

        ' Each configured prefix adds a NOT LIKE test on the object name, with quotes doubled;
        ' e.g. prefix conflict_ adds and so.name not like 'conflict_%'. Underscores and percent
        ' signs in a prefix act as LIKE wildcards.
        If Me.ReplicationConflictTableNamePrefixes.Count <> 0 Then
            For Each strPrefix As String In Me.ReplicationConflictTableNamePrefixes
                SQLSectionTables080.Append(" and so.name not like '" & Replace(strPrefix, "'", "''") & "%'")
            Next
        End If

        'Now statistics
        SQLSectionTables080.Append(" union all")
        ' The second branch of the union lists user-created statistics from sys.stats; the prefix
        ' and MSmerge filters above apply only to the index branch, and this branch has no
        ' file-table test.
        SQLSectionTables080.Append(" select [schema]=sch.name,obj_name=so.[name],child_name=si.[name],IsStatistics=1")
        SQLSectionTables080.Append(" from sys.stats si join sys.objects so on so.[object_id]=si.[object_id] join sys.schemas sch on sch.[schema_id]=so.[schema_id]")
        SQLSectionTables080.Append(" where so.[type]='U'")
        SQLSectionTables080.Append(" and so.is_ms_shipped=0")
        SQLSectionTables080.Append(" and si.auto_created=0")
        SQLSectionTables080.Append(" and si.auto_created=0")
        SQLSectionTables080.Append(" and si.user_created=1")
        ' Closes the derived table opened by each catalog builder.
        SQLSectionTables080.Append(")r")

        SQL_Target_080.Append(SQLSectionTables080.ToString)
        SQL_Source_080.Append(SQLSectionTables080.ToString)
        SQL_Target_110_V11.Append(SQLSectionTables080.ToString)
        SQL_Source_110_V11.Append(SQLSectionTables080.ToString)
        SQLSectionTables080.Length = 0

        ' The variant below SQL2005_VN reads sysindexes and derives schema and names through
        ' metadata functions; IsStatistics comes from indexproperty and becomes 0 when that
        ' returns NULL.
        SQLSectionTables080.Append("select [schema]=user_name(objectproperty(sysi.id,'OwnerId')),obj_name=object_name(sysi.id),child_name=sysi.[name],IsStatistics=isnull(indexproperty(sysi.id,sysi.[name],'IsStatistics'),0)")
        SQLSectionTables080.Append(" from sysindexes sysi ")
        SQLSectionTables080.Append(" where objectproperty(id,'IsUserTable')=1")
        SQLSectionTables080.Append(" and objectproperty(id,'IsMSShipped')=0")
        SQLSectionTables080.Append(" and indexproperty(sysi.id,sysi.[name],'IsAutoStatistics')=0")
        SQLSectionTables080.Append(" and indexproperty(sysi.id,sysi.[name],'IsHypothetical')=0")
        SQLSectionTables080.Append(" and indid not in (0,255)")
        ' Drops rows whose name, qualified by the owner, resolves to a primary key or unique
        ' constraint object; the 'is null' arm keeps indexes whose name resolves to no object at
        ' all.
        SQLSectionTables080.Append(" and (objectproperty(object_id('[' + user_name(objectproperty(sysi.id,'OwnerId')) + '].[' + sysi.[name] + ']'),'IsPrimaryKey')=0 or objectproperty(object_id('[' + user_name(objectproperty(sysi.id,'OwnerId')) + '].[' + sysi.[name] + ']'),'IsPrimaryKey') is null)")
        SQLSectionTables080.Append(" and (objectproperty(object_id('[' + user_name(objectproperty(sysi.id,'OwnerId')) + '].[' + sysi.[name] + ']'),'IsUniqueCnst')=0 or objectproperty(object_id('[' + user_name(objectproperty(sysi.id,'OwnerId')) + '].[' + sysi.[name] + ']'),'IsUniqueCnst') is null)")
        SQLSectionTables080.Append(")r")
        SQL_Target_old.Append(SQLSectionTables080.ToString)
        SQL_Source_old.Append(SQLSectionTables080.ToString)

        ' Any type other than db_TableIndex is handled as a view. StringBuilder.Replace rewrites
        ' every occurrence, so in the catalog variants both the index and the statistics branches
        ' switch from 'U' to 'V'.
        If ObjType = DatabaseObjectTypes.db_TableIndex Then
            'Right as is
        Else
            'For Views
            SQL_Target_110_V11.Replace(" where so.[type]='U'", " where so.[type]='V'")
            SQL_Source_110_V11.Replace(" where so.[type]='U'", " where so.[type]='V'")
            SQL_Target_080.Replace(" where so.[type]='U'", " where so.[type]='V'")
            SQL_Source_080.Replace(" where so.[type]='U'", " where so.[type]='V'")
            SQL_Target_old.Replace(" where objectproperty(id,'IsUserTable')=1", " where objectproperty(id,'IsView')=1")
            SQL_Source_old.Replace(" where objectproperty(id,'IsUserTable')=1", " where objectproperty(id,'IsView')=1")
        End If
        ' Len's Integer result is converted to Boolean, so any non-empty string takes the filtered
        ' branch, and an empty or Nothing string gets the ordering.
        If Len(SchemaObjectNameChildName) Then
            strTableSchema = String.Empty
            strTableName = String.Empty
            strIndexName = String.Empty

            ' The first call fills strTableSchema and strTableName from the whole string; the
            ' second splits strTableName into strTableName and strIndexName, with the same
            ' variable passed as both input and output.
            SeperateOwnerNameFromString(SchemaObjectNameChildName, strTableSchema, strTableName)
            SeperateOwnerNameFromString(strTableName, strTableName, strIndexName)
            strTableSchema = Replace(strTableSchema, "'", "''")
            strTableName = Replace(strTableName, "'", "''")
            strIndexName = Replace(strIndexName, "'", "''")
            ' The filter applies outside the derived table, on its aliases, with quotes doubled,
            ' and no order by is added in this branch.
            SQL_Target_110_V11.Append(" where [schema]='" & strTableSchema & "' and obj_name='" & strTableName & "' and child_name='" & strIndexName & "'")
            SQL_Source_110_V11.Append(" where [schema]='" & strTableSchema & "' and obj_name='" & strTableName & "' and child_name='" & strIndexName & "'")
            SQL_Target_080.Append(" where [schema]='" & strTableSchema & "' and obj_name='" & strTableName & "' and child_name='" & strIndexName & "'")
            SQL_Source_080.Append(" where [schema]='" & strTableSchema & "' and obj_name='" & strTableName & "' and child_name='" & strIndexName & "'")
            SQL_Target_old.Append(" where [schema]='" & strTableSchema & "' and obj_name='" & strTableName & "' and child_name='" & strIndexName & "'")
            SQL_Source_old.Append(" where [schema]='" & strTableSchema & "' and obj_name='" & strTableName & "' and child_name='" & strIndexName & "'")
        Else
            ' Ordinals refer to the outer select list, so the first three columns of ColumnList
            ' decide the sort.
            SQL_Target_110_V11.Append(" order by 1,2,3")
            SQL_Source_110_V11.Append(" order by 1,2,3")
            SQL_Target_080.Append(" order by 1,2,3")
            SQL_Source_080.Append(" order by 1,2,3")
            SQL_Target_old.Append(" order by 1,2,3")
            SQL_Source_old.Append(" order by 1,2,3")
        End If

        ' Target and source are chosen separately, so a 2012-or-later target with a pre-2005
        ' source gets the file-table-aware query on one side and the sysindexes query on the
        ' other; the SQL2016_VN and SQL2012_VN branches both take the same variant.
        If mvarServerTargetMajorVersion >= SQL2016_VN Then
            SQL_Target = SQL_Target_110_V11.ToString
        ElseIf mvarServerTargetMajorVersion >= SQL2012_VN Then
            SQL_Target = SQL_Target_110_V11.ToString
        ElseIf mvarServerTargetMajorVersion >= SQL2005_VN Then
            SQL_Target = SQL_Target_080.ToString
        Else
            SQL_Target = SQL_Target_old.ToString
        End If

        If mvarServerSourceMajorVersion >= SQL2016_VN Then
            SQL_Source = SQL_Source_110_V11.ToString
        ElseIf mvarServerSourceMajorVersion >= SQL2012_VN Then
            SQL_Source = SQL_Source_110_V11.ToString
        ElseIf mvarServerSourceMajorVersion >= SQL2005_VN Then
            SQL_Source = SQL_Source_080.ToString
        Else
            SQL_Source = SQL_Source_old.ToString
        End If
    End Sub

    ''' <summary>
    ''' Fetches the named index's structure on ExecuteOn with GetIndexAsStructure and returns the
    ''' text that the structure-taking GetIndexDefinition overload produces from it.
    ''' </summary>
    Friend Function GetIndexDefinition(ByVal ExecuteOn As TSQL.Server, ByVal Schema As String, ByVal TableName As String, ByVal IndexName As String, ByVal IsTable As Boolean) As String
        Dim strDef As String
        strDef = GetIndexDefinition(GetIndexAsStructure(ExecuteOn, Schema, TableName, IsTable, False, IndexName))
        Return strDef
    End Function

#End Region

End Class
