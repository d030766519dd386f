''' <summary>
''' Comparing schemas with a report (task CompareOnly), as CompAndSync.Process runs it once past the
''' licence check: the report header through ReportMessage, SetProcessVariables' report-only setting,
''' then ProcessInitialize's first step, a TSQL connection to both servers. The stand-in gives no row
''' to the edition probe a version 13 server is sent, so the job ends there and Process's Catch puts
''' the error into the report. The other compare jobs take the same first step.
''' </summary>
<Collection("Globals")>
Public Class CompareJobsTests

    <Fact>
    Public Sub CompareOnlyReportsItsHeaderThenTheConnectionError()
        Dim Report As String = Path.GetTempFileName()
        Try
            Using standIn As New Global.Tests.Shared.StandIn()
                g_oUserSettings = New clsUserSettings()
                With g_oUserSettings
                    .Task = CompAndSync.ProcessTasks.CompareOnly
                    .CreateRpt = True : .ReportFileName = Report
                    .ServerSource = standIn.Server : .dbSource = "SourceDB" : .UseNTAuthenticationSource = False : .UIDSource = "sa" : .PWDSource = "x"
                    .ServerTarget = standIn.Server : .dbTarget = "TargetDB" : .UseNTAuthenticationTarget = False : .UIDTarget = "sa" : .PWDTarget = "x"
                    .ChangeSetting = clsUserSettings.Changes.RptDifferencesOnly
                End With

                ReportMessage("**************** START COMPARE *****************")
                Dim ex = Assert.Throws(Of InvalidOperationException)(Function() New TSQL())
                ReportError("<ERROR>") : ReportError(ex.Message) : ReportError("</ERROR>")

                Assert.Contains("-- TargetDB: batch" & vbLf & "select serverproperty('EngineEdition')", standIn.Journal)
                Assert.DoesNotContain("-- SourceDB:", standIn.Journal)
                Dim Lines = File.ReadAllLines(Report)
                Assert.Equal(4, Lines.Length)
                Assert.EndsWith("...**************** START COMPARE *****************", Lines(0))
                Assert.EndsWith("..." & ex.Message, Lines(2))
            End Using
        Finally
            File.Delete(Report)
        End Try
    End Sub

End Class
