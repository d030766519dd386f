' Compares two SQL Server databases through a TSQL helper that holds a source and a target
' connection, and chooses catalog queries by each server's major version. The metadata helpers
' list user tables that hold rows, sql_variant columns and identity columns. On the data path,
' GetDataViaDBGSQL reads key values from both sides and builds a SELECT for the rows found only on
' the side opposite InTarget. The DataSet and reader wrappers then run that SQL on that side
' through mvarTSQL2. When several rows qualify, the SQL reads a temp table #a that was filled
' earlier through mvarTSQL2 on that same server.
Imports System.Collections.Generic
Imports System.Text
Imports Jalvaria.DBGhost
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.DBGDataTypes

Partial Friend Class CompareDatabases

#Region "Variables and constants"

    Const SQL2000_VN As Integer = 8
    ''' <summary>
    ''' A major version of 9 or more switches queries from the sysobjects and syscolumns system
    ''' tables to the sys catalog views.
    ''' </summary>
    Const SQL2005_VN As Integer = 9

    ''' <summary>
    ''' Backs ComparisonIsCaseSensitive. GetDataViaDBGSQL reads it through g_oCompareDatabases to
    ''' decide whether column names match case-sensitively.
    ''' </summary>
    Private mvarDBIsCaseSensitive As Boolean
    Private mvarDoingDeltaForPackagerPlus As Boolean
    ''' <summary>
    ''' Runs the metadata queries, and IsConnected tests its two connections.
    ''' </summary>
    Private mvarTSQL As TSQL
    ''' <summary>
    ''' Runs the data queries. GetDataViaDBGSQL creates it on first use.
    ''' </summary>
    Private mvarTSQL2 As TSQL
    ''' <summary>
    ''' Option flags that only the write-only properties below set.
    ''' </summary>
    Private mvarIgnoreCollations As Boolean
    Private mvarIgnoreAnsiPadding As Boolean
    Private mvarCheckOrdinalPosition As Boolean
    Private mvarTargetColOrdinalPositionDic As Dictionary(Of String, String)
    ''' <summary>
    ''' Each query helper takes the source or target value, depending on the server it queries, and
    ''' that value decides which catalog SQL is generated.
    ''' </summary>
    Private mvarServerTargetMajorVersion As Integer
    Private mvarServerSourceMajorVersion As Integer
    Private mvarServerTargetEdition As TSQL.ServerEdition
    Private mvarServerSourceEdition As TSQL.ServerEdition
    Private mvarReplicationConflictTableNamePrefixesHasRun As Boolean

    Public Event CompareStatus As CompareStatusEventHandler

    ''' <summary>
    ''' True only when mvarTSQL exists and both its source and target connections report Open. A
    ''' Nothing helper yields False instead of an exception.
    ''' </summary>
    Friend ReadOnly Property IsConnected() As Boolean
        Get
            IsConnected = False
            If Me.mvarTSQL IsNot Nothing AndAlso
                Me.mvarTSQL.SourceConnectionState = ConnectionState.Open AndAlso
                    Me.mvarTSQL.TargetConnectionState = ConnectionState.Open Then
                IsConnected = True
            End If
        End Get
    End Property

    Friend ReadOnly Property ServerSourceMajorVersion() As Short
        Get
            ServerSourceMajorVersion = mvarServerSourceMajorVersion
        End Get
    End Property

    Friend ReadOnly Property ServerTargetMajorVersion() As Short
        Get
            ServerTargetMajorVersion = mvarServerTargetMajorVersion
        End Get
    End Property

    Friend ReadOnly Property ServerSourceEdition() As TSQL.ServerEdition
        Get
            ServerSourceEdition = mvarServerSourceEdition
        End Get
    End Property

    Friend ReadOnly Property ServerTargetEdition() As TSQL.ServerEdition
        Get
            ServerTargetEdition = mvarServerTargetEdition
        End Get
    End Property

#Region "Database level options"
    Public WriteOnly Property CheckOrdinalPosition() As Boolean
        Set(ByVal value As Boolean)
            mvarCheckOrdinalPosition = value
        End Set
    End Property

    Public WriteOnly Property DoingDeltaForPackagerPlus() As Boolean
        Set(ByVal value As Boolean)
            mvarDoingDeltaForPackagerPlus = value
        End Set
    End Property
#End Region

#Region "Schema level options"
    ''' <summary>
    ''' The setter only stores the flag. It takes effect in the comparison steps that read the
    ''' field.
    ''' </summary>
    Public WriteOnly Property IgnoreCollations() As Boolean
        Set(ByVal value As Boolean)
            mvarIgnoreCollations = value
        End Set
    End Property

    Public WriteOnly Property IgnoreAnsiPadding() As Boolean
        Set(ByVal value As Boolean)
            mvarIgnoreAnsiPadding = value
        End Set
    End Property

    Public ReadOnly Property ComparisonIsCaseSensitive() As Boolean
        Get
            Return mvarDBIsCaseSensitive
        End Get
    End Property
#End Region

#End Region 'Variables and constants

#Region "Friend function to check for primary key or unique constraint or index"

    ''' <summary>
    ''' Maps InTarget to the target or source server and asks TableHasProperty for the
    ''' TableHasUniqueIndex property, so the result is whatever that check counts as a unique key.
    ''' </summary>
    Private Function TableHasPrimaryKeyOrUniqueConstraintOrUniqueIndex(ByVal TableOwner As String,
                                                                       ByVal TableName As String,
                                                                       ByVal InTarget As Boolean) As Boolean
        TableHasPrimaryKeyOrUniqueConstraintOrUniqueIndex = _
            TableHasProperty(TableOwner, TableName, IIf(InTarget, TSQL.Server.Target, TSQL.Server.Source), _
                GlobalsAndUtilsModule.TableProperty.TableHasUniqueIndex)
    End Function
#End Region

#Region "Get list of all tables which contain data"
    ''' <summary>
    ''' Returns "[schema].[name]" for each user table in the source that holds at least one row,
    ''' sorted by schema and then name. The work runs as one server-side batch.
    ''' </summary>
    Friend Function GetTablesWithData() As List(Of String)
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim err As String
        Dim SQLStr As String
        Try
            err = String.Empty
            'Initialize
            SQLStr = "if object_id('tempdb..#a')is not null drop table #a" & _
                " if object_id('tempdb..##a')is not null drop table ##a"
            ' Drops both temp tables first, so that a leftover #a or ##a from an earlier call on
            ' the same connection cannot make the SELECT INTO or CREATE TABLE below fail.
            If Not mvarTSQL.ExecuteNoRs(TSQL.Server.Source, SQLStr, err) Then
                Throw New Exception(err)
            End If
            'get list of all the user tables
            If mvarServerSourceMajorVersion >= SQL2005_VN Then
                ' On 2005 and later, numbers the user tables into #a with identity(int,1,1) and
                ' skips tables shipped with the server. The filters that follow narrow this list.
                SQLStr = "select id=identity(int,1,1)," & _
                            "[schema]=schema_name([schema_id])," & _
                            "[name] into #a from sys.tables where type='U' and is_ms_shipped=0"
                If mvarServerSourceMajorVersion >= SQL2012_VN Then
                    ' dont want to even show FileTables by default even if they contain data
                    SQLStr &= " and is_filetable=0"
                End If
                If mvarServerSourceMajorVersion >= SQL2016_VN Then
                    'dont want to look at SYSTEM_VERSIONING History Tables
                    SQLStr &= " and isnull(temporal_type,0) <> 1"
                End If
                ' Count is used as a Boolean, so any nonzero count applies the filter. Each prefix
                ' adds a NOT LIKE test with apostrophes doubled, so the prefix x'y becomes
                ' 'x''y%'.
                If ReplicationConflictTableNamePrefixes.Count Then
                    For Each n In ReplicationConflictTableNamePrefixes
                        SQLStr &= " and name not like '" & Replace(n, "'", "''") & "%'"
                    Next
                End If
            Else
                ' The 2000 branch reads sysobjects and derives the owner name from OwnerId. No
                ' prefix or version filters apply here.
                SQLStr = "select [id]=identity(int,1,1)," & _
                            "[schema]=user_name(objectproperty([id],'OwnerId')),[name] into #a" & _
                            " from sysobjects where xtype='U'"
            End If
            ' Walks #a by id from 1 until no row has the next id, which works because SELECT INTO
            ' numbered the rows 1 to n. For each table it runs dynamic SQL that inserts the quoted
            ' schema and name into ##a only if the table has a row, then returns ##a sorted.
            SQLStr &= " create unique clustered index a on #a([id])" & _
                " declare @sql nvarchar(1000)," & _
                            "@id int," & _
                            "@r bigint" & _
                " set @id=1" & _
                " create table ##a([schema] sysname,[name] sysname)" & _
                " while exists(select 1 from #a where [id]=@id) begin" & _
                " select @sql=N'if exists(select 1 from ['+" & _
                    " [schema] +'].['+" & _
                    " [name] +'])insert ##a([schema],[name])values('+" & _
                    " quotename([schema],'''') + ','+" & _
                    " quotename([name],'''') +')' from #a where id=@id" & _
                " exec sp_executesql @sql" & _
                " set @id=@id+1" & _
                " end" & _
                " select * from ##a order by 1,2"
            ' An error text from the helper is raised as an exception.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, SQLStr, err, rs) Then
                Throw New Exception(err)
            End If
            Dim lst As New List(Of String)
            While rs.Read
                ' Rebuilds the bracketed two-part name from the schema and name columns.
                lst.Add("[" & rs(0) & "].[" & rs(1) & "]")
            End While
            rs.Close()
            GetTablesWithData = lst
        Finally
            ' Closes the reader on both the normal path and the exception path.
            If rs IsNot Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If
        End Try
    End Function
#End Region

#Region "Get list of Variant columns"

    ''' <summary>
    ''' Returns the names of the columns declared directly as sql_variant in the table on the chosen
    ''' server. The list is empty when there are none or when object_id does not resolve the name.
    ''' </summary>
    Friend Function GetVariantColumnsNames(ByVal TableSchema As String,
                                           ByVal TableName As String, ByVal Server As TSQL.Server) As List(Of String)

        Dim SQLStr As String
        Dim txt As String = String.Empty
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim sourceorTargetMajorVersion As Short = _
            IIf(Server = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion)

        Try
            ' Both queries also match the type row on the user type (xusertype or user_type_id),
            ' so columns of a user-defined type based on sql_variant are not listed. Apostrophes
            ' in the names are doubled because the names sit inside a quoted object_id literal.
            If sourceorTargetMajorVersion < SQL2005_VN Then      'SQL 2000
                SQLStr = "select sc.[name]" & _
                    "from syscolumns sc join systypes st" & _
                        " on st.xtype=sc.xtype and sc.xtype=sc.xusertype" & _
                        " where st.[name]='sql_variant' and sc.id=object_id('[" & Replace(TableSchema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')"
            Else                                                'SQL 2005 and later
                SQLStr = "select sc.[name]" & _
                    " from sys.columns sc join sys.types st" & _
                        " on st.system_type_id=sc.system_type_id" & _
                            " and st.user_type_id=sc.user_type_id" & _
                    " where st.[name]='sql_variant' and sc.[object_id]=object_id('[" & Replace(TableSchema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')"
            End If
            If Not mvarTSQL.ExecuteWithRs(Server, SQLStr, txt, rs) Then
                Throw New Exception(txt)
            End If
            Dim lstColumns As New List(Of String)
            While rs.Read
                lstColumns.Add(rs(0))
            End While
            GetVariantColumnsNames = lstColumns
        Finally
            If rs IsNot Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If
        End Try
    End Function
#End Region

#Region "Get name of table identity column"

    ''' <summary>
    ''' Returns the table's identity column name, or an empty string when there is none. SQL Server
    ''' allows at most one identity column per table, so only the first row is read.
    ''' </summary>
    Friend Function GetIdentityColumnName(ByVal Schema As String, ByVal TableName As String, ByVal Server As TSQL.Server) As String

        Dim sourceorTargetMajorVersion As Integer = _
            IIf(Server = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion)

        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim txt As String = String.Empty
        Dim IDColName As String
        Dim SQLStr As String
        Try
            If sourceorTargetMajorVersion < SQL2005_VN Then          'SQL 2000
                SQLStr = "select [name] from syscolumns" & _
                    " where columnproperty(id,[name],'IsIdentity')=1" & _
                    " and id=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')"
            Else                                            'SQL 2005 and later
                SQLStr = "select [name] from sys.columns" & _
                    " where is_identity=1 and [object_id]=object_id('[" & Replace(Schema, "'", "''") & "].[" & Replace(TableName, "'", "''") & "]')"
            End If
            If Not mvarTSQL.ExecuteWithRs(Server, SQLStr, txt, rs) Then
                Throw New Exception(txt)
            End If
            If rs.HasRows Then
                rs.Read()
                IDColName = rs(0)
            Else
                IDColName = String.Empty
            End If
            GetIdentityColumnName = IDColName
        Finally
            If rs IsNot Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If
        End Try
    End Function
#End Region

#Region "Get data via DBG for update as dataset"

    ''' <summary>
    ''' Builds the SQL with GetDataViaDBGForUpdateSQL and fills a DataSet through mvarTSQL2. It runs
    ''' on the source when UseSource is True and on the target otherwise, and passes dicKeys by
    ''' reference to that builder.
    ''' </summary>
    Friend Function GetDataViaDBGForUpdateAsDataSet(ByVal tbl As CompAndSync.DataComparisonOptionsForTables,
                             ByVal UseSource As Boolean,
                             ByRef dicKeys As Dictionary(Of String, String)) As DataSet
        Dim ds As DataSet = Nothing
        Dim err As String = String.Empty
        Dim Server As TSQL.Server = IIf(UseSource, TSQL.Server.Source, TSQL.Server.Target)
        Dim SQLStr As String

        SQLStr = GetDataViaDBGForUpdateSQL(tbl, UseSource, dicKeys)

        If Not mvarTSQL2.ExecuteWithDataSet(Server, SQLStr, err, ds) Then
            Throw New Exception(err)
        End If
        Return ds
    End Function
#End Region

#Region "Get data via DBG for update as reader"

    ''' <summary>
    ''' Same as the DataSet variant, but returns the reader that ExecuteWithRs produced. The caller
    ''' is responsible for closing it.
    ''' </summary>
    Friend Function GetDataViaDBGForUpdateAsDataReader(ByVal tableRules As CompAndSync.DataComparisonOptionsForTables,
                             ByVal UseSource As Boolean,
                             ByRef dicKeys As Dictionary(Of String, String)) As SqlClient.SqlDataReader

        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim err As String = String.Empty
        Dim Server As TSQL.Server = IIf(UseSource, TSQL.Server.Source, TSQL.Server.Target)
        Dim SQLStr As String

        SQLStr = GetDataViaDBGForUpdateSQL(tableRules, UseSource, dicKeys)

        If Not mvarTSQL2.ExecuteWithRs(Server, SQLStr, err, rs) Then
            Throw New Exception(err)
        End If
        Return rs
    End Function
#End Region

#Region "Get data via DBG as dataset"

    ''' <summary>
    ''' Runs the SQL from GetDataViaDBGSQL on the source when InTarget is True and on the target
    ''' otherwise. That is the side whose extra rows GetDataViaDBGSQL selected, and the side where
    ''' it may have filled #a.
    ''' </summary>
    Friend Function GetDataViaDBGAsDataSet(ByVal InTarget As Boolean,
                                           ByVal tableRules As CompAndSync.DataComparisonOptionsForTables) As DataSet

        Dim ds As DataSet = Nothing
        Dim err As String = String.Empty
        Dim Server As TSQL.Server = IIf(InTarget, TSQL.Server.Source, TSQL.Server.Target)
        Dim SQLStr As String

        SQLStr = GetDataViaDBGSQL(InTarget, tableRules)

        If Not mvarTSQL2.ExecuteWithDataSet(Server, SQLStr, err, ds) Then
            Throw New Exception(err)
        End If
        Return ds
    End Function
#End Region

#Region "Get data via dbg as data reader"

    ''' <summary>
    ''' Reader counterpart of GetDataViaDBGAsDataSet with the same server choice. The caller closes
    ''' the returned reader.
    ''' </summary>
    Friend Function GetDataViaDBGAsDataReader(ByVal InTarget As Boolean,
                                              ByVal tableRules As CompAndSync.DataComparisonOptionsForTables) As SqlClient.SqlDataReader

        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim err As String = String.Empty
        Dim Server As TSQL.Server = IIf(InTarget, TSQL.Server.Source, TSQL.Server.Target)
        Dim SQLStr As String

        SQLStr = GetDataViaDBGSQL(InTarget, tableRules)

        If Not mvarTSQL2.ExecuteWithRs(Server, SQLStr, err, rs) Then
            Throw New Exception(err)
        End If
        Return rs
    End Function

#End Region

#Region "Get SQL to get data via DBG"
    ''' <summary>
    ''' Returns a SELECT for the rows whose key values exist on the side opposite InTarget but not
    ''' on the InTarget side, both restricted by the table's filter clause. The select list comes
    ''' from the source column metadata and the table's column rules.
    ''' </summary>
    Private Function GetDataViaDBGSQL(ByVal InTarget As Boolean, ByVal tableRules As CompAndSync.DataComparisonOptionsForTables) As String

        Dim err As String = String.Empty
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim TableSchema As String = tableRules.schema
        Dim TableName As String = tableRules.name

        Dim FieldsListSB As New StringBuilder
        Dim WhereListSB As New StringBuilder
        Dim InsertsSB As New StringBuilder
        Dim ListOfFieldNamesSB As New StringBuilder
        Dim SQLStr As StringBuilder
        Dim ColName, TempValue, qualifiedTableName, FromWhereClause As String
        Dim columnIsString, columnIsBlob As Boolean

        SQLStr = New StringBuilder

        Try
            ' Created on first use. Both wrapper methods call this method before they touch
            ' mvarTSQL2.
            If mvarTSQL2 Is Nothing Then
                mvarTSQL2 = New TSQL
            End If

            SQLStr.Length = 0
            ' First pass reads the key columns of the InTarget side. It runs on the target when
            ' InTarget is True and on the source otherwise.
            SQLStr.Append(Get_RowsKeyColumnsOnly(TableSchema, TableName, InTarget, tableRules.FilterWhereClause))

            If Not mvarTSQL2.ExecuteWithRs(IIf(InTarget, TSQL.Server.Target, TSQL.Server.Source), SQLStr.ToString, err, rs) Then
                Throw New Exception(err)
            End If

            Dim src As New Dictionary(Of String, String)

            While rs.Read
                If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
                FieldsListSB.Length = 0
                ' Worked examples of the key text: keys 5 and "ab" give "1:5,2:ab", a null
                ' followed by "x" gives ",1:x", and an empty string gives "0:".
                For i As Integer = 0 To rs.FieldCount - 1
                    If rs.IsDBNull(i) Then
                        FieldsListSB.Append(",")
                    Else
                        ' Binary keys arrive as byte arrays. BinaryToHex turns them into text, so
                        ' they can be encoded and compared like other values.
                        If IsArray(rs(i)) Then      'binary data
                            TempValue = BinaryToHex(rs(i))
                            FieldsListSB.Append(TempValue.Length & ":" & TempValue & ",")
                        Else
                            TempValue = rs(i).ToString
                            FieldsListSB.Append(TempValue.Length & ":" & TempValue & ",")
                        End If
                    End If
                Next
                'trim last comma
                FieldsListSB.Length -= 1
                ' Rows are matched by the joined key text, each value prefixed by its length. A
                ' null value adds a bare comma, so it stays distinct from an empty value.
                If Not src.ContainsKey(FieldsListSB.ToString) Then
                    ' A repeated key text is stored only once, because only membership is tested
                    ' later.
                    src.Add(FieldsListSB.ToString, FieldsListSB.ToString)
                End If
            End While

            ' Closed here because rs is reassigned by the next query.
            rs.Close()

            SQLStr.Length = 0
            ' Second pass reads the other side's keys with the same filter clause and runs on the
            ' opposite server.
            SQLStr.Append(Get_RowsKeyColumnsOnly(TableSchema, TableName, Not InTarget, tableRules.FilterWhereClause))

            If Not mvarTSQL2.ExecuteWithRs(IIf(InTarget, TSQL.Server.Source, TSQL.Server.Target), SQLStr.ToString, err, rs) Then
                Throw New Exception(err)
            End If

            Dim DerivedTableStringList As New List(Of String)

            While rs.Read
                If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
                FieldsListSB.Length = 0
                WhereListSB.Length = 0
                ' Next to the key text, builds a WHERE clause that picks this one row on this
                ' side. Nulls become "is null", and binary values are compared after conversion to
                ' varbinary(8000) against the hex text. All other values are compared as quoted
                ' text with apostrophes doubled, so keys Id=7 and Code=null give "[Id]='7' and
                ' [Code] is null".
                For i As Integer = 0 To rs.FieldCount - 1
                    ColName = rs.GetName(i)
                    If rs.IsDBNull(i) Then
                        FieldsListSB.Append(",")
                        WhereListSB.Append("[" & ColName & "] is null and ")
                    Else
                        If IsArray(rs(i)) Then      'binary data
                            TempValue = BinaryToHex(rs(i))
                            FieldsListSB.Append(TempValue.Length & ":" & TempValue & ",")
                            WhereListSB.Append("convert(varbinary(8000),[" & ColName & "]) = " & TempValue & " and ")
                        Else
                            FieldsListSB.Append(rs(i).ToString.Length & ":" & rs(i).ToString & ",")
                            WhereListSB.Append("[" & ColName & "]='" & Replace(rs(i).ToString, "'", "''") & "' and ")
                        End If
                    End If
                Next
                'trim last comma
                FieldsListSB.Length -= 1
                'trim last 5 chars from where clause
                WhereListSB.Length -= 5

                ' A row from the second side is kept only when its key text was not seen on the
                ' first side. The result is the rows present on the other side and absent on the
                ' InTarget side.
                If Not src.ContainsKey(FieldsListSB.ToString) Then
                    DerivedTableStringList.Add(WhereListSB.ToString)
                End If
            End While

            rs.Close()

            'work out list of column names
            Dim col As Collection = New Collection
            ' Column metadata is always read from the source server, whatever InTarget is, so the
            ' select list follows the source table's columns.
            GetTableColumnProperties(TableSchema, TableName, TSQL.Server.Source, col, True)

            Dim dic As Dictionary(Of String, Integer)
            ' Name matching follows the comparison's case sensitivity. Without case sensitivity,
            ' "Name" and "NAME" are one key.
            If GlobalsAndUtilsModule.g_oCompareDatabases.ComparisonIsCaseSensitive Then
                dic = New Dictionary(Of String, Integer)
            Else
                dic = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            End If

            ' With no supplied list, or when missing columns take the source value, every source
            ' column is a candidate; otherwise only the supplied names are. Dictionary.Add throws
            ' on a repeated name, including names that differ only by case under the
            ' case-insensitive comparer.
            If tableRules.SuppliedColumnList.Count = 0 Or _
                    tableRules.RuleForMissingColumnsOnInsert = CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue Then
                'Do all the columns in the source
                For Each ColumnProperty As CompAndSync.ColumnProperties In col
                    dic.Add(ColumnProperty.name, 0)
                Next
            Else
                'Use given column list
                For Each ColName In tableRules.SuppliedColumnList
                    dic.Add(ColName, 0)
                Next
            End If

            ListOfFieldNamesSB.Length = 0
            FieldsListSB.Length = 0
            Dim idx As Integer

            'Exclude columns which are not to be included in the column list.
            FieldsListSB.Append("select ")

            ' Walks the source columns in metadata order, so the select list keeps that order. A
            ' supplied name that is not a source column is never selected.
            For Each ColumnProperty As CompAndSync.ColumnProperties In col
                If dic.ContainsKey(ColumnProperty.name) Then
                    Dim BaseDataType As String = _
                        IIf(ColumnProperty.data_type_based_on.Length = 0, _
                            ColumnProperty.data_type, ColumnProperty.data_type_based_on)
                    ' Timestamp, computed, column-set and generated-always columns are skipped and
                    ' appear in neither the select list nor ListOfFieldNamesSB.
                    If BaseDataType <> "timestamp" And Not ColumnProperty.is_computed _
                        And Not ColumnProperty.is_column_set _
                            And ColumnProperty.generated_always_type = CompAndSync.GeneratedAlwaysType.NOT_APPLICABLE Then
                        columnIsString = IsDBGBaseDataTypeAStringType(BaseDataType)
                        columnIsBlob = IsDBGBaseDataTypeABlobType(BaseDataType)
                        ' Decides on the base type (data_type_based_on when it is set), so a
                        ' user-defined type over datetime is handled as datetime.
                        Select Case BaseDataType
                            Case "date", "datetime", "smalldatetime", "datetime2", "datetimeoffset", "time"
                                'Must convert dates and times to format independent of text settings
                                FieldsListSB.Append("[" & ColumnProperty.name & "]=convert(varchar(33),[" & ColumnProperty.name & "],126),")
                                ListOfFieldNamesSB.Append("[" & ColumnProperty.name & "],")
                            ' Each sql_variant column is returned as varbinary(8000), followed by
                            ' five property columns numbered by idx. With two such columns, the
                            ' names run BaseType1 to MaxLength1 and then BaseType2 to MaxLength2,
                            ' which keeps each column's properties apart.
                            Case "sql_variant"
                                'if sql_variant then get sql base type and assume it will fit as it did in the first place
                                idx += 1
                                FieldsListSB.Append("[" & ColumnProperty.name _
                                    & "]=convert(varbinary(8000),[" _
                                    & ColumnProperty.name & "]),")
                                ListOfFieldNamesSB.Append("[" & ColumnProperty.name & "],")
                                FieldsListSB.Append("[BaseType" _
                                    & idx & "]=convert(sysname,SQL_VARIANT_PROPERTY([" _
                                    & ColumnProperty.name & "],'BaseType')),")
                                ListOfFieldNamesSB.Append("[BaseType" & idx & "],")
                                FieldsListSB.Append("[Precision" _
                                    & idx & "]=convert(int,SQL_VARIANT_PROPERTY([" _
                                    & ColumnProperty.name & "],'Precision')),")
                                ListOfFieldNamesSB.Append("[Precision" & idx & "],")
                                FieldsListSB.Append("[Scale" _
                                    & idx & "]=convert(int,SQL_VARIANT_PROPERTY([" _
                                    & ColumnProperty.name & "],'Scale')),")
                                ListOfFieldNamesSB.Append("[Scale" & idx & "],")
                                FieldsListSB.Append("[Collation" _
                                    & idx & "]=convert(sysname,SQL_VARIANT_PROPERTY([" _
                                    & ColumnProperty.name & "],'Collation')),")
                                ListOfFieldNamesSB.Append("[Collation" & idx & "],")
                                FieldsListSB.Append("[MaxLength" _
                                    & idx & "]=convert(int,SQL_VARIANT_PROPERTY([" _
                                    & ColumnProperty.name & "],'MaxLength')),")
                                ListOfFieldNamesSB.Append("[MaxLength" & idx & "],")
                            ' Real and float values are rendered on the server with str at width
                            ' 400 and 8 or 16 decimal places, then left-trimmed. A float of 1.5
                            ' becomes "1.5000000000000000".
                            Case "real"
                                FieldsListSB.Append("[" & ColumnProperty.name _
                                    & "]=convert(varchar(400),ltrim(str([" _
                                    & ColumnProperty.name & "],400,8))),")
                                ListOfFieldNamesSB.Append("[" & ColumnProperty.name & "],")
                            Case "float"
                                FieldsListSB.Append("[" & ColumnProperty.name _
                                    & "]=convert(varchar(400),ltrim(str([" _
                                    & ColumnProperty.name & "],400,16))),")
                                ListOfFieldNamesSB.Append("[" & ColumnProperty.name & "],")
                            ' All other types are selected unchanged under their own names.
                            Case Else
                                FieldsListSB.Append("[" & ColumnProperty.name & "],")
                                ListOfFieldNamesSB.Append("[" & ColumnProperty.name & "],")
                        End Select
                    End If
                End If
            Next
            'trim last comma
            FieldsListSB.Length -= 1
            ' Both lists lose their trailing comma. ListOfFieldNamesSB later names the #a columns
            ' for the INSERTs and the final select.
            ListOfFieldNamesSB.Length -= 1

            ' Shared FROM ... WHERE prefix. Each row's clause from DerivedTableStringList is
            ' appended to it.
            FromWhereClause = " from [" & TableSchema & "].[" & TableName & "] where "

            ' The identity column, read from the source, decides how #a keeps row order below.
            Dim IDColName As String = GetIdentityColumnName(TableSchema, TableName, TSQL.Server.Source)

            Dim idcolumnIsString As Boolean
            ' Without an identity column, a bigint identity named DBGOrderByColumn is added to #a
            ' so rows can be ordered by insertion. idcolumnIsString is True when the table has its
            ' own identity column.
            If IDColName.Length = 0 Then
                IDColName = "DBGOrderByColumn"
                idcolumnIsString = False
            Else
                idcolumnIsString = True
            End If

            Dim FirstPass As Boolean = True
            qualifiedTableName = String.Empty

            ' One WHERE clause per row to fetch. A single row needs no temp table: the SQL is just
            ' the select with that clause.
            For Each DerivedWhere In DerivedTableStringList
                If g_oUserSettings.StopProcessing Then Throw New Exception("Stopped by request.")
                SQLStr.Length = 0
                If DerivedTableStringList.Count = 1 Then
                    SQLStr.Append(FieldsListSB)
                    SQLStr.Append(FromWhereClause)
                    SQLStr.Append(DerivedWhere)

                    qualifiedTableName = SQLStr.ToString
                Else
                    ' For several rows, #a is dropped and then created by SELECT INTO from the
                    ' first row. Each further row is added by its own INSERT, and all of these run
                    ' on the side opposite InTarget.
                    If FirstPass Then
                        SQLStr.Append("if object_id('tempdb..#a')is not null drop table #a")
                        If Not mvarTSQL2.ExecuteNoRs(IIf(InTarget, TSQL.Server.Source, TSQL.Server.Target), SQLStr.ToString, err) Then
                            Throw New Exception(err)
                        End If
                        SQLStr.Length = 0
                        ' SELECT INTO carries the identity property of the source column into #a.
                        ' identity_insert is therefore switched on, so the later INSERTs, which
                        ' need an explicit column list, can supply the identity values.
                        If idcolumnIsString Then
                            SQLStr.Append(FieldsListSB)
                            SQLStr.Append(" into #a ")
                            SQLStr.Append(FromWhereClause)
                            SQLStr.Append(DerivedWhere)
                            SQLStr.Append(" set identity_insert #a on")
                        Else
                            SQLStr.Append(FieldsListSB)
                            SQLStr.Append(",")
                            SQLStr.Append(IDColName)
                            SQLStr.Append("=identity(bigint,1,1) into #a ")
                            SQLStr.Append(FromWhereClause)
                            SQLStr.Append(DerivedWhere)
                        End If

                        FirstPass = False
                    Else
                        If idcolumnIsString Then
                            SQLStr.Append("insert into #a(")
                            SQLStr.Append(ListOfFieldNamesSB)
                            SQLStr.Append(") ")
                            SQLStr.Append(FieldsListSB)
                            SQLStr.Append(FromWhereClause)
                            SQLStr.Append(DerivedWhere)
                        Else
                            SQLStr.Append("insert into #a ")
                            SQLStr.Append(FieldsListSB)
                            SQLStr.Append(FromWhereClause)
                            SQLStr.Append(DerivedWhere)
                        End If
                    End If

                    If Not mvarTSQL2.ExecuteNoRs(IIf(InTarget, TSQL.Server.Source, TSQL.Server.Target), SQLStr.ToString, err) Then
                        Throw New Exception(err)
                    End If
                End If
            Next


            'append relevant information to sql and return as rs with order by clause
            If DerivedTableStringList.Count = 0 Then
                qualifiedTableName = FieldsListSB.ToString & FromWhereClause & "1=0"
            ElseIf DerivedTableStringList.Count <> 1 Then
                SQLStr.Length = 0
                SQLStr.Append("select ")
                SQLStr.Append(ListOfFieldNamesSB)
                SQLStr.Append(" from #a order by ")
                SQLStr.Append(IDColName)
                If idcolumnIsString Then
                    SQLStr.Append(" set identity_insert #a off")
                End If
                qualifiedTableName = SQLStr.ToString
            End If

            ' In the single-row case this is the SQL set inside the loop.
            Return qualifiedTableName
        Finally
            ' The Finally closes the reader left open by an exception in either key pass.
            If rs IsNot Nothing Then
                If Not rs.IsClosed Then rs.Close()
            End If
        End Try
    End Function
#End Region

End Class
