' Builds T-SQL text that lists column metadata for tables: one query reads the SQL Server 2000
' system tables (syscolumns, systypes, syscomments, sysobjects), the other reads catalog views
' (sys.identity_columns, sys.computed_columns, sys.columns and sys.types). Both return the same
' leading columns in the same order and sort by schema, table name and column id, so callers can
' read either result the same way. The scope is one named table, optionally narrowed by an include
' or exclude list of column names, or else a filter list or all tables not shipped by Microsoft
' plus dtproperties. Only the 2000 builder contacts the server, and only to create the temp table
' #a for a filter list; it reports that through DropTmpTable.
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.Common.TSQL

Partial Class CompareDatabases
#Region "Compare: General"
#Region "Compare: Schema - General"

#Region "Compare: Schema - Tables"

#Region "Compare: Schema: Table - Meta Data"

	''' <summary>
	''' Starts from the fixed select list and joins, then adds one scope clause and the sort.
	''' DropTmpTable is only ever set to True here, so the caller's starting value stands whenever
	''' no temp table is created. For SQL 2000 the XML collection columns come back as null and
	''' is_persisted as 0, which keeps the column layout of the catalog-view query.
	''' </summary>
	Private Function GetTableMetaDataSQL_2000(ByVal Server As TSQL.Server, ByVal Version As Integer, ByVal Schema As String, ByVal TableName As String, ByVal Columns As String(), ByVal ExcludeColumns As Boolean, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType), ByRef DropTmpTable As Boolean) As String
		' Last Change: DBGhost 2.3.1230.3001 - Added "user_name(objectproperty(id,'OwnerId'))" (Domain Schema Name); "user_name(objectproperty(id,'OwnerId'))" (Schema Namee)
		' Last Change: DBGhost 5.2.0.44 - Added col.rule_schema, col.col_id (def_colid) & col.col_id (cc_colid)
		Dim query As System.Text.StringBuilder = New System.Text.StringBuilder("select" & _
		 " [schema]=user_name(objectproperty(sc.id,'OwnerId'))" & _
		 ",tblname=object_name(sc.id)" & _
		 ",sc.[name]" & _
		 ",max_length=sc.length" & _
		 ",data_type=st.[name]" & _
		 ",data_type_based_on=st2.name" & _
		 ",data_type_schema=user_name(st.uid)" & _
		 ",is_user_defined=case when st.xtype=st.xusertype then 0 when st.[name]='sysname' then 0 else 1 end" & _
		 ",[precision]=sc.prec" & _
		 ",sc.scale" & _
		 ",is_nullable=sc.isnullable" & _
		 ",is_identity=columnproperty(sc.id,sc.name,'IsIdentity')" & _
		 ",is_computed=sc.iscomputed" & _
		 ",[default_schema]=user_name(objectproperty(sc.cdefault,'OwnerId'))" & _
		 ",default_name=object_name(sc.cdefault)" & _
		 ",default_def=case when objectproperty(sc.cdefault,'IsDefaultCnst')=1 then dc.text end" & _
		 ",is_default_cnst=objectproperty(sc.cdefault,'IsDefaultCnst')" & _
		 ",is_rowguidcol=columnproperty(sc.id,sc.name,'IsRowGuidCol')" & _
		 ",id_not_for_repl=columnproperty(sc.id,sc.name,'IsIdNotForRepl')" & _
		 ",rule_schema=user_name(objectproperty(sc.domain,'OwnerId'))" & _
		 ",rule_name=object_name(sc.domain)" & _
		 ",collation_name=sc.collation" & _
		 ",[ident_incr]=ident_incr('[' + user_name(objectproperty(sc.id,'OwnerId')) + '].[' + object_name(sc.id) + ']')" & _
		 ",[ident_seed]=ident_seed('[' + user_name(objectproperty(sc.id,'OwnerId')) + '].[' + object_name(sc.id) + ']')" & _
		 ",xml_collection_schema=null" & _
		 ",xml_collection_name=null" & _
		 ",cc_def=cc.text" & _
		 ",is_persisted=0" & _
		 ",uses_ansi_trim=columnproperty(sc.id, sc.name,'UsesAnsiTrim')" & _
		 ",data_type_has_default=case when isnull(st.tdefault,0)=0 then 0 else 1 end" & _
		 ",def_colid=dc.colid" & _
		 ",cc_colid=cc.colid" & _
		 " from syscolumns sc" & _
		 " join systypes st on st.xtype=sc.xtype and st.xusertype=sc.xusertype" & _
		 " left join systypes st2 on st2.xtype=sc.xtype and st2.xusertype=st2.xtype" & _
		 " left join syscomments cc on cc.id=sc.id and cc.number=sc.colid" & _
		 " left join syscomments dc on dc.id=sc.cdefault" & _
		 " join sysobjects stb on stb.id=sc.id")
		' True until the opening "in (" or "not in (" has been written. The first name opens the
		' list and every later name gets a comma prefix.
		Dim preFirstCondition As Boolean
		Dim column As String

		' Both names are read through .Length, so neither may be Nothing. If either is empty, the
		' Columns list is ignored and a table filter or default scope applies.
		If Schema.Length > 0 And TableName.Length > 0 Then
			' Single quotes are doubled so a name like O'Brien stays inside the literal as
			' '[dbo].[O''Brien]'. The brackets let object_id treat schema and table as separate
			' name parts.
			query.Append(" where stb.id=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')")
			'Middle part of query
			If Columns.Length <> 0 Then
				' Reset before the loop so the first name opens the list.
				preFirstCondition = True
				' Example: Columns {"a","b"} with ExcludeColumns False appends " and sc.name in
				' ('a','b')". With ExcludeColumns True it appends " and sc.name not in ('a','b')".
				For Each column In Columns
					' ExcludeColumns is tested for every element but never changes, so all names
					' land in one list of one kind.
					If ExcludeColumns = True Then
						If preFirstCondition = True Then
							query.Append(" and sc.name not in (")
							preFirstCondition = False
							query.Append("'" & column.Replace("'", "''") & "'")
						Else
							query.Append(",'" & column.Replace("'", "''") & "'")
						End If
					ElseIf preFirstCondition = True Then
						query.Append(" and sc.name in (")
						preFirstCondition = False
						query.Append("'" & column.Replace("'", "''") & "'")
					Else
						query.Append(",'" & column.Replace("'", "''") & "'")
					End If
				Next
				' The list is closed once, after the loop. An empty Columns array skips the whole
				' block, so "in ()", which is invalid T-SQL, is never produced.
				query.Append(")")
			End If
		Else
			' Filter.Count is read here, so Filter may not be Nothing in this branch.
			If Filter.Count <> 0 Then
				' The filter names go into the temp table #a on the server. Because #a is a
				' session temp table, the join below only resolves in a session where it exists.
				' DropTmpTable tells the caller to remove it afterwards.
				CreateTempTableForTableFilter(Server, Version, Filter)
				DropTmpTable = True
				' The filter is applied as an inner join rather than a where clause, so this
				' branch adds no where.
				query.Append(" join #a on #a.id=stb.id")
			Else
				' Default scope: user tables (type 'U') not marked as shipped by Microsoft, with
				' dtproperties kept by an explicit object_id match.
				query.Append(" where (stb.type='U' and objectproperty(sc.id,'IsMSShipped')=0) or stb.id=object_id('[dbo].[dtproperties]')")
			End If
		End If

		'End of query
		query.Append(" order by 1,2,sc.colid")

		' The sort on positions 1 and 2 (schema, table name) and then colid groups each table's
		' columns in their defined order.
		GetTableMetaDataSQL_2000 = query.ToString()
	End Function

	''' <summary>
	''' Makes one statement from three union all branches: identity columns, computed columns, and
	''' all remaining columns. Each branch joins to the CTE stb, which holds the tables in scope,
	''' and to the same derived tables for type, default, rule and XML schema collection. The
	''' column-name filter is built first into columnSelect. The builder is then cleared and reused
	''' for the statement, which puts the same fragment into every branch.
	''' </summary>
	Private Function GetTableMetaDataSQL_Azure(ByVal Version As Integer, ByVal Server As TSQL.Server, ByVal Schema As String, ByVal TableName As String, ByVal Columns As String(), ByVal ExcludeColumns As Boolean, ByVal Filter As List(Of CreateObjectScripts.SchemaObjectNameType)) As String
		' Last Change: DBGhost 5.2.0.13
		' Last Change: DBGhost 5.2.0.59 - Added sc.generated_always_type & sc.is_hidden
		Dim query As New System.Text.StringBuilder
		' Holds a fragment starting with " and sc.name"; empty means no column filter, which every
		' branch tests separately.
		Dim columnSelect As String = String.Empty
		Dim preFirstCondition As Boolean
		Dim column As String

		query.Length = 0
		' The same non-empty Schema and TableName rule as the 2000 builder. Without both, no
		' column filter is built.
		If Schema.Length > 0 And TableName.Length > 0 Then
			'Middle part of query
			If Columns.Length <> 0 Then
				preFirstCondition = True
				For Each column In Columns
					If ExcludeColumns = True Then
						If preFirstCondition = True Then
							query.Append(" and sc.name not in (")
							preFirstCondition = False
							query.Append("'" & column.Replace("'", "''") & "'")
						Else
							query.Append(",'" & column.Replace("'", "''") & "'")
						End If
					ElseIf preFirstCondition = True Then
						query.Append(" and sc.name in (")
						preFirstCondition = False
						query.Append("'" & column.Replace("'", "''") & "'")
					Else
						query.Append(",'" & column.Replace("'", "''") & "'")
					End If
				Next
				query.Append(")")
				' The fragment is captured here because the builder is emptied just below.
				columnSelect = query.ToString
			End If
		End If
		' From here the builder holds only the final statement.
		query.Length = 0
		' The leading semicolon ends any earlier statement in the batch, because a WITH clause
		' must follow a terminated statement. The stb CTE fixes the table scope once for all three
		' branches.
		query.Append(";with stb (tblname,[schema],[object_id])as(select tblname=stb.name,[schema]=sch.name,stb.[object_id] from sys.tables stb join sys.schemas sch on sch.[schema_id]=stb.[schema_id]")
		If Schema.Length > 0 And TableName.Length > 0 Then
			' Same quoting and bracketing as the 2000 builder, so one table is matched by its
			' two-part name.
			query.Append(" where stb.[object_id]=object_id('[" & Schema.Replace("'", "''") & "].[" & TableName.Replace("'", "''") & "]')")
		Else
			' With no filter list, scope is tables not shipped by Microsoft plus dtproperties.
			' Both version arms emit that same predicate.
			If Filter.Count = 0 Then
				If Version >= SQL2016_VN Then
					query.Append(" where (stb.is_ms_shipped=0) or stb.[object_id]=object_id('[dbo].[dtproperties]')")
				Else
					query.Append(" where stb.is_ms_shipped=0 or stb.[object_id]=object_id('[dbo].[dtproperties]')")
				End If
			End If
		End If
		' Closes the CTE; everything after it is the union select.
		query.Append(")")
		' Union all matches columns by position, so the three branches must list the same number
		' of columns in the same order. Here is_computed is fixed at 0 because every row is an
		' identity column.
		query.Append(" select stb.[schema],stb.tblname,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema,st.is_user_defined,sc.precision,sc.scale,sc.is_nullable,sc.is_identity")
		query.Append(",is_computed=0,df.[default_schema],df.default_name,df.default_def,df.is_default_cnst,sc.is_rowguidcol,id_not_for_repl=sc.is_not_for_replication,rl.rule_schema,rl.rule_name")
		' sys.identity_columns returns seed and increment as sql_variant; converting to bigint
		' gives a plain number, while the other branches return null.
		query.Append(",sc.collation_name,[ident_incr]=convert(bigint,sc.increment_value),[ident_seed]=convert(bigint,sc.seed_value),sxs.xml_collection_schema,sxs.xml_collection_name,cc_def=null")
		query.Append(",is_persisted=null,uses_ansi_trim=columnproperty(sc.object_id, sc.name,'UsesAnsiTrim'),st.data_type_has_default,sc.column_id,sc.is_sparse,sc.is_column_set,sc.is_filestream")
		' The two SQL 2016 columns are appended last and under the same version test in every
		' branch. If one branch differs, the union's column counts no longer match.
		If Version >= SQL2016_VN Then
			query.Append(",sc.generated_always_type,sc.is_hidden") 'SQL2016 - generated_always_type & is_hidden
		End If
		query.Append(" from sys.identity_columns sc ")
		query.Append(" join stb on stb.[object_id]=sc.[object_id]")
		query.Append(" join (")
		' st2 is the type whose user_type_id equals its system_type_id, so data_type_based_on
		' gives the base system type of an alias type. data_type_has_default converts
		' default_object_id to bit: null or 0 gives 0 and any other id gives 1.
		query.Append(" select data_type=st.[name],data_type_based_on=st2.name,data_type_schema=sch.name,st.is_user_defined,st.system_type_id,st.user_type_id,data_type_has_default=convert(bit,isnull(st.default_object_id,0))")
		query.Append(" from sys.types st join sys.schemas sch on sch.[schema_id]=st.[schema_id]")
		query.Append(" left join sys.types st2 on st2.system_type_id=st.system_type_id and st2.user_type_id=st2.system_type_id")
		query.Append(") st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id ")
		query.Append(" left join (")
		' Defaults come from two sources joined by union all: default constraints on tables
		' (is_default_cnst 1, with their definition) and standalone default objects of type 'D'
		' with parent_object_id 0 (is_default_cnst 0, no definition).
		query.Append(" select [default_schema]=sch.name,default_name=df.name,default_def=df.definition,is_default_cnst=convert(bit,1),df.[object_id]")
		query.Append(" from sys.default_constraints df join sys.schemas sch on sch.[schema_id]=df.[schema_id]")
		query.Append(" join sys.tables tbl on tbl.[object_id]=df.parent_object_id")
		query.Append(" union all")
		query.Append(" select [default_schema]=sch.name,default_name=df.name,default_def=null,is_default_cnst=convert(bit,0),df.[object_id]")
		query.Append(" from sys.schemas sch join sys.objects df on sch.[schema_id]=df.[schema_id] and df.type='D' and df.parent_object_id=0")
		query.Append(") df on df.[object_id]=sc.default_object_id")
		' Bound rules are objects of type 'R'. A left join leaves rule_schema and rule_name null
		' for columns with no rule.
		query.Append(" left join (") 'Rules
		query.Append(" select rule_schema=sch.name,rule_name=so.name,so.[object_id]")
		query.Append(" from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] where so.type='R'")
		query.Append(") rl on rl.[object_id]=sc.rule_object_id")
		' Left join, so columns not typed by an XML schema collection return null names.
		query.Append(" left join (") 'XML Schema Collection
		query.Append(" select xml_collection_name=sxs.name,xml_collection_schema=sch.name,sxs.xml_collection_id")
		query.Append(" from sys.xml_schema_collections sxs join sys.schemas sch on sch.[schema_id]=sxs.[schema_id]")
		query.Append(") sxs on sxs.xml_collection_id=sc.xml_collection_id")
		' This branch has no where of its own, so "where 1=1" gives the " and ..." fragment
		' something to attach to.
		If columnSelect.Length <> 0 Then
			query.Append(" where 1=1")
			query.Append(columnSelect)
		End If
		' The second branch reads computed columns. cc_def takes the expression text and
		' is_persisted comes from the view.
		query.Append(" union all")
		query.Append(" select stb.[schema],stb.tblname,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema,st.is_user_defined,sc.precision,sc.scale,sc.is_nullable")
		query.Append(",sc.is_identity,is_computed=1,df.[default_schema],df.default_name,df.default_def,df.is_default_cnst,sc.is_rowguidcol,id_not_for_repl=0,rl.rule_schema,rl.rule_name,sc.collation_name")
		query.Append(",[ident_incr]=null,[ident_seed]=null,sxs.xml_collection_schema,sxs.xml_collection_name,cc_def=sc.definition,sc.is_persisted")
		query.Append(",uses_ansi_trim=columnproperty(sc.object_id,sc.name,'UsesAnsiTrim'),st.data_type_has_default,sc.column_id,sc.is_sparse,sc.is_column_set,sc.is_filestream")
		If Version >= SQL2016_VN Then
			query.Append(",sc.generated_always_type,sc.is_hidden") 'SQL2016 - generated_always_type & is_hidden
		End If
		' The trailing space keeps the next appended join separate from the view name.
		query.Append(" from sys.computed_columns sc ")
		query.Append(" join stb on stb.[object_id]=sc.[object_id]")
		query.Append(" join (")
		query.Append(" select data_type=st.[name],data_type_based_on=st2.name,data_type_schema=sch.name,st.is_user_defined,st.system_type_id,st.user_type_id,data_type_has_default=convert(bit,isnull(st.default_object_id,0))")
		query.Append(" from sys.types st join sys.schemas sch on sch.[schema_id]=st.[schema_id]")
		query.Append(" left join sys.types st2 on st2.system_type_id=st.system_type_id and st2.user_type_id=st2.system_type_id")
		query.Append(") st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id ")
		query.Append(" left join (")
		query.Append(" select [default_schema]=sch.name,default_name=df.name,default_def=df.definition,is_default_cnst=convert(bit,1),df.[object_id]")
		query.Append(" from sys.default_constraints df join sys.schemas sch on sch.[schema_id]=df.[schema_id]")
		query.Append(" join sys.tables tbl on tbl.[object_id]=df.parent_object_id")
		query.Append(" union all")
		query.Append(" select [default_schema]=sch.name,default_name=df.name,default_def=null,is_default_cnst=convert(bit,0),df.[object_id]")
		query.Append(" from sys.schemas sch join sys.objects df on sch.[schema_id]=df.[schema_id] and df.type='D' and df.parent_object_id=0")
		query.Append(") df on df.[object_id]=sc.default_object_id")
		query.Append(" left join (") 'Rules
		query.Append(" select rule_schema=sch.name,rule_name=so.name,so.[object_id]")
		query.Append(" from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] where so.type='R'")
		query.Append(") rl on rl.[object_id]=sc.rule_object_id ")
		query.Append(" left join (") 'XML Schema Collection
		query.Append(" select xml_collection_name=sxs.name,xml_collection_schema=sch.name,sxs.xml_collection_id")
		query.Append(" from sys.xml_schema_collections sxs join sys.schemas sch on sch.[schema_id]=sxs.[schema_id]")
		query.Append(") sxs on sxs.xml_collection_id=sc.xml_collection_id")
		If columnSelect.Length <> 0 Then
			query.Append(" where 1=1")
			query.Append(columnSelect)
		End If
		' The third branch reads sys.columns. It excludes identity and computed columns below, so
		' each column appears in exactly one branch.
		query.Append(" union all")
		query.Append(" select stb.[schema],stb.tblname,sc.[name],sc.max_length,st.data_type,st.data_type_based_on,st.data_type_schema,st.is_user_defined,sc.precision,sc.scale,sc.is_nullable")
		query.Append(",sc.is_identity,sc.is_computed,df.[default_schema],df.default_name,df.default_def,df.is_default_cnst,sc.is_rowguidcol,id_not_for_repl=0,rule_schema,rule_name,sc.collation_name")
		query.Append(",[ident_incr]=null,[ident_seed]=null,sxs.xml_collection_schema,sxs.xml_collection_name,cc_def=null,is_persisted=null")
		query.Append(",uses_ansi_trim=columnproperty(sc.object_id, sc.name,'UsesAnsiTrim'),st.data_type_has_default,sc.column_id,sc.is_sparse,sc.is_column_set,sc.is_filestream")
		If Version >= SQL2016_VN Then
			query.Append(",sc.generated_always_type,sc.is_hidden") 'SQL2016 - generated_always_type & is_hidden
		End If
		query.Append(" from sys.columns sc ")
		query.Append(" join stb on stb.[object_id]=sc.[object_id]")
		query.Append(" join (")
		query.Append(" select data_type=st.[name],data_type_based_on=st2.name,data_type_schema=sch.name,st.is_user_defined,st.system_type_id,st.user_type_id,data_type_has_default=convert(bit,isnull(st.default_object_id,0))")
		query.Append(" from sys.types st join sys.schemas sch on sch.[schema_id]=st.[schema_id]")
		query.Append(" left join sys.types st2 on st2.system_type_id=st.system_type_id and st2.user_type_id=st2.system_type_id")
		query.Append(") st on st.system_type_id=sc.system_type_id and st.user_type_id=sc.user_type_id")
		query.Append(" left join (")
		query.Append(" select [default_schema]=sch.name,default_name=df.name,default_def=df.definition,is_default_cnst=convert(bit,1),df.[object_id]")
		query.Append(" from sys.default_constraints df join sys.schemas sch on sch.[schema_id]=df.[schema_id]")
		query.Append(" join sys.tables tbl on tbl.[object_id]=df.parent_object_id")
		query.Append(" union all")
		query.Append(" select [default_schema]=sch.name,default_name=df.name,default_def=null,is_default_cnst=convert(bit,0),df.[object_id]")
		query.Append(" from sys.schemas sch join sys.objects df on sch.[schema_id]=df.[schema_id] and df.type='D' and df.parent_object_id=0")
		query.Append(") df on df.[object_id]=sc.default_object_id")
		query.Append(" left join (") 'Rules
		query.Append(" select rule_schema=sch.name,rule_name=so.name,so.[object_id]")
		query.Append(" from sys.objects so join sys.schemas sch on sch.[schema_id]=so.[schema_id] where so.type='R'")
		query.Append(") rl on rl.[object_id]=sc.rule_object_id ")
		query.Append(" left join (") 'XML Schema Collection
		query.Append(" select xml_collection_name=sxs.name,xml_collection_schema=sch.name,sxs.xml_collection_id")
		query.Append(" from sys.xml_schema_collections sxs join sys.schemas sch on sch.[schema_id]=sxs.[schema_id]")
		query.Append(") sxs on sxs.xml_collection_id=sc.xml_collection_id")
		' This branch already has a where, so the fragment is appended directly without "where
		' 1=1".
		query.Append(" where sc.is_computed=0 and sc.is_identity=0")
		If columnSelect.Length <> 0 Then
			query.Append(columnSelect)
		End If

		'End of query
		query.Append(" order by 1,2,sc.column_id")

		' The order by follows the last branch but sorts the whole union: schema and table by
		' position, then column_id.
		GetTableMetaDataSQL_Azure = query.ToString
	End Function

#End Region

#End Region

#End Region

#End Region
End Class
