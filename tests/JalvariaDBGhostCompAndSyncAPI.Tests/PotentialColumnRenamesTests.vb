''' <summary>
''' Potential column renames, behind the licence check. The search itself (CompAndSync.GetPotentialColumnRenames)
''' starts by making a CompareDatabases, which needs a row from each server; the stand-in gives none, so what is
''' run here is the DetectPotentialColumnRenames setting that the search and the rename step read, as the settings
''' XML carries it (ReadInSelections, as CompAndSync's WriteOutSettingsXML and ReadInSettingsXML use it).
''' </summary>
<Collection("Globals")>
Public Class PotentialColumnRenamesTests

    <Fact>
    Public Sub RenameSettingsAndColumnsToRenameComeBackFromTheSettingsXML()
        Dim FileName As String = Path.GetTempFileName()
        Try
            g_oUserSettings = New clsUserSettings()
            With g_oUserSettings
                .Task = CompAndSync.ProcessTasks.CompareAndCreateDelta
                .ServerSource = "127.0.0.1,14330" : .dbSource = "SourceDB" : .UIDSource = "sa"
                .ServerTarget = "127.0.0.1,14330" : .dbTarget = "TargetDB" : .UIDTarget = "sa"
                .SQLCreateFile = "delta.sql"
                Dim Renames = .DetectPotentialColumnRenames
                Renames.Execute = True : Renames.UseExactMatch = True : Renames.StopOnError = True
                Renames.ColumnsToRename.Add(New CompAndSync.ColumnToRename With {.Schema = "dbo", .TableName = "Orders", .OldColumnName = "Qty", .NewColumnName = "Quantity"})
                .DetectPotentialColumnRenames = Renames
            End With
            Assert.True(New ReadInSelections().WriteOutSettingsXML(FileName))

            g_oUserSettings = New clsUserSettings()
            Assert.True(New ReadInSelections().ReadSettingsXML(FileName))
            With g_oUserSettings.DetectPotentialColumnRenames
                Assert.True(.Execute)
                Assert.True(.UseExactMatch)
                Assert.False(.RaiseErrors)
                Assert.True(.StopOnError)
                Dim Column = Assert.Single(.ColumnsToRename)
                Assert.Equal({"dbo", "Orders", "Qty", "Quantity"}, {Column.Schema, Column.TableName, Column.OldColumnName, Column.NewColumnName})
            End With
        Finally
            File.Delete(FileName)
        End Try
    End Sub

End Class
