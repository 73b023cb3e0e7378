''' <summary>
''' Runs the built program as a user would, and keeps what it printed.
''' </summary>
Public Class ProgramRun
    Public Property ExitCode As Integer
    Public Property Output As String

    Public Shared Function Start(ParamArray args As String()) As ProgramRun
        ' Only standard output is captured. It is read to the end before WaitForExit, so a full
        ' pipe cannot stall the child process.
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        ' Runs the built assembly through dotnet. ArgumentList passes each value as one argument
        ' without any quoting.
        info.ArgumentList.Add(IO.Path.Combine(AppContext.BaseDirectory, "LorvidorConceptToolsAutoStoreRea.dll"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Using process As Process = Process.Start(info)
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return New ProgramRun With {.ExitCode = process.ExitCode, .Output = output}
        End Using
    End Function
End Class
