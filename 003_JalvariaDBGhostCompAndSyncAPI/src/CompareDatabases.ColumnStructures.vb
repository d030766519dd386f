' Compares column definitions and DDL triggers between the source and target databases, and
' describes one column for display. NoColumnsDiffer loads each side's column metadata, keyed by
' table and then by column, and pairs the columns found on both sides. Each pair goes to
' CompareColumnStructures, which copies source values onto the target wherever a difference is to
' be ignored, then decides with Equals. GetColumnProperties turns one column's metadata into "Name
' = value" lines. For the target, those lines take their ordinal position from a per-table
' dictionary cache that a query against INFORMATION_SCHEMA.COLUMNS refills.
Imports System.XML
Imports System.Linq
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Features

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Neutralises differences that should not count by overwriting target fields with source
    ''' values, and by lowercasing both sides when the database is case-insensitive. The real
    ''' decision is the Equals call at the end, so each rule below works by making the ignored
    ''' fields identical first.
    ''' </summary>
    Private Function CompareColumnStructures(ByVal TargetColRecord As CompAndSync.ColumnProperties, ByVal SourceColRecord As CompAndSync.ColumnProperties) As Boolean
        ' When both columns have default constraints and the source default name contains a double
        ' underscore, the target takes the source's default name and schema, so these names never
        ' produce a difference.
        If TargetColRecord.is_default_cnst And SourceColRecord.is_default_cnst Then
            If SourceColRecord.default_name.Contains("__") Then
                TargetColRecord.default_name = SourceColRecord.default_name
                TargetColRecord.default_schema = SourceColRecord.default_schema
            End If
        End If

        '...We need to take the case sensitive of the databases into account here!
        '...If the comparison is done on a case-insensitive database then we have a "ToLower()"
        '...on all the fields to ensure that case differences do not bubble through to the GUI.
        '...Note that we do not need to do this for the table- or column name as that would
        '...have resulted in an "AlterTable - drop column - add column" process.
        If Not mvarDBIsCaseSensitive Then
            ' The default name is lowercased only together with a non-empty default schema. A name
            ' whose schema is empty keeps its case.
            If TargetColRecord.default_schema.Length <> 0 Then
                TargetColRecord.default_schema = TargetColRecord.default_schema.ToLowerInvariant
                TargetColRecord.default_name = TargetColRecord.default_name.ToLowerInvariant
            End If
            If SourceColRecord.default_schema.Length <> 0 Then
                SourceColRecord.default_schema = SourceColRecord.default_schema.ToLowerInvariant
                SourceColRecord.default_name = SourceColRecord.default_name.ToLowerInvariant
            End If
        End If

        ' Schema and table names are lowercased on both sides unconditionally. Rule and XML schema
        ' collection names are lowercased only when their schema is non-empty.
        If Not mvarDBIsCaseSensitive Then
            TargetColRecord.schema = TargetColRecord.schema.ToLowerInvariant
            SourceColRecord.schema = SourceColRecord.schema.ToLowerInvariant
            TargetColRecord.tblname = TargetColRecord.tblname.ToLowerInvariant
            SourceColRecord.tblname = SourceColRecord.tblname.ToLowerInvariant
            '...SQL2005+
            If TargetColRecord.rule_schema.Length <> 0 Then
                TargetColRecord.rule_schema = TargetColRecord.rule_schema.ToLowerInvariant
                TargetColRecord.rule_name = TargetColRecord.rule_name.ToLowerInvariant
            End If
            If SourceColRecord.rule_schema.Length <> 0 Then
                SourceColRecord.rule_schema = SourceColRecord.rule_schema.ToLowerInvariant
                SourceColRecord.rule_name = SourceColRecord.rule_name.ToLowerInvariant
            End If
            '...SQL2005+ (XML Schema Collections.)
            If SourceColRecord.xml_collection_schema.Length <> 0 Then
                SourceColRecord.xml_collection_schema = SourceColRecord.xml_collection_schema.ToLowerInvariant
                SourceColRecord.xml_collection_name = SourceColRecord.xml_collection_name.ToLowerInvariant
            End If
            If TargetColRecord.xml_collection_schema.Length <> 0 Then
                TargetColRecord.xml_collection_schema = TargetColRecord.xml_collection_schema.ToLowerInvariant
                TargetColRecord.xml_collection_name = TargetColRecord.xml_collection_name.ToLowerInvariant
            End If
            ' Any difference in column name is wiped by copying the source name, so a name pair
            ' such as Id/ID cannot make the records unequal here.
            If TargetColRecord.name <> SourceColRecord.name Then
                TargetColRecord.name = SourceColRecord.name
            End If
        End If

        ' Unless ordinal checking is switched on, moving a column within its table is not a
        ' difference.
        If Not mvarCheckOrdinalPosition Then
            TargetColRecord.ordinal_position = SourceColRecord.ordinal_position
        End If

        '...Collations
        If mvarIgnoreCollations Then
            ' With collations ignored, the target simply adopts the source collation.
            TargetColRecord.collation_name = SourceColRecord.collation_name
        End If

        ' Both ANSI trim flags are copied together when padding differences are ignored.
        If mvarIgnoreAnsiPadding Then
            TargetColRecord.uses_ansi_trim_is_null = SourceColRecord.uses_ansi_trim_is_null
            TargetColRecord.uses_ansi_trim = SourceColRecord.uses_ansi_trim
        End If

        '...We do not compare on the ColIDs.
        TargetColRecord.cc_colid = SourceColRecord.cc_colid
        ' The default-column id and the data-type-has-default flag are neutralised along with the
        ' computed-column id.
        TargetColRecord.def_colid = SourceColRecord.def_colid
        TargetColRecord.data_type_has_default = SourceColRecord.data_type_has_default

        ' The user-defined branch wins when both columns are user-defined. The computed-column
        ' branch below is reached only when they are not both user-defined.
        If TargetColRecord.is_user_defined And SourceColRecord.is_user_defined Then
            '...Non-sensical differences in User-Defined data types FROM SQL2005 ON!
            TargetColRecord.collation_name = SourceColRecord.collation_name
            TargetColRecord.max_length = SourceColRecord.max_length
            TargetColRecord.precision = SourceColRecord.precision
            TargetColRecord.scale = SourceColRecord.scale
        ElseIf TargetColRecord.is_computed And SourceColRecord.is_computed Then
            TargetColRecord.collation_name = SourceColRecord.collation_name
            ' FormulaIsTheSame is consulted only when the texts differ. If it judges the formulas
            ' equivalent, the source text replaces the target's so Equals sees identical strings.
            If TargetColRecord.cc_def <> SourceColRecord.cc_def AndAlso
                FormulaIsTheSame(SourceColRecord.cc_def, TargetColRecord.cc_def) Then
                '...We need to treat changes here - Sql2005 reversing mathematical operators to Tadpoles :-(.
                TargetColRecord.cc_def = SourceColRecord.cc_def
            End If
        End If

        If TargetColRecord.is_default_cnst And SourceColRecord.is_default_cnst Then
            ' Default definitions get the same equivalence treatment as computed formulas, but
            ' only when both columns carry default constraints.
            If TargetColRecord.default_def <> SourceColRecord.default_def AndAlso
                FormulaIsTheSame(SourceColRecord.default_def, TargetColRecord.default_def) Then
                '...We need to treat changes here - Sql2005 reversing mathematical
                '...operators to Tadpoles :-(.
                TargetColRecord.default_def = SourceColRecord.default_def
            End If
        End If

        ' Two sysname columns never differ by collation.
        If TargetColRecord.data_type = "sysname" And SourceColRecord.data_type = "sysname" Then
            TargetColRecord.collation_name = SourceColRecord.collation_name
        End If


        '...Changes in data types in SQL2005 and up. Note that SQL2000 and below
        '...are not an issue, as they would be flagged as being different.
        If (ServerSourceMajorVersion < SQL2005_VN And ServerTargetMajorVersion >= SQL2005_VN) Or
            (ServerSourceMajorVersion >= SQL2005_VN And ServerTargetMajorVersion < SQL2005_VN) Then
            ' This block runs only when one server's major version is below SQL2005_VN and the
            ' other is at or above it. Two servers on the same side of that boundary skip it. Here
            ' the data type schema is ignored unless a user-defined type is involved.
            If Not TargetColRecord.is_user_defined And Not SourceColRecord.is_user_defined Then
                TargetColRecord.data_type_schema = SourceColRecord.data_type_schema
            End If

            '...Computed column with text data type result gave different is_persisted value
            '...http://technet.microsoft.com/en-gb/library/ms190986.aspx
            If TargetColRecord.is_computed And SourceColRecord.is_computed Then
                ' For computed columns across the version boundary, persistence and precision are
                ' ignored.
                TargetColRecord.is_persisted = SourceColRecord.is_persisted
                TargetColRecord.precision = SourceColRecord.precision
            End If
            ' Precision is ignored for the listed character, binary and timestamp types when the
            ' source type is not user-defined. The source type alone chooses the case.
            If Not SourceColRecord.is_user_defined Then
                Select Case SourceColRecord.data_type
                    Case "char", "nchar", "varchar", "nvarchar", "text", "ntext", "sysname", "timestamp", "binary"
                        TargetColRecord.precision = SourceColRecord.precision

                End Select
            End If
        End If
        ' Returns True only if every remaining field matches after the adjustments above.
        Return TargetColRecord.Equals(SourceColRecord)       '...Phew!
    End Function

    ''' <summary>
    ''' Returns True when no paired column differs. Returns False either when differences exist or
    ''' when StopProcessing is set. If it is set at the first check, ColumnsDiffer is left as the
    ''' caller passed it; otherwise it is replaced with a new collection.
    ''' </summary>
    Friend Function NoColumnsDiffer(ByRef ColumnsDiffer As Collection) As Boolean
        If g_oUserSettings.StopProcessing Then Return False
        ColumnsDiffer = New Collection
        Dim SourceTableColumnMetaData As Dictionary(Of String, Dictionary(Of String, CompAndSync.ColumnProperties)) _
            = Me.GetSourceTableColumnMetaData
        If g_oUserSettings.StopProcessing Then Return False
        Dim TargetTableColumnMetaData As Dictionary(Of String, Dictionary(Of String, CompAndSync.ColumnProperties)) _
            = Me.GetTargetTableColumnMetaData
        If g_oUserSettings.StopProcessing Then Return False

        ' Only tables present on both sides, and only columns present in both, are compared.
        ' Columns that exist on one side only never reach ColumnsDiffer here.
        For Each item In TargetTableColumnMetaData
            If SourceTableColumnMetaData.ContainsKey(item.Key) Then
                For Each col In item.Value
                    If SourceTableColumnMetaData(item.Key).ContainsKey(col.Key) Then
                        Dim TargetColRecord As CompAndSync.ColumnProperties = col.Value
                        Dim SourceColRecord As CompAndSync.ColumnProperties = SourceTableColumnMetaData(item.Key)(col.Key)
                        ' The reference is built before CompareColumnStructures runs, so it uses
                        ' the target names as read rather than any lowercased values.
                        Dim FullColumnReference As String = "[" & TargetColRecord.schema & "].[" & TargetColRecord.tblname & "].[" & TargetColRecord.name & "]"
                        If Not CompareColumnStructures(TargetColRecord, SourceColRecord) Then
                            ColumnsDiffer.Add(FullColumnReference)
                        End If
                    End If
                Next
            End If
        Next
        ' History-table entries are removed before sorting. The empty-or-not result reflects the
        ' filtered collection.
        ColumnsDiffer = RemoveChildObjectsToDoWithAnyPossibleHistoryTables(ColumnsDiffer)
        ColumnsDiffer = SortOutCollection(ColumnsDiffer)

        Return (ColumnsDiffer.Count = 0)
    End Function

    ''' <summary>
    ''' Returns True when the first column of the first row is non-zero. A failed query, an
    ''' exception or an empty result set all yield False, so "absent" and "could not check" look the
    ''' same.
    ''' </summary>
    Public Function TableExists(ByVal sOwner As String, ByVal sName As String, ByVal DBtoExecuteOn As TSQL.Server) As Boolean
        Dim oSQL_Functions As New SQL_Functions
        Dim rsTarget As SqlClient.SqlDataReader = Nothing
        Dim sError As String = String.Empty

        Try
            Dim lsSQL As String = oSQL_Functions.TableExists(sName, sOwner)
            If Not mvarTSQL.ExecuteWithRs(DBtoExecuteOn, lsSQL, sError, rsTarget) Then
                Return False
            End If

            ' The return value of Read is ignored. If no row comes back, reading rs(0) throws, and
            ' the Catch turns that into False.
            rsTarget.Read()

            Dim Exists As Boolean = rsTarget(0) <> 0
            rsTarget.Close()
            Return Exists
        Catch ex As Exception
            Return False
        Finally
            ' Closes the reader on every path that left it open, including early returns and
            ' exceptions.
            If rsTarget IsNot Nothing AndAlso Not rsTarget.IsClosed Then rsTarget.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds display lines for one column from either the target or the source metadata and
    ''' replaces ColumnProperties with them. Which lines appear depends on the column kind, the data
    ''' type, the ignore settings and the versions of both servers.
    ''' </summary>
    Public Sub GetColumnProperties(ByVal InTarget As Boolean, ByVal TableName As String, ByVal Owner As String, ByVal ColumnName As String, ByRef ColumnProperties() As String)
        '...This function understands what the proper comparison syntax will be
        '...and creates an array with the correct properties for the column.
        Dim mvarColumnProperties As New List(Of String)
        Dim oTargetTableColMetaData As CompAndSync.ColumnProperties = Nothing

        If InTarget Then
            ' Throws if the column is not found, because the structure lookups index the
            ' dictionary directly.
            oTargetTableColMetaData = GetTargetTableColumnAsStructure(Owner, TableName, ColumnName)
        Else
            oTargetTableColMetaData = GetSourceTableColumnAsStructure(Owner, TableName, ColumnName)
        End If

        ' Computed columns report their formula instead of data type details. Persistence is shown
        ' only when both servers are at SQL2005_VN or later.
        If oTargetTableColMetaData.is_computed Then
            mvarColumnProperties.Add(("IsComputed = " & Trim(CStr(oTargetTableColMetaData.is_computed))).TrimEnd)
            mvarColumnProperties.Add(("ComputedText = " & Trim(RemoveSpuriosCharactersFromString(oTargetTableColMetaData.cc_def))).TrimEnd)
            If ServerTargetMajorVersion >= SQL2005_VN And ServerSourceMajorVersion >= SQL2005_VN Then mvarColumnProperties.Add(("Column is Persisted = " & CStr(oTargetTableColMetaData.is_persisted)).TrimEnd)
        Else
            mvarColumnProperties.Add(("Datatype = " & Trim(oTargetTableColMetaData.data_type)).TrimEnd)
            Select Case oTargetTableColMetaData.data_type
                '...String
                Case "ntext", "text", "varchar", "nvarchar", "char", "nchar", "binary", "varbinary"
                    ' A max_length of zero or less is shown as MAX. For example, -1 gives "Length
                    ' = MAX" and 50 gives "Length = 50".
                    mvarColumnProperties.Add(("Length = " & IIf(oTargetTableColMetaData.max_length <= 0, "MAX", CStr(oTargetTableColMetaData.max_length))).TrimEnd)
                Case "int", "bigint", "smallint", "tinyint"
                    mvarColumnProperties.Add(("Identity = " & Trim(CStr(oTargetTableColMetaData.is_identity))).TrimEnd)
                    ' Seed, increment and NotForRepl lines appear only for identity columns, after
                    ' the Identity line.
                    If oTargetTableColMetaData.is_identity Then
                        mvarColumnProperties.Add(("IdentitySeed = " & CStr(IIf(oTargetTableColMetaData.is_identity, Trim(CStr(oTargetTableColMetaData.ident_seed)), String.Empty))).TrimEnd)
                        mvarColumnProperties.Add(("IdentityIncrement = " & CStr(IIf(oTargetTableColMetaData.is_identity, Trim(CStr(oTargetTableColMetaData.ident_incr)), String.Empty))).TrimEnd)
                        mvarColumnProperties.Add(("NotForRepl = " & Trim(CStr(oTargetTableColMetaData.id_not_for_repl))).TrimEnd)
                    End If
                    '...BIT
                Case "bit", "money", "smallmoney", "datetime", "smalldatetime", "uniqueidentifier"
                ' The preceding case adds nothing beyond the data type. The datetime2,
                ' datetimeoffset and time types report scale only.
                Case "datetime2", "datetimeoffset", "time"
                    mvarColumnProperties.Add(("NumericScale = " & Trim(CStr(oTargetTableColMetaData.scale))).TrimEnd)
                Case "float", "real"
                    mvarColumnProperties.Add(("NumericPrecision = " & Trim(CStr(oTargetTableColMetaData.precision))).TrimEnd)
                ' Any type not listed above reports both precision and scale.
                Case Else
                    mvarColumnProperties.Add(("NumericPrecision = " & Trim(CStr(oTargetTableColMetaData.precision))).TrimEnd)
                    mvarColumnProperties.Add(("NumericScale = " & Trim(CStr(oTargetTableColMetaData.scale))).TrimEnd)
            End Select
        End If

        ' Nullability is always listed. The rowguid line appears only when the flag is set.
        mvarColumnProperties.Add(("AllowNulls = " & Trim(CStr(oTargetTableColMetaData.is_nullable))).TrimEnd)
        If oTargetTableColMetaData.is_rowguidcol Then
            mvarColumnProperties.Add(("IsRowGuidCol = " & Trim(CStr(oTargetTableColMetaData.is_rowguidcol))).TrimEnd)
        End If

        ' The length is used as a Boolean, so any non-empty rule name adds a line.
        If oTargetTableColMetaData.rule_name.Length Then mvarColumnProperties.Add(("RULE = " & Trim(oTargetTableColMetaData.rule_name)).TrimEnd)
        ' A column with a default constraint lists its definition only when that definition is
        ' non-empty. Otherwise a DEFAULT line is always added, even when default_name is empty.
        If oTargetTableColMetaData.is_default_cnst Then
            If oTargetTableColMetaData.default_def.Length Then mvarColumnProperties.Add(("DRIDefault = " & oTargetTableColMetaData.default_def).TrimEnd)
        Else
            mvarColumnProperties.Add(("DEFAULT = " & oTargetTableColMetaData.default_name).TrimEnd)
        End If
        '...Collations
        If Not mvarIgnoreCollations And oTargetTableColMetaData.collation_name.Length <> 0 Then
            ' No collation line is added when collations are ignored or the name is empty.
            mvarColumnProperties.Add(("Collation = " & oTargetTableColMetaData.collation_name).TrimEnd)
        End If

        '...SQL2005 and upwards.
        If ServerTargetMajorVersion >= SQL2005_VN And ServerSourceMajorVersion >= SQL2005_VN Then
            '...XML Schema Collection.
            If oTargetTableColMetaData.xml_collection_name.Length Then mvarColumnProperties.Add(("XML Schema Collection = " & oTargetTableColMetaData.xml_collection_name).TrimEnd)

            '...SQL2008 and Upwards.
            If ServerTargetMajorVersion >= SQL2008_VN And ServerSourceMajorVersion >= SQL2008_VN Then
                ' Sparse, filestream and column-set lines appear only when the flag is true and
                ' both servers are at SQL2008_VN or later.
                If oTargetTableColMetaData.is_sparse Then mvarColumnProperties.Add(("Column is Sparse = " & CStr(oTargetTableColMetaData.is_sparse)).TrimEnd)
                If oTargetTableColMetaData.is_filestream Then mvarColumnProperties.Add(("Column is Filestream = " & CStr(oTargetTableColMetaData.is_filestream)).TrimEnd)
                If oTargetTableColMetaData.is_column_set Then mvarColumnProperties.Add(("Column is Column Set = " & CStr(oTargetTableColMetaData.is_column_set)).TrimEnd)
            End If
        End If

        ' The target position comes from GetColumnOrdinalPosition, which ranks the column among
        ' its table's columns through a query on the target. The source uses the stored
        ' ordinal_position value directly.
        If mvarCheckOrdinalPosition Then
            If InTarget Then
                mvarColumnProperties.Add(("Ordinal Position = " & Me.GetColumnOrdinalPosition(Owner, TableName, ColumnName, False)).TrimEnd)
            Else
                mvarColumnProperties.Add(("Ordinal Position = " & CStr(oTargetTableColMetaData.ordinal_position)).TrimEnd)
            End If
        End If

        ' The ByRef array is replaced wholesale, never appended to.
        ColumnProperties = mvarColumnProperties.ToArray
    End Sub

    ''' <summary>
    ''' Reads the target column's position from the cache. On a miss, or when Reload is set, it
    ''' queries the target for the whole table, replaces the cache with that table's rows and looks
    ''' up again. It returns an empty string if the column is still absent, and query errors
    ''' propagate as exceptions.
    ''' </summary>
    Friend Function GetColumnOrdinalPosition(ByVal TableOwner As String, ByVal TableName As String, ByVal ColumnName As String, Optional ByVal Reload As Boolean = False) As String
        Dim sError As String = String.Empty
        Dim rs As SqlClient.SqlDataReader = Nothing
        Try
            Dim lsSQL, lvKey, lvOrdinalPositionValue As String
            If Reload Then
                lvOrdinalPositionValue = String.Empty
            Else
                lvOrdinalPositionValue = GetColumnOrdinalPositionFromDictionary(TableOwner, TableName, ColumnName)
            End If

            ' An empty string means the cache had no entry, because the length acts as a Boolean.
            If lvOrdinalPositionValue.Length Then Return lvOrdinalPositionValue
            '...Nope, lets go flood the dictionary once again...
            lsSQL = GetColumnOrdinalPositionSQL(TableOwner, TableName)

            '...Reset the dictionary.
            mvarTargetColOrdinalPositionDic = New Dictionary(Of String, String)

            ' The query always runs on the target server, whichever side the caller is describing.
            ' Because the cache was reset just above, entries for previously loaded tables are
            ' gone.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, lsSQL, sError, rs) Then
                Throw New Exception(sError)
            End If

            Do While rs.Read()
                ' Keys use the owner and table exactly as passed and the column name as returned.
                ' The dictionary uses the default case-sensitive comparer, so the final lookup
                ' succeeds only if ColumnName matches that case exactly.
                lvKey = "[" & TableOwner & "].[" & TableName & "].[" & rs(0) & "]"
                lvOrdinalPositionValue = CStr(rs(1))
                mvarTargetColOrdinalPositionDic.Add(lvKey, lvOrdinalPositionValue)
            Loop

            '...One more time...
            Return GetColumnOrdinalPositionFromDictionary(TableOwner, TableName, ColumnName)
        Finally
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates the cache on first use. Returns an empty string rather than throwing when the key is
    ''' missing.
    ''' </summary>
    Private Function GetColumnOrdinalPositionFromDictionary(ByVal TableOwner As String, ByVal TableName As String, ByVal ColumnName As String) As String
        Dim lvKey As String = "[" & TableOwner & "].[" & TableName & "].[" & ColumnName & "]"
        If mvarTargetColOrdinalPositionDic Is Nothing Then mvarTargetColOrdinalPositionDic = New Dictionary(Of String, String)
        With mvarTargetColOrdinalPositionDic
            If .ContainsKey(lvKey) Then
                Return .Item(lvKey)
            Else
                Return String.Empty
            End If
        End With
    End Function

    ''' <summary>
    ''' Single quotes are doubled so the names can sit inside string literals. POSITION counts the
    ''' table's columns whose ordinal is at most this column's, which yields a gap-free rank: stored
    ''' ordinals 1, 2 and 4 come back as positions 1, 2 and 3.
    ''' </summary>
    Private Function GetColumnOrdinalPositionSQL(ByVal TableOwner As String, ByVal TableName As String) As String
        Dim SafeOwner As String = Replace(TableOwner, "'", "''")
        Dim SafeName As String = Replace(TableName, "'", "''")
        Dim lvSQL As String = "select"
        lvSQL = lvSQL & " C1.COLUMN_NAME"
        lvSQL = lvSQL & ",POSITION=("
        lvSQL = lvSQL & "select"
        lvSQL = lvSQL & " count(*)"
        lvSQL = lvSQL & " from"
        lvSQL = lvSQL & " INFORMATION_SCHEMA.COLUMNS C2"
        lvSQL = lvSQL & " where"
        lvSQL = lvSQL & " C2.TABLE_SCHEMA='" & SafeOwner & "'"
        lvSQL = lvSQL & " and C2.TABLE_NAME='" & SafeName & "'"
        lvSQL = lvSQL & " and C2.ORDINAL_POSITION <= C1.ORDINAL_POSITION"
        lvSQL = lvSQL & ")"
        lvSQL = lvSQL & "from"
        lvSQL = lvSQL & " INFORMATION_SCHEMA.COLUMNS C1 "
        lvSQL = lvSQL & " where"
        lvSQL = lvSQL & " C1.TABLE_SCHEMA='" & SafeOwner & "'"
        lvSQL = lvSQL & " and C1.TABLE_NAME='" & SafeName & "' "
        lvSQL = lvSQL & " order by"
        lvSQL = lvSQL & " C1.ORDINAL_POSITION"
        Return lvSQL
    End Function

    ''' <summary>
    ''' Pairs DDL triggers by key and checks the disabled state, CLR flag, fire-first and fire-last
    ''' settings, then the SQL text. If the source has no DDL triggers it returns True at once,
    ''' whatever the target holds.
    ''' </summary>
    Public Function NoDDLTriggersDiffer(ByRef TriggersDiffer As Collection) As Boolean
        '...Get the triggers in the source.
        Dim SourceDDLTriggers As Dictionary(Of String, CompAndSync.DDLTriggerProperties) = GetDDLTriggerDefinitions(TSQL.Server.Source)
        ' The collection is replaced before the early return, so callers always receive a fresh
        ' one.
        TriggersDiffer = New Collection

        If SourceDDLTriggers.Count = 0 Then Return True

        For Each TargetDDLTriggerDictEntry In GetDDLTriggerDefinitions(TSQL.Server.Target)
            Dim SourceDDLTrigger As CompAndSync.DDLTriggerProperties
            Dim TargetDDLTrigger As CompAndSync.DDLTriggerProperties
            Dim TheTriggerIsTheSame As Boolean
            Dim DDLTriggerFromComp As String

            If SourceDDLTriggers.ContainsKey(TargetDDLTriggerDictEntry.Key) Then
                TargetDDLTrigger = TargetDDLTriggerDictEntry.Value
                SourceDDLTrigger = SourceDDLTriggers(TargetDDLTriggerDictEntry.Key)

                ' Each check runs only while the earlier checks have all matched, so the first
                ' mismatch settles the result.
                TheTriggerIsTheSame = True
                '... First we check attributes - then the content.
                If TheTriggerIsTheSame Then TheTriggerIsTheSame = (SourceDDLTrigger.ExecIsTriggerDisabled = TargetDDLTrigger.ExecIsTriggerDisabled)
                If TheTriggerIsTheSame Then TheTriggerIsTheSame = (SourceDDLTrigger.IsCLR = TargetDDLTrigger.IsCLR)
                If ComparisonIsCaseSensitive Then
                    If TheTriggerIsTheSame Then TheTriggerIsTheSame = (SourceDDLTrigger.FireFirstDef = TargetDDLTrigger.FireFirstDef)
                    If TheTriggerIsTheSame Then TheTriggerIsTheSame = (SourceDDLTrigger.FireLastDef = TargetDDLTrigger.FireLastDef)
                Else
                    If TheTriggerIsTheSame Then TheTriggerIsTheSame = (SourceDDLTrigger.FireFirstDef.ToLowerInvariant = TargetDDLTrigger.FireFirstDef.ToLowerInvariant)
                    If TheTriggerIsTheSame Then TheTriggerIsTheSame = (SourceDDLTrigger.FireLastDef.ToLowerInvariant = TargetDDLTrigger.FireLastDef.ToLowerInvariant)
                End If

                ' The text comparison is binary, and therefore case-sensitive, even when
                ' ComparisonIsCaseSensitive is off. Only the fire-first and fire-last settings
                ' honour that setting.
                If TheTriggerIsTheSame Then TheTriggerIsTheSame = (StrComp(RemoveSpuriosCharactersFromString(SourceDDLTrigger.SQLText), _
                                                                           RemoveSpuriosCharactersFromString(TargetDDLTrigger.SQLText), _
                                                                           CompareMethod.Binary) = 0)

                If Not TheTriggerIsTheSame Then
                    DDLTriggerFromComp = "[" & SourceDDLTrigger.Name & "]"
                    TriggersDiffer.Add(DDLTriggerFromComp)
                    ' A differing target trigger is also recorded in the shared dictionary
                    ' g_dicDDLTriggerTarget under the same key, and Add throws if that key is
                    ' already present.
                    g_dicDDLTriggerTarget.Add(TargetDDLTriggerDictEntry.Key, TargetDDLTriggerDictEntry.Value)
                End If
            End If
        Next

        TriggersDiffer = SortOutCollection(TriggersDiffer)
        Return TriggersDiffer.Count = 0
    End Function

    ''' <summary>
    ''' Returns the last table dictionary from GetTableMetaData's values. The result is Nothing when
    ''' no table comes back, and the loop keeps only the final entry if several tables are returned.
    ''' </summary>
    Private ReadOnly Property GetTargetColumnMetaData(ByVal Schema As String, ByVal TableName As String, ByVal lst() As String, ByVal ExcludeColumns As Boolean) As Dictionary(Of String, CompAndSync.ColumnProperties)
        Get
            Dim TblDict As Dictionary(Of String, CompAndSync.ColumnProperties) = Nothing
            For Each ele In GetTableMetaData(TSQL.Server.Target, Schema, TableName, lst, ExcludeColumns).Values
                TblDict = ele
            Next
            Return TblDict
        End Get
    End Property

    ''' <summary>
    ''' Calls GetTableMetaData with empty schema and table names, an empty column list and no
    ''' exclusion. The result is keyed by table and then by column.
    ''' </summary>
    Private ReadOnly Property GetTargetTableColumnMetaData() As Dictionary(Of String, Dictionary(Of String, CompAndSync.ColumnProperties))
        Get
            Dim lst As New List(Of String)
            Return GetTableMetaData(TSQL.Server.Target, String.Empty, String.Empty, lst.ToArray, False)
        End Get
    End Property

    Friend ReadOnly Property GetTargetTableColumnAsStructure(ByVal Schema As String, ByVal TableName As String, ByVal Column As String) As CompAndSync.ColumnProperties
        Get
            Dim arColunmNames As String() = {Column}
            Dim d As Dictionary(Of String, CompAndSync.ColumnProperties) = GetTargetColumnMetaData(Schema, TableName, arColunmNames, False)
            ' The key is lowercased only when the database is case-insensitive, so the lookup must
            ' match how the metadata dictionary was keyed. An absent column throws
            ' KeyNotFoundException.
            Dim key As String = CStr(IIf(mvarDBIsCaseSensitive, Column, Column.ToLowerInvariant))
            Return d(key)
        End Get
    End Property

    Friend ReadOnly Property GetSourceTableColumnAsStructure(ByVal Schema As String, ByVal TableName As String, ByVal Column As String) As CompAndSync.ColumnProperties
        Get
            Dim arColunmNames As String() = {Column}
            ' Mirrors the target lookup above but reads the source metadata, with the same case
            ' rule and the same exception when the column is absent.
            Dim d As Dictionary(Of String, CompAndSync.ColumnProperties) = GetSourceColumnMetaData(Schema, TableName, arColunmNames, False)
            Dim key As String = CStr(IIf(mvarDBIsCaseSensitive, Column, Column.ToLowerInvariant))
            Return d(key)
        End Get
    End Property

End Class
