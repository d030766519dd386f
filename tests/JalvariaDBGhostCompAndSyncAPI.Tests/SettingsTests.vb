''' <summary>
''' Writing the settings XML and reading it back through ReadInSelections, as CompAndSync's
''' WriteOutSettingsXML and ReadInSettingsXML do, with the global settings the constructor makes
''' once past the licence check.
''' </summary>
<Collection("Globals")>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' Tests that the settings XML round-trips through ReadInSelections. xUnit builds a new
    ''' instance per test, so the constructor fills the global settings, writes them to a fresh temp
    ''' file, then replaces the globals with an empty object, and Dispose deletes the file. Each
    ''' test then reads that file back, sometimes after rewriting or editing it first.
    ''' </summary>
    Private ReadOnly FileName As String = Path.GetTempFileName()

    Public Sub New()
        g_oUserSettings = New clsUserSettings()
        With g_oUserSettings
            .Task = CompAndSync.ProcessTasks.CompareAndCreateDelta
            .ServerSource = "127.0.0.1,14330"
            .dbSource = "SourceDB"
            .UIDSource = "sa"
            .ServerTarget = "127.0.0.1,14330"
            .dbTarget = "TargetDB"
            .UIDTarget = "sa"
            .SQLCreateFile = "delta.sql"
        End With
        Assert.True(New ReadInSelections().WriteOutSettingsXML(FileName))
        ' With the globals reset, every value asserted later must have come from the file, not
        ' from memory.
        g_oUserSettings = New clsUserSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(FileName)
    End Sub

    <Fact>
    Public Sub SettingsWrittenAreReadBack()
        Assert.True(New ReadInSelections().ReadSettingsXML(FileName))
        With g_oUserSettings
            Assert.Equal(CompAndSync.ProcessTasks.CompareAndCreateDelta, .Task)
            Assert.Equal("SourceDB", .dbSource)
            Assert.Equal("TargetDB", .dbTarget)
            Assert.Equal("127.0.0.1,14330", .ServerTarget)
            Assert.Equal("sa", .UIDSource)
            ' SQLCreate was never set above, yet reads back True once SQLCreateFile has a value.
            Assert.True(.SQLCreate)
            Assert.Equal("delta.sql", .SQLCreateFile)
            ' The read also records which file it loaded.
            Assert.Equal(FileName, .CurrentSelectionsFileName)

            ' A build task keeps its choice to drop the new database.
            .Task = CompAndSync.ProcessTasks.BuildDatabaseAndCompareAndCreateDelta
            .DropDBAfterProcessing = True
            Assert.True(New ReadInSelections().WriteOutSettingsXML(FileName))
            Assert.True(New ReadInSelections().ReadSettingsXML(FileName))
            Assert.True(.DropDBAfterProcessing)
        End With
    End Sub

    <Fact>
    Public Sub AFileWithoutChangeManagerIsRefused()
        ' With no ChangeManager element, the read throws rather than returning False.
        File.WriteAllText(FileName, "<DBGhost><Scripter/></DBGhost>")
        Dim ex = Assert.Throws(Of Exception)(Function() New ReadInSelections().ReadSettingsXML(FileName))
        Assert.Contains("Unrecognised file format", ex.Message)
    End Sub

    <Fact>
    Public Sub MissingVersionAndProcessTypeReadAsUnknown()
        Dim Doc As New Xml.XmlDocument()
        Doc.Load(FileName)
        ' Both nodes must exist in the file the constructor wrote, or Node is Nothing here.
        For Each Name As String In {"Version", "ChangeManagerProcessType"}
            Dim Node = Doc.SelectSingleNode("//DBGhost/ChangeManager/" & Name)
            Node.ParentNode.RemoveChild(Node)
        Next
        Doc.Save(FileName)

        Assert.True(New ReadInSelections().ReadSettingsXML(FileName))
        ' The missing elements fall back to these defaults, and the read still succeeds.
        Assert.Equal("0.0.0.0", g_oUserSettings.Version)
        Assert.Equal(CompAndSync.ProcessTasks.Unknown, g_oUserSettings.Task)
    End Sub

End Class
