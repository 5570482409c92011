''' <summary>
''' ImportMediaInfoFromAutoTrack: media items updated from an older database's Songs and Links.
''' </summary>
Public Class ImportInfoTests

    ''' <summary>
    ''' A playout database with items 1 to 3 and an older database, AutoTrack1, with no rows.
    ''' </summary>
    Private Shared Function NewSystem() As TestSystem
        ' Every item gets the title "Old {id}", the artist "Old Artist" and 1 January 2020 as its
        ' added and edited dates, so any later change made by the import shows in the Title and
        ' Artist columns.
        Dim system As New TestSystem()
        For id As Integer = 1 To 3
            system.Execute("Playout1", "INSERT INTO Media (MediaId, ItemType, Title, Artist, LengthMs, AddedDateUtc, EditedDateUtc, ContentExists) VALUES (@id, 1, @title, 'Old Artist', 1000, @date, @date, 1)",
                           "@id", id, "@title", $"Old {id}", "@date", New Date(2020, 1, 1))
        Next
        ' The database is built from the AutoTrackDatabase.sql script. Each test then adds only
        ' the Songs and Links rows it needs through AddRow.
        system.CreateDatabase("AutoTrack1", "AutoTrackDatabase.sql")
        Return system
    End Function

    Private Shared Sub AddRow(system As TestSystem, table As String, ParamArray columns As Object())
        Dim names As String() = Enumerable.Range(0, columns.Length \ 2).Select(Function(i) CStr(columns(2 * i))).ToArray
        ' Each name at an even index becomes its "@" parameter, and each value at an odd index
        ' follows it. The shared @date is appended last, so every row starts out last edited on 1
        ' January 2020.
        system.Execute("AutoTrack1", $"INSERT INTO {table} ({String.Join(", ", names)}, LastEditedDate, OriginallyAddedDate) VALUES (@{String.Join(", @", names)}, @date, @date)",
                       columns.Select(Function(c, i) If(i Mod 2 = 0, "@" & CStr(c), c)).Concat({"@date", New Date(2020, 1, 1)}).ToArray)
    End Sub

    Private Shared Function Import(system As TestSystem, ParamArray args As String()) As ProgramRunner.RunResult
        ' The action, the Song item type and /silent always come first, followed by the test's own
        ' database and information switches.
        Return system.Run({"/action=ImportMediaInfoFromAutoTrack", "/ItemType=Song", "/silent"}.Concat(args).ToArray)
    End Function

    Private Shared Function Titles(system As TestSystem) As String()
        ' Titles are ordered by MediaId, so the array lines up with items 1, 2 and 3.
        Return system.Query("Playout1", "SELECT Title FROM Media ORDER BY MediaId").Select(Function(r) CStr(r(0))).ToArray
    End Function

    <Fact>
    Public Sub TitlingUpdatesTheItemsThatExistAndAGroupOnlyThoseEditedSinceItsLastRun()
        Using system As TestSystem = NewSystem()
            ' The reference "00001" carries leading zeros, yet it still reaches item 1. That
            ' item's title stays "Old 1", but its artist becomes "Band", so it counts as updated.
            AddRow(system, "Songs", "HDReference", "00001", "Title", "Old 1", "Artists", "Band")
            AddRow(system, "Songs", "HDReference", "2", "Title", "New Title", "Artists", "Band")
            ' No media item 500 exists, so this row adds nothing to the count. Item 3 has no row
            ' at all and keeps its title.
            AddRow(system, "Songs", "HDReference", "500", "Title", "No Item", "Artists", "Band")
            Dim result = Import(system, "/Database4=AutoTrack1", "/ImportInformation=Titling")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Updated 2 items", result.Output)
            Assert.Equal({"Old 1", "New Title", "Old 3"}, Titles(system))
            Assert.Equal(2, system.Query("Playout1", "SELECT MediaId FROM Media WHERE Artist = 'Band'").Count)

            ' The first run under the group "Nightly" imports nothing, even though both rows
            ' exist. Its run time then bounds what the next run under the same group takes.
            Assert.Contains("nothing will be imported", Import(system, "/Database4=AutoTrack1", "/ImportInformation=Titling", "/lastModifiedAfterGroup=Nightly").Output)
            ' The edit time is set one minute ahead of now, so it falls after the earlier group
            ' run. It is the only row that the next grouped run picks up.
            system.Execute("AutoTrack1", "UPDATE Songs SET Title = 'Edited', LastEditedDate = @now WHERE HDReference = '00001'", "@now", Date.Now.AddMinutes(1))
            Assert.Contains("Updated 1 items", Import(system, "/Database4=AutoTrack1", "/ImportInformation=Titling", "/lastModifiedAfterGroup=Nightly").Output)
            Assert.Equal({"Edited", "New Title", "Old 3"}, Titles(system))
        End Using
    End Sub

    <Fact>
    Public Sub EachFlagCopiesItsOwnFieldsAndAttributesGoToTheStation()
        Using system As TestSystem = NewSystem()
            ' Station 2 takes its attributes from station 1, so the characteristics and categories
            ' imported for station 2 are expected under AttributesStationId 1.
            system.Execute("Playout1", "INSERT INTO Stations (StationId, StationName, AttributesStationId) VALUES (2, 'Station 2', 1)")
            ' Item 1 starts with one attribute row holding the value 9. It is gone once the
            ' characteristics "2,5" are imported later.
            system.Execute("Playout1", "INSERT INTO ItemAttributes VALUES (1, 1, 5, 9)")
            ' The Songs row for item 1 has a blank Title and a blank CRComposer, a category of 3
            ' and a local start date. The second import shows how each of these is handled.
            AddRow(system, "Songs", "HDReference", "1", "Title", "", "Album", "Album 1", "Category", 3, "Characteristics", "2,5", "Year", 1984,
                   "StartDate", New Date(2024, 5, 1, 10, 0, 0, DateTimeKind.Local), "CRISRC", "GB-ABC", "CRComposer", "")
            AddRow(system, "Links", "HDReference", "2", "Title", "Jingle", "Album", "Links", "Category", 7)
            ' With /ItemType=Link only the Links table is read, so only item 2 is updated. It gets
            ' item type 2 and an attribute row of type 1 with the value 7, taken from the row's
            ' category.
            Dim result = system.Run("/action=ImportMediaInfoFromAutoTrack", "/ItemType=Link", "/silent", "/Database4=AutoTrack1", "/StationId=2", "/ImportInformation=Titling,Category")
            Assert.Contains("Updated 1 items", result.Output)
            ' Categories come with the item type of their table; the album was not asked for.
            Assert.Equal({2, "Jingle", ""}, system.Query("Playout1", "SELECT ItemType, Title, Album FROM Media WHERE MediaId = 2").Single)

            Assert.Contains("Updated 1 items", Import(system, "/Database4=AutoTrack1", "/StationId=2", "/ImportInformation=Titling,Album,Characteristics,Year,RunDates,Copyright").Output)
            ' A blank title is not copied; a blank copyright field is left out.
            Assert.Equal({"Old 1", "", "Album 1", 1984, New Date(2024, 5, 1, 10, 0, 0, DateTimeKind.Local).ToUniversalTime, "{""ISRC"":""GB-ABC""}"},
                         system.Query("Playout1", "SELECT Title, Artist, Album, Year, RunStartDateUtc, Copyright FROM Media WHERE MediaId = 1").Single)
            ' The characteristics replace the item's; its category was not asked for.
            Assert.Equal({"1 5 2", "1 5 5", "2 1 7"}, system.Query("Playout1", "SELECT MediaId, AttributeType, Value FROM ItemAttributes WHERE AttributesStationId = 1 ORDER BY MediaId, AttributeType, Value").
                         Select(Function(r) String.Join(" ", r)))
        End Using
    End Sub

    <Fact>
    Public Sub AMissingDatabaseOrFlagsOrAnotherKindOfDatabasePrintTheirMessage()
        Using system As TestSystem = NewSystem()
            ' Without /ImportInformation the run exits with -1 and prints every accepted flag
            ' name, ending with All.
            Dim result = Import(system, "/Database4=AutoTrack1")
            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("/ImportInformation=Titling,IsSweeper,Category,Type,Gender,Era,Characteristics,Album,Copyright,HourRestrictions,RunDates,Year,All", result.Output)
            Assert.Contains("Must specify the AutoTrack database", Import(system, "/ImportInformation=Titling").Output)
            ' The playout database given as the AutoTrack database is rejected as not being one.
            Assert.Contains("not a valid AutoTrack database", Import(system, "/Database4=Playout1", "/ImportInformation=Titling").Output)
            ' None of the three failed runs touched the titles.
            Assert.Equal({"Old 1", "Old 2", "Old 3"}, Titles(system))
        End Using
    End Sub

End Class
