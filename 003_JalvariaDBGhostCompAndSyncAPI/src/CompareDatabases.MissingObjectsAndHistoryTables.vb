Imports System.Text
Imports System.Text.RegularExpressions
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Localization
Imports Jalvaria.DBGhost.DBG_Features
Imports System.IO

Partial Friend Class CompareDatabases
#Region " Module-Level Declarations "
    ''' <summary>
    ''' These are SQL Server major version numbers. 11 is SQL Server 2012, where is_filetable first
    ''' appears, and 13 is SQL Server 2016, where temporal_type first appears. The queries test
    ''' these before referring to either column.
    ''' </summary>
    Private Const SQL2012_VN As Int32 = 11
    Private Const SQL2016_VN As Int32 = 13

#End Region
#Region " NoAssembliesDiffer "

    ''' <summary>
    ''' Returns True when every assembly present on both servers has the same owner, permission set,
    ''' visibility and file bytes. Each differing name is added once to AssembliesThatDiffer, and
    ''' the target's properties are kept in g_dicAssembliesTarget.
    ''' </summary>
    Public Function NoAssembliesDiffer(ByRef AssembliesThatDiffer As Collection) As Boolean
        Dim aSourceFile, aTargetFile As Byte()
        Dim bNext As Byte
        Dim AssembliesInSource, AssembliesInTarget As Dictionary(Of String, CompAndSync.AssemblyProperties)
        Dim fJustReturnFalse As Boolean
        Dim sPrevAssemblyName, sName As String
        Dim dAssemKvp As KeyValuePair(Of String, CompAndSync.AssemblyProperties)
        Dim assemblyProps1, assemblyProps2 As CompAndSync.AssemblyProperties
        Dim iParentIndex, iFileIndex As Int32

        ' A stop request returns False, meaning "differences exist", and leaves
        ' AssembliesThatDiffer as the caller passed it.
        If g_oUserSettings.StopProcessing Then Return False

        sPrevAssemblyName = String.Empty

        'Assemblies that have been added to Source
        'Assemblies that have been deleted from Source
        'Assemblies that have been amended in Source

        AssembliesThatDiffer = New Collection

        'Get the Assemblies in the Source DB
        AssembliesInSource = GetAssemblies(TSQL.Server.Source)
        If g_oUserSettings.StopProcessing Then Return False

        ' An empty side returns True with an empty collection. Only assemblies present on both
        ' servers are compared, so added or removed assemblies are never reported here.
        If AssembliesInSource.Count = 0 Then
            Return True
        End If

        'Get the Assemblies in the Target DB
        AssembliesInTarget = GetAssemblies(TSQL.Server.Target)

        If AssembliesInTarget.Count = 0 Then
            Return True
        End If

        ' Assemblies found only in the source are skipped, and those only in the target are never
        ' visited.
        For Each dAssemKvp In AssembliesInSource

            assemblyProps1 = dAssemKvp.Value

            If AssembliesInTarget.ContainsKey(dAssemKvp.Key) Then
                'The assembly exists in the source & target
                sName = assemblyProps1.Name
                assemblyProps2 = AssembliesInTarget.Item(dAssemKvp.Key)

                ' True means no difference has been found yet. Every later check is gated on it,
                ' so a name is added at most once per assembly.
                fJustReturnFalse = True


                'Owner
                If assemblyProps1.AUTHORIZATION <> assemblyProps2.AUTHORIZATION Then
                    'Assembly Owner differs - moving on to next assembly
                    'Assembly Comparison fails!
                    AssembliesThatDiffer.Add(sName)
                    fJustReturnFalse = False
                End If

                'Permission Set
                If fJustReturnFalse AndAlso assemblyProps1.PermissionSet <> assemblyProps2.PermissionSet Then
                    'Assembly Permission Set differs - moving on to next assembly
                    'Assembly Comparison fails!
                    AssembliesThatDiffer.Add(sName)
                    fJustReturnFalse = False
                End If

                'Visibility
                If fJustReturnFalse AndAlso assemblyProps1.Visibility <> assemblyProps2.Visibility Then
                    'Assembly Visibility differs - moving on to next assembly
                    'Assembly Comparison fails!
                    AssembliesThatDiffer.Add(sName)
                    fJustReturnFalse = False
                End If

                'Number of Files
                If fJustReturnFalse AndAlso assemblyProps1.FileContents.Count <> assemblyProps2.FileContents.Count Then
                    'The assembly has a different # of files than the one in the target -
                    'no need to check any files - already know we will be dropping & re-creating it!
                    AssembliesThatDiffer.Add(sName)
                    fJustReturnFalse = False
                End If

                'Files
                If fJustReturnFalse Then

                    'loop through each file in the Source
                    For iParentIndex = 1 To assemblyProps1.FileContents.Count

                        aSourceFile = DirectCast(assemblyProps1.FileContents.Item(iParentIndex), Byte())
                        aTargetFile = DirectCast(assemblyProps2.FileContents.Item(iParentIndex), Byte())

                        'Check files are the same length
                        If aSourceFile.Length <> aTargetFile.Length Then
                            AssembliesThatDiffer.Add(sName)
                            fJustReturnFalse = False
                        End If

                        'Check file contents are the same
                        If fJustReturnFalse Then
                            iFileIndex = 0
                            For Each bNext In aSourceFile
                                If bNext <> aTargetFile(iFileIndex) Then
                                    AssembliesThatDiffer.Add(sName)
                                    fJustReturnFalse = False
                                    Exit For 'file, not file group
                                End If
                                iFileIndex += 1
                            Next bNext
                        End If

                        'Files not the same - no need to carry on searching for differences - we already know we are going to drop/create the assembly.
                        If Not fJustReturnFalse Then
                            Exit For
                        End If

                    Next iParentIndex

                End If


                If Not fJustReturnFalse Then
                    'The current assembly is different to the one in the target, 
                    'Add the current assembly in the target, to be used to add the permissions in the target, once we have dropped the current assembly in the target.
                    g_dicAssembliesTarget.Add(dAssemKvp.Key, assemblyProps2)
                End If

            End If

        Next dAssemKvp

        ' Only this path sorts. The early returns hand back an empty collection unsorted.
        AssembliesThatDiffer = SortOutCollection(AssembliesThatDiffer)

        'Return no differences
        Return AssembliesThatDiffer.Count = 0
    End Function

#End Region
#Region " Missing Procs "
    ''' <summary>
    ''' Returns True when no stored procedure is missing from the side chosen by InTarget. When some
    ''' are missing from the target and the task synchronizes, the source definitions are loaded so
    ''' they can be created; compare-only tasks skip that load. The next three functions follow the
    ''' same pattern.
    ''' </summary>
    Friend Function NoSPsMissing(ByRef MissingSPs As Collection, ByVal InTarget As Boolean) As Boolean
        Dim bNoneMissing As Boolean

        bNoneMissing = NoneMissing(MissingSPs, DatabaseObjectTypes.db_StoredProcedure, InTarget)

        If InTarget AndAlso Not bNoneMissing Then
            Select Case g_oUserSettings.Task
                Case CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize, CompAndSync.ProcessTasks.CompareAndSynchronize, CompAndSync.ProcessTasks.EncryptDatabase
                    FillSourceStoredProcsDictionary()
            End Select
        End If

        Return bNoneMissing

    End Function

    Friend Function NoAggregateFunctionsMissing(ByRef MissingAggregateFunctions As Collection, ByVal InTarget As Boolean) As Boolean

        Dim bNoneMissing As Boolean

        bNoneMissing = NoneMissing(MissingAggregateFunctions, DatabaseObjectTypes.db_AggregateFunction, InTarget)

        If InTarget AndAlso Not bNoneMissing Then
            Select Case g_oUserSettings.Task
                Case CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize, CompAndSync.ProcessTasks.CompareAndSynchronize, CompAndSync.ProcessTasks.EncryptDatabase
                    FillSourceAggregateFunctionsDictionary()
            End Select
        End If

        Return bNoneMissing

    End Function

    Friend Function NoUDFsMissing(ByRef MissingUDFs As Collection, ByVal InTarget As Boolean) As Boolean

        Dim bNoneMissing As Boolean

        bNoneMissing = NoneMissing(MissingUDFs, DatabaseObjectTypes.db_UserDefinedFunction, InTarget)

        If InTarget AndAlso Not bNoneMissing Then
            Select Case g_oUserSettings.Task
                Case CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize, CompAndSync.ProcessTasks.CompareAndSynchronize, CompAndSync.ProcessTasks.EncryptDatabase
                    FillSourceFunctionsDictionary()
            End Select
        End If

        Return bNoneMissing

    End Function

    Friend Function NoViewsMissing(ByRef MissingViews As Collection, ByVal InTarget As Boolean) As Boolean

        Dim bNoneMissing As Boolean

        bNoneMissing = NoneMissing(MissingViews, DatabaseObjectTypes.db_View, InTarget)

        If InTarget AndAlso Not bNoneMissing Then
            Select Case g_oUserSettings.Task
                Case CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize, CompAndSync.ProcessTasks.CompareAndSynchronize, CompAndSync.ProcessTasks.EncryptDatabase
                    ' IIf(a, a, b) gives the same result as a Or b. For example, CheckSchema False
                    ' with OverRide True passes True.
                    FillSourceViewsDictionary(CBool(IIf(g_oUserSettings.CheckSchemaForDifferencesWithinObjects, g_oUserSettings.CheckSchemaForDifferencesWithinObjects, _
                                                          g_oUserSettings.OverRideCheckViewsForDifferences)))
            End Select
        End If

        Return bNoneMissing

    End Function

#End Region
#Region " Helper Functions For MissingAndNotMissing "

#Region " CASE STATEMENT - Takes the ParentTableName, Object Type and retturns the correct Script "


    ''' <summary>
    ''' Builds the query that lists one child type per user table as owner, table_name and a name
    ''' column, for the given server version.
    ''' </summary>
    Private Function NotMissingForChildObjectsOfTablesSQL(ByVal MajorVersion As Int32, ByVal sOwnerObjectName As String, ByVal ObjType As CompAndSync.SqlObjectType, ByVal ObjColName As String, ByVal KeyType As KeyTypes) As String

        Dim objSQL As New SQL_Functions
        Dim sTSQL, sOwner, sObject As String

        sOwner = String.Empty
        sObject = String.Empty

        Select Case ObjType
            Case CompAndSync.SqlObjectType.SQLObjColumn
                ' A non-empty sOwnerObjectName limits the query to that table. Single quotes are
                ' doubled because the name sits inside an object_id('...') string literal.
                If Len(sOwnerObjectName) Then
                    SeperateOwnerNameFromString(sOwnerObjectName, sOwner, sObject)
                End If

                ' The left join with isnull keeps a column even when sys.tables has no matching
                ' row. A temporal_type of 1 marks a history table.
                If MajorVersion >= SQL2012_VN Then
                    sTSQL = "select [owner]=sch.name,table_name=so.name,COLUMN_NAME=sc.name " & _
                                "from sys.columns sc " & _
                                "join sys.objects so on so.[object_id]=sc.[object_id] and so.type='U' " & _
                                "join sys.schemas sch on sch.[schema_id]=so.[schema_id] " & _
                                "left join sys.tables st on so.object_id = st.object_id " & _
                                "where isnull(st.is_filetable,0) = 0"
                    If MajorVersion >= SQL2016_VN Then
                        sTSQL &= " and isnull(st.temporal_type,0) <> 1"
                    End If

                    If Len(sOwnerObjectName) Then
                        sTSQL = sTSQL & " and so.[object_id]=object_id('[" & Replace(sOwner, "'", "''") & "].[" & Replace(sObject, "'", "''") & "]')"
                    End If
                    ' Columns come back in descending column_id order within each table, and
                    ' missing columns are reported in that order.
                    sTSQL = sTSQL & " order by 1,2,sc.column_id desc"
                ElseIf MajorVersion >= SQL2005_VN Then
                    sTSQL = "select [owner]=sch.name,table_name=so.name,COLUMN_NAME=sc.name " & _
                                "from sys.columns sc " & _
                                "join sys.objects so on so.[object_id]=sc.[object_id] and so.type='U' " & _
                                "join sys.schemas sch on sch.[schema_id]=so.[schema_id]"

                    ' This branch has no WHERE of its own, so the single-table filter has to start
                    ' one rather than append with AND.
                    If Len(sOwnerObjectName) Then
                        sTSQL = sTSQL & " where so.[object_id]=object_id('[" & Replace(sOwner, "'", "''") & "].[" & Replace(sObject, "'", "''") & "]')"
                    End If
                    sTSQL = sTSQL & " order by 1,2,sc.column_id desc"
                Else
                    ' Before SQL Server 2005 the name column takes the caller's ObjColName as its
                    ' alias. The later branches always call it COLUMN_NAME, so the caller must
                    ' pass that name or the reader lookup by ObjColName fails.
                    sTSQL = "select owner=user_name(objectproperty(id,'OwnerID'))," & _
                                "table_name=object_name(id)," & _
                                "[" & ObjColName & "]=[name] " & _
                                "from syscolumns where objectproperty(id,'IsUserTable')=1 and object_name(id)<>'dtproperties'"
                    If Len(sOwnerObjectName) Then
                        sTSQL = sTSQL & " and id=object_id('[" & Replace(sOwner, "'", "''") & "].[" & Replace(sObject, "'", "''") & "]')"
                    End If
                    sTSQL = sTSQL & " order by 1,2,colorder desc"
                End If
            Case CompAndSync.SqlObjectType.SQLObjCheck
                ' Unlike columns, checks and keys ignore sOwnerObjectName and always list every
                ' table.
                If MajorVersion <= SQL2000_VN Then
                    sTSQL = objSQL.Get_AllChecks()
                Else
                    sTSQL = "select [owner]=sch.name,table_name=so2.name,CONSTRAINT_NAME=so1.[name]" & _
                                " from sys.objects so1 join sys.objects so2 on so2.[object_id]=so1.parent_object_id" & _
                                    " join sys.schemas sch on sch.[schema_id]=so1.[schema_id]"
                    ' The join is added only where the filters below need st, since is_filetable
                    ' does not exist before 2012.
                    If MajorVersion >= SQL2012_VN Then
                        sTSQL &= " left join sys.tables st on st.object_id = so2.object_id"
                    End If

                    sTSQL = sTSQL & " where so2.type='U' and so1.is_ms_shipped=0 and so1.[type]='C'"
                    If MajorVersion >= SQL2012_VN Then
                        sTSQL &= " and isnull(st.is_filetable,0) = 0"
                    End If
                    If MajorVersion >= SQL2016_VN Then
                        sTSQL &= " and isnull(st.temporal_type,0) <> 1"
                    End If
                End If

            ' Both key object types are told apart by KeyType, not by ObjType.
            Case CompAndSync.SqlObjectType.SQLObjKey, CompAndSync.SqlObjectType.SQLObjFKey
                Select Case KeyType
                    Case KeyTypes.ForeignKey
                        'SET UP SQL TO GET LIST OF NOT MISSING TARGET FOREIGN KEYS
                        If MajorVersion <= SQL2000_VN Then
                            sTSQL = objSQL.Get_Keys("'FOREIGN KEY'")
                        Else
                            sTSQL = "select [owner]=sch.name,table_name=so2.name,CONSTRAINT_NAME=so1.[name]" & _
                                        " from sys.objects so1 join sys.objects so2 on so2.[object_id]=so1.parent_object_id" & _
                                            " join sys.schemas sch on sch.[schema_id]=so1.[schema_id]"
                            If MajorVersion >= SQL2012_VN Then
                                sTSQL &= " left join sys.tables st on so2.object_id = st.object_id"
                            End If

                            sTSQL = sTSQL & " where so2.type='U' and so1.is_ms_shipped=0 and so1.[type]='F'"
                            If MajorVersion >= SQL2012_VN Then
                                sTSQL &= " and isnull(st.is_filetable,0) = 0"
                            End If
                            If MajorVersion >= SQL2016_VN Then
                                sTSQL &= " and isnull(st.temporal_type,0) <> 1"
                            End If
                        End If
                    Case KeyTypes.PrimaryKey
                        'SET UP SQL TO GET LIST OF NOT MISSING TARGET PRIMARY KEYS
                        If MajorVersion <= SQL2000_VN Then
                            sTSQL = objSQL.Get_Keys("'PRIMARY KEY'")
                        Else
                            sTSQL = "select [owner]=sch.name,table_name=so2.name,CONSTRAINT_NAME=so1.[name]" & _
                                        " from sys.objects so1 join sys.objects so2 on so2.[object_id]=so1.parent_object_id" & _
                                            " join sys.schemas sch on sch.[schema_id]=so1.[schema_id]"
                            If MajorVersion >= SQL2012_VN Then
                                sTSQL &= " left join sys.tables st on so2.object_id = st.object_id"
                            End If

                            sTSQL = sTSQL & " where so2.type='U' and so1.is_ms_shipped=0 and so1.[type]='PK'"
                            If MajorVersion >= SQL2012_VN Then
                                sTSQL &= " and isnull(st.is_filetable,0) = 0"
                            End If
                            If MajorVersion >= SQL2016_VN Then
                                sTSQL &= " and isnull(st.temporal_type,0) <> 1"
                            End If
                            'exclude keys of replication tables.
                            sTSQL = sTSQL & " and so2.name not like 'MSpeer_%'"
                        End If
                    ' Any key type other than foreign or primary is queried as a unique constraint
                    ' ('UQ').
                    Case Else
                        'SET UP SQL TO GET LIST OF NOT MISSING TARGET UNIQUE KEYS
                        If MajorVersion <= SQL2000_VN Then
                            sTSQL = objSQL.Get_Keys("'UNIQUE'")
                        Else
                            sTSQL = "select [owner]=sch.name,table_name=so2.name,CONSTRAINT_NAME=so1.[name]" & _
                                        " from sys.objects so1 join sys.objects so2 on so2.[object_id]=so1.parent_object_id" & _
                                            " join sys.schemas sch on sch.[schema_id]=so1.[schema_id]"
                            If MajorVersion >= SQL2012_VN Then
                                sTSQL &= " left join sys.tables st on so2.object_id = st.object_id"
                            End If

                            sTSQL = sTSQL & " where so2.type='U' and so1.is_ms_shipped=0 and so1.[type]='UQ'"
                            If MajorVersion >= SQL2012_VN Then
                                sTSQL &= " and isnull(st.is_filetable,0) = 0"
                            End If
                            If MajorVersion >= SQL2016_VN Then
                                sTSQL &= " and isnull(st.temporal_type,0) <> 1"
                            End If
                        End If
                End Select

            Case Else
                ' Any other object type throws.
                Throw New Exception("Object type not handled - " & ObjType.ToString)
        End Select

        Return sTSQL
    End Function

#End Region

    ''' <summary>
    ''' Reports child objects that exist on the other side but are absent on the side chosen by
    ''' InTarget. The checked side is loaded into a dictionary of table to child names. Each row of
    ''' the other side not found there is added as "[owner].[table].[child]". Returns True when
    ''' nothing is missing.
    ''' </summary>
    Private Function NotMissingForChildObjectsOfTables(ByRef MissingObjects As Collection, ByVal InTarget As Boolean, ByVal ObjType As CompAndSync.SqlObjectType, _
                                            ByVal ObjColName As String, ByVal KeyType As KeyTypes, ByVal sOwnerObjectName As String) As Boolean
        ' Param - sOwnerObjectName - if length is zero, then search for MissingObjects for ALL the tables; 
        '           if length is > zero then search for MissingObjects only for the table with this name.

        If g_oUserSettings.StopProcessing Then Return False

        Dim readerOwnerTable As SqlClient.SqlDataReader = Nothing
        Try

            Dim sTSQL As String
            Dim objSQL As New SQL_Functions
            Dim sOptions As String = String.Empty
            Dim dicTableList As New Dictionary(Of String, List(Of String))
            Dim sChildObjectColValue As String
            Dim sOwnerTableKey As String
            Dim lSourceColValuesToIgnore As List(Of String)

            MissingObjects = New Collection

            If Len(sOwnerObjectName) = 0 Then
                If g_oUserSettings.StopProcessing Then Return False
            End If

            ' Each query is built for the version of the server it runs on. The checked side is
            ' read first, and the later query swaps both the version and the server.
            sTSQL = NotMissingForChildObjectsOfTablesSQL(CInt(IIf(InTarget, ServerTargetMajorVersion, ServerSourceMajorVersion)), sOwnerObjectName, ObjType, ObjColName, KeyType)

            If Not mvarTSQL.ExecuteWithRs(IIf(InTarget, TSQL.Server.Target, TSQL.Server.Source), sTSQL, sOptions, readerOwnerTable) Then
                Throw New Exception(sOptions)
            End If

            ' Loop around each Source table/child-object pair and load the child-objects into a collection for that table.
            Do While readerOwnerTable.Read
                ' A stop throws rather than returning False, so the caller gets an exception
                ' instead of a result. Finally still closes the reader.
                If g_oUserSettings.StopProcessing Then
                    Throw New Exception()
                End If

                ' Both loops must apply the same case rule, because the dictionary keys and
                ' List.Contains compare ordinally. With case ignored, "[DBO].[Orders]" and
                ' "[dbo].[orders]" become the same key.
                If mvarDBIsCaseSensitive Then
                    ' Database is case-sensitive, hence the DBG option "don't ignore case" has been set.  Use Object names as-is.
                    sOwnerTableKey = ("[" & readerOwnerTable.Item("owner") & "].[" & readerOwnerTable.Item("table_name") & "]")
                    sChildObjectColValue = CStr(readerOwnerTable.Item(ObjColName))
                Else
                    ' Database is case-insensitive, hence the DBG option "don't ignore case" has NOT been set.  Use object names in lowercase.
                    sOwnerTableKey = ("[" & readerOwnerTable.Item("owner") & "].[" & readerOwnerTable.Item("table_name") & "]").ToString.ToLowerInvariant
                    sChildObjectColValue = readerOwnerTable.Item(ObjColName).ToString.ToLowerInvariant
                End If

                If dicTableList.ContainsKey(sOwnerTableKey) Then
                    ' Already have an instance of this table within the dictionary so now just add the current column-list value
                    ' to the collection of values we have already collected for this table.

                    dicTableList(sOwnerTableKey).Add(sChildObjectColValue)
                Else
                    ' This table has not yet had any record added to the dictionary so we create a new collection in which to hold column-list values
                    ' to be kept for later consideration.  We then add the current table to the dictionary along with this collection.

                    ' Add to the collection of column-list values ...
                    lSourceColValuesToIgnore = New List(Of String)
                    lSourceColValuesToIgnore.Add(sChildObjectColValue)

                    ' Add the new collection of column-list values to the dictionary (along with the owner.tablename as the key).
                    dicTableList.Add(sOwnerTableKey, lSourceColValuesToIgnore)
                End If

            Loop ' Get the next record (child-object) to place into the dictionary.

            ' The one reader variable is reused for the next query, so each result is closed
            ' before the next runs. Finally only covers whichever reader is open last.
            readerOwnerTable.Close()

            Dim bIsDboDtpropertiesPKeyInSource As Boolean = False
            ' This check runs only when primary keys are compared for the whole database.
            If KeyType = KeyTypes.PrimaryKey And String.IsNullOrEmpty(sOwnerObjectName) Then
                'More than one PK in a dtprops table are missing/extra/both so we need to know roughly database design for dtprops table
                'if the source has the dbo.dtpropertiesPK then do not consider this key as a missing or extra in both of them
                sTSQL = "select isnull(object_id('dbo.pk_dtproperties'),0)"
                If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sTSQL, sOptions, readerOwnerTable) Then
                    Throw New Exception(sOptions)
                End If

                readerOwnerTable.Read()
                bIsDboDtpropertiesPKeyInSource = (readerOwnerTable(0) <> 0)
                readerOwnerTable.Close()
                'just in case the target database has not got a dtproperties table
                If bIsDboDtpropertiesPKeyInSource Then
                    ' The flag is overwritten by the target's answer, so it ends True only when
                    ' both servers have pk_dtproperties.
                    If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sTSQL, sOptions, readerOwnerTable) Then
                        Throw New Exception(sOptions)
                    End If

                    readerOwnerTable.Read()
                    bIsDboDtpropertiesPKeyInSource = (readerOwnerTable(0) <> 0)
                    readerOwnerTable.Close()
                End If
            End If

            sTSQL = NotMissingForChildObjectsOfTablesSQL(CInt(IIf(InTarget, ServerSourceMajorVersion, ServerTargetMajorVersion)), sOwnerObjectName, ObjType, ObjColName, KeyType)

            If Not mvarTSQL.ExecuteWithRs(IIf(InTarget, TSQL.Server.Source, TSQL.Server.Target), sTSQL, sOptions, readerOwnerTable) Then
                Throw New Exception(sOptions)
            End If

            Dim bExcludePrimaryKeyOfDboDtproperties As Boolean = False

            ' Loop around each Target table/child-object pair and exclude any child-objects from the dictionary that are spare in the dictionary
            ' whether or not the table name itself also exists within the dictionary.
            Do While readerOwnerTable.Read
                If g_oUserSettings.StopProcessing Then
                    Throw New Exception()
                End If

                If mvarDBIsCaseSensitive Then
                    ' Database is case-sensitive, hence the DBG option "don't ignore case" has been set.  Use Object names as-is.
                    sOwnerTableKey = ("[" & readerOwnerTable.Item("owner") & "].[" & readerOwnerTable.Item("table_name") & "]")
                    sChildObjectColValue = CStr(readerOwnerTable.Item(ObjColName))
                Else
                    ' Database is case-insensitive, hence the DBG option "don't ignore case" has NOT been set.  Use object names in lowercase.
                    sOwnerTableKey = ("[" & readerOwnerTable.Item("owner") & "].[" & readerOwnerTable.Item("table_name") & "]").ToString.ToLowerInvariant
                    sChildObjectColValue = readerOwnerTable.Item(ObjColName).ToString.ToLowerInvariant
                End If

                ' The names are compared against lowercase literals, so in case-sensitive mode
                ' they are skipped only when they have exactly this case.
                bExcludePrimaryKeyOfDboDtproperties = (bIsDboDtpropertiesPKeyInSource And sOwnerTableKey = "[dbo].[dtproperties]" And sChildObjectColValue = "pk_dtproperties")

                If bExcludePrimaryKeyOfDboDtproperties Then
                    'pass the sync if source contains the dbo.pk_dtproperties primary key 
                    ' and this object is primary key of the dbo.dtproperties table
                ElseIf dicTableList.ContainsKey(sOwnerTableKey) Then
                    ' Target (owner.)table_name pair have been previously added to the dictionary

                    If Not dicTableList(sOwnerTableKey).Contains(sChildObjectColValue) Then
                        ' Source-table-not-missing list does not contain the column-list value currently being checked.
                        ' Add the current child-object-id the list of MissingChildObjects.

                        MissingObjects.Add("[" & readerOwnerTable.Item("owner") & "].[" & readerOwnerTable.Item("table_name") & "].[" & readerOwnerTable.Item(ObjColName) & "]")

                    End If

                Else
                    ' Target (Owner.)table_name (pair) has NOT been added to the dictionary which mean that either ...
                    '   (A) the parent table does not exists at all
                    '   (B) or the parent table exists but has no child-objects on them.

                    If Len(sOwnerObjectName) Then
                        ' Target (Owner.)table_name (pair) also has NO child-objects at all.
                        ' One missing child-object is enough to report for this (Owner.)table_name pair.

                        MissingObjects.Add("[" & readerOwnerTable.Item("owner") & "].[" & readerOwnerTable.Item("table_name") & "].[" & readerOwnerTable.Item(ObjColName) & "]")
                        ' Exit Do leaves the rest of the reader unread, and Finally closes it.
                        Exit Do

                    Else
                        ' Target (Owner.)table_name (pair) also has NO child-objects at all.
                        ' NOTE: In this scnenario, missing columns are left to the Delete Extra tables procedures,
                        ' so only other child-objects are added to the 'MissingObjects' collection here.

                        If ObjType <> CompAndSync.SqlObjectType.SQLObjColumn Then
                            MissingObjects.Add("[" & readerOwnerTable.Item("owner") & "].[" & readerOwnerTable.Item("table_name") & "].[" & readerOwnerTable.Item(ObjColName) & "]")
                        End If
                    End If

                End If

            Loop ' Get the next record (child-object) to place into the dictionary.

            ' Only when extras are sought (objects missing from the source), children of tables in
            ' ExtraTablesNeedToDropThingsFrom are left out.
            If Not InTarget Then
                MissingObjects = RemoveChildObjectsToDoWithExtraTables(MissingObjects)
            End If

            ' Children of history tables are dropped in both directions.
            MissingObjects = RemoveChildObjectsToDoWithAnyPossibleHistoryTables(MissingObjects)

            Return MissingObjects.Count = 0
        Finally
            If readerOwnerTable IsNot Nothing AndAlso Not readerOwnerTable.IsClosed Then
                readerOwnerTable.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Drops entries whose "[owner].[table]" is in ExtraTablesNeedToDropThingsFrom. With no extra
    ''' tables, the same collection is returned. Otherwise a new one is built and the input is left
    ''' unchanged.
    ''' </summary>
    Friend Function RemoveChildObjectsToDoWithExtraTables(ByVal ChildObjects As Collection) As Collection

        ' CALLED FROM: NOT MISSING
        Dim sTableNameFromCollection, sTableOwnerAndNameToCompare As String
        Dim sOwner, sColumn As String
        Dim sChildObjectFromCollection As String
        Dim ChildObjectsNotExtra As Collection
        If ExtraTablesNeedToDropThingsFrom.Count Then
            sOwner = String.Empty
            sTableNameFromCollection = String.Empty
            sColumn = String.Empty
            ChildObjectsNotExtra = New Collection
            For Each sChildObjectFromCollection In ChildObjects
                'Missing Index Column is recorded as:[dbo].[DataLog2].[DateTime].[IX_DataLog2]
                ' But we are now only getting Missing Tables from Source/Not Missing from Target so is recorded as:[dbo].[DataLog2].[DateTime]
                ' Therefore, 3 levels of object must be stripped off to get ...

                SeperateOwnerNameFromString(sChildObjectFromCollection, sOwner, sTableNameFromCollection)
                ' The first split takes off the owner, and this one separates the table from the
                ' child. The key rebuilt below must match the form of the dictionary's keys.
                SeperateOwnerNameFromString(sTableNameFromCollection, sTableNameFromCollection, sColumn)

                sTableOwnerAndNameToCompare = "[" & sOwner & "].[" & sTableNameFromCollection & "]"
                If Not ExtraTablesNeedToDropThingsFrom.ContainsKey(sTableOwnerAndNameToCompare) Then
                    'lets leave in the collection the actual column name/s - not just bare table name.
                    ChildObjectsNotExtra.Add(sChildObjectFromCollection)
                End If
            Next
            Return ChildObjectsNotExtra
        Else
            Return ChildObjects
        End If
    End Function

    ''' <summary>
    ''' Removes, in place, children of tables that are history tables in the target and absent from
    ''' the source. It runs only for a SQL Server 2016 or later target. The collection passed in is
    ''' changed and is also the one returned.
    ''' </summary>
    Friend Function RemoveChildObjectsToDoWithEXTRAHistoryTables(ByVal ChildObjects As Collection) As Collection

        If mvarServerTargetMajorVersion >= SQL2016_VN And TablesTypesInSourceAndTargetDictionary.Count <> 0 Then
            Dim sTableNameFromCollection, sTableOwnerAndNameToCompare As String
            Dim sOwner, sColumn As String
            Dim sChildObjectFromCollection As String

            sOwner = String.Empty
            sTableNameFromCollection = String.Empty
            sColumn = String.Empty

            Dim iTableType As TableTypeInSourceAndTarget

            ' Walking backwards lets Remove(iIndex) run without shifting the items not yet
            ' visited.
            For iIndex As Int32 = ChildObjects.Count To 1 Step -1
                sChildObjectFromCollection = CStr(ChildObjects(iIndex))
                'Missing Index Column is recorded as:[dbo].[DataLog2].[DateTime].[IX_DataLog2]
                ' But we are now only getting Missing Tables from Source/Not Missing from Target so is recorded as:[dbo].[DataLog2].[DateTime]
                ' Therefore, 3 levels of object must be stripped off to get ...

                SeperateOwnerNameFromString(sChildObjectFromCollection, sOwner, sTableNameFromCollection)
                SeperateOwnerNameFromString(sTableNameFromCollection, sTableNameFromCollection, sColumn)

                sTableOwnerAndNameToCompare = "[" & sOwner & "].[" & sTableNameFromCollection & "]"
                If TablesTypesInSourceAndTargetDictionary.ContainsKey(sTableOwnerAndNameToCompare) Then
                    iTableType = TablesTypesInSourceAndTargetDictionary(sTableOwnerAndNameToCompare)
                    If iTableType.Target = TemporalType.History And iTableType.Source = TemporalType.NotExist Then
                        ChildObjects.Remove(iIndex)
                    End If

                End If
            Next iIndex
        End If

        Return ChildObjects
    End Function

    ''' <summary>
    ''' Like the filter above, but removes children of any table that is a history table on either
    ''' side.
    ''' </summary>
    Friend Function RemoveChildObjectsToDoWithAnyPossibleHistoryTables(ByVal ChildObjects As Collection) As Collection

        If mvarServerTargetMajorVersion >= SQL2016_VN And TablesTypesInSourceAndTargetDictionary.Count <> 0 Then
            Dim sTableNameFromCollection, sTableOwnerAndNameToCompare As String
            Dim sOwner, sColumn As String
            Dim sChildObjectFromCollection As String

            sOwner = String.Empty
            sTableNameFromCollection = String.Empty
            sColumn = String.Empty

            Dim iTableType As TableTypeInSourceAndTarget

            For iIndex As Int32 = ChildObjects.Count To 1 Step -1
                sChildObjectFromCollection = CStr(ChildObjects(iIndex))
                'Missing Index Column is recorded as:[dbo].[DataLog2].[DateTime].[IX_DataLog2]
                ' But we are now only getting Missing Tables from Source/Not Missing from Target so is recorded as:[dbo].[DataLog2].[DateTime]
                ' Therefore, 3 levels of object must be stripped off to get ...

                SeperateOwnerNameFromString(sChildObjectFromCollection, sOwner, sTableNameFromCollection)
                SeperateOwnerNameFromString(sTableNameFromCollection, sTableNameFromCollection, sColumn)

                sTableOwnerAndNameToCompare = "[" & sOwner & "].[" & sTableNameFromCollection & "]"
                If TablesTypesInSourceAndTargetDictionary.ContainsKey(sTableOwnerAndNameToCompare) Then
                    iTableType = TablesTypesInSourceAndTargetDictionary(sTableOwnerAndNameToCompare)
                    If iTableType.Source = TemporalType.History Or iTableType.Target = TemporalType.History Then
                        ChildObjects.Remove(iIndex)
                    End If
                End If
            Next iIndex
        End If

        Return ChildObjects
    End Function

    ''' <summary>
    ''' The same filter for bare table names. Entries are used as dictionary keys as they stand, so
    ''' they must already be in "[owner].[table]" form.
    ''' </summary>
    Friend Function RemoveAnyPossibleHistoryTables(ByVal Tables As Collection) As Collection

        If mvarServerTargetMajorVersion >= SQL2016_VN And TablesTypesInSourceAndTargetDictionary.Count <> 0 Then
            Dim TableNameFromCollection As String

            For iIndex As Int32 = Tables.Count To 1 Step -1
                TableNameFromCollection = CStr(Tables(iIndex))

                If TablesTypesInSourceAndTargetDictionary.ContainsKey(TableNameFromCollection) Then
                    Dim iTableType As TableTypeInSourceAndTarget = TablesTypesInSourceAndTargetDictionary(TableNameFromCollection)
                    If iTableType.Source = TemporalType.History Or iTableType.Target = TemporalType.History Then
                        Tables.Remove(iIndex)
                    End If
                End If
            Next iIndex
        End If

        Return Tables
    End Function

#End Region

#Region " ???"

    ''' <summary>
    ''' Returns True when no column looks renamed. For example, a key K with names B and C gives "K;
    ''' Potential names the column could be renamed to: B,C".
    ''' </summary>
    Friend Function NoPotentialColumnRenamesExist(ByRef PotentialColumnRenames As Collection) As Boolean
        Dim dPotentialRenamesDec As Dictionary(Of String, List(Of String))
        Dim oSB As StringBuilder
        Dim sCurrentObjectName, sPotentialRenameToCol As String
        Dim kvp As KeyValuePair(Of String, List(Of String))

        dPotentialRenamesDec = GetPotentialColumnRenames()
        oSB = New StringBuilder
        PotentialColumnRenames = New Collection
        For Each kvp In dPotentialRenamesDec
            ' Setting Length to 0 empties the builder for each entry.
            oSB.Length = 0
            oSB.Append(kvp.Key)
            oSB.Append("; Potential names the column could be renamed to: ")
            For Each sPotentialRenameToCol In kvp.Value
                oSB.Append(sPotentialRenameToCol & ",")
            Next sPotentialRenameToCol
            ' This drops the trailing comma, and it relies on each list holding at least one name.
            oSB.Length -= 1
            PotentialColumnRenames.Add(oSB.ToString())
        Next kvp
        Return PotentialColumnRenames.Count = 0
    End Function

#End Region
End Class
