''' <summary>
''' ImportMediaFiles through the program: the files of a list file imported with their ids, then
''' the rules of which items already in those ids are replaced and which lines get an item.
''' </summary>
Public Class MediaImportTests

    Private Shared Function ImportList(system As TestSystem, lines As String, ParamArray options As String()) As ProgramRunner.RunResult
        ' The list is always written to list.txt in the home folder, replacing the previous one.
        ' The report always goes to report.txt.
        Dim list As String = Path.Combine(system.Home, "list.txt")
        File.WriteAllText(list, lines)
        Return system.Run({"/action=ImportMediaFiles", $"/filename={list}", $"/ReportFilename={ReportFile(system)}", "/silent"}.Concat(options).ToArray)
    End Function

    Private Shared Function ReportFile(system As TestSystem) As String
        Return Path.Combine(system.Home, "report.txt")
    End Function

    Private Shared Function Items(system As TestSystem) As List(Of Object())
        ' Each row holds MediaId, ItemType, Title, Artist and ImageFile, in id order.
        Return system.Query("Playout1", "SELECT MediaId, ItemType, Title, Artist, ImageFile FROM Media ORDER BY MediaId")
    End Function

    ''' <summary>An item imported into the id, last edited on 1 January 2020.</summary>
    Private Shared Sub AddOldItem(system As TestSystem, mediaId As Integer)
        ' The single-file import places the item in the given id. The UPDATE then dates every
        ' Media row to 2020, which here is only this item.
        system.Run("/action=ImportMediaFile", $"/filename={MediaItemTests.MakeAudio(system, "old.wav", 1, "Old", "")}", $"/mediaId={mediaId}", "/silent")
        system.Execute("Playout1", "UPDATE Media SET EditedDateUtc = @date", "@date", New Date(2020, 1, 1))
    End Sub

    <Fact>
    Public Sub ImportMediaFilesImportsTheListWithImagesAndReplacesAnExistingItemOnlyWhenAskedAndNewer()
        Using system As New TestSystem()
            AddOldItem(system, 3)
            ' a.wav is listed by its bare name. The report gives it as a full path in the home
            ' folder.
            MediaItemTests.MakeAudio(system, "a.wav", 1, "Car Sale", "Shop")
            ' The artist's angle brackets are expected to be stored as parentheses, as "Money
            ' (Inc)".
            Dim b As String = MediaItemTests.MakeAudio(system, "b.mp3", 1, "Bank", "Money <Inc>")
            Dim c As String = MediaItemTests.MakeAudio(system, "c.wav", 1, "Holiday", "Travel")
            Dim images As String = Path.Combine(system.Home, "images", "adverts")
            Directory.CreateDirectory(images)
            ' The image sits in an "adverts" folder under the ImagePath folder, and is named after
            ' b's audio file.
            File.WriteAllText(Path.Combine(images, "b.jpg"), "image")
            ' The first line has a space after its comma, b is given by its full path, and the
            ' empty line yields no report line.
            Dim lines As String = $"a.wav, 1{vbLf}{b},2{vbLf}{vbLf}c.wav,3{vbLf}"

            Dim result = ImportList(system, lines, $"/ImagePath={Path.GetDirectoryName(images)}", "/ItemType=Advert")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains($"Import {b} into 2: Imported", result.Output)
            ' Item 3 already exists and no update flag is given, so c is skipped.
            Assert.Contains($"Import {c} into 3: Skipped", result.Output)
            Dim folder As String = MediaItemTests.MediaFolder(system)
            ' Imported adverts get item type 3, and b's image is copied into the media folder as
            ' "00002.jpg". Item 3 keeps its old type 1 and title.
            Assert.Equal({New Object() {1, 3, "Car Sale", "Shop", ""}, New Object() {2, 3, "Bank", "Money (Inc)", Path.Combine(folder, "00002.jpg")}, New Object() {3, 1, "Old", "", ""}}, Items(system))
            Assert.Equal("image", File.ReadAllText(Path.Combine(folder, "00002.jpg")))
            ' Kept in its own format.
            Assert.True(File.Exists(Path.Combine(folder, "00002.mp3")))
            Assert.Equal({$"Import {Path.Combine(system.Home, "a.wav")} into 1: Imported (1: Shop - Car Sale)",
                          $"Import {b} into 2: Imported (2: Money (Inc) - Bank)",
                          $"Import {c} into 3: Skipped (kept the existing item 3: Old)"}, File.ReadAllLines(ReportFile(system)))

            ' Items 1 and 2 were edited after their files were written, item 3 before.
            ' The type's name in any case, as the program's own example writes it.
            result = ImportList(system, lines, "/ItemType=ADVERT", "/UpdateExistingMediaItems", "/OverwriteIfNewer")
            ' Item 2 was edited after b was written, so /OverwriteIfNewer leaves it.
            Assert.Contains($"Import {b} into 2: Skipped", result.Output)
            Assert.Contains($"Import {c} into 3: Replaced", result.Output)
            ' Item 3 is replaced by c, as an advert, without an image.
            Assert.Equal({3, 3, "Holiday", "Travel", ""}, Items(system)(2))
        End Using
    End Sub

    <Fact>
    Public Sub AnExistingItemIsReplacedOnlyWithUpdateAndOverwriteAndKeepsItsType()
        Using system As New TestSystem()
            AddOldItem(system, 5)
            Dim image As String = Path.Combine(MediaItemTests.MediaFolder(system), "00005.jpg")
            File.WriteAllText(image, "old image")
            ' Item 5 gets type 5 and an image in the media folder. The import has to keep the type
            ' and remove the image.
            system.Execute("Playout1", "UPDATE Media SET ItemType = 5, ImageFile = @image", "@image", image)
            ' The new file is untagged and dated 2000, which is older than the item's 2020 edit.
            File.SetLastWriteTimeUtc(MediaItemTests.MakeAudio(system, "new.wav", 1, "", ""), New Date(2000, 1, 1))
            Dim previews = Function() system.Run("/action=CreateMediaItemPreviewFiles", "/startMediaId=1", "/endMediaId=9", "/silent").Output
            Assert.Contains("Previews created: 1", previews())

            ' Only /UpdateExistingMediaItems together with /Overwrite replaces the item.
            ' /OverwriteIfNewer skips it because the file is older than the edit.
            For Each options In {({"/Overwrite"}, "Skipped"), ({"/UpdateExistingMediaItems"}, "Skipped"),
                                 ({"/UpdateExistingMediaItems", "/OverwriteIfNewer"}, "Skipped"), ({"/UpdateExistingMediaItems", "/Overwrite"}, "Replaced")}
                Assert.Contains($"into 5: {options.Item2}", ImportList(system, "new.wav,5", options.Item1).Output)
            Next
            ' Untagged: titled by its own name, not the copy's. The copy is stored now, newer than the preview.
            Assert.Equal({5, 5, "new", "", ""}, Items(system).Single)
            ' Replacing the item removes its old image file.
            Assert.False(File.Exists(image))
            ' The replacement's stored copy is newer than the preview, so the preview is made
            ' again.
            Assert.Contains("Previews up to date: 0" & vbLf & "Previews created: 1", previews())
        End Using
    End Sub

    <Fact>
    Public Sub OnlyLinesWithAFileAndAFreeIdInRangeAreImportedAndAListIsNeeded()
        Using system As New TestSystem()
            ' MaxMediaId bounds the ids to 1 to 500.
            system.Execute("Playout1", "INSERT INTO Settings (StationId, Name, Value) VALUES (0, 'Media', @value)", "@value", "{""MaxMediaId"":500}")
            MediaItemTests.MakeAudio(system, "a.wav", 1, "A", "")
            ' Each of the seven lines tests one rule: no id, no file, an id over the maximum, a
            ' valid line, a repeat of id 7, a missing file, and an id that is not a number.
            Dim result = ImportList(system, String.Join(vbLf, "a.wav", ", 4", "a.wav, 501", "a.wav, 7", "a.wav, 7", "gone.wav, 8", "a.wav, x"))
            Assert.Equal(0, result.ExitCode)
            Assert.Equal({7}, Items(system).Select(Function(i) i(0)))
            Dim expected As String() = {"line 1: no media id", "line 2: no media file", "line 3: media id 501 is not from 1 to 500", "into 7: Imported",
                                        "line 5: media id 7 is given to an earlier line", "line 6: File", "line 7: no media id"}
            Dim report As String() = File.ReadAllLines(ReportFile(system))
            ' The report has one line per list line, in order, and each one contains its expected
            ' text.
            Assert.Equal(expected.Length, report.Length)
            For i As Integer = 0 To report.Length - 1
                Assert.Contains(expected(i), report(i))
            Next

            ' Without /filename the run exits with -1.
            result = system.Run("/action=ImportMediaFiles", "/silent")
            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("must specify a filename", result.Output)
            ' A list file that does not exist also exits with -1.
            result = system.Run("/action=ImportMediaFiles", "/filename=nothere.txt", "/silent")
            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("file nothere.txt cannot be found", result.Output)
        End Using
    End Sub

End Class
