' Runs single data actions and role-membership changes for the sync class. DoDataAction receives
' an object name that may end in a semicolon and an earlier error message. DataItemHasErrorMessage
' splits off that message, and DoDataAction uses it to decide whether the item runs on the first
' pass or on the retry pass. Approved items go to mvarAddDropChange. Role entries are split into
' role and user names before a user is added to or dropped from a role.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.CompAndSyncAPI.[Shared]

Partial Public Class CompAndSync


	''' <summary>
	''' Returns the enum member's name, for example the name of UserDeleteFromRole.
	''' </summary>
	Private Function GetProcessName(ObjectType As CompAndSync.OperationType) As String


		GetProcessName = ObjectType.ToString


	End Function

	''' <summary>
	''' Returns True only if no columns are missing in either direction for this object and the
	''' source table has a primary or unique key; otherwise bFound stays False.
	''' </summary>
	Private Function SchemaOKtoRetry(ObjectName As String) As Boolean
		Dim colDifferences As Collection = Nothing
		Dim bFound As Boolean
		Dim sTableName As String
		Dim sOwner As String
		sOwner = String.Empty
		sTableName = String.Empty
		If Me.mvarCompareDatabases.NoColumnsMissing(colDifferences, True, ObjectName) AndAlso Me.mvarCompareDatabases.NoColumnsMissing(colDifferences, False, ObjectName) Then
			SeperateOwnerNameFromString(ObjectName, sOwner, sTableName)
			bFound = Me.mvarCompareDatabases.TableHasPrimaryOrUniqueKey(sOwner, sTableName, TSQL.Server.Source)
		End If
		Return bFound
	End Function

	''' <summary>
	''' For "dbo.T; timeout" this sets sErrorMessage to "timeout" and ObjectName to "dbo.T" and
	''' returns True; a name with no semicolon is left alone and the function returns False.
	''' </summary>
	Private Function DataItemHasErrorMessage(ByRef ObjectName As String, ByRef sErrorMessage As String) As Boolean

		If InStr(1, ObjectName, ";") Then
			sErrorMessage = Trim(Mid(ObjectName, InStr(1, ObjectName, ";") + 1))
			ObjectName = Replace(ObjectName, sErrorMessage, "")
			ObjectName = Trim(Replace(ObjectName, ";", ""))
			DataItemHasErrorMessage = True
		End If

	End Function

	Private Function DoDataAction(ObjectName As String, ByRef sErrorMessage As String, IsRetry2 As Boolean, DataActionType As AddDropOrChange.DataOperation) As Boolean

		If IsRetry2 Then

			' An item that failed earlier is retried only if its schema passes SchemaOKtoRetry.
			If DataItemHasErrorMessage(ObjectName, sErrorMessage) Then
				If SchemaOKtoRetry(ObjectName) Then
					DoDataAction = True
				End If
			Else
				'Has no error message so must have already succeeded, so return true
				DoDataAction = True
			End If

		Else


			' On the first pass, items that already carry an error message are skipped.
			If Not DataItemHasErrorMessage(ObjectName, sErrorMessage) Then
				DoDataAction = True
			End If


		End If
		If DoDataAction Then

			' The result of the dispatched call replaces the gate value; RelatedDataInsert passes
			' the raw name and no retry flag.
			Select Case DataActionType

				Case AddDropOrChange.DataOperation.Deleting
					DoDataAction = Me.mvarAddDropChange.DropData(GetOwnerTableName(ObjectName), sErrorMessage, IsRetry2)

				Case AddDropOrChange.DataOperation.Inserting
					DoDataAction = Me.mvarAddDropChange.AddData(GetOwnerTableName(ObjectName), sErrorMessage, IsRetry2)

				Case AddDropOrChange.DataOperation.Updating
					DoDataAction = Me.mvarAddDropChange.UpdateData(GetOwnerTableName(ObjectName), sErrorMessage, IsRetry2)

				Case AddDropOrChange.DataOperation.RelatedDataInsert
					DoDataAction = mvarAddDropChange.AddRelatedData(ObjectName, sErrorMessage)

				Case Else
					DoDataAction = False
			End Select

			' When a target copy is being built for a delta, each successful action raises a
			' messages-only progress event with zero counts.
			If g_oUserSettings.CreatingTargetCopyForDelta And DoDataAction Then
				ReportCompAndSyncProgressAndRaiseEvent(CompAndSync.OperationType.MessagesOnly, CompAndSync.ProcessStatus.Executing, 0, 0, String.Empty, New Collection, String.Empty, String.Empty, String.Empty)
			End If

		End If




	End Function

	''' <summary>
	''' For "Role [R] User [U]" this gives sRole "R" and sUser "U"; the input must contain the
	''' role's brackets first and the word User before the user's brackets.
	''' </summary>
	Private Sub UserAndRoleSeperate(ByRef sUser As String, ByRef sRole As String, RoleAndUser As String)

		sRole = Mid(RoleAndUser, InStr(1, RoleAndUser, "[") + 1)
		sRole = Mid(sRole, 1, InStr(1, sRole, "]") - 1)
		sUser = Mid(RoleAndUser, InStr(1, RoleAndUser, "User"))
		sUser = Mid(sUser, InStr(1, sUser, "[") + 1)
		sUser = Mid(sUser, 1, InStr(1, sUser, "]") - 1)

	End Sub

	Private Function DoUsersInRoles(DBOperation As CompAndSync.OperationType, RoleAndUser As String, ByRef sErrorMessage As String) As Boolean


		Dim sUser As String : Dim sRole As String
		sUser = String.Empty
		sRole = String.Empty

		UserAndRoleSeperate(sUser, sRole, RoleAndUser)

		' Any operation other than UserDeleteFromRole adds the user to the role.
		If DBOperation = CompAndSync.OperationType.UserDeleteFromRole Then
			DoUsersInRoles = Me.mvarAddDropChange.DropUserFromRole(sRole, sUser, sErrorMessage)
		Else
			DoUsersInRoles = Me.mvarAddDropChange.AddUserToRole(sRole, sUser, sErrorMessage)
		End If


	End Function


	''' <summary>
	''' InTarget chooses which side is checked for missing role members, and colDifferences is
	''' filled by reference.
	''' </summary>
	Private Function GetDifferencesInRoles(ByRef colDifferences As Collection, InTarget As Boolean) As Boolean
		GetDifferencesInRoles = Me.mvarCompareDatabases.NoUsersMissingFromRoles(colDifferences, InTarget)
	End Function



End Class
