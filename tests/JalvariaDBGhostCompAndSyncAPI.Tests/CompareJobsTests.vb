''' <summary>
''' The first step that every compare job takes once past the licence check: ProcessInitialize opens a
''' TSQL connection to both servers, the target first. The stand-in gives no row to the edition probe
''' a version 13 server is sent, so New TSQL() fails there, before it reaches the source.
''' </summary>
<Collection("Globals")>
Public Class CompareJobsTests

    <Fact>
    Public Sub NewTSQLFailsAfterItsEditionProbeReachedTheTarget()
        Using standIn As New Global.Tests.Shared.StandIn()
            g_oUserSettings = New clsUserSettings()
            With g_oUserSettings
                .ServerSource = standIn.Server : .dbSource = "SourceDB" : .UseNTAuthenticationSource = False : .UIDSource = "sa" : .PWDSource = "x"
                .ServerTarget = standIn.Server : .dbTarget = "TargetDB" : .UseNTAuthenticationTarget = False : .UIDTarget = "sa" : .PWDTarget = "x"
            End With

            Assert.Throws(Of InvalidOperationException)(Function() New TSQL())

            Assert.Contains("-- TargetDB: batch" & vbLf & "select serverproperty('EngineEdition')", standIn.Journal)
            Assert.DoesNotContain("-- SourceDB:", standIn.Journal)
        End Using
    End Sub

End Class
