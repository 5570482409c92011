''' <summary>
''' Runs the built program as a user would: a new process with its own HOME (so its profiles and
''' user settings are the test's own), the given arguments, and its console output captured.
''' </summary>
Public Class ProgramRunner

    Public Class RunResult
        Public Property ExitCode As Integer
        Public Property Output As String
    End Class

    Public Shared ReadOnly Property ProgramPath As String = Path.Combine(Path.GetDirectoryName(GetType(ProgramRunner).Assembly.Location), "GaldeLio.exe")

    Public Shared Function Run(home As String, ParamArray args As String()) As RunResult
        Dim info As New ProcessStartInfo("mono", $"""{ProgramPath}"" " & String.Join(" ", args.Select(Function(a) $"""{a}""")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.RedirectStandardInput = True
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables.Remove("XDG_CONFIG_HOME")
        info.EnvironmentVariables.Remove("XDG_DATA_HOME")
        Using process As Process = Process.Start(info)
            process.StandardInput.Close()
            Dim errors = process.StandardError.ReadToEndAsync()
            Dim output As String = process.StandardOutput.ReadToEnd()
            If Not process.WaitForExit(300000) Then process.Kill()
            ' The exit code is a byte on Linux, so the program's -1 arrives as 255.
            Dim code As Integer = process.ExitCode
            Return New RunResult With {.ExitCode = If(code > 127, code - 256, code), .Output = output & errors.Result}
        End Using
    End Function

    Public Shared Function NewHome() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "galdelio-tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Class
