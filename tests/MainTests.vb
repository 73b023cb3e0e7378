Imports Xunit

Public Class MainTests
    <Fact>
    Public Sub BadArgumentsExitWithTwo()
        ' Without arguments the program reports the missing connection string and exits with 2; an
        ' unknown option also exits with 2.
        Dim run = ProgramRun.Start()
        Assert.Equal(2, run.ExitCode)
        Assert.Contains("No connection string specified", run.Output)

        Assert.Equal(2, ProgramRun.Start("-c", "Server=127.0.0.1,1", "--unknown", "1").ExitCode)
    End Sub
End Class
