Imports Jalvaria.DBGhost
Imports Jalvaria.DBGhost.Data.SqlClient
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions


Partial Friend Class AddDropOrChange

#Region "Delegated Events - TSQL object"

    'NB - all these events are delegated from the TSQL object in the g_otsql variable

    Public Event AppRoleRequiresPassword As AppRoleRequiresPasswordEventHandler

    Public Event DataStatementExecuting As DataStatementExecutingEventHandler

#End Region

#Region " Private variables used in functions "

    'these variables are declared here because they are module-wide for the AddDropOrChange class
    'they are maintained between function calls in this module


    Private mvarIgnoreCollations As Boolean
    Private mvarCheckOrdinalPosition As Boolean 'ignored if mvarCreatingTargetCopyForDelta
    Private mvarCreatingTargetCopyForDelta As Boolean


    'here we are storing the set options for the connection. Double charcater % means default
    Private mvarConnectionSetOptions As Dictionary(Of String, String)

    'we do this instead (just once) to save time doing queries to get this info

#End Region

#Region "Declare Private Variables"

    Private mvarAlreadyDroppedTrigger As List(Of String)
    Private mvarAlreadyDroppedView As List(Of String)
    Private mvarAlreadyDroppedUDF As List(Of String)
    Private mvarAlreadyDroppedSP As List(Of String)
    Private mvarLinkedServers As List(Of String)

#End Region

#Region " Private variables and properties used in BCP.vb "

    'this is used when replicating data
    Private gdicFullTextColumns As Dictionary(Of String, Dictionary(Of String, Boolean))

    Private mvarFullTextIsInstalledOnTargetDbServer As Boolean
    Private mvarFullTextIsEnabledOnTarget As Boolean
    Private mvarFullTextIsEnabledOnTargetQueryRan As Boolean
    Private mvarFullTextIsEnabledOnSource As Boolean
    Private mvarFullTextIsEnabledOnSourceQueryRan As Boolean

#End Region

#Region " Enumerations and types "

#End Region

#Region "Declare Public Properties"

    'boolean property to determine whether to check ordinal position in comparisons
    Public WriteOnly Property CheckOrdinalPosition() As Boolean
        Set(ByVal Value As Boolean)

            'check ordinal position
            mvarCheckOrdinalPosition = Value
            ' g_oCompareDBs must already be set, or this assignment throws. The value is kept both
            ' here and in g_oCompareDBs.
            g_oCompareDBs.CheckOrdinalPosition = Value

        End Set
    End Property

    'boolean property to determine whether to take note of collations in comparisons
    Public WriteOnly Property IgnoreCollations() As Boolean
        Set(ByVal Value As Boolean)

            'ignore collations
            mvarIgnoreCollations = Value
            ' g_oCompareDBs must already be set, or this assignment throws. The value is kept both
            ' here and in g_oCompareDBs.
            g_oCompareDBs.IgnoreCollations = Value

        End Set
    End Property

    ''' <summary>
    ''' boolean property set to determine whether we are dealing with a copy of a target db of whether 
    ''' we are dealing with create or drop of object in an original target database,
    ''' the copy being used to work our the differences between the source scripting objects and the target
    ''' database objects
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend WriteOnly Property CreatingTargetCopyForDelta() As Boolean
        Set(ByVal Value As Boolean)

            mvarCreatingTargetCopyForDelta = Value

        End Set
    End Property

#End Region

#Region "Declare Private Varibles for BCP"

    'this is a data stream to capture the SQL we generate
    Private mvarSQLWriter As System.IO.StreamWriter

    Private mvarBCP_RowsCopied As Long

#End Region

#Region "Private functions used to detect the usage of a column in a check constraint, index or unique key constraint"


    ''' <summary>
    ''' Will determine if a given column is used in an index
    ''' (case-insensitive at this point) and return the index names if it is (by ref)
    ''' </summary>
    ''' <param name="InTarget"></param>
    ''' <param name="TableName"></param>
    ''' <param name="Schema"></param>
    ''' <param name="ColumnName"></param>
    ''' <param name="IndexNames"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ColumnUsedInIndex(ByVal InTarget As Boolean, ByVal TableName As String, ByVal Schema As String, ByVal ColumnName As String, ByRef IndexNames() As String) As Boolean

        Dim rs As SqlDataReader = Nothing

        Try

            Dim sErr As String = String.Empty
            Dim listIndexNames As New List(Of String)
            Dim strSQL As String

            'sql 2005
            If IIf(InTarget, mvarServerTargetMajorVersion, mvarServerSourceMajorVersion) >= 9 Then

                ' Heaps (type 0) and indexes behind primary key or unique constraints are
                ' excluded, since ColumnUsedInPrimaryKeyConstraint and
                ' ColumnUsedInUniqueConstraint report those. The column name match follows the
                ' database collation, so case sensitivity depends on it.
                strSQL = "select si.[name] " & _
                        "from sys.indexes si " & _
                        "join sys.index_columns sic on sic.[object_id]=si.[object_id] " & _
                            "and sic.index_id=si.index_id " & _
                        "join sys.columns sc on sc.column_id=sic.column_id " & _
                            "and sic.[object_id]=sc.[object_id] " & _
                        "where si.type<>0 " & _
                            "and si.is_primary_key=0 " & _
                            "and si.is_unique_constraint=0 " & _
                            "and si.[object_id]=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]') " & _
                            "and sc.[name]='" & ColumnName.Replace("'", "''") & "'"

            Else

                ' The indexproperty filters drop statistics, auto-statistics and hypothetical
                ' entries, and isnull(...,1) also drops rows where indexproperty returns NULL. The
                ' left join excludes any index whose name matches a sysobjects row; this leaves
                ' out PK and UQ constraint indexes, matching by name only.
                strSQL = "select si.name " & _
                    "from sysindexes si " & _
                    "join sysindexkeys sk " & _
                        "on sk.id=si.id and si.indid=sk.indid " & _
                    "join syscolumns sc " & _
                        "on sc.colid=sk.colid and sc.id=sk.id left join sysobjects so on so.name=si.name " & _
                    "where isnull(indexproperty(si.id,si.name,'IsAutoStatistics'),1)=0 " & _
                            "and isnull(indexproperty(si.id,si.name,'IsHypothetical'),1)=0 " & _
                            "and so.name is null " & _
                        "and isnull(indexproperty(si.id,si.name,'IsStatistics'),1)=0 " & _
                    "and si.id=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')" & _
                        "and sc.[name]='" & ColumnName.Replace("'", "''") & "'"
            End If

            If Not g_oTSQL.ExecuteWithRs(IIf(InTarget, TSQL.Server.Target, TSQL.Server.Source), _
                    strSQL, sErr, rs) Then

                ' There is no Catch here, so the error propagates to the caller after Finally
                ' closes any open reader.
                Throw New Exception(sErr)

            End If

            While rs.Read()

                listIndexNames.Add(rs(0))

            End While

            ' The ByRef array is always replaced, with an empty array rather than Nothing when
            ' nothing matches.
            IndexNames = listIndexNames.ToArray()

            Return listIndexNames.Count <> 0

        Finally

            If rs IsNot Nothing AndAlso rs.IsClosed = False Then

                rs.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Will query to see if ColumnName (case insensitive) is used in a check
    ''' constraint on the given table.
    ''' </summary>
    ''' <param name="InTarget"></param>
    ''' <param name="TableName"></param>
    ''' <param name="Schema"></param>
    ''' <param name="ColumnName"></param>
    ''' <param name="ConstraintNames"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ColumnUsedInCheckConstraint(ByVal InTarget As Boolean, ByVal TableName As String, ByVal Schema As String, ByVal ColumnName As String, ByRef ConstraintNames As List(Of String)) As Boolean

        Dim rs As SqlDataReader = Nothing
        Try

            Dim bHasRows As Boolean
            Dim sErr, strSQL As String

            'does this column participate in a check constraint?(there will be atleast 1 reference
            'to the column If it does, Else not - we Not advertise presence of this constraint)
            'sql 2005
            If IIf(InTarget, g_oTSQL.TargetServerVersion, g_oTSQL.SourceServerVersion) >= 9 Then
                '++ changed to drop use of constraint_columns - I never saw the poing in it so decided to go with a very minor change to 2000 code
                strSQL = "select cc.name from sys.check_constraints cc" &
                         " join sys.columns sc on sc.object_id=cc.parent_object_id and sc.column_id=cc.parent_column_id" &
                         " where parent_object_id=object_id(N'[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')" &
                         "and sc.name=N'" & ColumnName.Replace("'", "''") & "'"
            Else
                '++ chnaged to drop join=on from the wrong table (sysforeignkeys)
                strSQL = "select object_name(cc.constid) from sysconstraints cc" &
                    " join syscolumns sc on sc.id=cc.id and sc.colid=cc.colid" &
                    " where cc.id=object_id(N'[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')" &
                    "and sc.name=N'" & ColumnName.Replace("'", "''") & "'and objectproperty(cc.constid,'IsCheckCnst')=1"
            End If

            sErr = String.Empty

            If Not g_oTSQL.ExecuteWithRs(IIf(InTarget, TSQL.Server.Target, TSQL.Server.Source), strSQL, sErr, rs) Then
                Throw New Exception(sErr)
            End If

            ' HasRows is read before the loop, so it matches whether any name was appended.
            bHasRows = rs.HasRows
            While rs.Read()
                ' ConstraintNames must already exist. Names are appended to it, so entries from
                ' earlier calls are kept.
                ConstraintNames.Add(rs(0))
            End While

            Return bHasRows

        Finally

            If Not rs Is Nothing AndAlso rs.IsClosed = False Then

                rs.Close()

            End If
        End Try

    End Function

    ''' <summary>
    ''' Will determine if a given column is used in a primary key constraint
    ''' (case-insensitive at this point) and return the index name if it is (by ref)
    ''' </summary>
    ''' <param name="InTarget"></param>
    ''' <param name="TableName"></param>
    ''' <param name="Schema"></param>
    ''' <param name="ColumnName"></param>
    ''' <param name="PrimaryKeyNames"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ColumnUsedInPrimaryKeyConstraint(ByVal InTarget As Boolean, ByVal TableName As String, ByVal Schema As String, ByVal ColumnName As String, ByRef PrimaryKeyNames() As String) As Boolean

        Dim rs As SqlDataReader = Nothing

        Try

            Dim sErr As String = String.Empty
            Dim listPrimaryKeyNames As New List(Of String)
            Dim strSQL As String

            'sql 2005
            If IIf(InTarget, mvarServerTargetMajorVersion, mvarServerSourceMajorVersion) >= 9 Then
                strSQL = "select si.[name] from sys.indexes si " & _
                        "join sys.index_columns sic on sic.[object_id]=si.[object_id] " & _
                            "and sic.index_id=si.index_id " & _
                        "join sys.columns sc on sc.column_id=sic.column_id " & _
                        "and sic.[object_id]=sc.[object_id] " & _
                        "where si.is_primary_key=1 " & _
                        "and si.[object_id]=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')" & _
                        "and sc.[name]='" & ColumnName.Replace("'", "''") & "'"
            Else
                ' Constraint objects are matched to sysindexes by name only, and xtype 'PK' picks
                ' primary keys.
                strSQL = "select si.name " & _
                    "from sysindexes si " & _
                    "join sysindexkeys sk " & _
                        "on sk.id=si.id and si.indid=sk.indid " & _
                    "join syscolumns sc " & _
                        "on sc.colid=sk.colid and sc.id=sk.id " & _
                    "join sysobjects so " & _
                        "on so.name=si.name " & _
                    "where so.xtype='PK'" & _
                        "and si.id=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')" & _
                        "and sc.[name]='" & ColumnName.Replace("'", "''") & "'"
            End If

            If Not g_oTSQL.ExecuteWithRs(IIf(InTarget, TSQL.Server.Target, TSQL.Server.Source), _
                strSQL, sErr, rs) Then

                Throw New Exception(sErr)

            End If

            While rs.Read()

                listPrimaryKeyNames.Add(rs(0))

            End While

            ' As in ColumnUsedInIndex, an empty array comes back when the column is in no primary
            ' key.
            PrimaryKeyNames = listPrimaryKeyNames.ToArray()

            Return listPrimaryKeyNames.Count <> 0

        Finally

            If Not rs Is Nothing AndAlso rs.IsClosed = False Then

                rs.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Will determine if a given column is used in a unique constraint
    ''' (case-insensitive at this point) and return the index name if it is (by ref)
    ''' </summary>
    ''' <param name="InTarget"></param>
    ''' <param name="TableName"></param>
    ''' <param name="Schema"></param>
    ''' <param name="ColumnName"></param>
    ''' <param name="UniqueKeyNames"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ColumnUsedInUniqueConstraint(ByVal InTarget As Boolean, ByVal TableName As String, ByVal Schema As String, ByVal ColumnName As String, ByRef UniqueKeyNames() As String) As Boolean

        Dim rs As SqlDataReader = Nothing

        Try

            Dim sErr As String = String.Empty
            Dim listUniqueKeyNames As New List(Of String)
            Dim strSQL As String

            'sql 2005
            If IIf(InTarget, mvarServerTargetMajorVersion, mvarServerSourceMajorVersion) >= 9 Then
                strSQL = "select si.[name] from sys.indexes si " & _
                        "join sys.index_columns sic on sic.[object_id]=si.[object_id] " & _
                            "and sic.index_id=si.index_id " & _
                        "join sys.columns sc on sc.column_id=sic.column_id " & _
                        "and sic.[object_id]=sc.[object_id] " & _
                        "where si.is_unique_constraint=1 " & _
                        "and si.[object_id]=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')" & _
                        "and sc.[name]='" & ColumnName.Replace("'", "''") & "'"
            Else
                ' Constraint objects are matched to sysindexes by name only, and xtype 'UQ' picks
                ' unique constraints.
                strSQL = "select si.name " & _
                    "from sysindexes si " & _
                    "join sysindexkeys sk " & _
                        "on sk.id=si.id and si.indid=sk.indid " & _
                    "join syscolumns sc " & _
                        "on sc.colid=sk.colid and sc.id=sk.id " & _
                    "join sysobjects so " & _
                        "on so.name=si.name " & _
                    "where so.xtype='UQ'" & _
                        "and si.id=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')" & _
                        "and sc.[name]='" & ColumnName.Replace("'", "''") & "'"
            End If

            If Not g_oTSQL.ExecuteWithRs(IIf(InTarget, TSQL.Server.Target, TSQL.Server.Source), _
                strSQL, sErr, rs) Then

                Throw New Exception(sErr)

            End If

            While rs.Read()

                'could be more than one (index and unique constraint for example)
                listUniqueKeyNames.Add(rs(0))

            End While

            ' An empty array, not Nothing, comes back when nothing matches.
            UniqueKeyNames = listUniqueKeyNames.ToArray()

            Return listUniqueKeyNames.Count <> 0

        Finally

            If Not rs Is Nothing AndAlso rs.IsClosed = False Then

                rs.Close()

            End If
        End Try

    End Function

#End Region

#Region " Friend functions used to generate SQL or rename objects "


    ''' <summary>
    ''' Will rename a key or constraint with the given old and new names
    ''' </summary>
    ''' <param name="OldName_NewName">The old and new names</param>
    ''' <param name="sErr">Any error generated on failure</param>
    ''' <returns>True or false for success and failure</returns>
    ''' <remarks>No homologous scripting functionality at this point. So, actions
    ''' are taken immediately</remarks>
    Public Function RenameKey(ByVal OldName_NewName As String, ByRef sErr As String) As Boolean

        Try

            Dim iPos As Short
            Dim strNewName, strOldName As String
            Dim strOwner, strCONSTRAINT, strSQL As String

            strOwner = String.Empty
            strCONSTRAINT = String.Empty

            ' If "<SourceName>" is absent, iPos is 0 and Mid gets a negative length and throws, so
            ' the Catch returns False with that message.
            iPos = InStr(1, OldName_NewName, "<SourceName>")
            ' OldName_NewName must start with "<TargetName>" and contain "<SourceName>", and the
            ' old name is everything between the two tags. For
            ' "<TargetName>dbo.PK_A<SourceName>[PK_B]", iPos is 21 and the old name is the 8
            ' characters "dbo.PK_A".
            strOldName = Mid(OldName_NewName, Len("<TargetName>") + 1, iPos - (1 + Len("<TargetName>")))
            GlobalsAndUtilsModule.SeperateOwnerNameFromString(strOldName, strOwner, strCONSTRAINT)
            ' The old name is rebuilt as "owner"."constraint" so the owner and constraint parts
            ' are delimited as separate identifiers for OBJECT_ID and sp_rename.
            strOldName = """" & strOwner & """.""" & strCONSTRAINT & """"
            ' This skips the tag plus one more character, and the next line drops the last
            ' character, so the new name is expected to be wrapped in one character on each side:
            ' "[PK_B]" above yields "PK_B".
            strNewName = Mid(OldName_NewName, (iPos + Len("<SourceName>")) + 1)
            strNewName = Left(strNewName, Len(strNewName) - 1)
            ' The rename runs only when the old name resolves to a constraint. ISNULL(...,0) turns
            ' a missing object into id 0, so the guard is false and the batch does nothing, yet it
            ' still succeeds and the method returns True.
            strSQL = "IF OBJECTPROPERTY(ISNULL(OBJECT_ID('" & EscapeQuotes(strOldName) & "'),0),'IsConstraint')=1" & vbCrLf
            strSQL = strSQL & "EXEC sp_rename @objname = '" & EscapeQuotes(strOldName) & "', @newname = '" & EscapeQuotes(strNewName) & "', @objtype = 'OBJECT'"
            'If not successful then exit and relay error obtained by ref, Else record success
            If Not g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strSQL, sErr) Then

                Throw New Exception(sErr)

            Else

                ' This is captured only after the target accepted the batch, so the script log
                ' never holds a rename that failed to execute.
                CaptureSQL("Renaming constraint " & strOldName & " to " & strNewName, strSQL, True)
                Return True

            End If
        Catch ex As Exception

            sErr = ex.Message
            Return False

        Finally

            ' This runs on success and on failure alike, after the rename executed or threw.
            ResetSetOptions()

        End Try

    End Function

    ''' <summary>
    ''' Single quotes are doubled so a value can sit inside a T-SQL '...' literal, e.g. a'b becomes
    ''' a''b. Nothing is returned as Nothing, which string concatenation then treats as empty.
    ''' </summary>
    Private Shared Function EscapeQuotes(ByVal Value As String) As String

        If Value Is Nothing Then
            Return Value
        End If

        Return Value.Replace("'", "''")

    End Function

    Public Function UpdateExtProp(ByVal sExtProp As String, ByRef sError As String, ByVal ObjectLevel As ExtPropLevel, ByVal SQLObjectExtProps As CompareDatabases.ExtendedPropertySQLObject) As Boolean

        'we only drop and add. Since we are not capuring the value in the first place
        'the value becomes irrelevent (and in any case cannot be done in DB views
        'currently
        Try
            ' The drop is always executed immediately, never scripted, since no SQLtoExecute is
            ' passed. An absent property is skipped by the exists guard, so AddExtProp still runs.
            ' If the drop fails, AddExtProp is not called and sError holds the drop error.
            If DropExtProp(sExtProp, sError, ObjectLevel, SQLObjectExtProps) Then

                Return AddExtProp(sExtProp, sError, ObjectLevel, SQLObjectExtProps)

            Else

                Return False

            End If

        Catch ex As Exception

            sError = ex.Message
            Return False

        End Try

    End Function

    Public Function DropExtProp(ByVal sExtProp As String, _
    ByRef sError As String, ByVal ObjectLevel As ExtPropLevel, ByVal SQLObjectExtProps As CompareDatabases.ExtendedPropertySQLObject, _
    Optional ByRef SQLtoExecute As Object = Nothing) As Boolean

        Try

            Dim strSQL As String
            Dim strComment2 As String
            Dim strPropName As String
            Dim strColumnName As String
            Dim strIndexName As String
            Dim strConstraintName As String
            Dim strObjectType As String
            Dim strObjectName As String
            Dim strOwnerName As String

            strPropName = String.Empty
            strOwnerName = String.Empty
            strObjectName = String.Empty
            strObjectType = String.Empty
            strColumnName = String.Empty
            strIndexName = String.Empty
            strConstraintName = String.Empty
            strComment2 = String.Empty

            SepExtPropParams(sExtProp, strPropName, strOwnerName, strObjectName, strObjectType, strColumnName, _
                    strIndexName, strConstraintName, ObjectLevel, SQLObjectExtProps)

            ' On a version 8 target the level0 type argument is forced to USER, the level0 type
            ' SQL Server 2000 uses. Other versions keep what SepExtPropParams supplied.
            If g_oCompareDBs.ServerTargetMajorVersion = 8 Then

                strOwnerName = "USER"

            End If

            Dim qPropName As String = EscapeQuotes(strPropName)
            Dim qOwnerName As String = EscapeQuotes(strOwnerName)
            Dim qObjectName As String = EscapeQuotes(strObjectName)
            Dim qObjectType As String = EscapeQuotes(strObjectType)
            Dim qColumnName As String = EscapeQuotes(strColumnName)
            Dim qIndexName As String = EscapeQuotes(strIndexName)
            Dim qConstraintName As String = EscapeQuotes(strConstraintName)

            'Set the SQL for the task 
            strSQL = Nothing

            Select Case ObjectLevel

                Case ExtPropLevel.level0
                    ' The exists test makes the drop a no-op when the property is absent, since
                    ' sp_dropextendedproperty raises an error for a missing property.
                    strSQL = strSQL & "if exists(select * from ::fn_listextendedproperty(N'" & qPropName & "',null,null,null,null,null,null))" & vbCrLf
                    strSQL = strSQL & "exec sp_dropextendedproperty N'" & qPropName & "',null,null,null,null,null,null"
                    strComment2 = "Dropping extended property " & strPropName

                Case ExtPropLevel.level1

                    ' A user-defined data type on a version 8 target carries its property at
                    ' level0 type TYPE, named by strColumnName.
                    If SQLObjectExtProps = CompareDatabases.ExtendedPropertySQLObject.exUDDT And g_oCompareDBs.ServerTargetMajorVersion = 8 Then

                        strSQL = strSQL & "if exists(select * from ::fn_listextendedproperty(N'" & qPropName & "','TYPE',N'" & qColumnName & "',null,null,null,null))" & vbCrLf
                        strSQL = strSQL & "exec sp_dropextendedproperty N'" & qPropName & "','TYPE',N'" & qColumnName & "'"
                        strComment2 = "Dropping extended property [TYPE].[" & strColumnName & "].[" & strPropName & "]"

                    Else

                        ' The argument order is property name, then level0 type and name, level1
                        ' type and name, level2 type and name. Here strOwnerName fills level0
                        ' type, strObjectName level0 name, strObjectType level1 type and
                        ' strColumnName level1 name.
                        strSQL = strSQL & "if exists(select * from ::fn_listextendedproperty(N'" & qPropName & "','" & qOwnerName & "',N'" & qObjectName & "','" & qObjectType & "',N'" & qColumnName & "',null,null))" & vbCrLf
                        strSQL = strSQL & "exec sp_dropextendedproperty N'" & qPropName & "','" & qOwnerName & "',N'" & qObjectName & "','" & qObjectType & "',N'" & qColumnName & "'"
                        strComment2 = "Dropping extended property [" & strOwnerName & "].[" & strObjectName & "].[" & strObjectType & "].[" & strColumnName & "].[" & strPropName & "]"

                    End If

                Case ExtPropLevel.level2

                    strSQL = strSQL & "if exists(select * from ::fn_listextendedproperty(N'" & qPropName & "','" & qOwnerName & "',N'" & qObjectName & "','" & qObjectType & "',N'" & qColumnName & "','" & qIndexName & "',N'" & qConstraintName & "'))" & vbCrLf
                    strSQL = strSQL & "exec sp_dropextendedproperty N'" & qPropName & "','" & qOwnerName & "',N'" & qObjectName & "','" & qObjectType & "',N'" & qColumnName & "','" & qIndexName & "',N'" & qConstraintName & "'"
                    strComment2 = "Dropping extended property [" & strOwnerName & "].[" & strObjectName & "].[" & strObjectType & "].[" & strColumnName & "].[" & strIndexName & "].[" & strConstraintName & "].[" & strPropName & "]"

            End Select

            'Execute the SQL if it is not to be returned, Else just return it

            If IsNothing(SQLtoExecute) Then

                ' Success is judged only by sError being empty after the call.
                g_oTSQL.ExecuteNoRs(TSQL.Server.Target, strSQL, sError)

                If Len(sError) Then

                    Return False

                End If

                CaptureSQL(strComment2, strSQL, True)

            Else

                SQLtoExecute = strSQL

            End If

            Return True

        Catch ex As Exception

            sError = ex.Message
            Return False

        Finally
            ResetSetOptions()

        End Try

    End Function

#End Region

End Class
