' Builds and runs catalog queries against the source or target SQL Server connection to support
' comparing and scripting tables: a numeric-sum checksum query over a table's non-key columns,
' column name lists, a column's stored spelling, identity and unique-index checks,
' sp_settriggerorder statements, and per-type object counts merged from both databases. Each
' method that queries gets a SqlDataReader from mvarTSQL.ExecuteWithRs and closes it in a Finally
' block, so an exception thrown mid-read still releases it. Catalog views are chosen from the
' major version of the server that runs the query. Names are placed inside brackets with ']'
' doubled, or inside string literals with quotes doubled.
Option Explicit On

Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common
Imports System.Xml
Imports Jalvaria.DBGhost.Common.Output
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports Jalvaria.DBGhost.Common.XmlSchema._1._0.WaterTight
Imports System.Linq

Partial Friend Class CompareDatabases

#Region "Constants"
#End Region

#Region "Variables"

#End Region

  Private Function GetTableValidationResults2(ByVal sOwner As String, ByVal sTableName As String, ByVal Server As TSQL.Server, ByRef RunSQL As Boolean) As String
    'Finding differences using BINARY_CHECKSUM is time consuming on wide tables
    'with long columns such as MEMO / LOB / Image / XML columns so we will sum values for 
    'numeric column types in source and target databases to find which table 
    'has different data or to put it another way, which data you should 
    'synchronize to target database.
    'Note that when you use SUM function on NULL, the result is also NULL so we
    'must use ISNULL function before SUM function. When you use SUM function 
    'on INT column types, you will get integer overflow error so
    'we are using numeric(38,4) to avoid this types of errors.

    Dim dr As SqlDataReader = Nothing
    Try
      Dim N_res As String = String.Empty
      Dim sCols As New List(Of String)
      ' Reset first, so the caller sees False unless at least one summable column is found.
      RunSQL = False

      'Exclude key columns
      Dim sTSQL As String = GetTableKeyColumnsSQL(sOwner, sTableName, mvarServerSourceMajorVersion)

      ' The failing SQL is appended to the returned message, so the exception shows both.
      If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sTSQL, N_res, dr) Then
        N_res &= vbCrLf & "Error in SQL: " & vbCrLf & sTSQL
        Throw New Exception(N_res)
      Else
        Do While dr.Read
          If mvarDBIsCaseSensitive Then
            sCols.Add(CStr(dr("c_name")))
          Else
            sCols.Add(dr("c_name").ToString.ToLowerInvariant)
          End If
        Loop
        ' Closed here so the reader is released before GetTableColumnProperties runs; the Finally
        ' check then skips it.
        dr.Close()
      End If

      sTSQL = "declare @expected_checksum numeric(38,4) set @expected_checksum=(select"

      Dim cp As CompAndSync.ColumnProperties
      Dim colTargetColumns As New Collection()

      GetTableColumnProperties(sOwner, sTableName, Server, colTargetColumns, True)
      For Each cp In colTargetColumns
        ' Key columns are skipped, so only non-key columns add to the sum.
        If sCols.Contains(cp.name) = False Then
          Select Case cp.data_type
            ' Only these numeric types, bit included, are summed; character, date, binary and LOB
            ' columns never contribute.
            Case "bigint", "decimal", "float", "int", "money", "numeric", "real", "smallint", "smallmoney", "tinyint", "bit"
              If Not RunSQL Then RunSQL = True

              ' Each term ends in ' +'. Brackets inside the name are doubled so the name stays one
              ' identifier.
              sTSQL &= " sum(isnull(convert(numeric(38,4),[" & Replace(cp.name, "]", "]]") & "]),0)) +"

          End Select
        End If
      Next

      If RunSQL Then
        ' Substring drops the last '+'. Example: non-key columns qty int and price money on dbo.T
        ' give 'declare @expected_checksum numeric(38,4) set @expected_checksum=(select
        ' sum(isnull(convert(numeric(38,4),[qty]),0)) +
        ' sum(isnull(convert(numeric(38,4),[price]),0)) from [dbo].[T]) select
        ' expected_checksum=@expected_checksum'.
        Return sTSQL.Substring(0, sTSQL.Length - 1) & "from [" & Replace(sOwner, "]", "]]") & "].[" & Replace(sTableName, "]", "]]") & "]) select expected_checksum=@expected_checksum"
      End If

      ' No summable column: empty string, with RunSQL still False.
      Return String.Empty
    Finally
      If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
    End Try
  End Function

  ''' <summary>
  ''' Returns a table's or view's column names in definition order from the chosen server, and
  ''' throws with ErrMsg as the message when the query fails. An unknown object makes object_id
  ''' return NULL, which matches no row, so the list comes back empty.
  ''' </summary>
  Friend Function GetColumnList(ByVal RunOnServer As TSQL.Server, ByVal Schema As String, ByVal ObjectName As String, ByRef ErrMsg As String) As List(Of String)

    Dim dr As SqlDataReader = Nothing
    Try
      Dim colList As New List(Of String)
      ' Uses the version of whichever server runs the query, because the catalog views differ by
      ' version.
      Dim iServerVersion As Integer = CInt(IIf(RunOnServer = TSQL.Server.Source, mvarTSQL.SourceServerVersion, mvarTSQL.TargetServerVersion))
      Dim sTSQL As String

      Select Case iServerVersion

        ' Versions 7 and 8 only offer syscolumns, ordered by colid.
        Case 7, 8
          'SQL Server 7,2000
          sTSQL = "select [name] from syscolumns where [id]=object_id('[" & _
                  Schema.Replace("'", "''") & "].[" & _
                  ObjectName.Replace("'", "''") & "]') order by colid"

        ' Newer servers use sys.columns; from SQL2016_VN upward, columns with a nonzero
        ' generated_always_type are left out.
        Case Else
          'Only SQL Server 2016 and newer can have HIDDEN columns
          sTSQL = "select [name] from sys.columns where [object_id]=object_id('[" & _
                  Schema.Replace("'", "''") & "].[" & _
                  ObjectName.Replace("'", "''") & "]')" & _
                  If(iServerVersion >= SQL2016_VN, " and generated_always_type = 0", String.Empty) & _
                  " order by column_id"

      End Select

      If Not mvarTSQL.ExecuteWithRs(RunOnServer, sTSQL, ErrMsg, dr) Then Throw New Exception(ErrMsg)

      Do While dr.Read
        colList.Add(CStr(dr(0)))
      Loop

      Return colList
    Finally
      If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
    End Try
  End Function

  ''' <summary>
  ''' Replaces ColumnName with the spelling stored in INFORMATION_SCHEMA.COLUMNS on the source or
  ''' target server. Matching follows the database collation, so on a case-insensitive database 'ID'
  ''' can come back as 'Id'. When no row matches or any step fails, ColumnName keeps the value
  ''' passed in, because the inner Catch discards every exception.
  ''' </summary>
  Friend Sub GetColumnName(ByVal Owner As String, ByVal TableName As String, ByRef ColumnName As String, ByVal FromTarget As Boolean)

    Dim dr As SqlDataReader = Nothing
    Try
      Dim N_res As String
      Dim sTSQL As String

      Try
        N_res = String.Empty

        sTSQL = "select COLUMN_NAME from INFORMATION_SCHEMA.COLUMNS " & _
                "where TABLE_NAME='" & Replace(TableName, "'", "''") & "' and TABLE_SCHEMA='" & Replace(Owner, "'", "''") & "' " & _
                "and COLUMN_NAME='" & Replace(ColumnName, "'", "''") & "'"

        ' FromTarget picks the target connection, otherwise the source.
        If Not mvarTSQL.ExecuteWithRs(CInt(IIf(FromTarget, TSQL.Server.Target, TSQL.Server.Source)), sTSQL, N_res, dr) Then
          Throw New Exception(N_res)
        Else
          If dr.HasRows Then
            dr.Read()
            ColumnName = CType(dr(0), String)
          End If
        End If
      Catch ex As Exception
      End Try
    Finally
      If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Answers a yes/no table property on the given server. When the query fails the message is
  ''' discarded and the result is False.
  ''' </summary>
  Friend Function TableHasProperty(ByVal Schema As String, ByVal TableName As String, ByVal Server As TSQL.Server, ByVal TblProp As TableProperty) As Boolean
    Dim N_res As String = String.Empty
    Dim dr As SqlDataReader = Nothing
    Dim sTSQL As String = String.Empty
    Dim blnReturnValue As Boolean
    Try
      Select Case TblProp
        Case TableProperty.TableHasIdentity
          ' objectproperty gives NULL for an unknown object; isnull turns that into 0.
          sTSQL = "select isnull(objectproperty(object_id('[" & _
                  Replace(Schema, "'", "''") & "].[" & _
                  Replace(TableName, "'", "''") & "]'),'TableHasIdentity'),0)"

        Case TableProperty.TableHasUniqueIndex

          ' Servers up to SQL2000_VN have no sys.indexes, so sysindexes with indexproperty is
          ' queried instead.
          If IIf(Server = TSQL.Server.Source, ServerSourceMajorVersion, ServerTargetMajorVersion) <= SQL2000_VN Then
            'SQL Server 7,2000
            sTSQL = "if exists(select 1 " & _
            "from sysindexes where indexproperty(object_id('[" & _
                    Replace(Schema, "'", "''") & "].[" & _
                    Replace(TableName, "'", "''") & "]'),name,'IsUnique')=1)select 1 else select 0"
          Else
            'SQL Server 2005 and newer
            sTSQL = "if exists(select 1 " & _
            "from sys.indexes where [object_id]=object_id('[" & _
                    Replace(Schema, "'", "''") & "].[" & _
                    Replace(TableName, "'", "''") & "]')and is_unique=1)select 1 else select 0"
          End If

      End Select

      ' Both queries return exactly one row, so a single Read is enough.
      If mvarTSQL.ExecuteWithRs(Server, sTSQL, N_res, dr) Then
        dr.Read()
        blnReturnValue = CBool(dr(0))
        dr.Close()
      End If
      Return blnReturnValue
    Finally
      If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
    End Try
  End Function

  ''' <summary>
  ''' Builds sp_settriggerorder statements that recreate a trigger's First or Last firing order for
  ''' DELETE, INSERT and UPDATE. Each statement is followed by sCommandTerminator on its own line
  ''' when one is given. The result is empty when no order is set.
  ''' </summary>
  Friend Function GetTriggerFiringOrderDef(ByVal TriggerOwner As String, ByVal TriggerName As String, ByVal Server As TSQL.Server, ByVal sCommandTerminator As String) As String
    Dim N_res As String = String.Empty
    Dim dr As SqlDataReader = Nothing
    Dim sFiringOrder As String
    Dim strExecToSetTriggerOrder As String
    Dim strTriggerName As String
    Dim ti As CompAndSync.TriggerProperties

    strExecToSetTriggerOrder = "EXEC sp_settriggerorder @triggername=N'[" & Replace(TriggerOwner, "'", "''") & "].[" & Replace(TriggerName, "'", "''") & "]'"
    Try
      ' Lookup key is [owner].[name], lowercased when the database is case-insensitive.
      strTriggerName = CStr(IIf(mvarDBIsCaseSensitive, "[" & TriggerOwner & "].[" & TriggerName & "]", ("[" & TriggerOwner & "].[" & TriggerName & "]").ToLower))

      ' Cached properties are used only for the source server. Target triggers, and source
      ' triggers missing from the cache, are read from the server below.
      If g_dicTriggersSource.ContainsKey(strTriggerName) And Server = TSQL.Server.Source Then

        ti = g_dicTriggersSource.Item(strTriggerName)

        sFiringOrder = String.Empty

        ' First and Last exclude each other per statement type, hence ElseIf; each type adds at
        ' most one line.
        If ti.ExecIsFirstDeleteTrigger Then
          sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='First', @stmttype='DELETE'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
        ElseIf ti.ExecIsLastDeleteTrigger Then
          sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='Last', @stmttype='DELETE'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
        End If
        If ti.ExecIsFirstInsertTrigger Then
          sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='First', @stmttype='INSERT'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
        ElseIf ti.ExecIsLastInsertTrigger Then
          sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='Last', @stmttype='INSERT'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
        End If
        If ti.ExecIsFirstUpdateTrigger Then
          sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='First', @stmttype='UPDATE'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
        ElseIf ti.ExecIsLastUpdateTrigger Then
          sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='Last', @stmttype='UPDATE'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
        End If

      Else
        ' Reads all six flags in one row; isnull maps NULL from a missing object to 0.
        sFiringOrder = "declare @id int set @id=object_id('[" & Replace(TriggerOwner, "'", "''") & "].[" & Replace(TriggerName, "'", "''") & "]')"
        sFiringOrder &= " select"
        sFiringOrder &= " isnull(objectproperty(@id,'ExecIsFirstDeleteTrigger'),0)"
        sFiringOrder &= ",isnull(objectproperty(@id,'ExecIsLastDeleteTrigger'),0)"
        sFiringOrder &= ",isnull(objectproperty(@id,'ExecIsFirstInsertTrigger'),0)"
        sFiringOrder &= ",isnull(objectproperty(@id,'ExecIsLastInsertTrigger'),0)"
        sFiringOrder &= ",isnull(objectproperty(@id,'ExecIsFirstUpdateTrigger'),0)"
        sFiringOrder &= ",isnull(objectproperty(@id,'ExecIsLastUpdateTrigger'),0)"

        If Not mvarTSQL.ExecuteWithRs(Server, sFiringOrder, N_res, dr) Then
          Throw New Exception(N_res)
        Else
          dr.Read()
          sFiringOrder = String.Empty

          ' Columns 0 to 5 follow the select order: first and last for delete, insert, update.
          ' Example: flags 0,1,0,0,1,0 give a Last DELETE line followed by a First UPDATE line.
          If dr(0) = 1 Then
            sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='First', @stmttype='DELETE'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
          ElseIf dr(1) = 1 Then
            sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='Last', @stmttype='DELETE'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
          End If
          If dr(2) = 1 Then
            sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='First', @stmttype='INSERT'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
          ElseIf dr(3) = 1 Then
            sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='Last', @stmttype='INSERT'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
          End If
          If dr(4) = 1 Then
            sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='First', @stmttype='UPDATE'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
          ElseIf dr(5) = 1 Then
            sFiringOrder = sFiringOrder & strExecToSetTriggerOrder & ", @order='Last', @stmttype='UPDATE'" & vbCrLf &
            IIf(sCommandTerminator.Length = 0, String.Empty, sCommandTerminator & vbCrLf)
          End If
          dr.Close()
        End If
      End If
      Return sFiringOrder
    Finally
      If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
    End Try
  End Function

  ''' <summary>
  ''' Merges per-type object counts from source and target into one entry per object type. A type
  ''' found in only one database keeps the default count for the other side.
  ''' </summary>
  Friend Function GetAllObjectsTypesByCountFromBothDatabases() As CompAndSync.ObjectsTypeByCountFromBothDatabases()
    Dim ObjTypeByCpuntFromBothDBs As New Dictionary(Of ScriptingObjectType, CompAndSync.ObjectsTypeByCountFromBothDatabases)
    Dim oTypeCounts As New CompAndSync.ObjectsTypeByCountFromBothDatabases
    For Each ObjType As CompAndSync.ObjectsTypeByCount In GetAllObjectsTypesByCount(TSQL.Server.Source)
      oTypeCounts.ObjectType = ObjType.ObjectType
      oTypeCounts.SourceCount = ObjType.Count
      ' Add throws if the source list repeats a type.
      ObjTypeByCpuntFromBothDBs.Add(ObjType.ObjectType, oTypeCounts)
    Next
    For Each ObjType As CompAndSync.ObjectsTypeByCount In GetAllObjectsTypesByCount(TSQL.Server.Target)
      ' The entry is read, changed and written back, so the update reaches the dictionary even
      ' when the element is a value type.
      If ObjTypeByCpuntFromBothDBs.ContainsKey(ObjType.ObjectType) Then
        oTypeCounts = ObjTypeByCpuntFromBothDBs(ObjType.ObjectType)
        oTypeCounts.TargetCount = ObjType.Count
        ObjTypeByCpuntFromBothDBs(ObjType.ObjectType) = oTypeCounts
      Else
        ' A type present only in the target gets a fresh entry with only TargetCount set.
        oTypeCounts = New CompAndSync.ObjectsTypeByCountFromBothDatabases
        oTypeCounts.ObjectType = ObjType.ObjectType
        oTypeCounts.TargetCount = ObjType.Count
        ObjTypeByCpuntFromBothDBs.Add(ObjType.ObjectType, oTypeCounts)
      End If

    Next

    Return ObjTypeByCpuntFromBothDBs.Values.ToArray()

  End Function

End Class
