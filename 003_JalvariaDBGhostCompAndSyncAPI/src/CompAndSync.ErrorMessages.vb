' GetErrorMessage turns a failed or warned schema-sync step into one readable message from an
' OperationType, the name of the object involved and the raw error text. Nearly every branch
' builds the same shape: a verb phrase naming the action and object kind, the object name, a line
' break, then the raw error. A few branches reshape the name first: role-membership cases split it
' with UserAndRoleSeperate, column renames go through FormatRenamingString, and data cases use
' GetOwnerTableName. Trigger, stored-procedure and some UDF and view cases read IsErrorNotWarning
' to choose between "Cannot ..." and "Warning in ...". The method keeps no state between calls.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGHost.CompAndSync
Imports Jalvaria.DBGhost.SharedObjectCode
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports System.Runtime.InteropServices
Imports Jalvaria.DBGhost.Features

Partial Public Class CompAndSync
    ''' <summary>
    ''' Returns the message text for one operation; ObjectOwnerName is usually shown as given,
    ''' sError is appended after a CRLF, and IsErrorNotWarning matters only in the branches that
    ''' test it, being ignored everywhere else.
    ''' </summary>
    Function GetErrorMessage(ByVal optype As CompAndSync.OperationType, ByVal ObjectOwnerName As String, ByVal sError As String, _
            ByVal IsErrorNotWarning As Boolean) As String
        ' sUser and sRole start empty and are only written in the two role-membership branches, so
        ' in every other branch they stay unused.
        Dim sUser As String = String.Empty
        Dim sRole As String = String.Empty
        ' Every Select Case branch, including the final Case Else, assigns sMessage, so the Return
        ' at the end never sees an unassigned value.
        Dim sMessage As String

        Select Case optype

            ' The common pattern below is "Cannot <verb> <kind> " & name & CRLF & error; for
            ' example AggregateFunctionsDrop with name dbo.Sum2 and error "in use" gives "Cannot
            ' drop Aggregate Function dbo.Sum2", a line break, then "in use".
            Case CompAndSync.OperationType.AggregateFunctionsAlter
                sMessage = "Cannot alter Aggregate Function " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.AggregateFunctionsCreate
                sMessage = "Cannot create Aggregate Function " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.AggregateFunctionsDrop
                sMessage = "Cannot drop Aggregate Function " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.RenameColumns
                ' Column renames pass the packed name through FormatRenamingString, so the message
                ' shows a bracketed three-part path followed by " to [new part]" rather than the
                ' raw packed string.
                sMessage = "Could not rename column " & FormatRenamingString(ObjectOwnerName) & vbCrLf & sError
            Case CompAndSync.OperationType.LoginCreate
                sMessage = "Cannot create Login " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.FullTextIndexesAlter
                sMessage = "Cannot alter Full Text Index " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.FullTextIndexesCreate
                sMessage = "Cannot create Full Text Index " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.FullTextIndexesDrop
                sMessage = "Cannot drop Full Text Index " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.FullTextCatalogAlter
                sMessage = "Cannot alter Full Text Catalog " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.FullTextCatalogCreate
                sMessage = "Cannot create Full Text Catalog " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.FullTextCatalogDrop
                sMessage = "Cannot drop Full Text Catalog " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.PartitionFunctionsCreate
                sMessage = "Cannot create Partition Function " & ObjectOwnerName & vbCrLf & sError
            ' The "Differ" operation types are reported with the verb "alter", since a difference
            ' is resolved by altering the object in place.
            Case CompAndSync.OperationType.PartitionFunctionsDiffer
                sMessage = "Cannot alter Partition Function " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.PartitionFunctionsDrop
                sMessage = "Cannot drop Partition Function " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.PartitionSchemasCreate
                sMessage = "Cannot create Partition Scheme " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.PartitionSchemasDiffer
                sMessage = "Cannot alter Partition Scheme " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.PartitionSchemasDrop
                sMessage = "Cannot drop Partition Scheme " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.SynonymsCreate
                sMessage = "Cannot create Synonym " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.SynonymsDiffer
                sMessage = "Cannot alter Synonym " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.SynonymsDrop
                sMessage = "Cannot drop Synonym " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.ServiceBrokerRemoteSrvBindingsCreate
                sMessage = "Cannot create Service Broker Remote Service Binding " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerRemoteSrvBindingsDiffer
                sMessage = "Cannot alter Service Broker Remote Service Binding " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerRemoteSrvBindingsDrop
                sMessage = "Cannot drop Service Broker Remote Service Binding " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.ServiceBrokerRoutesCreate
                sMessage = "Cannot create Service Broker Route " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerRoutesDiffer
                sMessage = "Cannot alter Service Broker Route " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerRoutesDrop
                sMessage = "Cannot drop Service Broker Route " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.ServiceBrokerServicesCreate
                sMessage = "Cannot create Service Broker Service " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerServicesDiffer
                sMessage = "Cannot alter Service Broker Service " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerServicesDrop
                sMessage = "Cannot drop Service Broker Service " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.ServiceBrokerQsCreate
                sMessage = "Cannot create Service Broker Queue " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerQsDiffer
                sMessage = "Cannot alter Service Broker Queue " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerQsDrop
                sMessage = "Cannot drop Service Broker Queue " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.ServiceBrokerContractsCreate
                sMessage = "Cannot create Service Broker Contract " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerContractsDiffer
                sMessage = "Cannot alter Service Broker Contract " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerContractsDrop
                sMessage = "Cannot drop Service Broker Contract " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.ServiceBrokerMessageTypesCreate
                sMessage = "Cannot create Service Broker Message Type " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerMessageTypesDiffer
                sMessage = "Cannot alter Service Broker Message Type " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ServiceBrokerMessageTypesDrop
                sMessage = "Cannot drop Service Broker Message Type " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.DDLTriggerCreate
                sMessage = "Cannot create DDL Trigger " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.DDLTriggerDrop
                sMessage = "Cannot drop DDL Trigger " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.DDLTriggersDiffer
                sMessage = "Cannot alter DDL Trigger " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.XMLSchemaCollectionDrop
                sMessage = "Cannot drop XML Schema Collection " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.XMLSchemaCollectionDiffer
                sMessage = "Cannot alter XML Schema Collection " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.XMLSchemaCollectionCreate
                sMessage = "Cannot create XML Schema Collection " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.AssemblyCreate
                sMessage = "Cannot create assembly " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.AssemblyDiffer
                sMessage = "Cannot alter assembly " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.AssemblyDrop
                sMessage = "Cannot drop assembly " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.SchemaCreate
                sMessage = "Cannot create schema " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.SchemaDiffer
                sMessage = "Cannot alter schema " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.SchemaDrop
                sMessage = "Cannot drop schema " & ObjectOwnerName & vbCrLf & sError


            ' PermissionsAll names no object kind, while the four cases that follow add "on
            ' Table", "on View", "on Stored Procedure" or "on User Defined Function" before the
            ' name.
            Case CompAndSync.OperationType.PermissionsAll
                sMessage = "Cannot alter Permissions " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.PermissionsTable
                sMessage = "Cannot alter permissions on Table " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.PermissionsView
                sMessage = "Cannot alter permissions on View " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.PermissionsStoredProc
                sMessage = "Cannot alter permissions on Stored Procedure " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.PermissionsUDF
                sMessage = "Cannot alter permissions on User Defined Function " & ObjectOwnerName & vbCrLf & sError


            ' UserCreate is the only branch whose wording depends on whether sError is empty.
            Case CompAndSync.OperationType.UserCreate
                ' An empty sError is taken to mean the user could not be created because it has no
                ' matching login; that message quotes the user name and carries neither a line
                ' break nor error text.
                If sError = "" Then
                    sMessage = "Cannot create user '" & ObjectOwnerName & "' as no login exists"
                Else
                    ' With a non-empty error the user name is still wrapped in single quotes,
                    ' unlike the other user and role branches, which print the name bare.
                    sMessage = "Cannot create user '" & ObjectOwnerName & "'" & vbCrLf & sError
                End If

            Case CompAndSync.OperationType.UserDelete
                sMessage = "Cannot drop user " & ObjectOwnerName & vbCrLf & sError

            ' User, role and combined user-and-role permission differences all produce the same
            ' "Cannot alter permissions for" text, so the message alone does not tell which of the
            ' three operations failed.
            Case CompAndSync.OperationType.UserPermissionsDiffer, CompAndSync.OperationType.RolePermissionsDiffer, _
            CompAndSync.OperationType.UserAndRolePermissionsDiffer
                sMessage = "Cannot alter permissions for " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.RoleCreate
                sMessage = "Cannot create role " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.RoleDelete
                sMessage = "Cannot drop role " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.UserCreateWithinRole
                ' The name arrives as one packed user-and-role string; the code passes it to
                ' UserAndRoleSeperate and then reads sUser and sRole, so it relies on that call to
                ' fill both before they are concatenated.
                UserAndRoleSeperate(sUser, sRole, ObjectOwnerName)
                sMessage = "Cannot add user " & sUser & " to role " & sRole & vbCrLf & sError

            Case CompAndSync.OperationType.UserDeleteFromRole
                ' Same split as for adding a user to a role, worded for removal; if the split left
                ' sUser or sRole empty, the message would contain an empty name in that position.
                UserAndRoleSeperate(sUser, sRole, ObjectOwnerName)
                sMessage = "Cannot drop user " & sUser & " from role " & sRole & vbCrLf & sError

            Case CompAndSync.OperationType.DefaultCreate
                sMessage = "Cannot create default " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.DefaultDelete
                sMessage = "Cannot drop default " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.DefaultsDiffer
                sMessage = "Cannot alter default " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.UserDefinedDataTypesCreate
                sMessage = "Cannot create User Defined Data Type " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.UserDefinedDataTypesdrop
                sMessage = "Cannot drop User Defined Data Type " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.UserDefinedDataTypesDiffer
                sMessage = "Cannot alter User Defined Data Type " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.SequenceObjectCreate
                sMessage = "Cannot create Sequence Object " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.SequenceObjectDrop
                sMessage = "Cannot drop Sequence Object " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.SequenceObjectDiffer
                sMessage = "Cannot alter Sequence Object " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.RuleCreate
                sMessage = "Cannot create Rule " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.RuleDrop
                sMessage = "Cannot drop Rule " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.RulesDiffer
                sMessage = "Cannot alter Rule " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.TablesDiffer
                sMessage = "Cannot alter table " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.TableCreate
                sMessage = "Cannot create table " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.TableDrop
                sMessage = "Cannot drop table " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.KeysNeedRenaming
                sMessage = "Cannot rename key " & ObjectOwnerName & vbCrLf & sError

            ' Extended-property creation for eleven owning object kinds (table, database, default,
            ' rule, UDDT, view, UDF, table sub-object, stored procedure, aggregate function,
            ' sequence object) collapses into one message; the owning kind is not stated, so only
            ' ObjectOwnerName identifies what failed.
            Case CompAndSync.OperationType.TableExtPropCreate, CompAndSync.OperationType.DBExtPropCreate, _
            CompAndSync.OperationType.DefaultExtPropCreate, CompAndSync.OperationType.RuleExtPropCreate, _
            CompAndSync.OperationType.UDDTExtPropCreate, CompAndSync.OperationType.ViewExtPropCreate, _
            CompAndSync.OperationType.UDFExtPropCreate, CompAndSync.OperationType.TableSubObjExtPropCreate, _
            CompAndSync.OperationType.SPExtPropCreate, CompAndSync.OperationType.AggFuncExtPropCreate, _
            CompAndSync.OperationType.SequenceObjectExtPropCreate

                sMessage = "Cannot create extended property " & ObjectOwnerName & vbCrLf & sError

            ' Same grouping as the create case above, worded as an alter for extended properties
            ' whose values differ.
            Case CompAndSync.OperationType.TableExtPropDiffer, CompAndSync.OperationType.DBExtPropDiffer, _
            CompAndSync.OperationType.DefaultExtPropDiffer, CompAndSync.OperationType.RuleExtPropDiffer, _
            CompAndSync.OperationType.UDDTExtPropDiffer, CompAndSync.OperationType.ViewExtPropDiffer, _
            CompAndSync.OperationType.UDFExtPropDiffer, CompAndSync.OperationType.TableSubObjExtPropDiffer, _
            CompAndSync.OperationType.SPExtPropDiffer, CompAndSync.OperationType.AggFuncExtPropDiffer, _
            CompAndSync.OperationType.SequenceObjectExtPropDiffer

                sMessage = "Cannot alter extended property " & ObjectOwnerName & vbCrLf & sError

            ' Same grouping again, worded as a drop.
            Case CompAndSync.OperationType.TableExtPropDrop, CompAndSync.OperationType.DBExtPropDrop, _
            CompAndSync.OperationType.DefaultExtPropDrop, CompAndSync.OperationType.RuleExtPropDrop, _
            CompAndSync.OperationType.UDDTExtPropDrop, CompAndSync.OperationType.ViewExtPropDrop, _
            CompAndSync.OperationType.UDFExtPropDrop, CompAndSync.OperationType.TableSubObjExtPropDrop, _
            CompAndSync.OperationType.SPExtPropDrop, CompAndSync.OperationType.AggFuncExtPropDrop, _
            CompAndSync.OperationType.SequenceObjectExtPropDrop

                sMessage = "Cannot drop extended property " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ColumnCreate
                sMessage = "Cannot create column " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ColumnsDiffer
                sMessage = "Cannot alter column " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ColumnDrop
                sMessage = "Cannot drop column " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.CheckCreate
                sMessage = "Cannot create check constraint " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ChecksDiffer
                sMessage = "Cannot alter check constraint " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.CheckDrop
                sMessage = "Cannot drop check constraint " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.KeyCreate
                sMessage = "Cannot create key " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.KeyDrop
                sMessage = "Cannot drop key " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.KeysDiffer
                sMessage = "Cannot alter key " & ObjectOwnerName & vbCrLf & sError


            Case CompAndSync.OperationType.IndexCreate
                sMessage = "Cannot create index " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.IndexesDiffer
                sMessage = "Cannot alter index " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.IndexDrop
                sMessage = "Cannot drop index " & ObjectOwnerName & vbCrLf & sError

            Case CompAndSync.OperationType.ForeignKeyCreate
                sMessage = "Cannot create foreign key " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ForeignKeyDrop
                sMessage = "Cannot drop foreign key " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ForeignKeysDiffer
                sMessage = "Cannot alter foreign key " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.TriggerCreate
                ' Triggers honour IsErrorNotWarning for create, alter and drop: True gives "Cannot
                ' ...", False gives "Warning in ..." with the same name and error tail.
                If IsErrorNotWarning = True Then
                    sMessage = "Cannot create trigger " & ObjectOwnerName & vbCrLf & sError
                Else
                    sMessage = "Warning in create trigger " & ObjectOwnerName & vbCrLf & sError
                End If
            Case CompAndSync.OperationType.TriggersDiffer
                If IsErrorNotWarning = True Then
                    sMessage = "Cannot alter trigger " & ObjectOwnerName & vbCrLf & sError
                Else
                    sMessage = "Warning in alter trigger " & ObjectOwnerName & vbCrLf & sError
                End If
            Case CompAndSync.OperationType.TriggerDrop
                If IsErrorNotWarning = True Then
                    sMessage = "Cannot drop trigger " & ObjectOwnerName & vbCrLf & sError
                Else
                    sMessage = "Warning in drop trigger " & ObjectOwnerName & vbCrLf & sError
                End If

            Case CompAndSync.OperationType.SPCreate
                ' Stored procedures follow the same error-or-warning split for all three actions.
                If IsErrorNotWarning = True Then
                    sMessage = "Cannot create stored procedure " & ObjectOwnerName & vbCrLf & sError
                Else
                    sMessage = "Warning in create stored procedure " & ObjectOwnerName & vbCrLf & sError
                End If
            Case CompAndSync.OperationType.SPsDiffer
                If IsErrorNotWarning = True Then
                    sMessage = "Cannot alter stored procedure " & ObjectOwnerName & vbCrLf & sError
                Else
                    sMessage = "Warning in alter stored procedure " & ObjectOwnerName & vbCrLf & sError
                End If
            Case CompAndSync.OperationType.SPDrop
                If IsErrorNotWarning = True Then
                    sMessage = "Cannot drop stored procedure " & ObjectOwnerName & vbCrLf & sError
                Else
                    sMessage = "Warning in drop stored procedure " & ObjectOwnerName & vbCrLf & sError
                End If
            Case CompAndSync.OperationType.UDFCreate
                ' UDF create and drop ignore IsErrorNotWarning and always read "Cannot ..."; only
                ' UDFsDiffer switches to the warning wording.
                sMessage = "Cannot create user defined function " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.UDFsDiffer
                If IsErrorNotWarning = True Then
                    sMessage = "Cannot alter user defined function " & ObjectOwnerName & vbCrLf & sError
                Else
                    sMessage = "Warning in alter user defined function " & ObjectOwnerName & vbCrLf & sError
                End If
            Case CompAndSync.OperationType.UDFDrop
                sMessage = "Cannot drop user defined function " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ViewCreate
                ' Views behave like UDFs here: only ViewsDiffer consults IsErrorNotWarning, while
                ' create and drop always use the error wording.
                sMessage = "Cannot create view " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.ViewsDiffer
                If IsErrorNotWarning = True Then
                    sMessage = "Cannot alter view " & ObjectOwnerName & vbCrLf & sError
                Else
                    sMessage = "Warning in alter view " & ObjectOwnerName & vbCrLf & sError
                End If
            Case CompAndSync.OperationType.ViewDrop
                sMessage = "Cannot drop view " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.IndexOnViewCreate
                ' Indexes on views use exactly the same wording as table indexes, so the message
                ' text cannot tell the two apart; the object name is the only distinguishing
                ' detail.
                sMessage = "Cannot create index " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.IndexOnViewDiffer
                sMessage = "Cannot alter index " & ObjectOwnerName & vbCrLf & sError
            Case CompAndSync.OperationType.IndexOnViewDrop
                sMessage = "Cannot drop index " & ObjectOwnerName & vbCrLf & sError
            ' The three data operations share one two-step build: the owner and table tail is made
            ' first, then the action phrase is prepended by the nested Select.
            Case CompAndSync.OperationType.DataCreate, CompAndSync.OperationType.DataDrop, _
            CompAndSync.OperationType.DataDiffer
                ' The tail is GetOwnerTableName's result, three dots, then sError with no line
                ' break; for example, if GetOwnerTableName returned dbo.Orders and sError were
                ' "timeout", the tail is "dbo.Orders...timeout".
                sMessage = GetOwnerTableName(ObjectOwnerName) & "..." & sError
                ' Inside this branch optype can only be DataCreate, DataDrop or DataDiffer, so the
                ' inner Case Else handles DataDiffer alone.
                Select Case optype
                    Case CompAndSync.OperationType.DataDrop
                        ' Unlike every other branch, data messages begin with a CRLF before the
                        ' verb; continuing the example above, DataDrop yields a line break
                        ' followed by "Cannot delete data from dbo.Orders...timeout".
                        sMessage = vbCrLf & "Cannot delete data from " & sMessage
                    Case CompAndSync.OperationType.DataCreate
                        sMessage = vbCrLf & "Cannot insert data in " & sMessage
                    Case Else
                        ' DataDiffer is worded as an update, matching rows that exist on both
                        ' sides but hold different values.
                        sMessage = vbCrLf & "Cannot update data in " & sMessage
                End Select

            ' Any OperationType without its own case lands here; the message labels the object and
            ' the error on separate lines so the raw details are still reported even though no
            ' specific wording exists.
            Case Else
                sMessage = "Error message not formatted by GetErrorMessage function." & vbCrLf & _
                 "Object: " & ObjectOwnerName & vbCrLf & _
                 "Error: " & sError
        End Select

        ' The returned text may contain CRLF pairs, and for data operations it starts with one, so
        ' callers that log or display it see several lines.
        Return sMessage
    End Function

    ''' <summary>
    ''' Builds the rename description from one packed name by splitting it three times with
    ''' SeperateOwnerNameFromString and bracketing the pieces.
    ''' </summary>
    Private Function FormatRenamingString(ByVal ObjectOwnerName As String) As String
        Dim renamefrom As String = String.Empty
        Dim renameTo As String
        Dim temp As String = String.Empty
        Dim temp2 As String = String.Empty

        ' renameTo starts empty so that it holds a defined value until the second split call
        ' writes into it.
        renameTo = String.Empty

        ' The first split produces temp and the remainder temp2; each later call takes as its
        ' input the second piece produced by the call before it, so the three calls peel the
        ' packed string from left to right.
        SeperateOwnerNameFromString(ObjectOwnerName, temp, temp2)
        ' temp2 is passed both as the input and as the first output, so after this call it holds
        ' the second piece, and renameTo receives what remains.
        SeperateOwnerNameFromString(temp2, temp2, renameTo)
        ' renameTo likewise serves as both input and first output; the last remaining piece goes
        ' into renamefrom.
        SeperateOwnerNameFromString(renameTo, renameTo, renamefrom)

        ' Reassigning ObjectOwnerName only changes the local copy, because the parameter is ByVal;
        ' the caller's string is left unchanged. The three pieces are each wrapped in square
        ' brackets and joined by dots.
        ObjectOwnerName = "[" & temp & "]" & ".[" & temp2 & "]" & ".[" & renameTo & "]"

        ' Assigning to the function name sets the return value; if the splits yielded a, b, c and
        ' d in that order, the result reads "[a].[b].[c] to [d]".
        FormatRenamingString = ObjectOwnerName & " to [" & renamefrom & "]"
    End Function
End Class
