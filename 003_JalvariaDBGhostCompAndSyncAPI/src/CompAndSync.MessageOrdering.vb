Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.IO
Imports Jalvaria.DBGhost.Common
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient



Partial Public Class CompAndSync

    ''' <summary>
    ''' This will reorder a collection based on the object_executionorder.xml, formatted Script collection
    ''' </summary>
    ''' <param name="Scripts">by ref collection</param>
    ''' <param name="ObjectType">Script type (sp,udf,tbl,etc.,)</param>
    ''' <remarks></remarks>
    Public Sub FormatCollectionByRunningOrder(ByRef Scripts As Collection, ByVal ObjectType As OperationType)
        ' Any error leaves Scripts as passed in, so callers always get either the reordered set or
        ' the original set.
        On Error GoTo Oops
        If ReadInOrderByXML(Scripts, ObjectType) Then
            ' Runs only when an ordering file was applied, so the final order is unlisted scripts
            ' first, then listed scripts from last-listed to first-listed.
            Scripts = ReverseCollection(Scripts)
        End If
Oops:
    End Sub

    Private Function ReverseCollection(ByVal CollectionToReverse As Collection) As Collection
        Dim objReversedCollection As New Collection
        For i As Int32 = CollectionToReverse.Count To 1 Step -1
            objReversedCollection.Add(CollectionToReverse.Item(i))
        Next
        Return objReversedCollection
    End Function

    ''' <summary>
    ''' this will spoon feed the structure for the rest-of-the-world?
    ''' XML to Memory to VB6.
    ''' </summary>
    ''' <param name="Scripts">By ref collection</param>
    ''' <param name="ObjectType">Type of operation (table/stored procedure/user defined funtion/view</param>
    ''' <returns>True if a ordering file found/false if no changes were applied to collection</returns>
    ''' <remarks>object_executionorder.xml</remarks>
    Private Function ReadInOrderByXML(ByRef Scripts As Collection, ByVal ObjectType As OperationType) As Boolean
        Try

            Dim xmlDoc As XmlDocument = New XmlDocument
            Dim dicOrderedScripts As New Dictionary(Of String, String)
            Dim colScriptsWithNoOrder As New Collection
            Dim strScriptFileName As String
            Dim strConfigFolder As String
            Dim strScriptTitle As String
            Dim x As Integer
            Dim y As Integer

            ' *** Reading from *** '
            strConfigFolder = System.IO.Path.GetTempPath & "\DBGConfg"
            ' The file name is built from the target database name, so each database has its own
            ' ordering files.
            strScriptTitle = dbTarget

            Select Case ObjectType
                Case OperationType.SPCreate : strScriptFileName = strConfigFolder & "\" & strScriptTitle & "_StoredProcCreate.xml"
                Case OperationType.DataCreate : strScriptFileName = strConfigFolder & "\" & strScriptTitle & "_DataInserts.xml"
                Case OperationType.DataDiffer : strScriptFileName = strConfigFolder & "\" & strScriptTitle & "_DataUpdates.xml"
                Case OperationType.DataDrop : strScriptFileName = strConfigFolder & "\" & strScriptTitle & "_DataDeletes.xml"
                ' For other operation types the function returns False and the collection is left
                ' unchanged.
                Case Else : GoTo Oops
            End Select

            ' Keys are lower-cased so matching against the file ignores case. Two scripts that
            ' differ only in case make Add throw, which returns False with Scripts unchanged.
            For Each strEntry As String In Scripts
                dicOrderedScripts.Add(strEntry.ToLowerInvariant, strEntry)
            Next

            ' A missing or malformed file throws here and returns False with Scripts unchanged.
            xmlDoc.Load(strScriptFileName)
            Dim cRoot As XmlNode = xmlDoc.DocumentElement
            Dim strFileName As String

            ' Only the grandchildren of the root element are read, and their text must equal a
            ' script name.
            For x = 0 To cRoot.ChildNodes.Count - 1
                For y = 0 To cRoot.ChildNodes.Item(x).ChildNodes.Count - 1
                    strFileName = cRoot.ChildNodes.Item(x).ChildNodes.Item(y).InnerText
                    If dicOrderedScripts.ContainsKey(strFileName.ToLowerInvariant) Then
                        colScriptsWithNoOrder.Add(dicOrderedScripts.Item(strFileName.ToLowerInvariant))
                        ' Removing the match means a name listed twice in the file is placed only
                        ' once, at its first position.
                        dicOrderedScripts.Remove(strFileName.ToLowerInvariant)
                    End If
                Next
            Next

            ' Scripts the file never names are kept and appended after the listed ones.
            For Each item As KeyValuePair(Of String, String) In dicOrderedScripts
                colScriptsWithNoOrder.Add(item.Value)
            Next

            Scripts = colScriptsWithNoOrder
            Return True

        Catch ex As Exception
            Return False
        End Try
Oops:
    End Function

    ''' <summary>
    ''' This procedure was written to isolate VB6 specific collection data to CompAndSync.
    ''' String arrays are not supported by VB6. When we talk to VB6 via dbgCompAndSync, the CompAndSync.exe,
    ''' we need to translate all arrays to Collections so VB6 can read values from the resulting object.
    ''' </summary>
    ''' <param name="colMessages">A collection of messages generated by a background process.</param>
    ''' <param name="sErrorMessage">A string value, delimited with carriage returns "\r\n" </param>
    ''' <remarks></remarks>
    Public Sub FormatMessagesCollection(ByRef colMessages As Collection, ByRef sErrorMessage As String)
        ' Stays Nothing when the message is empty, so callers must check for Nothing.
        colMessages = Nothing

        If Not String.IsNullOrEmpty(sErrorMessage) Then
            If sErrorMessage.Contains("[Microsoft][ODBC SQL Server Driver][SQL Server]") Then
                sErrorMessage = sErrorMessage.Replace("[Microsoft][ODBC SQL Server Driver][SQL Server]", String.Empty).Trim
            End If
            If GlobalsAndUtilsModule.g_oUserSettings.Task = ProcessTasks.CompareAndSynchronize And GlobalsAndUtilsModule.g_oUserSettings.dbTarget.Contains("dbgtmpdb") Then
                If sErrorMessage.Contains(GlobalsAndUtilsModule.g_oUserSettings.dbTarget) Then
                    sErrorMessage = sErrorMessage.Replace(GlobalsAndUtilsModule.g_oUserSettings.dbTarget, String.Empty).Trim
                    ' Removing the database name can leave empty quotes or brackets, for example
                    ' "object 'dbgtmpdb'" becomes "object ''". These leftovers are stripped as
                    ' well.
                    If sErrorMessage.Contains("''") Then
                        sErrorMessage = sErrorMessage.Replace("''", String.Empty).Trim
                    End If
                    If sErrorMessage.Contains("[]") Then
                        sErrorMessage = sErrorMessage.Replace("[]", String.Empty).Trim
                    End If
                End If
            End If

            colMessages = New Collection

            ' Blank lines are dropped, so two CRLFs in a row add no empty message.
            For Each sMessage As String In Split(sErrorMessage, vbNewLine)
                If Not String.IsNullOrEmpty(sMessage) Then
                    colMessages.Add(sMessage)
                End If
            Next
        End If

    End Sub

End Class
