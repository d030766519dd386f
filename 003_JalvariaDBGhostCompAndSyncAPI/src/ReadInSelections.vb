Option Explicit On
Imports System.Xml

Imports Jalvaria.DBGhost.Common

''' <summary>
''' Reads and writes the session XML that fills the shared g_oUserSettings object. The readers
''' rebuild g_oUserSettings from a DBGhost/ChangeManager document, and the writers serialise it back
''' using the same element names. Element names, inverted booleans and path handling in the write
''' methods are matched by the read methods, so a change on one side needs the same change on the
''' other.
''' </summary>
Friend Class ReadInSelections

    ''' <summary>
    ''' Text written to each database block's AuthenticationMode element. In the non-build read
    ''' path, only an exact, case-sensitive match with this value selects Windows authentication.
    ''' Any other text, including SQL_SERVER_AUTHENTICATION, selects SQL Server logins.
    ''' </summary>
    Const WINDOWS_AUTHENTICATION = "Windows"
    Const SQL_SERVER_AUTHENTICATION = "SQL Server"

    ''' <summary>
    ''' Shared by all instances and starts as the fixed LastSession.xml path under the user temp
    ''' folder. WriteTempSettingsXML replaces LastSession with a Session_ name plus a random suffix
    ''' and keeps that name for later calls. WriteLastSession deletes that file and restores the
    ''' fixed path. The readers and writers copy whatever this field holds into
    ''' g_oUserSettings.TempSettingsFile.
    ''' </summary>
    Private Shared _TempSettingsFile As String = System.IO.Path.GetTempPath & "DBGSessionInfo\LastSession.xml"

    Public Sub New()

        MyBase.New()

    End Sub

    ''' <summary>
    ''' Derives g_oUserSettings.Task from ChangeSetting, UseScriptsForDB and the check flags.
    ''' MakeChanges with scripts gives BuildDatabaseAndCompareAndSynchronize, and MakeChanges
    ''' without scripts gives CompareAndSynchronize. Otherwise, with scripts, the task is
    ''' BuildDatabaseAndCompare if any check is on and BuildDatabase if all are off. Without scripts
    ''' it is CompareOnly. No delta, scripting or copy task can come out of this method.
    ''' </summary>
    Private Sub SetTask()

        If g_oUserSettings.ChangeSetting = clsUserSettings.Changes.MakeChanges Then 'if Synch npt just compare
            If g_oUserSettings.UseScriptsForDB Then
                g_oUserSettings.Task = CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize
            Else
                g_oUserSettings.Task = CompAndSync.ProcessTasks.CompareAndSynchronize
            End If
        Else
            If g_oUserSettings.UseScriptsForDB Then
                ' Or does not short-circuit, so all eight flags are read. Only whether at least
                ' one is True decides between building and comparing or building alone.
                If g_oUserSettings.CheckSchemaForDifferencesWithinObjects Or g_oUserSettings.CheckDataForDifferencesWithinRows Or _
                    g_oUserSettings.CheckSchemaForAdditionalObjects Or g_oUserSettings.CheckDataForAdditionalRows Or _
                    g_oUserSettings.CheckDataForMissingRows Or _
                    g_oUserSettings.CheckSchemaForMissingObjects Or g_oUserSettings.CheckForPermissions Or g_oUserSettings.CheckForDuplicates Then
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.BuildDatabaseAndCompare
                Else
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.BuildDatabase
                End If
            Else
                g_oUserSettings.Task = CompAndSync.ProcessTasks.CompareOnly
            End If
        End If

    End Sub

    ''' <summary>
    ''' Replaces g_oUserSettings with a brand-new clsUserSettings and fills in first-run values: a
    ''' compare-only task, nearly every object type checked, column ordinal checking off and
    ''' extended properties excluded. Everything the previous settings object held is discarded, so
    ''' calling this after a partial load throws away the values loaded so far.
    ''' </summary>
    Private Sub SetDefaults()

        Dim datacomparsionoptions As CompAndSync.DataComparisonOptions

        g_oUserSettings = New clsUserSettings

        With g_oUserSettings
            ' Uses the same running-assembly version that WriteSettingsXML writes to the Version
            ' element, so a default session saved and reloaded keeps a matching version string.
            .Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
            .Task = CompAndSync.ProcessTasks.CompareOnly
            .FileTypesLoadAll = True
            .CheckAggregateFunctions = True

            .CheckAssemblies = True
            .CheckAsymmetricKeys = True
            .CheckCertificates = True
            .CheckDDLTriggers = True

            .CheckDefaults = True

            .CheckSchemaForDifferencesWithinObjects = True
            .CheckDataForDifferencesWithinRows = True
            .CheckForDuplicates = True

            .CheckSchemaForAdditionalObjects = True
            .CheckDataForAdditionalRows = True

            .CheckSchemaForMissingObjects = True
            .CheckDataForMissingRows = True

            .CheckFullTextCatalogs = True

            .CheckLogins = True
            .CheckOrdinalPosition = False
            .CheckPartitionFunctionsAndSchemes = True
            .CheckRules = True
            .CheckSchemas = True
            .CheckServiceBrokerContracts = True
            .CheckServiceBrokerMessageTypes = True
            .CheckServiceBrokerQueues = True
            .CheckServiceBrokerRemoteServiceBindings = True
            .CheckServiceBrokerRoutes = True
            .CheckServiceBrokerServices = True
            .CheckStoredProcs = True
            .CheckSymmetricKeys = True
            .CheckSynonyms = True
            .CheckTables = True
            .CheckTriggers = True
            .CheckUserDefinedDataTypes = True
            .CheckUserDefinedFunctions = True
            .CheckSequences = True
            .CheckUsers = True
            .CheckRoles = True
            .CheckViews = True

            .CheckXMLSchemaCollections = True
            .ExcludeExtendedProperties = True

            .StopProcessingOnBuildFailure = True
            .UpdateDBAutomatically = True
            ' Both strings carry their own double-quote characters (written as doubled quotes
            ' inside the VB literal), so the stored text already contains the quotes. They are
            ' saved and restored unchanged through the DiffCommand and DiffArgs elements.
            .DiffCommand = """ExamDiff.exe"""
            .DiffArgs = """%1"" ""%2"" /l /e /t /n"
            .DynamicallyAssignNewDBName = True

            ' The data options start with an empty, non-null table list and an empty filter.
            ' DataComparisonOptionsWrite enumerates UserSuppliedTableList and calls
            ' DataTableFilter.ToString, so a default session can be saved without either being
            ' Nothing.
            datacomparsionoptions = New CompAndSync.DataComparisonOptions
            With datacomparsionoptions
                .Compare = True
                .CheckFor.AdditionalRows = True
                .CheckFor.AutomaticallySelectTables = False             ' Change default to false so selected tables used
                .CheckFor.DataTableFilter = String.Empty
                .CheckFor.DifferencesWithinRows = True
                .CheckFor.DisableForeignKeys = False
                .CheckFor.IgnoreIdentityColumn = False      ' Ignore Identity columns and columns of type timestamp
                .CheckFor.FireTriggers = False
                .CheckFor.MissingRows = True
                .CheckFor.UserSuppliedTableList = New List(Of CompAndSync.DataComparisonOptionsForTables)
            End With
            .DataCompareOptions = datacomparsionoptions

            ' UserLocations and ObjectFilter start as empty strings rather than Nothing.
            ' CompareOptionsWrite calls ObjectFilter.ToString, which would fail on a Nothing
            ' value.
            .RecurseObjectFolders = False
            .LogMissingBuildFolderWarnings = True
            .UserLocations = String.Empty
            .ObjectFilter = String.Empty

        End With

    End Sub

    ''' <summary>
    ''' Setup entry point. It reports whether the current temp settings file exists and then
    ''' delegates to the parameterless overload. Any exception from reading (malformed XML, an
    ''' unknown format or a missing required element) is swallowed: LastSessionExists is forced to
    ''' False, defaults are installed and True is returned. The caller therefore cannot tell a
    ''' corrupt last-session file from a first run.
    ''' </summary>
    Friend Function ReadTempSettingsXML(ByRef LastSessionExists As Boolean) As Boolean

        Try
            ' Checked against _TempSettingsFile as it stands now. That may be a Session_ file if
            ' WriteTempSettingsXML ran earlier in this process.
            LastSessionExists = IO.File.Exists(_TempSettingsFile)

            Return ReadTempSettingsXML()

        Catch ex As Exception
            'hide exception within this steup function otherwise we break the config panel
            LastSessionExists = False

            SetDefaults()

            Return True

        End Try


    End Function

    ''' <summary>
    ''' Loads the file named by _TempSettingsFile if it exists; otherwise it installs defaults and
    ''' returns True. Exceptions from loading propagate to the caller, and the ByRef overload
    ''' catches them. The Finally runs on both paths, so g_oUserSettings.TempSettingsFile ends up
    ''' naming the temp path whenever g_oUserSettings exists at that point.
    ''' </summary>
    Friend Function ReadTempSettingsXML() As Boolean

        Try
            ' NB The settings file is one xml that contains all the info on last session
            ' which has been written out to %TEMP%
            If IO.File.Exists(_TempSettingsFile) Then
                ' Loaded as a temp file, so SaveDirectories takes the stored RootDirectory element
                ' instead of using the temp folder as the script root.
                Return ReadInSettingsXML(_TempSettingsFile, True)

            Else
                SetDefaults()
                Return True
            End If
        Finally
            ' Now set the temp settings file to be perm - always the one in Temp folder
            g_oUserSettings.TempSettingsFile = _TempSettingsFile
        End Try

    End Function

    ''' <summary>
    ''' Shared loader for both temp and permanent files. It discards the current g_oUserSettings
    ''' before parsing, so if Load or a later step throws, callers are left with an empty settings
    ''' object rather than the previous one. Only a document whose DBGhost element has a
    ''' ChangeManager child is accepted; anything else raises an exception naming the file.
    ''' </summary>
    Private Function ReadInSettingsXML(ByVal FilePathName As String, ByVal IsTempFile As Boolean) As Boolean

        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim result As Boolean

        g_oUserSettings = New clsUserSettings

        ' Load XML settings file
        xmlDoc.XmlResolver = Nothing
        ' The resolver is cleared first, so loading does not fetch external DTDs or entities
        ' referenced by the file. Load throws for a missing file or malformed XML.
        xmlDoc.Load(FilePathName)

        ' SelectSingleNode returns Nothing when there is no DBGhost element. DoesNodeExist treats
        ' Nothing as absent, so such a file ends in the format exception rather than a null
        ' reference.
        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost"), "ChangeManager") Then
            result = LoadChangeManagerSession(xmlDoc, IsTempFile, FilePathName)

        Else
            Throw New Exception("Unrecognised file format " + FilePathName)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Loads a user-chosen settings file with IsTempFile False, so the root directory may be
    ''' derived from the file's folder. It then records the path as CurrentSelectionsFileName,
    ''' overriding the SavePath value just read from the file. If loading throws, the assignment
    ''' never runs.
    ''' </summary>
    Friend Function ReadSettingsXML(ByVal FilePathName As String) As Boolean

        ReadSettingsXML = ReadInSettingsXML(FilePathName, False)
        g_oUserSettings.CurrentSelectionsFileName = FilePathName

    End Function

    ''' <summary>
    ''' Writes one connection block, with the Database argument choosing the source or the target
    ''' fields. Each IIf evaluates both branches and returns Object, which is converted to text for
    ''' the writer. The build-task reader ignores AuthenticationMode and instead infers Windows
    ''' authentication from an empty DBUserName.
    ''' </summary>
    Private Sub DatabaseToStringXML(ByVal Database As TSQL.Server, ByVal Element As String, ByRef xmlWriter As XmlTextWriter)

        xmlWriter.WriteStartElement(Element)
        xmlWriter.WriteElementString("DBName", IIf(Database = TSQL.Server.Source, g_oUserSettings.dbSource, g_oUserSettings.dbTarget))
        xmlWriter.WriteElementString("DBServer", IIf(Database = TSQL.Server.Source, g_oUserSettings.ServerSource, g_oUserSettings.ServerTarget))
        xmlWriter.WriteElementString("DBUserName", IIf(Database = TSQL.Server.Source, g_oUserSettings.UIDSource, g_oUserSettings.UIDTarget))
        xmlWriter.WriteElementString("DBPassword", IIf(Database = TSQL.Server.Source, g_oUserSettings.PWDSource, g_oUserSettings.PWDTarget))

        ' The IIf result is an Object holding a Boolean, converted implicitly for the If test.
        ' True writes the Windows text and False writes the SQL Server text.
        If IIf(Database = TSQL.Server.Source, g_oUserSettings.UseNTAuthenticationSource, g_oUserSettings.UseNTAuthenticationTarget) Then
            xmlWriter.WriteElementString("AuthenticationMode", WINDOWS_AUTHENTICATION)
        Else
            xmlWriter.WriteElementString("AuthenticationMode", SQL_SERVER_AUTHENTICATION)
        End If

        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Resolves a stored path against RootDir. A rooted path comes back unchanged and an empty one
    ''' comes back as String.Empty. A relative path is combined with the root and normalised by
    ''' GetFullPath only when the result names an existing file or directory; otherwise the original
    ''' relative text is returned. Example: "Build\create.sql" with root "C:\Proj" becomes
    ''' "C:\Proj\Build\create.sql" if that file exists, and stays "Build\create.sql" if not.
    ''' </summary>
    Private Function MakePathAbsolute(ByVal path As String, ByVal RootDir As String) As String

        If IO.Path.IsPathRooted(path) Then
            ' Most common case, hopefully
            Return path
        End If

        If String.IsNullOrEmpty(path) Then
            Return String.Empty
        End If

        Dim newPath As String

        newPath = IO.Path.Combine(RootDir, path)

        ' Existence on disk decides the result, so the same settings file can yield absolute or
        ' relative paths depending on where it is opened.
        If IO.Directory.Exists(newPath) Or IO.File.Exists(newPath) Then
            Return IO.Path.GetFullPath(newPath)
        End If

        Return path

    End Function

    ''' <summary>
    ''' Rewrites a path that is absolute or relative to oldRootDir so that it is relative to
    ''' newRootDir, returning text that starts with "." or "..". Steps: strip a trailing \*.sql,
    ''' pass through $-prefixed values and unresolvable cases, make the path absolute, and return it
    ''' absolute if the drive or share differs. It then equalises segment counts, walks both paths
    ''' back until their prefixes match while counting ".." steps, and appends the trimmed tail.
    ''' Worked examples appear at the steps below.
    ''' </summary>
    Private Function MakePathRelative(ByVal path As String, ByVal oldRootDir As String, ByVal newRootDir As String) As String

        Dim sb As New System.Text.StringBuilder

        Dim fqpath As String, _                                 ' Incoming path, made fully qualified
                AfterEndOfPath As List(Of String)              ' Used to store parts of the path we've trimmed off since the current
        ' path and the end of the root
        Dim PathParts() As String, _
            NewRootDirParts() As String
        Dim CommonDirectory As Integer
        Dim use_as_is As Boolean
        Dim path_was_longer As Boolean
        Dim PartsToKeep As List(Of String)
        Dim CurrentPartialUri As String, _
            OldRootDirText As String, _
             RelativePathText As String, _
            NewRootDirText As String, _
            AfterEndOfPathText As String
        Dim NewLastBit As Boolean
        Dim PotentialWildcard As String

        AfterEndOfPath = New List(Of String)
        PartsToKeep = New List(Of String)

        ' An empty or Nothing path is returned as given, before any other input is checked.
        If String.IsNullOrEmpty(path) Then
            Return path
        End If

        ' Check for null before anything else
        If String.IsNullOrEmpty(oldRootDir) Then
            ' Normalises Nothing to empty, so the later StartsWith, Equals and Combine calls on
            ' oldRootDir do not fail.
            oldRootDir = String.Empty
        End If

        ' Older current code?
        If String.IsNullOrEmpty(newRootDir) Then
            ' With no target root there is nothing to be relative to, so the stored text is
            ' returned unchanged, including any wildcard.
            Return path
        End If

        ' Get potential wildcard out of way
        PotentialWildcard = ""
        ' "C:\Root\Tables\*.sql" is processed as "C:\Root\Tables", and every later return
        ' re-appends "\*.sql", even when the folder part stays absolute. Only this exact suffix is
        ' recognised; any other pattern is treated as part of the path.
        If path.EndsWith("\*.sql") Then
            path = path.Substring(0, path.Length - 6)
            PotentialWildcard = "\*.sql"
        End If

        ' If the oldRootDir, newRootDir or path start with a $ symbol we just return the path. 
        If oldRootDir.StartsWith("$") Or newRootDir.StartsWith("$") Or path.StartsWith("$") Then
            ' A value starting with "$" in any of the three inputs is returned untouched apart
            ' from restoring the wildcard.
            Return path & PotentialWildcard
        End If

        ' An absolute path goes straight to segment comparison, even when oldRootDir equals
        ' newRootDir. Only relative paths can take the shortcut below.
        If IO.Path.IsPathRooted(path) Then   ' If the old path is absolute
            fqpath = path
        Else
            ' Simple case before doing lots of processing
            If oldRootDir.Equals(newRootDir) Then
                ' With identical roots, a relative path is already relative to the new root. It is
                ' returned without touching the file system.
                Return path & PotentialWildcard
            End If

            ' If relative path, make absolute path 
            fqpath = IO.Path.Combine(oldRootDir, path)
            ' The relative path is resolved against the old root and must exist on disk. Example:
            ' root "C:\Proj\Build" with "..\Tables" becomes "C:\Proj\Tables" after GetFullPath. A
            ' missing target returns the original relative text, which still refers to the old
            ' root.
            If IO.Directory.Exists(fqpath) Or IO.File.Exists(fqpath) Then
                fqpath = IO.Path.GetFullPath(fqpath)
            Else
                ' Give up - can't find it, return original value
                Return path & PotentialWildcard
            End If
        End If ' IO.Path.IsPathRooted(path)

        ' Split paths up
        PathParts = fqpath.Split(New Char() {IO.Path.DirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
        ' RemoveEmptyEntries drops the empty pieces left by doubled or trailing separators. For
        ' example, "C:\Scripts\Tables\" splits into {"C:", "Scripts", "Tables"}.
        NewRootDirParts = newRootDir.Split(New Char() {IO.Path.DirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)

        ' First check drive letter/UNC prefix is identical
        If Not PathParts(0).ToLowerInvariant = NewRootDirParts(0).ToLowerInvariant Then
            ' Paths on a different drive or share cannot be made relative, so the absolute form is
            ' returned; the case-insensitive compare treats "c:" and "C:" alike. Because the first
            ' segments match past this point, the prefix-matching loop below is sure to stop by
            ' the time a single segment remains on each side.
            Return fqpath & PotentialWildcard
        End If

        ' Add directory separators to the front
        PartsToKeep.Clear()
        ' Each segment gets a leading separator so that String.Concat rebuilds a path. For
        ' example, {"C:", "Scripts"} becomes {"\C:", "\Scripts"}.
        For Each section As String In PathParts
            PartsToKeep.Add(IO.Path.DirectorySeparatorChar & section)
        Next
        PathParts = PartsToKeep.ToArray()

        PartsToKeep.Clear()
        For Each section As String In NewRootDirParts
            PartsToKeep.Add(IO.Path.DirectorySeparatorChar & section)
        Next
        NewRootDirParts = PartsToKeep.ToArray()

        ' Remove any directory separators from the start of each part, unless it is \\ at
        ' the start of a part
        If PathParts.Length > 0 AndAlso (PathParts(0).StartsWith(IO.Path.DirectorySeparatorChar) And Not PathParts(0).StartsWith(IO.Path.DirectorySeparatorChar & IO.Path.DirectorySeparatorChar)) Then
            ' The first segment loses its added separator, so concatenation gives "C:\Scripts"
            ' rather than "\C:\Scripts". A first segment beginning with two separators would keep
            ' them.
            PathParts(0) = PathParts(0).Substring(1)
        End If

        If NewRootDirParts.Length > 0 AndAlso (NewRootDirParts(0).StartsWith(IO.Path.DirectorySeparatorChar) And Not NewRootDirParts(0).StartsWith(IO.Path.DirectorySeparatorChar & IO.Path.DirectorySeparatorChar)) Then
            NewRootDirParts(0) = NewRootDirParts(0).Substring(1)
        End If

        ' Make paths the same length so we can check equality more easily
        If PathParts.Length > NewRootDirParts.Length Then
            ' Shorten pathparts
            path_was_longer = True
            ' The path is deeper than the new root. Trailing segments are peeled into
            ' AfterEndOfPath, last first, until both arrays have the same length, and are
            ' re-appended after the relative prefix. Example: {"C:", "\Root", "\Tables", "\Sub"}
            ' against {"C:", "\Root"} collects "\Sub" and then "\Tables".
            While PathParts.Length <> NewRootDirParts.Length
                PartsToKeep.Clear()
                PartsToKeep.AddRange(PathParts)
                CommonDirectory = PartsToKeep.Count - 1     ' Zero based). Initially, set to the final array item
                AfterEndOfPath.Add(PartsToKeep(CommonDirectory))  ' Store this to allow us to reconstruct this bit at the end
                PartsToKeep.RemoveAt(CommonDirectory)
                PathParts = PartsToKeep.ToArray
            End While

        ElseIf PathParts.Length < NewRootDirParts.Length Then
            ' Shorten newrootdirparts
            use_as_is = True
            ' The new root is deeper than the path. Each extra root segment records one "..\" and
            ' is removed, until the lengths match. Example: path "C:\Root" against root
            ' "C:\Root\Build\X" records "..\" twice. use_as_is marks that these climbs are
            ' appended right after the step-back prefix.
            While PathParts.Length <> NewRootDirParts.Length
                PartsToKeep.Clear()
                PartsToKeep.AddRange(NewRootDirParts)
                CommonDirectory = PartsToKeep.Count - 1     ' Zero based). Initially, set to the final array item
                AfterEndOfPath.Add(".." & IO.Path.DirectorySeparatorChar)  ' set to \ backslash
                PartsToKeep.RemoveAt(CommonDirectory)
                NewRootDirParts = PartsToKeep.ToArray

            End While
        End If

        ' Despite its name, OldRootDirText holds the concatenated path segments, not oldRootDir.
        ' The loop below compares the two texts.
        NewRootDirText = String.Concat(NewRootDirParts)
        OldRootDirText = String.Concat(PathParts)

        ' Next step - find how far in path and newrootdir are the same
        If AfterEndOfPath.Count <> 0 Then
            ' Reversed because segments were collected from the end. In the deeper-path example,
            ' {"\Sub", "\Tables"} becomes "\Tables\Sub".
            AfterEndOfPath.Reverse()
            sb.Length = 0
            For Each section As String In AfterEndOfPath
                sb.Append(section)
            Next section
            AfterEndOfPathText = sb.ToString()
        Else
            AfterEndOfPathText = String.Empty
        End If

        Dim NumberStepsBackRequired As Integer = 0
        AfterEndOfPath.Clear()
        ' With equal lengths, both arrays drop their last segment together until the remaining
        ' prefixes match, ignoring case and surrounding spaces. Each drop is one ".." step, and
        ' the dropped path segment is kept. Trace: path "C:\Scripts\Tables" against root
        ' "C:\Scripts\Build" drops "\Build" and "\Tables" once, leaving "C:\Scripts" on both sides
        ' with one step back.
        While Not NewRootDirText.ToLowerInvariant.Trim.Equals(OldRootDirText.ToLowerInvariant.Trim)
            ' List matching directories going up until we get to the point where the dirs are equal
            PartsToKeep.Clear()
            PartsToKeep.AddRange(NewRootDirParts)
            CommonDirectory = PartsToKeep.Count - 1     ' Zero based). Initially, set to the final array item
            NumberStepsBackRequired += 1
            PartsToKeep.RemoveAt(CommonDirectory)
            NewRootDirParts = PartsToKeep.ToArray
            PartsToKeep.Clear()
            PartsToKeep.AddRange(PathParts)
            ' The index comes from the root array's length but is applied to the path array. This
            ' is valid only because the two arrays were equalised above.
            AfterEndOfPath.Add(PartsToKeep(CommonDirectory))
            PartsToKeep.RemoveAt(CommonDirectory)
            PathParts = PartsToKeep.ToArray
            NewRootDirText = String.Concat(NewRootDirParts)
            OldRootDirText = String.Concat(PathParts)
        End While

        ' Add ".." entries
        sb.Length = 0
        ' One "..\" per step back. The Tables example from the loop above gives "..\".
        While NumberStepsBackRequired <> 0
            ' if we've got to the point where the two paths are equal, and they were not originally equal, we're done
            sb.Append(".." & IO.Path.DirectorySeparatorChar)
            NumberStepsBackRequired -= 1
        End While

        ' For a shallower path, the climbs recorded during equalisation follow any step-back
        ' prefix. "C:\Root" against "C:\Root\Build\X" yields "..\..\".
        If use_as_is Then
            sb.Append(AfterEndOfPathText)
        End If

        ' then add the path the way it originally was after the point where the two were not the same
        If AfterEndOfPath.Count <> 0 Then
            ' Diverging path segments are appended in their original order. When the builder ends
            ' with a separator and the segment starts with one, the segment's separator is dropped
            ' to avoid "\\". So "..\" plus "\Tables" becomes "..\Tables".
            AfterEndOfPath.Reverse()
            For Each section As String In AfterEndOfPath
                ' There's a bunch of nasty checks below to get this code to work properly even when dirs begin with \\
                NewLastBit = False
                If sb.Length <> 0 Then
                    If sb(sb.Length - 1).Equals(IO.Path.DirectorySeparatorChar) AndAlso section.StartsWith(IO.Path.DirectorySeparatorChar) Then
                        NewLastBit = True
                    End If
                End If
                If NewLastBit Then
                    sb.Append(section.Substring(1))
                Else
                    sb.Append(section)
                End If

            Next section
        End If

        ' For a deeper path, the peeled tail goes last, with the same double-separator guard. In
        ' the "C:\Root\Tables\Sub" against "C:\Root" example the builder is still empty here, so
        ' the whole tail "\Tables\Sub" is appended.
        If path_was_longer Then
            NewLastBit = False
            If sb.Length <> 0 Then
                If sb(sb.Length - 1).Equals(IO.Path.DirectorySeparatorChar) AndAlso AfterEndOfPathText.StartsWith(IO.Path.DirectorySeparatorChar) Then
                    NewLastBit = True
                End If
            End If
            If NewLastBit Then
                sb.Append(AfterEndOfPathText.Substring(1))
            Else
                sb.Append(AfterEndOfPathText)
            End If
        End If

        ' The result is made to start with ".". An empty builder, meaning the path equals the new
        ' root, gives ".", and "\Tables\Sub" becomes ".\Tables\Sub". Output already beginning with
        ' "..\" is left as it is.
        If sb.Length = 0 Then
            ' This is nasty - need to refactor this function at some point
            AfterEndOfPathText = "."
        Else
            AfterEndOfPathText = sb.ToString
            If Not AfterEndOfPathText.StartsWith(".") Then
                AfterEndOfPathText = "." & AfterEndOfPathText
            End If
        End If

        ' Restores the "\*.sql" stripped at the start. For example, ".\Tables" becomes
        ' ".\Tables\*.sql".
        Return AfterEndOfPathText & PotentialWildcard

    End Function

    ''' <summary>
    ''' Writes one collection element with a Path child per entry, each rebased through
    ''' MakePathRelative. An empty list still writes an empty element. SaveDirectories reads back
    ''' exactly the "&lt;ParentNodeName&gt;/Path" children, so ParentNodeName must match a Case
    ''' label in SaveDirectory for the entries to load again.
    ''' </summary>
    Private Sub WriteOutScriptsCollection(ByRef xmlWriter As XmlTextWriter, ByVal ParentNodeName As String, ByVal Directorys As List(Of String),
                                          ByVal oldRootDir As String, ByVal newRootDir As String)

        xmlWriter.WriteStartElement(ParentNodeName)
        For Each sDirectory As String In Directorys
            xmlWriter.WriteElementString("Path", MakePathRelative(sDirectory, oldRootDir, newRootDir))
        Next

        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Writes the SchemaScripts block. RootDirectory is the script root held now, and
    ''' CorrectedRootDirectory is the root the saved file should use. For temp files, or when
    ''' location-derived roots are off, the two are equal: relative entries stay as they are and
    ''' only absolute ones are rewritten against the root. For a permanent file with the flag on,
    ''' the root becomes the file's folder and every entry is rebased onto it.
    ''' </summary>
    Private Sub SchemaScriptsToStringXML(ByRef xmlWriter As XmlTextWriter, ByVal FilePathName As String, ByVal IsTempFile As Boolean)

        Dim strComment As New System.Text.StringBuilder
        Dim RootDirectory As String
        Dim CorrectedRootDirectory As String

        xmlWriter.WriteStartElement("SchemaScripts")

        xmlWriter.WriteElementString("RecurseObjectFolders", g_oUserSettings.RecurseObjectFolders.ToString)
        xmlWriter.WriteElementString("LogMissingBuildFolderWarnings", g_oUserSettings.LogMissingBuildFolderWarnings.ToString)

        xmlWriter.WriteElementString("UserLocations", g_oUserSettings.UserLocations)

        xmlWriter.WriteElementString("DeriveRootDirectoryFromSettingsFileLocation", g_oUserSettings.DeriveRootDirectoryFromSettingsFileLocation.ToString)
        ' Obey the flag here (and when reading in temp or perm file output)
        ' Take directory from FilePathName which should represent settings file location

        RootDirectory = g_oUserSettings.ScriptsRootDir
        CorrectedRootDirectory = RootDirectory
        ' Saving a permanent file also changes g_oUserSettings.ScriptsRootDir, so the in-memory
        ' root follows the file just saved. The local RootDirectory keeps the old root, which is
        ' still needed to resolve relative entries while rebasing them.
        If Not IsTempFile AndAlso g_oUserSettings.DeriveRootDirectoryFromSettingsFileLocation Then
            ' if not a temp file and the flag is set, take directory from temp or perm settings file location
            CorrectedRootDirectory = IO.Path.GetDirectoryName(FilePathName)
            ' GetDirectoryName gives an empty result or Nothing for a root path such as "C:\", so
            ' the drive root is used instead.
            If String.IsNullOrEmpty(CorrectedRootDirectory) Then
                CorrectedRootDirectory = IO.Directory.GetDirectoryRoot(FilePathName)
            End If
            ' Keep variable up to date and save to file
            g_oUserSettings.ScriptsRootDir = CorrectedRootDirectory
        End If
        ' Written after the possible update, so the file records the corrected root.
        ' SaveDirectories reads this element back when the file is a temp file or the derive flag
        ' is off.
        xmlWriter.WriteElementString("RootDirectory", g_oUserSettings.ScriptsRootDir)

        strComment.AppendLine()
        strComment.AppendLine("DropCreateDatabaseScript element...")
        strComment.AppendLine("    The location of a SQL script that has definitions for the database properties")
        strComment.AppendLine("    including the CREATE DATABASE statement. Leave or set this to an empty string")
        strComment.AppendLine("    if you need to use an existing database as the source for all the build database")
        strComment.Append("    properties.")
        ' Level 4 puts the comment body at 16 spaces and the closing marker at 12. That lines up
        ' with the SchemaScripts children, which sit at depth three with the writer's indentation
        ' of 4.
        xmlWriter.WriteComment(IndentComment(strComment.ToString, 4))
        ' A single path rather than a collection. On read, SaveDirectories resolves it back to an
        ' absolute path with MakePathAbsolute, while collection entries are kept as stored.
        xmlWriter.WriteElementString("DropCreateDatabaseScript", MakePathRelative(g_oUserSettings.ScriptsDropCreateDatabaseScript, RootDirectory, CorrectedRootDirectory))

        ' The order of the collections only affects file layout, because SaveDirectories looks
        ' children up by name. The explanatory comments written between them are skipped on read
        ' by their "#comment" node name.
        WriteOutScriptsCollection(xmlWriter, "Logins", g_oUserSettings.ScriptsLogins, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "UsersAndRoles", g_oUserSettings.ScriptsUsersAndRoles, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Defaults", g_oUserSettings.ScriptsDefaults, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Rules", g_oUserSettings.ScriptsRules, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "UDDT", g_oUserSettings.ScriptsUserDefinedDataTypes, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Tables", g_oUserSettings.ScriptsTables, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Views", g_oUserSettings.ScriptsViews, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "UDFs", g_oUserSettings.ScriptsUserDefinedFunctions, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "StoredProcedures", g_oUserSettings.ScriptsStoredProcs, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Triggers", g_oUserSettings.ScriptsTriggers, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "StaticData", g_oUserSettings.ScriptsData, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "XMLSchemaCollections", g_oUserSettings.ScriptsXMLSchemaCollections, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Schemas", g_oUserSettings.ScriptsSchemas, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Assemblies", g_oUserSettings.ScriptsAssemblies, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "DDLTriggers", g_oUserSettings.ScriptsDDLTriggers, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "ServiceBrokerMessageTypes", g_oUserSettings.ScriptsServiceBrokerMessageTypes, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "ServiceBrokerContracts", g_oUserSettings.ScriptsServiceBrokerContracts, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "ServiceBrokerQueues", g_oUserSettings.ScriptsServiceBrokerQueues, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "ServiceBrokerRoutes", g_oUserSettings.ScriptsServiceBrokerRoutes, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "ServiceBrokerServices", g_oUserSettings.ScriptsServiceBrokerServices, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "ServiceBrokerRemoteServiceBindings", g_oUserSettings.ScriptsServiceBrokerRemoteServiceBindings, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "AggregateFunctions", g_oUserSettings.ScriptsAggregateFunctions, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "AsymmetricKeys", g_oUserSettings.ScriptsAsymmetricKeys, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Certificates", g_oUserSettings.ScriptsCertificates, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "FullTextCatalogs", g_oUserSettings.ScriptsFullTextCatalogs, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "PartitionFunctionsAndSchemes", g_oUserSettings.ScriptsPartitionFunctionsAndSchemes, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Sequences", g_oUserSettings.ScriptsSequences, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "SymmetricKeys", g_oUserSettings.ScriptsSymmetricKeys, RootDirectory, CorrectedRootDirectory)
        WriteOutScriptsCollection(xmlWriter, "Synonyms", g_oUserSettings.ScriptsSynonyms, RootDirectory, CorrectedRootDirectory)
        ' Custom-script collections use element names that differ from their property names.
        ' SaveDirectory maps BeforeSyncScript and AfterSyncScript back to the
        ' CustomScriptsBeforeChanges and CustomScriptsAfterChanges lists.
        xmlWriter.WriteComment("The custom scripts in the BeforeBuildScript node are run on the build source database before the object scripts are run.")
        WriteOutScriptsCollection(xmlWriter, "BeforeBuildScript", g_oUserSettings.BeforeBuildScripts, RootDirectory, CorrectedRootDirectory)
        xmlWriter.WriteComment("The custom scripts in the AfterBuildScript node are run on the build source database after all other scripts have run.")
        WriteOutScriptsCollection(xmlWriter, "AfterBuildScript", g_oUserSettings.AfterBuildScripts, RootDirectory, CorrectedRootDirectory)
        xmlWriter.WriteComment("The custom scripts in the BeforeSyncScript node are run on the target database before synchronization takes place.")
        WriteOutScriptsCollection(xmlWriter, "BeforeSyncScript", g_oUserSettings.CustomScriptsBeforeChanges, RootDirectory, CorrectedRootDirectory)
        xmlWriter.WriteComment("The custom scripts in the AfterSyncScript node are run on the target database after synchronization takes place.")
        WriteOutScriptsCollection(xmlWriter, "AfterSyncScript", g_oUserSettings.CustomScriptsAfterChanges, RootDirectory, CorrectedRootDirectory)

        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Saves the session to the fixed LastSession.xml. If the current temp file is a per-run
    ''' Session_ file, it is deleted first. Both the shared field and
    ''' g_oUserSettings.TempSettingsFile are then reset to the fixed path, so the next
    ''' WriteTempSettingsXML starts a new random file.
    ''' </summary>
    Friend Function WriteLastSession() As Boolean

        ' Only Session_ files are deleted here; the fixed LastSession.xml is never removed by this
        ' check. File.Delete does nothing if the file is already gone.
        If g_oUserSettings.TempSettingsFile.Contains("Session_") Then
            ' Cleanup previous random file

            ' This is done so that when the code above was called from GUI, the constants still work for all invocations
            '  Normally only an issue when executing code from SSMS app.
            IO.File.Delete(g_oUserSettings.TempSettingsFile)
        End If

        ' Fixed filename is used for last session settings file
        _TempSettingsFile = System.IO.Path.GetTempPath & "DBGSessionInfo\LastSession.xml"
        ' Kept in step with the shared field, so the settings object and the class name the same
        ' file.
        g_oUserSettings.TempSettingsFile = _TempSettingsFile
        Return WriteSettingsXML(_TempSettingsFile, True)

    End Function

    ''' <summary>
    ''' Writes to a per-session file in the temp folder. The first call, while the field still holds
    ''' LastSession, swaps that text for "Session_" plus a short random string. Later calls find no
    ''' "LastSession" and overwrite the same random file until WriteLastSession restores the fixed
    ''' name.
    ''' </summary>
    Friend Function WriteTempSettingsXML() As Boolean

        ' Write out to a new, random xml file each time

        If _TempSettingsFile.Contains("LastSession") Then
            ' The replacement works on the whole path text, turning the LastSession part of the
            ' file name into Session_ followed by the random string while the folder stays
            ' DBGSessionInfo.
            _TempSettingsFile = _TempSettingsFile.Replace("LastSession", "Session_" & RandomUtil.GetShortAlmostUniqueString())
        End If

        ' keep session alway the same - always the one in Temp folder
        g_oUserSettings.TempSettingsFile = _TempSettingsFile
        Return WriteSettingsXML(_TempSettingsFile, True)

    End Function

    ''' <summary>
    ''' Writes to a user-chosen path as a permanent file, so SchemaScriptsToStringXML may rebase
    ''' script paths onto that file's folder and update ScriptsRootDir.
    ''' </summary>
    Friend Function WriteOutSettingsXML(ByVal FilePathName As String) As Boolean

        Return WriteSettingsXML(FilePathName, False)

    End Function

    ''' <summary>
    ''' Indents a multi-line comment body for WriteComment. Each embedded newline is followed by
    ''' Level*4 spaces, and a newline plus (Level-1)*4 spaces is appended so the closing marker
    ''' lines up with sibling elements. Example, Level 3: body lines at 12 spaces and the close at
    ''' 8, matching ChangeManager's children at the writer's indentation of 4.
    ''' </summary>
    Private Function IndentComment(ByVal Comment As String, ByVal Level As Integer) As String

        Return Comment.Replace(Environment.NewLine, Environment.NewLine & New String(" "c, Level * 4)) & Environment.NewLine & New String(" "c, (Level - 1) * 4)

    End Function

    ''' <summary>
    ''' Serialises g_oUserSettings into DBGhost/ChangeManager as indented UTF-16. The order is:
    ''' connection blocks, task, script locations, compare options, output file names, then
    ''' bookkeeping values. An empty Scripter element is written after ChangeManager. It returns
    ''' True once finished; failures surface as exceptions from file or writer calls.
    ''' </summary>
    Private Function WriteSettingsXML(ByVal FilePathName As String, ByVal IsTempFile As Boolean) As Boolean

        ' An existing file is deleted before rewriting. Otherwise the parent folder is created,
        ' which also covers the first save into the DBGSessionInfo temp folder.
        If IO.File.Exists(FilePathName) Then
            IO.File.Delete(FilePathName)
        Else
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FilePathName))
        End If

        ' Encoding.Unicode writes UTF-16. The XmlDocument used by the reader detects this encoding
        ' when loading.
        Dim xmlWriter As XmlTextWriter = New XmlTextWriter(FilePathName, System.Text.Encoding.Unicode)
        xmlWriter.Formatting = Formatting.Indented
        xmlWriter.Indentation = 4

        Dim strComment As System.Text.StringBuilder = New System.Text.StringBuilder

        ' The DBGhost root with a ChangeManager child is the exact shape ReadInSettingsXML checks
        ' for before accepting a file.
        xmlWriter.WriteStartElement("DBGhost")
        xmlWriter.WriteStartElement("ChangeManager")

        xmlWriter.WriteElementString("Version", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)

        strComment.Length = 0
        strComment.AppendLine()
        strComment.AppendLine("TemplateDB element...")
        strComment.AppendLine("    This is used when a database build is part of the processing. The template's attributes")
        strComment.AppendLine("    are used for the CREATE DATABASE statement at the start of the build. Usually the target")
        strComment.Append("    database is used as the template.")
        xmlWriter.WriteComment(IndentComment(strComment.ToString, 3))
        ' TemplateDB is filled from the target's fields, just like TargetDB. On read, build tasks
        ' take the source login and server from TemplateDB and the source database name from
        ' BuildDBName. After a build-task round trip, the source server and login therefore equal
        ' the target's.
        DatabaseToStringXML(TSQL.Server.Target, "TemplateDB", xmlWriter)
        DatabaseToStringXML(TSQL.Server.Source, "SourceDB", xmlWriter)
        DatabaseToStringXML(TSQL.Server.Target, "TargetDB", xmlWriter)

        strComment.Length = 0
        strComment.AppendLine()
        strComment.AppendLine("ChangeManagerProcessType element...")
        strComment.AppendLine()
        strComment.AppendLine("    This setting controls what tasks are to be executed, these are the possible values.")
        strComment.AppendLine()
        ' Each task name in the comment comes from the enum's ToString. That is the same text
        ' written to ChangeManagerProcessType and matched in LoadChangeManagerSession, so renaming
        ' an enum member changes the file format.
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.ScriptDatabase.ToString & " value :")
        strComment.AppendLine("        Scripts a database to files.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabase.ToString & " value :")
        strComment.AppendLine("        Scripts a database to files and builds a database.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompare.ToString & " value :")
        strComment.AppendLine("        Scripts a database to files and builds the source database and checks the target database")
        strComment.AppendLine("        for differences.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta.ToString & " value :")
        strComment.AppendLine("        Scripts a database to files and builds the source database and checks the target database for differences,")
        strComment.AppendLine("        creating a SQL Delta of the differences.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndSynchronize.ToString & " value :")
        strComment.AppendLine("        Scripts a database to files and builds the source database and looks for differences and synchronizes the")
        strComment.AppendLine("        target database with the newly built database.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.BuildDatabase.ToString & " value :")
        strComment.AppendLine("        Builds a database.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.BuildDatabaseAndCompare.ToString & " value :")
        strComment.AppendLine("        Builds the source database and checks the target database for differences.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize.ToString & " value :")
        strComment.AppendLine("        Builds the source database and looks for differences and synchronizes the target database with")
        strComment.AppendLine("        the newly built database.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.CompareOnly.ToString & " value :")
        strComment.AppendLine("        Looks for differences.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.CompareAndSynchronize.ToString & " value :")
        strComment.AppendLine("        Looks for differences and synchronizes the target database with the source database.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.CompareAndCreateDelta.ToString & " value :")
        strComment.AppendLine("        Looks for differences and creates a SQL Delta of the differences.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndCreateDelta.ToString & " value :")
        strComment.AppendLine("        Builds the source database and checks the target database for differences, creating a")
        strComment.AppendLine("        SQL Delta of the differences.")
        strComment.AppendLine()
        strComment.AppendLine("    " & CompAndSync.ProcessTasks.CopyDatabase.ToString & " value :")
        strComment.Append("        Creates a copy of a database on a server.")
        xmlWriter.WriteComment(IndentComment(strComment.ToString, 3))
        ' The task is stored by enum name. A name the reader does not list comes back as
        ' ProcessTasks.Unknown.
        xmlWriter.WriteElementString("ChangeManagerProcessType", g_oUserSettings.Task.ToString)
        ' BuildDBName carries dbSource. Build tasks read the source database name from here, not
        ' from SourceDB/DBName.
        xmlWriter.WriteElementString("BuildDBName", g_oUserSettings.dbSource)
        ' The Boolean becomes "True" or "False" text. ParseTrueFalseString treats anything but
        ' "false", in any case, as True when reading.
        xmlWriter.WriteElementString("ForceKillBuildTarget", g_oUserSettings.ForceKillBuildTarget)

        xmlWriter.WriteComment("Visual Studio Database Project File - SQL object directories are derived from this project if it exists.")
        xmlWriter.WriteElementString("VisualStudioDatabaseProjectFile", g_oUserSettings.VisualStudioDatabaseProjectFile)

        SchemaScriptsToStringXML(xmlWriter, FilePathName, IsTempFile)

        ' CompareOptionsWrite also clears DropDBAfterProcessing in memory for non-build tasks, so
        ' saving changes that setting as well as writing it.
        CompareOptionsWrite(xmlWriter)

        xmlWriter.WriteComment("The fullname for the Build File, if not provided no Build SQL file will be created")
        xmlWriter.WriteElementString("BuildSQLFileName", g_oUserSettings.CaptureBuildSQLFile)

        xmlWriter.WriteComment("The fullname for the Delta Script File, if not provided none will be created")
        ' Read back without DecodeXML, unlike ReportFileName and SavePath.
        xmlWriter.WriteElementString("DeltaScriptsFileName", g_oUserSettings.SQLCreateFile)
        ' Stores EncodingName. TranslateEncoding compares against EncodingInfo.DisplayName on read
        ' and falls back to Unicode when no name matches.
        xmlWriter.WriteElementString("DeltaFileEncoding", g_oUserSettings.DeltaFileEncoding.EncodingName)

        xmlWriter.WriteComment("The fullname for the ReportFile, if not provided none will be created")
        xmlWriter.WriteElementString("ReportFileName", g_oUserSettings.ReportFileName)

        xmlWriter.WriteComment("Set the value to true to have the file overwritten each time the process runs")
        xmlWriter.WriteElementString("OverwriteReportFileIfExists", g_oUserSettings.OverwriteReportFileIfExists)

        xmlWriter.WriteComment("The last settings file saved (only used by GUI when loading the temp settings from the last session)")
        ' Records CurrentSelectionsFileName. After a permanent load, ReadSettingsXML overwrites it
        ' with the path actually opened.
        xmlWriter.WriteElementString("SavePath", g_oUserSettings.CurrentSelectionsFileName)

        xmlWriter.WriteComment("Internally used node")
        ' When the settings hold no key, a new random one is written but not stored back in
        ' g_oUserSettings. Repeated saves without a reload therefore write different keys. On
        ' read, the key names the DBGWork_ work folder in the temp path.
        xmlWriter.WriteElementString("TempUniqueKey", IIf(Len(g_oUserSettings.TempUniqueKey) = 0, RandomUtil.GetShortAlmostUniqueString(),
                                                              g_oUserSettings.TempUniqueKey))

        xmlWriter.WriteEndElement() ' ChangeManager

        xmlWriter.WriteStartElement("Scripter")
        xmlWriter.WriteEndElement()

        xmlWriter.WriteEndElement() ' DBGhost

        xmlWriter.Flush()
        xmlWriter.Close()
        Return True

    End Function

    ''' <summary>
    ''' Builds a compact timestamp from the current time in the general date format, with "/", ":"
    ''' and spaces removed. The exact characters depend on the current culture's date format. It
    ''' serves as the fallback TempUniqueKey for files saved without one.
    ''' </summary>
    Private Function GetDateString() As String

        Dim sDate As String

        sDate = FormatDateTime(Now, vbGeneralDate)
        sDate = Replace(sDate, "/", "")
        sDate = Replace(sDate, ":", "")
        sDate = Replace(sDate, " ", "")
        GetDateString = sDate

    End Function

    ''' <summary>
    ''' InnerText has already resolved XML character references once. This only changes text that
    ''' still holds a literal reference, such as double-encoded values, mapping quote, ampersand,
    ''' less-than, greater-than, 160–165, 167 and 169–255 back to characters. Other references stay
    ''' literal, and blank input is returned unchanged. Chr maps codes above 127 through the system
    ''' ANSI code page.
    ''' </summary>
    Private Function DecodeXML(ByVal sValue As String) As String

        Dim sCode As String, _
              iCount As Short

        ' Whitespace-only input is returned as given, untrimmed.
        If Len(Trim$(sValue)) = 0 Then Return sValue

        sCode = "&#34;"
        If InStr(1, sValue, sCode) <> 0 Then sValue = Replace(sValue, sCode, Chr(34))

        ' Ampersand is decoded before less-than, so "&#38;#60;" first becomes "&#60;" and then
        ' "<". Reordering these steps changes results for such text.
        sCode = "&#38;"
        If InStr(1, sValue, sCode) <> 0 Then sValue = Replace(sValue, sCode, Chr(38))

        sCode = "&#60;"
        If InStr(1, sValue, sCode) <> 0 Then sValue = Replace(sValue, sCode, Chr(60))

        sCode = "&#62;"
        If InStr(1, sValue, sCode) <> 0 Then sValue = Replace(sValue, sCode, Chr(62))

        ' Builds each reference from the loop counter. For example, 163 gives "&#163;", which is
        ' replaced by Chr(163); codes 166 and 168 are not in either range.
        For iCount = 160 To 165
            sCode = "&#" & iCount & ";"
            If InStr(1, sValue, sCode) <> 0 _
            Then sValue = Replace(sValue, sCode, Chr(iCount))
        Next

        sCode = "&#167;"
        If InStr(1, sValue, sCode) <> 0 Then sValue = Replace(sValue, sCode, Chr(167))

        For iCount = 169 To 255
            sCode = "&#" & iCount & ";"
            If InStr(1, sValue, sCode) <> 0 _
            Then sValue = Replace(sValue, sCode, Chr(iCount))
        Next

        Return sValue

    End Function

    ''' <summary>
    ''' Reads DataComparisonOptions into a new options object and installs it in g_oUserSettings.
    ''' Without a DataComparisonOptions child under CompareOptions, it returns early and leaves the
    ''' current data options as they are. Attributes read through .Value are required, and a missing
    ''' one throws in the middle of the load. DataTableFilter and IgnoreIdentityColumn are the
    ''' optional ones.
    ''' </summary>
    Friend Sub TryLoadingDataSplicingOptions(ByRef xmlDoc As XmlDocument)

        Dim newChild As XmlNode
        Dim newGrandChild As XmlNode
        Dim newGreatGrandchild As XmlNode
        Dim xNodeColumns As XmlNode
        Dim oEnumerator1 As IEnumerator
        Dim oEnumerator2 As IEnumerator
        Dim datacomparsionoptions As CompAndSync.DataComparisonOptions
        Dim settableItem As CompAndSync.DataComparisonOptionsForTables
        Dim skipEmptyCheck As Boolean
        Dim RuleForMissingColumnsOnInsertStringValue As String

        ' A missing CompareOptions element yields Nothing, which DoesNodeExist reports as absent,
        ' so the method simply exits.
        If Not DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/CompareOptions"), "DataComparisonOptions") Then Exit Sub     ' this node changed in 5.9.0
        newChild = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/CompareOptions/DataComparisonOptions")
        datacomparsionoptions = New CompAndSync.DataComparisonOptions
        ' Set to empty rather than Nothing, because the writer calls ToString on it and the file
        ' may omit the attribute.
        datacomparsionoptions.CheckFor.DataTableFilter = String.Empty
        datacomparsionoptions.Compare = ParseTrueFalseString(newChild.Attributes("compare").Value)

        ' CheckFor, and below it UserSuppliedTableList, must exist. SelectSingleNode returns
        ' Nothing otherwise and the next member access throws.
        newChild = newChild.SelectSingleNode("./CheckFor")
        datacomparsionoptions.CheckFor.AdditionalRows = ParseTrueFalseString(newChild.Attributes("AdditionalRows").Value)
        datacomparsionoptions.CheckFor.AutomaticallySelectTables = ParseTrueFalseString(newChild.Attributes("AutomaticallySelectTables").Value)
        ' Optional attribute. When absent, the empty filter set above is kept.
        If Not (newChild.Attributes("DataTableFilter") Is Nothing) Then datacomparsionoptions.CheckFor.DataTableFilter = newChild.Attributes("DataTableFilter").Value
        datacomparsionoptions.CheckFor.DifferencesWithinRows = ParseTrueFalseString(newChild.Attributes("DifferencesWithinRows").Value)
        datacomparsionoptions.CheckFor.DisableForeignKeys = ParseTrueFalseString(newChild.Attributes("DisableForeignKeys").Value)
        If Not (newChild.Attributes("IgnoreIdentityColumn") Is Nothing) Then datacomparsionoptions.CheckFor.IgnoreIdentityColumn = ParseTrueFalseString(newChild.Attributes("IgnoreIdentityColumn").Value)
        datacomparsionoptions.CheckFor.FireTriggers = ParseTrueFalseString(newChild.Attributes("FireTriggers").Value)
        datacomparsionoptions.CheckFor.MissingRows = ParseTrueFalseString(newChild.Attributes("MissingRows").Value)
        datacomparsionoptions.CheckFor.UserSuppliedTableList = New List(Of CompAndSync.DataComparisonOptionsForTables)

        newChild = newChild.SelectSingleNode("./UserSuppliedTableList")
        oEnumerator1 = newChild.ChildNodes.GetEnumerator()
        While oEnumerator1.MoveNext()
            newGrandChild = CType(oEnumerator1.Current, XmlNode)
            ' Only Table elements are taken. Comment nodes, such as the one
            ' DataComparisonOptionsWrite places in this list, are named "#comment" and are
            ' skipped. Tables keep file order, and duplicates are not merged.
            If newGrandChild.Name = "Table" Then
                settableItem = New CompAndSync.DataComparisonOptionsForTables
                settableItem.checkforAdditionalRows = ParseTrueFalseString(newGrandChild.Attributes("checkforAdditionalRows").Value)
                settableItem.checkforDifferencesWithinRows = ParseTrueFalseString(newGrandChild.Attributes("checkforDifferencesWithinRows").Value)
                settableItem.checkforMissingRows = ParseTrueFalseString(newGrandChild.Attributes("checkforMissingRows").Value)
                settableItem.DisableForeignKeys = ParseTrueFalseString(newGrandChild.Attributes("DisableForeignKeys").Value)
                If Not (newGrandChild.Attributes("IgnoreIdentityColumn") Is Nothing) Then settableItem.IgnoreIdentityColumn = ParseTrueFalseString(newGrandChild.Attributes("IgnoreIdentityColumn").Value)
                settableItem.FilterWhereClause = newGrandChild.Attributes("FilterWhereClause").Value
                settableItem.FireTriggers = ParseTrueFalseString(newGrandChild.Attributes("FireTriggers").Value)
                settableItem.name = newGrandChild.Attributes("name").Value
                settableItem.schema = newGrandChild.Attributes("schema").Value

                RuleForMissingColumnsOnInsertStringValue = newGrandChild.Attributes("RuleForMissingColumnsOnInsert").Value
                ' Trimmed and lower-cased before comparing with the lower-cased enum names, so "
                ' usesourcevalue " maps to UseSourceValue.
                RuleForMissingColumnsOnInsertStringValue = RuleForMissingColumnsOnInsertStringValue.Trim.ToLowerInvariant

                If RuleForMissingColumnsOnInsertStringValue = CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.ExcludeFromStatement.ToString.ToLowerInvariant Then
                    settableItem.RuleForMissingColumnsOnInsert = CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.ExcludeFromStatement

                ElseIf RuleForMissingColumnsOnInsertStringValue = CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue.ToString.ToLowerInvariant Then
                    settableItem.RuleForMissingColumnsOnInsert = CompAndSync.DataComparisonOptionsRulesForMissingColumnsOnInsert.UseSourceValue

                Else
                    ' Any other rule aborts the whole load, and ReadTempSettingsXML's outer
                    ' overload turns that into a defaults reset.
                    Throw New Exception("Unknown RuleForMissingColumnsOnInsert: " & newGrandChild.Attributes("RuleForMissingColumnsOnInsert").Value.Trim.ToLowerInvariant)

                End If

                ' Every Table needs a UserSuppliedColumnList child, even if it is empty. Only
                ' Column children are collected, in file order; the comment written into the file
                ' says an empty list means all columns are compared.
                xNodeColumns = newGrandChild.SelectSingleNode("./UserSuppliedColumnList")
                settableItem.SuppliedColumnList = New List(Of String)
                oEnumerator2 = xNodeColumns.ChildNodes.GetEnumerator
                While oEnumerator2.MoveNext
                    newGreatGrandchild = CType(oEnumerator2.Current, XmlNode)
                    If newGreatGrandchild.Name = "Column" Then
                        settableItem.SuppliedColumnList.Add(newGreatGrandchild.Attributes("name").Value)
                    End If
                End While

                datacomparsionoptions.CheckFor.UserSuppliedTableList.Add(settableItem)
            End If
        End While

        ' The whole options object is replaced only after every table has parsed. An exception
        ' above leaves the previous data options in place.
        g_oUserSettings.DataCompareOptions = datacomparsionoptions

    End Sub

    ''' <summary>
    ''' Fills g_oUserSettings in a fixed order: version, task and output files first, then compare
    ''' options and object selection, UseScriptsForDB from the task, data options, connections, work
    ''' key, script directories and project file. UseScriptsForDB must be known before
    ''' DropDBAfterProcessing and the connection reads, which branch on it. Returns True on
    ''' completion and False only when ChangeManager is missing.
    ''' </summary>
    Private Function LoadChangeManagerSession(ByRef xmlDoc As XmlDocument, ByVal IsTempFile As Boolean, ByVal FilePathName As String) As Boolean

        Dim xNode As System.Xml.XmlNode
        Dim singlebuilddb As Boolean
        Dim ChangeSettings As Boolean
        Dim oEnumerator As System.Collections.IEnumerator
        Dim DslFolderNode As XmlNode
        Dim DslFolderString As String
        Dim TableListElement As XmlNode
        Dim DataSplicingString As String

        xNode = xmlDoc.DocumentElement

        ' Already checked by ReadInSettingsXML, so this only matters for other callers.
        If Not DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost"), "ChangeManager") Then Return False

        ' Load Version element into variable
        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager"), "Version") AndAlso Not IsNodeEmpty(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/Version")) Then
            g_oUserSettings.Version = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/Version").InnerText
        Else
            g_oUserSettings.Version = "0.0.0.0"
        End If

        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager"), "ChangeManagerProcessType") Then
            ' Matched case-sensitively against enum member names after DecodeXML.
            Select Case DecodeXML(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/ChangeManagerProcessType").InnerText)
                Case CompAndSync.ProcessTasks.ScriptDatabase.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.ScriptDatabase

                Case CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabase.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabase

                Case CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompare.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompare

                Case CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta

                Case CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndSynchronize.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndSynchronize

                Case CompAndSync.ProcessTasks.BuildDatabase.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.BuildDatabase

                Case CompAndSync.ProcessTasks.BuildDatabaseAndCompare.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.BuildDatabaseAndCompare

                Case CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize

                Case CompAndSync.ProcessTasks.CompareAndSynchronize.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.CompareAndSynchronize

                Case CompAndSync.ProcessTasks.CompareOnly.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.CompareOnly

                Case CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndCreateDelta.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndCreateDelta

                Case CompAndSync.ProcessTasks.CompareAndCreateDelta.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.CompareAndCreateDelta

                Case CompAndSync.ProcessTasks.CopyDatabase.ToString
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.CopyDatabase

                ' An unknown or misspelled task name gives ProcessTasks.Unknown rather than an
                ' exception; so does a missing element.
                Case Else
                    g_oUserSettings.Task = CompAndSync.ProcessTasks.Unknown
            End Select
        Else
            g_oUserSettings.Task = CompAndSync.ProcessTasks.Unknown
        End If

        ' IsNodeEmpty needs the node to exist, so ReportFileName, DeltaScriptsFileName,
        ' BuildSQLFileName and SavePath are required elements. Blank or whitespace-only text
        ' switches the matching output off and stores an empty name.
        If Not IsNodeEmpty(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/ReportFileName")) Then
            g_oUserSettings.ReportFileName = DecodeXML(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/ReportFileName").InnerText)
            g_oUserSettings.CreateRpt = True
        Else
            g_oUserSettings.CreateRpt = False
            g_oUserSettings.ReportFileName = String.Empty
        End If

        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager"), "OverwriteReportFileIfExists") Then
            g_oUserSettings.OverwriteReportFileIfExists = ParseTrueFalseString(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/OverwriteReportFileIfExists").InnerText)
        Else
            g_oUserSettings.OverwriteReportFileIfExists = False
        End If

        If Not IsNodeEmpty(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/DeltaScriptsFileName")) Then
            g_oUserSettings.SQLCreate = True
            g_oUserSettings.SQLCreateFile = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/DeltaScriptsFileName").InnerText
        Else
            g_oUserSettings.SQLCreate = False
            g_oUserSettings.SQLCreateFile = String.Empty
        End If

        ' Unicode is kept when the element is missing, blank or names no installed encoding.
        g_oUserSettings.DeltaFileEncoding = System.Text.Encoding.Unicode

        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager"), "DeltaFileEncoding") Then
            If Not IsNodeEmpty(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/DeltaFileEncoding")) Then
                ' Translated by display name.
                g_oUserSettings.DeltaFileEncoding = TranslateEncoding(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/DeltaFileEncoding").InnerText)
            End If
        End If

        If Not IsNodeEmpty(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/BuildSQLFileName")) Then
            g_oUserSettings.CaptureBuildSQL = True
            g_oUserSettings.CaptureBuildSQLFile = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/BuildSQLFileName").InnerText
        Else
            g_oUserSettings.CaptureBuildSQL = False
            g_oUserSettings.CaptureBuildSQLFile = String.Empty
        End If

        If Not IsNodeEmpty(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SavePath")) Then
            g_oUserSettings.CurrentSelectionsFileName = DecodeXML(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SavePath").InnerText)
        Else
            g_oUserSettings.CurrentSelectionsFileName = String.Empty
        End If

        ' Both calls require CompareOptions and its SQLObjectsOptions child; a missing one throws
        ' a NullReferenceException.
        SetCompareOptions(xmlDoc, "ChangeManager")
        SetSelectedSQLObject(xmlDoc, "ChangeManager")
        ' Every task that includes a database build sets UseScriptsForDB. CompareOptionsWrite
        ' keeps DropDBAfterProcessing for the same task list, so the two lists have to stay in
        ' step.
        Select Case g_oUserSettings.Task
            Case CompAndSync.ProcessTasks.BuildDatabase, CompAndSync.ProcessTasks.BuildDatabaseAndCompare, CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize,
                    CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndCreateDelta, CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabase,
                 CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompare, CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndSynchronize,
                 CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta
                g_oUserSettings.UseScriptsForDB = True
            Case Else : g_oUserSettings.UseScriptsForDB = False
        End Select

        'checks for a StaticData node if it does then the following CompareOption.SQLObjects options go here where once
        'they were in ChangeManagerNode directly (might be like this since 6.1.0 and earlier but sure)
        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/CompareOptions/SQLObjectsOptions"), "StaticData") Then
            ' Older layout with StaticData under SQLObjectsOptions. The row-level data flags are
            ' copied from CheckForExtra, CheckForDifferences and CheckForMissing, and
            ' DynamicallySelectTablesForDataCheck must exist. SelectedSQLObjectWrite never writes
            ' StaticData, so files written by this class take the TryLoadingDataSplicingOptions
            ' branch instead.
            g_oUserSettings.CheckData = ParseTrueFalseString(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/CompareOptions/SQLObjectsOptions/StaticData").InnerText)
            g_oUserSettings.DynamicallySelTablesForDataCheck = ParseTrueFalseString(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/DynamicallySelectTablesForDataCheck").InnerText)
            g_oUserSettings.CheckDataForAdditionalRows = g_oUserSettings.CheckForExtra
            g_oUserSettings.CheckDataForDifferencesWithinRows = g_oUserSettings.CheckForDifferences
            g_oUserSettings.CheckDataForMissingRows = g_oUserSettings.CheckForMissing
            ' The static table list is cleared and then rebuilt from StaticDataTables/Path
            ' entries, decoded, only when tables are not selected dynamically.
            g_oUserSettings.ClearTablesToCompareCollection()
            If Not g_oUserSettings.DynamicallySelTablesForDataCheck Then
                'if there is a static table list the load it
                'this is a good time to load this list as it was saved to another area and read in this spot in Added v5.5
                'which had problem with true dynamicloader setting falling over with static node check issue which was why
                'they based it on the node being there or otherwise which does not work.
                oEnumerator = xmlDoc.SelectNodes("//DBGhost/ChangeManager/StaticDataTables/Path").GetEnumerator()
                While (oEnumerator.MoveNext())
                    TableListElement = CType(oEnumerator.Current, XmlNode)
                    g_oUserSettings.AddTableToCompare(DecodeXML(TableListElement.InnerText))
                End While
            End If

        Else
            TryLoadingDataSplicingOptions(xmlDoc)
        End If

        ' KeepNewDatabase is required; a missing element throws.
        singlebuilddb = ParseTrueFalseString(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/CompareOptions/KeepNewDatabase").InnerText)

        ' Only build tasks can drop the built database. For example, BuildDatabaseAndCompare with
        ' KeepNewDatabase "False" gives True, while CompareOnly gives False whatever the element
        ' says.
        g_oUserSettings.DropDBAfterProcessing = IIf(g_oUserSettings.UseScriptsForDB, Not singlebuilddb, False)

        ' Only set when the element is present; otherwise the value the new settings object
        ' started with stays.
        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager"), "ForceKillBuildTarget") Then
            If ParseTrueFalseString(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/ForceKillBuildTarget").InnerText) Then
                g_oUserSettings.ForceKillBuildTarget = True
            Else
                g_oUserSettings.ForceKillBuildTarget = False
            End If

        End If

        ' These three SchemaScripts flags follow the same rule: an absent element leaves the
        ' current value untouched.
        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts"), "RecurseObjectFolders") Then _
                g_oUserSettings.RecurseObjectFolders = _
                    ParseTrueFalseString(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts/RecurseObjectFolders").InnerText)

        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts"), "LogMissingBuildFolderWarnings") Then _
                g_oUserSettings.LogMissingBuildFolderWarnings = _
                    ParseTrueFalseString(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts/LogMissingBuildFolderWarnings").InnerText)

        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts"), "UserLocations") Then _
                g_oUserSettings.UserLocations = _
                    xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts/UserLocations").InnerText

        ' Build tasks take the source connection from TemplateDB plus BuildDBName and infer
        ' Windows authentication from a blank DBUserName. AuthenticationMode is ignored on this
        ' path. The non-build path below reads SourceDB and TargetDB in full and does use
        ' AuthenticationMode.
        If g_oUserSettings.UseScriptsForDB Then
            ' - Scripting flag = true
            ' - CheckForDB flag = false
            ' - LoadDB falg = false
            ' - readdir = ?
            ' - DBCreateFolder = path

            If IsNodeEmpty(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TemplateDB/DBUserName")) Then
                g_oUserSettings.UseNTAuthenticationSource = True
            Else
                g_oUserSettings.UseNTAuthenticationSource = False
            End If

            ' Copied even when Windows authentication was inferred, in which case the user name is
            ' blank.
            g_oUserSettings.UIDSource = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TemplateDB/DBUserName").InnerText
            g_oUserSettings.PWDSource = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TemplateDB/DBPassword").InnerText
            g_oUserSettings.dbSource = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/BuildDBName").InnerText
            g_oUserSettings.ServerSource = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TemplateDB/DBServer").InnerText

            If IsNodeEmpty(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/DBUserName")) Then
                g_oUserSettings.UseNTAuthenticationTarget = True
            Else
                g_oUserSettings.UseNTAuthenticationTarget = False
            End If

            ' The target user and password are read only for SQL logins. With a blank DBUserName
            ' they keep the new settings object's values.
            If Not g_oUserSettings.UseNTAuthenticationTarget Then
                g_oUserSettings.UIDTarget = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/DBUserName").InnerText
                g_oUserSettings.PWDTarget = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/DBPassword").InnerText
            End If

            g_oUserSettings.dbTarget = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/DBName").InnerText
            g_oUserSettings.ServerTarget = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/DBServer").InnerText

        Else
            ' Read only on the non-build path, and optional there, defaulting to False.
            If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/CompareOptions"), "DropDBIfExistsForCpyDB") Then
                g_oUserSettings.DropDBIfExistsForCpyDB = ParseTrueFalseString(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/CompareOptions/DropDBIfExistsForCpyDB").InnerText)
            Else
                g_oUserSettings.DropDBIfExistsForCpyDB = False
            End If

            ' Exact, case-sensitive comparison with "Windows", so "windows" selects SQL Server
            ' authentication.
            If xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SourceDB/AuthenticationMode").InnerText = WINDOWS_AUTHENTICATION Then
                g_oUserSettings.UseNTAuthenticationSource = True
            Else
                g_oUserSettings.UseNTAuthenticationSource = False
            End If

            g_oUserSettings.UIDSource = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SourceDB/DBUserName").InnerText
            g_oUserSettings.PWDSource = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SourceDB/DBPassword").InnerText
            g_oUserSettings.dbSource = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SourceDB/DBName").InnerText
            g_oUserSettings.ServerSource = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/SourceDB/DBServer").InnerText

            If xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/AuthenticationMode").InnerText = WINDOWS_AUTHENTICATION Then
                g_oUserSettings.UseNTAuthenticationTarget = True
            Else
                g_oUserSettings.UseNTAuthenticationTarget = False
            End If

            g_oUserSettings.PWDTarget = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/DBPassword").InnerText
            g_oUserSettings.UIDTarget = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/DBUserName").InnerText
            g_oUserSettings.dbTarget = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/DBName").InnerText
            g_oUserSettings.ServerTarget = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TargetDB/DBServer").InnerText
        End If


        ' Retrieve (or create) unique key added to saved files since v6.0.4
        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager"), "TempUniqueKey") Then
            ' Decoded like other text values; the key names this session's work folder.
            g_oUserSettings.TempUniqueKey = DecodeXML(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/TempUniqueKey").InnerText)
        Else
            ' Files without a key get a culture-formatted timestamp as their key.
            g_oUserSettings.TempUniqueKey = GetDateString()
        End If
        ' GetTempPath ends with a separator, so plain concatenation gives the temp folder followed
        ' by DBGWork_ and the key.
        g_oUserSettings.TempDirPath = System.IO.Path.GetTempPath & "DBGWork_" & g_oUserSettings.TempUniqueKey

        ' Reads into g_oUserSettings the various directories - have same key as file (root directory value etc.)
        SaveDirectories(xmlDoc, IsTempFile, FilePathName)

        ' The project file is overwritten only by a present, non-blank element.
        If DoesNodeExist(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager"), "VisualStudioDatabaseProjectFile") Then
            If Not IsNodeEmpty(xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/VisualStudioDatabaseProjectFile")) Then
                g_oUserSettings.VisualStudioDatabaseProjectFile = xmlDoc.SelectSingleNode("//DBGhost/ChangeManager/VisualStudioDatabaseProjectFile").InnerText
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Searches the installed encodings for one whose DisplayName equals the text exactly
    ''' (case-sensitive). The first match wins, and no match gives Unicode. The writer stores
    ''' Encoding.EncodingName, so a round trip depends on those two names agreeing.
    ''' </summary>
    Private Function TranslateEncoding(ByVal fileEncoding As String) As System.Text.Encoding

        Dim result As System.Text.Encoding = System.Text.Encoding.Unicode
        Dim encInfo As System.Text.EncodingInfo

        For Each encInfo In System.Text.Encoding.GetEncodings()
            If encInfo.DisplayName.Equals(fileEncoding) Then
                result = encInfo.GetEncoding()
                Exit For

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Routes one stored path to the collection named by its SchemaScripts element, via the
    ''' settings object's Add methods. Names with no label, such as RecurseObjectFolders or
    ''' UserLocations, are ignored. Each label must equal a ParentNodeName passed to
    ''' WriteOutScriptsCollection for saved entries to load again.
    ''' </summary>
    Private Sub SaveDirectory(ByVal ObjectName As String, ByVal Directory As String)

        Select Case ObjectName
            Case "Logins" : g_oUserSettings.ScriptsLoginsAdd(Directory)
            Case "UsersAndRoles" : g_oUserSettings.ScriptsUsersAndRolesAdd(Directory)
            Case "Defaults" : g_oUserSettings.ScriptsDefaultsAdd(Directory)
            Case "Rules" : g_oUserSettings.ScriptsRulesAdd(Directory)
            Case "UDDT" : g_oUserSettings.ScriptsUserDefinedDataTypesAdd(Directory)
            Case "Tables" : g_oUserSettings.ScriptsTablesAdd(Directory)
            Case "Views" : g_oUserSettings.ScriptsViewsAdd(Directory)
            Case "UDFs" : g_oUserSettings.ScriptsUserDefinedFunctionsAdd(Directory)
            Case "StoredProcedures" : g_oUserSettings.ScriptsStoredProcsAdd(Directory)
            Case "Triggers" : g_oUserSettings.ScriptsTriggersAdd(Directory)
            Case "StaticData" : g_oUserSettings.ScriptsDataAdd(Directory)
            Case "BeforeBuildScript" : g_oUserSettings.AddBeforeBuildScript(Directory)
            Case "AfterBuildScript" : g_oUserSettings.AddAfterBuildScript(Directory)
            Case "BeforeSyncScript" : g_oUserSettings.AddAdhocScript_TargetDB_BeforeChanges(Directory)
            Case "AfterSyncScript" : g_oUserSettings.AddAdhocScript_TargetDB_AfterChanges(Directory)
            Case "XMLSchemaCollections" : g_oUserSettings.ScriptsXMLSchemaCollectionsAdd(Directory)
            Case "Schemas" : g_oUserSettings.ScriptsSchemasAdd(Directory)
            Case "Assemblies" : g_oUserSettings.ScriptsAssembliesAdd(Directory)
            Case "DDLTriggers" : g_oUserSettings.ScriptsDDLTriggersAdd(Directory)
            Case "ServiceBrokerMessageTypes" : g_oUserSettings.ScriptsServiceBrokerMessageTypesAdd(Directory)
            Case "ServiceBrokerContracts" : g_oUserSettings.ScriptsServiceBrokerContractsAdd(Directory)
            Case "ServiceBrokerQueues" : g_oUserSettings.ScriptsServiceBrokerQueuesAdd(Directory)
            Case "ServiceBrokerRoutes" : g_oUserSettings.ScriptsServiceBrokerRoutesAdd(Directory)
            Case "ServiceBrokerServices" : g_oUserSettings.ScriptsServiceBrokerServicesAdd(Directory)
            Case "ServiceBrokerRemoteServiceBindings" : g_oUserSettings.ScriptsServiceBrokerRemoteServiceBindingsAdd(Directory)
            Case "AggregateFunctions" : g_oUserSettings.ScriptsAggregateFunctionsAdd(Directory)
            Case "AsymmetricKeys" : g_oUserSettings.ScriptsAsymmetricKeysAdd(Directory)
            Case "Certificates" : g_oUserSettings.ScriptsCertificatesAdd(Directory)
            Case "FullTextCatalogs" : g_oUserSettings.ScriptsFullTextCatalogsAdd(Directory)
            Case "PartitionFunctionsAndSchemes" : g_oUserSettings.ScriptsPartitionFunctionsAndSchemesAdd(Directory)
            Case "Sequences" : g_oUserSettings.ScriptsSequencesAdd(Directory)
            Case "SymmetricKeys" : g_oUserSettings.ScriptsSymmetricKeysAdd(Directory)
            Case "Synonyms" : g_oUserSettings.ScriptsSynonymsAdd(Directory)

        End Select

    End Sub

    ''' <summary>
    ''' Restores the script root and directory lists. The root comes first because
    ''' DropCreateDatabaseScript is resolved against it inside the loop. Collection entries reach
    ''' SaveDirectory decoded but otherwise as stored, without being resolved against the root. No
    ''' return value is assigned, and the caller ignores the result.
    ''' </summary>
    Private Function SaveDirectories(ByRef xmlDoc As XmlDocument, ByVal IsTempFile As Boolean, ByVal FilePathName As String) As Boolean

        Dim Child As XmlNode
        Dim GrandChild As XmlNode
        Dim UsePerminentCache As Boolean

        ' Read even for temp files, so a later permanent save still knows the flag. An absent
        ' element leaves the current value.
        If DoesNodeExist(xmlDoc.DocumentElement.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts"), "DeriveRootDirectoryFromSettingsFileLocation") Then _
                    g_oUserSettings.DeriveRootDirectoryFromSettingsFileLocation = ParseTrueFalseString(xmlDoc.DocumentElement.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts/DeriveRootDirectoryFromSettingsFileLocation").InnerText)

        ' Temp files live in the temp folder, so their location never becomes the script root.
        If IsTempFile Then
            ' If temp file, never use perminent cache dir
            UsePerminentCache = False
        Else
            ' If not tempfile, depends on the value read
            UsePerminentCache = g_oUserSettings.DeriveRootDirectoryFromSettingsFileLocation
        End If

        ' A permanent file with the flag set uses its own folder as the root and ignores the
        ' stored RootDirectory.
        If UsePerminentCache Then
            ' get root directory from filepathname
            g_oUserSettings.ScriptsRootDir = IO.Path.GetDirectoryName(FilePathName)
            ' GetDirectoryName gives an empty result for a bare file name such as "settings.xml",
            ' so the current directory stands in.
            If String.IsNullOrEmpty(g_oUserSettings.ScriptsRootDir) Then
                g_oUserSettings.ScriptsRootDir = IO.Directory.GetCurrentDirectory()
            End If
        Else
            ' A missing RootDirectory element gives an empty root. MakePathAbsolute then combines
            ' relative paths with an empty root, so whether they resolve depends on the current
            ' directory.
            If DoesNodeExist(xmlDoc.DocumentElement.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts"), "RootDirectory") Then
                g_oUserSettings.ScriptsRootDir = xmlDoc.DocumentElement.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts/RootDirectory").InnerText
            Else
                g_oUserSettings.ScriptsRootDir = String.Empty
            End If
        End If

        ' SchemaScripts must exist or this loop throws. For each child, an XPath query selects the
        ' Path grandchildren under that element name; non-collection children have none, so
        ' nothing happens. Two sibling elements with the same name each run the query, which
        ' selects the Path entries of both, so those entries are added twice.
        For Each Child In xmlDoc.DocumentElement.SelectSingleNode("//DBGhost/ChangeManager/SchemaScripts").ChildNodes
            If Child.Name <> "#comment" Then
                ' And is not short-circuited but both tests are cheap string compares.
                ' RootDirectory was handled above, and DropCreateDatabaseScript is a single value
                ' handled next.
                If Child.Name <> "RootDirectory" And Child.Name <> "DropCreateDatabaseScript" Then
                    For Each GrandChild In xmlDoc.DocumentElement.SelectNodes("//DBGhost/ChangeManager/SchemaScripts/" & Child.Name & "/Path")
                        SaveDirectory(Child.Name, DecodeXML(GrandChild.InnerText))
                    Next
                ElseIf Child.Name = "DropCreateDatabaseScript" Then
                    ' Resolved against the root chosen above. For example, "create.sql" with root
                    ' "C:\Proj" becomes "C:\Proj\create.sql" if that file exists.
                    g_oUserSettings.ScriptsDropCreateDatabaseScript = MakePathAbsolute(DecodeXML(Child.InnerText), g_oUserSettings.ScriptsRootDir)
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' True when the node has a direct child with exactly this name (case-sensitive). A Nothing
    ''' node or no match falls off the end and returns the default False. Descendants below the
    ''' first level are not searched.
    ''' </summary>
    Private Function DoesNodeExist(ByRef node As XmlNode, ByRef nodeName As String) As Boolean

        Dim childNode As XmlNode

        If Not node Is Nothing Then
            For Each childNode In node.ChildNodes
                If childNode.Name = nodeName Then
                    Return True
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Whitespace-only text counts as empty. The node must not be Nothing, so a missing element
    ''' throws here.
    ''' </summary>
    Private Function IsNodeEmpty(ByRef node As XmlNode) As Boolean

        Return (node.InnerText.Trim.Length = 0)

    End Function

    ''' <summary>
    ''' Loose parsing. Empty or Nothing returns the function's default False, and "false" in any
    ''' case returns False. Anything else returns True, so "0", "no" or "False " with a trailing
    ''' space all read as True.
    ''' </summary>
    Private Function ParseTrueFalseString(ByVal nodestring As String) As Boolean

        If Len(nodestring) > 0 Then
            If LCase(nodestring) = "false" Then
                ParseTrueFalseString = False
            Else
                ParseTrueFalseString = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Writes CompareOptions. Several elements store the inverse of their property:
    ''' QuestionEachChange, ExtendedProperties, KeepNewDatabase, ContinueOnBuildBreak and
    ''' RequestApplicationRolePassword. The readers invert them back, so changing a polarity here
    ''' needs the matching change there. SQLObjectsOptions and DataComparisonOptions are nested at
    ''' the end.
    ''' </summary>
    Private Sub CompareOptionsWrite(ByRef xmlWriter As XmlTextWriter)

        Dim strComment As New System.Text.StringBuilder

        xmlWriter.WriteStartElement("CompareOptions")

        xmlWriter.WriteElementString("DifferencesWithObjects", g_oUserSettings.CheckSchemaForDifferencesWithinObjects.ToString)
        xmlWriter.WriteElementString("DuplicatedObjects", g_oUserSettings.CheckForDuplicates.ToString)

        ' Note: if this switch is set to false, then we get the info but don't run the statements.. useful for seeing what needs to be dropped/recreated
        ' in order for differences to be corrected.
        xmlWriter.WriteElementString("ExtraObjects", g_oUserSettings.CheckSchemaForAdditionalObjects.ToString)

        xmlWriter.WriteElementString("DoNotDropTables", g_oUserSettings.DoNotDropTables.ToString)
        xmlWriter.WriteElementString("DoNotDropColumns", g_oUserSettings.DoNotDropColumns.ToString)

        strComment.Length = 0
        strComment.AppendLine()
        strComment.AppendLine("DetectPotentialColumnRenames element...")
        strComment.AppendLine()
        strComment.AppendLine("    The attributes of this element control the column rename detection feature.")
        strComment.AppendLine()
        strComment.AppendLine("    Execute attribute:")
        strComment.AppendLine("        When this attribute is true, the detection and renaming process can run.")
        strComment.AppendLine()
        strComment.AppendLine("    UseExactMatch attribute:")
        strComment.AppendLine("        When this attribute is true, the columns must be exactly the same except for name.")
        strComment.AppendLine()
        strComment.AppendLine("    RaiseErrors attribute:")
        strComment.AppendLine("        When this attribute is true, the process will return errors when potential column")
        strComment.AppendLine("        renames are detected and you are creating a change script or synchronizing the target database.")
        strComment.AppendLine("        When this is false warnings are returned.")
        strComment.AppendLine()
        strComment.AppendLine("    StopOnError attribute:")
        strComment.AppendLine("        When this attribute is true, the process will stop if all the following conditions are true...")
        strComment.Append("        (You are creating a change script or synchronizing the target database) and (RaiseErrors=true)")
        xmlWriter.WriteComment(IndentComment(strComment.ToString, 4))


        ' Attribute names must match the GetNamedItem calls in SetCompareOptions, where all four
        ' are required. They are written before the comment and the children because the writer
        ' cannot add attributes once element content has started.
        xmlWriter.WriteStartElement("DetectPotentialColumnRenames")
        xmlWriter.WriteAttributeString("Execute", g_oUserSettings.DetectPotentialColumnRenames.Execute.ToString)
        xmlWriter.WriteAttributeString("UseExactMatch", g_oUserSettings.DetectPotentialColumnRenames.UseExactMatch.ToString)
        xmlWriter.WriteAttributeString("RaiseErrors", g_oUserSettings.DetectPotentialColumnRenames.RaiseErrors.ToString)
        xmlWriter.WriteAttributeString("StopOnError", g_oUserSettings.DetectPotentialColumnRenames.StopOnError.ToString)

        strComment.Length = 0
        strComment.AppendLine()
        strComment.AppendLine("Renaming of columns only happens when Execute is true and creating a change script or")
        strComment.AppendLine("synchronizing the target database.Also a column rename will only happen if the old column")
        strComment.AppendLine("exists and the new column does not exist.")
        strComment.AppendLine()
        strComment.AppendLine("Example column to rename...")
        strComment.Append("    <ColumnToRename Schema=""dbo"" TableName=""aTable"" OldColumnName=""oldcolname"" NewColumnName=""newcolname"" />")
        xmlWriter.WriteComment(IndentComment(strComment.ToString, 5))

        ' One ColumnToRename element per entry. SetCompareOptions reads the same four attribute
        ' names, and each must be present.
        For Each ColumnRename As CompAndSync.ColumnToRename In g_oUserSettings.DetectPotentialColumnRenames.ColumnsToRename
            xmlWriter.WriteStartElement("ColumnToRename")
            xmlWriter.WriteAttributeString("Schema", ColumnRename.Schema)
            xmlWriter.WriteAttributeString("TableName", ColumnRename.TableName)
            xmlWriter.WriteAttributeString("OldColumnName", ColumnRename.OldColumnName)
            xmlWriter.WriteAttributeString("NewColumnName", ColumnRename.NewColumnName)
            xmlWriter.WriteEndElement()
        Next

        xmlWriter.WriteEndElement()

        xmlWriter.WriteElementString("MissingObjects", g_oUserSettings.CheckSchemaForMissingObjects.ToString)

        xmlWriter.WriteElementString("DisableForeignKeys", g_oUserSettings.DisableFKsOnDataActions.ToString)
        xmlWriter.WriteElementString("FireTriggers", g_oUserSettings.FireTriggersOnDataActions.ToString)

        xmlWriter.WriteElementString("IgnoreCollationDifferences", g_oUserSettings.IgnoreCollations.ToString)

        xmlWriter.WriteElementString("IgnoreAnsiPaddingDifferences", g_oUserSettings.IgnoreAnsiPadding.ToString)
        xmlWriter.WriteElementString("IgnoreIndexFillFactorDifferences", g_oUserSettings.IgnoreIndexFillfactor.ToString)

        ' Inverted: True in the file means UpdateDBAutomatically is False.
        xmlWriter.WriteElementString("QuestionEachChange", (Not g_oUserSettings.UpdateDBAutomatically).ToString)

        xmlWriter.WriteElementString("DiffCommand", g_oUserSettings.DiffCommand)
        xmlWriter.WriteElementString("DiffArgs", g_oUserSettings.DiffArgs)
        xmlWriter.WriteElementString("Permissions", g_oUserSettings.CheckForPermissions.ToString)

        xmlWriter.WriteElementString("ColumnOrdinal", g_oUserSettings.CheckOrdinalPosition.ToString)
        xmlWriter.WriteElementString("ExtendedProperties", (Not g_oUserSettings.ExcludeExtendedProperties).ToString)
        xmlWriter.WriteElementString("DynamicallyAssignDatabaseName", g_oUserSettings.DynamicallyAssignNewDBName.ToString)

        ' Also changes settings in memory. Non-build tasks have DropDBAfterProcessing forced to
        ' False before it is written, using the same task list as LoadChangeManagerSession.
        Select Case g_oUserSettings.Task
            Case CompAndSync.ProcessTasks.BuildDatabase, CompAndSync.ProcessTasks.BuildDatabaseAndCompare,
                 CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndSynchronize, CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabase,
                 CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndCreateDelta,
                 CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompare, CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndSynchronize,
                 CompAndSync.ProcessTasks.ScriptDatabaseAndBuildDatabaseAndCompareAndCreateDelta
                ' Build tasks keep the setting

            Case Else
                g_oUserSettings.DropDBAfterProcessing = False

        End Select
        ' Stored inverted. For a compare-only task this always writes True after the reset above.
        xmlWriter.WriteElementString("KeepNewDatabase", (Not g_oUserSettings.DropDBAfterProcessing).ToString)
        xmlWriter.WriteElementString("DropDBIfExistsForCpyDB", g_oUserSettings.DropDBIfExistsForCpyDB.ToString)
        xmlWriter.WriteElementString("ContinueOnBuildBreak", (Not g_oUserSettings.StopProcessingOnBuildFailure).ToString)

        xmlWriter.WriteElementString("EnableCustomScripts", g_oUserSettings.EnableCustomScripts.ToString)

        xmlWriter.WriteElementString("LoadAllFileTypes", g_oUserSettings.FileTypesLoadAll.ToString)
        xmlWriter.WriteElementString("FileTypes", g_oUserSettings.FileTypes)

        xmlWriter.WriteComment("The following value is ignored if running from the command line.")
        ' Inverted; read back as CalledByCommandLine = Not value.
        xmlWriter.WriteElementString("RequestApplicationRolePassword", (Not g_oUserSettings.CalledByCommandLine).ToString)

        xmlWriter.WriteElementString("ObjectFilter", g_oUserSettings.ObjectFilter.ToString)

        ' Nested inside CompareOptions. SetCompareOptions skips SQLObjectsOptions by name, and
        ' DataComparisonOptions matches none of its cases, so both are read elsewhere.
        SelectedSQLObjectWrite(xmlWriter)

        DataComparisonOptionsWrite(xmlWriter)

        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Walks the direct children of CompareOptions, skipping SQLObjectsOptions and comments, and
    ''' assigns each known setting by element name. Names with no case, such as KeepNewDatabase or
    ''' DataComparisonOptions, are ignored here, and absent elements leave existing values.
    ''' DetectPotentialColumnRenames is replaced on every call: without the element, it ends with
    ''' Execute False and an empty list.
    ''' </summary>
    Private Function SetCompareOptions(ByVal xmlDoc As XmlDocument, ByVal application As String) As Boolean

        Dim nodeChild As XmlNode
        Dim sRetVal As Boolean
        Dim settings As CompAndSync.DetectPotentialColumnRenamesStructure
        Dim columnToRename As CompAndSync.ColumnToRename
        Dim nodeGrandchild As XmlNode
        Dim oEnumerator1 As System.Collections.IEnumerator
        Dim oEnumerator2 As System.Collections.IEnumerator
        Dim setting As String

        settings = New CompAndSync.DetectPotentialColumnRenamesStructure
        settings.ColumnsToRename = New List(Of CompAndSync.ColumnToRename)
        settings.Execute = False

        oEnumerator1 = xmlDoc.SelectSingleNode("//DBGhost/" & application & "/CompareOptions").ChildNodes.GetEnumerator()
        While oEnumerator1.MoveNext
            nodeChild = CType(oEnumerator1.Current, XmlNode)
            If nodeChild.Name <> "SQLObjectsOptions" And nodeChild.Name <> "#comment" Then
                ' Parsed for every child, even text settings such as DiffCommand where the Boolean
                ' goes unused.
                sRetVal = ParseTrueFalseString(nodeChild.InnerText)
                setting = nodeChild.Name
                Select Case setting
                    Case "RequestApplicationRolePassword" : g_oUserSettings.CalledByCommandLine = Not sRetVal
                    Case "ObjectFilter" : g_oUserSettings.ObjectFilter = nodeChild.InnerText
                    Case "FileTypes" : g_oUserSettings.FileTypes = nodeChild.InnerText
                    Case "LoadAllFileTypes" : g_oUserSettings.FileTypesLoadAll = sRetVal
                    Case "EnableCustomScripts" : g_oUserSettings.EnableCustomScripts = sRetVal
                    Case "DifferencesWithObjects" : g_oUserSettings.CheckSchemaForDifferencesWithinObjects = sRetVal
                    Case "DuplicatedObjects" : g_oUserSettings.CheckForDuplicates = sRetVal
                    Case "ExtraObjects" : g_oUserSettings.CheckSchemaForAdditionalObjects = sRetVal
                    Case "DoNotDropTables" : g_oUserSettings.DoNotDropTables = sRetVal
                    Case "DoNotDropColumns" : g_oUserSettings.DoNotDropColumns = sRetVal
                    Case "DetectPotentialColumnRenames"

                        ' All four attributes are required. GetNamedItem returns Nothing for a
                        ' missing one, and .Value then throws.
                        settings.Execute = ParseTrueFalseString(nodeChild.Attributes.GetNamedItem("Execute").Value)
                        settings.UseExactMatch = ParseTrueFalseString(nodeChild.Attributes.GetNamedItem("UseExactMatch").Value)
                        settings.RaiseErrors = ParseTrueFalseString(nodeChild.Attributes.GetNamedItem("RaiseErrors").Value)
                        settings.StopOnError = ParseTrueFalseString(nodeChild.Attributes.GetNamedItem("StopOnError").Value)

                        oEnumerator2 = nodeChild.ChildNodes.GetEnumerator()
                        While oEnumerator2.MoveNext
                            nodeGrandchild = CType(oEnumerator2.Current, XmlNode)
                            ' Only ColumnToRename children are taken; the explanatory comment
                            ' written by CompareOptionsWrite is skipped by name.
                            If nodeGrandchild.Name = "ColumnToRename" Then
                                columnToRename = New CompAndSync.ColumnToRename
                                columnToRename.Schema = nodeGrandchild.Attributes.GetNamedItem("Schema").Value
                                columnToRename.TableName = nodeGrandchild.Attributes.GetNamedItem("TableName").Value
                                columnToRename.OldColumnName = nodeGrandchild.Attributes.GetNamedItem("OldColumnName").Value
                                columnToRename.NewColumnName = nodeGrandchild.Attributes.GetNamedItem("NewColumnName").Value
                                settings.ColumnsToRename.Add(columnToRename)
                            End If

                        End While

                    Case "MissingObjects" : g_oUserSettings.CheckSchemaForMissingObjects = sRetVal
                    Case "DisableForeignKeys" : g_oUserSettings.DisableFKsOnDataActions = sRetVal
                    Case "FireTriggers" : g_oUserSettings.FireTriggersOnDataActions = sRetVal
                    Case "IgnoreCollationDifferences" : g_oUserSettings.IgnoreCollations = sRetVal
                    Case "IgnoreAnsiPaddingDifferences" : g_oUserSettings.IgnoreAnsiPadding = sRetVal
                    Case "IgnoreIndexFillFactorDifferences" : g_oUserSettings.IgnoreIndexFillfactor = sRetVal
                    Case "QuestionEachChange" : g_oUserSettings.UpdateDBAutomatically = Not sRetVal
                    Case "DiffCommand" : g_oUserSettings.DiffCommand = nodeChild.InnerText
                    Case "DiffArgs" : g_oUserSettings.DiffArgs = nodeChild.InnerText
                    Case "Permissions" : g_oUserSettings.CheckForPermissions = sRetVal
                    Case "ColumnOrdinal" : g_oUserSettings.CheckOrdinalPosition = sRetVal
                    Case "ExtendedProperties" : g_oUserSettings.ExcludeExtendedProperties = Not sRetVal
                    Case "DynamicallyAssignDatabaseName" : g_oUserSettings.DynamicallyAssignNewDBName = sRetVal
                    Case "ContinueOnBuildBreak" : g_oUserSettings.StopProcessingOnBuildFailure = Not sRetVal
                End Select

            End If
        End While

        ' Assigned after the loop, so a file without the element resets column-rename detection
        ' instead of keeping earlier values.
        g_oUserSettings.DetectPotentialColumnRenames = settings

    End Function

    ''' <summary>
    ''' Writes DataComparisonOptions, CheckFor, UserSuppliedTableList, Table and
    ''' UserSuppliedColumnList in the nesting TryLoadingDataSplicingOptions reads. Every attribute
    ''' it treats as required is written here. The three closing calls at the end close the table
    ''' list, CheckFor and DataComparisonOptions in that order.
    ''' </summary>
    Private Sub DataComparisonOptionsWrite(ByVal xmlWriter As XmlTextWriter)

        Dim strComment As New System.Text.StringBuilder

        strComment.Length = 0
        strComment.AppendLine()
        strComment.AppendLine("DataComparisonOptions element...")
        strComment.AppendLine()
        strComment.AppendLine("    If the compare attribute is false data will not be compared, when true the comparison options")
        strComment.Append("    are derived from child elements below.")
        xmlWriter.WriteComment(IndentComment(strComment.ToString, 4))
        xmlWriter.WriteStartElement("DataComparisonOptions")
        ' Empty namespace argument; the Boolean becomes "True" or "False", which
        ' ParseTrueFalseString reads back.
        xmlWriter.WriteAttributeString("compare", "", g_oUserSettings.DataCompareOptions.Compare.ToString)

        strComment.Length = 0
        strComment.AppendLine()
        strComment.AppendLine("CheckFor element...")
        strComment.AppendLine()
        strComment.AppendLine("    MissingRows attribute:")
        strComment.AppendLine("        The comparison process will look for missing rows and create insert statements as needed.")
        strComment.AppendLine()
        strComment.AppendLine("    DifferencesWithinRows attribute:")
        strComment.AppendLine("        The comparison process will look for differences within rows using a unique key to identify the rows")
        strComment.AppendLine("        and then compare them for equality,creating update statements as needed.")
        strComment.AppendLine()
        strComment.AppendLine("    AdditionalRows attribute:")
        strComment.AppendLine("        The comparison process will look for extra rows and create delete statements as needed.")
        strComment.AppendLine()
        strComment.AppendLine("    AutomaticallySelectTables attribute:")
        strComment.AppendLine("        When this option is true, the table list to compare is created from the source database. The")
        strComment.AppendLine("        list will contain all those user defined tables within the source database that contain any data.")
        strComment.AppendLine("        When this option is false the list of tables from the UserSuppliedTableList element are used.")
        strComment.AppendLine()
        strComment.AppendLine("    FireTriggers attribute:")
        strComment.AppendLine("        When this is false, all triggers are disabled on the user defined tables before any data changing")
        strComment.AppendLine("        statements are executed. The triggers are then re-enabled once the process completes. When this is true,")
        strComment.AppendLine("        you can then enable individual tables to fire triggers if AutomaticallySelectTables is false,")
        strComment.AppendLine("        otherwise all triggers will fire. This setting when true could produce undesirable effects.")
        strComment.AppendLine()
        strComment.AppendLine("    DisableForeignKeys attribute:")
        strComment.AppendLine("        When this is false, foreign keys remain as they are. When this is true, you can disable or enable")
        strComment.AppendLine("        foreign keys for individual tables if AutomaticallySelectTables is false, otherwise all foreign keys")
        strComment.AppendLine("        will be disabled that used by any data statement. Once the process completes the foreign keys will be")
        strComment.AppendLine("        re-enabled. You should consider this option when creating a script where you are not synchronizing")
        strComment.AppendLine("        the database. This will allow the process to perform must faster but could result in errors when the")
        strComment.AppendLine("        foreign keys are re-enabled if your target database fails the referential integrity that your foreign")
        strComment.Append("        key defines.")
        xmlWriter.WriteComment(IndentComment(strComment.ToString, 5))
        xmlWriter.WriteStartElement("CheckFor")
        xmlWriter.WriteAttributeString("MissingRows", "", g_oUserSettings.DataCompareOptions.CheckFor.MissingRows.ToString)
        xmlWriter.WriteAttributeString("DifferencesWithinRows", "", g_oUserSettings.DataCompareOptions.CheckFor.DifferencesWithinRows.ToString)
        xmlWriter.WriteAttributeString("AdditionalRows", "", g_oUserSettings.DataCompareOptions.CheckFor.AdditionalRows.ToString)
        xmlWriter.WriteAttributeString("AutomaticallySelectTables", "", g_oUserSettings.DataCompareOptions.CheckFor.AutomaticallySelectTables.ToString)
        ' Two-argument overload with no namespace. The reader treats this attribute as optional
        ' and keeps an empty filter when it is missing.
        xmlWriter.WriteAttributeString("DataTableFilter", g_oUserSettings.DataCompareOptions.CheckFor.DataTableFilter.ToString)

        xmlWriter.WriteAttributeString("FireTriggers", "", g_oUserSettings.DataCompareOptions.CheckFor.FireTriggers.ToString)
        xmlWriter.WriteAttributeString("DisableForeignKeys", "", g_oUserSettings.DataCompareOptions.CheckFor.DisableForeignKeys.ToString)
        xmlWriter.WriteAttributeString("IgnoreIdentityColumn", "", g_oUserSettings.DataCompareOptions.CheckFor.IgnoreIdentityColumn.ToString)

        xmlWriter.WriteStartElement("UserSuppliedTableList")

        strComment.Length = 0
        strComment.AppendLine()
        strComment.AppendLine("Table element...")
        strComment.AppendLine()
        strComment.AppendLine("    schema attribute :")
        strComment.AppendLine("        The schema of the table typically dbo. In SQL 2000 this is the owner of the table.")
        strComment.AppendLine()
        strComment.AppendLine("    name attribute :")
        strComment.AppendLine("        The name of the table.")
        strComment.AppendLine()
        strComment.AppendLine("    checkforMissingRows attribute :")
        strComment.AppendLine("        Allows you to turn off or on the process of looking for missing rows for individual tables. ")
        strComment.AppendLine(vbTab & "    The value is ignored if the attribute MissingRows for the node CheckFor is false.")
        strComment.AppendLine()
        strComment.AppendLine("    checkforDifferencesWithinRows attribute :")
        strComment.AppendLine("        Allows you to turn off or on the process of looking for differences within rows for individual tables. " & vbTab)
        strComment.AppendLine(vbTab & "    The value is ignored if the attribute DifferencesWithinRows for the node CheckFor is false.")
        strComment.AppendLine()
        strComment.AppendLine("    checkforAdditionalRows attribute :")
        strComment.AppendLine("        Allows you to turn off or on the process of looking for extra rows for individual tables. ")
        strComment.AppendLine(vbTab & "    The value is ignored if the attribute AdditionalRows for the node CheckFor is false.")
        strComment.AppendLine()
        strComment.AppendLine("    FireTriggers attribute :")
        strComment.AppendLine("        If the value is true, all the triggers for the individual table will fire for all data statements.")
        strComment.AppendLine("        If the value is false, the triggers is disabled before any data statement and re-enabled at the end of the process.")
        strComment.AppendLine("        The value is ignored if the attribute FireTriggers for the node CheckFor is false.")
        strComment.AppendLine()
        strComment.AppendLine("    DisableForeignKeys attribute :")
        strComment.AppendLine("        If the value is true, all foreign keys for the individual table are disabled for all data statements.")
        strComment.AppendLine("        When false the foreign keys remain as they are.")
        strComment.AppendLine(vbTab & "    The value is ignored if the attribute DisableForeignKeys for the node CheckFor is false.")
        strComment.AppendLine("")
        strComment.AppendLine("    FilterWhereClause attribute:")
        strComment.AppendLine("        Use this attribute to filter the data set to be compared. syntax: [ColumnName] = value and n....")
        strComment.AppendLine("        NB: Do not include the keyword ""where"" in the string.")
        strComment.AppendLine("")
        strComment.AppendLine("    RuleForMissingColumnsOnInsert attribute:")
        strComment.AppendLine("        When a column is not within the list and the list is to be used, what value is used for the missing column")
        strComment.AppendLine("        when an insert statement is created? You can either have the column use the value from the source table, if")
        strComment.AppendLine("        it exists, or exclude the column from the insert statement which would result in a null value for the column")
        strComment.AppendLine("        or the default value if the column has a default defined on it. If the column doesn't allow nulls and there")
        strComment.AppendLine("        is no default then an error will be reported for the insert.")
        strComment.AppendLine("        The valid values for thia attribute are UseSourceValue or ExcludeFromStatement.")
        strComment.AppendLine("")
        strComment.AppendLine("Example Table element...")
        strComment.AppendLine("    <Table schema=""dbo"" name=""wibble""")
        strComment.AppendLine("        checkforMissingRows=""true"" checkforDifferencesWithinRows=""true""")
        strComment.AppendLine("        checkforAdditionalRows=""true"" FireTriggers=""false""")
        strComment.AppendLine("        DisableForeignKeys=""false"" FilterWhereClause=""""")
        strComment.AppendLine("        RuleForMissingColumnsOnInsert=""UseSourceValue"">")
        strComment.AppendLine("        <UserSuppliedColumnList>")
        strComment.AppendLine("            <Column name=""wibble""/>")
        strComment.AppendLine("        </UserSuppliedColumnList>")
        strComment.AppendLine("    </Table>")
        strComment.AppendLine("    NB. If there are no columns in the list the values of all columns within the table are compared, otherwise only")
        strComment.Append("    those columns within the supplied list are compared.")
        xmlWriter.WriteComment(IndentComment(strComment.ToString, 7))
        For Each item As CompAndSync.DataComparisonOptionsForTables In g_oUserSettings.DataCompareOptions.CheckFor.UserSuppliedTableList
            xmlWriter.WriteStartElement("Table")
            xmlWriter.WriteAttributeString("schema", "", item.schema)
            xmlWriter.WriteAttributeString("name", "", item.name)
            xmlWriter.WriteAttributeString("checkforMissingRows", "", item.checkforMissingRows.ToString)
            ' Booleans are passed directly and converted implicitly to "True" or "False", the same
            ' text ToString gives.
            xmlWriter.WriteAttributeString("checkforDifferencesWithinRows", "", item.checkforDifferencesWithinRows)
            xmlWriter.WriteAttributeString("checkforAdditionalRows", "", item.checkforAdditionalRows)
            xmlWriter.WriteAttributeString("FireTriggers", "", item.FireTriggers)
            xmlWriter.WriteAttributeString("DisableForeignKeys", "", item.DisableForeignKeys)
            xmlWriter.WriteAttributeString("IgnoreIdentityColumn", "", item.IgnoreIdentityColumn)
            xmlWriter.WriteAttributeString("FilterWhereClause", "", item.FilterWhereClause)
            ' The enum member name is written, and the reader compares it lower-cased, so any case
            ' reads back correctly.
            xmlWriter.WriteAttributeString("RuleForMissingColumnsOnInsert", "", item.RuleForMissingColumnsOnInsert.ToString)

            xmlWriter.WriteStartElement("UserSuppliedColumnList")
            For Each SuppliedColumn As String In item.SuppliedColumnList
                xmlWriter.WriteStartElement("Column")
                xmlWriter.WriteAttributeString("name", "", SuppliedColumn)
                xmlWriter.WriteEndElement()

            Next
            xmlWriter.WriteEndElement()
            xmlWriter.WriteEndElement()

        Next
        ' Closes UserSuppliedTableList; the next two close CheckFor and DataComparisonOptions.
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Writes one element per object-type flag under SQLObjectsOptions, using names
    ''' SetSelectedSQLObject recognises. Users and Roles are written separately, while the reader
    ''' also accepts a combined UsersAndRoles element. StaticData is not written, which steers later
    ''' loads to the TryLoadingDataSplicingOptions branch.
    ''' </summary>
    Private Sub SelectedSQLObjectWrite(ByVal xmlWriter As XmlTextWriter)

        xmlWriter.WriteStartElement("SQLObjectsOptions")
        xmlWriter.WriteElementString("ShowSchemaGUI", g_oUserSettings.ShowSchemaGUI.ToString)
        xmlWriter.WriteElementString("Logins", g_oUserSettings.CheckLogins.ToString)
        xmlWriter.WriteElementString("Schemas", g_oUserSettings.CheckSchemas.ToString)
        xmlWriter.WriteElementString("Users", g_oUserSettings.CheckUsers.ToString)
        xmlWriter.WriteElementString("Roles", g_oUserSettings.CheckRoles.ToString)

        xmlWriter.WriteElementString("Defaults", g_oUserSettings.CheckDefaults.ToString)
        xmlWriter.WriteElementString("Rules", g_oUserSettings.CheckRules.ToString)
        xmlWriter.WriteElementString("UDDT", g_oUserSettings.CheckUserDefinedDataTypes.ToString)
        xmlWriter.WriteElementString("Tables", g_oUserSettings.CheckTables.ToString)
        xmlWriter.WriteElementString("Triggers", g_oUserSettings.CheckTriggers.ToString)
        xmlWriter.WriteElementString("Views", g_oUserSettings.CheckViews.ToString)
        xmlWriter.WriteElementString("StoredProcs", g_oUserSettings.CheckStoredProcs.ToString)
        xmlWriter.WriteElementString("UDFs", g_oUserSettings.CheckUserDefinedFunctions.ToString)

        'Newer folders - 
        xmlWriter.WriteElementString("Assemblies", g_oUserSettings.CheckAssemblies.ToString)
        xmlWriter.WriteElementString("XMLSchemaCollections", g_oUserSettings.CheckXMLSchemaCollections.ToString)
        xmlWriter.WriteElementString("DDLTriggers", g_oUserSettings.CheckDDLTriggers.ToString)
        xmlWriter.WriteElementString("ServiceBrokerMessageTypes", g_oUserSettings.CheckServiceBrokerMessageTypes.ToString)
        xmlWriter.WriteElementString("ServiceBrokerContracts", g_oUserSettings.CheckServiceBrokerContracts.ToString)
        xmlWriter.WriteElementString("ServiceBrokerQueues", g_oUserSettings.CheckServiceBrokerQueues.ToString)
        xmlWriter.WriteElementString("ServiceBrokerServices", g_oUserSettings.CheckServiceBrokerServices.ToString)
        xmlWriter.WriteElementString("ServiceBrokerRoutes", g_oUserSettings.CheckServiceBrokerRoutes.ToString)
        xmlWriter.WriteElementString("ServiceBrokerRemoteServiceBindings", g_oUserSettings.CheckServiceBrokerRemoteServiceBindings.ToString)
        xmlWriter.WriteElementString("Synonyms", g_oUserSettings.CheckSynonyms.ToString)
        xmlWriter.WriteElementString("PartitionFunctionsAndSchemes", g_oUserSettings.CheckPartitionFunctionsAndSchemes.ToString)
        xmlWriter.WriteElementString("AggregateFunctions", g_oUserSettings.CheckAggregateFunctions.ToString)
        xmlWriter.WriteElementString("AsymmetricKeys", g_oUserSettings.CheckAsymmetricKeys.ToString)
        xmlWriter.WriteElementString("Certificates", g_oUserSettings.CheckCertificates.ToString)
        xmlWriter.WriteElementString("Sequences", g_oUserSettings.CheckSequences.ToString)
        xmlWriter.WriteElementString("SymmetricKeys", g_oUserSettings.CheckSymmetricKeys.ToString)
        xmlWriter.WriteElementString("FullTextCatalogs", g_oUserSettings.CheckFullTextCatalogs.ToString)

        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Reads each child of SQLObjectsOptions, which must exist, and sets the flag named by the
    ''' element. Every child is parsed, comments included, and unmatched names are ignored. Absent
    ''' elements leave existing flags. Returns True whenever no exception occurs.
    ''' </summary>
    Private Function SetSelectedSQLObject(ByRef xmlDoc As XmlDocument, ByRef application As String) As Boolean

        Dim nodeChild As XmlNode
        Dim bRetVal As Boolean
        Dim oEnumerator1 As System.Collections.IEnumerator

        oEnumerator1 = xmlDoc.SelectSingleNode("//DBGhost/" & application & "/CompareOptions/SQLObjectsOptions").ChildNodes.GetEnumerator()
        While oEnumerator1.MoveNext
            nodeChild = CType(oEnumerator1.Current, XmlNode)
            bRetVal = ParseTrueFalseString(nodeChild.InnerText)
            Select Case nodeChild.Name
                Case "ShowSchemaGUI" : g_oUserSettings.ShowSchemaGUI = bRetVal
                Case "Rules" : g_oUserSettings.CheckRules = bRetVal
                Case "StoredProcs" : g_oUserSettings.CheckStoredProcs = bRetVal
                ' The combined element sets both flags. If a file also has Users or Roles,
                ' whichever element comes later in document order wins.
                Case "UsersAndRoles" : g_oUserSettings.CheckUsers = bRetVal : g_oUserSettings.CheckRoles = bRetVal
                Case "Users" : g_oUserSettings.CheckUsers = bRetVal
                Case "Roles" : g_oUserSettings.CheckRoles = bRetVal
                Case "Views" : g_oUserSettings.CheckViews = bRetVal
                Case "UDFs" : g_oUserSettings.CheckUserDefinedFunctions = bRetVal
                Case "UDDT" : g_oUserSettings.CheckUserDefinedDataTypes = bRetVal
                Case "Triggers" : g_oUserSettings.CheckTriggers = bRetVal
                Case "Tables" : g_oUserSettings.CheckTables = bRetVal
                Case "Logins" : g_oUserSettings.CheckLogins = bRetVal
                Case "Defaults" : g_oUserSettings.CheckDefaults = bRetVal
                Case "StaticData" : g_oUserSettings.CheckData = bRetVal
                Case "XMLSchemaCollections" : g_oUserSettings.CheckXMLSchemaCollections = bRetVal
                Case "Schemas" : g_oUserSettings.CheckSchemas = bRetVal
                Case "Assemblies" : g_oUserSettings.CheckAssemblies = bRetVal
                Case "DDLTriggers" : g_oUserSettings.CheckDDLTriggers = bRetVal
                Case "ServiceBrokerMessageTypes" : g_oUserSettings.CheckServiceBrokerMessageTypes = bRetVal
                Case "ServiceBrokerContracts" : g_oUserSettings.CheckServiceBrokerContracts = bRetVal
                Case "ServiceBrokerQueues" : g_oUserSettings.CheckServiceBrokerQueues = bRetVal
                Case "ServiceBrokerServices" : g_oUserSettings.CheckServiceBrokerServices = bRetVal
                Case "ServiceBrokerRoutes" : g_oUserSettings.CheckServiceBrokerRoutes = bRetVal
                Case "ServiceBrokerRemoteServiceBindings" : g_oUserSettings.CheckServiceBrokerRemoteServiceBindings = bRetVal
                Case "Synonyms" : g_oUserSettings.CheckSynonyms = bRetVal
                Case "PartitionFunctionsAndSchemes" : g_oUserSettings.CheckPartitionFunctionsAndSchemes = bRetVal
                Case "AggregateFunctions" : g_oUserSettings.CheckAggregateFunctions = bRetVal
                Case "AsymmetricKeys" : g_oUserSettings.CheckAsymmetricKeys = bRetVal
                Case "Certificates" : g_oUserSettings.CheckCertificates = bRetVal
                Case "Sequences" : g_oUserSettings.CheckSequences = bRetVal
                Case "SymmetricKeys" : g_oUserSettings.CheckSymmetricKeys = bRetVal
                Case "FullTextCatalogs" : g_oUserSettings.CheckFullTextCatalogs = bRetVal
            End Select
        End While

        Return True

    End Function

    ''' <summary>
    ''' An empty name is skipped; a Nothing argument throws on Length. CreateDirectory also creates
    ''' any missing parent folders.
    ''' </summary>
    Private Sub CreateFolderIfMissing(ByRef folder As String)

        If folder.Length = 0 Then
            Exit Sub
        End If

        If Not IO.Directory.Exists(folder) Then
            IO.Directory.CreateDirectory(folder)
        End If

    End Sub

End Class
