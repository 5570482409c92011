Imports System.Xml.Linq
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6

''' <summary>
''' The station log's actions on a station with main and advert log files for two days.
''' </summary>
Public Class LogTests

    ''' <summary>
    ''' A main log line holds the local date and time, the type, the id, the length, the title and
    ''' the artist, separated by " | ". A break line holds only its time and type.
    ''' </summary>
    Private Shared ReadOnly Main1 As String() = {"2024-03-01 10:00:00 | Song | 1001 | 0:03:30 | First Song | Band A", "2024-03-01 10:07:30 | AdvertBreak", "2024-03-01 10:09:30 | Link | 1003 | 0:00:20 | Ident"}
    Private Shared ReadOnly Main2 As String() = {"2024-03-02 09:00:00 | Song | 1005 | 0:03:10 | Fourth Song | Band D", "2024-03-02 09:03:10 | AdvertBreak"}
    ''' <summary>
    ''' The advert file's break line has the same time as Main1's break. The recording ad at
    ''' 10:09:40 runs past the link's 10:09:30, yet it is still merged into that break.
    ''' </summary>
    Private Shared ReadOnly Adverts1 As String() = {"2024-03-01 10:07:30 | AdvertBreak", "2024-03-01 10:07:30 | Advert | SPOT-77 | 0:00:30 | Summer Sale | Shop", "2024-03-01 10:09:40 | RecordingAd | 2002 | 0:00:30 | Live Read | Garage"}
    ' No break line and no date: the advert makes a break at its time on the file's date.
    Private Shared ReadOnly Adverts2 As String() = {"09:03:10 | Advert | 2003 | 0:00:30 | Winter Sale | Shop"}
    ''' <summary>
    ''' Day 1's hour 10 should read HourStart Song AdvertBreak Advert RecordingAd Link, and day 2's
    ''' hour 9 should read HourStart Song AdvertBreak Advert. Both adverts of day 1 sit inside the
    ''' break, ahead of the link.
    ''' </summary>
    Private Const AllTypes As String = "HourStart Song AdvertBreak Advert RecordingAd Link HourStart Song AdvertBreak Advert"

    ''' <summary>Station 1's log patterns name files of the test's logs folder.</summary>
    Private Shared Function SetUpStation(system As TestSystem) As String
        Dim logs = Path.Combine(system.Home, "logs")
        Directory.CreateDirectory(logs)
        ' A pattern's text in braces is a date format filled from the day. For example, 1 March
        ' 2024 gives "2024-03-01.txt" and "ads240301.log", which are the names the four files
        ' below are written under.
        Dim settings = New With {.MainLogs = New With {.IsImportEnabled = True, .FilePath = Path.Combine(logs, "{yyyy-MM-dd}.txt")},
                                 .AdvertLogs = New With {.IsImportEnabled = True, .FilePath = Path.Combine(logs, "ads{yyMMdd}.log")}}
        ' The settings are stored as JSON under StationSettings for station 1. This is what makes
        ' both log kinds importable and tells the program where the files are.
        system.Execute("Playout1", "INSERT INTO Settings (StationId, Name, Value) VALUES (1, 'StationSettings', @value)", "@value", Newtonsoft.Json.JsonConvert.SerializeObject(settings))
        File.WriteAllLines(Path.Combine(logs, "2024-03-01.txt"), Main1)
        File.WriteAllLines(Path.Combine(logs, "2024-03-02.txt"), Main2)
        File.WriteAllLines(Path.Combine(logs, "ads240301.log"), Adverts1)
        File.WriteAllLines(Path.Combine(logs, "ads240302.log"), Adverts2)
        Return logs
    End Function

    Private Shared Function Run(system As TestSystem, ParamArray args As String()) As ProgramRunner.RunResult
        ' The test's own arguments come first, then a range covering both days in full for station
        ' 1. Tests needing another range call system.Run directly.
        Return system.Run(args.Concat({"/startdate=2024-03-01", "/enddate=2024-03-02T23:59:59", "/StationId=1", "/silent"}).ToArray)
    End Function

    ''' <summary>Run, in a zone one hour from UTC (TZ=Europe/Berlin).</summary>
    Private Shared Function RunInBerlin(system As TestSystem, ParamArray args As String()) As ProgramRunner.RunResult
        ' The earlier value is saved and put back in Finally, so the zone change ends with this
        ' run even when it throws. When TZ was not set before, setting it back to Nothing removes
        ' it.
        Dim zone = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "Europe/Berlin")
        Try
            Return Run(system, args)
        Finally
            Environment.SetEnvironmentVariable("TZ", zone)
        End Try
    End Function

    Private Shared Sub AddMedia(system As TestSystem, mediaId As Integer, externalReference As String)
        ' The external reference is what lets a log line naming, for example, "SPOT-77" resolve to
        ' this item's id of 2077.
        system.Execute("Playout1", "INSERT INTO Media (MediaId, ItemType, Title, ExternalReference, LengthMs, AddedDateUtc, EditedDateUtc, ContentExists) VALUES (@id, 1, 'M', @reference, 0, '2024-01-01', '2024-01-01', 1)",
                       "@id", mediaId, "@reference", externalReference)
    End Sub

    ''' <summary>The log's item types in sequence order, separated by spaces.</summary>
    Private Shared Function Types(system As TestSystem) As String
        ' Item types are stored as numbers and shown here by their MyriadItemTypes names, so a
        ' whole log compares as one string.
        Return String.Join(" ", system.Query("Playout1", "SELECT ItemType FROM LogItems ORDER BY ItemSequence").Select(Function(r) CType(r(0), MyriadItemTypes).ToString))
    End Function

    ''' <summary>The media ids of the log's items other than hour starts and breaks.</summary>
    Private Shared Function MediaIds(system As TestSystem) As String
        Return String.Join(" ", system.Query("Playout1", "SELECT MediaId FROM LogItems WHERE ItemType NOT IN (5, 6) ORDER BY ItemSequence").Select(Function(r) r(0)))
    End Function

    Private Shared Function Sequence(day As Integer, hour As Integer, index As Integer) As Long
        ' The sequence of an hour start is the UTC hour written as yyyyMMddHH followed by four
        ' zeros, and items count up from it. For example, with a UTC clock, day 1 at 10:00 with
        ' index 2 gives 20240301100002.
        Return MyriadLog.GetSequenceWithHourStartIndex(New Date(2024, 3, day, hour, 0, 0, DateTimeKind.Local).ToUniversalTime) + index
    End Function

    <Fact>
    Public Sub ImportLogFillsTheHoursAndPutsTheAdvertsInTheirBreaks()
        Using system As New TestSystem()
            SetUpStation(system)
            AddMedia(system, 2077, "SPOT-77")
            ' With no /mode, both the main logs and the advert logs are imported.
            Dim result = Run(system, "/action=ImportLog")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("2 hours imported, 0 kept", result.Output)
            ' Two adverts, SPOT-77 and 2002, go into day 1's break, and 2003 goes into day 2's
            ' break. That gives three adverts in two breaks.
            Assert.Contains("3 adverts merged into 2 breaks", result.Output)

            Assert.Equal(AllTypes, Types(system))
            Dim rows = system.Query("Playout1", "SELECT ItemSequence, MediaId, ExternalReference, Title, ReferenceLength, AdvertsMerged FROM LogItems ORDER BY ItemSequence")
            ' The first four items of day 1 take the consecutive indexes 0 to 3 after their hour
            ' start.
            Assert.Equal({Sequence(1, 10, 0), Sequence(1, 10, 1), Sequence(1, 10, 2), Sequence(1, 10, 3)}, rows.Take(4).Select(Function(r) CLng(r(0))))
            ' The hour start row is flagged AdvertsMerged once its break has received adverts.
            Assert.True(CBool(rows(0)(5)))
            ' These rows are the song, the break with media id 0, the advert resolved from SPOT-77
            ' to 2077, the recording ad 2002 and the link 1003.
            Assert.Equal({1001, 0, 2077, 2002, 1003}, rows.Skip(1).Take(5).Select(Function(r) CInt(r(1))))
            Assert.Equal("SPOT-77", rows(3)(2))
            ' The length "0:03:30" is stored as 210 seconds.
            Assert.Equal(210.0, CDbl(rows(1)(4)))
            ' Row 6 is day 2's hour start at 09:00 local time. Row 9 is the advert from the
            ' dateless advert file, merged into day 2's break with id 2003.
            Assert.Equal({Sequence(2, 9, 0), 2003}, {CLng(rows(6)(0)), CLng(rows(9)(1))})
        End Using
    End Sub

    <Fact>
    Public Sub ModeChoosesTheLogsAndOverwriteReplacesHoursAndFilledBreaks()
        Using system As New TestSystem()
            Dim logs = SetUpStation(system)
            ' Main mode alone leaves the breaks empty.
            Assert.Equal(0, Run(system, "/action=ImportLog", "/mode=Main").ExitCode)
            Assert.Equal("HourStart Song AdvertBreak Link HourStart Song AdvertBreak", Types(system))
            ' "/mode=ads" is accepted as the advert mode and fills the existing breaks, giving the
            ' full sequence.
            Assert.Equal(0, Run(system, "/action=ImportLog", "/mode=ads").ExitCode)
            Assert.Equal(AllTypes, Types(system))

            ' A break that holds adverts keeps them, and an hour that exists is kept, unless /overwrite.
            File.WriteAllLines(Path.Combine(logs, "2024-03-01.txt"), {"2024-03-01 10:00:00 | Song | 1009 | 0:03:00 | New Song", "2024-03-01 10:07:30 | AdvertBreak"})
            ' Day 2's advert file now names 2009, but its break already holds 2003.
            File.WriteAllLines(Path.Combine(logs, "ads240302.log"), {"09:03:10 | Advert | 2009 | 0:00:30 | Other"})
            ' Without /overwrite, a break that already has adverts keeps them.
            Run(system, "/action=ImportLog", "/mode=Adverts")
            ' Both hours already exist, so the rewritten main file for day 1 is not taken.
            Assert.Contains("0 hours imported, 2 kept", Run(system, "/action=ImportLog", "/mode=Main").Output)
            ' The 0 is the SPOT-77 advert: this test adds no media with that reference, so it
            ' keeps the media id 0.
            Assert.Equal("1001 0 2002 1003 1005 2003", MediaIds(system))
            ' With /overwrite, filled breaks are emptied and refilled. Day 2's break now holds
            ' 2009, while day 1's unchanged file refills the same adverts.
            Run(system, "/action=ImportLog", "/mode=Adverts", "/overwrite")
            Assert.Equal("1001 0 2002 1003 1005 2009", MediaIds(system))
            ' Overwriting the main log replaces whole hours, and the breaks come back empty. That
            ' drops every advert, including day 2's 2009.
            Run(system, "/action=ImportLog", "/mode=Main", "/overwrite")
            Assert.Equal("HourStart Song AdvertBreak HourStart Song AdvertBreak", Types(system))
            Assert.Equal("1009 1005", MediaIds(system))
        End Using
    End Sub

    <Fact>
    Public Sub ExportLogWritesTheHoursBackInTheSameFormat()
        Using system As New TestSystem()
            SetUpStation(system)
            Run(system, "/action=ImportLog", "/mode=Main")
            Dim file = Path.Combine(system.Home, "out", "log.txt")
            ' With /filename, both days go into one file, one after the other.
            Dim result = Run(system, "/action=ExportLog", $"/filename={file}")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Result: Success", result.Output)
            ' Only the main log was imported, so the export must reproduce the source lines
            ' exactly.
            Assert.Equal(Main1.Concat(Main2), IO.File.ReadAllLines(file))

            Dim folder = Path.Combine(system.Home, "days")
            ' With /exportPath, each day is written to its own file, named like the station's main
            ' log files.
            Assert.Equal(0, Run(system, "/action=ExportLog", $"/exportPath={folder}").ExitCode)
            Assert.Equal(Main1, IO.File.ReadAllLines(Path.Combine(folder, "2024-03-01.txt")))
            Assert.Equal(Main2, IO.File.ReadAllLines(Path.Combine(folder, "2024-03-02.txt")))

            ' Media 1001 known by its reference, a recording ad running past the link's time: station 1's
            ' days exported with references come back into station 2 as the same items in the same order.
            AddMedia(system, 1001, "SONG-01")
            ' Importing the adverts now puts the recording ad, which ends after the link's time,
            ' inside day 1's break. The round trip has to keep that order.
            Run(system, "/action=ImportLog", "/mode=Adverts")
            ' With /UseExternalReference, the song is written by its reference "SONG-01". The link
            ' has no media row, so it is written by its id.
            Assert.Equal(0, RunInBerlin(system, "/action=ExportLog", $"/exportPath={folder}", "/UseExternalReference").ExitCode)
            Dim day1 = IO.File.ReadAllText(Path.Combine(folder, "2024-03-01.txt"))
            Assert.Contains("| Song | SONG-01 |", day1)
            Assert.Contains("| Link | 1003 |", day1)
            system.Execute("Playout1", "INSERT INTO Stations (StationId, StationName) VALUES (2, 'Station 2')")
            ' In the interpolated string, doubled braces give single braces. Station 2's main log
            ' pattern therefore reads "{folder}/{yyyy-MM-dd}.txt" and points at the exported
            ' files.
            system.Execute("Playout1", "INSERT INTO Settings (StationId, Name, Value) VALUES (2, 'StationSettings', @value)", "@value", $"{{""MainLogs"":{{""IsImportEnabled"":true,""FilePath"":""{folder}/{{yyyy-MM-dd}}.txt""}}}}")
            ' The import runs in the same zone as the export, so the local times in the files map
            ' back to the same UTC reference times.
            Assert.Equal(0, RunInBerlin(system, "/action=ImportLog", "/mode=Main", "/StationId=2").ExitCode)
            Dim items = Function(station As Integer) system.Query("Playout1", "SELECT ItemType, MediaId, ReferenceDateTimeUtc FROM LogItems WHERE StationId = @s ORDER BY ItemSequence", "@s", station).Select(Function(r) String.Join(" ", r))
            ' For each item, station 2's log must match station 1's type, media id and reference
            ' time, in sequence order.
            Assert.Equal(items(1), items(2))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveAdvertsFromLogEmptiesTheBreaksOfTheRange()
        Using system As New TestSystem()
            SetUpStation(system)
            Run(system, "/action=ImportLog")
            ' The range covers day 1 only.
            Dim result = system.Run("/action=RemoveAdvertsFromLog", "/startdate=2024-03-01", "/enddate=2024-03-01T23:59:59", "/StationId=1", "/silent")
            Assert.Equal(0, result.ExitCode)
            ' Only day 1's two adverts are removed. Day 2's break keeps its advert.
            Assert.Contains("2 adverts removed", result.Output)
            Assert.Equal("HourStart Song AdvertBreak Link HourStart Song AdvertBreak Advert", Types(system))
            ' Day 1's hour start loses its AdvertsMerged flag once its break is empty.
            Assert.False(CBool(system.Query("Playout1", "SELECT AdvertsMerged FROM LogItems WHERE ItemSequence = @s", "@s", Sequence(1, 10, 0)).Single()(0)))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveLogDeletesTheHoursOfTheRange()
        Using system As New TestSystem()
            SetUpStation(system)
            Run(system, "/action=ImportLog")
            ' An end date alone takes in the whole day.
            Dim result = system.Run("/action=RemoveLog", "/startdate=2024-03-01", "/enddate=2024-03-01", "/StationId=1", "/silent")
            Assert.Equal(0, result.ExitCode)
            ' Only day 1's hour is removed. Day 2's hour stays, with its merged advert.
            Assert.Contains("1 hours removed", result.Output)
            Assert.Equal("HourStart Song AdvertBreak Advert", Types(system))
        End Using
    End Sub

    <Fact>
    Public Sub ExportAdvertRecAsXmlWritesEachDaysRecordingAdverts()
        Using system As New TestSystem()
            Dim logs = SetUpStation(system)
            ' The added line has no date, so it takes the advert file's own day, 2 March, at half
            ' past midnight.
            IO.File.AppendAllLines(Path.Combine(logs, "ads240302.log"), {"00:30:00 | RecordingAd | 2004 | 0:00:20 | Night Read"})
            ' An XML file is written next to each advert log, named by adding ".xml" to the log's
            ' name.
            Assert.Equal(0, RunInBerlin(system, "/action=ExportAdvertRecAsXml").ExitCode)
            Dim items = XDocument.Load(Path.Combine(logs, "ads240301.log.xml")).Root.Elements("Item").ToList
            ' Day 1's file holds only the recording ad, not the SPOT-77 advert. Its attributes
            ' give the log's local time, the type, the id, the length and the title.
            Assert.Equal({"2024-03-01 10:09:40 RecordingAd 2002 0:00:30 Live Read"}, items.Select(Function(i) $"{i.@time} {i.@type} {i.@id} {i.@length} {i.@title}"))
            ' The advert log's own day and time, in any zone.
            Assert.Equal("2024-03-02 00:30:00", XDocument.Load(Path.Combine(logs, "ads240302.log.xml")).Root.Elements.Single.@time)
        End Using
    End Sub

    <Fact>
    Public Sub WrongDatesAnUnknownStationOrNoLogLocationExitWithTheirMessage()
        Using system As New TestSystem()
            system.Execute("Playout1", "INSERT INTO Stations (StationId, StationName) VALUES (2, 'Station 2')")
            ' No dates at all are given.
            Dim noDates = system.Run("/action=RemoveLog", "/StationId=1", "/silent")
            ' The start date falls after the end date.
            Dim reversed = system.Run("/action=RemoveLog", "/startdate=2024-03-02", "/enddate=2024-03-01", "/StationId=1", "/silent")
            ' Station 7 does not exist, so the message lists every station.
            Dim unknown = system.Run("/action=ExportLog", "/filename=x.txt", "/startdate=2024-03-01", "/enddate=2024-03-01", "/StationId=7", "/silent")
            ' SetUpStation is never called, so the station has no main log location.
            Dim noLocation = Run(system, "/action=ImportLog", "/mode=Main")
            Assert.Equal({-1, -1, -1, -1}, {noDates.ExitCode, reversed.ExitCode, unknown.ExitCode, noLocation.ExitCode})
            Assert.Contains("must specify a start and end date", noDates.Output)
            Assert.Contains("start date that is before the end date", reversed.Output)
            Assert.Contains("Available stations are: 1 ('Station 1'), 2 ('Station 2')", unknown.Output)
            Assert.Contains("no file locations set up for the main log", noLocation.Output)
        End Using
    End Sub

    <Fact>
    Public Sub SequencesAndFileNamesFollowTheHourAndThePattern()
        Dim hour = New Date(2024, 3, 1, 10, 30, 0, DateTimeKind.Utc)
        ' 10:30 UTC falls in hour 10, so the hour start sequence is 20240301100000 and the last
        ' index is 20240301109999.
        Assert.Equal(20240301100000L, MyriadLog.GetSequenceWithHourStartIndex(hour))
        Assert.Equal(20240301109999L, MyriadLog.GetSequenceWithLastIndex(hour))
        ' Any index within the sequence, here 42, gives back the hour at 10:00.
        Assert.Equal(hour.AddMinutes(-30), MyriadLog.GetHourFromSequence(20240301100042L))

        Dim folder = ProgramRunner.NewHome()
        ' One FilePath can hold several patterns separated by semicolons, each filled from the
        ' hour.
        Dim settings As New StationSettings.LogFileSettings With {.FilePath = $"{folder}/{{yyyy-MM-dd}}.txt; {folder}/ads{{yyMMdd}}.log"}
        ' GetFilenames expands every pattern, whether or not the file exists.
        Assert.Equal({$"{folder}/2024-03-01.txt", $"{folder}/ads240301.log"}, settings.GetFilenames(hour))
        IO.File.WriteAllText($"{folder}/ads240301.log", "")
        ' Here only the advert file exists, and GetRelatedFilenames returns just that one.
        Assert.Equal({$"{folder}/ads240301.log"}, settings.GetRelatedFilenames(hour))
    End Sub

    <Fact>
    Public Sub AnXmlLogFileReadsBackWhatWasWrittenWithExternalReferences()
        Dim item As New LogItem With {.ItemType = MyriadItemTypes.Advert, .MediaId = 2001, .ExternalReference = "SPOT-77", .Title = "Sale",
                                      .ReferenceDateTimeUtc = New Date(2024, 3, 1, 10, 7, 30, DateTimeKind.Utc), .ReferenceLength = TimeSpan.FromSeconds(30.5)}
        Dim file = Path.Combine(ProgramRunner.NewHome(), "log.xml")
        Dim written As New ScheduledLogFile(Nothing, 1, True, Nothing)
        written.AddLogItem(item, False, True, False)
        ' The file is saved as XML with external references. The read-back item below has the
        ' media id 0 and the reference SPOT-77, and keeps its half second of length.
        Assert.True(written.SaveLogItemsToFile(file, item.ReferenceDateTimeUtc, False, ScheduledLogFile.SaveLogFileTypeEnum.Xml, True))
        Dim read As New ScheduledLogFile
        ' The asynchronous load is waited on through Result.
        Assert.True(read.LoadFileAsync(file, item.ReferenceDateTimeUtc, True, ScheduledLogFile.LoadPeriodEnum.Day, 0).Result)
        Dim back = read.LogItems.Single
        Assert.Equal("Advert 0 SPOT-77 Sale 2024-03-01 10:07:30 00:00:30.5000000", $"{back.ItemType} {back.MediaId} {back.ExternalReference} {back.Title} {back.ReferenceDateTimeUtc:yyyy-MM-dd HH:mm:ss} {back.ReferenceLength}")
    End Sub

End Class
