Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Adverts

''' <summary>
''' ScheduleAdverts on a station whose log has two days of hours 08-11 with breaks at :15 and :45.
''' </summary>
Public Class AdvertSchedulerTests

    Private Shared Sub WriteSettings(system As TestSystem, logs As String, scheduling As Object)
        Dim settings = New With {.MainLogs = New With {.IsImportEnabled = True, .FilePath = Path.Combine(logs, "{yyyy-MM-dd}.txt")}, .AdvertLogs = New With {.IsImportEnabled = True, .FilePath = Path.Combine(logs, "ads{yyMMdd}.log")}, .Scheduling = scheduling}
        system.Execute("Playout1", "DELETE FROM Settings WHERE StationId = 1; INSERT INTO Settings (StationId, Name, Value) VALUES (1, 'StationSettings', @value)", "@value", Newtonsoft.Json.JsonConvert.SerializeObject(settings))
    End Sub

    Private Shared Function Run(system As TestSystem, action As String) As ProgramRunner.RunResult
        Return system.Run($"/action={action}", "/mode=Main", "/startdate=2024-03-01", "/enddate=2024-03-02T23:59:59", "/StationId=1", "/silent")
    End Function

    ''' <summary>The log's adverts as media id@day hh:mm (local), in sequence order.</summary>
    Private Shared Function Adverts(system As TestSystem) As String
        ' ReferenceDateTimeUtc comes back with no kind, so SpecifyKind marks it as UTC before
        ' ToLocalTime. The result can then be compared with the local times written in the log
        ' files, for example "2001@01 09:15:00".
        Return String.Join(" ", system.Query("Playout1", "SELECT MediaId, ReferenceDateTimeUtc FROM LogItems WHERE ItemType = 3 ORDER BY ItemSequence").
                           Select(Function(r) $"{r(0)}@{Date.SpecifyKind(CDate(r(1)), DateTimeKind.Utc).ToLocalTime:dd HH:mm:ss}"))
    End Function

    <Fact>
    Public Sub ScheduleAdvertsPlacesTheBookingsLeavesLockedHoursAloneOrMergesTheAdvertLogs()
        Using system As New TestSystem()
            Dim logs = Path.Combine(system.Home, "logs")
            Directory.CreateDirectory(logs)
            ' Each day gets hours 8 to 11 (Range(8, 4)), each with breaks at :15 and :45. That
            ' makes 8 breaks a day, 16 over the two days, and 8 hours in all.
            For Each d In {1, 2}
                File.WriteAllLines(Path.Combine(logs, $"2024-03-0{d}.txt"), Enumerable.Range(8, 4).SelectMany(Function(h) {$"2024-03-0{d} {h:00}:15:00 | AdvertBreak", $"2024-03-0{d} {h:00}:45:00 | AdvertBreak"}))
            Next
            WriteSettings(system, logs, New With {.ScheduleAdverts = True})
            For Each id In {2001, 2002}
                system.Execute("Playout1", "INSERT INTO Media (MediaId, ItemType, Title, LengthMs, AddedDateUtc, EditedDateUtc, ContentExists) VALUES (@id, 3, 'Sale', 30000, @d, @d, 1)", "@id", id, "@d", Date.UtcNow)
            Next
            ' Every booking starts on March 1 and runs to March lastDay, in hours firstHour to
            ' lastHour. Each call adds a new row.
            Dim book = Sub(id As Integer, lastDay As Integer, firstHour As Integer, lastHour As Integer, plays As Integer) system.Execute("Playout1",
                "INSERT INTO AdvertBookings (StationId, MediaId, FirstDay, LastDay, FirstHour, LastHour, PlaysPerDay) VALUES (1, @id, @first, @last, @fh, @lh, @plays)",
                "@id", id, "@first", #2024-03-01#, "@last", New Date(2024, 3, lastDay), "@fh", firstHour, "@lh", lastHour, "@plays", plays)
            ' Booking 2001 is for day 1, hours 9 to 10, with 3 plays over the breaks 09:15, 09:45,
            ' 10:15 and 10:45. It lands at 09:15, 10:15 and 10:45.
            book(2001, 1, 9, 10, 3)
            ' Booking 2002 has 2 plays a day on both days. On day 1 its 09:15 play sits 30 s into
            ' the break because 2001's 30000 ms advert comes first. In total there are 3 + 2 + 2 =
            ' 7 adverts.
            book(2002, 2, 8, 11, 2)
            ' The import has to run first, or the log has no breaks to schedule into.
            Assert.Equal(0, Run(system, "ImportLog").ExitCode)

            Dim result = Run(system, "ScheduleAdverts")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("7 adverts in 16 breaks, 8 hours", result.Output)
            Dim scheduled = "2001@01 09:15:00 2002@01 09:15:30 2001@01 10:15:00 2001@01 10:45:00 2002@01 11:15:00 2002@02 09:15:00 2002@02 11:15:00"
            Assert.Equal(scheduled, Adverts(system))
            ' Every type-5 item ends up marked as merged, so the set of values is just True.
            Assert.Equal({True}, system.Query("Playout1", "SELECT DISTINCT AdvertsMerged FROM LogItems WHERE ItemType = 5").Select(Function(r) CBool(r(0))))

            ' The hours of 2024 all start before now, the lock with no hours ahead.
            WriteSettings(system, logs, New With {.ScheduleAdverts = True, .AdvertsLockHours = 0})
            ' This booking would add plays at hour 8. Because every hour is locked, nothing is
            ' placed and the log keeps the earlier adverts.
            book(2002, 2, 8, 8, 4)
            Assert.Contains("0 adverts in 0 breaks, 0 hours", Run(system, "ScheduleAdverts").Output)
            Assert.Equal(scheduled, Adverts(system))

            ' With scheduling off, the same action merges the ads{yyMMdd}.log files instead. The
            ' day-1 file adds media 2009 at 08:15. The day-2 file holds only a "#" line and adds
            ' nothing.
            WriteSettings(system, logs, New With {.ScheduleAdverts = False})
            File.WriteAllLines(Path.Combine(logs, "ads240301.log"), {"2024-03-01 08:15:00 | Advert | 2009 | 0:00:30 | File Advert"})
            File.WriteAllLines(Path.Combine(logs, "ads240302.log"), {"# none"})
            Assert.Equal(0, Run(system, "ScheduleAdverts").ExitCode)
            ' 2009 comes first because its 08:15 sequence is earlier, and the scheduled adverts
            ' stay in place.
            Assert.Equal("2009@01 08:15:00 " & scheduled, Adverts(system))
        End Using
    End Sub

    <Fact>
    Public Sub PlaysAreSpreadOverTheBreaksOfTheirDaysAndHoursOnceABreak()
        ' Breaks are built from local times and converted to UTC, so the expected string, printed
        ' with ToLocalTime, reads in local hours.
        Dim breakAt = Function(d As Integer, h As Integer, m As Integer) New LogItem With {.ItemType = MyriadItemTypes.AdvertBreak, .ReferenceDateTimeUtc = New Date(2024, 3, d, h, m, 0, DateTimeKind.Local).ToUniversalTime}
        Dim breaks = {breakAt(1, 8, 15), breakAt(1, 8, 45), breakAt(1, 9, 15), breakAt(1, 9, 45), breakAt(1, 10, 15), breakAt(1, 10, 45), breakAt(2, 9, 15)}.ToList
        Dim booking = Function(id As Integer, lastDay As Integer, firstHour As Integer, lastHour As Integer, plays As Integer) New AdvertBooking With {
            .MediaId = id, .FirstDay = #2024-03-01#, .LastDay = New Date(2024, 3, lastDay), .FirstHour = firstHour, .LastHour = lastHour, .PlaysPerDay = plays}
        ' 1: two plays over six breaks; 2: more plays than its hour's breaks; 3: one of its three
        ' plays on day 1 is already in the log (a locked hour), and none on day 2.
        Dim bookings = {booking(1, 1, 0, 23, 2), booking(2, 2, 9, 9, 5), booking(3, 2, 0, 23, 3)}.ToList
        ' Media 3's existing advert is at 07:15 local on day 1, outside every break. It still
        ' counts as one of that day's three plays.
        Dim fixedAdverts = {New LogItem With {.ItemType = MyriadItemTypes.Advert, .MediaId = 3, .ReferenceDateTimeUtc = breaks(0).ReferenceDateTimeUtc.AddHours(-1)}}.ToList

        ' The result is indexed by break, and placed(b) gives the adverts put into break b.
        Dim placed = AdvertScheduler.PlaceBookings(bookings, breaks, fixedAdverts)
        ' Booking 1 has two plays spread over day 1's six breaks, at 08:45 and 10:15. Booking 2
        ' gets one play per hour-9 break on each day even though it books 5. Booking 3 gets two
        ' more on day 1 and one on day 2. An empty break prints nothing after its colon.
        Assert.Equal("01 08:15: | 01 08:45:1,3 | 01 09:15:2 | 01 09:45:2 | 01 10:15:1,3 | 01 10:45: | 02 09:15:2,3",
                     String.Join(" | ", breaks.Select(Function(b) $"{b.ReferenceDateTimeUtc.ToLocalTime:dd HH:mm}:" & String.Join(",", placed(b).Select(Function(p) p.MediaId)))))
    End Sub

End Class
