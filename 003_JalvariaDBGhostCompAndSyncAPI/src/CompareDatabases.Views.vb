' Reads view metadata from the source or target database, compares the two sides and re-runs
' sp_refreshview on source views. GetViewDefinitions collects each view's definition text,
' SET-option flags, referenced objects and column ordinals. On non-Azure servers a session temp
' table #a holds the object ids of the wanted views and narrows every later query; on Azure, rows
' are filtered in memory instead. NoViewsDiffer loads the source set through
' FillSourceViewsDictionary and the target set through GetViewDefinitions or the names-only
' GetViews, then tests each view found on both sides. Both sides use "[schema].[name]" keys,
' lowercased unless the database is case sensitive, so they match by key.
#Region " Imports "

Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Imports Jalvaria.DBGhost.CompAndSync

#End Region

Friend Partial Class CompareDatabases

    ''' <summary>
    ''' Reads every user view on Server into a dictionary keyed "[schema].[name]". The key is
    ''' lowercased when the database is not case sensitive. The result holds the definition text and
    ''' flags, and may also hold the objects each view references and its columns. An empty Filter
    ''' means all views.
    ''' </summary>
    Friend Function GetViewDefinitions(ByVal Server As TSQL.Server, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType), ByVal GetColumns As Boolean) As Dictionary(Of String, ViewProperties)

        Dim colViews As New Dictionary(Of String, ViewProperties)

        Dim i As Integer
        Dim lngServerMajorVersion As Integer
        Dim lngEdition As TSQL.ServerEdition
        Dim dicFilter As Dictionary(Of String, Integer)
        Dim blnPassFilter As Boolean

        ' The version and edition of the chosen server decide which catalog views the queries
        ' below use: sys.* from SQL2005_VN up, the older sysobjects/syscomments tables below it.
        lngServerMajorVersion = IIf(Server = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion)
        lngEdition = IIf(Server = TSQL.Server.Source, mvarServerSourceEdition, mvarServerTargetEdition)
        '

        Dim objRes As SqlDataReader = Nothing
        Dim lngViews As Integer
        Dim strKey As String
        Dim objProp As New ViewProperties
        '
        Dim sbSQLText As New StringBuilder
        Dim strSQL As String
        Dim strResult As String = String.Empty
        '
        Try
            ' On Azure only a count is taken and no temp table is created. Every later query on
            ' Azure reads sys.views or sys.objects directly.
            If lngEdition = TSQL.ServerEdition.SQLAzure Then
                strSQL = "select count(*) from sys.views where is_ms_shipped=0"
            Else
                ' Drops any #a left over on this connection so that the "select ... into #a" below
                ' can create it again.
                If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", strResult) Then _
                    Throw New Exception(strResult)
                If lngServerMajorVersion >= SQL2005_VN Then
                    sbSQLText.Append("select id=[object_id] into #a from sys.views where is_ms_shipped=0")
                    ' For the encryption task, views that are already encrypted are left out of #a
                    ' and so out of the result.
                    If g_oUserSettings.Task = ProcessTasks.EncryptDatabase Then
                        sbSQLText.Append(" and objectproperty([object_id],'IsEncrypted')=0")
                    End If
                Else
                    sbSQLText.Append("select id into #a from sysobjects where xtype='V' and objectproperty(id,'IsMSShipped')=0")
                    If g_oUserSettings.Task = ProcessTasks.EncryptDatabase Then
                        sbSQLText.Append(" and objectproperty(id,'IsEncrypted')=0")
                    End If
                End If
                sbSQLText.AppendLine()
                sbSQLText.Append("select count(*) from #a")
                ' The batch fills #a with the ids of all user views and returns their number,
                ' which is read just below.
                strSQL = sbSQLText.ToString
            End If

            If Not mvarTSQL.ExecuteWithRs(Server, strSQL, strResult, objRes) Then
                Throw New Exception(strResult)
            End If
            '
            objRes.Read()
            ' The count only decides whether there is anything to read. With zero views the method
            ' returns the empty dictionary before any filter or index work is done.
            lngViews = CInt(objRes(0))
            objRes.Close()
            '
            If lngViews = 0 Then Return colViews

            ' The filter dictionary's comparer follows the comparison setting, so
            ' "[Sales].[Orders]" and "[sales].[orders]" count as one entry unless the comparison
            ' is case sensitive.
            If ComparisonIsCaseSensitive Then
                dicFilter = New Dictionary(Of String, Integer)
            Else
                dicFilter = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If
            '
            ' Process filter
            If Filter.Count = 0 Then
                ' no need to add filter
            Else
                ' Only the Azure branch fills dicFilter. On other servers it stays empty and the
                ' rebuilt #a does the filtering, so the dicFilter checks in the read loops pass
                ' every row.
                If lngEdition = TSQL.ServerEdition.SQLAzure Then
                    ' do the comparisons without a temp table not to mess with people's sessions
                    For Each xItem As CreateObjectScripts.SchemaObjectNameType In Filter
                        ' Add throws if Filter holds the same schema and name twice, or two names
                        ' that differ only in case under the case-insensitive comparer.
                        dicFilter.Add("[" & xItem.Schema & "].[" & xItem.ObjectName & "]", 1)
                    Next
                Else
                    ' The #a of all views is replaced by one that holds only the ids of the filter
                    ' entries.
                    If Not mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", strResult) Then _
                        Throw New Exception(strResult)
                    ' create session temp table
                    strSQL = "create table #a(id int)"
                    If Not mvarTSQL.ExecuteNoRs(Server, strSQL, strResult) Then _
                        Throw New Exception(strResult)
                    ' populate session temp table
                    lngViews = 0
                    sbSQLText.Length = 0
                    ' Builds one "insert ... select ... union all select ..." statement per 1000
                    ' names. For example, 2500 names run as three statements of 1000, 1000 and 500
                    ' rows.
                    For Each xItem As CreateObjectScripts.SchemaObjectNameType In Filter
                        If lngViews = 0 Then
                            sbSQLText.Append("insert into #a(id)")
                        Else
                            sbSQLText.Append(" union all")
                        End If
                        ' object_id yields NULL for a name that does not resolve. Such rows are
                        ' removed before the unique index below is built.
                        Call sbSQLText.Append(" select object_id(N'[" & xItem.Schema.Replace("'", "''") & "].[" & xItem.ObjectName.Replace("'", "''") & "]')")
                        lngViews += 1
                        If lngViews = 1000 Then
                            strSQL = sbSQLText.ToString
                            If Not mvarTSQL.ExecuteNoRs(Server, strSQL, strResult) Then _
                                Throw New Exception(strResult)
                            sbSQLText.Length = 0
                            lngViews = 0
                        End If
                    Next
                    ' Sends any rows left over after the last full batch of 1000. When the count
                    ' is an exact multiple of 1000, the builder is empty here and nothing is sent.
                    If sbSQLText.Length Then
                        strSQL = sbSQLText.ToString
                        If Not mvarTSQL.ExecuteNoRs(Server, strSQL, strResult) Then _
                            Throw New Exception(strResult)
                    End If
                    If Not mvarTSQL.ExecuteNoRs(Server, "delete from #a where id is null", strResult) Then _
                        Throw New Exception(strResult)
                End If
                ' adjust counting for new filter
                lngViews = Filter.Count
            End If

            '
            If lngEdition <> TSQL.ServerEdition.SQLAzure Then
                ' add an index to make it quicker
                strSQL = "create unique clustered index ix on #a(id)"
                ' A unique index also makes the batch fail if the same object id appears twice,
                ' for example from a name that is listed twice in Filter.
                If Not mvarTSQL.ExecuteNoRs(Server, strSQL, strResult) Then _
                    Throw New Exception(strResult)
            End If
            '
            sbSQLText.Length = 0
            ' From SQL2005_VN up, each view gives one row with its whole definition from
            ' sys.sql_modules. Below it, syscomments gives one row per text chunk, ordered by
            ' colid.
            If lngServerMajorVersion >= SQL2005_VN Then
                sbSQLText.Append("select sch.name,sv.[name],isnull(sm.definition,''),isnull(objectproperty(sv.[object_id],'IsSchemaBound'),0),isnull(objectproperty(sv.[object_id],'IsEncrypted'),0)")
                sbSQLText.Append(",isnull(objectproperty(sv.[object_id],'ExecIsAnsiNullsOn'),0),isnull(objectproperty(sv.[object_id],'ExecIsQuotedIdentOn'),0)")
                sbSQLText.Append(" from sys.views sv join sys.schemas sch on sch.[schema_id]=sv.[schema_id] join sys.sql_modules sm on sm.[object_id]=sv.[object_id]")
                If lngEdition = TSQL.ServerEdition.SQLAzure Then
                    sbSQLText.Append(" where sv.is_ms_shipped=0")
                Else
                    sbSQLText.Append(" join #a on #a.id=sv.[object_id]")
                End If
            Else
                sbSQLText.Append("select user_name(objectproperty(c.id,'OwnerID')),object_name(c.id),isnull(c.text,''),isnull(objectproperty(c.id,'IsSchemaBound'),0),isnull(objectproperty(c.id,'IsEncrypted'),0)")
                sbSQLText.Append(",isnull(objectproperty(c.id,'ExecIsAnsiNullsOn'),0),isnull(objectproperty(c.id,'ExecIsQuotedIdentOn'),0),c.colid")
                sbSQLText.Append(" from syscomments c join #a on #a.id=c.id order by c.id,c.colid")
            End If

            strSQL = sbSQLText.ToString

            If Not mvarTSQL.ExecuteWithRs(Server, strSQL, strResult, objRes) Then
                Throw New Exception(strResult)
            End If
            '
            While objRes.Read
                ' Keys are built from the raw names. For example, schema "Sales" and view "Orders"
                ' give "[Sales].[Orders]", stored as "[sales].[orders]" when the database is not
                ' case sensitive.
                blnPassFilter = True
                If dicFilter.Count Then
                    blnPassFilter = dicFilter.ContainsKey("[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]")
                End If
                If blnPassFilter Then
                    strKey = CStr(IIf(mvarDBIsCaseSensitive, "[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]", ("[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]").ToLowerInvariant))
                    ' A repeated key means a further syscomments chunk of a view already added. A
                    ' chunk with a higher colid than the last one stored is appended; a lower one
                    ' is put in front.
                    If colViews.ContainsKey(strKey) Then
                        objProp = colViews(strKey)
                        If objRes("colid") > colViews(strKey).colid Then
                            objProp.SQLText.Append(objRes(2))
                            objProp.colid = CInt(objRes("colid"))
                        Else
                            objProp.SQLText.Insert(0, objRes(2))
                        End If
                        colViews(strKey) = objProp
                    Else
                        ' The colid of the first chunk is stored so that later chunks of the same
                        ' view can be placed in order.
                        If lngServerMajorVersion < SQL2005_VN Then objProp.colid = CInt(objRes("colid"))
                        ' Column names are matched with the same case rule as the view keys. The
                        ' dictionary is filled later, only when GetColumns is set.
                        If mvarDBIsCaseSensitive Then
                            objProp.Columns = New Dictionary(Of String, Integer)
                        Else
                            objProp.Columns = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
                        End If
                        objProp.ExecIsAnsiNullsOn = objRes(5)
                        objProp.ExecIsQuotedIdentOn = objRes(6)
                        objProp.ExtendedProperties = New List(Of String)
                        objProp.IsEncrypted = objRes(4)
                        objProp.IsSchemaBound = objRes(3)
                        objProp.Key = strKey
                        objProp.Name = CStr(objRes(1))
                        objProp.Schema = CStr(objRes(0))
                        objProp.SchemaObjectName = "[" & objProp.Schema & "].[" & objProp.Name & "]"
                        objProp.SQLText = New StringBuilder

                        Dim strText As String

                        ' Only the first chunk, or the single definition row from SQL2005_VN up,
                        ' goes through the view definition parser, with the view's schema and
                        ' name. Chunks added above are stored as they are.
                        strText = CType(Common.ViewDefinitionParser.Instance, Common.SQLDefinitionParser).Parse(CStr(objRes(2)), objProp.Schema, objProp.Name)

                        objProp.SQLText.Append(strText)

                        objProp.ObjectsThatTheViewReference = New List(Of String)
                        Call colViews.Add(strKey, objProp)
                    End If
                End If
            End While
            objRes.Close()

            ' The encryption task needs only names, text and flags, so it returns before
            ' dependencies and columns are loaded.
            If g_oUserSettings.Task = ProcessTasks.EncryptDatabase Then Return colViews

            ' Load dependencies
            If lngServerMajorVersion >= SQL2005_VN And g_oUserSettings.CreatingTargetCopyForDelta Then
                ' Dependencies are loaded only from SQL2005_VN up and only when a target copy for
                ' a delta is being made. Otherwise every ObjectsThatTheViewReference list stays
                ' empty.
                Dim strSchemaViewKey As String = String.Empty
                Dim strOldSchemaViewKey As String = String.Empty
                '
                If lngEdition <> TSQL.ServerEdition.SQLAzure Then
                    ' Outside Azure, the #a join limits rows to the wanted views. On Azure all
                    ' dependencies in the database are read, and rows whose key is not in colViews
                    ' are skipped below.
                    strSQL = "select distinct sc1.name,so1.name,sc2.name,so2.name" & _
                                        " from sys.sql_dependencies sd" & _
                                        " join sys.objects so1 on sd.[object_id]=so1.[object_id]" & _
                                        " join sys.schemas sc1 on sc1.[schema_id]=so1.[schema_id]" & _
                                        " join sys.objects so2 on sd.[referenced_major_id]=so2.[object_id]" & _
                                        " join sys.schemas sc2 on sc2.[schema_id]=so2.[schema_id]" & _
                                        " join #a on #a.id=so1.object_id" & _
                                        " order by 1,2,3,4"
                Else
                    strSQL = "select distinct sc1.name,so1.name,sc2.name,so2.name" & _
                                        " from sys.sql_dependencies sd" & _
                                        " join sys.objects so1 on sd.[object_id]=so1.[object_id]" & _
                                        " join sys.schemas sc1 on sc1.[schema_id]=so1.[schema_id]" & _
                                        " join sys.objects so2 on sd.[referenced_major_id]=so2.[object_id]" & _
                                        " join sys.schemas sc2 on sc2.[schema_id]=so2.[schema_id]" & _
                                        " order by 1,2,3,4"
                End If

                If Not mvarTSQL.ExecuteWithRs(Server, strSQL, strResult, objRes) Then _
                    Throw New Exception(strResult)
                '
                If objRes.HasRows Then
                    ' Rows arrive sorted by referencing schema and name, so all references of one
                    ' view come together. The entry is fetched once when the key changes and
                    ' written back when the next key starts.
                    While objRes.Read
                        blnPassFilter = True
                        If dicFilter.Count Then
                            blnPassFilter = dicFilter.ContainsKey("[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]")
                        End If
                        '
                        If blnPassFilter Then
                            strSchemaViewKey = CStr(IIf(mvarDBIsCaseSensitive, "[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]", ("[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]").ToLowerInvariant))
                            If strSchemaViewKey <> strOldSchemaViewKey Then
                                If Not String.IsNullOrEmpty(strOldSchemaViewKey) Then
                                    If colViews.ContainsKey(strOldSchemaViewKey) Then
                                        ' Writes the finished entry of the previous view back into
                                        ' the dictionary. The last view is written back after the
                                        ' loop ends.
                                        colViews(strOldSchemaViewKey) = objProp
                                    End If
                                End If
                                strOldSchemaViewKey = strSchemaViewKey
                                If colViews.ContainsKey(strSchemaViewKey) Then
                                    objProp = colViews(strSchemaViewKey)
                                    blnPassFilter = True
                                Else
                                    blnPassFilter = False
                                End If
                            End If
                            '
                            If blnPassFilter AndAlso colViews.ContainsKey(strSchemaViewKey) Then
                                ' References are stored in the query's sorted order. NoViewsDiffer
                                ' compares these lists position by position, so that order
                                ' matters.
                                objProp.ObjectsThatTheViewReference.Add("[" & objRes(2).ToString & "].[" & objRes(3).ToString & "]")
                            End If
                        End If
                    End While
                    If colViews.ContainsKey(strSchemaViewKey) Then
                        colViews(strSchemaViewKey) = objProp
                    End If
                End If
                '
                objRes.Close()
            End If

            ' Column loading is optional.
            If Not GetColumns Then Return colViews

            If lngServerMajorVersion >= SQL2005_VN Then
                If lngEdition = TSQL.ServerEdition.SQLAzure Then
                    ' On Azure the columns of every object are read, and columns of objects that
                    ' are not in colViews are ignored below.
                    strSQL = "select sch.name,so.name,sc.name from sys.columns sc join sys.objects so on so.[object_id]=sc.[object_id] join sys.schemas sch on sch.[schema_id]=so.[schema_id] order by 1,2,sc.column_id"
                Else
                    strSQL = "select sch.name,so.name,sc.name from sys.columns sc join sys.objects so on so.[object_id]=sc.[object_id] join sys.schemas sch on sch.[schema_id]=so.[schema_id] join #a on #a.id=so.[object_id] order by 1,2,sc.column_id"
                End If
            Else
                strSQL = "select su.name,so.name,sc.name from syscolumns sc join sysobjects so on so.id=sc.id join sysusers su on su.[uid]=so.[uid] join #a on #a.id=so.id order by 1,2,colid"
            End If
            '
            If Not mvarTSQL.ExecuteWithRs(Server, strSQL, strResult, objRes) Then _
                Throw New Exception(strResult)
            '
            Dim strOldKey As String = String.Empty
            '
            While objRes.Read
                blnPassFilter = True
                If dicFilter.Count Then
                    blnPassFilter = dicFilter.ContainsKey("[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]")
                End If
                If blnPassFilter Then
                    strKey = CStr(IIf(mvarDBIsCaseSensitive, "[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]", ("[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]").ToLowerInvariant))
                    ' The ordinal counter restarts for each new object, so it gives each column's
                    ' 1-based position within its view. For example, "select id, name" gives id=1
                    ' and name=2.
                    If strKey <> strOldKey Then
                        strOldKey = strKey
                        i = 0
                    End If
                    i = i + 1
                    If colViews.ContainsKey(strKey) Then
                        ' Column names are added without a duplicate check, so the names within
                        ' one view must be distinct under the dictionary's comparer.
                        colViews(strKey).Columns.Add(CStr(objRes(2)), i)
                    End If
                End If
            End While
            '
            objRes.Close()
            '
        Finally
            ' Closes the reader if an exception left it open, and drops #a on non-Azure servers.
            ' Any error from the drop is ignored.
            If Not objRes Is Nothing AndAlso Not objRes.IsClosed Then objRes.Close()
            If lngEdition <> TSQL.ServerEdition.SQLAzure Then _
                Call mvarTSQL.ExecuteNoRs(Server, "if object_id('tempdb..#a')is not null drop table #a", strResult)
        End Try
        '
        Return colViews
    End Function

    ''' <summary>
    ''' Lists view names only; definition, flags, columns and references are not filled.
    ''' NoViewsDiffer uses it when views are to be encrypted, because every matched view is then
    ''' reported without any property check.
    ''' </summary>
    Private Function GetViews(ByVal server As TSQL.Server) As Dictionary(Of String, ViewProperties)
        Dim colViews As New Dictionary(Of String, ViewProperties)

        Dim objRes As SqlDataReader = Nothing
        Dim strKey As String
        Dim objProp As New ViewProperties

        Dim strResult As String = String.Empty

        Try
            ' The query is picked by the target server's version, whichever server is passed in.
            If Not mvarTSQL.ExecuteWithRs(server, CStr(IIf(mvarServerTargetMajorVersion >= SQL2005_VN, "select schema_name(schema_id),[name] from sys.views where is_ms_shipped=0", "select user_name(objectproperty(id,'OwnerID')),object_name(id) from sysobjects where objectproperty(id,'IsView')=1 and objectproperty(id,'IsMSShipped')=0")), strResult, objRes) Then _
                    Throw New Exception(strResult)
            '
            While objRes.Read
                strKey = CStr(IIf(mvarDBIsCaseSensitive, "[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]", ("[" & objRes(0).ToString & "].[" & objRes(1).ToString & "]").ToLowerInvariant))
                objProp.Key = strKey
                objProp.Name = CStr(objRes(1))
                objProp.Schema = CStr(objRes(0))
                objProp.SchemaObjectName = "[" & objProp.Schema & "].[" & objProp.Name & "]"
                colViews.Add(strKey, objProp)
            End While
            objRes.Close()
            '
            Return colViews

        Finally
            If Not objRes Is Nothing AndAlso Not objRes.IsClosed Then objRes.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns True at once when either side has no views. When processing is stopped, Exit
    ''' Function returns the default False.
    ''' </summary>
    Friend Function NoViewsDiffer(ByRef ViewsDiffer As Collection) As Boolean
        'Function Purpose:          Identify if there are any views that differ
        'Inputs:                            ViewsDiffer receives the names of the views that differ
        'Returns:                           True   - No views differ
        '                                     False  - Views differ or processing was stopped
        'Calls:                               GetViewDefinitions()

        'DECLARES ///////////////////////////////////////////////////////////////////////////////////////////////////////////////////
        Dim colSourceViewDefinitions As New Dictionary(Of String, ViewProperties)
        Dim colTargetViewDefinitions As New Dictionary(Of String, ViewProperties)

        Dim blnSearchName As Boolean

        Dim objValueType As KeyValuePair(Of String, Integer)

        Dim objSourceViewProperties As New ViewProperties
        Dim objTargetViewProperties As New ViewProperties

        Dim lngObjectIndex As Integer

        'Load the views collection
        ViewsDiffer = New Microsoft.VisualBasic.Collection

        'LOAD VIEWS
        'Populate the module object containing view definitions
        Call FillSourceViewsDictionary(True) '-> g_dicViewsSource

        colSourceViewDefinitions = g_dicViewsSource

        If colSourceViewDefinitions.Count = 0 Then
            'No views to check
            Return True
        End If

        If g_oUserSettings.StopProcessing Then Exit Function

        'COMPARE EACH SOURCE VIEW AGAINST EACH TARGET VIEW
        'Load the target database views into the target view collection
        If g_oUserSettings.EncryptViews Then
            colTargetViewDefinitions = GetViews(TSQL.Server.Target)
        Else
            colTargetViewDefinitions = GetViewDefinitions(TSQL.Server.Target)
        End If

        'No target views to compare to
        If colTargetViewDefinitions.Count = 0 Then
            Return True
        End If

        If g_oUserSettings.StopProcessing Then Exit Function

        ' Only views found under the same key on both sides are checked. Views that exist on only
        ' one side are never added to ViewsDiffer.
        For Each objKeyValue In colTargetViewDefinitions

            'If a target view name has been found
            If colSourceViewDefinitions.ContainsKey(objKeyValue.Key) Then

                'assume it is the same until a test fails
                'PURPOSE 1 - Number of columns is same in each view
                'PURPOSE 2 - Column names are same
                'PURPOSE 3 - Column order is same e.g. select id, fullname, age from dbo.aview returns columns in the same order in both views
                'PURPOSE 6 - Text of views do not differ (excluding white space and comments)

                objSourceViewProperties = colSourceViewDefinitions(objKeyValue.Key)
                objTargetViewProperties = objKeyValue.Value

                'If option to encrypt views chosen then just encrypt without checking
                If g_oUserSettings.EncryptViews Then blnSearchName = False Else blnSearchName = True

                'PURPOSE 1 - Number of columns is same in each view
                If blnSearchName = True Then
                    ' The tests run as a chain: each one runs only while all earlier tests have
                    ' passed, so the first mismatch decides the result.
                    blnSearchName = (objTargetViewProperties.Columns.Count = objSourceViewProperties.Columns.Count)
                End If

                If blnSearchName = True Then
                    blnSearchName = objTargetViewProperties.ExecIsAnsiNullsOn = objSourceViewProperties.ExecIsAnsiNullsOn
                End If

                If blnSearchName = True Then
                    blnSearchName = (objTargetViewProperties.ExecIsQuotedIdentOn = objSourceViewProperties.ExecIsQuotedIdentOn)
                End If

                If blnSearchName = True Then
                    blnSearchName = (objTargetViewProperties.IsEncrypted = objSourceViewProperties.IsEncrypted)
                End If

                If blnSearchName = True Then
                    blnSearchName = (objTargetViewProperties.IsSchemaBound = objSourceViewProperties.IsSchemaBound)
                End If

                If blnSearchName = True Then
                    Dim strSource As String
                    Dim strTarget As String

                    ' Both texts go through RemoveSpuriosCharactersFromString before they are
                    ' compared. Comparing lengths first avoids the full string comparison when the
                    ' lengths differ.
                    strSource = RemoveSpuriosCharactersFromString(objSourceViewProperties.SQLText.ToString)
                    strTarget = RemoveSpuriosCharactersFromString(objKeyValue.Value.SQLText.ToString)

                    blnSearchName = (strSource.Length = strTarget.Length)

                    If blnSearchName Then blnSearchName = (strSource = strTarget)

                End If

                'PURPOSE 2 - Column names are same
                'PURPOSE 3 - Column order is same e.g. select id, fullname, age from dbo.aview returns columns in the same order in both views
                If blnSearchName = True Then
                    ' Every source column must exist in the target. Because the counts were
                    ' already found equal, this also means the two name sets match. With
                    ' mvarCheckOrdinalPosition, the positions must match as well.
                    For Each objValueType In colSourceViewDefinitions(objKeyValue.Key).Columns
                        blnSearchName = objTargetViewProperties.Columns.ContainsKey(objValueType.Key)
                        If blnSearchName AndAlso mvarCheckOrdinalPosition Then
                            blnSearchName = objTargetViewProperties.Columns(objValueType.Key) = objValueType.Value
                        End If
                        If Not blnSearchName Then Exit For
                    Next
                End If

                ' Test objects referenced by view
                If blnSearchName Then
                    blnSearchName = objTargetViewProperties.ObjectsThatTheViewReference.Count = objSourceViewProperties.ObjectsThatTheViewReference.Count
                End If

                ' Reference lists are compared position by position, which relies on both lists
                ' following the sorted dependency query. Without a case-sensitive database, the
                ' names are compared lowercased.
                If blnSearchName Then
                    lngObjectIndex = 0
                    Dim strTargetObject As String
                    For Each strSourceObject In objTargetViewProperties.ObjectsThatTheViewReference
                        If mvarDBIsCaseSensitive Then
                            blnSearchName = strSourceObject.Equals(objSourceViewProperties.ObjectsThatTheViewReference.Item(lngObjectIndex))
                        Else
                            strTargetObject = objSourceViewProperties.ObjectsThatTheViewReference.Item(lngObjectIndex)
                            blnSearchName = strSourceObject.ToLowerInvariant.Equals(strTargetObject.ToLowerInvariant)
                        End If
                        If Not blnSearchName Then Exit For
                        lngObjectIndex += 1
                    Next
                End If

                'IF VIEWS DO NOT MATCH ADD TO COLLECTION - one difference is enough to add
                If blnSearchName = False Then
                    ViewsDiffer.Add(objTargetViewProperties.SchemaObjectName)
                End If

            End If

        Next
        ' ViewsDiffer is replaced by the result of SortOutCollection, and the function returns
        ' True only when it holds no entries.
        ViewsDiffer = SortOutCollection(ViewsDiffer)

        Return (ViewsDiffer.Count = 0)

    End Function

    ''' <summary>
    ''' Runs sp_refreshview on the source server for each view in the dictionary, whichever server
    ''' the dictionary was read from.
    ''' </summary>
    Private Sub RefreshViews(ByVal colViews As Dictionary(Of String, ViewProperties))

        Try

            Dim blnUpdateView As Boolean

            ' Gives each refresh up to 120 seconds. The Finally block sets the timeout back to 0.
            mvarTSQL.CommandTimeout = 120

            For Each objView In colViews

                ' Schema-bound views are skipped.
                If objView.Value.IsSchemaBound Then
                    blnUpdateView = False
                Else
                    Dim strDefinition As String

                    ' The checks are plain substring matches on the lowercased text, so an
                    ' OPENQUERY, OPENROWSET or OPENDATASOURCE anywhere in it, even in a comment,
                    ' skips the view.
                    strDefinition = objView.Value.SQLText.ToString.ToLowerInvariant

                    If strDefinition.Contains("openrowset") Then
                        blnUpdateView = False
                    Else
                        If strDefinition.Contains("opendatasource") Then
                            blnUpdateView = False
                        Else
                            If strDefinition.Contains("openquery") Then
                                blnUpdateView = False
                            Else
                                blnUpdateView = True
                            End If
                        End If
                    End If
                End If

                If blnUpdateView Then
                    ' Doubles "]" for the bracketed names and "'" for the string literal. For
                    ' example, a view named a]b'c becomes [a]]b''c] inside the quotes.
                    Dim strSQLRefreshView As String = "sp_refreshview '[" & objView.Value.Schema.Replace("]", "]]").Replace("'", "''") & "].[" & objView.Value.Name.Replace("]", "]]").Replace("'", "''") & "]'"
                    Dim mstrErr As String = String.Empty

                    ' The error text of each refresh is collected in mstrErr but not checked, so a
                    ' failed refresh does not stop the loop.
                    mvarTSQL.ExecuteNoRs(TSQL.Server.Source, strSQLRefreshView, mstrErr)

                End If

            Next

            If g_oUserSettings.StopProcessing Then Exit Sub

        Catch ex As Exception

        Finally
            mvarTSQL.CommandTimeout = 0
        End Try

    End Sub

End Class
