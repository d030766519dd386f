#Region " Imports "

Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Text

#End Region

Partial Friend Class CompareDatabases

#Region " Constants "

#End Region

#Region " Fields "

#End Region

#Region " 1st Level - Database Compare Checks "

  ''' <summary>
  ''' Carries out "no primary or unique keys are missing" check.
  ''' </summary>
  ''' <param name="MissingKeys">Returns by reference a list of missing primary or unique keys.</param>
  ''' <param name="InTarget">Returns by reference a list of keys missing from specified database.</param>
  ''' <returns>True if check passed, false if not.</returns>
  ''' <remarks></remarks>
  Public Function NoKeysMissing(ByRef MissingKeys As Collection, ByVal InTarget As Boolean) As Boolean
    Dim bAns As Boolean
    Dim cUniques As New Collection
    Dim vKey As String

    '  Check for missing primary keys.
    bAns = NotMissingForChildObjectsOfTables(MissingKeys, InTarget, _
            CompAndSync.SqlObjectType.SQLObjKey, "CONSTRAINT_NAME", KeyTypes.PrimaryKey, "")

    ' Check for missing unique keys.
    bAns = NotMissingForChildObjectsOfTables(cUniques, InTarget, _
            CompAndSync.SqlObjectType.SQLObjKey, "CONSTRAINT_NAME", KeyTypes.UniqueKey, "")
    For Each vKey In cUniques
      MissingKeys.Add(vKey)
    Next

    ' When keys are missing, the result is whatever RemoveKeysToBeRenamed returns rather than
    ' the count. It runs before the list is sorted.
    If MissingKeys.Count = 0 Then
      '  They all passed - success
      Return True
    Else
      'if there are any keys need to be renamed we are ok
      Dim bOK As Boolean = RemoveKeysToBeRenamed(MissingKeys, InTarget)

      'sort the keys that need to be added/renamed in the destination database
      MissingKeys = SortOutCollection(MissingKeys)

      'return value
      Return bOK
    End If
  End Function

  ''' <summary>
  ''' Carries out "no columns are missing" check.
  ''' </summary>
  ''' <param name="MissingColumns">Returns by reference a list of missing columns.</param>
  ''' <param name="InTarget">Returns by reference a list of columns missing from specified database.</param>
  ''' <param name="sOwnerTableName"></param>
  ''' <returns>True if check passed, false if not.</returns>
  ''' <remarks></remarks>
  Public Function NoColumnsMissing(ByRef MissingColumns As Collection, ByVal InTarget As Boolean, Optional ByRef sOwnerTableName As String = "") As Boolean
    'I know returning immediantly looks contrary to the coding conventions, but this one line complex
    'statement is about as simple as can be imagined.
    Return NotMissingForChildObjectsOfTables(MissingColumns, InTarget, CompAndSync.SqlObjectType.SQLObjColumn, "column_name", KeyTypes.NotApplicable, sOwnerTableName)
  End Function

  ''' <summary>
  ''' Carries out "no tables are different" check.
  ''' </summary>
  ''' <param name="DifferentTables">Returns by reference a list of different tables.</param>
  ''' <returns>True if check passed, false if not.</returns>
  ''' <remarks></remarks>
  Public Function NoTablesDiffer(ByRef DifferentTables As Collection) As Boolean
    Dim oSourceTP, oTargetTP As CompAndSync.TableProperties
    Dim bTheSame As Boolean

    'declare a data reader in case we need to use it, must be declared here in order to be correctly 
    'disposed of by the finally statement; otherwise it gets dropped from the stack when we leave this function & 
    'the data connection stays open
    Dim drDR As SqlClient.SqlDataReader = Nothing

    Try
      DifferentTables = New Collection

      'if the user wants to stop, exit
      If g_oUserSettings.StopProcessing() Then Return False

      'hmm... Could use still an awful lot of memory.
      Dim hash_oSourceTableProperties As Generic.Dictionary(Of String, CompAndSync.TableProperties) = SourceTableProperties
      ' If either side has no tables, the check passes with an empty list.
      If hash_oSourceTableProperties.Count = 0 Then Return True

      Dim hash_oTargetTableProperties As Generic.Dictionary(Of String, CompAndSync.TableProperties) = TargetTableProperties
      If hash_oTargetTableProperties.Count = 0 Then Return True

      ' Only tables present on both sides are compared. Tables that exist on one side only are
      ' left to NoTablesMissing.
      For Each kvp_Target As KeyValuePair(Of String, CompAndSync.TableProperties) In hash_oTargetTableProperties
        If hash_oSourceTableProperties.ContainsKey(kvp_Target.Key) Then
          oSourceTP = hash_oSourceTableProperties.Item(kvp_Target.Key)
          oTargetTP = hash_oTargetTableProperties.Item(kvp_Target.Key)

          ' Each table starts as the same. The tests below stop comparing at the first
          ' difference.
          bTheSame = True

          'table-level change tracking.
          If ServerSourceMajorVersion >= SQL2008_VN And ServerTargetMajorVersion >= SQL2008_VN Then
            bTheSame = (oSourceTP.change_tracking_enabled = oTargetTP.change_tracking_enabled)
          End If

          'large value types out of row predicate.
          If bTheSame Then
            bTheSame = oSourceTP.large_value_types_out_of_row = oTargetTP.large_value_types_out_of_row
          End If

          'lock on bulk load predicate.
          If bTheSame Then
            bTheSame = oSourceTP.lock_on_bulk_load = oTargetTP.lock_on_bulk_load
          End If

          'text in row limit.
          If bTheSame Then
            bTheSame = oSourceTP.text_in_row_limit = oTargetTP.text_in_row_limit
          End If

          ' Temporal settings exist from SQL Server 2016 and are only compared when both servers
          ' are 2016 or later.
          If ServerSourceMajorVersion >= SQL2016_VN And ServerTargetMajorVersion >= SQL2016_VN Then
            'temporal type.
            If bTheSame Then
              bTheSame = oSourceTP.temporal_type = oTargetTP.temporal_type
            End If

            'check history table, this is pointless unless we already know that the tables are temporal.
            If bTheSame Then
              ' Only reached when temporal_type matched. Non-temporal tables on both sides also
              ' pass here when their history table names agree.
              bTheSame = oSourceTP.history_table_name = oTargetTP.history_table_name
            End If
            If bTheSame Then
              bTheSame = oSourceTP.history_table_schema = oTargetTP.history_table_schema
            End If
          End If

          If Not bTheSame Then
            ' Schema and name come from the source entry, which shares its dictionary key with
            ' the target entry.
            DifferentTables.Add("[" & _
                                oSourceTP.schema & "].[" & _
                                oSourceTP.name & "]")
          End If
        End If
      Next kvp_Target

      ' Possible history tables are taken out before the list is sorted and counted.
      RemoveAnyPossibleHistoryTables(DifferentTables)
      DifferentTables = SortOutCollection(DifferentTables)

      ' Success?
      Return (DifferentTables.Count = 0)

    Finally
      If drDR IsNot Nothing Then
        If Not drDR.IsClosed Then
          drDR.Close()
        End If
      End If
    End Try

  End Function

  ''' <summary>
  ''' Carries out "no tables are missing" check.
  ''' </summary>
  ''' <param name="Tables">Returns by reference a list of missing tables.</param>
  ''' <param name="InTarget">Returns by reference a list of tables missing from specified database.</param>
  ''' <returns>True if check passed, false if not.</returns>
  ''' <remarks></remarks>
  Public Function NoTablesMissing(ByRef Tables As Collection, ByVal InTarget As Boolean) As Boolean

    '***********************************************************************************************************************
    Const PARAM_LOCATION As String = "CompareDatabases->NoTablesMissing"
    '***********************************************************************************************************************

    Tables = New Collection

    ' VB And evaluates every operand. When the source is checked, with additional-object checks
    ' on and table or trigger checks on, the list is taken from ExtraTablesNeedToDropThingsFrom
    ' instead of a comparison. That dictionary must already be set here, or the loop raises a
    ' NullReferenceException.
    If Not InTarget And _
        g_oUserSettings.CheckSchemaForAdditionalObjects And _
        (g_oUserSettings.CheckTables Or g_oUserSettings.CheckTriggers) Then
      For Each sTable As String In ExtraTablesNeedToDropThingsFrom.Keys
        ' Dictionary keys are unique, so the keyed Add never meets a duplicate key.
        Tables.Add(sTable, sTable)
      Next
    Else
      NoneMissing(Tables, DatabaseObjectTypes.db_Table, InTarget)
    End If

    ' Possible history tables are removed on both branches before the count decides the result.
    RemoveAnyPossibleHistoryTables(Tables)

    ' Success?
    Return (Tables.Count = 0)
  End Function

#End Region

#Region " 2nd Level - Database Compare Checks "

  ''' <summary>
  ''' "No referential constraints are duplicated" check.
  ''' </summary>
  ''' <param name="FKsDuplicated">Returns duplicate FK constraint names as an out parameter.</param>
  ''' <returns>True if passed.</returns>
  ''' <remarks>Called during Compare with Nothing parameter; during Synchronisation with a parameter.</remarks>
  Friend Function NoFKsDuplicated(ByRef FKsDuplicated As Collection) As Boolean
    Dim sErrMsg As String
    Dim sSQL As String
    Dim drDR As SqlClient.SqlDataReader = Nothing

    Try
      sErrMsg = String.Empty

      FKsDuplicated = New Collection

      sSQL = "select"
      sSQL &= " owner=user_name(objectproperty(s.fkeyid,'OwnerID'))"
      sSQL &= ",tablename=object_name(s.fkeyid)"
      sSQL &= ",fk=object_name(s.constid)"
      sSQL &= " from"
      sSQL &= " sysreferences s"
      sSQL &= " join ("
      sSQL &= "select"
      ' Grouping on both table ids, the key count and all 16 column pairs in order finds foreign
      ' keys with the same column mapping. The same columns in a different order are not counted
      ' as duplicates.
      sSQL &= " fkeyid,rkeyid,keycnt,fkey1,fkey2,fkey3,fkey4,fkey5,fkey6,fkey7,fkey8,fkey9,fkey10,fkey11,fkey12,fkey13,fkey14,fkey15,fkey16,rkey1,rkey2,rkey3,rkey4,rkey5,rkey6,rkey7,rkey8,rkey9,rkey10,rkey11,rkey12,rkey13,rkey14,rkey15,rkey16"
      sSQL &= " from"
      sSQL &= " sysreferences"
      sSQL &= " group by"
      sSQL &= " fkeyid,rkeyid,keycnt,fkey1,fkey2,fkey3,fkey4,fkey5,fkey6,fkey7,fkey8,fkey9,fkey10,fkey11,fkey12,fkey13,fkey14,fkey15,fkey16,rkey1,rkey2,rkey3,rkey4,rkey5,rkey6,rkey7,rkey8,rkey9,rkey10,rkey11,rkey12,rkey13,rkey14,rkey15,rkey16"
      sSQL &= " having"
      sSQL &= " count(*)>1"
      sSQL &= ")r on"
      sSQL &= " s.fkeyid = r.fkeyid And s.rkeyid = r.rkeyid And s.keycnt = r.keycnt And s.fkey1 = r.fkey1 And s.fkey2 = r.fkey2 And s.fkey3 = r.fkey3 And s.fkey4 = r.fkey4 And s.fkey5 = r.fkey5 And s.fkey6 = r.fkey6 And s.fkey7 = r.fkey7 And s.fkey8 = r.fkey8"
      sSQL &= " and s.fkey9=r.fkey9 and s.fkey10=r.fkey10 and s.fkey11=r.fkey11 and s.fkey12=r.fkey12 and s.fkey13=r.fkey13 and s.fkey14=r.fkey14 and s.fkey15=r.fkey15 and s.fkey16=r.fkey16 and s.rkey1=r.rkey1 and s.rkey2=r.rkey2"
      sSQL &= " and s.rkey3=r.rkey3 and s.rkey4=r.rkey4 and s.rkey5=r.rkey5 and s.rkey6=r.rkey6 and s.rkey7=r.rkey7 and s.rkey8=r.rkey8 and s.rkey9=r.rkey9 and s.rkey10=r.rkey10 and s.rkey11=r.rkey11 and s.rkey12=r.rkey12"
      sSQL &= " and s.rkey13=r.rkey13 and s.rkey14=r.rkey14 and s.rkey15=r.rkey15 and s.rkey16=r.rkey16"

      If mvarServerTargetMajorVersion >= SQL2012_VN Then
        sSQL &= " left join sys.tables st on st.object_id = s.fkeyid"
        ' The where clause is only added from 2012. The 2016 filter below starts with "and" and
        ' depends on it, which holds because SQL2016_VN is above SQL2012_VN.
        sSQL &= " where isnull(st.is_filetable,0) = 0"
      End If
      If mvarServerTargetMajorVersion >= SQL2016_VN Then
        ' temporal_type 1 marks a history table; foreign keys on history tables are not
        ' reported.
        sSQL &= " and isnull(st.temporal_type,0) <> 1"
      End If

      sSQL &= " order by owner,tablename,fk"

      If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErrMsg, drDR) Then
        ' A failed query raises with the server's message; the reader is still closed in the
        ' Finally block.
        Throw New Exception(sErrMsg)
      Else
        Do While drDR.Read()
          ' Each entry has the form [owner].[table].[constraint], in the order the query returns
          ' them.
          FKsDuplicated.Add("[" & drDR(0) & "].[" & drDR(1) & "].[" & drDR(2) & "]")
        Loop
      End If

      Return (FKsDuplicated.Count = 0)

    Finally
      If drDR IsNot Nothing Then
        If Not drDR.IsClosed Then
          drDR.Close()
        End If
      End If
    End Try

  End Function

  ''' <summary>
  ''' "No indexes are duplicated" check during comparison or synchronisation of indexes.
  ''' </summary>
  ''' <param name="IndexesDuplicated">Returns a list of duplicate indexes as an out parameter.</param>
  ''' <returns>True if passed.</returns>
  ''' <remarks>Called during Compare with Nothing parameter; during Synchronisation with a parameter.</remarks>
  Friend Function NoIndexesDuplicated(ByRef IndexesDuplicated As Collection) As Boolean
    Dim sErrMsg As String
    Dim sSQL As String
    Dim i As Integer
    Dim drDR As SqlClient.SqlDataReader = Nothing

    Try
      sErrMsg = String.Empty

      Dim oCmd As New Text.StringBuilder()
      IndexesDuplicated = New Collection

      '************************************************************************************************************************
      'REF:DSW
      '
      ' Note that the DSW analyzer has its own version of this check (equal rather than greater than or equal
      ' for column count) in its DataAccess module. If this code is changed in any way between versions of DBG
      ' the change must also be made there.
      '************************************************************************************************************************
      If ServerTargetMajorVersion >= SQL2005_VN Then
        '************************************************************************************************************
        'SQL 2005 version. compiles against target database only, which is ok, because we have already ensured that the objects 
        'on which the index depends are identical.
        '************************************************************************************************************
        'NB: Do not change these string concatentations to use " and " - some inline commenting is going on here)
        oCmd.Append(" declare @idx table(id int,indid int,colid1 int null,colid2 int null,colid3 int null,colid4 int null,colid5 int null,colid6 int null,colid7 int null,colid8 int null,colid9 int null")
        ' One row per index, keyed on table id and index id. The colid slots start null and are
        ' filled by the updates below.
        oCmd.Append(",colid10 int null,colid11 int null,colid12 int null,colid13 int null,colid14 int null,colid15 int null,colid16 int null,primary key clustered(id,indid))")

        '**************************************************
        'insert the indexes that have overlapping columns.
        '**************************************************
        oCmd.Append(" insert into @idx(id,indid) ")
        oCmd.Append(" select sik.[object_id],sik.index_id ") '  1. get clustered indexes with overlapping keys
        oCmd.Append(" from sys.index_columns sik ")
        oCmd.Append(" join sys.indexes si on si.[object_id]=sik.[object_id] and si.index_id=sik.index_id ")
        ' This is only a pre-filter: a table is examined when the same column sits at the same
        ' key position in more than one index. The exact comparison comes later. Included
        ' columns, all at key_ordinal 0, can also let a table through.
        oCmd.Append(" join (select [object_id] ")
        oCmd.Append(" from(select [object_id],column_id,key_ordinal ")
        oCmd.Append(" from sys.index_columns ")
        oCmd.Append(" group by [object_id],column_id,key_ordinal ")
        oCmd.Append(" having count(*)>1)r ")
        oCmd.Append(" group by [object_id]") '= table has overlapping keys
        oCmd.Append(")r on r.[object_id]=sik.[object_id] ")
        ' is_filetable only exists in sys.tables from SQL Server 2012, so the join and its
        ' filter are added together. The inner join also limits the check to tables.
        If ServerTargetMajorVersion >= SQL2012_VN Then
          oCmd.Append(" join sys.tables st on sik.[object_id] = st.object_id")
        End If
        ' Statistics and hypothetical indexes are excluded so that only real indexes are
        ' compared.
        oCmd.Append(" where objectproperty(sik.[object_id],'IsUserTable')=1 ") '....just to be sure
        oCmd.Append(" and isnull(indexproperty(sik.[object_id],si.name,'IsAutoStatistics'),0)=0 ")
        oCmd.Append(" and isnull(indexproperty(sik.[object_id],si.name,'IsHypothetical'),0)=0 ")
        oCmd.Append(" and isnull(indexproperty(sik.[object_id],si.name,'IsStatistics'),0)=0 ")
        If ServerTargetMajorVersion >= SQL2012_VN Then
          oCmd.Append(" and isnull(st.is_filetable,0)=0")
        End If
        ' temporal_type 1 marks a history table, so indexes on history tables are not reported.
        If ServerTargetMajorVersion >= SQL2016_VN Then
          oCmd.Append(" and isnull(st.temporal_type,0) <> 1")
        End If
        oCmd.Append(" group by sik.[object_id],sik.index_id ")

        '*******************************************
        'columns in the relevant indexes get stashed.
        '*******************************************
        oCmd.Append(" declare @keys table(id int,indid int,colid int,keyno int,primary key clustered(id,indid,keyno,colid)) ")
        oCmd.Append(" insert into @keys(id,indid,colid,keyno)")
        oCmd.Append(" select id=sik.[object_id],indid=sik.index_id,colid=sik.column_id,keyno=sik.key_ordinal")
        oCmd.Append(" from sys.index_columns sik ")
        oCmd.Append(" join sys.indexes si on si.[object_id]=sik.[object_id] and si.index_id=sik.index_id ")
        oCmd.Append(" join @idx i on i.id=si.[object_id] and i.indid=si.index_id ")

        '*******************************************************************************************************************
        'stash the index column keys in the indexes table (other solutions have been tried; I can't guarantee max columns).
        '*******************************************************************************************************************
        For i = 1 To 16 'iterate....effectively a PIVOT table (can't update from UNPIVOT results)
          ' One update per key position spreads the rows of @keys into colid1 to colid16. Key
          ' positions above 16 are never copied, so indexes that differ only after their 16th
          ' key column come out as duplicates. Included columns have key_ordinal 0 and are not
          ' copied here either.
          oCmd.Append(" update i set colid" & i & "=colid from @idx i join (select id,indid,colid,keyno from @keys where keyno=" & i & ")r on i.id=r.id and i.indid=r.indid ")
        Next

        '********************************************************************
        'look for indexes with the same exact column order and no extra cols.
        '********************************************************************
        oCmd.Append(";with dups(id,indid,rel)as")
        oCmd.Append("(select i.id,i.indid,rel=r.indid")
        ' Column ids are positive, so isnull(-1) makes an empty slot equal only to another empty
        ' slot. colid1 is compared directly, so an index with no pivoted key column never
        ' matches anything.
        oCmd.Append(" from @idx i join @idx r on r.id=i.id and r.indid != i.indid and r.colid1=i.colid1 and isnull(r.colid2,-1)=isnull(i.colid2,-1) ")
        oCmd.Append(" and isnull(r.colid3,-1)=isnull(i.colid3,-1) and isnull(r.colid4,-1)=isnull(i.colid4,-1) and isnull(r.colid5,-1)=isnull(i.colid5,-1) and isnull(r.colid6,-1)=isnull(i.colid6,-1) ")
        oCmd.Append(" and isnull(r.colid7,-1)=isnull(i.colid7,-1) and isnull(r.colid8,-1)=isnull(i.colid8,-1) and isnull(r.colid9,-1)=isnull(i.colid9,-1) and isnull(r.colid10,-1)=isnull(i.colid10,-1) ")
        oCmd.Append(" and isnull(r.colid11,-1)=isnull(i.colid11,-1) and isnull(r.colid12,-1)=isnull(i.colid12,-1) and isnull(r.colid13,-1)=isnull(i.colid13,-1) ")
        oCmd.Append(" and isnull(r.colid14,-1)=isnull(i.colid14,-1) and isnull(r.colid15,-1)=isnull(i.colid15,-1) and isnull(r.colid16,-1)=isnull(i.colid16,-1))")
        '*******************************************************************************************************************
        'return duplicates only where no included col exists in one and not the other.
        '*******************************************************************************************************************
        oCmd.Append(" select distinct SCHEMA_NAME(OBJECTPROPERTY(d.id,'SchemaId')),OBJECT_NAME(d.id),s1.name")
        oCmd.Append(" from dups d left join(")
        oCmd.Append(" select r1.id,r1.indid,r1.rel from(")
        oCmd.Append(" select d.*,column_id = isnull(ic.column_id,-1)")
        oCmd.Append(" from dups d left join sys.index_columns ic on ic.is_included_column=1 and ic.[object_id]=d.id and ic.index_id = d.indid")
        oCmd.Append(")r1 left join(select d1.*,column_id = isnull(ic.column_id,-1)")
        oCmd.Append(" from dups d1 left join sys.index_columns ic on ic.is_included_column=1 and ic.[object_id]=d1.id and ic.index_id = d1.rel")
        ' r1 lists each included column of index indid, or -1 when it has none, and r2 does the
        ' same for rel. A row where r2.column_id is null means indid has an included column that
        ' rel lacks, so the pair is not a true duplicate.
        oCmd.Append(")r2 on r1.id = r2.id and r1.indid = r2.indid and r1.rel = r2.rel and r1.column_id = r2.column_id where r2.column_id is null	")
        oCmd.Append(" union ")
        ' This half repeats the same test but outputs the pair as (rel, indid). Because dups
        ' holds every pair in both directions, a mismatch found one way also rules out the
        ' reversed pair.
        oCmd.Append(" select r1.id,r1.rel,r1.indid from(")
        oCmd.Append(" select d.*,column_id = isnull(ic.column_id,-1)")
        oCmd.Append(" from dups d left join sys.index_columns ic on ic.is_included_column=1 and ic.[object_id]=d.id and ic.index_id = d.indid")
        oCmd.Append(")r1 left join (select d1.*,column_id = isnull(ic.column_id,-1)")
        oCmd.Append(" from dups d1 left join sys.index_columns ic on ic.is_included_column=1 and ic.[object_id]=d1.id and ic.index_id = d1.rel")
        oCmd.Append(")r2 on r1.id = r2.id and r1.indid = r2.indid and r1.rel = r2.rel and r1.column_id = r2.column_id where r2.column_id is null	")
        oCmd.Append(")r on r.id = d.id and r.indid = d.indid and r.rel = d.rel 	")
        oCmd.Append(" join sys.indexes s1 on s1.[object_id]=d.id and s1.index_id=d.indid ")
        ' Only pairs with no included-column mismatch in either direction survive. Two indexes
        ' with no included columns at all match through the -1 placeholders on both sides.
        oCmd.Append(" where r.rel is null")
        oCmd.Append(" order by 1,2,3")
      Else
        '****************************************************************************************************************
        'SQL 2000.
        '****************************************************************************************************************
        'NB: Do not change these string concatentations to use " and " - some inline commenting is going on here
        oCmd.Append("if object_id('tempdb..#idx')is not null drop table #idx")
        oCmd.Append(" create table #idx (id int,indid int,colid1 int null,colid2 int null,colid3 int null,colid4 int null,colid5 int null,colid6 int null,colid7 int null,colid8 int null,colid9 int null,colid10 int null,colid11 int null,colid12 int null,colid13 int null,colid14 int null,colid15 int null,colid16 int null,primary key clustered(id,indid))")

        '*******************************************************************************
        'insert the indexes that have overlapping columns
        '*******************************************************************************
        oCmd.Append(" insert into #idx(id,indid)")
        oCmd.Append(" select")
        oCmd.Append(" sik.id")
        oCmd.Append(",sik.indid")
        oCmd.Append(" from")
        oCmd.Append(" sysindexkeys sik")
        oCmd.Append(" join sysindexes si on si.id=sik.id and si.indid=sik.indid")
        oCmd.Append(" join (")
        oCmd.Append(" select")
        oCmd.Append(" id")
        oCmd.Append(" from")
        oCmd.Append("(")
        oCmd.Append(" select")
        oCmd.Append(" id")
        oCmd.Append(",colid")
        oCmd.Append(",keyno")
        oCmd.Append(" from")
        oCmd.Append(" sysindexkeys")
        oCmd.Append(" group by")
        oCmd.Append(" id")
        oCmd.Append(",colid")
        oCmd.Append(",keyno")
        oCmd.Append(" having")
        oCmd.Append(" count(*)>1")
        oCmd.Append(")r")
        oCmd.Append(" group by")
        oCmd.Append(" id")
        oCmd.Append(")r on r.id=sik.id")
        oCmd.Append(" where")
        oCmd.Append(" objectproperty(sik.id,'IsUserTable')=1")
        oCmd.Append(" and isnull(indexproperty(sik.id,si.name,'IsAutoStatistics'),0)=0")
        oCmd.Append(" and isnull(indexproperty(sik.id,si.name,'IsHypothetical'),0)=0")
        oCmd.Append(" and isnull(indexproperty(sik.id,si.name,'IsStatistics'),0)=0")
        oCmd.Append(" group by")
        oCmd.Append(" sik.id")
        oCmd.Append(",sik.indid")

        oCmd.Append(" if object_id('tempdb..#keys')is not null drop table #keys")
        oCmd.Append(" select")
        oCmd.Append(" sik.id")
        oCmd.Append(",sik.indid")
        oCmd.Append(",colid")
        oCmd.Append(",keyno")
        oCmd.Append(" into")
        oCmd.Append(" #keys")
        oCmd.Append(" from")
        oCmd.Append(" sysindexkeys sik")
        oCmd.Append(" join sysindexes si on si.id=sik.id and si.indid=sik.indid")
        oCmd.Append(" join #idx i on i.id=si.id and i.indid=si.indid")

        For i = 1 To 16 'iterate....effectively a PIVOT table (can't update from UNPIVOT results)
          oCmd.Append(" update #idx set colid" & i & "=colid from (select id,indid,colid,keyno from #keys where keyno=" & i & ")r where #idx.id=r.id and #idx.indid=r.indid")
        Next
        oCmd.Append(" select")
        oCmd.Append(" owner=user_name(objectproperty(i.id,'OwnerID'))")
        oCmd.Append(",tablename=object_name(i.id)")
        oCmd.Append(",idxname=s.name")
        oCmd.Append(" from")
        oCmd.Append(" #idx i")
        oCmd.Append(" join (")
        oCmd.Append(" select id,colid1,colid2,colid3,colid4,colid5,colid6,colid7,colid8,colid9,colid10,colid11,colid12,colid13,colid14,colid15,colid16")
        oCmd.Append(" from #idx")
        oCmd.Append(" group by id,colid1,colid2,colid3,colid4,colid5,colid6,colid7,colid8,colid9,colid10,colid11,colid12,colid13,colid14,colid15,colid16")
        oCmd.Append(" having count(*)>1")
        ' In this branch 0 stands for an empty slot, which no real column id equals. Grouping
        ' with count>1 finds indexes on the same table whose full 16-slot key list is identical.
        oCmd.Append(")r on r.id=i.id and r.colid1=i.colid1 and isnull(r.colid2,0)=isnull(i.colid2,0) and isnull(r.colid3,0)=isnull(i.colid3,0) and isnull(r.colid4,0)=isnull(i.colid4,0) and isnull(r.colid5,0)=isnull(i.colid5,0)")
        oCmd.Append(" and isnull(r.colid6,0)=isnull(i.colid6,0) and isnull(r.colid7,0)=isnull(i.colid7,0) and isnull(r.colid8,0)=isnull(i.colid8,0) and isnull(r.colid9,0)=isnull(i.colid9,0)")
        oCmd.Append(" and isnull(r.colid10,0)=isnull(i.colid10,0) and isnull(r.colid11,0)=isnull(i.colid11,0) and isnull(r.colid12,0)=isnull(i.colid12,0) and isnull(r.colid13,0)=isnull(i.colid13,0)")
        oCmd.Append(" and isnull(r.colid14,0)=isnull(i.colid14,0) and isnull(r.colid15,0)=isnull(i.colid15,0) and isnull(r.colid16,0)=isnull(i.colid16,0)")
        oCmd.Append(" join sysindexes s on s.id=i.id and s.indid=i.indid")
        oCmd.Append(" order by owner,tablename,idxname")
      End If

      'Run the SQL
      sSQL = oCmd.ToString
      If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sSQL, sErrMsg, drDR) Then
        Throw New Exception(sErrMsg)
      Else
        Do While drDR.Read()
          IndexesDuplicated.Add("[" & drDR(0) & "].[" & drDR(1) & "].[" & drDR(2) & "]")
        Loop
      End If

      'Passed?
      Return (IndexesDuplicated.Count = 0)

    Finally
      If drDR IsNot Nothing Then
        If Not drDR.IsClosed Then
          drDR.Close()
        End If
      End If
    End Try

  End Function

  ''' <summary>
  ''' "No names of keys need to be updated" check during comparison or synchronisation.
  ''' </summary>
  ''' <param name="KeysNeedRenaming">Returns a list of keys needing renaming as an out parameter.</param>
  ''' <returns>True if passed.</returns>
  ''' <remarks>Called during Compare with Nothing parameter; during Synchronisation with a parameter.</remarks>
  Friend Function NoKeysToBeRenamed(ByRef KeysNeedRenaming As Collection) As Boolean

    ' The list and both constraint dictionaries are reset on every call, so nothing carries over
    ' from a previous check.
    KeysNeedRenaming = New Collection
    mvarSourceConstraintsTheSameDic = New Generic.Dictionary(Of String, String)
    mvarTargetConstraintsTheSameDic = New Generic.Dictionary(Of String, String)

    'This function returns False only when processing needs to be stopped. So it normally
    'just returns the default value.
    If g_oUserSettings.StopProcessing() Then Exit Function

    ' Default constraint name updates
    DriDefaultsToRename(KeysNeedRenaming)

    If g_oUserSettings.StopProcessing() Then Exit Function

    ' Check constraint name updates
    CheckConstraintsToRename(KeysNeedRenaming)

    If g_oUserSettings.StopProcessing() Then Exit Function

    ' Primary key name updates
    PKsToRename(KeysNeedRenaming)

    If g_oUserSettings.StopProcessing() Then Exit Function

    ' Unique key name updates
    UQsToRename(KeysNeedRenaming)

    If g_oUserSettings.StopProcessing() Then Exit Function

    ' Foreign key name updates
    FKsToRename(KeysNeedRenaming)

    'Assume if we get to the end of the test that it passed....
    Return ((KeysNeedRenaming.Count = 0))

  End Function

#End Region

End Class
