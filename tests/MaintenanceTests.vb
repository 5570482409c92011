Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6

''' <summary>RunHousekeeping, DatabaseMaintenance and the maintenance thresholds.</summary>
Public Class MaintenanceTests

    Private Shared Sub AddHour(system As TestSystem, stationId As Integer, daysAgo As Integer)
        ' The hour is placed a given number of days back from now, as one hour start row, type 5,
        ' with its own sequence.
        Dim hour As Date = Date.UtcNow.AddDays(-daysAgo)
        system.Execute("Playout1", "INSERT INTO LogItems (StationId, ItemSequence, ItemType, ReferenceDateTimeUtc) VALUES (@station, @sequence, 5, @hour)",
                       "@station", stationId, "@sequence", MyriadLog.GetSequenceWithHourStartIndex(hour), "@hour", hour)
    End Sub

    Private Shared Sub AddHistory(system As TestSystem, stationId As Integer, daysAgo As Integer)
        ' The description 'old' sets these rows apart from the History rows the program writes
        ' itself, such as the maintenance entry under station -1.
        system.Execute("Playout1", "INSERT INTO History (EventDateUtc, StationId, EventTypeId, EventGroupId, Description, Status, LocationId) VALUES (@date, @station, 1, 1, 'old', 1, 1)",
                       "@date", Date.UtcNow.AddDays(-daysAgo), "@station", stationId)
    End Sub

    ''' <summary>The stations of the log's hours / of the old history rows.</summary>
    Private Shared Function Remaining(system As TestSystem) As String
        ' This gives the stations of the log rows, then " / ", then the stations of the old
        ' history rows. For example, "1 1 2 / 1 2" means station 1 has two hours and station 2 has
        ' one.
        Return String.Join(" ", system.Query("Playout1", "SELECT StationId FROM LogItems ORDER BY StationId").Select(Function(r) r(0))) & " / " &
            String.Join(" ", system.Query("Playout1", "SELECT StationId FROM History WHERE Description = 'old' ORDER BY StationId").Select(Function(r) r(0)))
    End Function

    ''' <summary>600 items with random external references: their index's pages end up out of order.</summary>
    Private Shared Sub FragmentMediaIndex(system As TestSystem)
        ' Each of six batches inserts 100 rows in one statement, with ids from 1 to 600. Each row
        ' has its own @r parameter, and @now is shared across the batch.
        For batch As Integer = 0 To 5
            Dim rows = Enumerable.Range(batch * 100, 100)
            system.Execute("Playout1", "INSERT INTO Media (MediaId, ItemType, Title, ExternalReference, LengthMs, AddedDateUtc, EditedDateUtc, ContentExists) VALUES " &
                           String.Join(", ", rows.Select(Function(i) $"({i + 1}, 1, 'T', @r{i}, 1000, @now, @now, 0)")),
                           rows.SelectMany(Function(i) New Object() {$"@r{i}", Guid.NewGuid.ToString}).Concat({"@now", Date.UtcNow}).ToArray)
        Next
    End Sub

    <Fact>
    Public Sub RunHousekeepingLeavesOnlyWhatTheRetentionKeepsForTheStationsAsked()
        Using system As New TestSystem()
            system.Execute("Playout1", "INSERT INTO Stations (StationId, StationName) VALUES (2, 'Station 2')")
            ' Station 2 keeps 10 days of log. Its HistoryDaysToKeep of 0 keeps its history for
            ' ever.
            system.Execute("Playout1", "INSERT INTO Settings (StationId, Name, Value) VALUES (2, 'StationSettings', @value)", "@value", "{""Housekeeping"":{""LogDaysToKeep"":10,""HistoryDaysToKeep"":0}}")
            For Each station As Integer In {1, 2}
                AddHour(system, station, 0)
                ' Each station gets an hour from now, an hour 30 days back and a history row 400
                ' days back.
                AddHour(system, station, 30)
                AddHistory(system, station, 400)
            Next
            ' Station -1 stands for the database's own history.
            AddHistory(system, -1, 400)
            system.Execute("PlayoutSecurity", "INSERT INTO Events (EventDateUtc, EventTypeId, EventGroupId, Description, Status, IsSystemEvent) VALUES (@date, 1, 1, 'old', 1, 0)", "@date", Date.UtcNow.AddDays(-100))

            ' Station 2 keeps 10 days of log and its history for ever; the database's own history goes by the default.
            Dim result = system.Run("/action=RunHousekeeping", "/StationId=2", "/silent")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Playout database housekeeping result: True", result.Output)
            Assert.Contains("Security database housekeeping result: Success", result.Output)
            ' Station 1 was not asked for, so it keeps both hours. Station 2 loses its 30-day
            ' hour. Only the station -1 history row is removed.
            Assert.Equal("1 1 2 / 1 2", Remaining(system))
            Assert.Empty(system.Query("PlayoutSecurity", "SELECT 1 FROM Events WHERE Description = 'old'"))

            ' All enabled stations: station 1 keeps the default 90 days of log and 365 of history.
            AddHour(system, 1, 100)
            ' Station 1 loses its 100-day hour, which is over the default 90 days, and its 400-day
            ' history row, which is over 365. Its 30-day hour stays.
            Assert.Equal(0, system.Run("/action=RunHousekeeping", "/silent").ExitCode)
            Assert.Equal("1 1 2 / 2", Remaining(system))

            ' An unknown station makes the playout housekeeping report False.
            Assert.Contains("Playout database housekeeping result: False", system.Run("/action=RunHousekeeping", "/StationId=7", "/silent").Output)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseMaintenanceMaintainsEachDatabaseAndCreatesTheMasterKeyOnce()
        Using system As New TestSystem()
            FragmentMediaIndex(system)
            Const KeyCount As String = "SELECT COUNT(*) FROM sys.symmetric_keys WHERE name = '##MS_DatabaseMasterKey##'"
            ' The database starts out without a master key.
            Assert.Equal(0, CInt(system.Query("Playout1", KeyCount)(0)(0)))

            ' /MinPageCount=1 lets the small fragmented index reach the page threshold.
            Dim result = system.Run("/action=DatabaseMaintenance", "/CheckMasterKey", "/MinPageCount=1", "/silent")
            Assert.Equal(0, result.ExitCode)
            ' At least one index is maintained, and IX_Media_ExternalReference is either rebuilt
            ' or reorganised, with its page count.
            Assert.Matches("Playout database maintenance result: Indexes of 1\+ pages: \d+ checked, [1-9]\d* maintained: .*Media\.IX_Media_ExternalReference (rebuilt|reorganised) \(\d+ pages", result.Output)
            Assert.Contains("Security database maintenance result: Indexes of 1+ pages:", result.Output)
            ' The security database's result is also written into the playout History under
            ' station -1.
            Assert.Single(system.Query("Playout1", "SELECT 1 FROM History WHERE StationId = -1 AND Description LIKE 'Security database: Indexes of 1+ pages%'"))
            Assert.Contains("The database master key is present", result.Output)
            Assert.Equal(1, CInt(system.Query("Playout1", KeyCount)(0)(0)))

            ' The second run finds the key already there and creates nothing. Without
            ' /MinPageCount the default threshold of 1000 pages holds, which these test indexes do
            ' not reach.
            result = system.Run("/action=DatabaseMaintenance", "/CheckMasterKey", "/silent")
            Assert.Contains("The database master key is present", result.Output)
            Assert.DoesNotContain("failed", result.Output)
            Assert.Contains("Playout database maintenance result: Indexes of 1000+ pages: 0 checked, 0 maintained", result.Output)
        End Using
    End Sub

    <Fact>
    Public Sub PagesAndFragmentationDecideRebuildReorganiseOrNothing()
        Using system As New TestSystem()
            FragmentMediaIndex(system)
            Using connection As New SqlConnection(New SqlConnectionStringBuilder(system.ConnectionString) With {.InitialCatalog = "Playout1"}.ConnectionString)
                connection.Open()
                ' The arguments are the minimum page count, the rebuild fragmentation percentage
                ' and the reorganise percentage. Nothing stands for each one's default.
                Dim maintain = Function(pages As Integer?, rebuild As Integer?, reorganise As Integer?) DbCoreShared.RunDatabaseMaintenanceOnConnectionAsync(connection, pages, rebuild, reorganise).GetAwaiter.GetResult.Result

                ' A threshold of 101% can never be reached, so every index is checked and none is
                ' maintained.
                Assert.Matches("^Indexes of 2\+ pages: \d+ checked, 0 maintained$", maintain(2, 101, 101))
                ' Lowering only the reorganise threshold to 1% makes the fragmented index
                ' reorganised.
                Assert.Matches("IX_Media_ExternalReference reorganised \(\d+ pages, [1-9][\d.]*% fragmented\)", maintain(2, 101, 1))
                ' Rebuilding wins when both thresholds are met.
                Assert.Contains("IX_Media_ExternalReference rebuilt", maintain(2, 0, 0))
                Assert.Equal("Indexes of 100000+ pages: 0 checked, 0 maintained", maintain(100000, 0, 0))
                ' Passing Nothing everywhere gives the 1000-page default, the same as a program
                ' run without /MinPageCount.
                Assert.Equal("Indexes of 1000+ pages: 0 checked, 0 maintained", maintain(Nothing, Nothing, Nothing))
            End Using
        End Using
    End Sub

End Class
