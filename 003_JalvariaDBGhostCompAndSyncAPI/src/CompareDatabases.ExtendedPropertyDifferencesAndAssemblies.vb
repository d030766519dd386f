' Compares extended properties between the source and target databases and answers questions about
' CLR assemblies for the CompareDatabases class. NoExtPropsDiffer and NoExtPropsMissing each take
' SQL from GetSQLForExtendedProperties and read one server's rows into a lookup keyed by a
' bracketed name. They then stream the other server's rows against that lookup: the first reports
' changed values, the second reports names absent on one side. Both rely on mvarDBIsCaseSensitive,
' which the constructor sets by probing collation, and both return False early once StopProcessing
' is raised. The assembly helpers normalise a name before querying the target or looking it up in
' the dictionary from GetAssemblies.
Option Explicit On
Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.BuildProcessTasks
Imports Jalvaria.DBGhost.Common.BulkCopy

Friend Partial Class CompareDatabases

	Private mvarSourceConstraintsTheSameDic As New Dictionary(Of String, String)
	Private mvarTargetConstraintsTheSameDic As New Dictionary(Of String, String)

	Friend ExtraTablesNeedToDropThingsFrom As New Dictionary(Of String, Boolean)
	Friend TablesTypesInSourceAndTargetDictionary As New Dictionary(Of String, TableTypeInSourceAndTarget)

	Private mvarTableRelations As New Dictionary(Of String, List(Of String))
	Private mvarReplicationConflictTableNamePrefixesList As New List(Of String)

	''' <summary>
	''' Returns True when every extended property present on both servers has the same value and
	''' base type. DifferentExtProps is replaced with a new collection that receives the
	''' original-case names of differing properties. Properties present on only one side are ignored
	''' here; they are the concern of NoExtPropsMissing.
	''' </summary>
	Friend Function NoExtPropsDiffer(ByRef DifferentExtProps As Collection, ByVal SQLObjectExtProps As ExtendedPropertySQLObject, ByVal ObjectLevel As CompareExtPropLevel) As Boolean
		If g_oUserSettings.StopProcessing Then
			Return False
		End If

		Dim TargetSQLExec As String = String.Empty
		Dim SourceSQLExec As String = String.Empty
		Dim SourceObjectName As String = String.Empty
		Dim rsSource As SqlDataReader = Nothing
		Dim ObjectName As String = String.Empty

		' Maps each normalised source name to its 1-based position in SourceExtProps2, matching
		' the 1-based indexing of the VB Collection. Dictionary.Add throws if the source query
		' yields the same name twice.
		Dim SourceExtProps As New Dictionary(Of String, Integer)
		Dim ValueAndType(1) As Object
		Dim SourceCollectionValuePosition As Integer
		Dim SourceExtProps2 As New Collection
		Dim ParentNames As New List(Of String)
		Dim ParentName As String = String.Empty

		Try
			DifferentExtProps = New Collection

			' Get Source Extended Property
			GetSQLForExtendedProperties(True, SourceSQLExec, TargetSQLExec, SQLObjectExtProps, ObjectLevel, "*", "")

			' ObjectName is passed as the third argument, and its contents become the exception
			' message when execution fails.
			If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Source, SourceSQLExec, ObjectName, rsSource) Then
				Throw New Exception(ObjectName)
			End If

			While rsSource.Read
				If g_oUserSettings.StopProcessing Then
					rsSource.Close()
					Return False
				End If

				' The column count identifies the query shape: 3 columns are name, value and
				' BaseType for a database-level property, 5 add schema and object, and 7 add child
				' name and type. For example, schema dbo, object Orders and property Desc give
				' [dbo].[Orders].[Desc].
				Select Case rsSource.FieldCount
					Case 3
						SourceObjectName = "[" & rsSource("property_name") & "]"
					Case 5
						SourceObjectName = "[" & rsSource("schema_name") & "].[" & rsSource("object_name") & "].[" & rsSource("property_name") & "]"
					Case 7
						ParentName = "[" & rsSource("schema_name") & "].[" & rsSource("object_name") & "]"
						SourceObjectName = ParentName & ".[" & rsSource("child_name") & "].[" & rsSource("child_type") & "].[" & rsSource("property_name") & "]"
						If Not mvarDBIsCaseSensitive Then
							ParentName = ParentName.ToLowerInvariant
						End If
						' Parents are collected only from child-level rows, so at level 2 the
						' target pass can skip children of objects that have no source properties.
						If Not ParentNames.Contains(ParentName) Then
							ParentNames.Add(ParentName)
						End If
				End Select

				ValueAndType(0) = rsSource("property_value")
				ValueAndType(1) = rsSource("BaseType")
				' ValueAndType is reused for every row, so it is cloned here. Without the clone,
				' every collection entry would point at the same array and hold the last row's
				' value and type.
				SourceExtProps2.Add(ValueAndType.Clone)

				' Lowercasing the key only for case-insensitive databases makes [dbo].[T] and
				' [DBO].[t] match there, while keeping them distinct under a case-sensitive
				' collation.
				If Not mvarDBIsCaseSensitive Then
					SourceObjectName = SourceObjectName.ToLowerInvariant
				End If

				SourceExtProps.Add(SourceObjectName, SourceExtProps2.Count)
			End While
			rsSource.Close()
			' Get Target Extended Property
			If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, TargetSQLExec, ObjectName, rsSource) Then
				Throw New Exception(ObjectName)
			End If

			While rsSource.Read
				If g_oUserSettings.StopProcessing Then
					rsSource.Close()
					Return False
				End If

				Select Case rsSource.FieldCount
					Case 3
						SourceObjectName = "[" & rsSource("property_name") & "]"
					Case 5
						SourceObjectName = "[" & rsSource("schema_name") & "].[" & rsSource("object_name") & "].[" & rsSource("property_name") & "]"
					Case 7
						ParentName = "[" & rsSource("schema_name") & "].[" & rsSource("object_name") & "]"
						SourceObjectName = ParentName & ".[" & rsSource("child_name") & "].[" & rsSource("child_type") & "].[" & rsSource("property_name") & "]"
				End Select
				' At level 2 a target row is compared only if its parent object appeared among the
				' source's child-level rows.
				If ObjectLevel = CompareExtPropLevel.Comparelevel2 Then
					If Not mvarDBIsCaseSensitive Then
						ParentName = ParentName.ToLowerInvariant
					End If
					If ParentNames.Contains(ParentName) Then
						' ObjectName keeps the name in its original case for the report before
						' SourceObjectName is normalised for the lookup.
						ObjectName = SourceObjectName
						If Not mvarDBIsCaseSensitive Then
							SourceObjectName = SourceObjectName.ToLowerInvariant
						End If
						If SourceExtProps.ContainsKey(SourceObjectName) Then
							SourceCollectionValuePosition = SourceExtProps.Item(SourceObjectName)
							If IsExtendedPropertyDifferent(SourceExtProps2(SourceCollectionValuePosition)(0), SourceExtProps2(SourceCollectionValuePosition)(1), rsSource("property_value"), rsSource("BaseType")) Then
								DifferentExtProps.Add(ObjectName)
							End If
						End If
					End If
				Else
					ObjectName = SourceObjectName
					If Not mvarDBIsCaseSensitive Then
						SourceObjectName = SourceObjectName.ToLowerInvariant
					End If
					If SourceExtProps.ContainsKey(SourceObjectName) Then
						SourceCollectionValuePosition = SourceExtProps.Item(SourceObjectName)
						If IsExtendedPropertyDifferent(SourceExtProps2(SourceCollectionValuePosition)(0), SourceExtProps2(SourceCollectionValuePosition)(1), rsSource("property_value"), rsSource("BaseType")) Then
							DifferentExtProps.Add(ObjectName)
						End If
					End If
				End If
			End While

			Return DifferentExtProps.Count = 0
		Finally
			' Closes the reader if an exception or an early return left it open.
			If ((rsSource IsNot Nothing) AndAlso (Not rsSource.IsClosed)) Then rsSource.Close()
		End Try

	End Function

	''' <summary>
	''' Returns True when the base types differ in nullness or value, or when the values differ.
	''' Arrays are compared by upper bound and then element by element; other values are compared by
	''' their string forms, so 5 and "5" with the same base type count as equal. When both base
	''' types are DBNull nothing is compared and the function falls through to its default of False.
	''' </summary>
	Private Function IsExtendedPropertyDifferent(ByVal SourceValue As Object, ByVal SourceDataType As Object, ByVal TargetValue As Object, ByVal TargetDataType As Object) As Boolean
		Dim i As Integer

		If IsDBNull(SourceDataType) And IsDBNull(TargetDataType) Then
			'they are both null
		ElseIf IsDBNull(SourceDataType) = IsDBNull(TargetDataType) = False Then
			Return True
		ElseIf SourceDataType <> TargetDataType Then
			Return True
		ElseIf SourceValue.GetType.IsArray Then
			If UBound(SourceValue) <> UBound(TargetValue) Then
				Return True
			Else
				For i = LBound(SourceValue) To UBound(SourceValue)
					If SourceValue(i) <> TargetValue(i) Then
						Return True
					End If
				Next i
			End If
		Else
			Return SourceValue.ToString.Equals(TargetValue.ToString) = False
		End If
	End Function

	''' <summary>
	''' Returns True when no extended property on one server is absent from the other. With InTarget
	''' True the target's names are loaded first and the source's rows are checked against them, so
	''' MissingExtProps lists source properties the target lacks; with False the roles swap. Names
	''' are reported in their original case.
	''' </summary>
	Public Function NoExtPropsMissing(ByRef MissingExtProps As Collection, ByVal InTarget As Boolean, ByVal SQLObjectExtProps As ExtendedPropertySQLObject, ByVal ObjectLevel As CompareExtPropLevel) As Boolean
		If g_oUserSettings.StopProcessing Then Return False

		Dim SQLStmtExtProps2 As String = String.Empty
		Dim SQLStmtExtProps As String = String.Empty
		Dim SchemaObjectName As String = String.Empty
		Dim rsExtProp As SqlDataReader = Nothing
		Dim ObjectName As String = String.Empty

		Dim AllExtProps As New List(Of String)
		Dim ParentOnlyObjectsToCompare As Dictionary(Of String, String()) = Nothing
		Dim ParentName As String = String.Empty

		Try
			MissingExtProps = New Collection

			GetSQLForExtendedProperties(False, SQLStmtExtProps, SQLStmtExtProps2, SQLObjectExtProps, ObjectLevel, "*", "")

			' At level 2 only properties whose parent object exists in both databases are checked,
			' so objects present on only one side contribute nothing here.
			If ObjectLevel = CompareExtPropLevel.Comparelevel2 Then
				' Filter out just the objects that exist in both databases
				Select Case SQLObjectExtProps
					Case ExtendedPropertySQLObject.exFUNCTION
						ParentOnlyObjectsToCompare = GetObjectsThatExistsInBothDBs(DatabaseObjectTypes.db_UserDefinedFunction)
					Case ExtendedPropertySQLObject.exAGGREGATE
						ParentOnlyObjectsToCompare = GetObjectsThatExistsInBothDBs(DatabaseObjectTypes.db_AggregateFunction)
					Case ExtendedPropertySQLObject.exPROCEDURE
						ParentOnlyObjectsToCompare = GetObjectsThatExistsInBothDBs(DatabaseObjectTypes.db_StoredProcedure)
					Case ExtendedPropertySQLObject.exTABLE
						ParentOnlyObjectsToCompare = GetObjectsThatExistsInBothDBs(DatabaseObjectTypes.db_Table)
					Case ExtendedPropertySQLObject.exVIEW
						ParentOnlyObjectsToCompare = GetObjectsThatExistsInBothDBs(DatabaseObjectTypes.db_View)
				End Select
			End If


			If Not mvarTSQL.ExecuteWithRs(CType(IIf(InTarget, TSQL.Server.Target, TSQL.Server.Source), TSQL.Server), CType(IIf(InTarget, SQLStmtExtProps2, SQLStmtExtProps), String), ObjectName, rsExtProp) Then
				Throw New Exception(ObjectName)
			End If
			While rsExtProp.Read
				If g_oUserSettings.StopProcessing Then
					rsExtProp.Close()
					Return False
				End If

				' This query returns only name columns, so each count is two less than in
				' NoExtPropsDiffer: 1 for database level, 3 with schema and object, and 5 with
				' child name and type.
				Select Case rsExtProp.FieldCount
					Case 1
						SchemaObjectName = "[" & rsExtProp("property_name") & "]"
					Case 3
						SchemaObjectName = "[" & rsExtProp("schema_name") & "].[" & rsExtProp("object_name") & "].[" & rsExtProp("property_name") & "]"
					Case 5
						ParentName = "[" & rsExtProp("schema_name") & "].[" & rsExtProp("object_name") & "]"
						SchemaObjectName = ParentName & ".[" & rsExtProp("child_name") & "].[" & rsExtProp("child_type") & "].[" & rsExtProp("property_name") & "]"
				End Select

				If Not mvarDBIsCaseSensitive Then
					SchemaObjectName = SchemaObjectName.ToLowerInvariant
				End If
				AllExtProps.Add(SchemaObjectName)
			End While
			rsExtProp.Close()

			' At level 2 compare only the extended properties of the objects that exist in both db's
			If Not mvarTSQL.ExecuteWithRs(CType(IIf(InTarget, TSQL.Server.Source, TSQL.Server.Target), TSQL.Server), CType(IIf(InTarget, SQLStmtExtProps, SQLStmtExtProps2), String), ObjectName, rsExtProp) Then
				Throw New Exception(ObjectName)
			End If
			While rsExtProp.Read
				If g_oUserSettings.StopProcessing Then
					rsExtProp.Close()
					Return False
				End If

				Select Case rsExtProp.FieldCount
					Case 1
						SchemaObjectName = "[" & rsExtProp("property_name") & "]"
					Case 3
						SchemaObjectName = "[" & rsExtProp("schema_name") & "].[" & rsExtProp("object_name") & "].[" & rsExtProp("property_name") & "]"
					Case 5
						ParentName = "[" & rsExtProp("schema_name") & "].[" & rsExtProp("object_name") & "]"
						SchemaObjectName = ParentName & ".[" & rsExtProp("child_name") & "].[" & rsExtProp("child_type") & "].[" & rsExtProp("property_name") & "]"
				End Select

				' Captured before lowercasing so the reported name keeps the server's original
				' case.
				Dim TargetSchemaObjectName As String = SchemaObjectName

				If ObjectLevel = CompareExtPropLevel.Comparelevel2 Then
					If Not mvarDBIsCaseSensitive Then
						ParentName = ParentName.ToLowerInvariant
					End If
					' ParentName is lowercased first when the databases are case-insensitive, so
					' this lookup follows the same case rule as the other names.
					If ParentOnlyObjectsToCompare.ContainsKey(ParentName) Then
						If Not mvarDBIsCaseSensitive Then
							SchemaObjectName = SchemaObjectName.ToLowerInvariant
						End If
						If Not AllExtProps.Contains(SchemaObjectName) Then
							MissingExtProps.Add(TargetSchemaObjectName)
						End If
					End If
				Else
					If Not mvarDBIsCaseSensitive Then
						SchemaObjectName = SchemaObjectName.ToLowerInvariant
					End If
					If Not AllExtProps.Contains(SchemaObjectName) Then
						MissingExtProps.Add(TargetSchemaObjectName)
					End If
				End If
			End While

			Return MissingExtProps.Count = 0
		Finally
			If ((rsExtProp IsNot Nothing) AndAlso (Not rsExtProp.IsClosed)) Then rsExtProp.Close()
		End Try
	End Function

	''' <summary>
	''' Creates the TSQL object and decides case sensitivity: the probe returns 0 when 'A'='a' holds
	''' under the collation and 1 otherwise. The target is probed only if the source is
	''' case-insensitive, so either server being case-sensitive makes the extended property
	''' comparisons case-sensitive. Server versions and editions are then cached from the TSQL
	''' object.
	''' </summary>
	Private Sub Class_Initialize_Renamed()
		Dim RSData As SqlDataReader = Nothing
		Dim SQLExec As String = String.Empty

		Try
			mvarTSQL = New TSQL

			Dim sql As String = "if 'A'='a' select 0 else select 1"
			If mvarTSQL.ExecuteWithRs(TSQL.Server.Source, sql, SQLExec, RSData) Then
				RSData.Read()
				mvarDBIsCaseSensitive = RSData.Item(0) = 1
				RSData.Close()

				If mvarDBIsCaseSensitive = False AndAlso mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sql, SQLExec, RSData) Then
					RSData.Read()
					mvarDBIsCaseSensitive = RSData.Item(0) = 1
					RSData.Close()
				End If
			End If

			mvarServerSourceMajorVersion = mvarTSQL.SourceServerVersion
			mvarServerTargetMajorVersion = mvarTSQL.TargetServerVersion
			mvarServerTargetEdition = mvarTSQL.TargetServerEdition
			mvarServerSourceEdition = mvarTSQL.SourceServerEdition

		Finally
			If ((RSData IsNot Nothing) AndAlso (Not RSData.IsClosed)) Then RSData.Close()
		End Try
	End Sub

	''' <summary>
	''' Construction runs the initialisation, so creating an instance contacts the source server and
	''' possibly the target.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub

	''' <summary>
	''' Either connection may be Nothing, so each is disconnected only if it exists.
	''' </summary>
	Friend Sub Disconnect()
		If mvarTSQL IsNot Nothing Then mvarTSQL.Disconnect()
		If mvarTSQL2 IsNot Nothing Then mvarTSQL2.Disconnect()
	End Sub

	''' <summary>
	''' Disconnects and releases both TSQL objects, but only when mvarTSQL exists.
	''' </summary>
	Private Sub Class_Terminate_Renamed()
		If mvarTSQL IsNot Nothing Then
			Disconnect()
			mvarTSQL = Nothing
			mvarTSQL2 = Nothing
		End If
	End Sub

	''' <summary>
	''' Returns whether sys.assemblies on the target holds the name. The name is trimmed and, unless
	''' ComparisonIsCaseSensitive, lowercased; one pair of surrounding brackets is then removed, so
	''' " [MyAsm] " becomes myasm. Single quotes are doubled so the name stays inside the SQL
	''' literal.
	''' </summary>
	Friend Function AssemblyInTargetExists(ByVal AssemblyName As String) As Boolean
		Dim rsAssemblies As SqlDataReader = Nothing

		Try
			AssemblyName = CType(IIf(ComparisonIsCaseSensitive, AssemblyName.Trim, AssemblyName.ToLowerInvariant.Trim), String)

			If AssemblyName.StartsWith("[") And AssemblyName.EndsWith("]") Then
				AssemblyName = AssemblyName.Substring(1, AssemblyName.Length - 2)
			End If

			Dim sql As String = "if exists(select 1 from sys.assemblies where name='" & AssemblyName.Replace("'", "''") & "')select 1 else select 0"
			Dim SQLExec As String = String.Empty

			If Not mvarTSQL.ExecuteWithRs(TSQL.Server.Target, sql, SQLExec, rsAssemblies) Then
				Throw New Exception(SQLExec)
			End If
			' The query yields a single row holding 1 or 0, so one Read is enough before CBool.
			rsAssemblies.Read()
			AssemblyInTargetExists = CBool(rsAssemblies.Item(0))
			rsAssemblies.Close()

		Finally
			If (rsAssemblies IsNot Nothing) AndAlso (Not rsAssemblies.IsClosed) Then rsAssemblies.Close()
		End Try
	End Function

	''' <summary>
	''' Applies the same normalisation as AssemblyInTargetExists and looks the result up in the
	''' dictionary from GetAssemblies. Dictionary.Item throws KeyNotFoundException when the name is
	''' absent.
	''' </summary>
	Friend Function GetAssembly(ByVal AssemblyName As String, ByVal TargetServer As TSQL.Server) As CompAndSync.AssemblyProperties
		AssemblyName = CType(IIf(ComparisonIsCaseSensitive, AssemblyName.Trim, AssemblyName.ToLowerInvariant.Trim), String)

		If AssemblyName.StartsWith("[") And AssemblyName.EndsWith("]") Then
			AssemblyName = AssemblyName.Substring(1, AssemblyName.Length - 2)
		End If
		GetAssembly = GetAssemblies(TargetServer).Item(AssemblyName)
	End Function

	''' <summary>
	''' Delegates to the overload, passing an empty list as its second argument.
	''' </summary>
	Friend Function GetAssemblies(ByVal TargetServer As TSQL.Server) As Dictionary(Of String, CompAndSync.AssemblyProperties)
		GetAssemblies = GetAssemblies(TargetServer, New List(Of String))
	End Function

End Class
