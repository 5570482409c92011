Imports System.IO.Compression

''' <summary>
''' The media actions over id ranges: ExportMediaFiles, ExportTransportFiles, DeleteExpiredMedia,
''' ImportOrphanedMediaFiles, and the search filters and last-run groups the exports rest on.
''' </summary>
Public Class MediaRangeTests

    ''' <summary>
    ''' The same Playout1 media folder that the program writes to.
    ''' </summary>
    Private Shared Function MediaFolder(system As TestSystem) As String
        Return Path.Combine(system.Home, ".local", "share", "GaldeLio", "Media", "Playout1")
    End Function

    ''' <summary>
    ''' An item row and its file (holding the title, which is all an export copies).
    ''' </summary>
    Private Shared Sub AddItem(system As TestSystem, mediaId As Integer, itemType As Integer, title As String, Optional expiry As Date? = Nothing, Optional added As Date? = Nothing)
        ' Items are added here without an import, so the folder may not exist yet. CreateDirectory
        ' does nothing when it already does.
        Directory.CreateDirectory(MediaFolder(system))
        ' The 00000 format pads the id to five digits: id 2 gives 00002.wav and id 3000 gives
        ' 03000.wav.
        Dim location As String = Path.Combine(MediaFolder(system), $"{mediaId:00000}.wav")
        ' The file holds only the title text, not audio, so an exported copy can be identified by
        ' reading its content.
        File.WriteAllText(location, title)
        ' The added date defaults to an hour ago, and the edited date is set to the same value.
        ' The expiry stays null, meaning no expiry, unless one is given.
        system.Execute("Playout1", "INSERT INTO Media (MediaId, ItemType, Title, MediaLocation, LengthMs, AddedDateUtc, EditedDateUtc, ExpiryDateUtc, ContentExists) VALUES (@id, @type, @title, @location, 1000, @added, @added, @expiry, 1)",
                       "@id", mediaId, "@type", itemType, "@title", title, "@location", location, "@added", If(added, Date.UtcNow.AddHours(-1)), "@expiry", expiry)
    End Sub

    Private Shared Function Export(system As TestSystem, action As String, ParamArray options As String()) As String()
        ' A new GUID gives each call its own folder, so several exports in one test never see each
        ' other's files. The folder is not created beforehand.
        Dim folder As String = Path.Combine(system.Home, "out" & Guid.NewGuid.ToString("N"))
        Dim result = system.Run({$"/action={action}", $"/exportPath={folder}", "/silent"}.Concat(options).ToArray)
        Assert.Equal(0, result.ExitCode)
        ' Only file names are returned, sorted, so callers can compare them as a fixed array.
        Return Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n).ToArray
    End Function

    Private Shared Function Ids(system As TestSystem) As Integer()
        ' Returns the ids left in Media, in ascending order, as integers.
        Return system.Query("Playout1", "SELECT MediaId FROM Media ORDER BY MediaId").Select(Function(r) CInt(r(0))).ToArray
    End Function

    <Fact>
    Public Sub ExportMediaFilesWritesEachItemInTheRangeNamedByTitleOrFormat()
        Using system As New TestSystem()
            AddItem(system, 1, 1, "One")
            AddItem(system, 2, 3, "Two")
            ' Id 3000 lies outside the 1 to 2000 range used below.
            AddItem(system, 3000, 1, "Outside")
            ' Both levels of this path are missing, so the export has to create the folder and its
            ' parent.
            Dim folder As String = Path.Combine(system.Home, "new", "out")
            Dim result = system.Run("/action=ExportMediaFiles", $"/exportPath={folder}", "/startMediaId=1", "/endMediaId=2000", "/silent")
            Assert.Equal(0, result.ExitCode)
            ' Items of type 1 and type 3 are both exported, so a range alone does not filter by
            ' type. Files are named by title plus the stored extension.
            Assert.Equal({"One.wav", "Two.wav"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
            ' The exported file keeps the stored content, which is the title text written by
            ' AddItem.
            Assert.Equal("Two", File.ReadAllText(Path.Combine(folder, "Two.wav")))
            ' The placeholders are filled from the item; the id is not padded here, so item 1
            ' gives 1-One.wav.
            Assert.Equal({"1-One.wav", "2-Two.wav"}, Export(system, "ExportMediaFiles", "/startMediaId=1", "/endMediaId=2000", "/FilenameFormat={MediaId}-{Title}"))
        End Using
    End Sub

    <Fact>
    Public Sub ExportTransportFilesWritesAZipPerItem()
        Using system As New TestSystem()
            AddItem(system, 1, 1, "One")
            AddItem(system, 2, 1, "Two")
            Dim folder As String = Path.Combine(system.Home, "out")
            Assert.Equal(0, system.Run("/action=ExportTransportFiles", $"/exportPath={folder}", "/startMediaId=1", "/endMediaId=2000", "/silent").ExitCode)
            ' Transport zips are named by the padded id, not by the title.
            Assert.Equal({"00001.zip", "00002.zip"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
            Using archive As ZipArchive = ZipFile.OpenRead(Path.Combine(folder, "00002.zip"))
                ' The zip's audio.wav entry holds the stored file's content unchanged.
                Assert.Equal("Two", New StreamReader(archive.GetEntry("audio.wav").Open()).ReadToEnd())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TheSearchFiltersByItemTypeCategoryOfTheStationsAttributesAndAddedDate()
        Using system As New TestSystem()
            AddItem(system, 1, 1, "Song A")
            ' Song B was added long ago, which the createdAfter case below relies on.
            AddItem(system, 2, 1, "Song B", added:=#2020-01-01#)
            AddItem(system, 3, 3, "Advert")
            ' Station 2 uses station 1's attributes; song A is in its category 5, song B in another station's.
            system.Execute("Playout1", "INSERT INTO Stations (StationId, StationName, AttributesStationId) VALUES (2, 'Two', 1); INSERT INTO ItemAttributes (MediaId, AttributesStationId, AttributeType, Value) VALUES (1, 1, 1, 5), (2, 7, 1, 5), (3, 1, 1, 5)")
            ' The item type is matched without regard to case, and the advert, type 3, is left
            ' out.
            Assert.Equal({"Song A.wav", "Song B.wav"}, Export(system, "ExportMediaFiles", "/ItemType=song"))
            ' Station 2's category is looked up under station 1's attributes. Song B's category 5
            ' is recorded under station 7, so only Song A matches.
            Assert.Equal({"Song A.wav"}, Export(system, "ExportMediaFiles", "/ItemType=Song", "/Category=5", "/StationId=2"))
            ' No station: the category in any station's attributes.
            Assert.Equal({"Song A.wav", "Song B.wav"}, Export(system, "ExportMediaFiles", "/ItemType=Song", "/Category=5"))
            ' No item has category 6, so nothing is exported, and the run still succeeds.
            Assert.Empty(Export(system, "ExportMediaFiles", "/ItemType=Song", "/Category=6"))
            ' nowday-1 is relative to the current day. Song B, added long ago, drops out, while
            ' Song A and the advert, added an hour ago, stay.
            Assert.Equal({"Advert.wav", "Song A.wav"}, Export(system, "ExportMediaFiles", "/startMediaId=1", "/endMediaId=9", "/createdAfter=nowday-1"))
        End Using
    End Sub

    <Fact>
    Public Sub AGroupExportsNothingOnFirstUseAndThenWhatChangedSinceItsLastRun()
        Using system As New TestSystem()
            AddItem(system, 1, 1, "One")
            AddItem(system, 2, 1, "Two")
            ' The same options, including the group name, are reused for all three runs so they
            ' share one stored last-run time.
            Dim options As String() = {"/startMediaId=1", "/endMediaId=2000", "/lastModifiedAfterGroup=Nightly"}
            ' On first use nothing is exported, but the group's last-run time is stored under a
            ' setting name built from the action and the group.
            Assert.Empty(Export(system, "ExportTransportFiles", options))
            Assert.Single(system.Query("Playout1", "SELECT Value FROM Settings WHERE Name = 'AutoExportTransportFile.LastModifiedAfter.Nightly'"))
            ' Only item 2 is edited after the stored time.
            system.Execute("Playout1", "UPDATE Media SET EditedDateUtc = @now WHERE MediaId = 2", "@now", Date.UtcNow)
            ' Only item 2 is newer than the group's last run.
            Assert.Equal({"00002.zip"}, Export(system, "ExportTransportFiles", options))
            ' The previous run moved the group's time forward again, so nothing is newer now.
            Assert.Empty(Export(system, "ExportTransportFiles", options))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteExpiredMediaDeletesOnlyItemsWhoseExpiryHasPassedInTheRange()
        Using system As New TestSystem()
            ' Already expired, a minute ago.
            AddItem(system, 1, 1, "Expired", expiry:=Date.UtcNow.AddMinutes(-1))
            ' Expires tomorrow, so it stays.
            AddItem(system, 2, 1, "Later", expiry:=Date.UtcNow.AddDays(1))
            ' No expiry date, so it stays.
            AddItem(system, 3, 1, "Never")
            ' Expired long ago, but id 3000 lies outside the range, so it stays.
            AddItem(system, 3000, 1, "Outside", expiry:=#2020-01-01#)
            ' An attribute row for item 1 only, to check that it goes with the item.
            system.Execute("Playout1", "INSERT INTO ItemAttributes (MediaId, AttributesStationId, AttributeType, Value) VALUES (1, 1, 1, 5)")
            Dim result = system.Run("/action=DeleteExpiredMedia", "/startMediaId=1", "/endMediaId=2000", "/silent")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Successfully deleted 1 media items", result.Output)
            ' Item 2 has not expired, item 3 has no expiry and item 3000 is outside the range.
            Assert.Equal({2, 3, 3000}, Ids(system))
            Assert.False(File.Exists(Path.Combine(MediaFolder(system), "00001.wav")))
            ' The table is empty because item 1's attribute row was its only row.
            Assert.Empty(system.Query("Playout1", "SELECT * FROM ItemAttributes"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportOrphanedMediaFilesBringsBackFilesWithNoItemInTheRange()
        Using system As New TestSystem()
            ' Item 1 already has both a row and a file, so it must be left as it is.
            AddItem(system, 1, 3, "Kept")
            For Each id As Integer In {2, 3000}
                Dim file As String = Path.Combine(MediaFolder(system), $"{id:00000}.wav")
                ' Real audio is written because the import reads length and tags from the file.
                ' Each file goes straight into the media folder with no row, and 3000 lies outside
                ' the range.
                Process.Start("ffmpeg", $"-v error -y -f lavfi -i sine=duration=1 -metadata title=Lost ""{file}""").WaitForExit()
            Next
            Dim result = system.Run("/action=ImportOrphanedMediaFiles", "/startMediaId=1", "/endMediaId=2000", "/silent")
            Assert.Equal(0, result.ExitCode)
            ' Id 2 is imported, 3000 is left alone and 1 is untouched.
            Assert.Equal({1, 2}, Ids(system))
            Dim restored = system.Query("Playout1", "SELECT Title, LengthMs, MediaLocation FROM Media WHERE MediaId = 2").Single()
            ' The title comes from the file's tag, and LengthMs of 1000 from the one-second tone.
            ' The row points at the orphaned file where it lies.
            Assert.Equal({"Lost", 1000, Path.Combine(MediaFolder(system), "00002.wav")}, restored)
        End Using
    End Sub

    <Fact>
    Public Sub BadRangesAndExportPathsStopTheActionsWithTheirMessage()
        Using system As New TestSystem()
            Dim aFile As String = Path.Combine(system.Home, "a-file")
            ' A regular file given as the export path is refused with InvalidPath.
            File.WriteAllText(aFile, "")
            ' The cases are: no export path, a file as the path, an end id one over 99999, a
            ' station that does not exist, a start id of 0, and a start id without an end id.
            Dim cases = {({"/action=ExportMediaFiles", "/startMediaId=1", "/endMediaId=10"}, "must specify a path and either a media id range"),
                         ({"/action=ExportTransportFiles", $"/exportPath={aFile}", "/startMediaId=1", "/endMediaId=10"}, "is not valid (InvalidPath)"),
                         ({"/action=ExportMediaFiles", $"/exportPath={system.Home}", "/startMediaId=1", "/endMediaId=100000"}, "must enter an end media id from 1 to 99999"),
                         ({"/action=ExportMediaFiles", $"/exportPath={system.Home}", "/startMediaId=1", "/endMediaId=9", "/StationId=9"}, "Station with ID 9 not found"),
                         ({"/action=DeleteExpiredMedia", "/startMediaId=0", "/endMediaId=10"}, "must enter a start media id from 1 to 99999"),
                         ({"/action=ImportOrphanedMediaFiles", "/startMediaId=5"}, "must specify a media id range")}
            For Each c In cases
                Dim result = system.Run(c.Item1.Concat({"/silent"}).ToArray)
                Assert.Equal(-1, result.ExitCode)
                Assert.Contains(c.Item2, result.Output)
            Next
        End Using
    End Sub

End Class
