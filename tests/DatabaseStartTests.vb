''' <summary>
''' The start every action shares: profile, security database, playout database.
''' </summary>
Public Class DatabaseStartTests

    <Fact>
    Public Sub TheOnlyPlayoutDatabaseIsOpenedTheLoadIsLoggedAndARunThatEndsSavesItsChoices()
        Using system As New TestSystem()
            ' DeleteMedia with no media id fails with -1, but only after the shared start has
            ' opened the database.
            Dim result = system.Run("/action=DeleteMedia", "/silent")

            Assert.Equal(-1, result.ExitCode)
            Assert.Contains("Opening database: 'Playout1'", result.Output)
            Assert.Contains("Action: DeleteMedia", result.Output)
            Assert.Contains("must specify a media id", result.Output)
            ' The load writes one event of type 1001 to the security database.
            Assert.Single(system.Query("PlayoutSecurity", "SELECT Description FROM Events WHERE EventTypeId = 1001"))

            Assert.Equal(0, system.Run("/action=Unknown", "/silent").ExitCode)
            ' user.config is looked for anywhere under HOME.
            Dim settings As String = File.ReadAllText(Directory.GetFiles(system.Home, "user.config", SearchOption.AllDirectories).Single)
            ' Newlines are removed so the pattern can span from the setting's name to its value.
            Assert.Matches("LastProfile""[^<]*<value>Profile1<", settings.Replace(vbLf, ""))
            Assert.Matches("LastDatabase""[^<]*<value>Playout1<", settings.Replace(vbLf, ""))
        End Using
    End Sub

    <Fact>
    Public Sub WithSeveralPlayoutDatabasesOneMustBeNamedAndExist()
        Using system As New TestSystem("Playout1", "Playout2")
            Dim unnamed = system.Run("/action=DeleteMedia", "/silent")
            Assert.Equal(-1, unnamed.ExitCode)
            Assert.Contains("Available databases: ""Playout1"", ""Playout2""", unnamed.Output)

            ' Naming a database that does not exist fails before any database is opened.
            Dim missing = system.Run("/action=DeleteMedia", "/Database=Playout3", "/silent")
            Assert.Equal(-1, missing.ExitCode)
            Assert.Contains("Playout3", missing.Output)
            Assert.DoesNotContain("Opening database", missing.Output)

            Assert.Contains("Opening database: 'Playout2'", system.Run("/action=DeleteMedia", "/Database=Playout2", "/silent").Output)
        End Using
    End Sub

    <Fact>
    Public Sub WithSeveralProfilesOneMustBeNamedAndLoadable()
        Using system As New TestSystem()
            ' The "Profiles" file turns on multiple profiles. It is not listed as a profile
            ' itself.
            system.WriteProfile("Profiles", New With {.MultiProfilesEnabled = True})
            system.WriteProfile("Profile2", New With {.FileLocations = New With {.SqlConnectionSettings = New With {.ConnectionString = system.ConnectionString}}})
            ' A profile that is not valid JSON is still listed by name.
            File.WriteAllText(Path.Combine(system.ProfilesFolder, "Broken.json"), "{ not json")

            Dim unnamed = system.Run("/action=DeleteMedia", "/silent")
            Assert.Equal(-1, unnamed.ExitCode)
            ' Profiles are listed in alphabetical order, including Broken.
            Assert.Contains("Available profiles: Broken,Profile1,Profile2", unnamed.Output)

            Dim broken = system.Run("/action=DeleteMedia", "/Profile=Broken", "/silent")
            Assert.Equal(-1, broken.ExitCode)
            Assert.Contains("could not be loaded", broken.Output)

            ' A named loadable profile gets through to the action.
            Assert.Contains("Action: DeleteMedia", system.Run("/action=DeleteMedia", "/Profile=Profile2", "/silent").Output)
        End Using
    End Sub

End Class
