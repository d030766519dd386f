' Declares data-only structures, nested in the partial CompAndSync class, that hold properties of
' database role permissions, user-defined types, users, triggers, views and XML schema
' collections. None of them has methods, so all their behaviour comes from the language's rules
' for structure fields. Each is a value type that is copied on assignment. Its List, Dictionary
' and StringBuilder fields are references, so copies share those objects.
Imports System.Text
Imports Jalvaria.DBGhost
Imports Jalvaria.DBGhost.Features

Partial Public Class CompAndSync

#Region "Class Level Structs"

    ''' <summary>
    ''' User and Role permissions
    ''' </summary>
    Friend Structure UserAndRolePermissionProperties
        Public user_role_name As String
        Public permission_name As String
        Public state_desc As String
    End Structure

    ''' <summary>
    ''' User Defined Types
    ''' </summary>
    Friend Structure UserDefinedDataTypeProperties
        Public name As String
        Public system_name As String
        Public [schema] As String
        Public [owner] As String
        Public max_length As Integer
        Public [precision] As Integer
        Public scale As Integer
        Public collation_name As String
        Public is_nullable As Boolean

        Public is_assembly_type As Boolean

        Public default_schema As String
        Public default_name As String

        Public rule_schema As String
        Public rule_name As String

        Public assembly_name As String
        Public assembly_class As String

        ''' <summary>
        ''' A structure declared without assignment leaves this list as Nothing, so it must be
        ''' created before items are added. Copies of the structure point at the same list.
        ''' </summary>
        Public extended_properties As List(Of String)
        Public is_table_type As Boolean
        Public table_type_syntax As String
        Public has_index_on_computed_column As Boolean

    End Structure

    ''' <summary>
    ''' User Object properties
    ''' </summary>
    Friend Structure UserProperties
        Public name As String
        Public login As String
        Public certificate As String
        Public asymmetric_key As String
        Public default_schema As String
        Public hasdbaccess As Boolean
        Public extended_properties As List(Of String)
        ''' <summary>
        ''' A new structure leaves this list as Nothing too. Adding to it through one copy of a
        ''' UserProperties value is seen by every copy made from it.
        ''' </summary>
        Public role_membership As List(Of String)
    End Structure

    Friend Structure TriggerProperties
        Public Schema As String
        Public Name As String
        ''' <summary>
        ''' StringBuilder is a reference type, so copying a TriggerProperties value shares this
        ''' builder. Text appended through one copy shows in all of them.
        ''' </summary>
        Public SQLText As StringBuilder
        Public ParentName As String
        Public ParentIsTable As Boolean

        Public IsExtendedProc As Boolean
        ''' <summary>
        ''' Boolean fields start as False in a default structure, so an unset flag cannot be told
        ''' apart from an explicit False.
        ''' </summary>
        Public ExecIsTriggerDisabled As Boolean
        Public IsExecuted As Boolean
        Public ExecIsFirstDeleteTrigger As Boolean
        Public ExecIsFirstInsertTrigger As Boolean
        Public ExecIsFirstUpdateTrigger As Boolean
        Public ExecIsLastDeleteTrigger As Boolean
        Public ExecIsLastInsertTrigger As Boolean
        Public ExecIsLastUpdateTrigger As Boolean
        Public ExecIsAnsiNullsOn As Boolean
        Public ExecIsQuotedIdentOn As Boolean

        Public IsCLR As Boolean
        Public IsEncrypted As Boolean
        Public ExtendedProperties As List(Of String)
        ''' <summary>
        ''' Integer fields such as this start at zero when the structure is declared with Dim or
        ''' New.
        ''' </summary>
        Public colid As Integer
    End Structure


    Friend Structure ViewProperties
        Public Schema As String
        Public Name As String
        Public Key As String
        Public SchemaObjectName As String
        Public SQLText As StringBuilder
        Public ExecIsAnsiNullsOn As Boolean
        Public ExecIsQuotedIdentOn As Boolean
        Public IsEncrypted As Boolean
        Public IsSchemaBound As Boolean
        Public ExtendedProperties As List(Of String)
        ''' <summary>
        ''' Dictionary keys are unique, so calling Add with the same column name twice throws.
        ''' Assigning through the indexer replaces the Integer stored for that name.
        ''' </summary>
        Public Columns As Dictionary(Of String, Integer)
        Public colid As Integer
        Public ObjectsThatTheViewReference As List(Of String)
    End Structure

    Friend Structure XmlSchemaCollectionProperties
        Public [schema] As String
        Public [name] As String
        Public [xml_schema_namespace] As String
        ''' <summary>
        ''' Like the other list fields, this stays Nothing until a list is assigned.
        ''' </summary>
        Public [extended_properties] As List(Of String)
    End Structure

#End Region


End Class
