Imports GaldeLio.MyriadDatabaseCore6

''' <summary>
''' The AI voice stand-in on a free port, with station 1's settings pointing at it.
''' </summary>
Public Class AiVoiceStandIn : Implements IDisposable
    ''' <summary>
    ''' This is a loopback address on a free port, and it is written into the station's settings.
    ''' </summary>
    Public ReadOnly Property Address As String
    Private ReadOnly _Server As Process

    Public Sub New(system As TestSystem)
        Dim port As Integer = TestSystem.FreePort()
        Address = $"http://127.0.0.1:{port}/"
        ' The doubled braces in the interpolated string give literal JSON braces. The settings
        ' hold only AiVoice.ServiceAddress.
        system.Execute("Playout1", "INSERT INTO Settings (StationId, Name, Value) VALUES (1, 'StationSettings', @value)", "@value", $"{{""AiVoice"":{{""ServiceAddress"":""{Address}""}}}}")
        _Server = TestSystem.StartStandIn("AiVoice", $"--port {port}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the process here is what lets a test end the Using block and then see the
        ' service as unreachable.
        TestSystem.StopStandIn(_Server)
    End Sub
End Class

''' <summary>
''' Station 1's log hour 2024-03-01 10:00 (local): three songs with an AI voice link placeholder of
''' 5 seconds between each two.
''' </summary>
Public Class AiVoiceTests

    Private Shared ReadOnly HourStart As Date = New Date(2024, 3, 1, 10, 0, 0, DateTimeKind.Local).ToUniversalTime
    ''' <summary>
    ''' The hour's items take consecutive sequences from this one, so FirstSequence + 2 and + 4 are
    ''' the two links and + 3 is the second song.
    ''' </summary>
    Private Shared ReadOnly FirstSequence As Long = MyriadLog.GetSequenceWithHourStartIndex(HourStart)
    Private Const FirstWords As String = "That was First Song by Band A. You're listening to Station 1. Coming up next, Second Song by Band B."
    Private Const SecondWords As String = "That was Second Song by Band B. You're listening to Station 1. Coming up next, Third Song by Band C."

    Private Shared Sub WriteHour(system As TestSystem)
        ' Type, title, artist, seconds into the hour, length.
        Dim items = {(5, "", "", 0, 0), (1, "First Song", "Band A", 0, 210), (8, "Link", "", 210, 5), (1, "Second Song", "Band B", 215, 180), (8, "Link", "", 395, 5), (1, "Third Song", "Band C", 400, 240)}
        For i = 0 To items.Length - 1
            system.Execute("Playout1", "INSERT INTO LogItems (StationId, ItemSequence, ItemType, Title, Artist, ReferenceDateTimeUtc, ReferenceLength) VALUES (1, @s, @t, @ti, @a, @d, @l)",
                           "@s", FirstSequence + i, "@t", items(i).Item1, "@ti", items(i).Item2, "@a", items(i).Item3, "@d", HourStart.AddSeconds(items(i).Item4), "@l", CDbl(items(i).Item5))
        Next
    End Sub

    ''' <summary>Per log item of the hour: media id, the media's type and title, length, seconds into the hour.</summary>
    Private Shared Function Items(system As TestSystem) As List(Of Object())
        ' The LEFT JOIN keeps items that have no media row. The last column is the offset in
        ' seconds from HourStart, rounded to 2 places. Columns are id 0, type 1, title 2, length
        ' 3, offset 4.
        Return system.Query("Playout1", "SELECT l.MediaId, m.ItemType, m.Title, l.ReferenceLength, l.ReferenceDateTimeUtc FROM LogItems l LEFT JOIN Media m ON m.MediaId = l.MediaId ORDER BY l.ItemSequence").
            Select(Function(r) {r(0), r(1), r(2), r(3), Math.Round((Date.SpecifyKind(CDate(r(4)), DateTimeKind.Utc) - HourStart).TotalSeconds, 2)}).ToList
    End Function

    <Fact>
    Public Sub GenerateAiVoiceLinksGivesEachLinkOfTheHoursItsOwnSpokenVoiceLinkItem()
        Using system As New TestSystem(), service As New AiVoiceStandIn(system)
            WriteHour(system)
            Dim result = system.Run("/action=GenerateAiVoiceLinks", "/startdate=2024-03-01T10:00:00", "/enddate=2024-03-01T10:59:59", "/StationId=1", "/silent")

            Assert.Equal(0, result.ExitCode)
            Assert.Contains("2 AI voice links generated", result.Output)
            Assert.Contains("AI voice link generation complete", result.Output)
            Dim log = Items(system)
            ' New VoiceLink items at the top of the ids, their words from the songs either side.
            Assert.Equal("99999|5|" & FirstWords, String.Join("|", log(2).Take(3)))
            Assert.Equal("99998|5|" & SecondWords, String.Join("|", log(4).Take(3)))
            ' The audio is those words spoken.
            Dim expected = Path.Combine(system.Home, "expected.wav")
            ' espeak-ng makes the reference audio, and the generated file, named after the media
            ' id, must match it byte for byte.
            MediaItemTests.RunTool("espeak-ng", $"-w ""{expected}"" ""{FirstWords}""")
            Assert.Equal(File.ReadAllBytes(expected), File.ReadAllBytes(Path.Combine(MediaItemTests.MediaFolder(system), "99999.wav")))
            ' Each link takes its speech's length, and what follows it moves by the difference.
            Dim first = CDbl(log(2)(3)), second = CDbl(log(4)(3))
            ' From here on the link lengths are not fixed numbers. The expected times add each
            ' link's growth over its 5 s placeholder.
            Assert.InRange(first, 3.0, 15.0)
            Assert.Equal(210 + first, CDbl(log(3)(4)), 1)
            ' Link 2 moves only by link 1's growth. For example, if first is 7.0, link 2 starts at
            ' 397.0.
            Assert.Equal(395 + first - 5, CDbl(log(4)(4)), 1)
            ' Song 3 moves by both links' growth, so with lengths 7.0 and 6.0 it starts at 403.0.
            ' Precision 1 compares to one decimal place.
            Assert.Equal(400 + first + second - 10, CDbl(log(5)(4)), 1)
        End Using
    End Sub

    <Fact>
    Public Sub GenerateAiVoiceLinkDoesItsItemAloneAndEachFailurePrintsItsMessage()
        Using system As New TestSystem()
            WriteHour(system)
            Using service As New AiVoiceStandIn(system)
                Dim result = system.Run("/action=GenerateAiVoiceLink", "/StationId=1", $"/logReference={FirstSequence + 4}", "/silent")
                Assert.Contains("AI voice link generation complete", result.Output)
                Dim log = Items(system)
                ' Only the second link is generated, so it takes 99999 and the first link keeps
                ' media id 0.
                Assert.Equal({0, 99999}, {CInt(log(2)(0)), CInt(log(4)(0))})
                Assert.Equal(SecondWords, log(4)(2))
                ' Only what follows the link moves.
                Assert.Equal({215.0, 395.0}, {CDbl(log(3)(4)), CDbl(log(4)(4))})
                Assert.Equal(395 + CDbl(log(4)(3)), CDbl(log(5)(4)), 1)

                ' FirstSequence + 3 is a song, so it is refused.
                Assert.Contains($"Log item {FirstSequence + 3} of station 1 is not an AI voice link", system.Run("/action=GenerateAiVoiceLink", "/StationId=1", $"/logReference={FirstSequence + 3}", "/silent").Output)
                ' Here /logReference is left out.
                Assert.Contains("No log reference supplied on the command line", system.Run("/action=GenerateAiVoiceLink", "/StationId=1", "/silent").Output)
                ' Station 7 does not exist.
                Assert.Contains("Could not find station 7", system.Run("/action=GenerateAiVoiceLink", "/StationId=7", $"/logReference={FirstSequence + 2}", "/silent").Output)
            End Using

            ' The inner Using has stopped the service, so this run can only fail to reach the
            ' address.
            Dim stopped = system.Run("/action=GenerateAiVoiceLinks", "/startdate=2024-03-01T10:00:00", "/enddate=2024-03-01T10:59:59", "/StationId=1", "/silent")
            Assert.Contains("Error asking the AI voice service at http://127.0.0.1:", stopped.Output)
            Assert.DoesNotContain("generation complete", stopped.Output)
            ' On failure the first link keeps media id 0.
            Assert.Equal(0, CInt(Items(system)(2)(0)))
            ' The Media table still holds only the 99999 item made earlier, so the failed run
            ' added no media.
            Assert.Single(system.Query("Playout1", "SELECT MediaId FROM Media"))
        End Using
    End Sub

End Class
