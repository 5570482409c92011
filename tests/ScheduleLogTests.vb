Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6

''' <summary>
''' ScheduleLog on station 1: an hour template of category slots, songs 101-103 in category 1 and
''' 201-203 in category 2, presets Full (the default, every hour) and EmptyOnly.
''' </summary>
Public Class ScheduleLogTests

    ''' <summary>
    ''' Stores the slots as StationSettings JSON shaped like {"HourTemplate":{"Slots":[...]}}, each
    ''' slot a category number, then adds the six songs.
    ''' </summary>
    Private Shared Sub SetUpStation(system As TestSystem, ParamArray slots As Integer())
        system.Execute("Playout1", "INSERT INTO Settings (StationId, Name, Value) VALUES (1, 'StationSettings', @value)",
                       "@value", Newtonsoft.Json.JsonConvert.SerializeObject(New With {.HourTemplate = New With {.Slots = slots}}))
        ' Each song lasts its id in seconds (LengthMs = id * 1000, so 101 runs 101000 ms), and
        ' integer division gives its category (203 \ 100 = 2).
        For Each id In {101, 102, 103, 201, 202, 203}
            system.Execute("Playout1", "INSERT INTO Media (MediaId, ItemType, Title, LengthMs, AddedDateUtc, EditedDateUtc, ContentExists) VALUES (@id, 1, @title, @length, @date, @date, 1); " &
                           "INSERT INTO ItemAttributes (MediaId, AttributesStationId, AttributeType, Value) VALUES (@id, 1, 1, @category)",
                           "@id", id, "@title", $"Song {id}", "@length", id * 1000, "@date", #2024-01-01#, "@category", id \ 100)
        Next
    End Sub

    Private Shared Sub AddPresets(system As TestSystem)
        system.Execute("Playout1", "INSERT INTO SchedulePresets (StationId, PresetName, IsDefault, EmptyHoursOnly) VALUES (1, 'Full', 1, 0), (1, 'EmptyOnly', 0, 1)")
    End Sub

    ''' <summary>
    ''' The log sequence where the given day and local hour starts, taken after conversion to UTC;
    ''' AddHour adds item offsets to it.
    ''' </summary>
    Private Shared Function Sequence(day As Integer, hour As Integer) As Long
        Return MyriadLog.GetSequenceWithHourStartIndex(New Date(2024, 3, day, hour, 0, 0, DateTimeKind.Local).ToUniversalTime)
    End Function

    ''' <summary>Puts an hour of the given songs in the log.</summary>
    Private Shared Sub AddHour(system As TestSystem, day As Integer, hour As Integer, ParamArray mediaIds As Integer())
        ' Offset 0 is an extra item with media id 0 that opens the hour, and the songs follow:
        ' AddHour(system, 1, 8, 102, 101) writes s, s+1 (102), s+2 (101).
        For Each item In {0}.Concat(mediaIds).Select(Function(m, i) (m, i))
            system.Execute("Playout1", "INSERT INTO LogItems (StationId, ItemSequence, ItemType, MediaId, ReferenceDateTimeUtc) VALUES (1, @sequence, @type, @id, @date)",
                           "@sequence", Sequence(day, hour) + item.i, "@type", If(item.i = 0, 5, 1), "@id", item.m, "@date", #2024-03-01#)
        Next
    End Sub

    Private Shared Function Run(system As TestSystem, ParamArray args As String()) As ProgramRunner.RunResult
        ' The range covers hours 10, 11 and 12 of day 1, so hour 8 lies before it; extra arguments
        ' such as /PresetName come after these.
        Return system.Run({"/action=ScheduleLog", "/StartDate=2024-03-01T10:00", "/EndDate=2024-03-01T12:59:59", "/StationId=1", "/silent"}.Concat(args).ToArray)
    End Function

    ''' <summary>The media ids of the log's items other than hour starts, in order, hours separated by "|".</summary>
    Private Shared Function Log(system As TestSystem) As String
        ' Trimming drops the separator before the first hour, so "| 101 201 | 103" becomes "101
        ' 201 | 103".
        Return String.Join(" ", system.Query("Playout1", "SELECT ItemType, MediaId FROM LogItems ORDER BY ItemSequence").Select(Function(r) If(CInt(r(0)) = MyriadItemTypes.HourStart, "|", CStr(r(1))))).Trim("|"c, " "c)
    End Function

    <Fact>
    Public Sub ScheduleLogFillsTheHoursRotatingThroughTheSongsOfEachSlotsCategory()
        Using system As New TestSystem()
            SetUpStation(system, 1, 2, 1, 2)
            AddPresets(system)
            Dim result = Run(system)
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Preset Full: all hours", result.Output)
            Assert.Contains("3 hours scheduled, 0 kept", result.Output)
            ' Across all three hours, category 1 cycles 101, 102, 103, 101… and category 2 cycles
            ' 201, 202, 203, 201….
            Assert.Equal("101 201 102 202 | 103 203 101 201 | 102 202 103 203", Log(system))
            ' Each item starts when the one before it ends.
            Dim times = system.Query("Playout1", "SELECT ReferenceDateTimeUtc, Title FROM LogItems WHERE ItemSequence BETWEEN @first AND @last ORDER BY ItemSequence", "@first", Sequence(1, 10), "@last", Sequence(1, 10) + 2)
            ' The hour start and 101 share the hour's time, and 201 follows 101 seconds later,
            ' which is the length of song 101.
            Assert.Equal({0.0, 0, 101}, times.Select(Function(r) (CDate(r(0)) - CDate(times(0)(0))).TotalSeconds))
            Assert.Equal("Song 201", times(2)(1))
        End Using
    End Sub

    <Fact>
    Public Sub APresetForEmptyHoursKeepsFilledOnesAndAnUnknownPresetFallsBackToTheDefault()
        Using system As New TestSystem()
            SetUpStation(system, 1, 2, 1, 2)
            AddPresets(system)
            ' Only hour 11 holds a song, so EmptyOnly schedules hours 10 and 12.
            AddHour(system, 1, 11, 102)
            Dim result = Run(system, "/PresetName=EmptyOnly")
            Assert.Contains("Preset EmptyOnly: empty hours only", result.Output)
            Assert.Contains("2 hours scheduled, 1 kept", result.Output)
            ' The kept hour's song counts as in the range, so it comes last in its category.
            Assert.Equal("101 201 103 202 | 102 | 101 203 103 201", Log(system))

            ' An unknown name gets the default Full, which also replaces the kept hour; the result
            ' matches a fresh run's, so replaced items don't steer the rotation.
            result = Run(system, "/PresetName=Unknown")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("No preset Unknown", result.Output)
            Assert.Contains("3 hours scheduled, 0 kept", result.Output)
            Assert.Equal("101 201 102 202 | 103 203 101 201 | 102 202 103 203", Log(system))
        End Using
    End Sub

    <Fact>
    Public Sub SongsNeverScheduledComeFirstThenTheLeastRecentAndEmptyCategoriesAreSkipped()
        Using system As New TestSystem()
            Assert.Contains("Station 1 has no hour template", Run(system).Output)
            ' Categories 3 and 4 have no songs, so each hour gets only its category-1 slot.
            SetUpStation(system, 3, 1, 4)
            ' 102 was scheduled before 101; 103 never.
            AddHour(system, 1, 8, 102, 101)
            AddHour(system, 1, 11, 201)
            ' No preset: only empty hours.
            Dim result = Run(system)
            ' Kept hour 11 has 201; hour 10 takes 103, never scheduled, and hour 12 takes 102,
            ' which came before 101 in hour 8.
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("2 hours scheduled, 1 kept", result.Output)
            Assert.Equal("102 101 | 103 | 201 | 102", Log(system))

            ' Category 5 is the only slot and has no songs, so the run fails.
            system.Execute("Playout1", "UPDATE Settings SET Value = @value", "@value", "{""HourTemplate"":{""Slots"":[5]}}")
            result = Run(system)
            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("No songs in the hour template's categories", result.Output)
        End Using
    End Sub

End Class
