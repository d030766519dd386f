Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync
Imports Jalvaria.DBGhost.Features

Partial Friend Class AddDropOrChange

    Private WithEvents BCPExec As TSQL

#Region " Friend Methods "

    Private Sub AddKeyToAidDataInsert(ByVal Schema As String, ByVal TableName As String, ByRef dicKeyColumns As List(Of String))
        Dim bAllColumnsExist As Boolean = True
        Dim strKeyName As String = String.Empty
        Dim lstSourceKeyCols As List(Of String) = Me.GetKeyColListFromSource(Schema, TableName, True)
        ' With no source key columns, no key or index is added.
        If lstSourceKeyCols.Count <> 0 Then

            ' Try to find a unique index that contains all of the same columns
            Dim oValue As IndexProperties
            For Each oValue In g_oCompareDBs.GetTableViewIndexMetaData(TSQL.Server.Source, Schema, TableName, True, True).Values
                ' Reset for each index, since the previous index may have cleared it.
                bAllColumnsExist = True
                Dim strKeyColumn As String
                For Each strKeyColumn In lstSourceKeyCols
                    If Not oValue.column_list.Contains(strKeyColumn) Then
                        bAllColumnsExist = False
                        Exit For
                    End If
                Next

                ' Attempt to add the key, exit the loop if successful.
                If bAllColumnsExist Then
                    If Me.AddKey("[" & oValue.schema & "].[" & oValue.table_view_name & "].[" & oValue.name & "]", strKeyName) Then
                        ' Clearing the flag after a successful add keeps the non-unique index
                        ' pass below from running.
                        bAllColumnsExist = False
                        Exit For
                    End If
                End If
                ' No key was added for this index, so the non-unique index pass stays enabled.
                bAllColumnsExist = True
            Next

            ' Try to find any index (not neccessarily unique) that contains all of the same columns
            If bAllColumnsExist Then
                For Each oValue In g_oCompareDBs.GetTableViewIndexMetaData(TSQL.Server.Source, Schema, TableName, True, False).Values
                    bAllColumnsExist = True
                    Dim strKeyColumn As String
                    For Each strKeyColumn In lstSourceKeyCols
                        If Not oValue.column_list.Contains(strKeyColumn) Then
                            bAllColumnsExist = False
                            Exit For
                        End If
                    Next

                    ' Attempt to add the key, exit the loop if successful
                    If bAllColumnsExist Then
                        If Me.AddIndex(TSQL.Server.Source, "[" & oValue.schema & "].[" & oValue.table_view_name & "].[" & oValue.name & "]", strKeyName, False, "", False) Then
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        ' Reread the key columns so the caller sees any key or index just added; this also
        ' runs when the source had no key columns.
        dicKeyColumns = Me.GetKeyColListFromSource(Schema, TableName)
    End Sub

    ''' <summary>
    ''' Returns the schema of the named object
    ''' </summary>
    ''' <param name="Server">Source or Target</param>
    ''' <param name="ObjectName">Name of the object</param>
    ''' <param name="Database">Name of the database</param>
    ''' <returns>The schema on success, throws exception on error</returns>
    ''' <remarks>Does not include brackets.</remarks>
    Private Function GetObjectSchema(ByVal Server As TSQL.Server, ByVal ObjectName As String, ByVal Database As String) As String
        Dim dr As SqlDataReader = Nothing
        Dim schema As String = String.Empty
        Try
            Dim strError, strSQLCmd As String
            strError = String.Empty
            strSQLCmd = String.Empty

            If CInt(IIf(Server = TSQL.Server.Source, g_oTSQL.SourceServerVersion, g_oTSQL.TargetServerVersion)) <= 8 Then
                ' SQL 2000 and earlier
                strSQLCmd = "select user_name(uid) from [" & Replace(Database, "]", "]]") & "]..sysobjects where [name]='" & Replace(ObjectName, "'", "''") & "'"
            Else
                ' SQL 2005 and later
                strSQLCmd = "select schema_name([schema_id]) from [" & Replace(Database, "]", "]]") & "].sys.objects where [name]='" & Replace(ObjectName, "'", "''") & "'"
            End If

            If g_oTSQL.ExecuteWithRs(Server, strSQLCmd, strError, dr) Then
                ' No match leaves the schema empty rather than throwing; if several objects
                ' share the name, only the first row is used.
                If dr.HasRows Then
                    dr.Read()
                    schema = CStr(dr(0))
                End If
            Else
                Throw New Exception(strError)
            End If
        Finally
            ' The reader is Nothing if the query never returned one, and may already be
            ' closed.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try
        Return schema
    End Function

    ''' <summary>
    ''' Returns the name of the identity column on the
    ''' specified table
    ''' </summary>
    ''' <returns>Name of the identity column</returns>
    Private Function GetIdentityColumnName(ByVal schema As String, ByVal tblname As String, ByVal server As TSQL.Server) As String
        Dim dr As SqlDataReader = Nothing

        Try
            Dim strIdName As String = String.Empty
            Dim strError As String = String.Empty
            Dim strSql As String
            ' Both escapes are needed because the name sits inside brackets within a quoted
            ' literal passed to object_id.
            Dim strSafeSchema As String = Replace(Replace(schema, "]", "]]"), "'", "''")
            Dim strSafeTable As String = Replace(Replace(tblname, "]", "]]"), "'", "''")

            If CInt(IIf(server = TSQL.Server.Source, g_oTSQL.SourceServerVersion, g_oTSQL.TargetServerVersion)) <= 8 Then
                ' SQL 2000 and earlier
                strSql = "select name from syscolumns where columnproperty(object_id('[" & strSafeSchema & "].[" & strSafeTable & "]'),name,'IsIdentity')=1"
            Else
                ' SQL 2005 and later
                strSql = "select name from sys.columns where is_identity=1 and object_id=object_id('[" & strSafeSchema & "].[" & strSafeTable & "]')"
            End If

            If g_oTSQL.ExecuteWithRs(server, strSql, strError, dr) Then
                If dr.HasRows Then
                    dr.Read()
                    strIdName = CStr(dr(0))
                End If
                dr.Close()
            Else
                ' Execute returned an error
                Throw New Exception(strError)
            End If
            ' Empty string when the table has no identity column; only the first row is read.
            GetIdentityColumnName = strIdName
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

    End Function

#End Region
End Class
