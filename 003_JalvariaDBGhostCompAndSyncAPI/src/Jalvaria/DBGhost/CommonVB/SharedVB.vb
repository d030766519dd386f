' Splits a SQL script file into separate batch statements at lines that hold only GO, and also
' offers helpers that set or test a file's Hidden attribute and append text to a per-run trace
' file. ReadInBatchFileAndSeperateIntoSQLStatements passes each line to
' RemoveCommentsAndStringLiteralsFromLine, which hands off to the block-comment, string-literal
' and square-bracket removers. The stripped copy is used only to recognise GO, while the raw lines
' are buffered and flushed as statements. Open block-comment depth and open-literal state travel
' between lines through ByRef arguments, so one file's lines must be processed in order. A
' ServerMajorVersion below 9 keeps block comments in the stripped text and lets GO lines inside
' them split batches.
Imports System.IO
Imports System.Text

Namespace Global.Jalvaria.DBGhost.CommonVB
    Friend Module SharedVB

        ''' <summary>
        ''' Empty until the first WriteDebugInfo call builds the path; from then on every trace in
        ''' the process appends to that same file, named by the UTC time of that first call.
        ''' </summary>
        Private _DebugFilename As String = String.Empty

        ''' <summary>
        ''' ORs Hidden into the current attributes, so ReadOnly, System and any other flags already
        ''' set are kept.
        ''' </summary>
        Friend Sub HideFile(ByVal filename As String)
            File.SetAttributes(filename, File.GetAttributes(filename) Or FileAttributes.Hidden)
        End Sub

        ''' <summary>
        ''' Masks out the Hidden bit, so the result does not depend on any other attributes the file
        ''' carries.
        ''' </summary>
        Friend Function FileIsHidden(ByVal filename As String) As Boolean
            Return ((File.GetAttributes(filename) And FileAttributes.Hidden) = FileAttributes.Hidden)
        End Function

        ''' <summary>
        ''' Any exception from building the path or appending is caught and discarded, so a trace
        ''' write never reaches the caller; if the append fails, the path is still kept and reused
        ''' on the next call.
        ''' </summary>
        Friend Sub WriteDebugInfo(ByVal text As String)
            ' Write debug info to the local application data folder on the client machine: <local app data>\DBGhost
            Try
                If _DebugFilename.Equals(String.Empty) Then
                    _DebugFilename = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & _
                                     IO.Path.DirectorySeparatorChar & "DBGhost" & IO.Path.DirectorySeparatorChar
                    ' The timestamp uses the UTC time with the yyyyMMdd_HHmmss pattern, which
                    ' resolves to the second, so two processes whose first trace falls in the same
                    ' second append to one file.
                    _DebugFilename += "CompAndSyncAPI_DebugTrace_" & DateTime.Now.ToUniversalTime().ToString("yyyyMMdd_HHmmss") & ".txt"
                End If
                ' AppendAllText creates the file if it is missing and adds the text plus a newline
                ' at its end.
                IO.File.AppendAllText(_DebugFilename, text & Environment.NewLine)
            Catch ex As Exception

            End Try
        End Sub

        '''<summary>
        ''' Opens the batch file seperates the sql into a series of insert/update/delete/select/create/alter/drop statement and removes the GO(s) from the batch file content
        ''' Returns the array of SQL statements. The array could be empty if all statements contianed with in the file are commented out.
        ''' This method is not responsible for identifying the SQL type.
        ''' </summary>
        ''' <param name="SQLStatements">List of individual sql statements to add to.</param>
        ''' <param name="FilePathName">File to read.</param>
        ''' <param name="ServerMajorVersion">Major version of the target server being compared to.</param>
        ''' <remarks>
        '''  without alot of crazy complecated code.  Yes this code is quite complecated, it used the original file as
        '''  a base, so the changes are within the file, its an iterative process, I could refactor it into something
        '''  more readable at a later date.
        ''' </remarks>
        Friend Sub ReadInBatchFileAndSeperateIntoSQLStatements(ByRef SQLStatements As List(Of String), ByRef FilePathName As String, ByVal ServerMajorVersion As Integer, Optional ByVal AddComment As Boolean = True)
            ' Lines are read whole and grouped into a StringBuilder until a separator line is
            ' seen; the separator line itself is never added to the buffer. Example with the lines
            ' "SELECT 1", "go", "SELECT 2": the first flush adds "SELECT 1", the lowercase go is
            ' matched case-insensitively, and the last line is appended and flushed as "SELECT 2".
            Dim i As Integer
            Dim blnInsertString As Boolean
            Dim lLength As Integer
            Dim lnoOfCommentMarkersRequired As Integer
            Dim sNewString As String
            Dim blnGoFound As Boolean
            Dim sLine As String
            Dim allLines() As String

            ' ReadAllLines splits on CR, LF or CRLF, so each sLine carries no line terminator; an
            ' empty file returns just below without touching SQLStatements or adding batch
            ' markers.
            allLines = IO.File.ReadAllLines(FilePathName)
            lLength = allLines.Length

            i = 0
            Dim itemToAdd As New StringBuilder

            ' searchState, speechMark, blnGoFound and lnoOfCommentMarkersRequired are the
            ' cross-line state handed ByRef to RemoveCommentsAndStringLiteralsFromLine; there
            ' blnGoFound serves as the open-string-literal flag and lnoOfCommentMarkersRequired as
            ' the block-comment depth.
            Dim searchState As SearchingFor
            Dim speechMark As String

            sNewString = String.Empty
            lnoOfCommentMarkersRequired = 0
            speechMark = String.Empty
            searchState = SearchingFor.Unknown

            If lLength = 0 Then
                Exit Sub
            End If

            For Each sLine In allLines

                ' The For Each has already copied the current line into sLine, so blanking its
                ' array slot does not affect this pass; i still indexes that slot because it is
                ' incremented only afterwards.
                allLines(i) = String.Empty
                blnInsertString = False

                ' After the increment i is the 1-based line number, so i = lLength means the last
                ' line.
                i += 1

                If Not String.IsNullOrEmpty(sLine) AndAlso sLine.Trim.Length <> 0 Then
                    sNewString = RemoveCommentsAndStringLiteralsFromLine(sLine, searchState, blnGoFound, speechMark, lnoOfCommentMarkersRequired, ServerMajorVersion)
                    ' is that all end of file dont rely on go
                    If ((i = lLength) Or (lnoOfCommentMarkersRequired = 0 And ServerMajorVersion >= 9) Or ServerMajorVersion < 9) AndAlso sNewString.ToUpperInvariant().Contains("GO") Then
                        ' deal with oracle veriations where the word go is seperated somewhere in the middle
                        ' Not very nice but has to be done, if go is seperated and the sql broken over more than one line the code further down will have cut off the first part of the seperated go and will not be noted as a go
                        ' as the first 2 chars of the line will not be go
                        ' Things like dots and colons could be in between the words g and o as in g..o and go: 
                        ' SAME LOG IN sqlDMO:::functions:::CheckLineForACarridgeReturnOrLineFeed( inputText as string, byref OutPutText as string, byref NoOfCrLfChars as integer ) as ""
                        If sNewString.Contains(Constants.vbCrLf) Then
                            ' Line breaks and tabs are removed and the result trimmed, so only
                            ' text that reduces to exactly two characters matching GO counts: "GO
                            ' -- done" becomes "GO " after stripping and then matches, while "GO
                            ' 5" or "GOTO x" stays longer than two and is kept as ordinary text.
                            sNewString = sNewString.Replace(Constants.vbCrLf, String.Empty)
                        End If
                        If sNewString.Contains(Constants.vbCr) Then
                            sNewString = sNewString.Replace(Constants.vbCr, String.Empty)
                        End If
                        If sNewString.Contains(Constants.vbLf) Then
                            sNewString = sNewString.Replace(Constants.vbLf, String.Empty)
                        End If
                        If sNewString.Contains(Chr(9)) Then
                            sNewString = sNewString.Replace(Chr(9), String.Empty)
                        End If
                        sNewString = sNewString.Trim
                        ' StartsWith plus Length = 2 means the whole trimmed text equals GO in any
                        ' letter case.
                        If sNewString.ToUpperInvariant().StartsWith("GO") AndAlso sNewString.Length = 2 Then
                            blnInsertString = True
                        End If
                    End If
                End If
                ' if last string then add even though not really a go.

                If i = lLength AndAlso blnInsertString = False Then
                    ' A final line that is not GO is appended first and then forces a flush, so
                    ' the tail of the file becomes a statement even without a closing GO; a final
                    ' GO line just flushes the buffer.
                    itemToAdd.AppendLine(sLine)
                    blnInsertString = True
                End If

                'if go identified then insert go into buffer
                If blnInsertString Then

                    ' Every flush resets the block-comment depth, open-literal flag and search
                    ' state, so an unclosed comment or quote in one batch does not carry into the
                    ' next; speechMark is not reset but is chosen again whenever a new literal
                    ' opens.
                    lnoOfCommentMarkersRequired = 0
                    blnGoFound = False
                    searchState = SearchingFor.Unknown

                    If itemToAdd.Length <> 0 Then
                        ' Only buffers shorter than 100 characters get the whitespace-only test
                        ' below, which drops batches made only of blank lines; longer buffers are
                        ' always added.
                        If itemToAdd.Length < 100 Then
                            sNewString = itemToAdd.ToString
                            If sNewString.Contains(vbCrLf) Then
                                sNewString = sNewString.Replace(vbCrLf, String.Empty)
                            End If
                            If sNewString.Contains(vbCr) Then
                                sNewString = sNewString.Replace(vbCr, String.Empty)
                            End If
                            If sNewString.Contains(vbLf) Then
                                sNewString = sNewString.Replace(vbLf, String.Empty)
                            End If
                            If sNewString.Contains(Chr(9)) Then
                                sNewString = sNewString.Replace(Chr(9), String.Empty)
                            End If
                            ' The test uses a copy with breaks and tabs removed, but the statement
                            ' that is added is rebuilt from the untouched buffer.
                            If sNewString.Trim.Length <> 0 Then
                                sNewString = itemToAdd.ToString
                                ' One leading and one trailing vbCrLf are cut, so the statement
                                ' does not end with the terminator AppendLine wrote after its last
                                ' line when that terminator is vbCrLf; the length check turns a
                                ' buffer that is only a vbCrLf into an empty string.
                                If sNewString.StartsWith(vbCrLf) Then
                                    sNewString = sNewString.Substring(vbCrLf.Length)
                                End If
                                If sNewString.EndsWith(vbCrLf) Then
                                    If sNewString.Length - vbCrLf.Length <= 0 Then
                                        sNewString = String.Empty
                                    Else
                                        sNewString = sNewString.Substring(0, sNewString.Length - vbCrLf.Length)
                                    End If
                                End If
                                SQLStatements.Add(RemoveGOFromEndOfStatement(sNewString))
                            End If
                        Else
                            ' Same trimming as the short branch, but without the whitespace-only
                            ' check.
                            sNewString = itemToAdd.ToString
                            If sNewString.StartsWith(vbCrLf) Then
                                sNewString = sNewString.Substring(vbCrLf.Length)
                            End If
                            If sNewString.EndsWith(vbCrLf) Then
                                If sNewString.Length - vbCrLf.Length <= 0 Then
                                    sNewString = String.Empty
                                Else
                                    sNewString = sNewString.Substring(0, sNewString.Length - vbCrLf.Length)
                                End If
                            End If
                            SQLStatements.Add(RemoveGOFromEndOfStatement(sNewString))
                        End If
                    End If
                    ' Clearing the builder starts the next batch empty; the GO line that triggered
                    ' the flush is not appended.
                    itemToAdd.Length = 0
                Else ' not a go, append and begin looking for next go.
                    itemToAdd.AppendLine(sLine)
                End If
                sNewString = String.Empty
            Next
            ' The markers wrap the whole list, and the count includes items the caller placed in
            ' SQLStatements before this call, so the start marker goes at index 0 ahead of those
            ' too. With AddComment False the list holds only the statements.
            If SQLStatements.Count <> 0 And AddComment Then
                SQLStatements.Insert(0, "/*** Starting batch from " & FilePathName & " ***/" & vbCrLf)
                SQLStatements.Add("/*** Ending batch from " & FilePathName & " ***/" & vbCrLf)
            End If
        End Sub

        ''' <summary>
        ''' Cuts a trailing GO off the statement only when GO is a separate final word; otherwise
        ''' the input is returned exactly as passed, trailing breaks included. Example: "SELECT 1
        ''' GO" becomes "SELECT 1 " with the space kept, while "EXEC LOGO" comes back unchanged
        ''' because the text before GO ends in a letter.
        ''' </summary>
        Private Function RemoveGOFromEndOfStatement(ByVal Statement As String) As String
            Dim lStringLength As Integer
            Dim sInitialString As String = String.Empty
            ' A statement with no GO in any letter case skips all the work.
            If Statement.ToUpperInvariant().Contains("GO") = False Then
                Return Statement
            End If
            sInitialString = Statement
StartOfRemoveGoLoop:
            ' The GoTo loop peels CRLF, CR, LF and tab characters off the end, one round at a
            ' time, until none remain, so mixed runs such as tab, CRLF, tab are all removed.
            If Statement.EndsWith(vbCrLf) = True Or Statement.EndsWith(vbCr) = True Or Statement.EndsWith(vbLf) = True Or Statement.EndsWith(Chr(9)) = True Then
                If Statement.EndsWith(vbCrLf) = True Then
                    lStringLength = Statement.Length - vbCrLf.Length
                    If lStringLength > 0 Then
                        Statement = Statement.Substring(0, lStringLength)
                    Else
                        Statement = String.Empty
                    End If
                End If
                If Statement.EndsWith(vbCr) = True Then
                    lStringLength = Statement.Length - vbCr.Length
                    If lStringLength > 0 Then
                        Statement = Statement.Substring(0, lStringLength)
                    Else
                        Statement = String.Empty
                    End If
                End If
                If Statement.EndsWith(vbLf) = True Then
                    lStringLength = Statement.Length - vbLf.Length
                    If lStringLength > 0 Then
                        Statement = Statement.Substring(0, lStringLength)
                    Else
                        Statement = String.Empty
                    End If
                End If
                If Statement.EndsWith(Chr(9)) = True Then
                    lStringLength = Statement.Length - vbTab.Length
                    If lStringLength > 0 Then
                        Statement = Statement.Substring(0, lStringLength)
                    Else
                        Statement = String.Empty
                    End If
                End If
                GoTo StartOfRemoveGoLoop
            End If

            Dim lReturnInitialString As Boolean = True

            ' remove go from end of the string

            Statement = Statement.TrimEnd()
            ' For a statement that is exactly GO after trimming, the length check gives 0, so it
            ' is returned unchanged rather than emptied.
            lStringLength = Statement.Length - "GO".Length
            If lStringLength > 0 AndAlso Statement.Substring(lStringLength).ToUpperInvariant() = "GO" Then
                Statement = Statement.Substring(0, lStringLength)

                ' Only whitespace before the GO proves it is a separate word; the cut version that
                ' is returned keeps that whitespace.
                If Statement.EndsWith(Constants.vbCrLf) Or Statement.EndsWith(Constants.vbCr) Or Statement.EndsWith(Constants.vbLf) Or Statement.EndsWith(Chr(9)) _
                 Or Statement.EndsWith(" "c) Then

                    lReturnInitialString = False

                End If
            End If

            ' sInitialString still holds the original text, so a statement that did not end in a
            ' separate GO is returned with its trailing breaks still in place.
            If lReturnInitialString = True Then
                Return sInitialString
            Else
                Return Statement
            End If

        End Function

        ''' <summary>
        ''' Returns a copy of one line with string literals, -- comments and bracketed names
        ''' removed, and block comments removed too unless ServerMajorVersion is below 9. Each pass
        ''' of the loop picks the earliest marker, strips that construct and repeats until no marker
        ''' remains. Only MultiLineComment and StringLiteral can leave SearchState set on return,
        ''' which makes the next line continue that open construct.
        ''' </summary>
        Private Function RemoveCommentsAndStringLiteralsFromLine(ByVal LineToSearch As String, ByRef SearchState As SearchingFor,
                                                                 ByRef EndStringMarkerRequired As Boolean, ByRef SpeechMark As String,
                                                                 ByRef EndCommentMarkersRequired As Integer, ByVal ServerMajorVersion As Integer) As String

            ' Block comments cut from this line, in the order they were cut, so they can be
            ' reinserted for servers below 9.
            Dim localSearchSpace As New List(Of MultiLinedCommentRemoved)

            Dim lMinIndex As Integer
            Dim lastResort As Boolean = True

            ' Doubled quotes are escapes or empty literals; removing them first, so that 'It''s'
            ' becomes 'Its', keeps an escaped quote from ending the literal early.
            If LineToSearch.Contains("''") Then
                LineToSearch = LineToSearch.Replace("''", String.Empty)

            End If
            If LineToSearch.Contains("""""") Then
                LineToSearch = LineToSearch.Replace("""""", String.Empty)

            End If

            ' The loop runs while any marker remains; square brackets count only when both [ and ]
            ' are present.
            While (LineToSearch.Contains("/*") Or LineToSearch.Contains("*/") Or
                                                LineToSearch.Contains("--") Or LineToSearch.Contains("'") Or
                                                LineToSearch.Contains(Chr(34)) Or
                                                (LineToSearch.Contains("[") And LineToSearch.Contains("]")))

                lastResort = False
                ' When a construct is carried over from an earlier line, the earliest-marker
                ' search is skipped and the open comment or literal is continued. Otherwise the
                ' construct that starts earliest wins: in "SELECT 'a--b'" the quote at 7 comes
                ' before the -- at 9, so the literal is removed and the dashes never truncate the
                ' line.
                If (SearchState = SearchingFor.Unknown) Then
                    If LineToSearch.Contains("/*") Then
                        lMinIndex = LineToSearch.IndexOf("/*")
                        SearchState = SearchingFor.MultiLineComment
                    Else
                        lMinIndex = LineToSearch.Length
                    End If

                    If LineToSearch.Contains("--") AndAlso (LineToSearch.IndexOf("--") < lMinIndex) Then
                        lMinIndex = LineToSearch.IndexOf("--")
                        SearchState = SearchingFor.SingleLineComment
                    End If
                    If LineToSearch.Contains("[") And LineToSearch.Contains("]") AndAlso (LineToSearch.IndexOf("[") < lMinIndex) Then
                        lMinIndex = LineToSearch.IndexOf("[")
                        SearchState = SearchingFor.SquareBrackets
                    End If
                    If LineToSearch.Contains("'") AndAlso (LineToSearch.IndexOf("'") < lMinIndex) Then
                        lMinIndex = LineToSearch.IndexOf("'")
                        SearchState = SearchingFor.StringLiteral
                    End If
                    ' A double quote sets StringLiteral without updating lMinIndex;
                    ' RemoveStringLiteralFromLine then works out for itself which quote kind comes
                    ' first.
                    If SearchState <> SearchingFor.StringLiteral AndAlso LineToSearch.Contains(Chr(34)) AndAlso (LineToSearch.IndexOf(Chr(34)) < lMinIndex) Then
                        SearchState = SearchingFor.StringLiteral
                    End If
                    If SearchState = SearchingFor.Unknown Then
                        'should not get here
                        Exit While
                    End If
                End If

                Select Case SearchState

                    Case SearchingFor.MultiLineComment
                        LineToSearch = RemoveMultiLineCommentFromLine(LineToSearch, EndCommentMarkersRequired, ServerMajorVersion, localSearchSpace)
                        If EndCommentMarkersRequired = 0 Then
                            SearchState = SearchingFor.Unknown
                        End If

                    Case SearchingFor.SingleLineComment
                        ' lMinIndex is the -- position found in this pass, so everything from the
                        ' dashes to the end of the line is dropped.
                        LineToSearch = LineToSearch.Substring(0, lMinIndex)
                        SearchState = SearchingFor.Unknown
                    Case SearchingFor.StringLiteral
                        ' The literal stays open across lines while EndStringMarkerRequired is
                        ' True.
                        LineToSearch = RemoveStringLiteralFromLine(LineToSearch, EndStringMarkerRequired, SpeechMark)
                        If EndStringMarkerRequired = False Then
                            SearchState = SearchingFor.Unknown
                        End If
                    Case SearchingFor.SquareBrackets
                        ' Bracketed text is not followed across lines here, so the state is reset
                        ' at once.
                        LineToSearch = RemoveSquareBracketsFromLine(LineToSearch)
                        SearchState = SearchingFor.Unknown
                End Select
            End While

            ' lastResort is True only when the loop never ran, that is, when the line had no
            ' markers at all. Such a line inside an open literal is blanked. Inside an open block
            ' comment it is blanked only for 9 or higher, so on older servers a bare GO inside a
            ' comment survives and still splits the batch.
            If lastResort Then
                If EndCommentMarkersRequired <> 0 And SearchState = SearchingFor.MultiLineComment Then
                    If ServerMajorVersion >= 9 Then
                        LineToSearch = String.Empty
                    End If
                ElseIf EndStringMarkerRequired = True And SearchState = SearchingFor.StringLiteral Then
                    LineToSearch = String.Empty
                End If
            End If

            ' Reinserts each cut block comment at the index recorded when it was cut, in the order
            ' cut, so for these servers the caller's GO test sees the comment text.
            If ServerMajorVersion < 9 Then ' bring back the multi lined comments
                For Each remove In localSearchSpace
                    LineToSearch = LineToSearch.Insert(remove.index, remove.comment)
                Next
            End If
            Return LineToSearch
        End Function

        ''' <summary>
        ''' When no ] follows the first [, the text from [ to the end of the line is removed. The caller only checks that both characters are present.
        ''' </summary>
        Private Function RemoveSquareBracketsFromLine(ByVal sLineWorking As String) As String
            Dim lAposIndex As Integer
            Dim lMatchingAposIndex As Integer
            Dim sStringLiteral As String
            ' could be column name so remove all chars in between [ and ]
            lAposIndex = sLineWorking.IndexOf("[")
            ' The ] search starts at the [ position, so a ] earlier in the line is ignored.
            lMatchingAposIndex = sLineWorking.IndexOf("]", lAposIndex)
            If lMatchingAposIndex < 0 Then lMatchingAposIndex = sLineWorking.Length - 1
            sStringLiteral = sLineWorking.Substring(lAposIndex, lMatchingAposIndex - lAposIndex + 1)
            ' Replace removes every occurrence of the bracketed text, not just the first: "[a] =
            ' [a]" loses both.
            sLineWorking = sLineWorking.Replace(sStringLiteral, "")
            Return sLineWorking
        End Function

        ''' <summary>
        ''' Strips the first string literal from the line, or the tail of one opened on an earlier
        ''' line. SpeechMark, kept ByRef, remembers which quote opened the literal, so a literal
        ''' opened with ' is closed only by another '.
        ''' </summary>
        Private Function RemoveStringLiteralFromLine(ByVal sLineWorking As String, ByRef EndStringMarkerRequired As Boolean, ByRef SpeechMark As String) As String
            Dim lMatchingAposIndex As Integer
            Dim sStringLiteral As String
            Dim splitString As String

            ' A new literal starts with whichever of ' and " appears first; when neither is
            ' present the line is returned as is.
            If EndStringMarkerRequired = False Then
                If (sLineWorking.Contains("'")) And (sLineWorking.Contains(Chr(34))) Then
                    'odd one out
                    ' ascertain which one is the first one
                    If sLineWorking.IndexOf(Chr(34)) < sLineWorking.IndexOf("'") Then
                        SpeechMark = Chr(34)
                    Else
                        SpeechMark = "'"
                    End If
                ElseIf (sLineWorking.Contains("'")) Then
                    SpeechMark = "'"
                ElseIf (sLineWorking.Contains(Chr(34))) Then
                    SpeechMark = Chr(34)
                Else
                    Return sLineWorking
                End If
            End If


            If (sLineWorking.Contains(SpeechMark)) Then

                lMatchingAposIndex = sLineWorking.IndexOf(SpeechMark)
                ' Continuing an open literal: everything up to and including the first closing
                ' quote is dropped and the literal is closed. Example: after "PRINT 'abc" left the
                ' literal open, the line "def' + 1" becomes " + 1".
                If EndStringMarkerRequired Then
                    If lMatchingAposIndex >= 0 Then
                        lMatchingAposIndex += 1
                        If sLineWorking.Length > lMatchingAposIndex Then
                            sLineWorking = sLineWorking.Substring(lMatchingAposIndex)
                        Else
                            sLineWorking = String.Empty
                        End If
                        EndStringMarkerRequired = False
                    End If
                Else
                    ' splitString is the text after the opening quote, cut to include the closing
                    ' quote when there is one. Example: "SELECT 'x' AS a" loses "'x'" and leaves
                    ' "SELECT  AS a"; "PRINT 'abc" has no closer, so "'abc" is removed and the
                    ' literal is marked open.
                    splitString = sLineWorking.Substring(lMatchingAposIndex + SpeechMark.Length)
                    If splitString.Contains(SpeechMark) Then
                        lMatchingAposIndex = splitString.IndexOf(SpeechMark) + 1
                        splitString = splitString.Substring(0, lMatchingAposIndex)
                    Else
                        EndStringMarkerRequired = True
                    End If
                    sStringLiteral = SpeechMark & splitString
                    ' The VB Replace with Start 1 and Count 1 removes only the first occurrence of
                    ' the literal text.
                    sLineWorking = Replace(sLineWorking, sStringLiteral, String.Empty, 1, 1)
                End If
            ElseIf EndStringMarkerRequired Then
                ' A line inside an open literal with no matching quote is entirely literal, so it
                ' is blanked.
                sLineWorking = String.Empty
            End If
            Return sLineWorking
        End Function

        Private Function RemoveMultiLineCommentFromLine(ByVal LineToSearch As String, ByRef lEndCommentMarkersRequired As Integer,
                                                        ByVal ServerMajorVersion As Integer,
                                                        ByRef CommentsRemoved As List(Of MultiLinedCommentRemoved)) As String
            Dim blnAddCountForThisStartCommentMarker As Boolean = True
            Dim lPreviousCharacter As String
            Dim sTempString As String = String.Empty
            Dim sNewString As String = String.Empty
            Dim lCounter As Integer
            Dim lIndex As Integer
            Dim sCommentMarker As String = "/*"
            Dim sEndCommentMarker As String = "*/"
            Dim lFirstCommentStartIndex As Integer = -1

            If LineToSearch.Contains(sCommentMarker) Then
                sTempString = LineToSearch
                While (sTempString.Contains(sCommentMarker) = True)
                    lIndex = sTempString.IndexOf(sCommentMarker)
                    blnAddCountForThisStartCommentMarker = True
                    If lEndCommentMarkersRequired > 0 AndAlso lIndex > 0 Then
                        lPreviousCharacter = sTempString.Substring(lIndex - 1, 1)
                        If lPreviousCharacter = "*" Then
                            blnAddCountForThisStartCommentMarker = False
                        End If
                    End If
                    sTempString = sTempString.Substring(lIndex + sCommentMarker.Length)
                    If blnAddCountForThisStartCommentMarker = True Then
                        lEndCommentMarkersRequired += 1
                        If lEndCommentMarkersRequired = 1 Then
                            lFirstCommentStartIndex = lIndex
                        End If
                    End If
                End While
            End If
            If lEndCommentMarkersRequired <> 0 Then
                If LineToSearch.Contains(sEndCommentMarker) = True Then
                    sTempString = LineToSearch
                    lCounter = 0
                    While (sTempString.Contains(sEndCommentMarker) = True)
                        lIndex = sTempString.IndexOf(sEndCommentMarker)
                        If lIndex > (lFirstCommentStartIndex - lCounter) Then
                            lEndCommentMarkersRequired = lEndCommentMarkersRequired - 1

                        End If
                        lCounter = lCounter + lIndex + sEndCommentMarker.Length
                        If lEndCommentMarkersRequired = 0 Then
                            Exit While
                        End If
                        sTempString = sTempString.Substring(lIndex + sEndCommentMarker.Length)
                    End While
                End If
            End If
            ' remove comment from string
            ' take whole line 
            ' should stop at first carrage return
            sNewString = String.Empty
            ' All the carrige returns should already be cut out of sLineWorking
            If lEndCommentMarkersRequired = 0 And lFirstCommentStartIndex = -1 Then
                sNewString = LineToSearch.Substring(0, lCounter)
            ElseIf lEndCommentMarkersRequired = 0 And (lFirstCommentStartIndex <> -1) Then
                sNewString = LineToSearch.Substring(lFirstCommentStartIndex, lCounter - lFirstCommentStartIndex)
            ElseIf lEndCommentMarkersRequired <> 0 And (lFirstCommentStartIndex <> -1) Then
                ' Still open at the end of the line: the text from the opener to the end is
                ' dropped; a line with no opener inside an open comment is removed whole by the
                ' next branch.
                sNewString = LineToSearch.Substring(lFirstCommentStartIndex)
            ElseIf lEndCommentMarkersRequired <> 0 And lFirstCommentStartIndex = -1 Then
                ' is it a commented out line
                sNewString = LineToSearch
            End If

            ' An empty span leaves the line unchanged.
            If sNewString.Length = 0 Then
                Return LineToSearch
            Else
                If ServerMajorVersion < 9 Then
                    Dim lcommentRemoved As MultiLinedCommentRemoved
                    ' IndexOf finds the first occurrence of the removed text, which is the
                    ' occurrence the Replace below cuts, so reinsertion puts it back at that spot.
                    lcommentRemoved.index = LineToSearch.IndexOf(sNewString)
                    lcommentRemoved.comment = sNewString
                    CommentsRemoved.Add(lcommentRemoved)
                End If
                Return Replace(LineToSearch, sNewString, String.Empty, 1, 1)
            End If

        End Function

        ''' <summary>
        ''' One cut block comment and the line index it came from, kept so that servers below 9 get
        ''' the comment reinserted.
        ''' </summary>
        Private Structure MultiLinedCommentRemoved
            Public index As Integer
            Public comment As String
        End Structure

        ''' <summary>
        ''' Which construct the line scanner is inside; only MultiLineComment and StringLiteral
        ''' survive from one line to the next, and the others are reset in the same pass.
        ''' </summary>
        Private Enum SearchingFor
            Unknown
            MultiLineComment
            SingleLineComment
            StringLiteral
            SquareBrackets
        End Enum

    End Module
End Namespace
