''' <summary>
''' Splitting a batch into statements, as CompAndSync.ReadInBatchAndSeperateIntoSQLStatements does it:
''' the batch goes through a temporary file into SharedVB's splitter.
''' </summary>
Public Class BatchSplitTests

    Private Shared Function SplitBatch(ByVal Batch As String) As List(Of String)
        Dim FileName As String = Path.GetTempFileName()
        Try
            File.WriteAllText(FileName, Batch)
            Dim Statements As New List(Of String)
            SharedVB.ReadInBatchFileAndSeperateIntoSQLStatements(Statements, FileName, 13, False)
            Return Statements
        Finally
            File.Delete(FileName)
        End Try
    End Function

    <Fact>
    Public Sub SplitsABatchAtEachGo()
        Dim Statements = SplitBatch("CREATE TABLE t(i int)" & vbCrLf & "GO" & vbCrLf & "SELECT 1" & vbCrLf & "go" & vbCrLf)
        Assert.Equal(2, Statements.Count)
        Assert.Equal("CREATE TABLE t(i int)", Statements(0).Trim)
        Assert.Equal("SELECT 1", Statements(1).Trim)

        ' A bracketed name may run over a line end.
        Statements = SplitBatch("SELECT [first" & vbCrLf & "name], [last" & vbCrLf & "name] FROM t" & vbCrLf & "GO" & vbCrLf & "SELECT 2")
        Assert.Equal(2, Statements.Count)
    End Sub

    <Fact>
    Public Sub GoInsideACommentOrAStringSplitsNothing()
        Dim Statements = SplitBatch("SELECT 'a" & vbCrLf & "GO" & vbCrLf & "b'" & vbCrLf & "/*" & vbCrLf & "GO" & vbCrLf & "*/" & vbCrLf & "SELECT 2 -- GO")
        Assert.Single(Statements)
        Assert.Contains("SELECT 2", Statements(0))
    End Sub

End Class
