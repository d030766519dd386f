Option Strict Off
Option Explicit On

Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.FileReader
Imports Jalvaria.DBGhost.Features
Imports System.Xml
Imports System.IO

Partial Public Class CompAndSync

#Region "External Functions"

	''************************************************************************
	''Purpose   :	Returns a line of text for the given operation type and
	''				object owner/name
	''Inputs    :	optype          - operation type
	''             ObjectOwnerName - object owner name
	''Outputs   :	None
	''Returns   :	one line of text suitable for report output
       ''Externally Callable: yes
       ''************************************************************************
       Function GetReportMessage(ByVal optype As OperationType, ByVal ObjectOwnerName As String) As String

           ' Every branch of the Select below assigns strMessage, Case Else included, so the
           ' function never returns Nothing. Nearly every case chooses between two texts: a
           ' "Delta file updated to ..." form for a change written to the delta script, and a
           ' past-tense form for a change applied to the target. A new case should supply both
           ' forms.
           Dim bIsDeltaFile As Boolean
           ' Holds the one line the function returns. VB's Select Case runs only the first Case
           ' whose list matches optype and never falls through to the next Case, so exactly one
           ' assignment below runs per call.
           Dim strMessage As String
           ' In VB.NET both names take the type String from the single As clause. Only the
           ' UserAndRoleSeperate calls in the two role-membership cases fill them from
           ' ObjectOwnerName.
           Dim strUserName, strRoleName As String

           ' Only UserCreateWithinRole and UserDeleteFromRole read these two names; every other
           ' case prints ObjectOwnerName.
           strUserName = String.Empty
           ' Both names are locals reset on each call, so a role line can never carry a user or
           ' role name left over from an earlier call.
           strRoleName = String.Empty
           ' False is the default, so every task other than CompareAndSynchronize reports its
           ' changes as applied directly, whatever the target is called.
           bIsDeltaFile = False

           'variable bIsDelta file indicates weather current operation is in delta file or not
           'Assign true if database name is deltafile
           If g_oUserSettings.Task = ProcessTasks.CompareAndSynchronize Then
               ' Only the task and this name test decide between delta and direct wording; optype
               ' plays no part. String.Contains is ordinal and case-sensitive, so a target whose
               ' name spells the text in other letter case gets the direct wording. A target
               ' whose name holds the text anywhere, not only as its whole name, gets the delta
               ' wording.
               If g_oUserSettings.dbTarget.Contains("dbgtmpdb") Then
                   ' Worked example: with task CompareAndSynchronize and target Sales_dbgtmpdb,
                   ' optype TableCreate and name dbo.Orders give "Delta file updated to create
                   ' table dbo.Orders". With target Sales, the same call gives "Created table
                   ' dbo.Orders".
                   bIsDeltaFile = True
               End If
           End If

           'Set message text based on operation type/object:
           Select Case optype

               ' Every case here appends ObjectOwnerName with &, which treats Nothing as an empty
               ' string. A missing name therefore raises no error, and the line ends in a
               ' trailing space after the object kind, as in "Altered Aggregate Function ".
               Case OperationType.AggregateFunctionsAlter
                   ' This If, like the one in each two-text case below, reads the flag that was
                   ' fixed before the Select. The delta or direct wording is therefore settled
                   ' once and cannot change partway through a call.
                   If bIsDeltaFile Then
                       ' Worked example: for name dbo.Median this branch returns "Delta file
                       ' updated to alter Aggregate Function dbo.Median". The name is appended
                       ' exactly as passed, with no brackets, quoting or trimming added here.
                       strMessage = "Delta file updated to alter Aggregate Function " & ObjectOwnerName
                   Else
                       ' Each fixed text ends in a space and & adds nothing of its own, so that
                       ' space is the only separator between the object kind and the name, as in
                       ' "Altered Aggregate Function dbo.Median".
                       strMessage = "Altered Aggregate Function " & ObjectOwnerName
                   End If

               ' Aggregate functions, full-text indexes and full-text catalogs are the kinds whose
               ' change member is named with Alter. Most other kinds use a Differ member, yet both
               ' spellings print the same alter wording.
               Case OperationType.AggregateFunctionsCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Aggregate Function " & ObjectOwnerName
                   Else
                       strMessage = "Created Aggregate Function " & ObjectOwnerName
                   End If

               ' Only the verb changes between the three aggregate function cases. A drop of
               ' dbo.Median reads "Dropped Aggregate Function dbo.Median", or "Delta file updated
               ' to drop Aggregate Function dbo.Median" against a delta target.
               Case OperationType.AggregateFunctionsDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Aggregate Function " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Aggregate Function " & ObjectOwnerName
                   End If

               Case OperationType.RenameColumns
                   If bIsDeltaFile Then
                       ' Column renames are the only case whose wording does not follow the
                       ' create, alter and drop pattern. Both texts mention the IF EXISTS guard
                       ' and print the result of FormatRenamingString, not the raw name. The
                       ' direct form puts "from" before the name and the delta form does not, so
                       ' the two lines read differently around the name.
                       strMessage = "Delta file updated with IF EXISTS rename column " & FormatRenamingString(ObjectOwnerName)
                   Else
                       ' FormatRenamingString is called once per call, in the branch taken.
                       ' Nothing in this function catches exceptions, so an error raised there, or
                       ' in any helper called below, reaches the caller of GetReportMessage.
                       strMessage = "IF EXISTS rename column from " & FormatRenamingString(ObjectOwnerName)
                   End If
               ' Login is the one kind here with a create text only. Any other login-related
               ' OperationType value has no Case of its own and takes the Case Else line.
               Case OperationType.LoginCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Login " & ObjectOwnerName
                   Else
                       strMessage = "Created Login " & ObjectOwnerName
                   End If

               ' Full-text indexes come before full-text catalogs here, and each has alter, create
               ' and drop cases. The order of Cases matters only if two enum members share a
               ' numeric value; in that case the first Case listed wins.
               Case OperationType.FullTextIndexesAlter
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Full Text Index " & ObjectOwnerName
                   Else
                       strMessage = "Altered Full Text Index " & ObjectOwnerName
                   End If

               ' Worked example: with name dbo.Documents the delta branch gives "Delta file
               ' updated to create Full Text Index dbo.Documents". The text names no index
               ' separately, so the caller's argument alone decides what the line identifies.
               Case OperationType.FullTextIndexesCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Full Text Index " & ObjectOwnerName
                   Else
                       strMessage = "Created Full Text Index " & ObjectOwnerName
                   End If

               ' Full Text Index is written with each word capitalized in all three full-text
               ' index texts, and the catalog texts below use the same style.
               Case OperationType.FullTextIndexesDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Full Text Index " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Full Text Index " & ObjectOwnerName
                   End If

               Case OperationType.FullTextCatalogAlter
                   If bIsDeltaFile Then
                       'Delta file updated to alter Full Text Catalog
                       strMessage = "Delta file updated to alter Full Text Catalog " & ObjectOwnerName
                   Else
                       'Altered Full Text Catalog 
                       strMessage = "Altered Full Text Catalog " & ObjectOwnerName
                   End If

               ' A catalog create for ftCatalog reads "Created Full Text Catalog ftCatalog" in
               ' direct mode and "Delta file updated to create Full Text Catalog ftCatalog"
               ' against a delta target.
               Case OperationType.FullTextCatalogCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Full Text Catalog " & ObjectOwnerName
                   Else
                       strMessage = "Created Full Text Catalog " & ObjectOwnerName
                   End If

               Case OperationType.FullTextCatalogDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Full Text Catalog " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Full Text Catalog " & ObjectOwnerName
                   End If
               ' Partition functions and partition schemes each have create, differ and drop
               ' cases. For function pfByYear the direct create line is "Created Partition
               ' Function pfByYear".
               Case OperationType.PartitionFunctionsCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Partition Function " & ObjectOwnerName
                   Else
                       strMessage = "Created Partition Function " & ObjectOwnerName
                   End If
               ' Differ operations are printed with the verb "alter" here and in every other
               ' Differ case, so the word "differ" never appears in the report.
               Case OperationType.PartitionFunctionsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Partition Function " & ObjectOwnerName
                   Else
                       strMessage = "Altered Partition Function " & ObjectOwnerName
                   End If

               ' Dropping pfByYear against a delta target reads "Delta file updated to drop
               ' Partition Function pfByYear". Against any other target it reads "Dropped
               ' Partition Function pfByYear".
               Case OperationType.PartitionFunctionsDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Partition Function " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Partition Function " & ObjectOwnerName
                   End If

               ' The text for this kind prints "Partition Scheme", singular, so scheme psByYear
               ' gives "Created Partition Scheme psByYear" whatever the enum member's own wording.
               Case OperationType.PartitionSchemasCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Partition Scheme " & ObjectOwnerName
                   Else
                       strMessage = "Created Partition Scheme " & ObjectOwnerName
                   End If

               ' As with partition functions, the differ member prints alter, so a changed
               ' psByYear reads "Altered Partition Scheme psByYear" in direct mode.
               Case OperationType.PartitionSchemasDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Partition Scheme " & ObjectOwnerName
                   Else
                       strMessage = "Altered Partition Scheme " & ObjectOwnerName
                   End If
               Case OperationType.PartitionSchemasDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Partition Scheme " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Partition Scheme " & ObjectOwnerName
                   End If


               ' Synonyms follow the create, differ, drop order. For synonym dbo.Cust the three
               ' direct lines are "Created Synonym dbo.Cust", "Altered Synonym dbo.Cust" and
               ' "Dropped Synonym dbo.Cust".
               Case OperationType.SynonymsCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Synonym " & ObjectOwnerName
                   Else
                       strMessage = "Created Synonym " & ObjectOwnerName
                   End If
               Case OperationType.SynonymsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Synonym " & ObjectOwnerName
                   Else
                       strMessage = "Altered Synonym " & ObjectOwnerName
                   End If
               Case OperationType.SynonymsDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Synonym " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Synonym " & ObjectOwnerName
                   End If
               ' The Service Broker cases spell out the full object kind after "Service Broker".
               ' For each kind they list create, drop and differ in that order, unlike the create,
               ' differ, drop order used for synonyms above.
               Case OperationType.ServiceBrokerRemoteSrvBindingsCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Service Broker Remote Service Binding " & ObjectOwnerName
                   Else
                       strMessage = "Created Service Broker Remote Service Binding " & ObjectOwnerName
                   End If

               Case OperationType.ServiceBrokerRemoteSrvBindingsDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Service Broker Remote Service Binding " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Service Broker Remote Service Binding " & ObjectOwnerName
                   End If

               ' A changed binding named bindToRemote reads "Altered Service Broker Remote Service
               ' Binding bindToRemote" directly. Against a delta target it carries the "Delta file
               ' updated to alter" prefix instead.
               Case OperationType.ServiceBrokerRemoteSrvBindingsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Service Broker Remote Service Binding " & ObjectOwnerName
                   Else
                       strMessage = "Altered Service Broker Remote Service Binding " & ObjectOwnerName
                   End If

               ' Routes, services, queues, contracts and message types each reuse this three-case
               ' block, differing only in the kind word that follows "Service Broker".
               Case OperationType.ServiceBrokerRoutesCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Service Broker Route " & ObjectOwnerName
                   Else
                       strMessage = "Created Service Broker Route " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerRoutesDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Service Broker Route " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Service Broker Route " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerRoutesDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Service Broker Route " & ObjectOwnerName
                   Else
                       strMessage = "Altered Service Broker Route " & ObjectOwnerName
                   End If


               Case OperationType.ServiceBrokerServicesCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Service Broker Service " & ObjectOwnerName
                   Else
                       strMessage = "Created Service Broker Service " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerServicesDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Service Broker Service " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Service Broker Service " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerServicesDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Service Broker Service " & ObjectOwnerName
                   Else
                       strMessage = "Altered Service Broker Service " & ObjectOwnerName
                   End If
               ' Worked example: a queue named dbo.OrderQueue gives "Created Service Broker Queue
               ' dbo.OrderQueue" directly and "Delta file updated to create Service Broker Queue
               ' dbo.OrderQueue" against a delta target.
               Case OperationType.ServiceBrokerQsCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Service Broker Queue " & ObjectOwnerName
                   Else
                       strMessage = "Created Service Broker Queue " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerQsDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Service Broker Queue " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Service Broker Queue " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerQsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Service Broker Queue " & ObjectOwnerName
                   Else
                       strMessage = "Altered Service Broker Queue " & ObjectOwnerName
                   End If


               Case OperationType.ServiceBrokerContractsCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Service Broker Contract " & ObjectOwnerName
                   Else
                       strMessage = "Created Service Broker Contract " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerContractsDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Service Broker Contract " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Service Broker Contract " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerContractsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Service Broker Contract " & ObjectOwnerName
                   Else
                       strMessage = "Altered Service Broker Contract " & ObjectOwnerName
                   End If


               ' Message type texts carry a two-word kind, so a drop of //Orders/Submit reads
               ' "Dropped Service Broker Message Type //Orders/Submit". The name is joined
               ' unchanged, slashes included.
               Case OperationType.ServiceBrokerMessageTypesCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Service Broker Message Type " & ObjectOwnerName
                   Else
                       strMessage = "Created Service Broker Message Type " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerMessageTypesDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Service Broker Message Type " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Service Broker Message Type " & ObjectOwnerName
                   End If
               Case OperationType.ServiceBrokerMessageTypesDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Service Broker Message Type " & ObjectOwnerName
                   Else
                       strMessage = "Altered Service Broker Message Type " & ObjectOwnerName
                   End If

               ' DDL triggers have their own three cases, apart from the table trigger cases
               ' further down. Their lines say "DDL Trigger", while table trigger lines say only
               ' "trigger".
               Case OperationType.DDLTriggerCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create DDL Trigger " & ObjectOwnerName
                   Else
                       strMessage = "Created DDL Trigger " & ObjectOwnerName
                   End If
               Case OperationType.DDLTriggerDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop DDL Trigger " & ObjectOwnerName
                   Else
                       strMessage = "Dropped DDL Trigger " & ObjectOwnerName
                   End If
               Case OperationType.DDLTriggersDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter DDL Trigger " & ObjectOwnerName
                   Else
                       strMessage = "Altered DDL Trigger " & ObjectOwnerName
                   End If
               ' XML schema collections follow create, differ, drop. A collection dbo.OrderSchema
               ' gives "Created XML Schema Collection dbo.OrderSchema" in direct mode.
               Case OperationType.XMLSchemaCollectionCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create XML Schema Collection " & ObjectOwnerName
                   Else
                       strMessage = "Created XML Schema Collection " & ObjectOwnerName
                   End If
               Case OperationType.XMLSchemaCollectionDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter XML Schema Collection " & ObjectOwnerName
                   Else
                       strMessage = "Altered XML Schema Collection " & ObjectOwnerName
                   End If
               Case OperationType.XMLSchemaCollectionDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop XML Schema Collection " & ObjectOwnerName
                   Else
                       strMessage = "Dropped XML Schema Collection " & ObjectOwnerName
                   End If

               ' The kind word "schema" is lower case in both texts here, while most kinds above
               ' are capitalized. The lines are built exactly as written, so an exact-text search
               ' over the report has to use the same case.
               Case OperationType.SchemaCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create schema " & ObjectOwnerName
                   Else
                       strMessage = "Created schema " & ObjectOwnerName
                   End If
               Case OperationType.SchemaDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter schema " & ObjectOwnerName
                   Else
                       strMessage = "Altered schema " & ObjectOwnerName
                   End If
               Case OperationType.SchemaDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop schema " & ObjectOwnerName
                   Else
                       strMessage = "Dropped schema " & ObjectOwnerName
                   End If

               ' Assemblies list differ before create and drop; with distinct enum values the
               ' order of these Cases changes nothing. An assembly named OrderLib changed in place
               ' reads "Altered assembly OrderLib".
               Case OperationType.AssemblyDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter assembly " & ObjectOwnerName
                   Else
                       strMessage = "Altered assembly " & ObjectOwnerName
                   End If
               Case OperationType.AssemblyCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create assembly " & ObjectOwnerName
                   Else
                       strMessage = "Created assembly " & ObjectOwnerName
                   End If
               Case OperationType.AssemblyDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop assembly " & ObjectOwnerName
                   Else
                       strMessage = "Dropped assembly " & ObjectOwnerName
                   End If

               ' Eleven object kinds share one text for each action, so the line does not say
               ' whether the property belongs to a table, view, procedure, sequence or another
               ' object. ObjectOwnerName is the only part that tells them apart. A new
               ' extended-property kind has to go into all three lists here or it falls through
               ' to Case Else.
               Case OperationType.TableExtPropCreate, OperationType.TableSubObjExtPropCreate,
                   OperationType.DBExtPropCreate, OperationType.UDDTExtPropCreate,
                   OperationType.DefaultExtPropCreate, OperationType.RuleExtPropCreate,
                   OperationType.ViewExtPropCreate, OperationType.UDFExtPropCreate,
                   OperationType.SPExtPropCreate, OperationType.AggFuncExtPropCreate,
                   OperationType.SequenceObjectExtPropCreate
                   ' A Case with a comma list matches when optype equals any member in it, so this
                   ' one branch serves all eleven create kinds. Whether the property sits on the
                   ' database or on a stored procedure, the line starts "Created extended
                   ' property".
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create extended property " & ObjectOwnerName
                   Else
                       strMessage = "Created extended property " & ObjectOwnerName
                   End If
               ' All eleven Differ kinds share the "alter extended property" text, just as the
               ' Create and Drop lists do.
               Case OperationType.TableExtPropDiffer, OperationType.TableSubObjExtPropDiffer,
                   OperationType.DBExtPropDiffer, OperationType.UDDTExtPropDiffer,
                   OperationType.DefaultExtPropDiffer, OperationType.RuleExtPropDiffer,
                   OperationType.ViewExtPropDiffer, OperationType.UDFExtPropDiffer,
                   OperationType.SPExtPropDiffer, OperationType.AggFuncExtPropDiffer,
                   OperationType.SequenceObjectExtPropDiffer
                   ' Worked example: for any name N this branch returns "Altered extended property
                   ' N" directly, or "Delta file updated to alter extended property N" against a
                   ' delta target.
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter extended property " & ObjectOwnerName
                   Else
                       strMessage = "Altered extended property " & ObjectOwnerName
                   End If
               Case OperationType.TableExtPropDrop, OperationType.TableSubObjExtPropDrop,
                   OperationType.DBExtPropDrop, OperationType.UDDTExtPropDrop,
                   OperationType.DefaultExtPropDrop, OperationType.RuleExtPropDrop,
                   OperationType.ViewExtPropDrop, OperationType.UDFExtPropDrop,
                   OperationType.SPExtPropDrop, OperationType.AggFuncExtPropDrop,
                   OperationType.SequenceObjectExtPropDrop
                   ' The drop list names the same eleven object kinds, each with its Drop member,
                   ' in the same order as the two lists above.
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop extended property " & ObjectOwnerName
                   Else
                       strMessage = "Dropped extended property " & ObjectOwnerName
                   End If

               ' PermissionsAll gives no object kind, unlike the table, view, stored procedure
               ' and function variants that follow it.
               Case OperationType.PermissionsAll
                   ' Worked example: PermissionsAll with name dbo.Orders gives "Altered
                   ' Permissions dbo.Orders". The P is capital here, while the four
                   ' object-specific texts below use lower-case "permissions on".
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Permissions " & ObjectOwnerName
                   Else
                       strMessage = "Altered Permissions " & ObjectOwnerName
                   End If
               ' Every permission case uses alter in both texts, and this function has no create
               ' or drop wording for permissions. Each permissions line therefore reads as an
               ' alteration, whatever changed.
               Case OperationType.PermissionsTable
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter permissions on Table " & ObjectOwnerName
                   Else
                       strMessage = "Altered permissions on Table " & ObjectOwnerName
                   End If
               Case OperationType.PermissionsView
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter permissions on View " & ObjectOwnerName
                   Else
                       strMessage = "Altered permissions on View " & ObjectOwnerName
                   End If
               ' For a stored procedure dbo.GetOrders the delta text is "Delta file updated to
               ' alter permissions on Stored Procedure dbo.GetOrders".
               Case OperationType.PermissionsStoredProc
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter permissions on Stored Procedure " & ObjectOwnerName
                   Else
                       strMessage = "Altered permissions on Stored Procedure " & ObjectOwnerName
                   End If
               ' Here "User Defined Function" is capitalized, while the UDF create, alter and drop
               ' texts further down spell "user defined function" in lower case.
               Case OperationType.PermissionsUDF
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter permissions on User Defined Function " & ObjectOwnerName
                   Else
                       strMessage = "Altered permissions on User Defined Function " & ObjectOwnerName
                   End If
               ' Users and roles have create and delete cases but no differ text of their own.
               ' Their permission changes are reported through the three permission cases further
               ' down.
               Case OperationType.UserCreate
                   If bIsDeltaFile Then
                       'Delta file update to create user
                       strMessage = "Delta file updated to create user " & ObjectOwnerName
                   Else
                       'Created user
                       strMessage = "Created user " & ObjectOwnerName
                   End If

               ' The enum member says Delete but the text says drop. RoleDelete and DefaultDelete
               ' do the same.
               Case OperationType.UserDelete
                   If bIsDeltaFile Then
                       'Delta file update to drop user
                       strMessage = "Delta file updated to drop user " & ObjectOwnerName
                   Else
                       'Dropped user
                       strMessage = "Dropped user " & ObjectOwnerName
                   End If

               ' For role app_readers the direct create line is "Created role app_readers". Users
               ' and roles use lower-case kind words in all four of their single-name cases.
               Case OperationType.RoleCreate
                   If bIsDeltaFile Then
                       'Delta file update to create role
                       strMessage = "Delta file updated to create role " & ObjectOwnerName
                   Else
                       'Created Role
                       strMessage = "Created role " & ObjectOwnerName
                   End If

               Case OperationType.RoleDelete
                   If bIsDeltaFile Then
                       'Delta file update to drop role
                       strMessage = "Delta file updated to drop role " & ObjectOwnerName
                   Else
                       'Dropped role
                       strMessage = "Dropped role " & ObjectOwnerName
                   End If

               ' The delta text says "create user ... to role", but the direct text says "Added
               ' user ... to role". Both texts use the names from the split, not the raw
               ' argument.
               Case OperationType.UserCreateWithinRole
                   ' This call must come before the If, because both messages below print
                   ' strUserName and strRoleName, never ObjectOwnerName. If the split leaves
                   ' either one unset, it keeps the empty string set at the top, and the line
                   ' reads like "Added user  to role ".
                   UserAndRoleSeperate(strUserName, strRoleName, ObjectOwnerName)
                   ' Worked example: if the split yields user appUser and role db_datareader, the
                   ' delta line is "Delta file updated to create user appUser to role
                   ' db_datareader" and the direct line is "Added user appUser to role
                   ' db_datareader".
                   If bIsDeltaFile Then
                       'Delta file update to create User in Role
                       strMessage = "Delta file updated to create user " & strUserName & " to role " & strRoleName
                   Else
                       'Added User in Role
                       strMessage = "Added user " & strUserName & " to role " & strRoleName
                   End If

               ' Removing a member is one of only two cases that print two names. The delta and
               ' direct texts differ only in the verb form.
               Case OperationType.UserDeleteFromRole
                   UserAndRoleSeperate(strUserName, strRoleName, ObjectOwnerName)
                   ' Worked example: with user appUser and role db_datareader, the direct line is
                   ' "Dropped user appUser from role db_datareader" and the delta line is "Delta
                   ' file updated to drop user appUser from role db_datareader".
                   If bIsDeltaFile Then
                       'Delta file update to drop user from role
                       strMessage = "Delta file updated to drop user " & strUserName & " from role " & strRoleName
                   Else
                       'Deleted user from role
                       strMessage = "Dropped user " & strUserName & " from role " & strRoleName
                   End If

               ' These three permission cases differ only in the noun.
               ' UserAndRolePermissionsDiffer covers either kind of principal and prints
               ' "User/Role".
               Case OperationType.UserAndRolePermissionsDiffer
                   ' Worked example: for principal appUser this case gives "Altered permissions
                   ' for User/Role appUser". The slash is part of the fixed text, so the line does
                   ' not show which kind of principal appUser is.
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter permissions for User/Role " & ObjectOwnerName
                   Else
                       strMessage = "Altered permissions for User/Role " & ObjectOwnerName
                   End If
               Case OperationType.UserPermissionsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter permissions for User " & ObjectOwnerName
                   Else
                       strMessage = "Altered permissions for User " & ObjectOwnerName
                   End If
               ' The role form differs from the user form above only in its last word, so a role
               ' app_readers reads "Altered permissions for Role app_readers".
               Case OperationType.RolePermissionsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter permissions for Role " & ObjectOwnerName
                   Else
                       strMessage = "Altered permissions for Role " & ObjectOwnerName
                   End If

               ' Defaults have create, delete and differ members. A default dbo.ZeroDefault reads
               ' "Created default dbo.ZeroDefault" in direct mode, with the kind word in lower
               ' case as for schemas.
               Case OperationType.DefaultCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create default " & ObjectOwnerName
                   Else
                       strMessage = "Created default " & ObjectOwnerName
                   End If
               Case OperationType.DefaultDelete
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop default " & ObjectOwnerName
                   Else
                       strMessage = "Dropped default " & ObjectOwnerName
                   End If
               Case OperationType.DefaultsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter default " & ObjectOwnerName
                   Else
                       strMessage = "Altered default " & ObjectOwnerName
                   End If

               ' Worked example: a type dbo.PhoneNumber gives "Created User Defined Data Type
               ' dbo.PhoneNumber" directly, with each word of the kind capitalized.
               Case OperationType.UserDefinedDataTypesCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create User Defined Data Type " & ObjectOwnerName
                   Else
                       strMessage = "Created User Defined Data Type " & ObjectOwnerName
                   End If
               ' The member UserDefinedDataTypesdrop is written with a lower-case d. VB
               ' identifiers are case-insensitive, so it still matches the enum member whatever
               ' case the enum declares it in.
               Case OperationType.UserDefinedDataTypesdrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop User Defined Data Type " & ObjectOwnerName
                   Else
                       strMessage = "Dropped User Defined Data Type " & ObjectOwnerName
                   End If
               Case OperationType.UserDefinedDataTypesDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter User Defined Data Type " & ObjectOwnerName
                   Else
                       strMessage = "Altered User Defined Data Type " & ObjectOwnerName
                   End If
               ' Sequence objects follow create, drop, differ. A sequence dbo.OrderNumbers gives
               ' "Created Sequence Object dbo.OrderNumbers", or "Delta file updated to create
               ' Sequence Object dbo.OrderNumbers" against a delta target.
               Case OperationType.SequenceObjectCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Sequence Object " & ObjectOwnerName
                   Else
                       strMessage = "Created Sequence Object " & ObjectOwnerName
                   End If
               Case OperationType.SequenceObjectDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Sequence Object " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Sequence Object " & ObjectOwnerName
                   End If
               Case OperationType.SequenceObjectDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Sequence Object " & ObjectOwnerName
                   Else
                       strMessage = "Altered Sequence Object " & ObjectOwnerName
                   End If

               ' Rules follow create, drop, differ, and Rule is capitalized in their texts, so a
               ' rule dbo.PositiveRule reads "Dropped Rule dbo.PositiveRule" when dropped
               ' directly.
               Case OperationType.RuleCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create Rule " & ObjectOwnerName
                   Else
                       strMessage = "Created Rule " & ObjectOwnerName
                   End If
               Case OperationType.RuleDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop Rule " & ObjectOwnerName
                   Else
                       strMessage = "Dropped Rule " & ObjectOwnerName
                   End If
               Case OperationType.RulesDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter Rule " & ObjectOwnerName
                   Else
                       strMessage = "Altered Rule " & ObjectOwnerName
                   End If

               ' The table cases cover the table as a whole. Changes to columns, checks, keys,
               ' indexes, foreign keys and triggers have their own cases below, each printing its
               ' own kind word.
               Case OperationType.TablesDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter table " & ObjectOwnerName
                   Else
                       strMessage = "Altered table " & ObjectOwnerName
                   End If
               Case OperationType.TableCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create table " & ObjectOwnerName
                   Else
                       strMessage = "Created table " & ObjectOwnerName
                   End If
               Case OperationType.TableDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop table " & ObjectOwnerName
                   Else
                       strMessage = "Dropped table " & ObjectOwnerName
                   End If

               ' This is reported as a constraint rename, although the enum member speaks of
               ' keys. Unlike RenameColumns, the name is printed as given and does not pass
               ' through FormatRenamingString.
               Case OperationType.KeysNeedRenaming
                   ' Worked example: name dbo.PK_Orders gives "Renamed constraint dbo.PK_Orders".
                   ' A single name is printed, so the line shows both the old and the new name
                   ' only if the caller puts both into the argument.
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to rename constraint " & ObjectOwnerName
                   Else
                       strMessage = "Renamed constraint " & ObjectOwnerName
                   End If

               ' Column texts join the name as passed, as in "Created column dbo.Orders.ShipDate",
               ' whereas RenameColumns sends its name through FormatRenamingString first.
               Case OperationType.ColumnCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create column " & ObjectOwnerName
                   Else
                       strMessage = "Created column " & ObjectOwnerName
                   End If
               Case OperationType.ColumnsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter column " & ObjectOwnerName
                   Else
                       strMessage = "Altered column " & ObjectOwnerName
                   End If
               Case OperationType.ColumnDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop column " & ObjectOwnerName
                   Else
                       strMessage = "Dropped column " & ObjectOwnerName
                   End If

               ' Check constraints print "check constraint" in lower case. A new check CK_Qty
               ' reads "Created check constraint CK_Qty", or "Delta file updated to create check
               ' constraint CK_Qty" against a delta target.
               Case OperationType.CheckCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create check constraint " & ObjectOwnerName
                   Else
                       strMessage = "Created check constraint " & ObjectOwnerName
                   End If
               Case OperationType.CheckDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop check constraint " & ObjectOwnerName
                   Else
                       strMessage = "Dropped check constraint " & ObjectOwnerName
                   End If
               Case OperationType.ChecksDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter check constraint " & ObjectOwnerName
                   Else
                       strMessage = "Altered check constraint " & ObjectOwnerName
                   End If

               ' Key texts use the word "key", while KeysNeedRenaming above prints "constraint",
               ' so creating and renaming the same object give lines with different kind words.
               Case OperationType.KeyCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create key " & ObjectOwnerName
                   Else
                       strMessage = "Created key " & ObjectOwnerName
                   End If
               Case OperationType.KeyDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop key " & ObjectOwnerName
                   Else
                       strMessage = "Dropped key " & ObjectOwnerName
                   End If
               Case OperationType.KeysDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter key " & ObjectOwnerName
                   Else
                       strMessage = "Altered key " & ObjectOwnerName
                   End If

               ' The IndexOnView cases further down produce these same three texts. Two different
               ' optype values can therefore yield identical report lines, such as "Created index
               ' IX_Orders_Date" for either.
               Case OperationType.IndexCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create index " & ObjectOwnerName
                   Else
                       strMessage = "Created index " & ObjectOwnerName
                   End If
               Case OperationType.IndexesDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter index " & ObjectOwnerName
                   Else
                       strMessage = "Altered index " & ObjectOwnerName
                   End If
               Case OperationType.IndexDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop index " & ObjectOwnerName
                   Else
                       strMessage = "Dropped index " & ObjectOwnerName
                   End If

               ' Foreign keys have their own cases, printing "foreign key", separate from the
               ' "key" cases above. FK_Orders_Customers dropped directly reads "Dropped foreign
               ' key FK_Orders_Customers".
               Case OperationType.ForeignKeyCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create foreign key " & ObjectOwnerName
                   Else
                       strMessage = "Created foreign key " & ObjectOwnerName
                   End If
               Case OperationType.ForeignKeyDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop foreign key " & ObjectOwnerName
                   Else
                       strMessage = "Dropped foreign key " & ObjectOwnerName
                   End If
               Case OperationType.ForeignKeysDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter foreign key " & ObjectOwnerName
                   Else
                       strMessage = "Altered foreign key " & ObjectOwnerName
                   End If

               ' These are the table trigger cases. A trigger dbo.trgOrders changed in place reads
               ' "Altered trigger dbo.trgOrders", with no "DDL" in the kind word.
               Case OperationType.TriggerCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create trigger " & ObjectOwnerName
                   Else
                       strMessage = "Created trigger " & ObjectOwnerName
                   End If
               Case OperationType.TriggersDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter trigger " & ObjectOwnerName
                   Else
                       strMessage = "Altered trigger " & ObjectOwnerName
                   End If
               Case OperationType.TriggerDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop trigger " & ObjectOwnerName
                   Else
                       strMessage = "Dropped trigger " & ObjectOwnerName
                   End If

               ' Worked example: creating dbo.GetOrders against a delta target gives "Delta file
               ' updated to create stored procedure dbo.GetOrders". Against any other target it
               ' gives "Created stored procedure dbo.GetOrders".
               Case OperationType.SPCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create stored procedure " & ObjectOwnerName
                   Else
                       strMessage = "Created stored procedure " & ObjectOwnerName
                   End If
               Case OperationType.SPsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter stored procedure " & ObjectOwnerName
                   Else
                       strMessage = "Altered stored procedure " & ObjectOwnerName
                   End If
               Case OperationType.SPDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop stored procedure " & ObjectOwnerName
                   Else
                       strMessage = "Dropped stored procedure " & ObjectOwnerName
                   End If

               ' The function kind is in lower case in all three texts here, so dbo.fnTotal
               ' dropped directly reads "Dropped user defined function dbo.fnTotal".
               Case OperationType.UDFCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create user defined function " & ObjectOwnerName
                   Else
                       strMessage = "Created user defined function " & ObjectOwnerName
                   End If
               Case OperationType.UDFsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter user defined function " & ObjectOwnerName
                   Else
                       strMessage = "Altered user defined function " & ObjectOwnerName
                   End If
               Case OperationType.UDFDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop user defined function " & ObjectOwnerName
                   Else
                       strMessage = "Dropped user defined function " & ObjectOwnerName
                   End If

               ' Views follow create, differ, drop. A view dbo.vOrders gives "Created view
               ' dbo.vOrders", "Altered view dbo.vOrders" or "Dropped view dbo.vOrders" in direct
               ' mode.
               Case OperationType.ViewCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create view " & ObjectOwnerName
                   Else
                       strMessage = "Created view " & ObjectOwnerName
                   End If
               Case OperationType.ViewsDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter view " & ObjectOwnerName
                   Else
                       strMessage = "Altered view " & ObjectOwnerName
                   End If
               Case OperationType.ViewDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop view " & ObjectOwnerName
                   Else
                       strMessage = "Dropped view " & ObjectOwnerName
                   End If

               ' Indexes on views print the same text as table indexes, so only the name tells
               ' the reader which kind of object was indexed.
               Case OperationType.IndexOnViewCreate
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to create index " & ObjectOwnerName
                   Else
                       strMessage = "Created index " & ObjectOwnerName
                   End If
               Case OperationType.IndexOnViewDiffer
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to alter index " & ObjectOwnerName
                   Else
                       strMessage = "Altered index " & ObjectOwnerName
                   End If
               Case OperationType.IndexOnViewDrop
                   If bIsDeltaFile Then
                       strMessage = "Delta file updated to drop index " & ObjectOwnerName
                   Else
                       strMessage = "Dropped index " & ObjectOwnerName
                   End If
               ' The data cases describe changes to rows rather than to schema objects. They use
               ' delete, insert and update in place of the drop, create and alter words used for
               ' objects.
               Case OperationType.DataDrop
                   If bIsDeltaFile Then
                       ' The three data-row cases print the result of
                       ' GetOwnerTableName(ObjectOwnerName), not the argument as given. No
                       ' schema-object case does this.
                       strMessage = "Delta file updated to delete rows in " & GetOwnerTableName(ObjectOwnerName)
                   Else
                       ' GetOwnerTableName runs once per call, in the branch taken, and & joins
                       ' its result. An empty or Nothing result therefore leaves the line as
                       ' "Deleted rows in " with a trailing space.
                       strMessage = "Deleted rows in " & GetOwnerTableName(ObjectOwnerName)
                   End If
               Case OperationType.DataCreate
                   If bIsDeltaFile Then
                       ' Worked example: if GetOwnerTableName returns dbo.Orders, this branch
                       ' gives "Delta file updated to insert rows in dbo.Orders", and the direct
                       ' branch gives "Inserted rows in dbo.Orders".
                       strMessage = "Delta file updated to insert rows in " & GetOwnerTableName(ObjectOwnerName)
                   Else
                       strMessage = "Inserted rows in " & GetOwnerTableName(ObjectOwnerName)
                   End If
               Case OperationType.DataDiffer
                   If bIsDeltaFile Then
                       ' With the same table, the delta line reads "Delta file updated to update
                       ' rows in dbo.Orders" and the direct line reads "Updated rows in
                       ' dbo.Orders".
                       strMessage = "Delta file updated to update rows in " & GetOwnerTableName(ObjectOwnerName)
                   Else
                       strMessage = "Updated rows in " & GetOwnerTableName(ObjectOwnerName)
                   End If
               ' Worked example: if GetOwnerTableName returns dbo.Orders, this case gives "Related
               ' Data for dbo.Orders" in both delta and direct runs.
               Case OperationType.DataRelated
                   ' DataRelated is the only case with a single text. It reads the same whether
                   ' or not the target is the delta database, and no verb says what was done to
                   ' the rows.
                   strMessage = "Related Data for " & GetOwnerTableName(ObjectOwnerName)

               ' Case Else also catches a value that is not defined in OperationType at all. A VB
               ' enum variable can hold any number of its underlying type, and such a value is
               ' printed as that number.
               Case Else
                   ' Any OperationType without its own Case ends up here and does not raise an
                   ' error, so a new enum member with no case still produces a report line.
                   ' Joining the enum with & gives its numeric value, not its member name, so the
                   ' line reads like "no message defined for action 57 on object ...".
                   strMessage = "Function GetReportMessage has no message defined for action " & optype & " on object " & ObjectOwnerName

           End Select

           ' The texts built above contain no line break. A break can appear in the line only if
           ' one is present in the name passed in.
           Return strMessage
       End Function

#End Region

   End Class 'CompAndSync
