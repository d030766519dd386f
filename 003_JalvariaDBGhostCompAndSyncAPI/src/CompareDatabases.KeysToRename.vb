' Finds foreign keys, unique constraints and primary keys that match between the source and target
' databases in definition but differ in name. Each routine reads catalog metadata from both
' servers through mvarTSQL, choosing a query by that server's major version. It matches
' constraints by a key built from their definition rather than by name, and lowercases keys when
' mvarDBIsCaseSensitive is False. For matched pairs that pass its guards, it adds a
' "<TargetName>[schema].[targetName]<SourceName>[sourceName]" string to the caller's
' KeysNeedRenaming collection. It also records the pair in both directions in
' mvarSourceConstraintsTheSameDic and mvarTargetConstraintsTheSameDic; for primary keys this
' happens even when a system-named key stops the rename.
Imports Jalvaria.DBGhost.CompAndSyncAPI.Exceptions
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.Enums
Imports Jalvaria.DBGhost.Features

Partial Friend Class CompareDatabases

    ''' <summary>
    ''' Get All Forein Keys That will need to be renamed
    ''' </summary>
    ''' <param name="KeysNeedRenaming">
    ''' The code as it pertains to renaming the Constriants
    ''' </param>
    Private Sub FKsToRename(ByRef KeysNeedRenaming As Collection)
        ' ConstraintName is the name of the constraint whose rows are being gathered, and
        ' SourceKey is its definition signature. Both carry over between reader rows, because one
        ' foreign key spans one row per column pair.
        Dim ConstraintName As String = String.Empty
        ' Maps each source foreign key signature to the source constraint's name. Matching target
        ' keys are looked up here.
        Dim KeysNeedRenamingDic As New Dictionary(Of String, String)
        Dim SourceKey As String = String.Empty
        Dim Errstr As String = String.Empty
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim text As String
        Dim pk_column As String
        Dim pk_parent As String
        Dim fk_schema As String
        Dim fk_parent As String
        Dim fk_parent_schema As String
        Dim fk_column As String
        ' Only drc.ConstraintName is used, as a holder for the current row's name. drcTarget
        ' carries the schema, table, target name and source name of a target key to rename, with
        ' the source name held in SQLText.
        Dim drc As New CompAndSync.DRIConstraintProperties
        Dim drcTarget As New CompAndSync.DRIConstraintProperties
        Dim TargetSchema As String = String.Empty
        Dim TargetTable As String = String.Empty

        ' On 2016 and later, referenced tables that are file tables or temporal history tables
        ' (temporal_type 1) are excluded. Every version from 2005 on keeps only explicitly named,
        ' non-shipped keys. The order by name and then constraint_column_id keeps each
        ' constraint's rows together and in column order, which the grouping loop below relies on.
        If mvarServerSourceMajorVersion >= SQL2016_VN Then
            text = "select fk.[name],schema_name(fk.schema_id),object_name(fk.parent_object_id)" &
                ",schema_name(so.schema_id),so.[name],col_name(fkc.parent_object_id,fkc.parent_column_id),col_name(fkc.referenced_object_id,fkc.referenced_column_id) " &
                "from sys.foreign_keys fk " &
                "join sys.foreign_key_columns fkc on fk.[object_id]=fkc.constraint_object_id " &
                "join sys.objects so on so.[object_id]=fk.referenced_object_id " &
                "join sys.tables sta on so.object_id=sta.object_id " &
                "where so.is_ms_shipped = 0 And fk.is_system_named = 0 And sta.is_filetable = 0 " &
                    " and isnull(sta.temporal_type,0) <> 1 " &
                "order by 1,fkc.constraint_column_id"
        ElseIf mvarServerSourceMajorVersion >= SQL2012_VN Then
            text = "select fk.[name],schema_name(fk.schema_id),object_name(fk.parent_object_id)" &
                ",schema_name(so.schema_id),so.[name],col_name(fkc.parent_object_id,fkc.parent_column_id),col_name(fkc.referenced_object_id,fkc.referenced_column_id) " &
                "from sys.foreign_keys fk " &
                "join sys.foreign_key_columns fkc on fk.[object_id]=fkc.constraint_object_id " &
                "join sys.objects so on so.[object_id]=fk.referenced_object_id " &
                "join sys.tables sta on so.object_id=sta.object_id " &
                "where so.is_ms_shipped = 0 And fk.is_system_named = 0 And sta.is_filetable = 0 " &
                "order by 1,fkc.constraint_column_id"
        ElseIf mvarServerSourceMajorVersion >= SQL2005_VN Then
            text = "select fk.[name],schema_name(fk.schema_id),object_name(fk.parent_object_id)" &
                ",schema_name(so.schema_id),so.[name],col_name(fkc.parent_object_id,fkc.parent_column_id),col_name(fkc.referenced_object_id,fkc.referenced_column_id) " &
                "from sys.foreign_keys fk " &
                    "join sys.foreign_key_columns fkc on fk.[object_id]=fkc.constraint_object_id " &
                    "join sys.objects so on so.[object_id]=fk.referenced_object_id " &
                "where so.is_ms_shipped = 0 and fk.is_system_named=0 " &
                "order by 1,fkc.constraint_column_id"
        Else
            ' Uses the older compatibility views, with no filter on system-generated names. The
            ' first seven columns line up with the other branches. The eighth column, keyno, is
            ' used only to order column pairs within a constraint.
            text = "select object_name(constid),user_name(objectproperty(fkeyid,'OwnerID'))" &
                ",object_name(fkeyid),user_name(objectproperty(rkeyid,'OwnerID'))" &
                ",object_name(rkeyid),sc.name,sc1.name,keyno " &
                "from sysforeignkeys sfk " &
                "join syscolumns sc on sc.id=sfk.fkeyid and sfk.fkey=sc.colid " &
                "join syscolumns sc1 on sc1.id=sfk.rkeyid and sfk.rkey=sc1.colid " &
                "order by 1,8"
        End If

        ' ExecuteWithRs reports failure by returning False and filling Errstr, which is turned
        ' into an exception here.
        If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, text, Errstr, rs) Then Throw New Exception(Errstr)
        ' With no source foreign keys nothing can match, so the method returns before it queries
        ' the target.
        If Not rs.HasRows Then
            rs.Close()
            Return
        End If

        While rs.Read
            drc.ConstraintName = CStr(rs(0))
            fk_schema = CStr(rs(1))
            fk_parent = CStr(rs(2))
            fk_parent_schema = CStr(rs(3))
            pk_parent = CStr(rs(4))
            fk_column = CStr(rs(5))
            pk_column = CStr(rs(6))

            ' Another row of the same constraint adds its column pair. For example, a two-column
            ' key gains ".[OrderId].[Id]" after its first pair.
            If ConstraintName = drc.ConstraintName Then
                SourceKey = SourceKey & ".[" & fk_column & "].[" & pk_column & "]"
            Else
                ' The name has changed, so the finished signature of the previous constraint is
                ' stored. On the first row SourceKey is still empty, and that skips the store.
                If SourceKey.Length > 0 Then
                    If Not mvarDBIsCaseSensitive Then
                        SourceKey = SourceKey.ToLowerInvariant
                    End If
                    ' When two source keys have the same definition, the first by name keeps the
                    ' entry.
                    If Not KeysNeedRenamingDic.ContainsKey(SourceKey) Then
                        KeysNeedRenamingDic.Add(SourceKey, ConstraintName)
                    End If
                End If
                ConstraintName = drc.ConstraintName
                ' Starts a signature of the FK schema, parent table, referenced schema, referenced
                ' table and first column pair. For example, dbo.Orders(CustomerId) referencing
                ' dbo.Customers(Id) gives "[dbo].[Orders].[dbo].[Customers].[CustomerId].[Id]",
                ' lowercased before storage when the database is case-insensitive.
                SourceKey = "[" & fk_schema & "].[" & fk_parent & "].[" & fk_parent_schema & "].[" & pk_parent & "].[" & fk_column & "].[" & pk_column & "]"
            End If
        End While
        rs.Close()

        ' The loop stores a signature only when the name changes, so the last constraint is stored
        ' here.
        If Not mvarDBIsCaseSensitive Then
            SourceKey = SourceKey.ToLowerInvariant
        End If
        If Not KeysNeedRenamingDic.ContainsKey(SourceKey) Then
            KeysNeedRenamingDic.Add(SourceKey, ConstraintName)
        End If

        ' Reset so that the first target row starts a new group and is not appended to the last
        ' source signature, which could happen if the names were equal.
        SourceKey = String.Empty
        ConstraintName = String.Empty

        If mvarServerTargetMajorVersion >= SQL2016_VN Then
            text = "select fk.[name],schema_name(fk.schema_id),object_name(fk.parent_object_id)" &
                ",schema_name(so.schema_id),so.[name],col_name(fkc.parent_object_id,fkc.parent_column_id),col_name(fkc.referenced_object_id,fkc.referenced_column_id) " &
                "from sys.foreign_keys fk " &
                "join sys.foreign_key_columns fkc on fk.[object_id]=fkc.constraint_object_id " &
                "join sys.objects so on so.[object_id]=fk.referenced_object_id " &
                "join sys.tables sta on so.object_id=sta.object_id " &
                "where so.is_ms_shipped = 0 And fk.is_system_named = 0 And sta.is_filetable = 0 " &
                    " and isnull(sta.temporal_type,0) <> 1 " &
                "order by 1,fkc.constraint_column_id"
        ElseIf mvarServerTargetMajorVersion >= SQL2012_VN Then
            text = "select fk.[name],schema_name(fk.schema_id),object_name(fk.parent_object_id)" &
                ",schema_name(so.schema_id),so.[name],col_name(fkc.parent_object_id,fkc.parent_column_id),col_name(fkc.referenced_object_id,fkc.referenced_column_id) " &
                "from sys.foreign_keys fk " &
                "join sys.foreign_key_columns fkc on fk.[object_id]=fkc.constraint_object_id " &
                "join sys.objects so on so.[object_id]=fk.referenced_object_id " &
                "join sys.tables sta on so.object_id=sta.object_id " &
                "where so.is_ms_shipped = 0 And fk.is_system_named = 0 And sta.is_filetable = 0 " &
                "order by 1,fkc.constraint_column_id"
        ElseIf mvarServerTargetMajorVersion >= SQL2005_VN Then
            text = "select fk.[name],schema_name(fk.schema_id),object_name(fk.parent_object_id)" &
                ",schema_name(so.schema_id),so.[name],col_name(fkc.parent_object_id,fkc.parent_column_id),col_name(fkc.referenced_object_id,fkc.referenced_column_id) " &
                "from sys.foreign_keys fk " &
                    "join sys.foreign_key_columns fkc on fk.[object_id]=fkc.constraint_object_id " &
                    "join sys.objects so on so.[object_id]=fk.referenced_object_id " &
                "where so.is_ms_shipped = 0 and fk.is_system_named=0 " &
                "order by 1,fkc.constraint_column_id"
        Else
            text = "select object_name(constid),user_name(objectproperty(fkeyid,'OwnerID'))" &
                ",object_name(fkeyid),user_name(objectproperty(rkeyid,'OwnerID'))" &
                ",object_name(rkeyid),sc.name,sc1.name,keyno " &
                "from sysforeignkeys sfk " &
                "join syscolumns sc on sc.id=sfk.fkeyid and sfk.fkey=sc.colid " &
                "join syscolumns sc1 on sc1.id=sfk.rkeyid and sfk.rkey=sc1.colid " &
                "order by 1,8"
        End If

        ' Same execution and failure handling as for the source, now against the target server.
        If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, text, Errstr, rs) Then Throw New Exception(Errstr)
        If Not rs.HasRows Then
            rs.Close()
            Return
        End If

        ' Target keys whose signature matches a source key but whose name differs. These are later
        ' filtered through CheckExists.
        Dim TargetKeysNeedRenaming As New List(Of CompAndSync.DRIConstraintProperties)

        While rs.Read()
            drc.ConstraintName = CStr(rs(0))
            fk_schema = CStr(rs(1))
            fk_parent = CStr(rs(2))
            fk_parent_schema = CStr(rs(3))
            pk_parent = CStr(rs(4))
            fk_column = CStr(rs(5))
            pk_column = CStr(rs(6))

            ' Same grouping as the source loop. ConstraintName is now the target constraint's
            ' name.
            If ConstraintName = drc.ConstraintName Then
                SourceKey = SourceKey & ".[" & fk_column & "].[" & pk_column & "]"
            Else
                If SourceKey.Length > 0 Then
                    If Not mvarDBIsCaseSensitive Then
                        SourceKey = SourceKey.ToLowerInvariant
                    End If
                    ' A target signature found among source signatures under a different name is a
                    ' rename candidate. Signatures found only on the target are ignored.
                    If KeysNeedRenamingDic.ContainsKey(SourceKey) Then
                        If ConstraintName <> KeysNeedRenamingDic(SourceKey) Then
                            drcTarget.Schema = TargetSchema
                            drcTarget.ConstraintName = ConstraintName
                            drcTarget.TableName = TargetTable
                            drcTarget.SQLText = KeysNeedRenamingDic(SourceKey)
                            TargetKeysNeedRenaming.Add(drcTarget)
                        End If
                    End If
                End If
                ' TargetSchema and TargetTable are updated only after the flush above. That way
                ' they always describe the group being built and are still correct when that group
                ' is flushed later.
                ConstraintName = drc.ConstraintName
                SourceKey = "[" & fk_schema & "].[" & fk_parent & "].[" & fk_parent_schema & "].[" & pk_parent & "].[" & fk_column & "].[" & pk_column & "]"

                TargetSchema = fk_schema
                TargetTable = fk_parent
            End If
        End While
        rs.Close()

        ' Flushes the last target constraint, which the loop never reaches on a name change.
        If Not mvarDBIsCaseSensitive Then
            SourceKey = SourceKey.ToLowerInvariant
        End If
        If KeysNeedRenamingDic.ContainsKey(SourceKey) Then
            If ConstraintName <> KeysNeedRenamingDic(SourceKey) Then
                drcTarget.Schema = TargetSchema
                drcTarget.ConstraintName = ConstraintName
                drcTarget.TableName = TargetTable
                drcTarget.SQLText = KeysNeedRenamingDic(SourceKey)
                TargetKeysNeedRenaming.Add(drcTarget)
            End If
        End If

        Dim sSchemaTable As String
        ' CheckExists receives the source name, and per the comment below it is the guard that
        ' skips keys already renamed on the target.
        For Each drcTarget In TargetKeysNeedRenaming
            ' has the target key already been fixed?
            If Not CheckExists(drcTarget.Schema, drcTarget.TableName, drcTarget.SQLText) Then
                ' For example, target key FK_Old on dbo with source name FK_New produces
                ' "<TargetName>[dbo].[FK_Old]<SourceName>[FK_New]". The source name carries no
                ' schema.
                KeysNeedRenaming.Add("<TargetName>[" & drcTarget.Schema & "].[" & drcTarget.ConstraintName & "]<SourceName>[" & drcTarget.SQLText & "]")

                ' Despite its name, sSchemaTable holds "[schema].[sourceName]", and SourceKey
                ' holds "[schema].[targetName]". The two dictionaries therefore map source name to
                ' target name and back.
                sSchemaTable = "[" & drcTarget.Schema & "].[" & drcTarget.SQLText & "]"
                SourceKey = "[" & drcTarget.Schema & "].[" & drcTarget.ConstraintName & "]"
                If Not mvarDBIsCaseSensitive Then
                    SourceKey = SourceKey.ToLowerInvariant
                    sSchemaTable = sSchemaTable.ToLowerInvariant
                End If
                ' An existing pairing wins, so the first recorded partner of a name is kept.
                If Not mvarSourceConstraintsTheSameDic.ContainsKey(sSchemaTable) Then
                    mvarSourceConstraintsTheSameDic.Add(sSchemaTable, SourceKey)
                End If
                If Not mvarTargetConstraintsTheSameDic.ContainsKey(SourceKey) Then
                    mvarTargetConstraintsTheSameDic.Add(SourceKey, sSchemaTable)
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Collect all the unique constraints on the server
    ''' </summary>
    ''' <param name="dicToCompare">The unique constraints found, keyed by table and columns</param>
    ''' <param name="TSQLServer">The server to read from</param>
    Private Sub UQsToRenameGet(ByRef dicToCompare As Dictionary(Of String, CompAndSync.DRIConstraintProperties), TSQLServer As TSQL.Server)
        Dim rs As SqlClient.SqlDataReader = Nothing

        ' The Finally block closes the reader whether the method returns early, ends normally or
        ' throws.
        Try
            Dim Errstr As String
            Dim text As String
            Dim SQLServerActualMajorVN As Integer
            Dim dic As Dictionary(Of String, CompAndSync.DRIConstraintProperties)
            Dim drc As CompAndSync.DRIConstraintProperties
            Dim kvp As KeyValuePair(Of String, CompAndSync.DRIConstraintProperties)
            Dim key As String
            Dim SchemaTableConstraint As String

            Errstr = String.Empty
            drc = New CompAndSync.DRIConstraintProperties
            dic = New Dictionary(Of String, CompAndSync.DRIConstraintProperties)

            ' Picks the major version of whichever server is being read, so that each side gets a
            ' query its catalog supports.
            SQLServerActualMajorVN = CInt(IIf(TSQLServer = TSQL.Server.Source, mvarServerSourceMajorVersion, mvarServerTargetMajorVersion))

            ' Rows come one per key column, ordered by constraint name and then key_ordinal, so
            ' the column list builds in index order. The left join with isnull lets rows whose
            ' parent is not in sys.tables pass the file table and temporal filters.
            If SQLServerActualMajorVN >= SQL2016_VN Then
                text = "select schema_name(cn.schema_id),object_name(cn.parent_object_id),cn.[name],sc.[name] " &
                    "from sys.key_constraints cn " &
                    "join sys.indexes si on si.[object_id] = cn.parent_object_id and si.index_id = cn.unique_index_id " &
                    "join sys.index_columns ic on ic.index_id = si.index_id and si.[object_id] = ic.[object_id] " &
                    "join sys.columns sc on sc.[object_id] = ic.[object_id] and sc.column_id = ic.column_id " &
                    "left join sys.tables st on st.object_id = cn.parent_object_id " &
                    "where cn.[type] = 'UQ' and cn.is_ms_shipped = 0 and cn.is_system_named=0 and isnull(st.is_filetable,0) = 0  and isnull(st.temporal_type,0) <> 1 " &
                    "order by 3,ic.key_ordinal"
            ElseIf SQLServerActualMajorVN >= SQL2012_VN Then
                text = "select schema_name(cn.schema_id),object_name(cn.parent_object_id),cn.[name],sc.[name] " &
                    "from sys.key_constraints cn " &
                    "join sys.indexes si on si.[object_id] = cn.parent_object_id and si.index_id = cn.unique_index_id " &
                    "join sys.index_columns ic on ic.index_id = si.index_id and si.[object_id] = ic.[object_id] " &
                    "join sys.columns sc on sc.[object_id] = ic.[object_id] and sc.column_id = ic.column_id " &
                    "left join sys.tables st on st.object_id = cn.parent_object_id " &
                    "where cn.[type] = 'UQ' and cn.is_ms_shipped = 0 and cn.is_system_named=0 and isnull(st.is_filetable,0) = 0 " &
                    "order by 3,ic.key_ordinal"
            ElseIf SQLServerActualMajorVN >= SQL2005_VN Then
                text = "select schema_name(cn.schema_id),object_name(cn.parent_object_id),cn.[name],sc.[name] " &
                    "from sys.key_constraints cn " &
                    "join sys.indexes si on si.[object_id] = cn.parent_object_id and si.index_id = cn.unique_index_id " &
                    "join sys.index_columns ic on ic.index_id = si.index_id and si.[object_id] = ic.[object_id] " &
                    "join sys.columns sc on sc.[object_id] = ic.[object_id] and sc.column_id = ic.column_id " &
                    "where cn.[type] = 'UQ' and cn.is_ms_shipped = 0 and cn.is_system_named=0  " &
                    "order by 3,ic.key_ordinal"
            Else
                ' The pre-2005 query matches each UQ object to the index of the same name. It
                ' orders by name and then keyno, its fifth column, which the loop never reads.
                text = "select user_name(so.uid),object_name(parent_obj),so.name,sc.name,keyno " &
                    "from sysobjects so " &
                    "join sysindexes si on si.id=so.parent_obj and si.name=so.name " &
                    "join sysindexkeys sik on sik.id = si.id and sik.indid=si.indid " &
                    "join syscolumns sc on sc.id=sik.id and sik.colid=sc.colid " &
                    "where so.xtype = 'UQ' order by 3,5"
            End If
            ' Assigned before the query so the caller always gets a dictionary, even when the
            ' result set is empty and the method returns early.
            dicToCompare = New Dictionary(Of String, CompAndSync.DRIConstraintProperties)

            If Not mvarTSQL.ExecuteWithRs(TSQLServer, text, Errstr, rs) Then Throw New Exception(Errstr)
            If Not rs.HasRows Then
                rs.Close()
                Return
            End If

            ' Collects each constraint's columns into SQLText. For example, UQ_Email on dbo.Users
            ' over Email then TenantId ends as "[Email].[TenantId]".
            While rs.Read()
                drc.Schema = CStr(rs(0))
                drc.TableName = CStr(rs(1))
                drc.ConstraintName = CStr(rs(2))
                SchemaTableConstraint = "[" & drc.Schema & "].[" & drc.TableName & "].[" & drc.ConstraintName & "]"
                ' Grouping goes by the full "[schema].[table].[constraint]" name through a
                ' dictionary lookup, so it does not depend on rows being adjacent.
                If dic.ContainsKey(SchemaTableConstraint) Then
                    drc = dic(SchemaTableConstraint)
                    drc.SQLText = drc.SQLText & ".[" & rs(3) & "]"
                    ' Stores the extended column list back under the same key.
                    dic(SchemaTableConstraint) = drc
                Else
                    drc.SQLText = "[" & rs(3) & "]"
                    dic.Add(SchemaTableConstraint, drc)
                End If

            End While
            ' Re-keys each constraint by table and column list, dropping its name. For example,
            ' "[dbo].[Users].[Email].[TenantId]" is lowercased when the database is
            ' case-insensitive. Two constraints on the same columns collapse to the first one.
            For Each kvp In dic
                drc = kvp.Value
                key = "[" & drc.Schema & "].[" & drc.TableName & "]." & drc.SQLText
                If Not mvarDBIsCaseSensitive Then
                    key = key.ToLowerInvariant
                End If
                If Not dicToCompare.ContainsKey(key) Then
                    dicToCompare.Add(key, drc)
                End If
            Next
        Finally
            ' The reader may already be closed by the early return, so it is closed only if still
            ' open.
            If rs IsNot Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Pairs source and target unique constraints that cover the same columns of the same table and
    ''' queues a rename where their names differ.
    ''' </summary>
    Private Sub UQsToRename(ByRef KeysNeedRenaming As Collection)
        Dim dicSourceUniqueConstraints As Dictionary(Of String, CompAndSync.DRIConstraintProperties) = Nothing
        Dim dicTargetUniqueConstraints As Dictionary(Of String, CompAndSync.DRIConstraintProperties) = Nothing

        ' Each call replaces the passed dictionary with a fresh one keyed by table and columns, so
        ' the two keys can be compared directly.
        UQsToRenameGet(dicSourceUniqueConstraints, TSQL.Server.Source)
        UQsToRenameGet(dicTargetUniqueConstraints, TSQL.Server.Target)
        Dim kvp As KeyValuePair(Of String, CompAndSync.DRIConstraintProperties)
        Dim SourceUQFullName As String
        Dim TargetUQFullName As String
        Dim drc As CompAndSync.DRIConstraintProperties

        For Each kvp In dicSourceUniqueConstraints
            ' Only constraints present on both sides under the same schema, table and columns are
            ' considered.
            If dicTargetUniqueConstraints.ContainsKey(kvp.Key) Then
                SourceUQFullName = "[" & kvp.Value.Schema & "].[" & kvp.Value.TableName & "].[" & kvp.Value.ConstraintName & "]"
                drc = dicTargetUniqueConstraints(kvp.Key)
                TargetUQFullName = "[" & drc.Schema & "].[" & drc.TableName & "].[" & drc.ConstraintName & "]"
                ' The keys already agree on schema and table, so the full names differ only when
                ' the constraint names differ. Lowercasing both sides when the database is
                ' case-insensitive keeps a change of case from counting.
                If IIf(mvarDBIsCaseSensitive, TargetUQFullName, TargetUQFullName.ToLowerInvariant) <> IIf(mvarDBIsCaseSensitive, SourceUQFullName, SourceUQFullName.ToLowerInvariant) Then
                    ' Same guard as for foreign keys, given the source constraint name on the
                    ' source schema and table.
                    If Not CheckExists(kvp.Value.Schema, kvp.Value.TableName, kvp.Value.ConstraintName) Then
                        ' The entry names the target constraint with its schema and the source
                        ' constraint without one.
                        KeysNeedRenaming.Add("<TargetName>[" & drc.Schema & "].[" & drc.ConstraintName & "]<SourceName>[" & kvp.Value.ConstraintName & "]")
                        ' The pairing dictionaries are keyed by "[schema].[constraint]" and do not
                        ' include the table, matching the foreign key entries.
                        SourceUQFullName = "[" & kvp.Value.Schema & "].[" & kvp.Value.ConstraintName & "]"
                        TargetUQFullName = "[" & drc.Schema & "].[" & drc.ConstraintName & "]"
                        If Not mvarDBIsCaseSensitive Then
                            TargetUQFullName = TargetUQFullName.ToLowerInvariant
                            SourceUQFullName = SourceUQFullName.ToLowerInvariant
                        End If
                        If Not mvarSourceConstraintsTheSameDic.ContainsKey(SourceUQFullName) Then
                            mvarSourceConstraintsTheSameDic.Add(SourceUQFullName, TargetUQFullName)
                        End If
                        If Not mvarTargetConstraintsTheSameDic.ContainsKey(TargetUQFullName) Then
                            mvarTargetConstraintsTheSameDic.Add(TargetUQFullName, SourceUQFullName)
                        End If
                    End If
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Compares primary key names table by table and queues renames. It also pairs the names in the
    ''' shared dictionaries even when a system-named key blocks the rename.
    ''' </summary>
    Private Sub PKsToRename(ByRef KeysNeedRenaming As Collection)
        Dim rs As SqlClient.SqlDataReader = Nothing
        Dim errstr As String = String.Empty
        Dim sql As String
        Dim uniKey As String
        ' Maps "[schema].[table]" to the source primary key's name. Each table has at most one
        ' primary key, so one name per table.
        Dim dicPKSource As New Dictionary(Of String, String)
        ' Per table, whether the source primary key name was generated by the server. It is filled
        ' only when the source is newer than SQL2000_VN.
        Dim pKIsSystemNamed As New Dictionary(Of String, Boolean)
        Dim DoRename As Boolean

        Try
            ' Lists primary keys of user tables that are not shipped. From 2012 on file tables are
            ' excluded, and from 2016 on temporal history tables too. The vbTab only separates
            ' "kc" from the following join.
            If mvarServerSourceMajorVersion >= SQL2016_VN Then
                sql = "select sc.name,ut.name,kc.[name],kc.is_system_named " &
                    "from sys.key_constraints kc" & vbTab &
                        "join sys.objects ut on ut.[object_id]=kc.parent_object_id and ut.[type]='U' and kc.[type]='PK' and ut.is_ms_shipped=0 " &
                        "join sys.schemas sc on sc.[schema_id]=ut.[schema_id] " &
                        "left join sys.tables st on st.object_id = kc.parent_object_id " &
                    "where isnull(st.is_filetable,0) = 0 and isnull(st.temporal_type,0) <> 1"
            ElseIf mvarServerSourceMajorVersion >= SQL2012_VN Then
                sql = "select sc.name,ut.name,kc.[name],kc.is_system_named " &
                    "from sys.key_constraints kc" & vbTab &
                        "join sys.objects ut on ut.[object_id]=kc.parent_object_id and ut.[type]='U' and kc.[type]='PK' and ut.is_ms_shipped=0 " &
                        "join sys.schemas sc on sc.[schema_id]=ut.[schema_id] " &
                        "left join sys.tables st on st.object_id = kc.parent_object_id " &
                    "where isnull(st.is_filetable,0) = 0"
            ElseIf mvarServerSourceMajorVersion >= SQL2005_VN Then
                sql = "select sc.name,ut.name,kc.[name],kc.is_system_named " &
                    "from sys.key_constraints kc" & vbTab &
                        "join sys.objects ut on ut.[object_id]=kc.parent_object_id and ut.[type]='U' and kc.[type]='PK' and ut.is_ms_shipped=0 " &
                        "join sys.schemas sc on sc.[schema_id]=ut.[schema_id]"
            Else
                ' The oldest form returns only three columns, with no system-named flag.
                sql = "select user_name(so.uid),object_name(parent_obj),name " &
                    "from sysobjects so " &
                    "where xtype = 'PK' " &
                    "and objectproperty(so.parent_obj,'IsUserTable')=1"
            End If

            ' Same execution and failure handling as in FKsToRename. The Finally block below
            ' closes the reader on a throw.
            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sql, errstr, rs) Then Throw New Exception(errstr)
            ' With no source primary keys nothing can match, so the method returns without reading
            ' the target.
            If Not rs.HasRows Then
                rs.Close()
                Return
            End If

            While rs.Read()
                ' For example, dbo.Orders gives "[dbo].[Orders]", lowercased to "[dbo].[orders]"
                ' when case-insensitive.
                uniKey = "[" & rs(0) & "].[" & rs(1) & "]"
                If Not mvarDBIsCaseSensitive Then
                    uniKey = uniKey.ToLowerInvariant
                End If

                ' The first row for a table wins. The system-named flag, the fourth column, is
                ' read only when the source version is above SQL2000_VN.
                If Not dicPKSource.ContainsKey(uniKey) Then
                    dicPKSource.Add(uniKey, CStr(rs(2)))
                    If mvarServerSourceMajorVersion > SQL2000_VN Then
                        pKIsSystemNamed.Add(uniKey, CType(rs(3), Boolean))
                    End If
                End If

            End While
            rs.Close()

            ' Same query choice as for the source, but by the target server's version.
            If mvarServerTargetMajorVersion >= SQL2016_VN Then
                sql = "select sc.name,ut.name,kc.[name],kc.is_system_named " &
                    "from sys.key_constraints kc" & vbTab &
                        "join sys.objects ut on ut.[object_id]=kc.parent_object_id and ut.[type]='U' and kc.[type]='PK' and ut.is_ms_shipped=0 " &
                        "join sys.schemas sc on sc.[schema_id]=ut.[schema_id] " &
                        "left join sys.tables st on st.object_id = kc.parent_object_id " &
                    "where isnull(st.is_filetable,0) = 0 and isnull(st.temporal_type,0) <> 1"
            ElseIf mvarServerTargetMajorVersion >= SQL2012_VN Then
                sql = "select sc.name,ut.name,kc.[name],kc.is_system_named " &
                    "from sys.key_constraints kc" & vbTab &
                        "join sys.objects ut on ut.[object_id]=kc.parent_object_id and ut.[type]='U' and kc.[type]='PK' and ut.is_ms_shipped=0 " &
                        "join sys.schemas sc on sc.[schema_id]=ut.[schema_id] " &
                        "left join sys.tables st on st.object_id = kc.parent_object_id " &
                    "where isnull(st.is_filetable,0) = 0"
            ElseIf mvarServerTargetMajorVersion >= SQL2005_VN Then
                sql = "select sc.name,ut.name,kc.[name],kc.is_system_named " &
                    "from sys.key_constraints kc" & vbTab &
                        "join sys.objects ut on ut.[object_id]=kc.parent_object_id and ut.[type]='U' and kc.[type]='PK' and ut.is_ms_shipped=0 " &
                        "join sys.schemas sc on sc.[schema_id]=ut.[schema_id]"
            Else
                sql = "select user_name(so.uid),object_name(parent_obj),name " &
                    "from sysobjects so " &
                    "where xtype = 'PK' " &
                    "and objectproperty(so.parent_obj,'IsUserTable')=1"
            End If

            If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sql, errstr, rs) Then Throw New Exception(errstr)
            ' With no target primary keys there is nothing to compare, so the method returns here.
            If Not rs.HasRows Then
                rs.Close()
                Return
            End If

            While rs.Read()
                Dim pk_actual As String
                Dim pk_Source As String
                Dim pk_target As String

                uniKey = "[" & rs(0) & "].[" & rs(1) & "]"
                If Not mvarDBIsCaseSensitive Then
                    uniKey = uniKey.ToLowerInvariant
                End If

                ' Only tables that have a primary key on both sides are compared. Tables present
                ' on one side only are skipped.
                If dicPKSource.ContainsKey(uniKey) Then
                    ' Names are compared exactly in a case-sensitive database and lowercased
                    ' otherwise, so PK_Orders and pk_orders count as equal only in the second
                    ' case.
                    If mvarDBIsCaseSensitive Then
                        pk_actual = dicPKSource(uniKey)
                        pk_target = CStr(rs(2))
                    Else
                        pk_actual = dicPKSource(uniKey).ToLowerInvariant
                        pk_target = rs(2).ToString.ToLowerInvariant
                    End If

                    ' For example, source PK_Orders against target PK_Order on the same table is a
                    ' mismatch. DoRename is reset to True for each mismatch, because it is
                    ' declared once for the whole method.
                    If pk_actual <> pk_target Then
                        DoRename = True
                        'Don't rename if either key is system named
                        If mvarServerTargetMajorVersion > SQL2000_VN And mvarServerSourceMajorVersion > SQL2000_VN Then
                            ' rs(3) is the target's is_system_named flag. The lookup in
                            ' pKIsSystemNamed succeeds because the source version check above
                            ' guarantees the flag was stored.
                            If rs(3) Or pKIsSystemNamed(uniKey) Then
                                DoRename = False
                            End If
                        End If
                        If DoRename Then
                            ' Uses the target's schema and name, followed by the unqualified
                            ' source name, in the same format as the other rename entries.
                            KeysNeedRenaming.Add("<TargetName>[" & rs(0) & "].[" & rs(2) & "]<SourceName>[" & dicPKSource(uniKey) & "]")
                        End If
                        ' These pairings are recorded for every mismatch, renamed or not. The
                        ' target schema is used for both, since the table keys matched.
                        pk_Source = "[" & rs(0) & "].[" & dicPKSource(uniKey) & "]"
                        pk_target = "[" & rs(0) & "].[" & rs(2) & "]"
                        If Not mvarDBIsCaseSensitive Then
                            pk_Source = pk_Source.ToLowerInvariant
                            pk_target = pk_target.ToLowerInvariant
                        End If
                        ' The first pairing recorded for a name is kept if one already exists.
                        If Not mvarSourceConstraintsTheSameDic.ContainsKey(pk_Source) Then
                            mvarSourceConstraintsTheSameDic.Add(pk_Source, pk_target)
                        End If
                        If Not mvarTargetConstraintsTheSameDic.ContainsKey(pk_target) Then
                            mvarTargetConstraintsTheSameDic.Add(pk_target, pk_Source)
                        End If
                    End If
                End If
            End While
        Finally
            ' Closes the reader if an early return or an exception left it open.
            If rs IsNot Nothing Then
                If Not rs.IsClosed Then
                    rs.Close()
                End If
            End If
        End Try
    End Sub

End Class
