' Builds a readable SQL script for one database object, taken from either the source or the target
' server, and separately saves lists of script summaries as XML files. GetObjectDefinition is the
' entry point. It removes outer brackets from the names and picks the server. It then sends the
' request down one of four paths: permissions only, the full object definition, full-text index
' statements, or a child object such as a column, index, key or check, which
' GetChildObjectDefinition hands to smaller helpers. Most of the SQL text comes from
' mvarCompareDatabases; some object types are instead read from global per-server collections
' keyed by object name. WriteOutOrderByXML works on its own: it writes hidden XML files into a
' temp folder and keeps that folder at no more than 300 files.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text


Partial Public Class CompAndSync

    ''' <summary>
    ''' An empty ChildObjectName selects a primary object; any other value selects a child of
    ''' ObjectOwner.ObjectName. PermissionsOnly is read only on the primary, non-user path.
    ''' RanOnServerName and RanOnDatabaseName are set at the end on every path that returns
    ''' normally, so callers can label the script with where it came from.
    ''' </summary>
    Public Function GetObjectDefinition(ByVal ObjectType As SqlObjectType, ByVal ObjectOwner As String, ByVal ObjectName As String, ByVal RunOnTarget As Boolean, ByRef RanOnServerName As String, ByRef RanOnDatabaseName As String, ByVal ChildObjectName As String, ByVal PermissionsOnly As Boolean) As String

        Dim IsCLR_Type As Boolean, IsNumericIdentity As Boolean
        Dim uType As TriggerProperties
        Dim colCachedDDLObjects As Collection
        Dim mvarServer As TSQL.Server
        Dim struct As SchemaProperties
        Dim ColumnsOutput As String
        Dim SBContract As ServiceBrokerGenericType
        Dim SComponent As ServiceBrokerGenericType
        Dim SBRoute As ServiceBrokerRoute
        Dim SBService As ServiceBrokerService
        Dim ObjectType2 As CompareDatabases.DatabaseObjectTypes
        Dim mvarPermissionClass As CompareDatabases.PermissionClass
        Dim ColProperties As String
        Dim SeparatorText, FullTextSQL As String
        Dim aXMLTrigger As TriggerProperties
        Dim tblItem As String
        Dim colTable As Collection

        ' The result starts empty. The full-text index path builds its output by appending to this
        ' value, and a branch that adds nothing returns an empty string.
        GetObjectDefinition = String.Empty
        colCachedDDLObjects = Nothing

        ' One leading "[" and one trailing "]" are removed, each checked on its own. So "[dbo]"
        ' becomes "dbo" and "[dbo" also becomes "dbo". Escaped "]]" inside the name is left as it
        ' is.
        If Microsoft.VisualBasic.Left(ObjectOwner, 1) = "[" Then ObjectOwner = Microsoft.VisualBasic.Mid(ObjectOwner, 2)
        If Microsoft.VisualBasic.Right(ObjectOwner, 1) = "]" Then ObjectOwner = Microsoft.VisualBasic.Mid(ObjectOwner, 1, Len(ObjectOwner) - 1)

        If Microsoft.VisualBasic.Left(ObjectName, 1) = "[" Then ObjectName = Microsoft.VisualBasic.Mid(ObjectName, 2)
        If Microsoft.VisualBasic.Right(ObjectName, 1) = "]" Then ObjectName = Microsoft.VisualBasic.Mid(ObjectName, 1, Len(ObjectName) - 1)

        ' The chosen server value is passed to almost every lookup below, so all parts of one
        ' script come from the same database.
        If RunOnTarget Then
            mvarServer = TSQL.Server.Target
        Else
            mvarServer = TSQL.Server.Source
        End If

        ' Users go straight to their permission list, whatever PermissionsOnly says.
        If Len(ChildObjectName) = 0 Then
            If ObjectType = SqlObjectType.SQLObjUser Then
                GetObjectDefinition = GetUserOrDBRolePermissions(ObjectName, RunOnTarget)
            Else
                'Is this object a primary object of CLR type?
                Select Case ObjectType
                    ' CLR detection runs only for functions, procedures and triggers. For every
                    ' other type IsCLR_Type keeps its default False, so the CLR branches below
                    ' cannot be taken.
                    Case SqlObjectType.SQLObjUserDefinedFunction : IsCLR_Type = mvarCompareDatabases.UDF_IsA_CLR_Type(ObjectOwner, ObjectName, mvarServer)
                    Case SqlObjectType.SQLObjStoredProcedure : IsCLR_Type = mvarCompareDatabases.SP_IsA_CLR_Type(ObjectOwner, ObjectName, mvarServer)
                    Case SqlObjectType.SQLObjTrigger : IsCLR_Type = mvarCompareDatabases.Trigger_IsA_CLR_Type(ObjectOwner, ObjectName, mvarServer)
                End Select

                If PermissionsOnly Then
                    ' ObjectType2 stays NotApplicable unless the type falls into the
                    ' object-or-column class and is one of the four types mapped in the inner
                    ' Select.
                    ObjectType2 = CompareDatabases.DatabaseObjectTypes.NotApplicable
                    Select Case ObjectType
                        Case SqlObjectType.SQLObjAssemblies
                            mvarPermissionClass = CompareDatabases.PermissionClass.ASSEMBLY
                        Case SqlObjectType.SQLObjAsymmetricKeys
                            mvarPermissionClass = CompareDatabases.PermissionClass.ASYMMETRIC_KEY
                        Case SqlObjectType.SQLObjCertificates
                            mvarPermissionClass = CompareDatabases.PermissionClass.CERTIFICATE
                        Case SqlObjectType.SQLObjFullTextCatalogs
                            mvarPermissionClass = CompareDatabases.PermissionClass.FULLTEXT_CATALOG
                        Case SqlObjectType.SQLObjSchema
                            mvarPermissionClass = CompareDatabases.PermissionClass.SCHEMA
                        Case SqlObjectType.SQLObjServiceBrokerContract
                            mvarPermissionClass = CompareDatabases.PermissionClass.SERVICE_CONTRACT
                        Case SqlObjectType.SQLObjServiceBrokerMessageType
                            mvarPermissionClass = CompareDatabases.PermissionClass.MESSAGE_TYPE
                        Case SqlObjectType.SQLObjServiceBrokerRemoteServiceBinding
                            mvarPermissionClass = CompareDatabases.PermissionClass.REMOTE_SERVICE_BINDING
                        Case SqlObjectType.SQLObjServiceBrokerRoute
                            mvarPermissionClass = CompareDatabases.PermissionClass.ROUTE
                        Case SqlObjectType.SQLObjServiceBrokerService
                            mvarPermissionClass = CompareDatabases.PermissionClass.SERVICE
                        Case SqlObjectType.SQLObjSymmetricKeys
                            mvarPermissionClass = CompareDatabases.PermissionClass.SYMMETRIC_KEY
                        Case SqlObjectType.SQLObjUser
                            mvarPermissionClass = CompareDatabases.PermissionClass.DATABASE_PRINCIPAL
                        Case SqlObjectType.SQLObjUserDefinedDatatype
                            mvarPermissionClass = CompareDatabases.PermissionClass.TYPE
                        Case SqlObjectType.SQLObjXMLSchemaCollection
                            mvarPermissionClass = CompareDatabases.PermissionClass.XML_SCHEMA_COLLECTION
                        ' Any type not listed above is treated as an object-or-column permission.
                        ' Only functions, tables, views and procedures also get a specific
                        ' ObjectType2; others keep NotApplicable.
                        Case Else
                            mvarPermissionClass = CompareDatabases.PermissionClass.OBJECT_OR_COLUMN
                            Select Case ObjectType
                                Case SqlObjectType.SQLObjUserDefinedFunction : ObjectType2 = CompareDatabases.DatabaseObjectTypes.db_UserDefinedFunction
                                Case SqlObjectType.SQLObjUserTable : ObjectType2 = CompareDatabases.DatabaseObjectTypes.db_Table
                                Case SqlObjectType.SQLObjView : ObjectType2 = CompareDatabases.DatabaseObjectTypes.db_View
                                Case SqlObjectType.SQLObjStoredProcedure : ObjectType2 = CompareDatabases.DatabaseObjectTypes.db_StoredProcedure
                            End Select
                    End Select
                    GetObjectDefinition = mvarCompareDatabases.GetPermissionsAsString(mvarPermissionClass, ObjectType2, ObjectName, ObjectOwner, mvarServer)
                Else
                    ' The full-definition script starts with the header text from
                    ' GetAnsiNullsQuotedIdentifier and two line breaks. Each branch below appends
                    ' its statement after that header.
                    GetObjectDefinition = mvarCompareDatabases.GetAnsiNullsQuotedIdentifier(mvarServer, ObjectOwner, ObjectName) & vbCrLf & vbCrLf

                    If ObjectType = SqlObjectType.SQLObjUserDefinedFunction And IsCLR_Type Then
                        GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetCLRFunctionDefinition(ObjectOwner, ObjectName, mvarServer)
                    ElseIf ObjectType = SqlObjectType.SQLObjStoredProcedure And IsCLR_Type Then
                        GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetCLRSPDefinition(ObjectOwner, ObjectName, mvarServer)
                    ElseIf ObjectType = SqlObjectType.SQLObjTrigger And IsCLR_Type Then
                        ' colCachedDDLObjects was Nothing before this call, so reading Item(1)
                        ' depends on the call having filled it. Only the first entry (Collection
                        ' is 1-based) is used.
                        mvarCompareDatabases.GetCLRTriggerDefinitions(ObjectOwner, ObjectName, mvarServer, colCachedDDLObjects)
                        uType = colCachedDDLObjects.Item(1)
                        GetObjectDefinition = GetObjectDefinition & uType.SQLText.ToString
                    ElseIf ObjectType = SqlObjectType.SQLObjDDLTrigger Then
                        GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetDDLTriggerCreateBatch(ObjectName, mvarServer)
                    ElseIf ObjectType = SqlObjectType.SQLObjServiceBrokerMessageType Then
                        GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetServiceBrokerMessageTypeDefinition(ObjectName, mvarServer).ObjectDefinition
                    ElseIf ObjectType = SqlObjectType.SQLObjServiceBrokerContract Then
                        ' Like the CLR trigger branch, this reads the first contract the call
                        ' placed in colCachedDDLObjects.
                        mvarCompareDatabases.GetServiceBrokerContractDefinitions(ObjectName, mvarServer, colCachedDDLObjects)
                        SBContract = colCachedDDLObjects.Item(1)
                        GetObjectDefinition = GetObjectDefinition & SBContract.ObjectDefinition
                    ElseIf ObjectType = SqlObjectType.SQLObjServiceBrokerQ Then
                        GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetServiceBrokerQDefinition(ObjectOwner, ObjectName, mvarServer, True)
                    ElseIf ObjectType = SqlObjectType.SQLObjServiceBrokerService Then
                        ' Services, routes, bindings, schemas and partition functions are read
                        ' from global collections built per server and keyed by name. A name
                        ' missing from the collection makes Item raise an error instead of
                        ' returning an empty result.
                        If mvarServer = TSQL.Server.Source Then
                            SBService = g_colServiceBrokerServicesSource.Item(ObjectName)
                        Else
                            SBService = g_colServiceBrokerServicesTarget.Item(ObjectName)
                        End If
                        GetObjectDefinition = GetObjectDefinition & SBService.ObjectDefinition
                    ElseIf ObjectType = SqlObjectType.SQLObjServiceBrokerRoute Then
                        If mvarServer = TSQL.Server.Source Then
                            SBRoute = g_colServiceBrokerRoutesSource.Item(ObjectName)
                        Else
                            SBRoute = g_colServiceBrokerRoutesTarget.Item(ObjectName)
                        End If
                        GetObjectDefinition = GetObjectDefinition & SBRoute.ObjectDefinition
                    ElseIf ObjectType = SqlObjectType.SQLObjServiceBrokerRemoteServiceBinding Then
                        If mvarServer = TSQL.Server.Source Then
                            SComponent = g_colServiceBrokerRemoteSrvBindingsSource.Item(ObjectName)
                        Else
                            SComponent = g_colServiceBrokerRemoteSrvBindingsTarget.Item(ObjectName)
                        End If
                        GetObjectDefinition = GetObjectDefinition & SComponent.ObjectDefinition
                    ElseIf ObjectType = SqlObjectType.SQLObjSchema Then
                        If mvarServer = TSQL.Server.Source Then
                            struct = g_dicSchemasSource.Item(ObjectName)
                        Else
                            struct = g_dicSchemasTarget.Item(ObjectName)
                        End If
                        ' For a schema, only its ALTER AUTHORIZATION statement is appended after
                        ' the header.
                        GetObjectDefinition = GetObjectDefinition & struct.AlterAuthorizationStatement
                    ElseIf ObjectType = SqlObjectType.SQLObjSynonym Then
                        GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetSynonymDefinition(ObjectOwner, ObjectName, mvarServer).CreateStatement
                    ElseIf ObjectType = SqlObjectType.SQLObjPartitionFunction Then
                        If mvarServer = TSQL.Server.Source Then
                            GetObjectDefinition = GetObjectDefinition & g_colPartitionFunctionsSource.Item(ObjectName).CreateStatement
                        Else
                            GetObjectDefinition = GetObjectDefinition & g_colPartitionFunctionsTarget.Item(ObjectName).CreateStatement
                        End If
                    ElseIf ObjectType = SqlObjectType.SQLObjUserTable Then
                        ' The table branch assigns the result instead of appending to it, so the
                        ' header built above is replaced. The final text is ColumnsOutput, two
                        ' blank lines, then the CREATE TABLE statement.
                        colTable = New Collection
                        ColumnsOutput = String.Empty

                        ' colTable is filled with the column properties and then given to
                        ' GetCreateTableSQL. ColumnsOutput is passed empty, and its filled value
                        ' is put before the CREATE statement on the next lines.
                        mvarCompareDatabases.GetTableColumnProperties(ObjectOwner, ObjectName, mvarServer, colTable, False)
                        GetObjectDefinition = mvarCompareDatabases.GetCreateTableSQL(colTable, ObjectOwner, ObjectName, IsNumericIdentity, 1, ColumnsOutput)
                        GetObjectDefinition = ColumnsOutput & vbCrLf & vbCrLf & GetObjectDefinition
                    ElseIf ObjectType = CompAndSync.SqlObjectType.SQLObjUserDefinedDatatype Then
                        If mvarServer = TSQL.Server.Source Then
                            ' User-defined types and sequences use separate source and target
                            ' structure getters, not a server parameter, so the server check picks
                            ' the getter.
                            GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetCreateUserDefinedDataTypeSQLAsString( _
                                    mvarCompareDatabases.GetSourceUserDefinedDataTypeAsStructure(ObjectOwner, ObjectName))
                        Else
                            GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetCreateUserDefinedDataTypeSQLAsString( _
                                    mvarCompareDatabases.GetTargetUserDefinedDataTypeAsStructure(ObjectOwner, ObjectName))
                        End If
                    ElseIf ObjectType = CompAndSync.SqlObjectType.SQLObjSequence Then
                        If mvarServer = TSQL.Server.Source Then
                            GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetCreateSequenceSQL( _
                                    mvarCompareDatabases.GetSourceSequenceStructure(ObjectOwner, ObjectName))
                        Else
                            GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetCreateSequenceSQL( _
                                    mvarCompareDatabases.GetTargetSequenceStructure(ObjectOwner, ObjectName))
                        End If
                    ElseIf ObjectType = SqlObjectType.SQLObjFullTextCatalogs Then
                        GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetFullTextCatalogCreateStatement(ObjectName, mvarServer)
                    Else
                        ' Views, non-CLR functions, procedures and triggers, and any type not
                        ' handled above, fall through to the generic definition lookup.
                        GetObjectDefinition = GetObjectDefinition & mvarCompareDatabases.GetObjectDefinition(ObjectOwner, ObjectName, mvarServer)
                    End If

                    If ObjectType = SqlObjectType.SQLObjView Then
                        GetObjectDefinition = GetObjectDefinition & vbCrLf & "/*******************************************************************************************************************************************************************************************************************************"
                        GetObjectDefinition = GetObjectDefinition & vbCrLf & "*"
                        GetObjectDefinition = GetObjectDefinition & vbCrLf & "*  Columns output by view"
                        GetObjectDefinition = GetObjectDefinition & vbCrLf & "*"

                        ColProperties = String.Empty
                        ' ColProperties is passed in empty, and its value after the call is not
                        ' used here.
                        For Each tblItem In mvarCompareDatabases.GetColumnList(mvarServer, ObjectOwner, ObjectName, ColProperties)
                            GetObjectDefinition = GetObjectDefinition & vbCrLf & "*  " & tblItem
                        Next
                        GetObjectDefinition = GetObjectDefinition & vbCrLf & "*"
                        GetObjectDefinition = GetObjectDefinition & vbCrLf & "********************************************************************************************************************************************************************************************************************************/"
                    ElseIf ObjectType = SqlObjectType.SQLObjTrigger And Not IsCLR_Type Then
                        SeparatorText = "GO"
                        aXMLTrigger = mvarCompareDatabases.GetTriggerDefinition(mvarServer, ObjectOwner, ObjectName)

                        If aXMLTrigger.ParentIsTable And aXMLTrigger.ExecIsTriggerDisabled Then
                            GetObjectDefinition = GetObjectDefinition & vbCrLf & "ALTER TABLE [" & aXMLTrigger.Schema & "].[" & aXMLTrigger.ParentName & "] DISABLE TRIGGER [" & aXMLTrigger.Name & "]" & vbCrLf & SeparatorText
                        End If

                        ' Both branches pass the same server that mvarServer already holds.
                        If RunOnTarget Then
                            GetObjectDefinition = GetObjectDefinition & vbCrLf & mvarCompareDatabases.GetTriggerFiringOrderDef(ObjectOwner, ObjectName, TSQL.Server.Target, SeparatorText)
                        Else
                            GetObjectDefinition = GetObjectDefinition & vbCrLf & mvarCompareDatabases.GetTriggerFiringOrderDef(ObjectOwner, ObjectName, TSQL.Server.Source, SeparatorText)
                        End If
                    End If
                End If
            End If
        Else
            'Meaning, we're looking for a child object such as columns of a table or constraints on the column, etc.

            If ObjectType = SqlObjectType.SQLObjFullTextIndexes Then
                ' Each full-text index statement is followed by Environment.NewLine. If the call
                ' yields no statements, the result stays empty.
                For Each FullTextSQL In mvarCompareDatabases.GetFullTextIndexCreateStatements(ObjectOwner, ObjectName, ChildObjectName, mvarServer)
                    GetObjectDefinition = GetObjectDefinition & FullTextSQL & System.Environment.NewLine
                Next
            Else
                ' All other child types go to GetChildObjectDefinition, which returns message text
                ' for types it does not recognise.
                GetObjectDefinition = GetChildObjectDefinition(ObjectType, ObjectOwner, ObjectName, RunOnTarget, ChildObjectName)
            End If
        End If

        ' These outputs are set after every branch, including the permission and child paths, and
        ' they follow RunOnTarget.
        If RunOnTarget Then
            RanOnServerName = ServerTarget
            RanOnDatabaseName = dbTarget
        Else
            RanOnServerName = ServerSource
            RanOnDatabaseName = dbSource
        End If
    End Function

    ''' <summary>
    ''' Joins the permission statements for a user or database role into one string, one statement
    ''' per line, with a line break after the last one as well.
    ''' </summary>
    Private Function GetUserOrDBRolePermissions(ByVal UserOrRoleName As String, ByVal RunOnTarget As Boolean) As String
        Dim PermissionObjectType As TSQL.Server
        Dim sr As New StringBuilder, SQL As String

        If RunOnTarget Then
            PermissionObjectType = TSQL.Server.Target
        Else
            PermissionObjectType = TSQL.Server.Source
        End If

        For Each SQL In mvarCompareDatabases.GetUserOrDBRolePermissions(UserOrRoleName, PermissionObjectType)
            sr.AppendLine(SQL)
        Next
        GetUserOrDBRolePermissions = sr.ToString
    End Function

    ''' <summary>
    ''' Sends each child object type to its own helper. An unrecognised type returns "Unknown Object
    ''' Type: " plus the enum value instead of raising an error, so callers always get text back.
    ''' </summary>
    Private Function GetChildObjectDefinition(ByVal ObjectType As SqlObjectType, ByVal ObjectOwner As String, ByVal ObjectName As String, ByVal RunOnTarget As Boolean, ByVal ChildObjectName As String) As String
        Select Case ObjectType
            Case SqlObjectType.SQLObjCheck : GetChildObjectDefinition = GetCheckDefinition(ObjectOwner, ObjectName, RunOnTarget, ChildObjectName)

            Case SqlObjectType.SQLObjIndex : GetChildObjectDefinition = GetIndexDefinition(ObjectOwner, ObjectName, RunOnTarget, ChildObjectName)

            Case SqlObjectType.SQLObjColumn : GetChildObjectDefinition = GetColumnDefinition(ObjectOwner, ObjectName, RunOnTarget, ChildObjectName)

            Case SqlObjectType.SQLObjKey
                If RunOnTarget Then
                    GetChildObjectDefinition = mvarCompareDatabases.GetPKandUQDefinition(ObjectOwner, ObjectName, ChildObjectName, TSQL.Server.Target)
                Else
                    GetChildObjectDefinition = mvarCompareDatabases.GetPKandUQDefinition(ObjectOwner, ObjectName, ChildObjectName, TSQL.Server.Source)
                End If

            Case SqlObjectType.SQLObjFKey
                If RunOnTarget Then
                    GetChildObjectDefinition = mvarCompareDatabases.GetFKDefinition(ObjectOwner, ObjectName, ChildObjectName, TSQL.Server.Target)
                Else
                    GetChildObjectDefinition = mvarCompareDatabases.GetFKDefinition(ObjectOwner, ObjectName, ChildObjectName, TSQL.Server.Source)
                End If

            Case Else
                GetChildObjectDefinition = "Unknown Object Type: " & ObjectType
        End Select
    End Function

    ''' <summary>
    ''' Asks the server whether the parent object is a table, because GetIndexDefinition needs to
    ''' know whether the index belongs to a table or to some other parent.
    ''' </summary>
    Private Function GetIndexDefinition(ByVal ObjectOwner As String, ByVal ObjectName As String, ByVal RunOnTarget As Boolean, ByVal ChildObjectName As String) As String
        Dim TSQLExtractDataRDR As System.Data.SqlClient.SqlDataReader = Nothing
        Try
            Dim SQL As String, errString As String, mvarServer As TSQL.Server, bTable As Boolean
            ' Each name is escaped twice. "]" is doubled for the bracketed identifier, then "'" is
            ' doubled for the string literal. For example an owner of a]b'c becomes a]]b''c inside
            ' '[...]'.
            SQL = "select objectproperty(object_id('[" & Replace(Replace(ObjectOwner, "]", "]]"), "'", "''") & "].[" & Replace(Replace(ObjectName, "]", "]]"), "'", "''") & "]'),'IsTable')"
            errString = String.Empty
            mvarServer = IIf(RunOnTarget, TSQL.Server.Target, TSQL.Server.Source)
            ' A failed query raises an exception carrying the server's error text. The Finally
            ' block still closes any reader that was opened.
            If Not mvarTSQL.ExecuteWithRs(mvarServer, SQL, errString, TSQLExtractDataRDR) Then
                Throw New Exception(errString)
            End If

            ' The query returns one row and one value. Only a value equal to 1 sets bTable to
            ' True; 0 gives False.
            TSQLExtractDataRDR.Read()
            bTable = TSQLExtractDataRDR.Item(0) = 1
            TSQLExtractDataRDR.Close()

            Return mvarCompareDatabases.GetIndexDefinition(mvarServer, ObjectOwner, ObjectName, ChildObjectName, bTable)
        Finally
            ' Closes the reader only if an exception stopped the code before the explicit Close
            ' above. The IsClosed check prevents a second close.
            If TSQLExtractDataRDR IsNot Nothing AndAlso TSQLExtractDataRDR.IsClosed = False Then TSQLExtractDataRDR.Close()
        End Try
    End Function

    Private Function GetColumnDefinition(ByVal ObjectOwner As String, ByVal ObjectName As String, ByVal RunOnTarget As Boolean, ByVal ChildObjectName As String) As String
        ' ArrProp starts with one empty element. If GetColumnProperties leaves it that way, the
        ' loop skips it and the result is an empty string.
        Dim ArrProp() As String = {String.Empty}, ColProperty As String, arrColProp() As String, sr As New StringBuilder
        mvarCompareDatabases.GetColumnProperties(RunOnTarget, ObjectName, ObjectOwner, ChildObjectName, ArrProp)
        For Each ColProperty In ArrProp
            ' Under Option Strict Off a non-zero Length counts as True, so empty entries are
            ' skipped before they are split.
            If ColProperty.Length Then
                'Filter out empty field values
                arrColProp = Split(ColProperty, "=")
                If arrColProp(1).Length Then sr.AppendLine(ColProperty)
            End If
        Next
        GetColumnDefinition = sr.ToString
    End Function

    ''' <summary>
    ''' Returns the check constraint SQL from whichever server RunOnTarget selects.
    ''' </summary>
    Private Function GetCheckDefinition(ByVal ObjectOwner As String, ByVal ObjectName As String, ByVal RunOnTarget As Boolean, ByVal ChildObjectName As String) As String
        If RunOnTarget Then
            Return mvarCompareDatabases.GetCheckDefinitionAsSQL(TSQL.Server.Target, ObjectOwner, ObjectName, ChildObjectName)
        Else
            Return mvarCompareDatabases.GetCheckDefinitionAsSQL(TSQL.Server.Source, ObjectOwner, ObjectName, ChildObjectName)
        End If
    End Function

    ''' <summary>
    ''' Writes a list of summary strings as a small XML file named after the target database and the
    ''' kind of operation. On Error GoTo ErrH means any failure, in building the text or in file
    ''' access, ends the routine silently with nothing reported.
    ''' </summary>
    Private Sub WriteOutOrderByXML(ByVal Scripts As Collection, ByVal ObjectType As OperationType)
        On Error GoTo ErrH

        Dim i As Integer, strFile As String, sb As New StringBuilder, oldest As DateTime
        Dim dirInfo As DirectoryInfo, aFile As String, strOldest As String = String.Empty, filespath As String

        ' An empty list writes nothing and leaves any earlier file for this operation in place.
        If Scripts.Count = 0 Then Exit Sub

        strFile = g_oUserSettings.dbTarget
        ' GetTempPath ends with a directory separator, so appending the folder name gives a valid
        ' path directly.
        filespath = Path.GetTempPath() & "DBGConfg"

        Select Case ObjectType
            Case OperationType.SPCreate
                strFile = filespath & "\" & strFile & "_StoredProcCreate.xml"

                sb.Length = 0
                sb.AppendLine("<?xml version=""1.0"" ?>")
                sb.AppendLine("<root>")
                sb.AppendLine(vbTab & "<SPs>")

                For i = 1 To Scripts.Count
                    ' The "Added stored procedure " text is removed wherever it appears in the
                    ' item, not just at the start. SecurityElement.Escape then makes the rest safe
                    ' as XML element content. For example "Added stored procedure dbo.P" becomes
                    ' <sp>dbo.P</sp>.
                    sb.AppendLine(vbTab & vbTab & "<sp>" & System.Security.SecurityElement.Escape(Replace(Scripts.Item(i), "Added stored procedure ", "")) & "</sp>")
                Next
                sb.AppendLine(vbTab & "</SPs>")
                sb.AppendLine("</root>")
            Case OperationType.DataCreate
                strFile = filespath & "\" & strFile & "_DataInserts.xml"

                sb.Length = 0
                sb.AppendLine("<?xml version=""1.0"" ?>")
                sb.AppendLine("<root>")
                sb.AppendLine(vbTab & "<inserts>")

                For i = 1 To Scripts.Count
                    ' Like the procedure list, each item has its "Inserted rows in " text removed
                    ' and is escaped before being wrapped in an insert element.
                    sb.AppendLine(vbTab & vbTab & "<insert>" & System.Security.SecurityElement.Escape(Replace(Scripts.Item(i), "Inserted rows in ", "")) & "</insert>")
                Next
                sb.AppendLine(vbTab & "</inserts>")
                sb.AppendLine("</root>")
            Case OperationType.DataDiffer
                strFile = filespath & "\" & strFile & "_DataUpdates.xml"

                sb.Length = 0
                sb.AppendLine("<?xml version=""1.0"" ?>")
                sb.AppendLine("<root>")
                sb.AppendLine(vbTab & "<updates>")

                For i = 1 To Scripts.Count
                    ' Each item has its "Updated rows in " text removed and is escaped, giving one
                    ' update element per changed table entry.
                    sb.AppendLine(vbTab & vbTab & "<update>" & System.Security.SecurityElement.Escape(Replace(Scripts.Item(i), "Updated rows in ", "")) & "</update>")
                Next
                sb.AppendLine(vbTab & "</updates>")
                sb.AppendLine("</root>")
            Case OperationType.DataDrop
                strFile = filespath & "\" & strFile & "_DataDeletes.xml"

                sb.Length = 0
                sb.AppendLine("<?xml version=""1.0"" ?>")
                sb.AppendLine("<root>")
                sb.AppendLine(vbTab & "<deletes>")

                For i = 1 To Scripts.Count
                    ' Each item has its "Deleted rows in " text removed and is escaped, giving one
                    ' delete element per entry.
                    sb.AppendLine(vbTab & vbTab & "<delete>" & System.Security.SecurityElement.Escape(Replace(Scripts.Item(i), "Deleted rows in ", "")) & "</delete>")
                Next
                sb.AppendLine(vbTab & "</deletes>")
                sb.AppendLine("</root>")
            ' Operation types other than the four above produce no file, and the folder is not
            ' touched.
            Case Else
                Exit Sub
        End Select

        ' CreateDirectory also succeeds when the folder already exists. The Hidden attribute is
        ' then added while the folder's other attributes are kept.
        dirInfo = IO.Directory.CreateDirectory(filespath)
        dirInfo.Attributes = dirInfo.Attributes Or FileAttributes.Hidden

        ' Any existing file with the same name is removed before writing, so each run replaces the
        ' earlier list for that database and operation. The file is then hidden if it is not
        ' already.
        If File.Exists(strFile) Then File.Delete(strFile)
        File.WriteAllText(strFile, sb.ToString)
        If Jalvaria.DBGhost.CommonVB.SharedVB.FileIsHidden(strFile) = False Then Jalvaria.DBGhost.CommonVB.SharedVB.HideFile(strFile)

        ' Keeps the folder at 300 files at most. Each pass of the loop lists the folder again,
        ' finds the file with the oldest last-access time (starting the comparison from Now, so
        ' any earlier time wins), and deletes it. For example, 302 files lead to two deletions.
        If Directory.GetFiles(filespath).GetLength(0) > 300 Then
            'Too many results
            While Directory.GetFiles(filespath).GetLength(0) > 300
                oldest = Now
                For Each aFile In Directory.GetFiles(filespath)
                    If File.GetLastAccessTime(aFile) < oldest Then
                        oldest = File.GetLastAccessTime(aFile)
                        strOldest = aFile
                    End If
                Next
                File.Delete(strOldest)
            End While
        End If

        Exit Sub
' The error handler has no statements, so an error anywhere above skips all remaining steps and
' returns to the caller without a message.
ErrH:
    End Sub

End Class
