' Maps a comparison outcome, given as an OperationType value, to three fixed English strings: a
' prefix for a report line, a title for a selection screen, and an instruction telling the user
' what to tick. The single private Sub takes the enum by value and returns its results through
' three ByRef String parameters, so one call fills all three. Most kinds of database object get a
' create, a drop and a differ Case, while extended properties on many owner kinds share grouped
' Cases. The method changes no fields of the class, and apart from its arguments it reads only two
' DBStrings members.
Partial Public Class CompAndSync

#Region " Helper Functions "

    ''' <summary>
    ''' Each matched Case assigns all three outputs, so after a matched call none of them keeps the
    ''' caller's earlier content. The Select has no Case Else. An OperationType member not named in
    ''' any Case, or an integer cast to OperationType that matches no member, leaves all three
    ''' variables exactly as they were passed in. For a String that was declared but never assigned,
    ''' that value is Nothing. Callers that cannot rule this out should set defaults before the
    ''' call.
    ''' </summary>
    Private Sub GetOperationTypeMessages(ByVal optType As OperationType, ByRef ReportMessage As String, ByRef ScreenTitle As String, ByRef ScreenMessage As String)
        ' Select Case runs only the first Case whose value list contains optType. If a member were
        ' ever listed in two Cases, the later one could never be reached, so a new member belongs
        ' in exactly one Case. Given that rule, the order of the Cases has no effect on the
        ' result.
        Select Case optType

            ' Aggregate functions, full text indexes and full text catalogs name their differ
            ' member with Alter and use Alter as the instruction verb. Most other kinds in this
            ' Select use a Differ member with Change as the verb.
            Case OperationType.AggregateFunctionsAlter
                ' All report prefixes except the two role-membership ones end in a colon and a
                ' space. Text concatenated onto the prefix therefore stays separated from the
                ' label.
                ReportMessage = "Aggregate Function Is Different: "
                ' Titles name the kind in the plural and say where the difference lies. The three
                ' usual forms are 'are missing from the Target DB', 'Extra ... found in the Target
                ' DB' and 'are different'.
                ScreenTitle = "Aggregate Functions are different"
                ' Every literal instruction in this Select begins with 'Tick those', followed by
                ' the plural kind and the action. Only the two duplicate cases take their
                ' instruction from DBStrings instead of a literal.
                ScreenMessage = "Tick those Aggregate Functions you wish to Alter"

            ' Most create cases follow the template 'X missing: ', 'Xs are missing from the Target
            ' DB', 'Tick those Xs you wish to Create'. Copy that pattern when adding a create
            ' member for a new kind.
            Case OperationType.AggregateFunctionsCreate
                ReportMessage = "Aggregate Function missing: "
                ScreenTitle = "Aggregate Functions are missing from the Target DB"
                ScreenMessage = "Tick those Aggregate Functions you wish to Create"

            ' Drop report prefixes come in several wordings across this Select. Examples are the
            ' long '... found in the target database that is not in the source: ', the short
            ' 'Extra ... found: ', and a few '... in database but not in source: ' variants. Most
            ' drop titles read 'Extra Xs found in the Target DB'.
            Case OperationType.AggregateFunctionsDrop
                ReportMessage = "Aggregate Function found in the target database that is not in the source: "
                ScreenTitle = "Extra Aggregate Functions found in the Target DB"
                ScreenMessage = "Tick those Aggregate Functions you wish to Drop"

            ' RenameColumns stands apart from the column create, drop and differ members further
            ' down, and its instruction verb is Rename. KeysNeedRenaming, further down, is the
            ' other renaming case, and it covers constraints.
            Case OperationType.RenameColumns
                ReportMessage = "Column requires renaming: "
                ScreenTitle = "Columns require renaming"
                ScreenMessage = "Tick those Columns you wish to Rename"

            ' LoginCreate is the only login member handled in this Select. No login text exists
            ' here for drop or differ outcomes.
            Case OperationType.LoginCreate
                ReportMessage = "Login Is Missing: "
                ScreenTitle = "Logins are missing from the Target DB"
                ScreenMessage = "Tick those Logins you wish to Create"

            ' Full text indexes and catalogs each get an Alter, Create and Drop triple with Alter
            ' first, the same layout as the aggregate function block above.
            Case OperationType.FullTextIndexesAlter
                ReportMessage = "Full Text Index Is Different: "
                ScreenTitle = "Full Text Indexes are different"
                ScreenMessage = "Tick those Full Text Indexes you wish to Alter"

            Case OperationType.FullTextIndexesCreate
                ReportMessage = "Full Text Index missing: "
                ScreenTitle = "Full Text Indexes are missing from the Target DB"
                ScreenMessage = "Tick those Full Text Indexes you wish to Create"

            Case OperationType.FullTextIndexesDrop
                ReportMessage = "Full Text Index found in the target database that is not in the source: "
                ScreenTitle = "Extra Full Text Indexes found in the Target DB"
                ScreenMessage = "Tick those Full Text Indexes you wish to Drop"

                'Full Text Catalogues
            Case OperationType.FullTextCatalogAlter
                ' The catalog members are spelled singular, as in FullTextCatalogAlter, while the
                ' index members are plural, as in FullTextIndexesAlter. The display strings use
                ' the plural in titles and instructions either way.
                ReportMessage = "Full Text Catalog Is Different: "
                ScreenTitle = "Full Text Catalogs are different"
                ScreenMessage = "Tick those Full Text Catalogs you wish to Alter"

            Case OperationType.FullTextCatalogCreate
                ReportMessage = "Full Text Catalog missing: "
                ScreenTitle = "Full Text Catalogs are missing from the Target DB"
                ScreenMessage = "Tick those Full Text Catalogs you wish to Create"

            Case OperationType.FullTextCatalogDrop
                ReportMessage = "Full Text Catalog found in the target database that is not in the source: "
                ScreenTitle = "Extra Full Text Catalogs found in the Target DB"
                ScreenMessage = "Tick those Full Text Catalogs you wish to Drop"


            ' This one Case lists ten OperationType members, one per owner kind, and they all
            ' share the same three strings. As a result, the text does not say which kind of
            ' object owns the missing property: DBExtPropCreate and SPExtPropCreate both yield
            ' 'Extended Property missing: '. TableSubObjExtPropCreate is grouped here, but
            ' TableExtPropCreate has its own Case further down with 'on table' wording.
            Case OperationType.TableSubObjExtPropCreate, _
                OperationType.DBExtPropCreate, _
                OperationType.UDDTExtPropCreate, _
                OperationType.DefaultExtPropCreate, _
                OperationType.RuleExtPropCreate, _
                OperationType.ViewExtPropCreate, _
                OperationType.UDFExtPropCreate, _
                OperationType.SPExtPropCreate, _
                OperationType.AggFuncExtPropCreate, _
                OperationType.SequenceObjectExtPropCreate

                ReportMessage = "Extended Property missing: "
                ScreenTitle = "Extended Properties are missing from the Target DB"
                ScreenMessage = "Tick those Extended Properties you wish to Create"

            ' Ten differ members map to one set of strings here. Worked trace: UDDTExtPropDiffer
            ' matches this Case and sets ReportMessage to 'Extended Property Is Different: '.
            ' TableExtPropDiffer is not in this list, so it reaches its own Case and gets
            ' 'Extended Property on table is different: '. A new owner kind must be appended to
            ' this list, or its differ member would fall through with no text set.
            Case OperationType.TableSubObjExtPropDiffer, _
                OperationType.DBExtPropDiffer, _
                OperationType.UDDTExtPropDiffer, _
                OperationType.DefaultExtPropDiffer, _
                OperationType.RuleExtPropDiffer, _
                OperationType.ViewExtPropDiffer, _
                OperationType.UDFExtPropDiffer, _
                OperationType.SPExtPropDiffer, _
                OperationType.AggFuncExtPropDiffer, _
                OperationType.SequenceObjectExtPropDiffer

                ReportMessage = "Extended Property Is Different: "
                ScreenTitle = "Extended Properties are different"
                ScreenMessage = "Tick those Extended properties you wish to Change"


            ' The drop members use the same grouping as the create and differ groups above. The
            ' title and instruction set here are word for word the same as those of
            ' TableExtPropDrop. On screen the two therefore cannot be told apart, and only their
            ' report prefixes differ.
            Case OperationType.TableSubObjExtPropDrop, _
                OperationType.DBExtPropDrop, _
                OperationType.UDDTExtPropDrop, _
                OperationType.DefaultExtPropDrop, _
                OperationType.RuleExtPropDrop, _
                OperationType.ViewExtPropDrop, _
                OperationType.UDFExtPropDrop, _
                OperationType.SPExtPropDrop, _
                OperationType.AggFuncExtPropDrop, _
                OperationType.SequenceObjectExtPropDrop
                ReportMessage = "Extended property found in the target database that is not in the source: "
                ScreenTitle = "Extra Extended Properties found in the Target DB"
                ScreenMessage = "Tick those Extended Properties you wish to Drop"

            ' From partition functions through XML schema collections, drop prefixes use the short
            ' form 'Extra X found: '. The table-level kinds further down use the longer 'found in
            ' the target database that is not in the source' wording instead.
            Case OperationType.PartitionFunctionsCreate
                ReportMessage = "Partition Function missing: "
                ScreenTitle = "Partition Functions are missing from the Target DB"
                ScreenMessage = "Tick those Partition Functions you wish to Create"

            ' Differ cases in this stretch phrase the report prefix as 'X Is Different: ' with a
            ' capital Is and use Change rather than Alter as the instruction verb.
            Case OperationType.PartitionFunctionsDiffer
                ReportMessage = "Partition Function Is Different: "
                ScreenTitle = "Partition Functions are different"
                ScreenMessage = "Tick those Partition Functions you wish to Change"

            Case OperationType.PartitionFunctionsDrop
                ReportMessage = "Extra Partition Function found: "
                ScreenTitle = "Extra Partition Functions found in the Target DB"
                ScreenMessage = "Tick those Partition Functions you wish to Drop"

            ' The text for the PartitionSchemas members speaks of Partition Schemes. A search of
            ' the strings by the member name will therefore not find them.
            Case OperationType.PartitionSchemasCreate
                ReportMessage = "Partition Scheme missing: "
                ScreenTitle = "Partition Schemes are missing from the Target DB"
                ScreenMessage = "Tick those Partition Schemes you wish to Create"

            Case OperationType.PartitionSchemasDiffer
                ReportMessage = "Partition Scheme Is Different: "
                ScreenTitle = "Partition Schemes are different"
                ScreenMessage = "Tick those Partition Schemes you wish to Change"

            Case OperationType.PartitionSchemasDrop
                ReportMessage = "Extra Partition Scheme found: "
                ScreenTitle = "Extra Partition Schemes found in the Target DB"
                ScreenMessage = "Tick those Partition Schemes you wish to Drop"

            ' Synonyms follow the Create, Differ, Drop order used by the partition blocks above
            ' and by the Service Broker and XML schema collection blocks below.
            Case OperationType.SynonymsCreate
                ReportMessage = "Synonym missing: "
                ScreenTitle = "Synonyms are missing from the Target DB"
                ScreenMessage = "Tick those Synonyms you wish to Create"

            Case OperationType.SynonymsDiffer
                ReportMessage = "Synonym Is Different: "
                ScreenTitle = "Synonyms are different"
                ScreenMessage = "Tick those Synonyms you wish to Change"

            Case OperationType.SynonymsDrop
                ReportMessage = "Extra Synonym found: "
                ScreenTitle = "Extra Synonyms found in the Target DB"
                ScreenMessage = "Tick those Synonyms you wish to Drop"

                'Service Broker Remote Service Bindings
            Case OperationType.ServiceBrokerRemoteSrvBindingsCreate
                ' Six Service Broker kinds follow: remote service bindings, routes, services,
                ' queues and contracts, then message types. Each has exactly a Create, a Differ
                ' and a Drop member. Every title and instruction repeats the full 'Service Broker'
                ' qualifier, which keeps this text distinct from the generic object kinds.
                ReportMessage = "Service Broker Remote Service Binding missing: "
                ScreenTitle = "Service Broker Remote Service Bindings are missing from the Target DB"
                ScreenMessage = "Tick those Service Broker Remote Service Bindings you wish to Create"

            Case OperationType.ServiceBrokerRemoteSrvBindingsDiffer
                ReportMessage = "Service Broker Remote Service Binding Is Different: "
                ScreenTitle = "Service Broker Remote Service Bindings are different"
                ScreenMessage = "Tick those Service Broker Remote Service Bindings you wish to Change"

            Case OperationType.ServiceBrokerRemoteSrvBindingsDrop
                ReportMessage = "Extra Service Broker Remote Service Binding found: "
                ScreenTitle = "Extra Service Broker Remote Service Bindings found in the Target DB"
                ScreenMessage = "Tick those Service Broker Remote Service Bindings you wish to Drop"

                'Service Broker Routes
            Case OperationType.ServiceBrokerRoutesCreate
                ReportMessage = "Service Broker Route missing: "
                ScreenTitle = "Service Broker Routes are missing from the Target DB"
                ScreenMessage = "Tick those Service Broker Routes you wish to Create"

            Case OperationType.ServiceBrokerRoutesDiffer
                ReportMessage = "Service Broker Route Is Different: "
                ScreenTitle = "Service Broker Routes are different"
                ScreenMessage = "Tick those Service Broker Routes you wish to Change"

            Case OperationType.ServiceBrokerRoutesDrop
                ReportMessage = "Extra Service Broker Route found: "
                ScreenTitle = "Extra Service Broker Routes found in the Target DB"
                ScreenMessage = "Tick those Service Broker Routes you wish to Drop"

                'Service Broker Services
            Case OperationType.ServiceBrokerServicesCreate
                ReportMessage = "Service Broker Service missing: "
                ScreenTitle = "Service Broker Services are missing from the Target DB"
                ScreenMessage = "Tick those Service Broker Services you wish to Create"

            Case OperationType.ServiceBrokerServicesDiffer
                ReportMessage = "Service Broker Service Is Different: "
                ScreenTitle = "Service Broker Services are different"
                ScreenMessage = "Tick those Service Broker Services you wish to Change"

            Case OperationType.ServiceBrokerServicesDrop
                ReportMessage = "Extra Service Broker Service found: "
                ScreenTitle = "Extra Service Broker Services found in the Target DB"
                ScreenMessage = "Tick those Service Broker Services you wish to Drop"

                'Service Broker Queues
            Case OperationType.ServiceBrokerQsCreate
                ReportMessage = "Service Broker Queue missing: "
                ScreenTitle = "Service Broker Queues are missing from the Target DB"
                ScreenMessage = "Tick those Service Broker Queues you wish to Create"

            Case OperationType.ServiceBrokerQsDiffer
                ReportMessage = "Service Broker Queue Is Different: "
                ScreenTitle = "Service Broker Queues are different"
                ScreenMessage = "Tick those Service Broker Queues you wish to Change"

            Case OperationType.ServiceBrokerQsDrop
                ReportMessage = "Extra Service Broker Queue found: "
                ScreenTitle = "Extra Service Broker Queues found in the Target DB"
                ScreenMessage = "Tick those Service Broker Queues you wish to Drop"

                'Service Broker Contracts
            Case OperationType.ServiceBrokerContractsCreate
                ReportMessage = "Service Broker Contract missing: "
                ScreenTitle = "Service Broker Contracts are missing from the Target DB"
                ScreenMessage = "Tick those Service Broker Contracts you wish to Create"

            Case OperationType.ServiceBrokerContractsDiffer
                ReportMessage = "Service Broker Contract Is Different: "
                ScreenTitle = "Service Broker Contracts are different"
                ScreenMessage = "Tick those Service Broker Contracts you wish to Change"

            Case OperationType.ServiceBrokerContractsDrop
                ReportMessage = "Extra Service Broker Contract found: "
                ScreenTitle = "Extra Service Broker Contracts found in the Target DB"
                ScreenMessage = "Tick those Service Broker Contracts you wish to Drop"

                'Service Broker Message Types

            Case OperationType.ServiceBrokerMessageTypesCreate
                ReportMessage = "Service Broker Message Type missing: "
                ScreenTitle = "Service Broker Message Types are missing from the Target DB"
                ScreenMessage = "Tick those Service Broker Message Types you wish to Create"

            Case OperationType.ServiceBrokerMessageTypesDiffer
                ReportMessage = "Service Broker Message Type Is Different: "
                ScreenTitle = "Service Broker Message Types are different"
                ScreenMessage = "Tick those Service Broker Message Types you wish to Change"

            Case OperationType.ServiceBrokerMessageTypesDrop
                ReportMessage = "Extra Service Broker Message Type found: "
                ScreenTitle = "Extra Service Broker Message Types found in the Target DB"
                ScreenMessage = "Tick those Service Broker Message Types you wish to Drop"

                'XML Schema Collections
            Case OperationType.XMLSchemaCollectionCreate
                ' XML schema collections end the short-prefix family. Their members are spelled
                ' singular, as in XMLSchemaCollectionCreate, while titles and instructions use the
                ' plural.
                ReportMessage = "XML Schema Collection missing: "
                ScreenTitle = "XML Schema Collections are missing from the Target DB"
                ScreenMessage = "Tick those XML Schema Collections you wish to Create"

            Case OperationType.XMLSchemaCollectionDiffer
                ReportMessage = "XML Schema Collection Is Different: "
                ScreenTitle = "XML Schema Collections are different"
                ScreenMessage = "Tick those XML Schema Collections you wish to Change"

            Case OperationType.XMLSchemaCollectionDrop
                ReportMessage = "Extra XML Schema Collection found: "
                ScreenTitle = "Extra XML Schema Collections found in the Target DB"
                ScreenMessage = "Tick those XML Schema Collections you wish to Drop"


            ' From check constraints onward, most drop prefixes switch to the long wording, and
            ' each block lists Create, Drop, Differ rather than Create, Differ, Drop.
            Case OperationType.CheckCreate
                ReportMessage = "Check Constraint missing: "
                ScreenTitle = "Checks Constraints are missing from the Target DB"
                ScreenMessage = "Tick those Check Constraints you wish to Create"

            Case OperationType.CheckDrop
                ReportMessage = "Check Constraint found in the target database that is not in the source: "
                ScreenTitle = "Extra Check Constraints found in the Target DB"
                ScreenMessage = "Tick those Check Constraints you wish to Drop"

            ' ChecksDiffer shows the shape used from here on: singular Create and Drop names with
            ' a plural Differ name. The same shape repeats for columns, foreign keys, indexes,
            ' keys, tables, stored procedures, UDFs, views, rules and triggers, so new members of
            ' these kinds should follow it.
            Case OperationType.ChecksDiffer
                ReportMessage = "Check Constraint is different: "
                ScreenTitle = "Check Constraints are different"
                ScreenMessage = "Tick those Check Constraints you wish to Change"

            Case OperationType.ColumnCreate
                ReportMessage = "Column missing: "
                ScreenTitle = "Columns are missing from the Target DB"
                ScreenMessage = "Tick those Columns you wish to Create"

            Case OperationType.ColumnDrop
                ReportMessage = "Column found in the target database that is not in the source: "
                ScreenTitle = "Extra Columns found in the Target DB"
                ScreenMessage = "Tick those Columns you wish to Drop"

            Case OperationType.ColumnsDiffer
                ReportMessage = "Column is different: "
                ScreenTitle = "Columns are different"
                ScreenMessage = "Tick those Columns you wish to Change"

            ' The data members concern rows inside tables rather than schema objects, so their
            ' titles and instructions speak of Data Rows. Their report prefixes still end in ': '
            ' like the schema cases.
            Case OperationType.DataCreate
                ReportMessage = "Data Rows missing from table: "
                ScreenTitle = "Data Rows are missing from the Target DB"
                ScreenMessage = "Tick those Data Rows you wish to Create"

            Case OperationType.DataDrop
                ReportMessage = "Data rows in the database table but not in source table: "
                ScreenTitle = "Extra Data Rows found in the Target DB"
                ScreenMessage = "Tick those Data Rows you wish to Drop"

            Case OperationType.DataDiffer
                ReportMessage = "Data Rows are different: "
                ScreenTitle = "Data Rows are different"
                ScreenMessage = "Tick those Data Rows you wish to Change"

            Case OperationType.DefaultCreate
                ReportMessage = "Default Missing: "
                ScreenTitle = "Defaults are missing from the Target DB"
                ScreenMessage = "Tick those Defaults you wish to Create"

            ' DefaultDelete, like UserDelete and RoleDelete further down, uses Delete in the
            ' member name, yet its instruction still asks the user to Drop. A search for members
            ' ending in Drop alone will miss these three.
            Case OperationType.DefaultDelete
                ReportMessage = "Default is not in Source: "
                ScreenTitle = "Extra Defaults found in the Target DB"
                ScreenMessage = "Tick those Defaults you wish to Drop"

            Case OperationType.DefaultsDiffer
                ReportMessage = "Found defaults that different: "
                ScreenTitle = "Defaults are different"
                ScreenMessage = "Tick those Defaults you wish to Change"

            Case OperationType.ForeignKeyCreate
                ReportMessage = "Foreign Key missing: "
                ScreenTitle = "Foreign Keys are missing from the Target DB"
                ScreenMessage = "Tick those Foreign Keys you wish to Create"

            Case OperationType.ForeignKeyDrop
                ReportMessage = "Foreign Key found in the target database that is not in the source: "
                ScreenTitle = "Extra Foreign Keys found in the Target DB"
                ScreenMessage = "Tick those Foreign Keys you wish to Drop"

            Case OperationType.ForeignKeysDiffer
                ReportMessage = "Foreign Key is different: "
                ScreenTitle = "Foreign Keys are different"
                ScreenMessage = "Tick those Foreign Keys you wish to Change"

            ' The two duplicate cases, ForeignKeysDuplicated and IndexesDuplicated, take their
            ' instruction from DBStrings members rather than a literal, so the text shown is
            ' whatever those members hold. Their titles and report prefixes remain literals here.
            ' Neither kind has create or drop counterparts in this Select.
            Case OperationType.ForeignKeysDuplicated
                ReportMessage = "Foreign Key is duplicated: "
                ScreenTitle = "Foreign Keys Duplicated"
                ScreenMessage = DBStrings.Str_ForeignKeyDuplicatedScreenMessage

            Case OperationType.IndexCreate
                ReportMessage = "Index missing: "
                ScreenTitle = "Indexes are missing from the Target DB"
                ScreenMessage = "Tick those Indexes you wish to Create"

            Case OperationType.IndexDrop
                ReportMessage = "Index found in the target database that is not in the source: "
                ScreenTitle = "Extra Indexes found in the Target DB"
                ScreenMessage = "Tick those Indexes you wish to Drop"


            Case OperationType.IndexesDiffer
                ReportMessage = "Index is different: "
                ScreenTitle = "Indexes are different"
                ScreenMessage = "Tick those Indexes you wish to Change"

            ' IndexesDuplicated follows the same arrangement as ForeignKeysDuplicated: a literal
            ' report prefix and title, with the instruction read from DBStrings.
            Case OperationType.IndexesDuplicated
                ReportMessage = "Index is duplicated: "
                ScreenTitle = "Indexes Duplicated"
                ScreenMessage = DBStrings.Str_IndexDuplicatedScreenMessage

            ' Indexes on views get their own triple, separate from IndexCreate, IndexDrop and
            ' IndexesDiffer. Their differ member is IndexOnViewDiffer, spelled singular, unlike
            ' IndexesDiffer.
            Case OperationType.IndexOnViewCreate
                ReportMessage = "Index for View missing: "
                ScreenTitle = "Indexes for Views are missing from the Target DB"
                ScreenMessage = "Tick those Indexes for Views you wish to Create"

            Case OperationType.IndexOnViewDiffer
                ReportMessage = "Index for View is different: "
                ScreenTitle = "Indexes for Views are different"
                ScreenMessage = "Tick those Indexes for Views you wish to Change"

            Case OperationType.IndexOnViewDrop
                ReportMessage = "Index for View found in the target database that is not in the source: "
                ScreenTitle = "Extra Indexes for Views found in the Target DB"
                ScreenMessage = "Tick those Indexes for Views you wish to Drop"

            ' These key members cover keys that are missing, extra or different. KeysNeedRenaming,
            ' further down, handles constraints whose names need changing.
            Case OperationType.KeyCreate
                ReportMessage = "Key missing: "
                ScreenTitle = "Keys are missing from the Target DB"
                ScreenMessage = "Tick those Keys you wish to Create"

            Case OperationType.KeyDrop
                ReportMessage = "Key found in the target database that is not in the source: "
                ScreenTitle = "Extra Keys found in the Target DB"
                ScreenMessage = "Tick those Keys you wish to Drop"

            Case OperationType.KeysDiffer
                ReportMessage = "Key is different: "
                ScreenTitle = "Keys are different"
                ScreenMessage = "Tick those Keys you wish to Change"

            Case OperationType.TableCreate
                ReportMessage = "Table missing: "
                ScreenTitle = "Tables are missing from the Target DB"
                ScreenMessage = "Tick those tables you wish to Create"


            Case OperationType.TableDrop
                ReportMessage = "Table found in the target database that is not in the source: "
                ScreenTitle = "Extra Tables found in the Target DB"
                ScreenMessage = "Tick those tables you wish to Drop"

            Case OperationType.TablesDiffer
                ReportMessage = "Table is different: "
                ScreenTitle = "Tables are different"
                ScreenMessage = "Tick those tables you wish to Change"

            ' These three table-level extended property members sit outside the grouped extended
            ' property Cases above. Their report prefixes and their create and differ titles say
            ' 'on table', but the drop title and all three instructions match the grouped text
            ' exactly.
            Case OperationType.TableExtPropCreate
                ReportMessage = "Extended Property on table is missing: "
                ScreenTitle = "Extended Properties on tables are missing from the Target DB"
                ScreenMessage = "Tick those Extended Properties you wish to Create"

            Case OperationType.TableExtPropDiffer
                ReportMessage = "Extended Property on table is different: "
                ScreenTitle = "Extended Properties on tables are different"
                ScreenMessage = "Tick those Extended properties you wish to Change"

            Case OperationType.TableExtPropDrop
                ReportMessage = "Extended Property on table found in the target database that is not in the source: "
                ScreenTitle = "Extra Extended Properties found in the Target DB"
                ScreenMessage = "Tick those Extended Properties you wish to Drop"

            ' This instruction alone asks for objects to be renamed to match the source. Its title
            ' and prefix speak of Constraints even though the member name says Keys.
            Case OperationType.KeysNeedRenaming
                ReportMessage = "Constraint needs renaming: "
                ScreenTitle = "Constraints need renaming"
                ScreenMessage = "Tick those Constraints you wish to rename to be the same as the source"

            ' Permission cases have one differ-style member per object kind and no create or drop
            ' counterpart. For tables, stored procedures, UDFs and views, the instruction asks the
            ' user to tick the owning objects. PermissionsAll instead asks for the permissions
            ' themselves.
            Case OperationType.PermissionsTable
                ReportMessage = "Table Permissions are different: "
                ScreenTitle = "Table Permissions are different"
                ScreenMessage = "Tick those Tables you wish to Change"

            Case OperationType.PermissionsAll
                ReportMessage = "Permissions are different: "
                ScreenTitle = "Permissions are different"
                ScreenMessage = "Tick those Permissions you wish to Change"

            ' Stored procedures, user defined functions and views each have a Create, Drop and
            ' Differ case followed by their own permissions case.
            Case OperationType.SPCreate
                ReportMessage = "Stored Procedure missing: "
                ScreenTitle = "Stored Procedures are missing from the Target DB"
                ScreenMessage = "Tick those Stored Procedures you wish to Create"

            Case OperationType.SPDrop
                ReportMessage = "Stored Procedure found in the target database that is not in the source: "
                ScreenTitle = "Extra Stored Procedures found in the Target DB"
                ScreenMessage = "Tick those Stored Procedures you wish to Drop"

            Case OperationType.SPsDiffer
                ReportMessage = "Stored Procedure is different: "
                ScreenTitle = "Stored Procedures are different"
                ScreenMessage = "Tick those Stored Procedures you wish to Change"

            Case OperationType.PermissionsStoredProc
                ReportMessage = "Stored Procedure permissions are different: "
                ScreenTitle = "Stored Procedure permissions different"
                ScreenMessage = "Tick those Stored Procedures That you wish to Change"

            Case OperationType.UDFCreate
                ReportMessage = "User Defined Function missing: "
                ScreenTitle = "User Defined Functions are missing from the Target DB"
                ScreenMessage = "Tick those User Defined Functions you wish to Create"

            Case OperationType.UDFDrop
                ReportMessage = "User Defined Function found in the target database that is not in the source: "
                ScreenTitle = "Extra User Defined Functions found in the Target DB"
                ScreenMessage = "Tick those User Defined Functions you wish to Drop"

            Case OperationType.UDFsDiffer
                ReportMessage = "User Defined Function is different: "
                ScreenTitle = "User Defined Functions are different"
                ScreenMessage = "Tick those User Defined Functions you wish to Change"

            Case OperationType.PermissionsUDF
                ReportMessage = "User Defined Function permissions are different: "
                ScreenTitle = "User Defined Function Permissions are different"
                ScreenMessage = "Tick those User Defined Functions you wish to Change"

            Case OperationType.ViewCreate
                ReportMessage = "View missing: "
                ScreenTitle = "Views are missing from the Target DB"
                ScreenMessage = "Tick those Views you wish to Create"

            Case OperationType.ViewDrop
                ReportMessage = "View found in the target database that is not in the source: "
                ScreenTitle = "Extra Views found in the Target DB"
                ScreenMessage = "Tick those Views you wish to Drop"

            Case OperationType.ViewsDiffer
                ReportMessage = "View is different: "
                ScreenTitle = "Views are different"
                ScreenMessage = "Tick those Views you wish to Change"

            Case OperationType.PermissionsView
                ReportMessage = "View permissions are different: "
                ScreenTitle = "View permissions are different"
                ScreenMessage = "Tick those Views you wish to Change"

            ' This is the only instruction that carries a warning: it states that ownership of
            ' objects held by a dropped user goes to 'dbo'. That is display text only, and this
            ' method does nothing to bring it about.
            Case OperationType.UserDelete
                ReportMessage = "Extra User found in the Target DB: "
                ScreenTitle = "Extra Users found in the Target DB"
                ScreenMessage = "Tick those Users you wish to Drop - NB:Ownership of any objects by any user you drop will go to the 'dbo' user."

            ' Users and roles each get a create and a delete member. Role membership and
            ' permission differences are handled by the separate cases that follow.
            Case OperationType.UserCreate
                ReportMessage = "User missing: "
                ScreenTitle = "Users are missing from the Target DB"
                ScreenMessage = "Tick those Users you wish to Create"

            Case OperationType.RoleCreate
                ReportMessage = "Role missing: "
                ScreenTitle = "Roles are missing from the Target DB"
                ScreenMessage = "Tick those Roles you wish to Create"

            Case OperationType.RoleDelete
                ReportMessage = "Extra Role found in the Target DB: "
                ScreenTitle = "Extra Roles found in the Target DB"
                ScreenMessage = "Tick those Roles you wish to Drop"

            ' Both role-membership cases end all three strings with a bare space instead of ': '.
            ' Any role or user name concatenated onto them therefore follows directly after that
            ' space.
            Case OperationType.UserCreateWithinRole
                ReportMessage = "Users missing from role "
                ScreenTitle = "Users missing from Roles "
                ScreenMessage = "Tick those Users you wish to Add to the Role "

            Case OperationType.UserDeleteFromRole
                ReportMessage = "Extra Users found in Role in the Target DB "
                ScreenTitle = "Extra Users found in Roles in the Target DB "
                ScreenMessage = "Tick those Users you wish to Drop From The Role "

            ' UserAndRolePermissionsDiffer covers users and roles together, while
            ' UserPermissionsDiffer and RolePermissionsDiffer split them. All three titles end
            ' with a trailing space, unlike most titles in this Select.
            Case OperationType.UserAndRolePermissionsDiffer
                ReportMessage = "User or Role database permissions are different: "
                ScreenTitle = "Users and/or Roles Permissions are different "
                ScreenMessage = "Tick those Users Or Roles where you wish to change Permissions"

            Case OperationType.UserPermissionsDiffer
                ReportMessage = "User database permissions are different: "
                ScreenTitle = "Users Permissions are different "
                ScreenMessage = "Tick those Users where you wish to change Permissions"

            Case OperationType.RolePermissionsDiffer
                ReportMessage = "Role database permissions are different: "
                ScreenTitle = "Roles Permissions are different "
                ScreenMessage = "Tick those Roles where you wish to change Permissions"

            ' Rules follow the Create, Drop, Differ shape with the long drop prefix, the same
            ' shape used for triggers and DDL triggers below.
            Case OperationType.RuleCreate
                ReportMessage = "Rule missing: "
                ScreenTitle = "Rules are missing from the Target DB"
                ScreenMessage = "Tick those Rules you wish to Create"

            Case OperationType.RuleDrop
                ReportMessage = "Rule found in the target database that is not in the source: "
                ScreenTitle = "Extra Rules found in the Target DB"
                ScreenMessage = "Tick those Rules you wish to Drop"

            Case OperationType.RulesDiffer
                ReportMessage = "Rule is different: "
                ScreenTitle = "Rules are different"
                ScreenMessage = "Tick those Rules you wish to Change"

            Case OperationType.TriggerCreate
                ReportMessage = "Trigger missing: "
                ScreenTitle = "Triggers are missing from the Target DB"
                ScreenMessage = "Tick those Triggers you wish to Create"

            Case OperationType.TriggerDrop
                ReportMessage = "Trigger found in the target database that is not in the source: "
                ScreenTitle = "Extra Triggers found in the Target DB"
                ScreenMessage = "Tick those Triggers you wish to Drop"

            Case OperationType.TriggersDiffer
                ReportMessage = "Trigger is different: "
                ScreenTitle = "Triggers are different"
                ScreenMessage = "Tick those Triggers you wish to Change"

                ' DDL Triggers

            Case OperationType.DDLTriggerCreate
                ' DDL triggers have their own members, separate from TriggerCreate, TriggerDrop
                ' and TriggersDiffer, and their strings add 'DDL' to the same wording.
                ReportMessage = "DDL Trigger missing: "
                ScreenTitle = "DDL Triggers are missing from the Target DB"
                ScreenMessage = "Tick those DDL Triggers you wish to Create"

            Case OperationType.DDLTriggerDrop
                ReportMessage = "DDL Trigger found in the target database that is not in the source: "
                ScreenTitle = "Extra DDL Triggers found in the Target DB"
                ScreenMessage = "Tick those DDL Triggers you wish to Drop"

            Case OperationType.DDLTriggersDiffer
                ReportMessage = "DDL Trigger is different: "
                ScreenTitle = "DDL Triggers are different"
                ScreenMessage = "Tick those DDL Triggers you wish to Change"

                ' Sequence objects
            Case OperationType.SequenceObjectCreate
                ' The create text calls these Sequences, while the drop and differ text says
                ' Sequence Objects.
                ReportMessage = "Sequence missing: "
                ScreenTitle = "Sequences are missing from the Target DB"
                ScreenMessage = "Tick those Sequences you wish to Create"

            Case OperationType.SequenceObjectDrop
                ReportMessage = "Sequence Object in database but not in source: "
                ScreenTitle = "Extra Sequence Objects found in the Target DB"
                ScreenMessage = "Tick those Sequence Objects you wish to Drop"

            Case OperationType.SequenceObjectDiffer
                ReportMessage = "Sequence Object different: "
                ScreenTitle = "Sequence Objects are different"
                ScreenMessage = "Tick those Sequence Objects you wish to Change"

            ' User defined data types list Create, Differ, Drop, and their differ prefix omits
            ' 'Is', as in 'User Defined Data Type different: '.
            Case OperationType.UserDefinedDataTypesCreate
                ReportMessage = "User Defined Data Type missing: "
                ScreenTitle = "User Defined Data Types are missing from the Target DB"
                ScreenMessage = "Tick those User Defined Data Types you wish to Create"

            Case OperationType.UserDefinedDataTypesDiffer
                ReportMessage = "User Defined Data Type different: "
                ScreenTitle = "User Defined Data Types are different"
                ScreenMessage = "Tick those User Defined Data Types you wish to Change"

            ' Visual Basic identifiers are case-insensitive, so the lowercase 'drop' in this
            ' member name still matches the enum member however its declaration is capitalised.
            Case OperationType.UserDefinedDataTypesdrop
                ReportMessage = "User Defined Data Type in database but not in source: "
                ScreenTitle = "Extra User Defined Data Types found in the Target DB"
                ScreenMessage = "Tick those User Defined Data Types you wish to Drop"

                ' Schema objects
            Case OperationType.SchemaCreate
                ' Schemas use the short 'Extra Schema found: ' drop prefix, and their differ
                ' prefix also omits 'Is'.
                ReportMessage = "Schema missing: "
                ScreenTitle = "Schemas are missing from the Target DB"
                ScreenMessage = "Tick those Schemas you wish to Create"

            Case OperationType.SchemaDiffer
                ReportMessage = "Schema different: "
                ScreenTitle = "Schemas are different"
                ScreenMessage = "Tick those Schemas you wish to Change"

            Case OperationType.SchemaDrop
                ReportMessage = "Extra Schema found: "
                ScreenTitle = "Extra Schemas found in the Target DB"
                ScreenMessage = "Tick those Schemas you wish to Drop"

                ' Assembly objects
            Case OperationType.AssemblyCreate
                ' Assemblies list Drop before Differ. These three members appear in no other Case,
                ' so that order has no effect on which text a value gets.
                ReportMessage = "Assembly missing: "
                ScreenTitle = "Assemblies are missing from the Target DB"
                ScreenMessage = "Tick those Assemblies you wish to Create"

            Case OperationType.AssemblyDrop
                ReportMessage = "Extra Assembly found: "
                ScreenTitle = "Extra Assemblies found in the Target DB"
                ScreenMessage = "Tick those Assemblies you wish to Drop"

            Case OperationType.AssemblyDiffer
                ReportMessage = "Assembly different: "
                ScreenTitle = "Assemblies are different"
                ScreenMessage = "Tick those Assemblies you wish to Change"
        End Select
    End Sub

#End Region

End Class
