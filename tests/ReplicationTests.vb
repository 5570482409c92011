Imports GaldeLio.Directory6

''' <summary>
''' ReplicateWithRemote between Playout1 (local) and Playout2 (the remote, with its own profile and
''' security database), by address through stubs/ResServer and by a stored connection by profile.
''' </summary>
Public Class ReplicationTests

    ''' <summary>
    ''' Computed once when the class loads and shared by every test, so edited times written to both
    ''' databases can compare equal.
    ''' </summary>
    Private Shared ReadOnly HourAgo As Date = Date.UtcNow.AddHours(-1)

    ''' <summary>
    ''' The remote system: Profile2 (security database PlayoutSecurity2, users sync, with sync
    ''' rights, and guest, without) and Playout2; the local database stores replication information.
    ''' </summary>
    Private Shared Function NewSystem() As TestSystem
        ' One test system holding both databases: Playout1 as the local side and Playout2 as the
        ' remote.
        Dim system As New TestSystem("Playout1", "Playout2")
        system.CreateDatabase("PlayoutSecurity2", "SecurityDatabase.sql")
        ' The profile uses the same connection string, with a custom directory name pointing at
        ' the PlayoutSecurity2 database.
        system.WriteProfile("Profile2", New With {.FileLocations = New With {.SqlConnectionSettings = New With {.ConnectionString = system.ConnectionString}, .UseCustomDirectoryName = True, .CustomDirectoryName = "PlayoutSecurity2"}})
        For Each user In {("sync", True), ("guest", False)}
            ' Each password is the user name followed by pw (syncpw, guestpw), stored as the hash
            ' from HashPassword. The same flag sets both read and write rights.
            system.Execute("PlayoutSecurity2", "INSERT INTO Users (Username, Password, CanSyncRead, CanSyncWrite) VALUES (@name, @password, @can, @can)", "@name", user.Item1, "@password", DirectoryDatabase.HashPassword(user.Item1 & "pw"), "@can", user.Item2)
        Next
        ' Enables storing replication information and connecting to a remote.
        ' RefusalsExitWithTheirMessage empties this value to get the "not configured" refusal.
        system.Execute("Playout1", "INSERT INTO Settings (StationId, Name, Value) VALUES (0, 'Remote', '{""StoreReplicationInformation"":true,""ConnectToRemotePlayout"":true}')")
        Return system
    End Function

    ''' <summary>Starts the remote's REST service and returns it with its port.</summary>
    Private Shared Function StartServer(system As TestSystem, ByRef port As Integer) As Process
        ' A free port is found first and returned through the ByRef parameter along with the
        ' process.
        port = TestSystem.FreePort()
        ' The server runs against Profile2 and Playout2 under the test's home. Each caller stops
        ' it in a Finally block.
        Return TestSystem.StartStandIn("ResServer", $"--port {port} --profile Profile2 --database Playout2", system.Home)
    End Function

    ''' <summary>An item (a real tone, as transport files are read with ffprobe) in category 'category' of station 1.</summary>
    Private Shared Sub AddItem(system As TestSystem, database As String, mediaId As Integer, title As String, edited As Date, Optional category As Integer = 1)
        ' Each database has its own media folder, named after the database.
        Dim folder As String = Path.Combine(system.Home, ".local", "share", "GaldeLio", "Media", database)
        Directory.CreateDirectory(folder)
        Dim location As String = Path.Combine(folder, $"{mediaId:00000}.wav")
        ' The tone is made once per home and then copied for every item.
        If Not File.Exists(Path.Combine(system.Home, "tone.wav")) Then MediaItemTests.MakeAudio(system, "tone.wav", 1, "Tone", "")
        File.Copy(Path.Combine(system.Home, "tone.wav"), location)
        ' One Media row plus one attribute row for station 1, attribute type 1, with the category
        ' as its value.
        system.Execute(database, "INSERT INTO Media (MediaId, ItemType, Title, MediaLocation, LengthMs, AddedDateUtc, EditedDateUtc, ContentExists) VALUES (@id, 1, @title, @location, 1000, @edited, @edited, 1); " &
                       "INSERT INTO ItemAttributes (MediaId, AttributesStationId, AttributeType, Value) VALUES (@id, 1, 1, @category)", "@id", mediaId, "@title", title, "@location", location, "@edited", edited, "@category", category)
    End Sub

    Private Shared Function Titles(system As TestSystem, database As String) As String
        ' Each item appears as id, title and category, joined by commas, for example "1000 Local
        ' 5".
        Return String.Join(",", system.Query(database, "SELECT m.MediaId, Title, Value FROM Media m JOIN ItemAttributes a ON a.MediaId = m.MediaId ORDER BY m.MediaId").Select(Function(r) $"{r(0)} {r(1)} {r(2)}"))
    End Function

    ''' <summary>A log hour of station 1 (hour start, a song and a break at :40), written at 'edited'.</summary>
    Private Shared Sub AddHour(system As TestSystem, database As String, title As String, edited As Date)
        ' A fixed hour, so the replication date range in the tests covers it.
        Dim hour As New Date(2024, 3, 1, 10, 0, 0, DateTimeKind.Utc)
        ' Each tuple is an index, an item type and a title: type 5 starts the hour, a song of type
        ' 1 follows at :20, and a break of type 6 is at :40. The index is added to the sequence
        ' base and sets the minute as index times 20.
        For Each item In {(0, 5, ""), (1, 1, title), (2, 6, "")}
            system.Execute(database, "INSERT INTO LogItems (StationId, ItemSequence, ItemType, Title, ReferenceDateTimeUtc, EditedDateUtc) VALUES (1, @sequence, @type, @title, @time, @edited)",
                           "@sequence", 20240301100000 + item.Item1, "@type", item.Item2, "@title", item.Item3, "@time", hour.AddMinutes(item.Item1 * 20), "@edited", edited)
        Next
    End Sub

    Private Shared Function Log(system As TestSystem, database As String) As String
        ' Each log item is its type followed by its title, so items without a title show only the
        ' type, as in "5,1Remote song,6".
        Return String.Join(",", system.Query(database, "SELECT ItemType, Title FROM LogItems ORDER BY ItemSequence").Select(Function(r) $"{r(0)}{r(1)}"))
    End Function

    Private Shared Function Replicate(system As TestSystem, port As Integer, actions As String, ParamArray more As String()) As ProgramRunner.RunResult
        ' Connects by address with the sync user. Extra options are appended after /silent.
        Return system.Run({"/action=ReplicateWithRemote", "/Database=Playout1", "/StationId=1", $"/RemoteAddress=127.0.0.1:{port}", "/Username=sync", "/Password=syncpw", $"/ReplicationActions={actions}", "/silent"}.Concat(more).ToArray)
    End Function

    <Fact>
    Public Sub ByAddressMediaAndCategoriesCrossThenOnlyChangesThenLogHours()
        Using system = NewSystem()
            ' StartServer fills in port through ByRef before it is used to build the address.
            Dim port As Integer, server = StartServer(system, port)
            Try
                AddItem(system, "Playout1", 1000, "Local", HourAgo, 5)
                AddItem(system, "Playout2", 2000, "Remote", HourAgo, 7)
                Dim result = Replicate(system, port, "AllMedia,Libraries")
                Assert.Equal(0, result.ExitCode)
                ' Local's item 1000 is sent and Remote's 2000 received, and the attributes of both
                ' are written.
                Assert.Contains("Media: 1 items sent, 1 received; attributes of 2 items written", result.Output)
                Assert.Equal("1000 Local 5,2000 Remote 7", Titles(system, "Playout1"))
                Assert.Equal(Titles(system, "Playout1"), Titles(system, "Playout2"))
                Assert.True(File.Exists(Path.Combine(system.Home, ".local", "share", "GaldeLio", "Media", "Playout1", "02000.wav")))
                ' The replication log is written under the profile's Logs folder beside the
                ' profiles folder, and there must be exactly one such file.
                Dim logFile = Directory.GetFiles(Path.Combine(system.ProfilesFolder, "..", "Logs", "Profile1", "Replication")).Single
                Assert.Contains("Received media item 2000 Remote", File.ReadAllText(logFile))

                ' Setting the edited time to now marks item 1000 as changed since the last
                ' replication.
                system.Execute("Playout1", "UPDATE Media SET Title = 'Edited', EditedDateUtc = @now WHERE MediaId = 1000", "@now", Date.UtcNow)
                result = Replicate(system, port, "ChangedMedia,Libraries")
                ' Only the edited item is sent, and nothing new comes back.
                Assert.Contains("Media: 1 items sent, 0 received", result.Output)
                Assert.Equal("1000 Edited 5,2000 Remote 7", Titles(system, "Playout2"))

                AddHour(system, "Playout2", "Remote song", HourAgo)
                ' The date range covers the added hour.
                result = Replicate(system, port, "Scheduling", "/startdate=2024-03-01", "/enddate=2024-03-01T23:59:59")
                Assert.Contains("Log: 0 hours sent, 1 received", result.Output)
                ' The remote's hour is copied into the local log.
                Assert.Equal("5,1Remote song,6", Log(system, "Playout1"))
            Finally
                TestSystem.StopStandIn(server)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ByAStoredConnectionThroughTheRemotesProfile()
        Using system = NewSystem()
            ' A stored connection by profile. The run below passes no address or user, so the
            ' connection comes from this row.
            system.Execute("Playout1", "INSERT INTO Connections (ConnectionType, ConnectionNumber, Settings) VALUES (1, 1, '{""ConnectByProfile"":true,""ProfileName"":""Profile2"",""DatabaseName"":""Playout2""}')")
            AddItem(system, "Playout2", 2000, "Remote", HourAgo)
            Dim result = system.Run("/action=ReplicateWithRemote", "/Database=Playout1", "/StationId=1", "/ReplicationActions=AllMedia,Libraries", "/silent")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Connecting to the remote database via Profile2/Playout2", result.Output)
            ' The remote item carries AddItem's default category of 1.
            Assert.Equal("2000 Remote 1", Titles(system, "Playout1"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusalsExitWithTheirMessage()
        Using system = NewSystem()
            Dim port As Integer, server = StartServer(system, port)
            Try
                Dim address = $"/RemoteAddress=127.0.0.1:{port}"
                ' Station 2 is added without any reference, for the last refusal case.
                system.Execute("Playout1", "INSERT INTO Stations (StationId, StationName) VALUES (2, 'No reference')")
                ' The cases are: no actions, an unknown action, both forced directions, no address
                ' and no stored connection, a wrong password, a user without sync rights, and a
                ' station without a reference.
                For Each refusal In {({"/Username=sync", "/Password=syncpw", address}, "must specify the replication actions"),
                                     ({"/ReplicationActions=Everything", address}, "must specify the replication actions"),
                                     ({"/ReplicationActions=AllMedia,ForceUpload,ForceDownload", address}, "ForceUpload and ForceDownload"),
                                     ({"/ReplicationActions=AllMedia"}, "No remote system to replicate with"),
                                     ({"/ReplicationActions=AllMedia", address, "/Username=sync", "/Password=wrong"}, "Login failed"),
                                     ({"/ReplicationActions=AllMedia", address, "/Username=guest", "/Password=guestpw"}, "no permission to synchronise"),
                                     ({"/ReplicationActions=AllMedia", address, "/Username=sync", "/Password=syncpw", "/StationId=2"}, "has no station reference")}
                    Dim result = system.Run({"/action=ReplicateWithRemote"}.Concat(refusal.Item1).Concat({"/Database=Playout1", "/StationId=1", "/silent"}).ToArray)
                    Assert.Equal(-1, result.ExitCode)
                    Assert.Contains(refusal.Item2, result.Output)
                Next
                ' Empties the Remote settings, turning replication support off for the local
                ' database.
                system.Execute("Playout1", "UPDATE Settings SET Value = '{}' WHERE Name = 'Remote'")
                Dim off = Replicate(system, port, "AllMedia")
                Assert.Equal(-1, off.ExitCode)
                Assert.Contains("local database is not configured to support synchronisation", off.Output)
            Finally
                TestSystem.StopStandIn(server)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheNewerSideWinsUnlessADirectionIsForcedAndAdvertsGoIntoTheBreaks()
        Using system = NewSystem()
            Dim port As Integer, server = StartServer(system, port)
            Try
                ' Item 1000 is newer locally.
                AddItem(system, "Playout1", 1000, "Local newer", HourAgo)
                AddItem(system, "Playout2", 1000, "Remote older", HourAgo.AddMinutes(-5))
                ' Item 1001 is newer on the remote.
                AddItem(system, "Playout1", 1001, "Local older", HourAgo.AddMinutes(-5))
                AddItem(system, "Playout2", 1001, "Remote newer", HourAgo)
                ' Item 1002 has the same edited time on both sides, so neither side sends it.
                AddItem(system, "Playout1", 1002, "Same", HourAgo)
                AddItem(system, "Playout2", 1002, "Same", HourAgo)
                ' Item 1000 is sent and item 1001 received; item 1002 does not move.
                Assert.Contains("Media: 1 items sent, 1 received", Replicate(system, port, "AllMedia").Output)
                Assert.Equal("1000 Local newer 1,1001 Remote newer 1,1002 Same 1", Titles(system, "Playout2"))
                Assert.Equal(Titles(system, "Playout2"), Titles(system, "Playout1"))
                ' Forcing upload sends all three items whatever their edited times.
                Assert.Contains("Media: 3 items sent, 0 received", Replicate(system, port, "AllMedia,ForceUpload").Output)

                ' The remote's hour is newer: its advert goes into the local break, the local song stays.
                AddHour(system, "Playout1", "Local song", HourAgo.AddMinutes(-5))
                ' The remote's hour is five minutes newer than the local one.
                AddHour(system, "Playout2", "Remote song", HourAgo)
                ' An advert of type 3 at :40, in the break, with a sequence one past the break's.
                system.Execute("Playout2", "INSERT INTO LogItems (StationId, ItemSequence, ItemType, Title, ReferenceDateTimeUtc, EditedDateUtc) VALUES (1, 20240301100003, 3, 'Advert', '2024-03-01 10:40:00', @edited)", "@edited", HourAgo)
                Assert.Contains("Log: 0 hours sent, 1 received", Replicate(system, port, "Adverts", "/startdate=2024-03-01", "/enddate=2024-03-01T23:59:59").Output)
                ' The local song stays, and the remote's advert is added after the break.
                Assert.Equal("5,1Local song,6,3Advert", Log(system, "Playout1"))
            Finally
                TestSystem.StopStandIn(server)
            End Try
        End Using
    End Sub

End Class
