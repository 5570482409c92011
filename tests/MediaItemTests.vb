Imports System.IO.Compression

''' <summary>
''' The single-item media actions: DeleteMedia, ImportMediaFile, ImportTransportFile,
''' ExportMediaFile, ExportTransportFile, run through the program on audio files made with ffmpeg.
''' </summary>
Public Class MediaItemTests

    ''' <summary>
    ''' The folder under the test's own home where the program keeps the Playout1 database's media
    ''' files. Stored names are the media id padded to five digits, so id 1000 becomes 01000.wav and
    ''' id 7 becomes 00007.wav.
    ''' </summary>
    Friend Shared Function MediaFolder(system As TestSystem) As String
        Return Path.Combine(system.Home, ".local", "share", "GaldeLio", "Media", "Playout1")
    End Function

    ''' <summary>
    ''' A tone of the given length in seconds, with title and artist tags, in the format of the
    ''' file name's extension.
    ''' </summary>
    Friend Shared Function MakeAudio(system As TestSystem, name As String, seconds As Integer, title As String, artist As String) As String
        ' Path.Combine returns name unchanged when name is already a rooted path, so callers can
        ' also write a tone straight into the media folder.
        Dim fileName As String = Path.Combine(system.Home, name)
        ' The lavfi sine source generates the tone, and the output format follows the extension of
        ' fileName. The -y flag overwrites an existing file, so the same name can be made again.
        ' Title and artist are quoted so values with spaces stay one argument each.
        RunTool("ffmpeg", $"-v error -y -f lavfi -i sine=duration={seconds} -metadata title=""{title}"" -metadata artist=""{artist}"" ""{fileName}""")
        Return fileName
    End Function

    Private Shared Function Probe(fileName As String) As String
        ' Asks only for the container's format name and bit rate, in compact form. The result is
        ' one line of pipe-separated key=value pairs, which the tests match with Contains or a
        ' regex.
        Return RunTool("ffprobe", $"-v error -show_entries format=format_name,bit_rate -of compact ""{fileName}""")
    End Function

    ''' <summary>
    ''' A shared helper used by other test classes to run a tool and return its standard output.
    ''' </summary>
    Friend Shared Function RunTool(tool As String, arguments As String) As String
        Using process As Process = Process.Start(New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Standard output is read to its end before waiting for exit, so the tool cannot block
            ' on a full output pipe while the test waits for it.
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return output
        End Using
    End Function

    Private Shared Function Item(system As TestSystem, mediaId As Integer) As Object()
        ' Returns the item's six columns in query order, or Nothing when no row has that id.
        ' Callers compare the first four with Take(4) or the whole array.
        Return system.Query("Playout1", "SELECT Title, Artist, LengthMs, MediaLocation, ImageFile, ExternalReference FROM Media WHERE MediaId = @id", "@id", mediaId).SingleOrDefault
    End Function

    Friend Shared Sub Import(system As TestSystem, fileName As String, mediaId As Integer)
        ' A shared helper for other test classes. It checks only that the output reports success,
        ' not the exit code.
        Assert.Contains("Result: Success", system.Run("/action=ImportMediaFile", $"/filename={fileName}", $"/mediaId={mediaId}", "/silent").Output)
    End Sub

    <Fact>
    Public Sub ImportMediaFileStoresTheFileInThePrimaryFormatAndReplacesTheItemInItsId()
        Using system As New TestSystem()
            Dim wav As String = MakeAudio(system, "tone.wav", 2, "Test Tone", "Lab Band")
            Dim result = system.Run("/action=ImportMediaFile", $"/filename={wav}", "/mediaId=1000", "/silent")
            Assert.Equal(0, result.ExitCode)
            ' The success line gives the id, then the artist and title taken from the file's tags.
            Assert.Contains("Result: Success: 1000: Lab Band - Test Tone", result.Output)
            Dim stored As String = Path.Combine(MediaFolder(system), "01000.wav")
            ' A LengthMs of 2000 is the two-second tone in milliseconds. MediaLocation is the
            ' padded-id file in the media folder.
            Assert.Equal({"Test Tone", "Lab Band", 2000, stored}, Item(system, 1000).Take(4))
            ' Already in the primary format: copied as it is.
            Assert.Equal(File.ReadAllBytes(wav), File.ReadAllBytes(stored))

            ' Ogg keeps its tags on the stream, not the container.
            result = system.Run("/action=ImportMediaFile", $"/filename={MakeAudio(system, "song.ogg", 3, "Other Song", "Ogg Artist")}", "/mediaId=1000", "/silent")
            ' Importing into an id that already holds an item removes the old item first, and the
            ' output names it by its title.
            Assert.Contains("Deleting existing media item Test Tone in media id 1000", result.Output)
            ' The stored path is still 01000.wav although the source was .ogg, because the stored
            ' name follows the primary format.
            Assert.Equal({"Other Song", "Ogg Artist", 3000, stored}, Item(system, 1000).Take(4))
            ' Another format: converted.
            Assert.Contains("format_name=wav", Probe(stored))
            ' Only one file is left in the folder, so the replaced item's audio is not kept under
            ' another name.
            Assert.Single(Directory.GetFiles(MediaFolder(system)))
        End Using
    End Sub

    <Fact>
    Public Sub ExportMediaFileConvertsToTheNamedFormatOrFindsTheItemByItsExternalReference()
        Using system As New TestSystem()
            ' The empty artist is passed on as an empty tag. Id 7 is stored as 00007.wav.
            Import(system, MakeAudio(system, "tone.wav", 1, "Jingle", ""), 7)
            Dim mp3 As String = Path.Combine(system.Home, "out.mp3")
            Dim result = system.Run("/action=ExportMediaFile", $"/filename={mp3}", "/mediaId=7", "/silent")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Result: Success", result.Output)
            ' The output must be MP3 with a bit rate from 310000 to 329999 bits per second. The
            ' pipe is escaped because it is the field separator in ffprobe's compact output.
            Assert.Matches("format_name=mp3\|bit_rate=3[12]\d{4}", Probe(mp3))
            ' An id that holds no item exports nothing, and the run fails.
            Dim none As String = Path.Combine(system.Home, "none.wav")
            ' ProgramRunner maps the program's exit byte 255 back to -1.
            Assert.Equal(-1, system.Run("/action=ExportMediaFile", $"/filename={none}", "/mediaId=8", "/silent").ExitCode)
            Assert.False(File.Exists(none))

            ' There is no WHERE clause, so every row gets the reference; item 7 is the only row.
            system.Execute("Playout1", "UPDATE Media SET ExternalReference = @reference", "@reference", "ABC123")
            Dim folder As String = Path.Combine(system.Home, "out")
            Directory.CreateDirectory(folder)
            ' With an external reference and an export folder instead of a filename and id, the
            ' item is found by its reference and written into the folder under its title.
            Assert.Equal(0, system.Run("/action=ExportMediaFile", "/ExternalReference=ABC123", $"/exportPath={folder}", "/silent").ExitCode)
            ' The exported bytes equal the stored WAV's, so a same-format export is a plain copy
            ' named Jingle.wav.
            Assert.Equal(File.ReadAllBytes(Path.Combine(MediaFolder(system), "00007.wav")), File.ReadAllBytes(Path.Combine(folder, "Jingle.wav")))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteMediaRemovesTheRowAndFilesAndFailsOnAnEmptyId()
        Using system As New TestSystem()
            Import(system, MakeAudio(system, "tone.wav", 1, "Gone", ""), 12)
            ' An image named with the item's padded id, so deleting the item should remove it
            ' together with the audio.
            File.WriteAllText(Path.Combine(MediaFolder(system), "00012.jpg"), "image")
            ' 00120.wav begins with the same digits as 00012, which checks that deletion matches
            ' the exact padded id and not a prefix.
            File.WriteAllText(Path.Combine(MediaFolder(system), "00120.wav"), "another item's")

            Dim result = system.Run("/action=DeleteMedia", "/mediaId=12", "/silent")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Result: Success", result.Output)
            Assert.Null(Item(system, 12))
            ' Only the other item's file survives, so both the audio and the image of id 12 were
            ' removed.
            Assert.Equal({"00120.wav"}, Directory.GetFiles(MediaFolder(system)).Select(AddressOf Path.GetFileName))

            ' The id is now empty, so a second delete fails.
            result = system.Run("/action=DeleteMedia", "/mediaId=12", "/silent")
            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("Result: Failed!", result.Output)
        End Using
    End Sub

    <Fact>
    Public Sub ATransportFileBringsBackTheItemItsAudioAndItsImageInAnotherId()
        Using system As New TestSystem()
            Import(system, MakeAudio(system, "tone.wav", 2, "Carried", "Porter"), 1000)
            ' An image named for id 1000 in the media folder, linked to the item through ImageFile
            ' below.
            Dim image As String = Path.Combine(MediaFolder(system), "01000.jpg")
            File.WriteAllText(image, "image")
            ' There is no WHERE clause; id 1000 is the only row.
            system.Execute("Playout1", "UPDATE Media SET ImageFile = @image, ExternalReference = 'REF'", "@image", image)
            ' The stored audio is read before the item is deleted, so the restored copy can be
            ' compared byte for byte.
            Dim audio As Byte() = File.ReadAllBytes(Path.Combine(MediaFolder(system), "01000.wav"))

            Dim zip As String = Path.Combine(system.Home, "item.zip")
            Dim result = system.Run("/action=ExportTransportFile", $"/filename={zip}", "/mediaId=1000", "/silent")
            Assert.Equal(0, result.ExitCode)
            Using archive As ZipArchive = ZipFile.OpenRead(zip)
                ' Entry names are sorted because the archive's entry order is not part of what is
                ' checked.
                Assert.Equal({"audio.wav", "image.jpg", "item.json"}, archive.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
            End Using
            ' Deleting the original first shows that the import rebuilds everything from the zip
            ' alone.
            Assert.Equal(0, system.Run("/action=DeleteMedia", "/mediaId=1000", "/silent").ExitCode)

            result = system.Run("/action=ImportTransportFile", $"/filename={zip}", "/mediaId=1001", "/silent")
            Assert.Contains("Result: Success: 1001: Porter - Carried", result.Output)
            Dim restoredImage As String = Path.Combine(MediaFolder(system), "01001.jpg")
            ' All six columns come back. The files take the new id's name, 01001, and the external
            ' reference carries over.
            Assert.Equal({"Carried", "Porter", 2000, Path.Combine(MediaFolder(system), "01001.wav"), restoredImage, "REF"}, Item(system, 1001))
            Assert.Equal(audio, File.ReadAllBytes(Path.Combine(MediaFolder(system), "01001.wav")))
            Assert.Equal("image", File.ReadAllText(restoredImage))
        End Using
    End Sub

    <Fact>
    Public Sub MissingOrBadOptionsAndFilesStopTheActionWithTheirMessage()
        Using system As New TestSystem()
            ' The Media setting is JSON; its MaxMediaId of 500 caps the accepted id, so 501 in the
            ' third case is one over.
            system.Execute("Playout1", "INSERT INTO Settings (StationId, Name, Value) VALUES (0, 'Media', @value)", "@value", "{""MaxMediaId"":500}")
            Dim wav As String = MakeAudio(system, "tone.wav", 1, "T", "A")
            ' Each case pairs arguments with a fragment of the expected message. A media id of 0
            ' counts as missing, and the .missing suffix names a file that does not exist.
            Dim cases = {({"/action=ImportMediaFile", "/mediaId=5"}, "must specify a filename and a media id"),
                         ({"/action=ImportTransportFile", $"/filename={wav}", "/mediaId=0"}, "must specify a filename and a media id"),
                         ({"/action=ImportMediaFile", $"/filename={wav}", "/mediaId=501"}, "must enter a media id from 1 to 500"),
                         ({"/action=ImportMediaFile", $"/filename={wav}.missing", "/mediaId=5"}, "could not be found"),
                         ({"/action=ExportMediaFile", "/ExternalReference=NONE", "/exportPath=x"}, "no media item found with external reference NONE")}
            For Each c In cases
                Dim result = system.Run(c.Item1.Concat({"/silent"}).ToArray)
                Assert.Equal(-1, result.ExitCode)
                Assert.Contains(c.Item2, result.Output)
            Next
            ' None of the refused runs added an item.
            Assert.Empty(system.Query("Playout1", "SELECT MediaId FROM Media"))
        End Using
    End Sub

End Class
