' Copies one extended property from the source database to the target. AddExtProp first has
' SepExtPropParams split the bracketed path into the name and level parts that
' sp_addextendedproperty takes. It then reads the property twice from the source through
' g_oCompareDBs.GetSQLForExtendedProperties and g_oTSQL.ExecuteWithRs: first for its base type,
' then for its value converted to suit that type. From these it builds a guarded add script, runs
' it on the target, and records it with CaptureSQL. The remaining members are thin wrappers that
' pass column and permission work on to other routines chosen by argument list.
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common


Partial Friend Class AddDropOrChange

#Region " Class level variables "

#End Region

    ''' <summary>Runs the SQL to add the specified extended property to the target</summary>
    ''' <param name="sExtProp">Full bracket-delimited path of the extended property 
    '''   e.g. [dbo].[MyTable].[propertyname]</param>
    Public Function AddExtProp(ByVal sExtProp As String, ByRef sError As String, ByVal ObjectLevel As ExtPropLevel, ByVal SQLObjectExtProps As CompareDatabases.ExtendedPropertySQLObject) As Boolean
        ' Starts as Nothing so the Finally block can tell whether a reader was ever opened; the
        ' same variable holds the reader for both source queries.
        Dim dr As SQLDataReader = Nothing
        Dim sSQL As String
        Dim sSelect As String
        Dim sProperty_Name As String
        Dim sLevel0_Object_Type As String
        Dim sLevel0_Object_Name As String
        Dim sLevel1_Object_Type As String
        Dim sLevel1_Object_Name As String
        Dim sLevel2_Object_Type As String
        Dim sLevel2_Object_Name As String
        Dim sObjectWhere As String
        Dim sBaseType As String
        Dim sCommandText As String
        Dim iLen As Integer
        Dim sOriginalValue As String
        Dim sDeclarations As String
        Dim sDesc As String
        Dim oSQLFuncs As SQL_Functions

        ' Every failure, whether a reported execution error or an exception, ends in a False
        ' return with the message in sError, and the Finally block runs on every exit.
        Try

            ' initialise
            sProperty_Name = String.Empty
            ' Level parts that SepExtPropParams does not fill for the given level stay empty
            ' strings rather than Nothing, so the string concatenations below never meet a null.
            sLevel0_Object_Type = String.Empty
            sLevel0_Object_Name = String.Empty
            sLevel1_Object_Type = String.Empty
            sLevel1_Object_Name = String.Empty
            sLevel2_Object_Type = String.Empty
            sLevel2_Object_Name = String.Empty
            oSQLFuncs = New SQL_Functions
            sSQL = String.Empty
            sSelect = String.Empty
            sOriginalValue = String.Empty
            sDeclarations = String.Empty
            sDesc = String.Empty

            ' split the extended property passed in into
            ' its constituent parts
            SepExtPropParams(sExtProp, sProperty_Name, sLevel0_Object_Type, _
                sLevel0_Object_Name, sLevel1_Object_Type, sLevel1_Object_Name, _
                sLevel2_Object_Type, sLevel2_Object_Name, ObjectLevel, SQLObjectExtProps)

            ' get the value in the extended property in the source
            sCommandText = "[BaseType]"
            ' The filter narrows by property name, and at level1 and level2 also by schema and
            ' object, and at level2 by child name and type. The parts already have their quotes
            ' doubled by SepExtPropParams, so they can sit inside these quoted literals.
            sObjectWhere = " where property_name='" & sProperty_Name & "'"
            If ObjectLevel = ExtPropLevel.level1 Or ObjectLevel = ExtPropLevel.level2 Then
                sObjectWhere = sObjectWhere & " and schema_name='" & sLevel0_Object_Name & "' and [object_name]='" & sLevel1_Object_Name & "'"
            End If
            If ObjectLevel = ExtPropLevel.level2 Then
                sObjectWhere = sObjectWhere & " and child_name='" & sLevel2_Object_Name & "' and child_type='" & sLevel2_Object_Type & "'"
            End If
            ' First pass asks only for the [BaseType] column; sSelect comes back by reference as
            ' the full query to run. CType converts the level enum to CompareExtPropLevel by its
            ' underlying value.
            g_oCompareDBs.GetSQLForExtendedProperties(True, sSelect, sSQL, SQLObjectExtProps, CType(ObjectLevel, CompareDatabases.CompareExtPropLevel), sCommandText, sObjectWhere)
            ' execute the TSQL and retrieve a single row
            If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSelect, sError, dr) Then
                Return False
            End If
            ' The Read result is not checked; if no row comes back, reading the BaseType column
            ' throws and the Catch turns that into a False return.
            dr.Read()
            ' get the datatype out so we can set the correct syntax (or work out if we need to use sql_variant_property

            If IsDBNull(dr("BaseType")) Then
                sBaseType = String.Empty
            Else
                sBaseType = CStr(dr("BaseType"))
            End If
            dr.Close()
            ' A null base type means the source property has no value, so sOriginalValue stays
            ' empty and the add script passes null instead of @value.
            If sBaseType = String.Empty Then
                sOriginalValue = sBaseType
            Else
                ' get the value to be added to the target
                ' build up a select statement to get the value of the extended property in the source
                sCommandText = "value = "
                ' Picks a conversion so the value can be read back as text or bytes. For example,
                ' a datetime becomes an ISO 8601 string through style 126, numerics become
                ' varchar(8000), and unicode text becomes nvarchar(4000). Any other type raises an
                ' error that the Catch returns as sError.
                Select Case sBaseType
                    Case "datetime", "smalldatetime"
                        ' convert to ISO string to get a consistent format to avoid 'Cannot create a row of size nnnn which is greater than the allowable maximum row size of 8060'
                        sCommandText = sCommandText & "convert(varchar,property_value,126)"
                    Case "smallint", "int", "money", "smallmoney", "float", "real", "decimal", "numeric", "bigint", _
                    "tinyint", "bit", "varchar", "char", "uniqueidentifier"
                        sCommandText = sCommandText & "convert(varchar(8000),property_value)"
                    Case "nvarchar", "nchar"
                        sCommandText = sCommandText & "convert(nvarchar(4000),property_value)"
                    Case "varbinary", "binary"
                        sCommandText = sCommandText & "convert(varbinary(8000),property_value)"
                    Case Else
                        Err.Raise(vbObjectError + 1001, "AddDropOrChange:AddExtProp", "Unknown data type to handle when adding extended property.")
                End Select

                ' get the precision and scale regardless of the data type - just use whatever is appropriate
                sCommandText = sCommandText & ",[Precision] = sql_variant_property(property_value,'Precision')"
                sCommandText = sCommandText & ",Scale = sql_variant_property(property_value,'Scale')"

                ' execute the TSQL and retrieve a single row
                g_oCompareDBs.GetSQLForExtendedProperties(True, sSelect, sSQL, SQLObjectExtProps, CType(ObjectLevel, CompareDatabases.CompareExtPropLevel), sCommandText, sObjectWhere)
                If Not g_oTSQL.ExecuteWithRs(TSQL.Server.Source, sSelect, sError, dr) Then
                    Return False
                End If
                dr.Read()
                ' The variable is declared with the source base type so the target receives the
                ' same sql_variant type that the source holds.
                sDeclarations = "declare @value " & sBaseType
                Select Case sBaseType
                    ' Text-like values become quoted literals. iLen is taken before quotes are
                    ' doubled, so for an nchar value O'Brien iLen is 7, the literal becomes
                    ' N'O''Brien' and the declaration becomes nchar(7).
                    Case "datetime", "smalldatetime", "nvarchar", "nchar", "varchar", "char", "uniqueidentifier"
                        sOriginalValue = CStr(dr("value"))
                        iLen = Len(sOriginalValue)
                        If InStr(1, sOriginalValue, "'") Then
                            sOriginalValue = Replace(sOriginalValue, "'", "''")
                        End If
                        sOriginalValue = "'" & sOriginalValue & "'"
                        If sBaseType = "nchar" Or sBaseType = "nvarchar" Then
                            sOriginalValue = "N" & sOriginalValue
                        End If
                        ' Runs on the complete literal, after quoting and the N prefix have been
                        ' added.
                        sOriginalValue = ReplaceNonDisplayableChars(sOriginalValue)
                        Select Case sBaseType
                            Case "nvarchar"
                                sDeclarations = sDeclarations & "(4000)"
                            Case "varchar"
                                sDeclarations = sDeclarations & "(8000)"
                            Case "nchar", "char"
                                sDeclarations = sDeclarations & "(" & CStr(iLen) & ")"
                        End Select

                    ' The declaration takes its size from the source value. For example, precision
                    ' 10 and scale 2 give declare @value decimal(10,2).
                    Case "decimal", "numeric"
                        sOriginalValue = CStr(dr("value"))
                        sDeclarations = sDeclarations & "(" & dr("Precision").ToString & "," & _
                            dr("Scale").ToString & ")"
                    ' These values are inserted unquoted, using the text produced by the convert
                    ' to varchar(8000).
                    Case "float", "real", "decimal", "money", "smallmoney", "bigint", "int", "smallint", "tinyint", "bit"
                        sOriginalValue = dr("value").ToString
                    Case "varbinary", "binary"
                        ' binary is declared with the actual byte count of the value, while
                        ' varbinary always uses 8000.
                        sOriginalValue = BinaryToHex(dr("value"))
                        If sBaseType = "varbinary" Then
                            sDeclarations = sDeclarations & "(8000)"
                        Else
                            sDeclarations = sDeclarations & "(" & CStr(dr.GetSqlBinary(dr.GetOrdinal("value")).Length) & ")"
                        End If
                    Case Else
                        Err.Raise(vbObjectError + 1001, "AddDropOrChange:AddExtProp", "Unknown data type to handle when adding extended property.")
                End Select

                ' finish off the TSQL statement adding the specified value to a variable for use in the add function
                sDeclarations = sDeclarations & vbNewLine & "set @value=" & sOriginalValue & vbNewLine
                ' The reader is closed here because the Finally block only closes a reader that is
                ' still open.
                dr.Close()
            End If

            ' build up the TSQL to run on the target
            If g_oCompareDBs.ServerTargetMajorVersion = 8 Then
                ' For a target whose major version is 8, the level0 type SCHEMA set by
                ' SepExtPropParams is replaced with USER. That type is only used by the level1
                ' non-type branch and the level2 branch.
                sLevel0_Object_Type = "USER"
            End If
            ' Each branch wraps the add in if not exists over fn_listextendedproperty with the
            ' same arguments, so the script does nothing when the target already has the property.
            Select Case ObjectLevel

                Case ExtPropLevel.level0
                    ' if statement to test whether it is already there
                    sSQL = "if not exists(select * from ::fn_listextendedproperty(N'" & sProperty_Name & "',null,null,null,null,null,null))" & _
                        vbNewLine & "begin" & vbNewLine
                    ' With no value, the property is added with a null value and no declare or set
                    ' lines.
                    If sOriginalValue = String.Empty Then
                        sSQL = sSQL & "exec sp_addextendedproperty N'" & sProperty_Name & "',null,null,null,null,null,null,null"
                    Else
                        sSQL = sSQL & sDeclarations & "exec sp_addextendedproperty N'" & sProperty_Name & "',@value,null,null,null,null,null,null"
                    End If
                    sSQL = sSQL & vbNewLine & "end"
                    sDesc = "Adding extended property " & sProperty_Name

                ' When the object is a user-defined data type and the target major version is 8,
                ' the type is addressed as 'TYPE' plus its name at the first level, with no schema
                ' pair. Every other level1 object uses schema, then object type and name.
                Case ExtPropLevel.level1
                    ' are we adding this to a UDDT?
                    If SQLObjectExtProps = CompareDatabases.ExtendedPropertySQLObject.exUDDT And g_oCompareDBs.ServerTargetMajorVersion = 8 Then
                        ' if statement to test whether it is already there
                        sSQL = "if not exists(select * from ::fn_listextendedproperty(N'" & sProperty_Name & "','TYPE',N'" & sLevel1_Object_Name & _
                            "',null,null,null,null))" & vbNewLine & "begin" & vbNewLine
                        If sOriginalValue = String.Empty Then
                            sSQL = sSQL & "exec sp_addextendedproperty N'" & sProperty_Name & "',null,'TYPE',N'" & sLevel1_Object_Name & "'"
                        Else
                            sSQL = sSQL & sDeclarations & "exec sp_addextendedproperty N'" & sProperty_Name & "',@value,'TYPE',N'" & sLevel1_Object_Name & "'"
                        End If
                        sDesc = "Adding extended property [TYPE].[" & sLevel1_Object_Name & "].[" & sProperty_Name & "]"
                    Else
                        ' if statement to test whether it is already there
                        sSQL = "if not exists(select * from ::fn_listextendedproperty(N'" & sProperty_Name & "','" & sLevel0_Object_Type & "',N'" & sLevel0_Object_Name & "','" & _
                            sLevel1_Object_Type & "',N'" & sLevel1_Object_Name & "',null,null))" & vbNewLine & "begin" & vbNewLine
                        If sOriginalValue = String.Empty Then
                            sSQL = sSQL & "exec sp_addextendedproperty N'" & sProperty_Name & "',null,'" & sLevel0_Object_Type & "',N'" & sLevel0_Object_Name & "','" & sLevel1_Object_Type & "',N'" & sLevel1_Object_Name & "'"
                        Else
                            sSQL = sSQL & sDeclarations & "exec sp_addextendedproperty N'" & sProperty_Name & "',@value,'" & sLevel0_Object_Type & "',N'" & sLevel0_Object_Name & "','" & sLevel1_Object_Type & "',N'" & sLevel1_Object_Name & "'"
                        End If
                        sDesc = "Adding extended property [" & sLevel0_Object_Type & "].[" & sLevel0_Object_Name & "].[" & sLevel1_Object_Type & "].[" & sLevel1_Object_Name & "].[" & sProperty_Name & "]"
                    End If
                    sSQL = sSQL & vbNewLine & "end"

                ' Level2 passes all three type and name pairs: schema, parent object, then the
                ' child type and name taken from the path.
                Case ExtPropLevel.level2
                    ' if statement to test whether it is already there
                    sSQL = "if not exists(select * from ::fn_listextendedproperty(N'" & sProperty_Name & "','" & sLevel0_Object_Type & "',N'" & sLevel0_Object_Name & "','" & _
                        sLevel1_Object_Type & "',N'" & sLevel1_Object_Name & "','" & _
                        sLevel2_Object_Type & "',N'" & sLevel2_Object_Name & _
                        "'))" & vbNewLine & "begin" & vbNewLine
                    If sOriginalValue = String.Empty Then
                        sSQL = sSQL & "exec sp_addextendedproperty N'" & sProperty_Name & "',null,'" & sLevel0_Object_Type & "',N'" & sLevel0_Object_Name & "','" & sLevel1_Object_Type & "',N'" & sLevel1_Object_Name & "','" & sLevel2_Object_Type & "',N'" & sLevel2_Object_Name & "'"
                    Else
                        sSQL = sSQL & sDeclarations & "exec sp_addextendedproperty N'" & sProperty_Name & "',@value,'" & sLevel0_Object_Type & "',N'" & sLevel0_Object_Name & "','" & sLevel1_Object_Type & "',N'" & sLevel1_Object_Name & "','" & sLevel2_Object_Type & "',N'" & sLevel2_Object_Name & "'"
                    End If
                    sSQL = sSQL & vbNewLine & "end"
                    ' The description repeats the bracketed path with each type before its name,
                    ' ending with the property name.
                    sDesc = "Adding extended property [" & sLevel0_Object_Type & "].[" & sLevel0_Object_Name & "].[" & sLevel1_Object_Type & "].[" & sLevel1_Object_Name & "].[" & sLevel2_Object_Type & "].[" & sLevel2_Object_Name & "].[" & sProperty_Name & "]"

            End Select

            ' CaptureSQL is only called when the script succeeded on the target.
            If g_oTSQL.ExecuteNoRs(CompAndSyncAPI.TSQL.Server.Target, sSQL, sError) Then
                CaptureSQL(sDesc, sSQL, True)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            sError = ex.Message
            Return False
        Finally
            ' A reader can still be open here if an exception happened between opening it and the
            ' explicit Close calls above.
            If dr IsNot Nothing AndAlso dr.IsClosed = False Then
                dr.Close()
            End If
            ' Called on every exit path, including early returns and exceptions.
            ResetSetOptions()
        End Try

    End Function

    ''' <summary>Parses a full extended property path</summary>
    ''' <param name="ExtProp">On entry, the full path includes
    ''' [dbo].[MyTable].[propertyname]
    ''' When found, replaces any quotes with double quotes</param>
    Private Sub SepExtPropParams(ByVal ExtProp As String, ByRef property_name As String, _
            ByRef level0_object_type As String, ByRef level0_object_name As String, _
            ByRef level1_object_type As String, ByRef level1_object_name As String, _
            ByRef level2_object_type As String, ByRef level2_object_name As String, _
            ByVal ObjectLevel As ExtPropLevel, _
            ByVal SQLObjectExtProps As CompareDatabases.ExtendedPropertySQLObject)

        ' check for any quotes in the property name and replace each quote with 2 quotes
        ' this is because we use quotes to wrap string literals
        ExtProp = ExtProp.Replace("'", "''")
        ' separate the path by the delimiters
        Dim sExtProp() As String = Split(ExtProp, "].[", , CompareMethod.Binary)
        ' After quotes are doubled, splitting on "].[" leaves a stray "[" on the first element and
        ' a stray "]" on the last. For example, [dbo].[MyTable].[prop] splits into "[dbo",
        ' "MyTable" and "prop]".
        Dim sExtPropPart As String

        ' remove the first and last square bracket
        sExtPropPart = sExtProp(LBound(sExtProp))
        ' Mid from position 2 drops the leading bracket. For a one-part level0 path such as
        ' [prop], the first and last element are the same, so both trims apply to it and leave
        ' prop.
        sExtPropPart = Mid(sExtPropPart, 2)
        sExtProp(LBound(sExtProp)) = sExtPropPart
        sExtPropPart = sExtProp(UBound(sExtProp))
        ' Drops the trailing bracket. The property name is then always the last element, whatever
        ' the level.
        sExtPropPart = Mid(sExtPropPart, 1, Len(sExtPropPart) - 1)
        sExtProp(UBound(sExtProp)) = sExtPropPart

        ' now go through the params to put them into the correct variable
        property_name = sExtProp(UBound(sExtProp))
        ' are we dealing with level0?
        Select Case ObjectLevel
            ' Level0 needs only the property name; the level fields keep the empty values the
            ' caller passed in.
            Case ExtPropLevel.level0
                ' nothing else to do
            Case Else
                ' For level1 and level2 the path is read as schema, object and property. At level2
                ' it is read as [schema].[object].[child].[childtype].[property], with the child
                ' name in the third element and the child type in the fourth.
                level0_object_type = "SCHEMA"
                ' next param is level0_object_name
                level0_object_name = sExtProp(0)
                ' level1_object_type based on SQLObjectExtProps
                Select Case SQLObjectExtProps
                    ' Maps the object kind to the level1 type keyword. A kind not listed here
                    ' leaves level1_object_type as it came in.
                    Case CompareDatabases.ExtendedPropertySQLObject.exDEFAULT
                        level1_object_type = "DEFAULT"
                    Case CompareDatabases.ExtendedPropertySQLObject.exFUNCTION
                        level1_object_type = "FUNCTION"
                    Case CompareDatabases.ExtendedPropertySQLObject.exAGGREGATE
                        level1_object_type = "AGGREGATE"
                    Case CompareDatabases.ExtendedPropertySQLObject.exPROCEDURE
                        level1_object_type = "PROCEDURE"
                    Case CompareDatabases.ExtendedPropertySQLObject.exRULE
                        level1_object_type = "RULE"
                    Case CompareDatabases.ExtendedPropertySQLObject.exTABLE
                        level1_object_type = "TABLE"
                    Case CompareDatabases.ExtendedPropertySQLObject.exUDDT
                        level1_object_type = "TYPE"
                    Case CompareDatabases.ExtendedPropertySQLObject.exVIEW
                        level1_object_type = "VIEW"
                    Case CompareDatabases.ExtendedPropertySQLObject.exSEQUENCE
                        level1_object_type = "SEQUENCE"
                End Select
                ' level1_object_name
                level1_object_name = sExtProp(1)
                ' if necessary, get next params that relate to level2 objects
                If ObjectLevel <> ExtPropLevel.level1 Then
                    ' level2_object_name
                    level2_object_name = sExtProp(2)
                    ' level2_object_type
                    level2_object_type = sExtProp(3)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Passes ErrMsg by reference to GetColumnList, so any error text set there reaches the caller.
    ''' </summary>
    Private Function GetColumns(ByVal RunOnServer As TSQL.Server, ByVal Schema As String, ByVal ObjectName As String, ByRef ErrMsg As String) As List(Of String)
        Return g_oCompareDBs.GetColumnList(RunOnServer, Schema, ObjectName, ErrMsg)
    End Function

    ''' <summary>
    ''' The overload taking only an owner name forwards to the 2005 routine, and the error text
    ''' comes back through sErr.
    ''' </summary>
    Friend Function UpdatePermissions(ByVal ObjectOwnerName As String, ByRef sErr As String) As Boolean
        Return UpdatePermissions2005(ObjectOwnerName, sErr)
    End Function

    ''' <summary>
    ''' The overload that also takes an object type forwards to the 2000 routine, so callers choose
    ''' the routine by which arguments they pass.
    ''' </summary>
    Friend Function UpdatePermissions(ByVal ObjectType As CompareDatabases.ObjectWithPermissions, ByVal ObjectOwnerName As String, ByRef sErr As String) As Boolean
        Return UpdatePermissions2000(ObjectType, ObjectOwnerName, sErr)
    End Function

End Class
