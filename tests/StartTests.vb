''' <summary>
''' Runs the program with only /silent in a fresh home and checks that, with no action given, it
''' prints the usage listing of every action and exits with -1.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub WithoutAnActionEveryActionIsListedAndTheRunEndsWithMinusOne()
        Dim result = ProgramRunner.Run(ProgramRunner.NewHome(), "/silent")

        Assert.Equal(-1, result.ExitCode)
        Assert.Contains("Must specify an action", result.Output)
        Assert.Contains("/action=ImportMediaFiles     - Import Media files from a list file", result.Output)
        Assert.Contains("/action=GenerateAiVoiceLinks - Generates all voice links for the specified date range", result.Output)
        ' The trailing space means only the plural GenerateAiVoiceLinks may appear.
        Assert.DoesNotContain("/action=GenerateAiVoiceLink ", result.Output)
        Assert.Contains("/Profile=<", result.Output)
        ' Action lines are counted by their two-space indent after splitting on LF.
        Assert.Equal(23, result.Output.Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.StartsWith("  /action=")))
    End Sub

End Class
