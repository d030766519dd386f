' Compares Service Broker objects (remote service bindings, routes, services, contracts and
' message types) and schemas between the source and target databases, and looks up XML schema
' collections by name. Each Differ function loads the source definitions into a dictionary keyed
' by name, then walks the target definitions. For every name found on both sides whose definition
' differs, it records a bracketed name; names found on only one side are skipped. The ByRef
' collection is replaced by a fresh one and passed through SortOutCollection, and the Boolean
' result is True only when that collection ends empty. Bindings, routes and services reset paired
' class-level source and target collections and fill them with each differing pair, keyed by
' object name; schemas and message types add to class-level collections without resetting them,
' and contracts fill none.
Partial Friend Class CompareDatabases

#Region " Events "

#End Region

#Region " Private Members "

#End Region

#Region " Friend Methods "
#Region " Locks "

	''' <summary>
	''' Returns True when no binding present on both servers has a different ObjectDefinition. It
	''' returns True early, with an empty list, when either side has no bindings, and it returns
	''' False whenever StopProcessing is set, so False alone does not prove that differences were
	''' found.
	''' </summary>
	Friend Function NoServiceBrokerRemoteSrvBindingsDiffer(ByRef ServiceBrokerRemoteSrvBindingsDiffer As Microsoft.VisualBasic.Collection) As Boolean
		Dim DictionarySource As New Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
		Dim SourceCollection As New Microsoft.VisualBasic.Collection
		Dim TargetCollection As New Microsoft.VisualBasic.Collection
		ServiceBrokerRemoteSrvBindingsDiffer = New Microsoft.VisualBasic.Collection

		' These are reset before any early return, so entries from a previous compare never
		' survive into this one.
		g_colServiceBrokerRemoteSrvBindingsTarget = New Microsoft.VisualBasic.Collection
		g_colServiceBrokerRemoteSrvBindingsSource = New Microsoft.VisualBasic.Collection

		GetServiceBrokerRemoteSrvBindingDefinitions(TSQL.Server.Source, SourceCollection)
		If SourceCollection.Count = 0 Then
			Return True
		End If
		Dim UpdatedUser As Boolean = False
		Dim i As Integer = 0

		Dim SourceServiceBrokerRemoteSrvBinding As CompAndSync.ServiceBrokerGenericType
		For Each SourceServiceBrokerRemoteSrvBinding In SourceCollection
			i += 1
			' Progress is reported on every 100th item. For 250 bindings, events fire at 100 and
			' 200, and the event after the loop reports 250 of 250. With fewer than 100 items, no
			' progress event is raised at all.
			If i Mod 100 = 0 Then
				RaiseEvent CompareStatus("Getting collection from source...", i, SourceCollection.Count)
				If g_oUserSettings.StopProcessing Then
					Return False
				End If
				UpdatedUser = True
			End If
			' The key is lowercased unless the database is case sensitive, so "Foo" and "foo"
			' match on a case-insensitive database. IIf evaluates both branches, so
			' ToLowerInvariant runs even when the key is not lowered. Dictionary.Add throws on a
			' duplicate key, including two names that collide once lowered.
			DictionarySource.Add(IIf(mvarDBIsCaseSensitive, SourceServiceBrokerRemoteSrvBinding.ObjectName, SourceServiceBrokerRemoteSrvBinding.ObjectName.ToLowerInvariant), SourceServiceBrokerRemoteSrvBinding)
		Next

		' The final progress event is raised only if an intermediate one was, so the displayed
		' progress reaches its total.
		If UpdatedUser Then
			RaiseEvent CompareStatus("Getting collection from source...", SourceCollection.Count, SourceCollection.Count)
		End If
		If g_oUserSettings.StopProcessing Then
			Return False
		End If
		Dim TargetServiceBrokerRemoteSrvBinding As CompAndSync.ServiceBrokerGenericType
		GetServiceBrokerRemoteSrvBindingDefinitions(TSQL.Server.Target, TargetCollection)

		If TargetCollection.Count = 0 Then
			Return True
		End If

		UpdatedUser = False
		i = 0

		For Each TargetServiceBrokerRemoteSrvBinding In TargetCollection
			i += 1
			If i Mod 100 = 0 Then
				RaiseEvent CompareStatus("Getting collection from target...", i, TargetCollection.Count)
				If g_oUserSettings.StopProcessing Then
					Return False
				End If
				UpdatedUser = True
			End If
			Dim sActualObjectNameKey As String = IIf(mvarDBIsCaseSensitive, TargetServiceBrokerRemoteSrvBinding.ObjectName, TargetServiceBrokerRemoteSrvBinding.ObjectName.ToLowerInvariant)
			' Target names with no source match are ignored, as are source-only names; only pairs
			' present on both sides are compared.
			If DictionarySource.ContainsKey(sActualObjectNameKey) Then
				SourceServiceBrokerRemoteSrvBinding = DictionarySource.Item(sActualObjectNameKey)
				If TargetServiceBrokerRemoteSrvBinding.ObjectDefinition <> SourceServiceBrokerRemoteSrvBinding.ObjectDefinition Then
					ServiceBrokerRemoteSrvBindingsDiffer.Add("[" & TargetServiceBrokerRemoteSrvBinding.ObjectName & "]")
					g_colServiceBrokerRemoteSrvBindingsTarget.Add(TargetServiceBrokerRemoteSrvBinding, TargetServiceBrokerRemoteSrvBinding.ObjectName)
					' The source object is stored under the target's name, so a differing pair
					' shares one key across both collections.
					g_colServiceBrokerRemoteSrvBindingsSource.Add(SourceServiceBrokerRemoteSrvBinding, TargetServiceBrokerRemoteSrvBinding.ObjectName)
				End If
			End If
		Next

		If UpdatedUser Then
			RaiseEvent CompareStatus("Getting collection from target...", TargetCollection.Count, TargetCollection.Count)
		End If
		If g_oUserSettings.StopProcessing Then
			Return False
		End If
		ServiceBrokerRemoteSrvBindingsDiffer = SortOutCollection(ServiceBrokerRemoteSrvBindingsDiffer)
		Return (ServiceBrokerRemoteSrvBindingsDiffer.Count = 0)
	End Function

	''' <summary>
	''' Routes are compared field by field rather than by a single definition string. Unlike
	''' bindings, this function has no early return on an empty side; an empty side simply produces
	''' no matches and a True result.
	''' </summary>
	Friend Function NoServiceBrokerRoutesDiffer(ByRef ServiceBrokerRoutesDiffer As Microsoft.VisualBasic.Collection) As Boolean
		Dim DictionarySource As New Dictionary(Of String, CompAndSync.ServiceBrokerRoute)
		Dim SourceCollection As New Microsoft.VisualBasic.Collection
		Dim TargetCollection As New Microsoft.VisualBasic.Collection
		ServiceBrokerRoutesDiffer = New Microsoft.VisualBasic.Collection

		g_colServiceBrokerRoutesTarget = New Microsoft.VisualBasic.Collection
		g_colServiceBrokerRoutesSource = New Microsoft.VisualBasic.Collection

		GetServiceBrokerRouteDefinitions(TSQL.Server.Source, SourceCollection)

		Dim UpdatedUser As Boolean = False
		Dim i As Integer = 0
		Dim SourceServiceBrokerRoute As CompAndSync.ServiceBrokerRoute
		For Each SourceServiceBrokerRoute In SourceCollection
			i += 1
			If i Mod 100 = 0 Then
				RaiseEvent CompareStatus("Getting collection from source...", i, SourceCollection.Count)
				If g_oUserSettings.StopProcessing Then
					Return False
				End If
				UpdatedUser = True
			End If
			DictionarySource.Add(IIf(mvarDBIsCaseSensitive, SourceServiceBrokerRoute.ObjectName, SourceServiceBrokerRoute.ObjectName.ToLowerInvariant), SourceServiceBrokerRoute)
		Next

		If UpdatedUser Then
			RaiseEvent CompareStatus("Getting collection from source...", SourceCollection.Count, SourceCollection.Count)
		End If
		If g_oUserSettings.StopProcessing Then
			Return False
		End If
		Dim TargetServiceBrokerRoute As CompAndSync.ServiceBrokerRoute
		GetServiceBrokerRouteDefinitions(TSQL.Server.Target, TargetCollection)

		i = 0
		UpdatedUser = False
		Dim ThisRouteDiffers As Boolean
		For Each TargetServiceBrokerRoute In TargetCollection
			i += 1
			If i Mod 100 = 0 Then
				RaiseEvent CompareStatus("Getting collection from target...", i, TargetCollection.Count)
				If g_oUserSettings.StopProcessing Then
					Return False
				End If
				UpdatedUser = True
			End If
			' The flag stays True while every compared field matches and is set to False on any
			' mismatch. A route is reported when the flag ends False.
			ThisRouteDiffers = True
			Dim sActualObjectNameKey As String = IIf(mvarDBIsCaseSensitive, TargetServiceBrokerRoute.ObjectName, TargetServiceBrokerRoute.ObjectName.ToLowerInvariant)
			If DictionarySource.ContainsKey(sActualObjectNameKey) Then
				SourceServiceBrokerRoute = DictionarySource.Item(sActualObjectNameKey)

				If SourceServiceBrokerRoute.ADDRESS <> TargetServiceBrokerRoute.ADDRESS Then
					ThisRouteDiffers = False
				End If
				If SourceServiceBrokerRoute.AUTHORIZATION <> TargetServiceBrokerRoute.AUTHORIZATION Then
					ThisRouteDiffers = False
				End If
				If SourceServiceBrokerRoute.BROKER_INSTANCE <> TargetServiceBrokerRoute.BROKER_INSTANCE Then
					ThisRouteDiffers = False
				End If
				' A lifetime mismatch is ignored only when both routes report HasExpired. If one
				' route has expired and the other has not, or neither has expired, it counts as a
				' mismatch. Because VB And does not short-circuit, both HasExpired values are
				' read.
				If SourceServiceBrokerRoute.LIFETIME <> TargetServiceBrokerRoute.LIFETIME Then
					If SourceServiceBrokerRoute.HasExpired And TargetServiceBrokerRoute.HasExpired Then
						' This route differs - but actually that is fine in terms of
						' syncing the tables - since the entry will disapear after
						' an hour of just sitting there!
					Else
						ThisRouteDiffers = False
					End If
				End If
				If SourceServiceBrokerRoute.MIRROR_ADDRESS <> TargetServiceBrokerRoute.MIRROR_ADDRESS Then
					ThisRouteDiffers = False
				End If
				If SourceServiceBrokerRoute.SERVICE_NAME <> TargetServiceBrokerRoute.SERVICE_NAME Then
					ThisRouteDiffers = False
				End If

				If Not ThisRouteDiffers Then
					' The name is reported under the target's spelling, and both route objects are
					' kept under that same key.
					ServiceBrokerRoutesDiffer.Add("[" & TargetServiceBrokerRoute.ObjectName & "]")
					g_colServiceBrokerRoutesTarget.Add(TargetServiceBrokerRoute, TargetServiceBrokerRoute.ObjectName)
					g_colServiceBrokerRoutesSource.Add(SourceServiceBrokerRoute, TargetServiceBrokerRoute.ObjectName)
				End If
			End If

		Next

		If UpdatedUser Then
			RaiseEvent CompareStatus("Getting collection from target...", TargetCollection.Count, TargetCollection.Count)
		End If
		If g_oUserSettings.StopProcessing Then
			Return False
		End If
		ServiceBrokerRoutesDiffer = SortOutCollection(ServiceBrokerRoutesDiffer)
		Return (ServiceBrokerRoutesDiffer.Count = 0)
	End Function

	''' <summary>
	''' Services follow the same definition-string comparison as bindings, but an empty source or
	''' target yields True through the normal path rather than an early return.
	''' </summary>
	Friend Function NoServiceBrokerServicesDiffer(ByRef ServiceBrokerServicesDiffer As Microsoft.VisualBasic.Collection) As Boolean
		Dim DictionarySource As New Dictionary(Of String, CompAndSync.ServiceBrokerService)
		Dim SourceCollection As New Microsoft.VisualBasic.Collection
		Dim TargetCollection As New Microsoft.VisualBasic.Collection
		ServiceBrokerServicesDiffer = New Microsoft.VisualBasic.Collection

		g_colServiceBrokerServicesTarget = New Microsoft.VisualBasic.Collection
		g_colServiceBrokerServicesSource = New Microsoft.VisualBasic.Collection

		GetServiceBrokerServiceDefinitions(TSQL.Server.Source, SourceCollection)

		Dim UpdatedUser As Boolean = False
		Dim i As Integer = 0

		Dim SourceServiceBrokerService As CompAndSync.ServiceBrokerService
		For Each SourceServiceBrokerService In SourceCollection
			i += 1
			If i Mod 100 = 0 Then
				RaiseEvent CompareStatus("Getting collection from source...", i, SourceCollection.Count)
				If g_oUserSettings.StopProcessing Then
					Return False
				End If
				UpdatedUser = True
			End If
			DictionarySource.Add(IIf(mvarDBIsCaseSensitive, SourceServiceBrokerService.ObjectName, SourceServiceBrokerService.ObjectName.ToLowerInvariant), SourceServiceBrokerService)
		Next

		If UpdatedUser Then
			RaiseEvent CompareStatus("Getting collection from source...", SourceCollection.Count, SourceCollection.Count)
		End If
		If g_oUserSettings.StopProcessing Then
			Return False
		End If
		Dim TargetServiceBrokerService As CompAndSync.ServiceBrokerService
		GetServiceBrokerServiceDefinitions(TSQL.Server.Target, TargetCollection)

		i = 0
		UpdatedUser = False
		For Each TargetServiceBrokerService In TargetCollection
			i += 1
			If i Mod 100 = 0 Then
				RaiseEvent CompareStatus("Getting collection from target...", i, TargetCollection.Count)
				If g_oUserSettings.StopProcessing Then
					Return False
				End If
				UpdatedUser = True
			End If
			Dim sActualObjectNameKey As String = IIf(mvarDBIsCaseSensitive, TargetServiceBrokerService.ObjectName, TargetServiceBrokerService.ObjectName.ToLowerInvariant)
			If DictionarySource.ContainsKey(sActualObjectNameKey) Then
				SourceServiceBrokerService = DictionarySource.Item(sActualObjectNameKey)
				If TargetServiceBrokerService.ObjectDefinition <> SourceServiceBrokerService.ObjectDefinition Then
					ServiceBrokerServicesDiffer.Add("[" & TargetServiceBrokerService.ObjectName & "]")
					g_colServiceBrokerServicesTarget.Add(TargetServiceBrokerService, TargetServiceBrokerService.ObjectName)
					g_colServiceBrokerServicesSource.Add(SourceServiceBrokerService, TargetServiceBrokerService.ObjectName)
				End If
			End If
		Next
		If UpdatedUser Then
			RaiseEvent CompareStatus("Getting collection from target...", TargetCollection.Count, TargetCollection.Count)
		End If
		If g_oUserSettings.StopProcessing Then
			Return False
		End If
		ServiceBrokerServicesDiffer = SortOutCollection(ServiceBrokerServicesDiffer)
		Return (ServiceBrokerServicesDiffer.Count = 0)
	End Function

	''' <summary>
	''' Only the ObjectDefinition strings of the source contracts are kept in the dictionary.
	''' Differing contract names are reported, but no class-level collection is filled for them.
	''' </summary>
	Friend Function NoServiceBrokerContractsDiffer(ByRef ServiceBrokerContractsDiffer As Microsoft.VisualBasic.Collection) As Boolean
		Dim Source As New Dictionary(Of String, String)
		Dim SourceCollection As New Microsoft.VisualBasic.Collection
		Dim TargetCollection As New Microsoft.VisualBasic.Collection
		ServiceBrokerContractsDiffer = New Microsoft.VisualBasic.Collection

		' The same empty first argument is passed for both the source fetch and the target fetch.
		GetServiceBrokerContractDefinitions("", TSQL.Server.Source, SourceCollection)

		Dim UpdatedUser As Boolean = False
		Dim i As Integer = 0
		Dim SourceServiceBrokerObject As CompAndSync.ServiceBrokerGenericType
		For Each SourceServiceBrokerObject In SourceCollection
			i += 1
			If i Mod 100 = 0 Then
				RaiseEvent CompareStatus("Getting collection from source...", i, SourceCollection.Count)
				If g_oUserSettings.StopProcessing Then
					Return False
				End If
				UpdatedUser = True
			End If
			Source.Add(IIf(mvarDBIsCaseSensitive, SourceServiceBrokerObject.ObjectName, SourceServiceBrokerObject.ObjectName.ToLowerInvariant), SourceServiceBrokerObject.ObjectDefinition)
		Next

		If UpdatedUser Then
			RaiseEvent CompareStatus("Getting collection from source...", SourceCollection.Count, SourceCollection.Count)
		End If
		If g_oUserSettings.StopProcessing Then
			Return False
		End If
		Dim TargetSB As CompAndSync.ServiceBrokerGenericType
		GetServiceBrokerContractDefinitions("", TSQL.Server.Target, TargetCollection)
		i = 0
		UpdatedUser = False

		For Each TargetSB In TargetCollection
			i += 1
			If i Mod 100 = 0 Then
				RaiseEvent CompareStatus("Getting collection from target...", i, TargetCollection.Count)
				If g_oUserSettings.StopProcessing Then
					Return False
				End If
				UpdatedUser = True
			End If
			Dim sActualObjectNameKey As String = IIf(mvarDBIsCaseSensitive, TargetSB.ObjectName, TargetSB.ObjectName.ToLowerInvariant)
			Dim SourceSB As String
			If Source.ContainsKey(sActualObjectNameKey) Then
				SourceSB = Source.Item(sActualObjectNameKey)
				' Contracts whose definitions are equal strings are treated as identical;
				' contracts present on only one side are never reported here.
				If TargetSB.ObjectDefinition <> SourceSB Then
					ServiceBrokerContractsDiffer.Add("[" & TargetSB.ObjectName & "]")
				End If
			End If
		Next

		If UpdatedUser Then
			RaiseEvent CompareStatus("Getting collection from target...", TargetCollection.Count, TargetCollection.Count)
		End If
		If g_oUserSettings.StopProcessing Then
			Return False
		End If
		ServiceBrokerContractsDiffer = SortOutCollection(ServiceBrokerContractsDiffer)
		Return (ServiceBrokerContractsDiffer.Count = 0)
	End Function

	''' <summary>
	''' Schemas are compared on AUTHORIZATION alone. StopProcessing is checked before each fetch,
	''' but not inside the comparison loop.
	''' </summary>
	Friend Function NoSchemasDiffer(ByRef SchemasDiffer As Microsoft.VisualBasic.Collection) As Boolean
		Dim sourceSchemas As Dictionary(Of String, CompAndSync.SchemaProperties)
		Dim SourceSchema As CompAndSync.SchemaProperties
		Dim kvpTargetPair As KeyValuePair(Of String, CompAndSync.SchemaProperties)
		If g_oUserSettings.StopProcessing Then
			Return False
		End If

		sourceSchemas = GetSchemaDefinitions(TSQL.Server.Source)
		SchemasDiffer = New Microsoft.VisualBasic.Collection
		If g_oUserSettings.StopProcessing Then
			Return False
		End If

		For Each kvpTargetPair In GetSchemaDefinitions(TSQL.Server.Target)
			' Keys are used exactly as GetSchemaDefinitions produces them; no case folding is
			' applied in this function.
			If sourceSchemas.ContainsKey(kvpTargetPair.Key) Then
				SourceSchema = sourceSchemas.Item(kvpTargetPair.Key)
				' NB Don't check default schema - we alter just the user as necessary if the 
				' schema name is not present in the target.
				If SourceSchema.AUTHORIZATION <> kvpTargetPair.Value.AUTHORIZATION Then
					SchemasDiffer.Add("[" & kvpTargetPair.Value.SchemaName & "]")
					' g_dicSchemasTarget is not recreated in this function, so it still holds
					' whatever entries it had before the call.
					g_dicSchemasTarget.Add(kvpTargetPair.Key, kvpTargetPair.Value)
				End If
			End If
		Next

		SchemasDiffer = SortOutCollection(SchemasDiffer)
		Return (SchemasDiffer.Count = 0)
	End Function

	''' <summary>
	''' When the source has no message types, the function returns True before the target
	''' definitions are ever fetched.
	''' </summary>
	Friend Function NoServiceBrokerMessageTypesDiffer(ByRef ServiceBrokerMessageTypesDiffer As Microsoft.VisualBasic.Collection) As Boolean
		Dim messageTypesSource As Dictionary(Of String, CompAndSync.ServiceBrokerGenericType)
		Dim kvpTargetPair As KeyValuePair(Of String, CompAndSync.ServiceBrokerGenericType)
		If g_oUserSettings.StopProcessing Then
			Return False
		End If

		messageTypesSource = GetServiceBrokerMessageTypeDefinitions(TSQL.Server.Source)
		If g_oUserSettings.StopProcessing Then
			Return False
		End If

		ServiceBrokerMessageTypesDiffer = New Microsoft.VisualBasic.Collection
		If messageTypesSource.Count = 0 Then
			Return True
		End If

		' The target dictionary is fetched inline and used only for this loop; keys are matched
		' exactly as GetServiceBrokerMessageTypeDefinitions produces them.
		For Each kvpTargetPair In GetServiceBrokerMessageTypeDefinitions(TSQL.Server.Target)
			If messageTypesSource.ContainsKey(kvpTargetPair.Key) Then
				Dim SBTarget As CompAndSync.ServiceBrokerGenericType = kvpTargetPair.Value
				If SBTarget.ObjectDefinition <> messageTypesSource.Item(kvpTargetPair.Key).ObjectDefinition Then
					ServiceBrokerMessageTypesDiffer.Add("[" & kvpTargetPair.Value.ObjectName & "]")
					' g_colServiceBrokerMessageTypesTarget is not reset here either, so it
					' accumulates entries across calls.
					g_colServiceBrokerMessageTypesTarget.Add(kvpTargetPair.Key, kvpTargetPair.Value)
				End If
			End If
		Next

		ServiceBrokerMessageTypesDiffer = SortOutCollection(ServiceBrokerMessageTypesDiffer)
		Return (ServiceBrokerMessageTypesDiffer.Count = 0)
	End Function

	''' <summary>
	''' This builds the same key form used by the collections dictionary. For example, Schema "dbo"
	''' and Name "Orders" become "[dbo].[orders]" on a case-insensitive database, and
	''' "[dbo].[Orders]" when the database is case sensitive.
	''' </summary>
	Friend Function GetXMLSchemaCollection(ByVal Schema As String, ByVal Name As String, ByVal Server As TSQL.Server) As CompAndSync.XmlSchemaCollectionProperties
		Dim CollectionName As String = "[" & Schema & "].[" & Name & "]"
		If Not mvarDBIsCaseSensitive Then
			CollectionName = CollectionName.ToLowerInvariant
		End If
		' The full dictionary for the server is fetched on every call before indexing. The
		' Dictionary indexer throws KeyNotFoundException when no collection has that name.
		Return GetXMLSchemaCollections(Server)(CollectionName)
	End Function

	Friend Function GetXMLSchemaCollections(ByVal Server As TSQL.Server) As Dictionary(Of String, CompAndSync.XmlSchemaCollectionProperties)
		' This delegates to the two-argument overload, passing a new empty list.
		Return GetXMLSchemaCollections(Server, New List(Of CreateObjectScripts.SchemaObjectNameType))
	End Function

#End Region
#End Region

End Class
