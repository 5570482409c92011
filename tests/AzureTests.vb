Imports Newtonsoft.Json

''' <summary>
''' The Azure stand-in for one test, on the port where the program's settings look for the key
''' vault (tests run one at a time), its data in the test's HOME: the sign-in that the settings
''' give, and the settings of station "Station1": the test's SQL stand-in and Playout1.
''' </summary>
Public Class AzureStandIn : Implements IDisposable
    Public ReadOnly Property Data As String
    Private ReadOnly _Server As Process

    Public Sub New(system As TestSystem, Optional resSettings As Object = Nothing)
        ' Creating the secrets folder also creates Data.
        Data = Path.Combine(system.Home, "azure")
        Directory.CreateDirectory(Path.Combine(Data, "secrets"))
        SignIn("stand-in")
        ' RESSettings is serialized to a JSON string inside the secret's JSON. When resSettings is
        ' Nothing, that string is "null".
        WriteSecret("Station1", New With {.CultureCode = "en-GB", .ServiceBusEndPoint = "http://127.0.0.1:14340/",
                    .SharedSettings = New With {.FileLocations = New With {.SqlConnectionSettings = New With {system.ConnectionString}}},
                    .DatabasesLocationSettings = New With {.databaseName = "Playout1"}, .RESSettings = JsonConvert.SerializeObject(resSettings)})
        _Server = TestSystem.StartStandIn("Azure", $"--port 14340 --data ""{Data}""")
    End Sub

    ''' <summary>
    ''' The password the vault accepts (with the tenant and app id of the program's settings).
    ''' </summary>
    Public Sub SignIn(password As String)
        ' Each call overwrites the file, so a later call with another password makes the vault
        ' refuse the program's sign-in.
        File.WriteAllText(Path.Combine(Data, "signin.json"), JsonConvert.SerializeObject(New With {.TenantId = "galdelio-tenant", .AppId = "galdelio-utility", .Password = password}))
    End Sub

    Public Sub WriteSecret(name As String, value As Object)
        ' The file takes the secret's name, and writing again replaces the secret.
        File.WriteAllText(Path.Combine(Data, "secrets", name), JsonConvert.SerializeObject(value))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        TestSystem.StopStandIn(_Server)
    End Sub
End Class

Public Class AzureTests

    <Fact>
    Public Sub AStationKeyRunsOnTheSettingsTheKeyVaultHoldsForIt()
        Using system As New TestSystem(), azure As New AzureStandIn(system)
            ' With the profile gone, the run can get its connection only from the vault.
            File.Delete(Path.Combine(system.ProfilesFolder, "Profile1.json"))

            ' An unknown action goes through the shared start and then exits with 0.
            Dim result = system.Run("/AzureStation=Station1", "/action=Unknown", "/silent")

            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Opening database: 'Playout1'", result.Output)
            ' Registered as the command-line software type (2).
            Assert.Equal(2, CInt(system.Query("Playout1", "SELECT SoftwareType FROM Locations").Single()(0)))

            result = system.Run("/AzureStation=Station1", "/action=DatabaseMaintenance", "/silent")

            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("Database Maintenance is not needed when running in Microsoft Azure.", result.Output)
            ' Maintenance is refused with -1, but the run still leaves one subscription,
            ' "Utility1", on the DatabaseMaintenance-0 topic.
            Assert.Equal({"Utility1"}, File.ReadAllLines(Path.Combine(azure.Data, "topics", "DatabaseMaintenance-0.subscriptions")))

            ' A log change made here goes to the station's topic.
            Dim hourUtc As New Date(2024, 3, 1, 10, 0, 0, DateTimeKind.Utc)
            ' The item sits at the sequence of the hour's start, 10:00 UTC.
            system.Execute("Playout1", "INSERT INTO LogItems (StationId, ItemSequence, ItemType, ReferenceDateTimeUtc) VALUES (1, @sequence, 5, @hour)",
                           "@sequence", GaldeLio.MyriadDatabaseCore6.MyriadLog.GetSequenceWithHourStartIndex(hourUtc), "@hour", hourUtc)
            ' Command-line dates are local, so the UTC hour is converted for /startdate and
            ' /enddate.
            Dim hourLocal As String = hourUtc.ToLocalTime.ToString("yyyy-MM-ddTHH:mm:ss")
            result = system.Run("/AzureStation=Station1", "/action=RemoveLog", $"/startdate={hourLocal}", $"/enddate={hourLocal}", "/StationId=1", "/silent")

            Assert.Equal(0, result.ExitCode)
            Assert.Empty(system.Query("Playout1", "SELECT * FROM LogItems"))
            ' Exactly one message reaches the station's topic. It carries the UTC hour.
            Dim message As String = File.ReadAllLines(Path.Combine(azure.Data, "topics", "StationId-1.messages")).Single
            Assert.Contains("LogHoursChangedMessage", message)
            Assert.Contains("2024-03-01T10:00:00", message)
        End Using
    End Sub

    <Fact>
    Public Sub AKeyTheVaultDoesNotKnowOrAWrongPasswordEndsTheRun()
        Using system As New TestSystem(), azure As New AzureStandIn(system)
            ' The vault has no "Station2" secret.
            Dim result = system.Run("/AzureStation=Station2", "/action=Unknown", "/silent")

            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("The key vault holds no settings for station 'Station2'", result.Output)

            azure.SignIn("another")
            result = system.Run("/AzureStation=Station1", "/action=Unknown", "/silent")

            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("refused the sign-in of app 'galdelio-utility' in tenant 'galdelio-tenant'", result.Output)
            ' No Locations row means the run stopped before registering.
            Assert.Empty(system.Query("Playout1", "SELECT * FROM Locations"))
        End Using
    End Sub

    ''' <summary>
    ''' The debug settings: the station's PlayoutSettings secret, else the shared one, else the
    ''' station's RESSettings; seen in the folder the run's debug log is written to.
    ''' </summary>
    <Fact>
    Public Sub StationPlayoutSettingsComeBeforeSharedOnesAndPlayoutSettingsBeforeRESSettings()
        Using system As New TestSystem()
            Dim debugFolder = Function(name As String) Path.Combine(system.Home, "debug", name)
            ' Each settings source names its own debug folder, so the folder that appears shows
            ' which source won.
            Dim debugSettings = Function(mode As Integer, name As String) New With {.DebugMode = mode, .DebugPath = debugFolder(name)}
            Using azure As New AzureStandIn(system, debugSettings(1, "res"))
                azure.WriteSecret("Station1-PlayoutSettings", debugSettings(1, "station"))
                azure.WriteSecret("PlayoutSettings", debugSettings(1, "shared"))
                ' loggedTo deletes the debug folder after listing it, so each run starts with
                ' none.
                Dim loggedTo = Function() As String()
                                   Assert.Equal(0, system.Run("/AzureStation=Station1", "/action=Unknown", "/silent").ExitCode)
                                   Dim folders = Directory.GetDirectories(Path.Combine(system.Home, "debug")).Select(Function(f) Path.GetFileName(f)).ToArray
                                   Directory.Delete(Path.Combine(system.Home, "debug"), True)
                                   Return folders
                               End Function

                ' All three sources are set, and the station's PlayoutSettings wins.
                Assert.Equal({"station"}, loggedTo())

                File.Delete(Path.Combine(azure.Data, "secrets", "Station1-PlayoutSettings"))
                ' With the station secret removed, the shared PlayoutSettings is used.
                Assert.Equal({"shared"}, loggedTo())

                ' DebugMode None (0) counts as not set.
                azure.WriteSecret("PlayoutSettings", debugSettings(0, "shared"))
                Assert.Equal({"res"}, loggedTo())
            End Using
        End Using
    End Sub

End Class
