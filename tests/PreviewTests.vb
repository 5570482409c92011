''' <summary>
''' CreateMediaItemPreviewFiles: a low-resolution copy of each item's audio, made again only when
''' the audio is newer than it.
''' </summary>
Public Class PreviewTests

    ''' <summary>
    ''' The action and /silent always come first, and each test's range options follow.
    ''' </summary>
    Private Shared Function Previews(system As TestSystem, ParamArray args As String()) As ProgramRunner.RunResult
        Return system.Run({"/action=CreateMediaItemPreviewFiles", "/silent"}.Concat(args).ToArray)
    End Function

    <Fact>
    Public Sub PreviewsAreMadeOnceAndAgainWhenAnItemIsImportedAgain()
        Using system As New TestSystem()
            ' One two-second tone is imported into ids 1 to 3, so each item gets its own stored
            ' copy.
            Dim wav As String = MediaItemTests.MakeAudio(system, "tone.wav", 2, "Tone", "")
            For id As Integer = 1 To 3
                MediaItemTests.Import(system, wav, id)
            Next
            Dim result = Previews(system, "/startMediaId=1", "/endMediaId=1000")
            Assert.Equal(0, result.ExitCode)
            ' The two counts are printed on consecutive lines separated by a line feed. On the
            ' first run no preview exists, so all three are made.
            Assert.Contains("Previews up to date: 0" & vbLf & "Previews created: 3", result.Output)
            ' By default previews go in a Previews subfolder of the media folder, named by padded
            ' id with an .mp3 extension.
            Dim preview As String = Path.Combine(MediaItemTests.MediaFolder(system), "Previews", "00002.mp3")
            ' The low-resolution copy is mono at 22050 Hz and 32000 bits per second.
            Assert.Contains("sample_rate=22050|channels=1|bit_rate=32000", MediaItemTests.RunTool("ffprobe", $"-v error -show_entries stream=sample_rate,channels,bit_rate -of compact ""{preview}"""))

            ' No audio changed since the last run, so all three previews count as up to date.
            Assert.Contains("Previews up to date: 3" & vbLf & "Previews created: 0", Previews(system, "/startMediaId=1", "/endMediaId=1000").Output)
            ' The same file again: stored anew, though the source's file time is old.
            MediaItemTests.Import(system, wav, 2)
            ' Only id 2's preview is made again; ids 1 and 3 are untouched.
            Assert.Contains("Previews up to date: 2" & vbLf & "Previews created: 1", Previews(system, "/startMediaId=1", "/endMediaId=1000").Output)

            ' An end id of 100000 is one over the allowed maximum.
            result = Previews(system, "/startMediaId=1", "/endMediaId=100000")
            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("must enter an end media id from 1 to 99999", result.Output)
        End Using
    End Sub

    <Fact>
    Public Sub OnlyItemsWithAudioAreCheckedAndAPreviewOlderThanItsAudioFileIsMadeAgain()
        Using system As New TestSystem()
            Dim folder As String = Path.Combine(system.Home, "previews")
            ' The PreviewsFolder setting moves previews outside the media folder. The braces are
            ' doubled to escape them in the interpolated string.
            system.Execute("Playout1", "INSERT INTO Settings (StationId, Name, Value) VALUES (0, 'Media', @value)", "@value", $"{{""PreviewsFolder"":""{folder}""}}")
            Dim wav As String = MediaItemTests.MakeAudio(system, "tone.wav", 1, "Tone", "")
            For Each id As Integer In {1, 2, 3}
                MediaItemTests.Import(system, wav, id)
            Next
            ' Item 3 keeps its row but loses its audio.
            File.Delete(Path.Combine(MediaItemTests.MediaFolder(system), "00003.wav"))
            ' In the range 2 to 3 only item 2 still has audio, so only one preview is made.
            Assert.Contains("Previews created: 1", Previews(system, "/startMediaId=2", "/endMediaId=3").Output)
            Assert.Equal({"00002.mp3"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName))

            ' The audio file written anew in the media folder, the item left as it was.
            Threading.Thread.Sleep(1000)
            ' The second's pause before this gives the new audio a later write time than the
            ' preview. The three-second file replaces the stored audio in place.
            MediaItemTests.MakeAudio(system, Path.Combine(MediaItemTests.MediaFolder(system), "00002.wav"), 3, "New", "")
            Assert.Contains("Previews up to date: 0" & vbLf & "Previews created: 1", Previews(system, "/startMediaId=2", "/endMediaId=3").Output)
            ' The three-second duration shows the preview was made from the new audio.
            Assert.Contains("duration=3.0", MediaItemTests.RunTool("ffprobe", $"-v error -show_entries format=duration -of compact ""{Path.Combine(folder, "00002.mp3")}"""))
        End Using
    End Sub

End Class
