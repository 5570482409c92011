' Runs one maintenance or transfer action against a playout database, chosen by the /action
' option, and returns its exit code. Debug logging is configured first, either from the command
' line alone or from settings read through AzureStorage when /AzureStation names a station. Main
' then resolves a settings profile, opens the directory database, chooses and opens the main
' database, and registers this machine as a location. After that it dispatches on ActionMode to
' the media, log, AI, housekeeping, maintenance or replication helpers. The module-level fields
' _SharedSettings, _DirectoryDatabase, _MyriadDatabase, AzureMessagingProvider, Progress and
' ActionMode are set here in that order and read by those helpers, so each must be assigned before
' the step that uses it. Argument errors print a coloured message, record an "Exit" event with a
' reason and return -1; action helpers may return their own non-zero codes.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Localisation.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.SharedSettings
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadDatabaseCore6.TransportTapes
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Replication

Namespace MyriadUtilityCL6
Partial Module Program

    ''' <summary>
    ''' Main entry point for utility application.
    ''' </summary>
    ''' <returns>Exit code:
    ''' <list type="bullet">
    ''' <item><b>-1</b> - exit initiated by user.</item>
    ''' <item><b>0</b> - success.</item>
    ''' <item><b>else</b> - error code.</item>
    ''' </list></returns>
    <STAThread>
    Public Function Main() As Integer
        ' Started before any setup, so every duration metric recorded after an action includes
        ' settings loading and database opening as well as the action itself. Each action branch
        ' stops it just before its TrackMetric call.
        Dim SWStart As Stopwatch = Stopwatch.StartNew()
        ' A case-insensitive substring search over the whole raw command line, so "/silent"
        ' anywhere, including as part of a longer token, turns it on. The flag is passed to nearly
        ' every library call below and also picks the None reporting level when the shared
        ' settings profile is loaded.
        _CMDLineSilent = (Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0)

        ' Element 0 is the program path. Every named option below is looked up in this array
        ' through GetArgStringSection rather than in the raw command line, except the few flags
        ' tested with IndexOf.
        Dim Args As String() = Environment.GetCommandLineArgs()

        ' When /AzureStation is given and SetStationKey accepts it, settings come from Azure
        ' instead of the local profile. Otherwise the whole Azure block is skipped and
        ' _SharedSettings stays Nothing until the profile is loaded further down.
        Dim StationKey As String = GetArgStringSection(Args, "/AzureStation")

        Dim Profile As String = GetArgStringSection(Args, "/Profile")

        Dim TaskReference As Double = Val(GetArgStringSection(Args, "/TaskReference"))
        Dim TaskTitle As String = GetArgStringSection(Args, "/TaskTitle")

        ' Built from the command line first. The Azure settings below may still change its debug
        ' mode, write mode, file path and console logging before BRDebug.InitDebug reads it, so
        ' all changes must happen above that call.
        Dim DebugConfig As New DebugConfig("", Environment.GetCommandLineArgs().ToList, Nothing, Nothing, TaskTitle, True)

        ' Stays empty unless Azure settings supply a database name. An empty value later means
        ' "take /Database, or the only playout database on the server".
        Dim dbName As String = ""

        If AzureStorage.SetStationKey(StationKey) Then

            Console.WriteLine()
            ' The station key fills the placeholder of the localised message, so the user sees
            ' which station is being looked up before the connection attempt blocks.
            Console.WriteLine(PlayoutStringResources.LookingForAzureSettingsForStationValueEllipsisText, StationKey)
            Console.WriteLine()

            ' Sync-over-async: the task is waited on with GetAwaiter().GetResult(), so Main blocks
            ' until the connection attempt finishes and any exception surfaces here unwrapped. The
            ' three vault getters are passed as values, together with the profile and the silent
            ' flag.
            Dim ConnectRes As BooleanResult = AzureStorage.ConnectToAzureAsync(True, Profile, GetVaultTenantId, GetVaultAppId, GetVaultPassword, _CMDLineSilent).GetAwaiter().GetResult()

            ' A Nothing result is treated the same as a failed one, so a connection helper that
            ' returns nothing still ends the run with -1.
            If ConnectRes Is Nothing OrElse Not ConnectRes.Result Then
                Console.ForegroundColor = ConsoleColor.Red

                ' When the result itself is Nothing the null-conditional gives Nothing and If()
                ' turns it into an empty string, so an empty red line is printed instead of a
                ' message.
                Console.WriteLine(If(ConnectRes?.FailOrExceptionMessage, ""))

                BRDebug.ExitMethod("No action specified")

                Console.ResetColor()

                WaitForAnyKey()

                Return -1
            Else
                ' The culture from the Azure settings is applied before any further resource
                ' string is printed, so the rest of the console output follows it.
                HelperWpf.SetApplicationDefaultCulture(AzureStorage.CurrentSettings.CultureCode)

                ' Assigning this here is what makes the local profile block below skip, because
                ' that block only runs while _SharedSettings is Nothing.
                _SharedSettings = AzureStorage.CurrentSettings.SharedSettings

                ' A name from Azure bypasses both the /Database option and the search for a single
                ' playout database.
                dbName = AzureStorage.CurrentSettings.DatabasesLocationSettings.databaseName

                Try
                    ' Declared outside the inner Try so that a failed station-level read leaves it
                    ' Nothing and the global fallback below still runs.
                    Dim PlayoutSettingsKey As StringResult = Nothing

                    Try
                        ' The station-specific secret is tried first. Its failure is swallowed so
                        ' that a missing key behaves like an empty one.
                        PlayoutSettingsKey = AzureStorage.ReadStationSecretAsync("PlayoutSettings").GetAwaiter().GetResult
                    Catch ex As Exception
                        'Ignore error if key not found
                    End Try

                    ' The null-conditional covers both a failed read (Nothing) and a read that
                    ' returned no text. Either one falls back to the global "PlayoutSettings"
                    ' secret.
                    If String.IsNullOrWhiteSpace(PlayoutSettingsKey?.Result) Then
                        PlayoutSettingsKey = AzureStorage.ReadSecretAsync("PlayoutSettings").GetAwaiter().GetResult
                    End If

                    ' Any exception from the fallback read or from parsing lands in the outer
                    ' Catch, which leaves DebugConfig exactly as the command line built it.
                    Dim PlayoutSimpleSettings As SimpleAzureAppSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SimpleAzureAppSettings)(PlayoutSettingsKey?.Result)

                    ' Only a mode other than None is applied. When it is applied, the write mode
                    ' is always copied from the same settings object, while the path and console
                    ' logging are copied only when set.
                    If PlayoutSimpleSettings IsNot Nothing AndAlso PlayoutSimpleSettings.DebugMode <> DebugMode.None Then
                        DebugConfig.ForceDebugMode = PlayoutSimpleSettings.DebugMode
                        DebugConfig.AsynchronousWriteMode = PlayoutSimpleSettings.DebugAsynchronousWriteMode
                        ' In VB a Nothing string compares equal to "", so "> """ is true only for
                        ' a non-empty path and a missing DebugPath keeps the default location. The
                        ' same idiom is used for every "> """ test below.
                        If PlayoutSimpleSettings.DebugPath > "" Then DebugConfig.DebugFilesPath = PlayoutSimpleSettings.DebugPath
                        If PlayoutSimpleSettings.LogToConsole Then DebugConfig.LogToConsole = True
                    End If
                Catch ex As Exception
                    'Ignore error if PlayoutSettings doesn't exist or doesn't contain valid JSON
                End Try
            End If

            ' The utility's own RESSettings are a second source of debug settings, used only when
            ' PlayoutSettings did not force a mode. For example, if PlayoutSettings has DebugMode
            ' None and RESSettings has a real mode, the RESSettings mode, write mode, path and
            ' console flag apply.
            If Not DebugConfig.ForceDebugMode.HasValue Then
                Try
                    Dim UtilitySimpleSettings As SimpleAzureAppSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SimpleAzureAppSettings)(AzureStorage.CurrentSettings.RESSettings)

                    If UtilitySimpleSettings IsNot Nothing AndAlso UtilitySimpleSettings.DebugMode <> DebugMode.None Then
                        DebugConfig.ForceDebugMode = UtilitySimpleSettings.DebugMode
                        DebugConfig.AsynchronousWriteMode = UtilitySimpleSettings.DebugAsynchronousWriteMode
                        If UtilitySimpleSettings.DebugPath > "" Then DebugConfig.DebugFilesPath = UtilitySimpleSettings.DebugPath
                        If UtilitySimpleSettings.LogToConsole Then DebugConfig.LogToConsole = True
                    End If
                Catch ex As Exception
                    'Ignore error if RESSettings doesn't exist or doesn't contain valid JSON
                End Try
            End If

        End If

        ' Must follow every change to DebugConfig above. The library SetDebugMode calls that
        ' follow read BRDebug.SharedConfig, so they must come after this call.
        BRDebug.InitDebug(DebugConfig, True)

        BRDebug.EnterMethod()

        BRDebug.Append("Setting library debug modes")

        ' Each library is handed the same shared debug configuration, so their log entries go to
        ' the same place and use the same mode as the utility's own.
        Common6.CommonShared.SetDebugMode(BRDebug.SharedConfig)

        CommonUIShared.SetDebugMode(BRDebug.SharedConfig)

        DirectoryShared.SetDebugMode(BRDebug.SharedConfig)

        MediaEngCoreShared.SetDebugMode(BRDebug.SharedConfig)

        DbCoreShared.SetDebugMode(BRDebug.SharedConfig)

        PlayoutCoreShared.SetDebugMode(BRDebug.SharedConfig)

        ' Telemetry starts here, after logging, so the many TrackEvent and TrackMetric calls below
        ' have an initialised target.
        AppMetrics.InitializeApplication(New InitMetricsParams(MYRIADCOMMANDLINE6_APPINSIGHTS_CONNSTRING, UTILITYCL_RAYGUN_APIKEY, False), "CmdLineUtility")
        ' The error-reporting user id is the machine name for now. It is refined to
        ' "machine:database" once a database has been opened.
        SetRaygunUserId(My.Computer.Name)

        ' Title and version come from the assembly information, so the console title and the first
        ' output line always match the running build.
        Console.Title = $"{My.Application.Info.Title} v{My.Application.Info.Version}"

        Console.WriteLine($"{My.Application.Info.Title} v{My.Application.Info.Version}")

        ' The full raw command line is echoed, which makes it easy to check in the console output
        ' which options a run received.
        Console.WriteLine(PlayoutStringResources.CommandLineValueText, Environment.CommandLine)

        Console.Write(PlayoutStringResources.CleaningUpAnyLeftOverDiagnosticFilesEllipsisText)

        'clean up any left over diagnostic files
        BRDebug.Cleanup()

        ' Printed after BRDebug.Cleanup returns, so the "OK" confirms that the cleanup call
        ' completed.
        Console.WriteLine(GeneralResources.OkText)


        ' The handler is attached only once setup output has started. The replication connect and
        ' ReplicateWithRemoteAsync further down are given MainCTS.Token.
        AddHandler Console.CancelKeyPress, AddressOf CancelKeyPressHandler

        Dim SelectedActionMode As ActionModeEnum = ActionModeEnum.Unknown

        ' Case is ignored, so /action=runhousekeeping selects RunHousekeeping. A missing option
        ' reaches TryParse as a string with no member name, which fails and prints the list of
        ' actions.
        If [Enum].TryParse(Of ActionModeEnum)(GetArgStringSection(Args, "/action").ToLower, True, SelectedActionMode) = False Then
            Console.WriteLine()

            Console.ForegroundColor = ConsoleColor.Red

            Console.WriteLine(PlayoutStringResources.MustSpecifyAnActionFromTheFollowingOptionsColonText)

            Console.ForegroundColor = ConsoleColor.Yellow

            Console.WriteLine()
            ' Lists each action in enum order as "/action=Name" padded to 20 columns, followed by
            ' its EnumDescription. Unknown and GenerateAiVoiceLink are left out of the list,
            ' although GenerateAiVoiceLink can still be chosen.
            Console.WriteLine(String.Join(vbNewLine, [Enum].GetValues(GetType(ActionModeEnum)).Cast(Of ActionModeEnum).Where(Function(e) e <> ActionModeEnum.Unknown AndAlso e <> ActionModeEnum.GenerateAiVoiceLink).Select(Function(e) $"  /action={e.ToString.PadRight(20)} - {EnumDescription(e)}").ToList))

            Console.WriteLine()
            Console.WriteLine(PlayoutStringResources.OptionalCommandLineOptionsColonText)
            Console.WriteLine($"        : /Profile=<{GeneralResources.ProfileNameText}>")
            Console.WriteLine($"        : /Database=<{GeneralResources.DatabaseNameText}>")
            Console.WriteLine($"        : /StationId=<{DatabaseResources.StationIdText}>")
            Console.WriteLine($"        : /silent")
            Console.WriteLine()

            ' Every early exit records an "Exit" event with a distinct reason string. This lets
            ' telemetry tell apart why runs stopped even though all of them return -1.
            TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingAction"))

            BRDebug.ExitMethod("No action specified")

            Console.ResetColor()

            WaitForAnyKey()

            Return -1
        Else
            ' Stored in the module field because the topic subscription below and the action
            ' helpers read ActionMode instead of a local variable.
            ActionMode = SelectedActionMode

            ' Only runs for local (non-Azure) use, because the Azure path has already filled
            ' _SharedSettings.
            If _SharedSettings Is Nothing Then
                ' Profile resolution: an explicit /Profile wins. If multi-profile support is off,
                ' "Profile1" is used. If it is on and exactly one profile exists, that profile is
                ' used. Otherwise the run stops and lists the profiles. For example, with profiles
                ' A and B and no /Profile, "A,B" is printed and -1 returned.
                If Profile = "" Then
                    If Not Profiles.IsMultiProfilesEnabled Then
                        Profile = "Profile1"
                    Else

                        ' The All flag makes every location type count, so a profile stored in any
                        ' location counts towards the "exactly one" rule.
                        Dim AllProfiles As List(Of ProfileDescription) = Profiles.ReadAllProfiles(ProfileDescription.LocationTypeFlags.All)

                        If AllProfiles.Count = 1 Then
                            Profile = AllProfiles.First.ProfileName
                        Else

                            Dim ProfileNames As String() = (From p As ProfileDescription In AllProfiles Select p.ProfileName).ToArray()

                            Console.WriteLine()

                            Console.ForegroundColor = ConsoleColor.Red

                            Console.WriteLine(PlayoutStringResources.MustSpecifyProfileToUseWithOptionProfileText)

                            Console.ResetColor()

                            Console.WriteLine()

                            ' When no profiles exist at all the name list is empty and only the
                            ' "must specify" message is shown before exiting.
                            If ProfileNames.Count > 0 Then
                                Console.Write(GeneralResources.AvailableProfilesColonText)

                                Console.ForegroundColor = ConsoleColor.Yellow

                                Console.WriteLine(String.Join(",", ProfileNames))

                                Console.ResetColor()

                                Console.WriteLine()
                            End If


                            TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noProfileSelected"))

                            BRDebug.ExitMethod("No profile selected")

                            WaitForAnyKey()

                            Return -1
                        End If
                    End If

                End If

                ' A fresh SharedSettings object is loaded for the chosen profile. Silent runs use
                ' the None reporting level so loading never stops to report problems
                ' interactively.
                _SharedSettings = New SharedSettings

                Console.WriteLine(PlayoutStringResources.LoadingSharedSettingsForProfileValueText, Profile)

                Dim Res As LoadSettingsResultEnum = _SharedSettings.LoadProfile(Profile, True, If(_CMDLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))

                ' Falling back to defaults still counts as loaded, so only the other results end
                ' the run.
                If Res <> LoadSettingsResultEnum.Loaded AndAlso
                   Res <> LoadSettingsResultEnum.LoadedUsingDefaults Then
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(PlayoutStringResources.ExitSharedSettingsCouldNotBeLoadedFromValueText, Profile)
                    Console.ResetColor()
                    Console.WriteLine()

                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "profileLoadFailed"))

                    BRDebug.ExitMethod("failed to SharedSettings.LoadProfile")
                    WaitForAnyKey()
                    Return -1
                End If
            End If

            'We've successfully loaded the shared settings
            My.Settings.LastProfile = Profile

            'set up the product information
            Dim ProductInfo As New ProductInfo("NoLicense", "NOPSQUID", MYRIAD_DIRECTORY_APPNAME, MYRIADPLAYOUT_PRODUCT_ID)


            ' The same ProductInfo is passed again later when a remote partner is prepared by
            ' profile, so both connections identify themselves the same way.
            Dim DirectoryDatabase As New DirectoryDatabase(ProductInfo)

            Const UseLoadProfile As Boolean = True

            If UseLoadProfile Then
                ' The return value of LoadProfile is not checked on this path. The SQL connection
                ' settings are then replaced with the shared settings' connection string, so the
                ' directory database is reached through the same connection string as the main
                ' database below.
                DirectoryDatabase.LoadProfile(Profile, True)

                DirectoryDatabase.SqlConnectionSettings = New SqlConnectionSettings(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
            Else
                Try
                    Select Case DirectoryDatabase.LoadProfile(_SharedSettings.ProfileName, _CMDLineSilent)
                        Case Directory6.DirectoryDatabase.LoadSettingsResultEnum.Loaded
                            DirectoryDatabase.SqlConnectionSettings = New SqlConnectionSettings(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)

                            'We run this here even though Myriad will already have run it, just to be sure
                            DirectoryDatabase.SaveProfile(_CMDLineSilent)

                            If DirectoryDatabase.LoadProfile(_SharedSettings.ProfileName, _CMDLineSilent) = Directory6.DirectoryDatabase.LoadSettingsResultEnum.Loaded Then
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitDirectoryDatabaseSettingsInfoCouldNotBeOpenedText)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "directoryLoadProfileFailed"))

                                BRDebug.ExitMethod("Failed to load the Directory Profile")
                                WaitForAnyKey()
                                Return -1
                            End If

                        Case Directory6.DirectoryDatabase.LoadSettingsResultEnum.LocationNotSet
                            Console.WriteLine()
                            Console.ForegroundColor = ConsoleColor.Red
                            Console.WriteLine(PlayoutStringResources.ExitDirectoryDatabaseLocationNotSetUseMyriadPlayoutToCheckSettingsText)
                            Console.ResetColor()
                            Console.WriteLine()

                            TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "directoryLocationError"))

                            BRDebug.ExitMethod("Failed to load the Directory location setting")
                            WaitForAnyKey()
                            Return -1
                    End Select
                Catch ex As Exception
                    Dim ExceptionReport As String = BRDebug.ReportError(DatabaseResources.LoadingTheDirectoryDatabaseProfileSettingsErrorText, ex, _CMDLineSilent)

                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(PlayoutStringResources.ExitDirectoryDatabaseProfileCouldNotBeReadErrorValueText, ExceptionReport)
                    Console.ResetColor()
                    Console.WriteLine()
                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "directoryLoadProfileException"))
                    BRDebug.ExitMethod("Failed to load the Directory Profile")
                    WaitForAnyKey()
                    Return -1
                End Try
            End If

            ' The custom name replaces the default only when the flag is on and the name is
            ' non-empty. A flag with a blank name keeps the default database name.
            If _SharedSettings.FileLocations.UseCustomDirectoryName AndAlso _SharedSettings.FileLocations.CustomDirectoryName > "" Then
                DirectoryDatabase.DatabaseName = _SharedSettings.FileLocations.CustomDirectoryName
            End If

            ' Prints the name after any custom override, so the console shows the database that is
            ' actually opened next.
            Console.WriteLine(PlayoutStringResources.UserDatabaseValueText, DirectoryDatabase.DatabaseName)


            Try
                ' Both a False result and an exception end the run with -1. They are told apart by
                ' their reason strings, and the exception path also prints the report text
                ' returned by BRDebug.ReportError.
                If Not DirectoryDatabase.OpenDefaultDatabaseAsync(True, _CMDLineSilent).GetAwaiter().GetResult Then
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(PlayoutStringResources.ExitDirectoryDatabaseCouldNotBeOpenedText)
                    Console.ResetColor()
                    Console.WriteLine()
                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "directoryOpenFailed"))
                    BRDebug.ExitMethod("Failed to open the Directory Database")
                    WaitForAnyKey()
                    Return -1
                End If
            Catch ex As Exception
                Dim ExceptionReport As String = BRDebug.ReportError(PlayoutStringResources.OpeningTheDirectoryDatabaseText, ex, _CMDLineSilent)
                Console.WriteLine()
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(PlayoutStringResources.ExitDirectoryDatabaseCouldNotBeOpenedErrorValueText, ExceptionReport)
                Console.ResetColor()
                Console.WriteLine()
                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "directoryOpenDatabaseException"))
                BRDebug.ExitMethod("Failed to open the Directory Database")
                WaitForAnyKey()
                Return -1
            End Try

            ' Assigned to the module field only after a successful open. The cleanup at the end of
            ' Main closes whatever this field holds.
            _DirectoryDatabase = DirectoryDatabase

            ' The flag passed is True for local runs and False when Azure is connected.
            _DirectoryDatabase.LogApplicationLoadedAsync(My.Application.Info, Not AzureStorage.IsConnected).GetAwaiter().GetResult()

            ' A local alias for the file locations. It is only used for the /Database existence
            ' check and is cleared at the end of the main block.
            Dim FileLocations As FileLocationsClass = _SharedSettings.FileLocations

            Console.WriteLine(PlayoutStringResources.CheckingForDatabaseText)

            'The database we wish to connect to
            If dbName = "" Then
                ' /Database is only read when Azure did not supply a name. If it is given, it must
                ' exist on the server reached by the shared connection string, otherwise the run
                ' stops.
                Dim CmdLineDB As String = GetArgStringSection(Args, "/Database")

                If CmdLineDB > "" Then
                    Console.WriteLine(DatabaseResources.CheckingCommandLineDatabaseExistsEllipsisText, CmdLineDB)

                    If Databases.CheckDatabaseExists(FileLocations.SqlConnectionSettings.ConnectionString, CmdLineDB, _CMDLineSilent) Then
                        dbName = CmdLineDB
                    Else
                        Console.WriteLine()
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine(PlayoutStringResources.ExitDatabaseSpecifiedValueCouldNotBeFoundText, CmdLineDB)
                        Console.ResetColor()
                        Console.WriteLine()
                        Console.WriteLine()
                        Console.WriteLine()
                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "databaseNotFound"))
                        BRDebug.ExitMethod("Database not found")
                        WaitForAnyKey()
                        Return -1
                    End If
                End If
            End If


            ' Only the empty case needs handling: a name from Azure or /Database passes straight
            ' through.
            Select Case dbName

                Case ""

                    Dim AvailableDatabases As String = ""

                    'check if we have any available databases
                    Dim DBs As List(Of DatabaseDescription) = Databases.ReadAllDatabaseDescriptions(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.Playout, -1, True)

                    ' A Nothing or empty list leaves AvailableDatabases empty, so the error below
                    ' is then printed without a list of names.
                    If DBs IsNot Nothing AndAlso DBs.Count > 0 Then
                        ' Builds a quoted, comma-separated list for the error message, e.g.
                        ' Myriad1 and Myriad2 give "Myriad1", "Myriad2".
                        AvailableDatabases = String.Join(", ", From d As DatabaseDescription In DBs Select $"""{d.DBName}""")

                        'If only a single database then use it
                        If DBs.Count = 1 Then
                            ' A single playout database is chosen automatically. With two or more,
                            ' dbName stays empty and the run stops, showing their quoted names.
                            dbName = DBs.First.DBName
                        End If
                    End If

                    'otherwise we need the user to specify it on the command line
                    If dbName = "" Then
                        Console.WriteLine()
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine(PlayoutStringResources.NeedToSpecifyDatabaseToOpenUsingCommandLineExampleText)
                        Console.ResetColor()
                        Console.WriteLine()

                        If AvailableDatabases > "" Then
                            Console.Write(PlayoutStringResources.AvailableDatabasesColonText)
                            Console.ForegroundColor = ConsoleColor.Yellow
                            Console.WriteLine(AvailableDatabases)
                            Console.ResetColor()
                            Console.WriteLine()
                        End If

                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noDatabases"))

                        BRDebug.ExitMethod("No databases found")

                        WaitForAnyKey()

                        Return -1

                    End If
            End Select

            ' Remembered in My.Settings here but only written to disk by My.Settings.Save near the
            ' end of Main. A run that returns early never saves it.
            My.Settings.LastDatabase = dbName


            ' Nothing means /StationId was not given. RunHousekeeping then uses all enabled
            ' playout stations, while most other actions use station 0 through GetValueOrDefault
            ' or an explicit default.
            Dim StationId As Nullable(Of Integer)

            Dim StationIdstr As String = GetArgStringSection(Args, "/StationId")

            If StationIdstr > "" Then
                ' Val reads the leading number and CInt rounds to even, so "/StationId=3" gives 3,
                ' "2.5" gives 2 and "abc" gives 0. A value of 0 still counts as given (HasValue is
                ' True).
                StationId = CInt(Val(GetArgStringSection(Args, "/StationId")))
            End If

            Console.WriteLine(DatabaseResources.ConnectingToDatabaseValueEllipsisText, dbName)

            ' The main database depends on the directory database opened above and on the shared
            ' file locations, so it can only be built after both are ready.
            _MyriadDatabase = New MyriadDatabase(Nothing, _SharedSettings.FileLocations, _DirectoryDatabase)

            ' Everything up to .CloseDatabase uses this instance. A Return inside the block leaves
            ' Main immediately, so the closing steps after End With run only when an action
            ' finishes without returning. Several argument checks therefore close the database
            ' themselves before returning.
            With _MyriadDatabase

                Console.Write(PlayoutStringResources.OpeningDatabaseColonText)

                Console.ForegroundColor = ConsoleColor.Green

                Console.WriteLine("'{0}'", dbName)

                Console.ResetColor()

                ' The database name and the shared connection string are combined here. A failed
                ' open ends the run before any location is registered.
                If Not .OpenDatabaseAsync(dbName, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, _CMDLineSilent)).GetAwaiter().GetResult() Then
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(PlayoutStringResources.ExitDatabaseCouldNotBeOpenedText)
                    Console.ResetColor()
                    Console.WriteLine()
                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "openDatabaseFailed"))
                    BRDebug.ExitMethod("Failed to Open the Myriad Database")
                    WaitForAnyKey()

                    Return -1
                Else
                    ' Only Azure runs register as the command-line software type; local runs
                    ' register as Unknown.
                    Dim UtilitySoftwareType As LocationInfo.SoftwareTypeEnum = If(AzureStorage.CurrentSettings IsNot Nothing, LocationInfo.SoftwareTypeEnum.MyriadCommandLine, LocationInfo.SoftwareTypeEnum.Unknown)

                    'register this location and get the AzureQueue information used to send remote messages to here
                    _SharedSettings.LocationId = .RegisterLocationAsync(New RegisterLocationParams(Environment.MachineName, UtilitySoftwareType, BRGeneral.GetApplicationInformationalVersion(True), Nothing, Profile)).GetAwaiter().GetResult.Result

                    .LocationId = _SharedSettings.LocationId

                    If AzureStorage.CurrentSettings IsNot Nothing Then
                        Dim UtilitySettings As AzureStorage.AzureSettings = AzureStorage.CurrentSettings

                        ' ToInvariantString keeps culture-specific formatting out of the name, so
                        ' location id 42 always gives "Utility42".
                        Dim LocationName As String = "Utility" & ToInvariantString(_SharedSettings.LocationId)

                        ' The messaging provider only exists in Azure mode. Later code tests it
                        ' for Nothing to decide whether to flush and disconnect at the end.
                        AzureMessagingProvider = New MyriadDatabaseCore6.AzureMethods.AzureMessagingProvider(UtilitySettings.ServiceBusEndPoint, LocationName)

                        ' When the service client cannot be created, no topics are subscribed and
                        ' the run carries on without remote messaging.
                        Dim ConnectRes As BooleanResult = AzureMessagingProvider.CreateServiceClient

                        If ConnectRes IsNot Nothing AndAlso ConnectRes.Result Then

                            Dim TopicsToListenTo As New List(Of TopicStructure)

                            ' Only DatabaseMaintenance and RunHousekeeping subscribe, to the
                            ' DatabaseMaintenance topic. The topic reference is the /StationId
                            ' value or 0.
                            Select Case ActionMode
                                Case ActionModeEnum.DatabaseMaintenance, ActionModeEnum.RunHousekeeping
                                    Dim Topic As New TopicStructure

                                    Topic.Topic = TopicStructure.TopicEnum.DatabaseMaintenance
                                    Topic.TopicReference = If(StationId.HasValue, StationId.Value, 0)

                                    TopicsToListenTo.Add(Topic)
                            End Select

                            If TopicsToListenTo.Any Then
                                ' Called only when at least one topic was chosen, so other actions
                                ' never subscribe.
                                Dim AddRes As BooleanResult = AzureMessagingProvider.AddTopicAsync(Nothing, TopicsToListenTo).GetAwaiter().GetResult()

                                If AddRes IsNot Nothing AndAlso Not AddRes.Result Then
                                End If
                            End If
                        End If

                    End If

                    ' From here on, reported errors carry the database as well, for example
                    ' "MYPC:Db1".
                    SetRaygunUserId($"{My.Computer.Name}:{dbName}")

                    Console.Write(GeneralResources.ActionColonText)

                    Console.ForegroundColor = ConsoleColor.Green

                    ' The parsed enum name is printed, not the text typed on the command line, so
                    ' "/action=runhousekeeping" shows as "RunHousekeeping".
                    Console.WriteLine("{0}", ActionMode.ToString)

                    Console.WriteLine()
                    Console.ResetColor()

                    ' Each branch validates its own options, runs one helper and records a
                    ' duration metric. A branch that returns a non-zero code skips the closing
                    ' steps after End With.
                    Select Case ActionMode
                        Case ActionModeEnum.ImportMediaFiles

                            'e.g.   /action=ImportMediaFiles /filename="C:\Work\MediaFiles.txt" /UpdateExistingMediaItems /OverwriteIfNewer /ItemType=ADVERT /ImagePath="C:\Work\ImageFiles"
                            'This imports only media files listed in the file Work\MediaFiles.txt as adverts, assigning the images, if any, found in C:\Work\ImageFiles to the items

                            Dim filename As String = GetArgStringSection(Args, "/filename")

                            ' An empty name and a missing file both exit with the same
                            ' "missingFilename" reason, so telemetry cannot tell them apart.
                            If String.IsNullOrWhiteSpace(filename) Then
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustSpecifyAFilenameWithExampleText)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingFilename"))

                                BRDebug.ExitMethod("No filename")
                                WaitForAnyKey()
                                Return -1
                            Else

                                If Not BRGeneral.CheckFileExists(filename) Then
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(PlayoutStringResources.ExitFileValueCannotBeFoundText, filename)
                                    Console.ResetColor()
                                    Console.WriteLine()

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingFilename"))

                                    BRDebug.ExitMethod("No filename")
                                    WaitForAnyKey()
                                    Return -1
                                Else
                                    ' Without /StationId the import is done against station 0.
                                    Dim CheckStationId As Integer
                                    If Not StationId.HasValue Then
                                        CheckStationId = 0
                                    Else
                                        CheckStationId = StationId.Value
                                    End If

                                    Dim station As StationInfo = _MyriadDatabase.GetStationInfo(CheckStationId)

                                    ' One tracker is shared by all of the importer's progress
                                    ' hooks below, so the whole import reports on a single
                                    ' multi-line display.
                                    Progress = New ProgressClassTracker(PlayoutStringResources.ImportingMediaItemsFromAListFileText) With {.MultiLine = True}

                                    Dim UpdateExistingItems As Boolean = False

                                    ' The search starts after the program path, so any later
                                    ' occurrence of the flag counts. It is a case-insensitive
                                    ' substring match, like the overwrite flags below.
                                    If Environment.CommandLine.IndexOf("/UpdateExistingMediaItems", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                                        UpdateExistingItems = True
                                    End If


                                    ' The importer is given the open database, the profile name,
                                    ' the station and the update-existing flag, and every progress
                                    ' hook points to the shared tracker.
                                    With New MediaImportWizard.MediaImporter(_MyriadDatabase, _SharedSettings.ProfileName, station, Nothing, UpdateExistingItems) With {.ReadSourceFilesProgress = Progress, .CreateSummaryProgress = Progress, .ItemProgress = Progress, .UseExistingItemProgress = True, .TotalImportProgress = Progress}

                                        ' Initialisation runs before the import options are set
                                        ' and before any files are added.
                                        .InitialiseAsync.GetAwaiter.GetResult()

                                        ' Media ids come from the list file, audio is left
                                        ' unconverted, chevrons are cleaned from titles and
                                        ' artists, and no normalisation setting is applied.
                                        .MediaAllocationType = MediaImportWizard.MediaIdAllocationEnum.UseListOfMediaIds
                                        .ConvertAudioType = MediaImportWizard.ConvertAudioTypeEnum.DoNotConvert
                                        .SanitiseTitleArtistChevrons = True

                                        .NormalisationMode = MediaImportWizard.NormalisationModeEnum.NoSetting

                                        ' "/Overwrite" is a prefix of "/OverwriteIfNewer", so the
                                        ' longer flag must be tested first. Otherwise
                                        ' "/OverwriteIfNewer" would also match the second test and
                                        ' always overwrite. With neither flag, nothing is
                                        ' overwritten.
                                        If Environment.CommandLine.IndexOf("/OverwriteIfNewer", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                                            .OverwriteMode = MediaImportWizard.OverwriteModeEnum.OverwriteIfDateNewer
                                        ElseIf Environment.CommandLine.IndexOf("/Overwrite", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                                            .OverwriteMode = MediaImportWizard.OverwriteModeEnum.AlwaysOverwrite
                                        Else
                                            .OverwriteMode = MediaImportWizard.OverwriteModeEnum.NoOverwrite
                                        End If

                                        Dim ItemType As String = GetArgStringSection(Args, "/ItemType")

                                        If ItemType > "" Then
                                            Dim ParsedType As MediaItemTypes
                                            ' Case is ignored, so ADVERT (as in the example above)
                                            ' is Advert. A name that doesn't match a MediaItemTypes
                                            ' member leaves SetItemType off and prints no message.
                                            If [Enum].TryParse(Of MediaItemTypes)(ItemType, True, ParsedType) Then
                                                .SetItemType = True
                                                .ItemType = ParsedType
                                            End If
                                        End If

                                        ' The list file is the only source passed in. A failure
                                        ' message ends the run with -1, and unlike the argument
                                        ' checks above this exit records no "Exit" event and no
                                        ' ExitMethod.
                                        Dim Res As IntegerResult = .AddFilesAsync({filename}, _CMDLineSilent).GetAwaiter().GetResult()

                                        If Res.FailOrExceptionMessage > "" Then
                                            'Failed

                                            Console.WriteLine()
                                            Console.ForegroundColor = ConsoleColor.Red
                                            Console.WriteLine(PlayoutStringResources.ExitColonValueText, Res.FailOrExceptionMessage)
                                            Console.ResetColor()
                                            Console.WriteLine()

                                            WaitForAnyKey()

                                            Return -1
                                        End If

                                        ' Images are optional. For each item still Pending, the
                                        ' image folder and all its subfolders are searched for a
                                        ' file named after the resolved media file, using the
                                        ' database's default image extension. For example, if
                                        ' "D:\Audio\Song1.wav" resolves and the extension is
                                        ' "jpg", the first "Song1.jpg" found is forced as that
                                        ' item's image.
                                        Dim ImagesPath As String = GetArgStringSection(Args, "/ImagePath")
                                        If ImagesPath > "" Then
                                            For Each item In .ImportItems
                                                If item.Status = MediaImportWizard.MediaImportItem.StatusEnum.Pending Then
                                                    Try
                                                        ' The media file must be resolved before
                                                        ' ResolvedMediaFile can give the name to search for.
                                                        item.ResolveMediaFile()

                                                        Dim FoundImages As String() = IO.Directory.GetFiles(ImagesPath, Path.GetFileNameWithoutExtension(item.ResolvedMediaFile) & "." & _MyriadDatabase.DatabaseSettings.Media.DefaultImageFileExtension, SearchOption.AllDirectories)

                                                        ' Only the first match is used when several
                                                        ' subfolders hold a file with the same name.
                                                        If FoundImages.Any Then
                                                            item.SourceSettings.ForceImage = FoundImages.First
                                                        End If

                                                    Catch ex As Exception

                                                    End Try
                                                End If
                                            Next
                                        End If

                                        ' The summary step with AutoSelect runs after images are
                                        ' assigned and before the import, so the import sees items
                                        ' that were already selected.
                                        .CreateSummaryAsync(Progress:=True, AutoSelect:=True, CMDLineSilent:=_CMDLineSilent).GetAwaiter().GetResult()

                                        ' Every item is passed to RunImportAsync as a copied list.
                                        Dim ImportRes As IntegerResult = .RunImportAsync(.ImportItems.ToList, _CMDLineSilent).GetAwaiter().GetResult()

                                        If ImportRes.FailOrExceptionMessage > "" Then
                                            'Failed

                                            Console.WriteLine()
                                            Console.ForegroundColor = ConsoleColor.Red
                                            Console.WriteLine(PlayoutStringResources.ExitColonValueText, ImportRes.FailOrExceptionMessage)
                                            Console.ResetColor()
                                            Console.WriteLine()

                                            WaitForAnyKey()

                                            Return -1
                                        Else
                                            Dim ReportFilename As String = GetArgStringSection(Args, "/ReportFilename")
                                            ' A report is written only when /ReportFilename is
                                            ' given. A failure to save it is logged through
                                            ' BRDebug.ReportError but does not change the exit
                                            ' code.
                                            If ReportFilename > "" Then
                                                .GenerateReport()
                                                Try
                                                    .SaveReport(ReportFilename, _CMDLineSilent)
                                                Catch ex As Exception
                                                    BRDebug.ReportError(String.Format(PlayoutStringResources.SavingTheReportToValueErrorText, ReportFilename), ex, _CMDLineSilent)
                                                End Try
                                            End If

                                            Console.WriteLine()
                                            Console.WriteLine()
                                            Console.WriteLine(PlayoutStringResources.ImportFilesResultsColonText)

                                            ' One line per item: resolved file, destination media
                                            ' id and final status.
                                            For Each item In .ImportItems
                                                Console.WriteLine(GeneralResources.ImportValueIntoValueSummaryText, item.ResolvedMediaFile, item.DestSettings.MediaId, item.Status)
                                            Next

                                        End If
                                    End With

                                    ' Stopped after the import and the report, so the metric
                                    ' covers the whole run up to here.
                                    SWStart.Stop()

                                    TrackMetric("ImportMediaFilesDuration", SWStart.ElapsedMilliseconds)
                                End If
                            End If

                        ' The three single-item actions share option parsing and media id
                        ' validation, then split in the inner Select.
                        Case ActionModeEnum.DeleteMedia,
                            ActionModeEnum.ImportMediaFile,
                            ActionModeEnum.ImportTransportFile

                            'e.g. /action=ImportMediaFile /filename="C:\Work\MediaFile.wav" /mediaId=1000
                            'e.g. /action=ImportTransportFile /filename="C:\Work\MediaTransport.zip" /mediaId=1000
                            'This imports the wav media file C:\Work\MediaFile.wav/Transport file C:\Work\MediaTransport.zip as media id 1000.

                            Dim filename As String = GetArgStringSection(Args, "/filename")
                            Dim mediaIdstr As String = GetArgStringSection(Args, "/mediaId")
                            ' Val turns "/mediaId=1000" into 1000. A missing or non-numeric id
                            ' gives 0 and fails the check below.
                            Dim mediaId As Double = Val(mediaIdstr)

                            ' Deleting needs only a media id. The two imports also need /filename.
                            ' Or evaluates both sides, which is harmless here because neither side
                            ' has side effects.
                            If ActionMode = ActionModeEnum.DeleteMedia Then
                                If mediaId <= 0 Then
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(PlayoutStringResources.ExitMustSpecifyAMediaIdWithExampleText)
                                    Console.ResetColor()
                                    Console.WriteLine()

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingMediaId"))

                                    BRDebug.ExitMethod("No MediaId")
                                    WaitForAnyKey()
                                    Return -1
                                End If
                            ElseIf String.IsNullOrWhiteSpace(filename) Or mediaId <= 0 Then
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustSpecifyFilenameAndMediaIdWithExampleText)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingFileOrMediaId"))

                                BRDebug.ExitMethod("No filename/MediaId")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' The id must also be within the database's range. The message shows
                            ' the upper limit, MaxMediaId.
                            If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then
                                BRDebug.Append($"mediaId {mediaId} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustEnterAMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidMediaId"))

                                _MyriadDatabase.CloseDatabase()
                                BRDebug.ExitMethod("invalid Media Id ")
                                WaitForAnyKey()
                                Return -1
                            End If

                            Select Case ActionMode

                                Case ActionModeEnum.DeleteMedia

                                    ' A failed delete returns -1 without a message, an "Exit"
                                    ' event or a metric.
                                    If Not MediaActions.DeleteMediaItemAsync(mediaId).GetAwaiter().GetResult() Then

                                        Return -1

                                    End If

                                    SWStart.Stop()

                                    TrackMetric("DeleteMediaDuration", SWStart.ElapsedMilliseconds)

                                Case ActionModeEnum.ImportMediaFile,
                                    ActionModeEnum.ImportTransportFile

                                    ' Both import actions go through this call with only the file
                                    ' name and id. A non-zero result becomes the process exit
                                    ' code.
                                    Dim Res As Integer = MediaActions.ImportMediaFileAsync(filename, mediaId).GetAwaiter().GetResult
                                    If Res <> 0 Then
                                        Return Res
                                    End If

                                    SWStart.Stop()

                                    TrackMetric("ImportMediaDuration", SWStart.ElapsedMilliseconds)

                            End Select

                        Case ActionModeEnum.ExportMediaFile,
                             ActionModeEnum.ExportTransportFile

                            'e.g.   /action=ExportMediaFile /filename="C:\Work\MediaFile.wav" /mediaId=1000
                            'e.g.   /action=ExportTransportFile /filename="C:\Work\MediaTransport.zip" /mediaId=1000
                            'This exports the wav media file from media id 1000 to C:\Work\MediaFile.wav or transport file to C:\Work\MediaTransport.zip

                            Dim filename As String = GetArgStringSection(Args, "/filename")
                            Dim mediaIdstr As String = GetArgStringSection(Args, "/mediaId")
                            ' Declared Integer here, so Val's Double is rounded on assignment:
                            ' "1000" gives 1000.
                            Dim mediaId As Integer = Val(mediaIdstr)
                            Dim ExternalReference As String = GetArgStringSection(Args, "/ExternalReference")
                            Dim ExportPath As String = GetArgStringSection(Args, "/exportPath")

                            ' Without a positive id the item is found by /ExternalReference
                            ' instead. If neither is given, the run stops.
                            If mediaId <= 0 Then

                                If String.IsNullOrWhiteSpace(ExternalReference) Then

                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(PlayoutStringResources.ExitMustSpecifyEitherAMediaIdOrExternalReferenceWithExampleText, vbLf)
                                    Console.ResetColor()
                                    Console.WriteLine()

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingMediaIdAndExternalReference"))

                                    BRDebug.ExitMethod("No filename/MediaId")
                                    WaitForAnyKey()
                                    Return -1

                                Else

                                    ' A result of 0 means no item has that reference.
                                    mediaId = _MyriadDatabase.Media.FindMediaIdByExternalReferenceAsync(ExternalReference, _CMDLineSilent).GetAwaiter().GetResult

                                    If mediaId = 0 Then

                                        Console.WriteLine()
                                        Console.ForegroundColor = ConsoleColor.Red
                                        Console.WriteLine(PlayoutStringResources.ExitNoMediaItemFoundWithExternalReferenceValueText, ExternalReference)
                                        Console.ResetColor()
                                        Console.WriteLine()

                                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "externalReferenceNotFound"))

                                        BRDebug.ExitMethod("External Reference not found")
                                        WaitForAnyKey()
                                        Return -1


                                    End If

                                    ' A file name is built only on the external reference path and
                                    ' only when /filename is empty. A run that gives /mediaId
                                    ' without /filename gets no derived name and fails the check
                                    ' below.
                                    If String.IsNullOrWhiteSpace(filename) Then

                                        If String.IsNullOrWhiteSpace(ExportPath) Then
                                            Console.WriteLine()
                                            Console.ForegroundColor = ConsoleColor.Red
                                            Console.WriteLine(DatabaseResources.ExitMustSpecifyEitherFilenameOrAnExportPathWithExampleText, vbLf)
                                            Console.ResetColor()
                                            Console.WriteLine()

                                            TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingExportFileNameOrPath"))

                                            BRDebug.ExitMethod("No filename/filepath")
                                            WaitForAnyKey()
                                            Return -1
                                        End If

                                        ' If the item cannot be read, filename stays empty and the
                                        ' combined check below stops the run.
                                        Dim Item As MediaItem = _MyriadDatabase.Media.ReadItem(mediaId, _CMDLineSilent)

                                        If Item IsNot Nothing Then
                                            ' The name is the export path plus the database's
                                            ' export title plus an extension. For example, path
                                            ' "C:\Out", title "Song", and a media location ending
                                            ' ".mp3" give "C:\Out\Song.mp3" for a media export or
                                            ' "C:\Out\Song.zip" for a transport export.
                                            filename = Path.Combine(ExportPath, _MyriadDatabase.DatabaseSettings.Media.GetExportFiletitle(Item, ""))

                                            If ActionMode = ActionModeEnum.ExportMediaFile Then
                                                filename = filename & Path.GetExtension(Item.MediaLocation)
                                            Else
                                                filename = filename & ".zip"
                                            End If

                                        End If

                                    End If

                                End If

                            End If


                            ' Covers both routes: an id given directly must come with /filename,
                            ' and the external reference route must have produced a name.
                            If String.IsNullOrWhiteSpace(filename) Or mediaId <= 0 Then
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustSpecifyFilenameAndMediaIdWithExampleText)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingFileOrMediaId"))

                                BRDebug.ExitMethod("No filename/MediaId")
                                WaitForAnyKey()
                                Return -1

                            End If

                            If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then
                                BRDebug.Append($"mediaId {mediaId} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustEnterAMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidMediaId"))

                                _MyriadDatabase.CloseDatabase()
                                BRDebug.ExitMethod("invalid Media Id ")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' Read again here so that both the direct id route and the external
                            ' reference route pass a current item to the export.
                            Dim MediaItem As MediaItem = _MyriadDatabase.Media.ReadItem(mediaId, _CMDLineSilent)

                            ' Fails without exporting anything when the item can't be read.
                            ' The message goes only to the debug log.
                            If MediaItem Is Nothing Then
                                BRDebug.Append(String.Format(PlayoutStringResources.MediaItemValueCouldNotBeReadText, mediaId))
                                Return -1
                            End If

                            ' A non-zero result from the export becomes the process exit code
                            ' before any metric is recorded.
                            Dim Res As Integer = MediaActions.ExportMediaFileAsync(filename, MediaItem).GetAwaiter().GetResult
                            If Res <> 0 Then
                                Return Res
                            End If

                            SWStart.Stop()

                            TrackMetric("ExportMediaFileDuration", SWStart.ElapsedMilliseconds)

                        Case ActionModeEnum.DeleteExpiredMedia

                            'e.g.   /action=DeleteExpiredMedia /startMediaId=1 /endMediaId=1000
                            'This deletes all the expired items between 1 and 1000.

                            Dim startMediaId As Double = Val(GetArgStringSection(Args, "/startMediaId"))
                            ' Both bounds are optional on the command line: missing values become
                            ' 0 through Val and are widened below.
                            Dim endMediaId As Double = Val(GetArgStringSection(Args, "/endMediaId"))

                            ' Checked before the defaults are applied, so an id above MaxMediaId
                            ' stops the run instead of being clamped.
                            If Not _MyriadDatabase.Media.IsMediaIdValid(startMediaId) Then
                                BRDebug.Append($"startMediaId {startMediaId} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustEnterAStartMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                Console.ResetColor()
                                Console.WriteLine()

                                Console.WriteLine(PlayoutStringResources.ExamplesColonText)
                                Console.WriteLine("        : /Action={0} /StartMediaId=1 /EndMediaId=1000", ActionMode.ToString)
                                Console.WriteLine()
                                Console.ResetColor()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidStartMediaId"))

                                _MyriadDatabase.CloseDatabase()
                                BRDebug.ExitMethod("invalid startMediaId ")
                                WaitForAnyKey()
                                Return -1
                            End If

                            If Not _MyriadDatabase.Media.IsMediaIdValid(endMediaId) Then
                                BRDebug.Append($"endMediaId {endMediaId} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustEnterAnEndMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                Console.ResetColor()
                                Console.WriteLine()

                                Console.WriteLine(PlayoutStringResources.ExamplesColonText)
                                Console.WriteLine("        : /Action={0} /StartMediaId=1 /EndMediaId=1000", ActionMode.ToString)
                                Console.WriteLine()
                                Console.ResetColor()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidEndMediaId"))

                                _MyriadDatabase.CloseDatabase()
                                BRDebug.ExitMethod("invalid endMediaId ")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' After the checks pass, 0 means "from the start" or "to the end", so
                            ' omitting both options covers 1 to MaxMediaId.
                            If startMediaId = 0 Then startMediaId = 1
                            If endMediaId = 0 Then endMediaId = _MyriadDatabase.DatabaseSettings.Media.MaxMediaId

                            ' The start is bounded by 1 and MaxMediaId, and the end by the start
                            ' itself and MaxMediaId. For example, start 500 and end 100 are passed
                            ' as 500 and a lower bound of 500 for the end, so the end is never
                            ' below the start.
                            startMediaId = ToRange(startMediaId, 1, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                            endMediaId = ToRange(endMediaId, startMediaId, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)

                            Progress = New ProgressClassTracker(PlayoutStringResources.DeletingExpiredMediaItemsText)

                            ' The shared tracker shows progress. The empty argument leaves that
                            ' optional parameter at its default.
                            Dim DeleteExpiredResult As DeleteExpiredMediaResult = _MyriadDatabase.Media.DeleteExpiredMediaAsync(startMediaId, endMediaId, Progress, , _CMDLineSilent).GetAwaiter.GetResult

                            Console.WriteLine()
                            Console.WriteLine()

                            ' A count is printed only when it is non-zero, so a run with no
                            ' expired items prints nothing here. Failed deletions are shown in red
                            ' but do not change the exit code.
                            If DeleteExpiredResult.ItemsDeleted <> 0 Then
                                Console.ResetColor()
                                Console.WriteLine(PlayoutStringResources.SuccessfullyDeletedValueMediaItemsText, DeleteExpiredResult.ItemsDeleted)
                                Console.ResetColor()
                            End If

                            If DeleteExpiredResult.FailedCount <> 0 Then
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.FailedToDeleteValueMediaItemsText, DeleteExpiredResult.FailedCount)
                                Console.ResetColor()
                            End If

                            Console.WriteLine()
                            Console.ResetColor()

                            SWStart.Stop()

                            TrackMetric("DeleteExpiredMediaDuration", SWStart.ElapsedMilliseconds)


                        ' Accepted even though it is left out of the action list printed on a
                        ' parse failure.
                        Case ActionModeEnum.GenerateAiVoiceLink

                            'e.g.   /action=GenerateAiVoiceLink 

                            If Not StationId.HasValue Then StationId = 0

                            ' The result never changes the exit code. It only appears as the
                            ' "result" property of the duration metric.
                            Dim GenerateAiVoiceLinkResult As BooleanResult = AiActions.GenerateAiVoiceLinkAsync(StationId.GetValueOrDefault).GetAwaiter().GetResult()

                            Console.WriteLine()
                            Console.ResetColor()

                            SWStart.Stop()

                            TrackMetric("GenerateAiVoiceLinkDuration", SWStart.ElapsedMilliseconds, GetPropertiesFromPairsArray("result", If(GenerateAiVoiceLinkResult IsNot Nothing, GenerateAiVoiceLinkResult.ToString, Nothing)))


                        Case ActionModeEnum.GenerateAiVoiceLinks

                            'e.g.   /action=GenerateAiVoiceLinks /startdate=2019-03-01T00:00:00 /enddate=2019-03-31T23:59:59 

                            Dim StartDateString As String = GetArgStringSection(Args, "/startdate")
                            Dim EndDateString As String = GetArgStringSection(Args, "/enddate")

                            ' Both dates are required. With only one given, the run stops and
                            ' shows today's date in the example lines.
                            If String.IsNullOrWhiteSpace(StartDateString) Or String.IsNullOrWhiteSpace(EndDateString) Then
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(DatabaseResources.ExitMustSpecifyStartAndEndDateOnTheCommandLineWithExampleText)
                                Console.WriteLine()
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Yellow
                                Console.WriteLine(PlayoutStringResources.ExamplesColonText)
                                Console.WriteLine("        : /Action={0} /StartDate={1}T00:00:00 /EndDate={2}T23:59:59", ActionMode.ToString, Now.Date.ToString("yyyy-MM-dd"), Now.Date.ToString("yyyy-MM-dd"))
                                Console.WriteLine("        : /Action={0} /StartDate=nowdayTnowhour+1 /EndDate=nowday+1T11:59:59", ActionMode.ToString)
                                Console.WriteLine()
                                Console.ResetColor()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingStartDateOrEndDate"))

                                BRDebug.ExitMethod("No start/end Date")
                                WaitForAnyKey()
                                Return -1
                            End If

                            BRDebug.Append($"StartDateString={StartDateString}, EndDateString={EndDateString}")

                            ' The end date is parsed with True and the start without it, so the
                            ' two bounds are read differently.
                            Dim SelectedStartDate As Date = ParseDate(StartDateString)

                            ' A date without a zone is taken as local time. Anything that later
                            ' converts to UTC therefore shifts it by the machine's offset.
                            If SelectedStartDate.Kind = DateTimeKind.Unspecified Then
                                SelectedStartDate = DateTime.SpecifyKind(SelectedStartDate, DateTimeKind.Local)
                            End If

                            Dim SelectedEndDate As Date = ParseDate(EndDateString, True)

                            If SelectedEndDate.Kind = DateTimeKind.Unspecified Then
                                SelectedEndDate = DateTime.SpecifyKind(SelectedEndDate, DateTimeKind.Local)
                            End If

                            'round the times to the nearest hour
                            SelectedStartDate = SelectedStartDate.Date.AddHours(SelectedStartDate.Hour) 'Round to nearest hour down
                            ' Start is floored to its hour and end is pushed to the last second of
                            ' its hour, e.g. 10:25 becomes 10:00:00 and 14:05 becomes 14:59:59. An
                            ' end of 23:30 becomes 23:59:59 on the same day. A start and end in
                            ' the same hour therefore still pass the check below. An end date
                            ' alone is read as the end of its day.
                            SelectedEndDate = SelectedEndDate.Date.AddHours(SelectedEndDate.Hour + 1).AddSeconds(-1) 'Round to nearest hour up

                            ' Compared after rounding, so only a start in a later hour than the
                            ' end is rejected.
                            If SelectedStartDate > SelectedEndDate Then

                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine()
                                Console.WriteLine(PlayoutStringResources.ExitMustSpecifyStartDateThatIsBeforeEndDateText)
                                Console.WriteLine()
                                Console.ResetColor()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "startDateAfterEndDate"))

                                BRDebug.ExitMethod("Start date after end date")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' Station 0 is used when /StationId is absent.
                            If Not StationId.HasValue Then StationId = 0

                            ' As with the single link action, the result is only recorded in the
                            ' metric.
                            Dim GenerateAiVoiceLinksResult As BooleanResult = AiActions.GenerateAiVoiceLinksForHoursAsync(StationId.Value, SelectedStartDate, SelectedEndDate).GetAwaiter().GetResult()

                            Console.WriteLine()
                            Console.ResetColor()

                            SWStart.Stop()

                            TrackMetric("GenerateAiVoiceLinksDuration", SWStart.ElapsedMilliseconds, GetPropertiesFromPairsArray("result", If(GenerateAiVoiceLinksResult IsNot Nothing, GenerateAiVoiceLinksResult.ToString, Nothing)))


                        Case ActionModeEnum.RunHousekeeping

                            'e.g.   /action=RunHousekeeping
                            'This runs database internal housekeeping.

                            Progress = New ProgressClassTracker(PlayoutStringResources.RunningHouseKeepingText)

                            ' With /StationId only that station is housekept. Without it every
                            ' enabled playout station is.
                            Dim StationList As New List(Of StationInfo)

                            If StationId.HasValue Then
                                Dim station As StationInfo = _MyriadDatabase.ReadStationInfoAsync(StationId.Value, True).GetAwaiter.GetResult

                                StationList.Add(station)
                            Else
                                StationList.AddRange(_MyriadDatabase.GetEnabledStationsByType(StationInfo.StationTypeEnum.Playout, True))
                            End If

                            ' Each AddAction labels the next stage on the shared tracker: the main
                            ' database first, then the security (directory) database.
                            Progress.AddAction(PlayoutStringResources.MyriadDatabaseHousekeepingText)

                            ' The main database housekeeping runs before the directory database
                            ' housekeeping. Both results are only printed and neither changes the
                            ' exit code.
                            Dim MyriadDatabaseResult As Boolean = _MyriadDatabase.CheckAndRunHousekeepingAsync(True, StationList).GetAwaiter().GetResult

                            Console.WriteLine()
                            Console.WriteLine(DatabaseResources.MyriadDatabaseHousekeepingResultValueText, MyriadDatabaseResult)
                            Progress.AddAction(PlayoutStringResources.SecurityDatabaseHousekeepingText)

                            Dim DirectoryResult As BooleanResult = _DirectoryDatabase.RunHouseKeepingAsync.GetAwaiter.GetResult

                            Console.WriteLine()
                            Console.WriteLine(DatabaseResources.SecurityDatabaseHousekeepingResultValueText, DirectoryResult)
                            Console.WriteLine()
                            Console.ResetColor()

                            SWStart.Stop()

                            TrackMetric("HousekeepingDuration", SWStart.ElapsedMilliseconds)


                        Case ActionModeEnum.DatabaseMaintenance

                            ' Azure runs stop here with -1 and a plain English message before any
                            ' maintenance is attempted.
                            If AzureStorage.IsConnected Then
                                Console.ResetColor()
                                Console.WriteLine()
                                Console.WriteLine("Database Maintenance is not needed when running in Microsoft Azure.")
                                Console.WriteLine()
                                Console.ResetColor()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noDatabaseMaintenanceInAzure"))

                                BRDebug.ExitMethod("No DB Maintenance needed in Azure")
                                WaitForAnyKey()

                                Return -1
                            End If

                            'e.g.   /action=DatabaseMaintenance
                            'This runs database maintenance.

                            Progress = New ProgressClassTracker(PlayoutStringResources.RunningMyriadDatabaseMaintenanceText)

                            Progress.AddAction(DatabaseResources.MyriadDatabaseMaintenanceText)

                            ' Matched with StartsWith on each argument, not as a substring of the
                            ' command line. A failed master key check is printed in red, but
                            ' maintenance still goes ahead.
                            If Args.Any(Function(s) s.StartsWith("/CheckMasterKey", StringComparison.InvariantCultureIgnoreCase)) Then
                                Console.WriteLine()
                                Console.WriteLine()
                                Console.WriteLine(DatabaseResources.CheckingDatabaseMasterKeyText)

                                Dim CheckRes As BooleanResult = _MyriadDatabase.CheckAndSetMasterKeyAsync.GetAwaiter.GetResult
                                If CheckRes IsNot Nothing AndAlso CheckRes.Result = False Then
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(PlayoutStringResources.CheckingMasterKeyFailedValueText, CheckRes.FailOrExceptionMessage)
                                    Console.ResetColor()
                                    Console.WriteLine()
                                Else
                                    Console.WriteLine(DatabaseResources.DatabaseMasterKeyIsPresentText)
                                End If
                                Console.WriteLine()
                            End If

                            ' Val then "> 0" turns a missing, zero, negative or non-numeric value
                            ' into Nothing. A positive value is converted to Integer, rounding to
                            ' even, so "/MinPageCount=1000" gives 1000.
                            Dim MinPageCount As Double = Val(GetArgStringSection(Args, "/MinPageCount"))
                            Dim MinPagesNullable As Integer? = Nothing
                            If MinPageCount > 0 Then MinPagesNullable = MinPageCount

                            ' Same rule as the page count: for example "/RebuildPercentage=30"
                            ' passes 30, and an absent option passes Nothing.
                            Dim RebuildPercentage As Double = Val(GetArgStringSection(Args, "/RebuildPercentage"))
                            Dim RebuildNullable As Integer? = Nothing
                            If RebuildPercentage > 0 Then RebuildNullable = RebuildPercentage

                            Dim ReorganisePercentage As Double = Val(GetArgStringSection(Args, "/ReorganisePercentage"))
                            Dim ReorganiseNullable As Integer? = Nothing
                            If ReorganisePercentage > 0 Then ReorganiseNullable = ReorganisePercentage

                            ' The same three optional thresholds go to the main database
                            ' maintenance here and to the directory database maintenance below.
                            Dim MyriadDatabaseResult As StringResult = _MyriadDatabase.RunDatabaseMaintenanceAsync(MinPagesNullable, RebuildNullable, ReorganiseNullable).GetAwaiter.GetResult

                            Console.WriteLine()
                            Console.WriteLine(DatabaseResources.MyriadDatabaseMaintenanceResultValueText, MyriadDatabaseResult)

                            'for the moment only do database maintenance if we aren't connected to Azure
                            If Not AzureStorage.IsConnected Then

                                'We don't do separate db maintenance on the Myriad Security database when running against Azure SQL, as it uses the same database, and this is handled there
                                Progress.AddAction(PlayoutStringResources.SecurityDatabaseMaintenanceText)

                                ' The connection is opened by name through the directory
                                ' database's SQL settings and disposed at End Using, even when
                                ' maintenance throws.
                                Using Connection As SqlConnection = _DirectoryDatabase.SqlConnectionSettings.GetDatabaseConnection(_DirectoryDatabase.DatabaseName, _CMDLineSilent)
                                    Dim DirectoryResult As StringResult = DbCoreShared.RunDatabaseMaintenanceOnConnectionAsync(Connection, MinPagesNullable, RebuildNullable, ReorganiseNullable).GetAwaiter.GetResult

                                    ' The outcome is logged to the main database history as a
                                    ' system event: Success when there is no failure message,
                                    ' Failed otherwise.
                                    Dim NewEvent As New EventItem(DirectoryEventTypeIds.SystemGeneral, DirectoryEventGroupIds.DatabaseMaintenance, String.Format(PlayoutStringResources.SecurityDatabaseValueText, DirectoryResult?.ToString), If(String.IsNullOrWhiteSpace(DirectoryResult.FailOrExceptionMessage), DirectoryEventStatusEnum.Success, DirectoryEventStatusEnum.Failed))

                                    NewEvent.IsSystemEvent = True

                                    _MyriadDatabase.LogActionToHistory(NewEvent, -1)

                                    Console.WriteLine()
                                    Console.WriteLine(DatabaseResources.SecurityDatabaseMaintenanceResultValueText, DirectoryResult)
                                End Using
                            End If

                            Console.WriteLine()
                            Console.ResetColor()

                            SWStart.Stop()

                            TrackMetric("DatabaseMaintenanceDuration", SWStart.ElapsedMilliseconds)

                        Case ActionModeEnum.ReplicateWithRemote

                            'e.g.   /action=ReplicateWithRemote /profile=<ProfileName> /Database=<DatabaseName> /RemoteAddress"<AddressOfRemoteMachine>" /StationId=1 /ReplicationActions=AllMedia,Libraries,Scheduling /startdate=2019-03-01 /enddate=2019-03-31
                            'e.g.   /action=ReplicateWithRemote /profile=<ProfileName> /Database=<DatabaseName> /ConnectionNumber=<ConnectionNumberTotConnectTo> /StationId=1 /ReplicationActions=AllMedia,Libraries 

                            'This replicates the given data, in this case All media items, libraries(, and adverts for the period startdate - enddate ) with the remote system.
                            'The startdate and enddate parameters only apply to a replication if adverts or scheduling are requested, otherwise they are ignored.

                            Dim ReplicationActionsString As String = GetArgStringSection(Args, "/ReplicationActions")

                            ' Flag names may be combined with commas, as the printed examples
                            ' show. Any parse failure leaves the value unusable and stops the run.
                            Dim ReplicationActions As ReplicationActionsFlags = 0

                            ' At least one data flag (AllMedia, Libraries, Adverts or Scheduling)
                            ' must be set. For example "ForceUpload" alone is rejected,
                            ' "AllMedia,Libraries" is accepted, and "ChangedMedia,Scheduling"
                            ' passes because of Scheduling.
                            If String.IsNullOrWhiteSpace(ReplicationActionsString) OrElse
                              Not [Enum].TryParse(Of ReplicationActionsFlags)(ReplicationActionsString, True, ReplicationActions) OrElse
                        (ReplicationActions And (ReplicationActionsFlags.AllMedia + ReplicationActionsFlags.Libraries + ReplicationActionsFlags.Adverts + ReplicationActionsFlags.Scheduling)) = 0 Then

                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustSpecifyReplicationActionsToCarryOutWithExamplesText)
                                Console.WriteLine(PlayoutStringResources.ExamplesColonText)
                                Console.WriteLine("  /ReplicationActions=ChangedMedia,Scheduling")
                                Console.WriteLine(" or ")
                                Console.WriteLine("  /ReplicationActions=DownloadStations,AllMedia")
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingPathOrMediaIds"))

                                BRDebug.ExitMethod("No path/MediaIds")
                                WaitForAnyKey()
                                Return -1

                            ElseIf (ReplicationActions And (ReplicationActionsFlags.ForceUpload Or ReplicationActionsFlags.ForceDownload)) = (ReplicationActionsFlags.ForceUpload Or ReplicationActionsFlags.ForceDownload) Then

                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(DatabaseResources.ExitCannotSpecifyForceUploadAndForceDownloadAtSameTimeText)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingPathOrMediaIds"))

                                BRDebug.ExitMethod("No path/MediaIds")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' If neither Adverts nor Scheduling is requested, StartDate and
                            ' EndDate keep the default Date value and are passed to the replicator
                            ' unchanged.
                            Dim StartDate As Date

                            Dim EndDate As Date

                            ' Dates are only needed, and only read, when advert or scheduling data
                            ' is replicated.
                            If (ReplicationActions And (ReplicationActionsFlags.Adverts Or ReplicationActionsFlags.Scheduling)) <> 0 Then
                                Dim StartDateString As String = GetArgStringSection(Args, "/startdate")
                                Dim EndDateString As String = GetArgStringSection(Args, "/enddate")

                                If String.IsNullOrWhiteSpace(StartDateString) Or String.IsNullOrWhiteSpace(EndDateString) Then
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(DatabaseResources.ExitMustSpecifyStartAndEndDateOnTheCommandLineWithExampleText)
                                    Console.WriteLine()
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Yellow
                                    Console.WriteLine(PlayoutStringResources.ExamplesColonText)
                                    Console.WriteLine("        : /StartDate={0}T00:00:00 /EndDate={1}T23:59:59", Now.Date.ToString("yyyy-MM-dd"), Now.Date.ToString("yyyy-MM-dd"))
                                    Console.WriteLine("        : /StartDate=nowdayTnowhour+1 /EndDate=nowday+1T11:59:59")
                                    Console.WriteLine()
                                    Console.ResetColor()

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingStartDateOrEndDate"))

                                    BRDebug.ExitMethod("No start/end Date")
                                    WaitForAnyKey()
                                    Return -1
                                End If

                                BRDebug.Append($"StartDateString={StartDateString}, EndDateString={EndDateString}")

                                Dim SelectedStartDate As Date = ParseDate(StartDateString)

                                If SelectedStartDate.Kind = DateTimeKind.Unspecified Then
                                    SelectedStartDate = DateTime.SpecifyKind(SelectedStartDate, DateTimeKind.Local)
                                End If

                                Dim SelectedEndDate As Date = ParseDate(EndDateString, True)

                                If SelectedEndDate.Kind = DateTimeKind.Unspecified Then
                                    SelectedEndDate = DateTime.SpecifyKind(SelectedEndDate, DateTimeKind.Local)
                                End If

                                'round the times to the nearest hour
                                SelectedStartDate = SelectedStartDate.Date.AddHours(SelectedStartDate.Hour) 'Round to nearest hour down
                                ' Same hour rounding as above, e.g. a start of 09:40 becomes
                                ' 09:00:00 and an end of 09:10 becomes 09:59:59. An end date alone
                                ' is read as the end of its day.
                                SelectedEndDate = SelectedEndDate.Date.AddHours(SelectedEndDate.Hour + 1).AddSeconds(-1) 'Round to nearest hour up

                                ' As in the other date actions, only a start in a later hour than
                                ' the end is rejected.
                                If SelectedStartDate > SelectedEndDate Then

                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine()
                                    Console.WriteLine(PlayoutStringResources.ExitMustSpecifyStartDateThatIsBeforeEndDateText)
                                    Console.WriteLine()
                                    Console.ResetColor()

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "startDateAfterEndDate"))

                                    BRDebug.ExitMethod("Start date after end date")
                                    WaitForAnyKey()
                                    Return -1
                                End If

                                'Convert to UTC for comms to work
                                StartDate = SelectedStartDate.ToUniversalTime
                                ' Both bounds were made Local above, so ToUniversalTime applies
                                ' the machine's offset. For example, on a machine at UTC+1 a start
                                ' of 00:00:00 becomes 23:00:00 on the previous day in UTC.
                                EndDate = SelectedEndDate.ToUniversalTime
                            End If

                            'make sure both the local and remote main databases are set to StoreReplicationInformation
                            'we don't do this for the remote database as this might be a REST connection and not something we can do without a user account and Admin rights
                            'the connection may also be via a one way transient client

                            Dim RemoteDatabaseSettings As RemoteDatabaseSettings = Nothing

                            ' Read up front. It is also the key test for whether to fall back to a
                            ' stored connection when ConnectToRemotePlayout is set.
                            Dim RemoteAddress As String = GetArgStringSection(Args, "/RemoteAddress")

                            ' Stored connections are only considered when the database setting
                            ' ConnectToRemotePlayout is on. Otherwise the remote must come from
                            ' /RemoteAddress.
                            If _MyriadDatabase.DatabaseSettings.Remote.ConnectToRemotePlayout Then

                                Dim ConnectionNumber As String = GetArgStringSection(Args, "/ConnectionNumber")

                                ' Val("2") selects stored playout connection 2. A missing, zero or
                                ' non-numeric value skips the lookup.
                                If Val(ConnectionNumber) > 0 Then

                                    Dim RemoteConnectionObjectResult As ObjectResult(Of RemoteDatabaseSettings) = _MyriadDatabase.ReadDatabaseConnectionAsync(Of RemoteDatabaseSettings)(ConnectionTypeEnum.Playout, Val(ConnectionNumber)).GetAwaiter().GetResult

                                    ' A chosen stored connection must exist, be enabled and allow
                                    ' full replication. Each failure has its own message and
                                    ' reason.
                                    If RemoteConnectionObjectResult Is Nothing OrElse RemoteConnectionObjectResult.Result Is Nothing Then
                                        Console.WriteLine()
                                        Console.ForegroundColor = ConsoleColor.Red
                                        Console.WriteLine(DatabaseResources.ExitConnectionNumber0DoesNotExistInDatabaseText, ConnectionNumber)
                                        Console.ResetColor()
                                        Console.WriteLine()

                                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidConnectionNumber"))

                                        BRDebug.ExitMethod($"Invalid ConnectionNumber {ConnectionNumber}")
                                        WaitForAnyKey()
                                        Return -1
                                    ElseIf Not RemoteConnectionObjectResult.Result.IsEnabled Then
                                        Console.WriteLine()
                                        Console.ForegroundColor = ConsoleColor.Red
                                        Console.WriteLine(DatabaseResources.ExitSpecifiedConnection0DisabledInDatabaseSettingsText, ConnectionNumber)
                                        Console.ResetColor()
                                        Console.WriteLine()

                                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "disabledConnection"))

                                        BRDebug.ExitMethod($"DisabledConnection {ConnectionNumber}")
                                        WaitForAnyKey()
                                        Return -1
                                    ElseIf Not RemoteConnectionObjectResult.Result.FullReplication Then
                                        Console.WriteLine()
                                        Console.ForegroundColor = ConsoleColor.Red
                                        Console.WriteLine(ReplicationResources.ExitSpecifiedConnection0NotEnabledForFullReplicationText, ConnectionNumber)
                                        Console.ResetColor()
                                        Console.WriteLine()

                                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "notFullReplicationConnection"))

                                        BRDebug.ExitMethod($"NotFullReplicationConnection {ConnectionNumber}")
                                        WaitForAnyKey()
                                        Return -1
                                    Else
                                        RemoteDatabaseSettings = RemoteConnectionObjectResult.Result
                                    End If

                                End If

                                ' Without a connection number or an address, the first stored
                                ' playout connection returned is used instead of stopping.
                                If RemoteDatabaseSettings Is Nothing AndAlso String.IsNullOrWhiteSpace(RemoteAddress) Then

                                    'Rather than dying in the water if we don't have a ComputerAddress to connect to (or ConnectByProfile) we check if there is any replication connection configured

                                    Dim connectionsResult As ObjectResult(Of List(Of RemoteDatabaseSettings)) = _MyriadDatabase.ReadDatabaseConnectionsAsync(Of RemoteDatabaseSettings)(ConnectionTypeEnum.Playout, True).GetAwaiter.GetResult

                                    ' Nothing when no stored connections exist, which leads to the
                                    ' missing address check below.
                                    RemoteDatabaseSettings = connectionsResult?.Result?.FirstOrDefault()

                                End If
                            End If

                            ' Reached when no stored connection was chosen. The only remaining
                            ' source is /RemoteAddress with /Username and /Password.
                            If RemoteDatabaseSettings Is Nothing Then

                                If String.IsNullOrWhiteSpace(RemoteAddress) Then
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(ReplicationResources.ClUtilityReplicationAddressErrorText)
                                    Console.ResetColor()
                                    Console.WriteLine()

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingRemoteAddress"))

                                    BRDebug.ExitMethod("No path/MediaIds")
                                    WaitForAnyKey()
                                    Return -1
                                End If

                                RemoteDatabaseSettings = New RemoteDatabaseSettings With {.ConnectByProfile = False, .Username = GetArgStringSection(Args, "/Username"), .Password = GetArgStringSection(Args, "/Password")}

                                Dim RemoteURI As New Uri("http://" & RemoteAddress)

                                RemoteDatabaseSettings.ComputerAddress = RemoteURI.Host

                                RemoteDatabaseSettings.ComputerPort = RemoteURI.Port
                                If RemoteDatabaseSettings.ComputerPort = 80 Then RemoteDatabaseSettings.ComputerPort = 6947
                            End If

                            ' Replicating users needs the directory database to store replication
                            ' information. Silent runs stop. Interactive runs may turn the setting
                            ' on.
                            If ReplicationActions.HasFlag(ReplicationActionsFlags.ReplicateUsersOnHostname) AndAlso
                                Not _DirectoryDatabase.DirectorySettings.StoreReplicationInformation Then
                                'The general advisory that this needs to be set is in DirectoryDatabase.UpdateFromReplicationData
                                'But this check gives an immediate message to the user.

                                If _CMDLineSilent Then
                                    WriteFailedMessageToConsole(String.Format(ReplicationResources.ExitLocalSecurityDatabaseNotConfiguredToSupportSynchronisationTickStoreAdditionalInfoToAllowReplicationText, vbLf), DirectoryEventTypeIds.SystemGeneral, 901)

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "securityStoreReplicationInformationDisabled"))

                                    BRDebug.ExitMethod("Security StoreReplicationInformation disabled")
                                    WaitForAnyKey()
                                    Return -1
                                Else
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Yellow
                                    Console.WriteLine(ReplicationResources.LocalSecurityDatabaseNotConfiguredToSupportSynchronisationDoYouWantStoreAdditionalInfoSettingEnabledForYouPromptText)
                                    Console.WriteLine()
                                    Console.WriteLine(DatabaseResources.PressYToHaveThisSettingTurnedOnForYouText)
                                    Console.WriteLine()
                                    Console.ResetColor()

                                    ' Only the Y key turns the setting on and saves it through
                                    ' WriteSettings. Any other key ends the run with -1.
                                    Dim Key As ConsoleKeyInfo = Console.ReadKey()

                                    If Key.Key = ConsoleKey.Y Then
                                        'set the enabled flag
                                        _DirectoryDatabase.DirectorySettings.StoreReplicationInformation = True

                                        _DirectoryDatabase.WriteSettings(_DirectoryDatabase.DirectorySettings)

                                        Console.WriteLine()
                                        Console.WriteLine(DatabaseResources.SettingsUpdatedText)
                                    Else
                                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "userDeclinedStoreReplicationInformation"))

                                        BRDebug.ExitMethod("StoreReplicationInformation declined")
                                        WaitForAnyKey()
                                        Return -1
                                    End If
                                End If
                            End If

                            ' The main database must also store replication information. The Y
                            ' answer writes the updated database settings through DbCoreShared
                            ' before replication continues.
                            If Not _MyriadDatabase.DatabaseSettings.Remote.StoreReplicationInformation Then
                                If _CMDLineSilent Then
                                    WriteFailedMessageToConsole(String.Format(ReplicationResources.ExitLocalDatabaseNotConfiguredToSupportSynchronisationToEnableTickStoreAdditionalInfoText, vbLf), DirectoryEventTypeIds.SystemGeneral, 901)

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "storeReplicationInformationDisabled"))

                                    BRDebug.ExitMethod("StoreReplicationInformation disabled")
                                    WaitForAnyKey()
                                    Return -1
                                Else
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Yellow
                                    Console.WriteLine(ReplicationResources.LocalDatabaseNotConfiguredToSupportSynchronisationDoYouWantStoreAdditionalInfoSettingEnabledForYouPromptText)
                                    Console.WriteLine()
                                    Console.WriteLine(DatabaseResources.PressYToHaveThisSettingTurnedOnForYouText)
                                    Console.WriteLine()
                                    Console.ResetColor()

                                    Dim Key As ConsoleKeyInfo = Console.ReadKey()

                                    If Key.Key = ConsoleKey.Y Then
                                        _MyriadDatabase.DatabaseSettings.Remote.StoreReplicationInformation = True

                                        DbCoreShared.WriteDatabaseSettingsAsync(_MyriadDatabase, _MyriadDatabase.DatabaseSettings).GetAwaiter.GetResult()

                                        Console.WriteLine()
                                        Console.WriteLine(DatabaseResources.SettingsUpdatedText)
                                    Else
                                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "userDeclinedStoreReplicationInformation"))

                                        BRDebug.ExitMethod("StoreReplicationInformation declined")
                                        WaitForAnyKey()
                                        Return -1
                                    End If
                                End If
                            End If

                            ' The attributes id of the local station (or station 0) is passed to
                            ' the replicator along with the station id.
                            Dim RemoteAttributesId As Integer = _MyriadDatabase.GetStationAttributesId(StationId.GetValueOrDefault)

                            Console.ForegroundColor = ConsoleColor.Green

                            Console.WriteLine()
                            Console.WriteLine(PlayoutStringResources.ConnectingToRemoteDatabaseViaValueEllipsisText, RemoteDatabaseSettings.AddressSummary)
                            Console.ResetColor()

                            ' The local side of the replication wraps both local databases.
                            Dim LocalPartner As New MyriadDatabaseReplicationPartner(_MyriadDatabase, _DirectoryDatabase)

                            Dim RemoteHTTPConnection As ResClient = Nothing
                            Dim RemotePartner As IReplicationPartner
                            Dim UseRemoteAddress As String

                            ' Two ways to reach the remote: through a profile, which gives a
                            ' database partner and leaves RemoteHTTPConnection as Nothing, or
                            ' through a ResClient connection. The later "?.DisconnectAsync" calls
                            ' therefore do nothing in profile mode.
                            If RemoteDatabaseSettings.ConnectByProfile Then
                                UseRemoteAddress = RemoteDatabaseSettings.AddressSummary

                                Dim Watcher As New ObjectWatcher(RemoteDatabaseSettings, False)

                                Dim RemotePartnerResult As ObjectResult(Of MyriadDatabaseReplicationPartner) = PlayoutCoreShared.PrepareRemoteProfileMyriadDatabasePartnerAsync(RemoteDatabaseSettings, ProductInfo,
Progress,
Watcher,
Nothing,
_CMDLineSilent).GetAwaiter.GetResult

                                ' Only a missing partner counts as failure. The failure text then
                                ' includes the address summary and the returned message.
                                If RemotePartnerResult?.Result Is Nothing Then
                                    WriteFailedMessageToConsole(String.Format(ReplicationResources.CouldNotConnectToRemoteSystemViaProfile0FailedWithResponse1Text, RemoteDatabaseSettings.AddressSummary, RemotePartnerResult.FailOrExceptionMessage), DirectoryEventTypeIds.SystemGeneral, 901)

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "failedToConnect"))

                                    BRDebug.ExitMethod($"Failed to connect {RemotePartnerResult}")
                                    WaitForAnyKey()
                                    Return -1
                                End If

                                RemotePartner = RemotePartnerResult.Result

                                ' The remote partner acts as the user currently signed in to its
                                ' own directory database.
                                RemotePartner.MyriadUser = RemotePartnerResult.Result.DirectoryDatabase.CurrentUser

                            Else
                                ' RemoteAddress is replaced by the address and port from the
                                ' settings. This value is used for the connection and for the
                                ' hosted-service host check below.
                                RemoteAddress = RemoteDatabaseSettings.GetComputerAddressAndPort

                                UseRemoteAddress = RemoteAddress

                                RemoteHTTPConnection = New ResClient(ClientApplicationTypeEnum.MyriadCommandLine)

                                Dim CurrentMyriadUser As MyriadUser

                                With RemoteHTTPConnection

                                    ' AutoLogin with the stored or command-line credentials lets
                                    ' the client sign in as part of connecting.
                                    .AutoLogin = True
                                    .AuthenticationUsername = RemoteDatabaseSettings.Username
                                    .AuthenticationPassword = RemoteDatabaseSettings.Password

                                    ' Waits at most 30 seconds. MainCTS.Token is passed so the
                                    ' attempt can be cancelled through that token source.
                                    Dim ConnectResult As EnumResult(Of ConnectResultEnum) = .ConnectAsync(RemoteAddress, TimeSpan.FromSeconds(30), MainCTS.Token, _CMDLineSilent).GetAwaiter.GetResult

                                    ' Any result other than Connected disconnects first and then
                                    ' reports the result's description and message.
                                    If ConnectResult.Result <> ConnectResultEnum.Connected Then
                                        .DisconnectAsync.GetAwaiter.GetResult
                                        WriteFailedMessageToConsole(String.Format(ReplicationResources.CouldNotConnectToRemoteAddressValueFailedWithResponseText, RemoteAddress, EnumDescription(ConnectResult.Result), ConnectResult.FailOrExceptionMessage), DirectoryEventTypeIds.SystemGeneral, 901)

                                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "failedToConnect"))

                                        BRDebug.ExitMethod($"Failed to connect {ConnectResult}")
                                        WaitForAnyKey()
                                        Return -1
                                    Else
                                        Dim MyriadUserResult As ObjectResult(Of MyriadUser) = .GetCurrentMyriadUserAsync().GetAwaiter().GetResult()

                                        ' The user must have readable permissions and the
                                        ' CanSyncRead right. Both failures disconnect before
                                        ' reporting.
                                        If MyriadUserResult?.Result?.MyriadPermissions Is Nothing Then
                                            If RemoteHTTPConnection IsNot Nothing Then
                                                RemoteHTTPConnection.DisconnectAsync.GetAwaiter.GetResult
                                            End If

                                            WriteFailedMessageToConsole(String.Format(ReplicationResources.CouldNotReadUsersSecurityPermissionsFailedWithResponseErrorText, MyriadUserResult?.FailOrExceptionMessage), DirectoryEventTypeIds.SystemGeneral, 901)

                                            TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "failedToGetCurrentMyriadUser"))

                                            BRDebug.ExitMethod($"Failed to GetCurrentMyriadUser {MyriadUserResult?.FailOrExceptionMessage}")
                                            WaitForAnyKey()
                                            Return -1
                                        ElseIf Not MyriadUserResult.Result.MyriadPermissions.General.CanSyncRead Then
                                            If RemoteHTTPConnection IsNot Nothing Then
                                                RemoteHTTPConnection.DisconnectAsync.GetAwaiter.GetResult
                                            End If

                                            WriteFailedMessageToConsole(DatabaseResources.UserAccountNoPermissionToSynchroniseDataDoesNotHaveReadPermissionText, DirectoryEventTypeIds.SystemGeneral, 901)

                                            TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "failedToGetCurrentMyriadUser"))

                                            BRDebug.ExitMethod($"Failed to GetCurrentMyriadUser {MyriadUserResult?.FailOrExceptionMessage}")
                                            WaitForAnyKey()
                                            Return -1
                                        End If

                                        CurrentMyriadUser = MyriadUserResult.Result
                                    End If
                                End With

                                ' For connections made by address, the partner is built on the
                                ' open client and acts as the user read above.
                                RemotePartner = New ResReplicationPartner(RemoteHTTPConnection)

                                RemotePartner.MyriadUser = CurrentMyriadUser

                            End If

                            'Open the database on the remote computer
                            Dim OpenDatabase As BooleanResult = RemotePartner.OpenDatabaseAsync.GetAwaiter.GetResult

                            ' A failure to open the remote database disconnects (null-safe in
                            ' profile mode) and stops the run.
                            If OpenDatabase Is Nothing OrElse OpenDatabase.Result = False Then
                                'Couldn't open database - flag and die
                                RemoteHTTPConnection?.DisconnectAsync.GetAwaiter.GetResult

                                WriteFailedMessageToConsole(String.Format(ReplicationResources.CouldNotOpenDatabaseAtRemoteLocationFailedWithResponseText, OpenDatabase?.ToString), DirectoryEventTypeIds.SystemGeneral, 901)

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "failedToOpenDatabase"))

                                BRDebug.ExitMethod($"Failed to open Database {OpenDatabase}")
                                WaitForAnyKey()
                                Return -1
                            End If

                            'We will need a proxy for the station on this remote system in order to download the remote system's live data
                            Dim LocalStationInfo As StationInfo = _MyriadDatabase.GetStationInfo(StationId.GetValueOrDefault)

                            ' The local station, chosen by /StationId or 0, needs a station
                            ' reference because remote stations are matched by it.
                            If String.IsNullOrWhiteSpace(LocalStationInfo?.StationReference) Then
                                'We don't have a unique identifier for the local station

                                'disconnect here as we aren't going to replicate any data with the remote host
                                RemoteHTTPConnection?.DisconnectAsync.GetAwaiter.GetResult

                                WriteFailedMessageToConsole(ReplicationResources.MissingLocalStationReferenceErrorText, DirectoryEventTypeIds.SystemGeneral, 901)

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "localStationReferenceNotSet"))

                                BRDebug.ExitMethod("Local Station Reference not set")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' Only playout stations are requested from the remote side.
                            Dim OpResult As ObjectResult(Of List(Of StationInfo)) = RemotePartner.ReadStationsAsync(New MyriadDatabaseBase.ReadStationsParams(StationInfo.StationTypeEnum.Playout)).GetAwaiter().GetResult()

                            If OpResult Is Nothing OrElse OpResult.Result Is Nothing Then
                                RemoteHTTPConnection?.DisconnectAsync.GetAwaiter.GetResult

                                WriteFailedMessageToConsole(String.Format(DatabaseResources.CouldNotReadListStationsFromRemoteDatabaseFailedWithResponse0Text, OpResult?.ToString), DirectoryEventTypeIds.SystemGeneral, 901)

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "failedToReadStations"))

                                BRDebug.ExitMethod($"Failed to read Stations {OpResult}")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' First choice is the remote station with the same reference.
                            ' Otherwise the first enabled station without a parent is used. For
                            ' example, with remote stations [disabled 1, enabled child 2, enabled
                            ' top-level 3] and no reference match, station 3 is chosen.
                            Dim RemoteStation As StationInfo = OpResult.Result.FirstOrDefault(Function(s) s.StationReference = LocalStationInfo.StationReference)

                            If RemoteStation Is Nothing Then
                                ' if we didn't find the station from the main reference then try the local reference
                                RemoteStation = OpResult.Result.FirstOrDefault(Function(s) s.IsEnabled AndAlso Not s.HasParentStation)
                            End If

                            If RemoteStation Is Nothing Then
                                'didn't find a station on the remote system that could be used to map the remote locations' original database and attributes
                                RemoteHTTPConnection?.DisconnectAsync.GetAwaiter.GetResult

                                WriteFailedMessageToConsole(String.Format(PlayoutStringResources.NoMatchingStationCouldBeFoundInRemoteDatabaseWithStationReference0Text, LocalStationInfo.StationReference), DirectoryEventTypeIds.SystemGeneral, 901)

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noMatchingRemoteStation"))

                                BRDebug.ExitMethod($"No matching remote station for reference '{LocalStationInfo.StationReference}'")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' The remote station is opened by its own id. The failure message
                            ' shows the local station id.
                            OpenDatabase = RemotePartner.OpenStationAsync(RemoteStation.StationId).GetAwaiter().GetResult()

                            If OpenDatabase Is Nothing OrElse OpenDatabase.Result = False Then
                                'Couldn't open database - flag and die
                                RemoteHTTPConnection?.DisconnectAsync.GetAwaiter.GetResult

                                WriteFailedMessageToConsole(String.Format(PlayoutStringResources.OpenRemoteStationFailedValueErrorText, StationId.GetValueOrDefault, OpenDatabase?.ToString), DirectoryEventTypeIds.SystemGeneral, 901)

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "failedToOpenStation"))

                                BRDebug.ExitMethod($"Failed to open station {OpenDatabase}")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' Addresses containing the hosted-service suffix tested here must have
                            ' an enabler code allowing sync, which then sets the upload and
                            ' download rights separately. IndexOf > 0 requires the suffix to
                            ' appear after the start of the address.
                            If RemoteAddress.IndexOf(".myriadanywhere.com", StringComparison.InvariantCultureIgnoreCase) > 0 Then

                                Dim StationEnablerCodeInfoResult As ObjectResult(Of StationEnablerCodeInfo) = RemoteHTTPConnection.ReadStationEnablerCodeInfoAsync(RemoteStation.StationId).GetAwaiter().GetResult()

                                If StationEnablerCodeInfoResult Is Nothing OrElse StationEnablerCodeInfoResult.Result Is Nothing Then
                                    RemoteHTTPConnection?.DisconnectAsync.GetAwaiter.GetResult

                                    WriteFailedMessageToConsole(String.Format(PlayoutStringResources.ReadRemoteStationsEnablerFailedErrorText, StationEnablerCodeInfoResult?.ToString), DirectoryEventTypeIds.SystemGeneral, 901)

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noEnablerCode"))

                                    BRDebug.ExitMethod("No Station Enabler Code")
                                    WaitForAnyKey()
                                    Return -1

                                ElseIf StationEnablerCodeInfoResult.Result.CanAnywhereSyncAnything = False Then
                                    RemoteHTTPConnection?.DisconnectAsync.GetAwaiter.GetResult

                                    WriteFailedMessageToConsole(PlayoutStringResources.RemoteStationSyncViaMyriadAnywhereNotEnabledErrorText, DirectoryEventTypeIds.SystemGeneral, 901)

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "anywhereSync not allowed"))

                                    BRDebug.ExitMethod("AnywhereSync not allowed")
                                    WaitForAnyKey()
                                    Return -1
                                End If

                                RemotePartner.CanDownloadContent = StationEnablerCodeInfoResult.Result.CanAnywhereSyncDownload
                                RemotePartner.CanUploadContent = StationEnablerCodeInfoResult.Result.CanAnywhereSyncUpload
                            Else
                                'normal ResReplicationPartner
                                RemotePartner.CanUploadContent = True
                                ' Other remotes get both directions enabled.
                                RemotePartner.CanDownloadContent = True
                            End If

                            ' The replicator receives the flags, station, attributes id, UTC date
                            ' range, both partners, the address used and the cancellation token.
                            ' It returns 0 on success.
                            Dim Res As Integer = ReplicatorActions.ReplicateWithRemoteAsync(ReplicationActions, StationId, RemoteAttributesId, StartDate, EndDate, LocalPartner, RemotePartner, UseRemoteAddress, MainCTS.Token).GetAwaiter().GetResult()

                            ' Runs whatever the result, so the remote client is always
                            ' disconnected before the success event, the metric and any non-zero
                            ' return.
                            RemoteHTTPConnection?.DisconnectAsync.GetAwaiter.GetResult

                            SWStart.Stop()

                            If Res = 0 Then
                                ' A successful replication is logged to the directory database as
                                ' a system event whose text is the flags string. Event id 901 is
                                ' the same one the failure messages use.
                                _DirectoryDatabase?.AddEventAsync(New EventItem(DirectoryEventTypeIds.SystemGeneral, 901, ReplicationActions.ToString, DirectoryEventStatusEnum.Success) With {.IsSystemEvent = True}).GetAwaiter.GetResult()
                            End If

                            TrackMetric("ReplicateWithRemoteDuration", SWStart.ElapsedMilliseconds)

                            ' The metric is recorded before the failure code is returned, unlike
                            ' most other actions.
                            If Res <> 0 Then
                                Return Res
                            End If

                        Case ActionModeEnum.ImportOrphanedMediaFiles

                            'e.g.   /action=ImportOrphanedMediaFiles /startMediaId=101 /endMediaId=200
                            'This imports orphaned media summaries/files and images into MyriadDatabase.

                            Dim MediaIdStart As Integer = CInt(Val(GetArgStringSection(Args, "/startMediaId")))
                            ' Val then CInt: "101" gives 101 and a missing value gives 0, which
                            ' the check below rejects.
                            Dim MediaIdEnd As Integer = CInt(Val(GetArgStringSection(Args, "/endMediaId")))

                            ' Both bounds must be positive and within MaxMediaId. The order of
                            ' start and end is not checked here.
                            If MediaIdStart <= 0 Or MediaIdEnd <= 0 Then
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustSpecifyMediaIdRangeWithExampleText)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingMediaIds"))

                                BRDebug.ExitMethod("No MediaIds")
                                WaitForAnyKey()
                                Return -1
                            End If

                            If Not _MyriadDatabase.Media.IsMediaIdValid(MediaIdStart) Then
                                BRDebug.Append($"startMediaId {MediaIdStart} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustEnterAStartMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidStartMediaId"))

                                _MyriadDatabase.CloseDatabase()
                                BRDebug.ExitMethod("invalid startMediaId ")
                                WaitForAnyKey()
                                Return -1
                            End If

                            If Not _MyriadDatabase.Media.IsMediaIdValid(MediaIdEnd) Then
                                BRDebug.Append($"endMediaId {MediaIdEnd} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustEnterAnEndMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidEndMediaId"))

                                _MyriadDatabase.CloseDatabase()
                                BRDebug.ExitMethod("invalid endMediaId ")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' The type of Res is inferred from the helper's result.
                            Dim Res = MediaActions.ImportOrphanedMediaItemsAsync(MediaIdStart, MediaIdEnd).GetAwaiter().GetResult()

                            Console.ResetColor()
                            Console.WriteLine()

                            SWStart.Stop()

                            TrackMetric("ImportOrphanedMediaItemsDuration", SWStart.ElapsedMilliseconds)

                            If Res <> 0 Then
                                Return Res
                            End If

                        ' Takes no options beyond the common ones. The helper's code becomes the
                        ' exit code after the metric is recorded.
                        Case ActionModeEnum.ImportMediaInfoFromAutoTrack

                            'e.g.   /action=ImportMediaInfoFromAutoTrack 

                            'This uses messages to the database to get it to force our alternative AutoTrack FileLogger to create itemsummary files and images
                            'It then uses the existing BasicMediaLocationSetProcessor code to import these onto the system
                            'Requires that AutoTrack is modified and FileLogger set with the AddAutoMediaRecordsCommand setting

                            Dim Res As Integer = MediaActions.ImportMediaInfoFromAutoTrackAsync.GetAwaiter.GetResult

                            Console.ResetColor()
                            Console.WriteLine()

                            SWStart.Stop()

                            TrackMetric("ImportMediaInfoFromAutoTrackDuration", SWStart.ElapsedMilliseconds)

                            If Res <> 0 Then
                                Return Res
                            End If

                        ' Validated exactly like ImportOrphanedMediaFiles: both bounds positive
                        ' and within MaxMediaId.
                        Case ActionModeEnum.CreateMediaItemPreviewFiles

                            'e.g.   /action=CreateMediaItemPreviewFiles /startMediaId=1 /endMediaId=1000
                            'This creates low res wav previews for items between 1 and 1000.

                            Dim startMediaId As Integer = CInt(Val(GetArgStringSection(Args, "/startMediaId")))
                            Dim endMediaId As Integer = CInt(Val(GetArgStringSection(Args, "/endMediaId")))

                            If startMediaId <= 0 Or endMediaId <= 0 Then
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustSpecifyMediaIdRangeWithExampleText)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingMediaIds"))

                                BRDebug.ExitMethod("No MediaIds")
                                WaitForAnyKey()
                                Return -1
                            End If

                            If Not _MyriadDatabase.Media.IsMediaIdValid(startMediaId) Then
                                BRDebug.Append($"startMediaId {startMediaId} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustEnterAStartMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidStartMediaId"))

                                _MyriadDatabase.CloseDatabase()
                                BRDebug.ExitMethod("invalid startMediaId ")
                                WaitForAnyKey()
                                Return -1
                            End If

                            If Not _MyriadDatabase.Media.IsMediaIdValid(endMediaId) Then
                                BRDebug.Append($"endMediaId {endMediaId} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(PlayoutStringResources.ExitMustEnterAnEndMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidEndMediaId"))

                                _MyriadDatabase.CloseDatabase()
                                BRDebug.ExitMethod("invalid endMediaId ")
                                WaitForAnyKey()
                                Return -1
                            End If

                            Dim Res As Integer = MediaActions.CreateMediaItemPreviewsAsync(startMediaId, endMediaId).GetAwaiter().GetResult()

                            Console.ResetColor()
                            Console.WriteLine()

                            SWStart.Stop()

                            TrackMetric("CreateMediaItemPreviewsDuration", SWStart.ElapsedMilliseconds)

                            If Res <> 0 Then
                                Return Res
                            End If

                        ' All seven log actions share the date parsing and rounding below, then
                        ' split by action.
                        Case ActionModeEnum.ScheduleLog,
                            ActionModeEnum.ImportLog,
                            ActionModeEnum.ExportLog,
                            ActionModeEnum.RemoveLog,
                            ActionModeEnum.ScheduleAdverts,
                            ActionModeEnum.ExportAdvertRecAsXml,
                            ActionModeEnum.RemoveAdvertsFromLog

                            'e.g.  /Action=ScheduleLog /StartDate=2019-03-01 /EndDate=2019-03-31 /StationId=1
                            'e.g.  /Action=ScheduleAdverts /StartDate=2019-03-01 /EndDate=2019-03-31 /StationId=1
                            'e.g.  /Action=ImportLog /startdate="2016-10-17" /enddate="2016-10-23" /Mode=Adverts /Profile=Profile1 /DataBase=Myriad1 /StationId=1
                            'e.g.  /Action=ImportLog /startdate="2017-08-25" /enddate="2017-08-31" /Mode=Main /Profile=Profile1 /DataBase=Myriad1 /StationId=1
                            'e.g.  /Action=ExportAdvertRecAsXml /StartDate=2019-03-01 /EndDate=2019-03-31 /StationId=1
                            'e.g.  /Action=ExportLog /filename="C:\Work\logfile.xml" /exportPath="\\MyriadServer\Myriad_One\Messages" /startdate="2017-08-25" /enddate="2017-08-31" /Mode=Adverts /Profile=Profile1 /DataBase=Myriad1 /StationId=1

                            Dim StartDateString As String = GetArgStringSection(Args, "/startdate")
                            Dim EndDateString As String = GetArgStringSection(Args, "/enddate")

                            If String.IsNullOrWhiteSpace(StartDateString) Or String.IsNullOrWhiteSpace(EndDateString) Then
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(DatabaseResources.ExitMustSpecifyStartAndEndDateOnTheCommandLineWithExampleText)
                                Console.WriteLine()
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Yellow
                                ' Only ImportLog also lists its optional /Mode values.
                                If ActionMode = ActionModeEnum.ImportLog Then
                                    Console.WriteLine(PlayoutStringResources.OptionalCommandLineOptionsColonText)
                                    Console.WriteLine("        : /Mode=Main or /Mode=Adverts or /Mode=Main,Adverts or /Mode=All")
                                    Console.WriteLine()
                                End If
                                Console.WriteLine(PlayoutStringResources.ExamplesColonText)
                                Console.WriteLine("        : /Action={0} /StartDate={1}T00:00:00 /EndDate={2}T23:59:59", ActionMode.ToString, Now.Date.ToString("yyyy-MM-dd"), Now.Date.ToString("yyyy-MM-dd"))
                                Console.WriteLine("        : /Action={0} /StartDate=nowdayTnowhour+1 /EndDate=nowday+1T11:59:59", ActionMode.ToString)
                                Console.WriteLine()
                                Console.ResetColor()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingStartDateOrEndDate"))

                                BRDebug.ExitMethod("No start/end Date")
                                WaitForAnyKey()
                                Return -1
                            End If

                            BRDebug.Append($"StartDateString={StartDateString}, EndDateString={EndDateString}")

                            Dim SelectedStartDate As Date = ParseDate(StartDateString)

                            If SelectedStartDate.Kind = DateTimeKind.Unspecified Then
                                SelectedStartDate = DateTime.SpecifyKind(SelectedStartDate, DateTimeKind.Local)
                            End If

                            Dim SelectedEndDate As Date = ParseDate(EndDateString, True)

                            If SelectedEndDate.Kind = DateTimeKind.Unspecified Then
                                SelectedEndDate = DateTime.SpecifyKind(SelectedEndDate, DateTimeKind.Local)
                            End If

                            'round the times to the nearest hour
                            SelectedStartDate = SelectedStartDate.Date.AddHours(SelectedStartDate.Hour) 'Round to nearest hour down
                            ' Same hour rounding as above, e.g. a start of 2019-03-01 becomes
                            ' 00:00:00 and an end of 2019-03-31 (read as the end of its day)
                            ' becomes 2019-03-31 23:59:59.
                            SelectedEndDate = SelectedEndDate.Date.AddHours(SelectedEndDate.Hour + 1).AddSeconds(-1) 'Round to nearest hour up

                            If SelectedStartDate > SelectedEndDate Then

                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine()
                                Console.WriteLine(PlayoutStringResources.ExitMustSpecifyStartDateThatIsBeforeEndDateText)
                                Console.WriteLine()
                                Console.ResetColor()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "startDateAfterEndDate"))

                                BRDebug.ExitMethod("Start date after end date")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' In each case below, a non-zero code is returned before SWStart.Stop,
                            ' so failed runs record no duration metric.
                            Select Case ActionMode

                                Case ActionModeEnum.ScheduleLog

                                    Dim Res As Integer = LogActions.ScheduleLogAsync(SelectedStartDate, SelectedEndDate).GetAwaiter().GetResult()

                                    If Res <> 0 Then
                                        Return Res
                                    End If

                                    SWStart.Stop()

                                    TrackMetric("ScheduleLogDuration", SWStart.ElapsedMilliseconds)

                                Case ActionModeEnum.ImportLog

                                    Dim Res As Integer = LogActions.ImportLogAsync(SelectedStartDate, SelectedEndDate).GetAwaiter().GetResult()

                                    If Res <> 0 Then
                                        Return Res
                                    End If

                                    SWStart.Stop()

                                    TrackMetric("ImportLogDuration", SWStart.ElapsedMilliseconds)

                                Case ActionModeEnum.ExportLog

                                    ' Either a file name or an export path is enough. Both are
                                    ' passed on, even when empty.
                                    Dim filename As String = GetArgStringSection(Args, "/filename")
                                    Dim ExportPath As String = GetArgStringSection(Args, "/exportPath")

                                    If String.IsNullOrWhiteSpace(filename) AndAlso String.IsNullOrWhiteSpace(ExportPath) Then
                                        Console.WriteLine()
                                        Console.ForegroundColor = ConsoleColor.Red
                                        Console.WriteLine(DatabaseResources.ExitMustSpecifyEitherFilenameOrAnExportPathWithExampleText, vbLf)
                                        Console.ResetColor()
                                        Console.WriteLine()

                                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingExportFileNameOrPath"))

                                        BRDebug.ExitMethod("No filename/filepath")
                                        WaitForAnyKey()
                                        Return -1
                                    End If

                                    ' The only log action called synchronously.
                                    Dim Res As Integer = LogActions.ExportLog(SelectedStartDate, SelectedEndDate, filename, ExportPath)

                                    If Res <> 0 Then
                                        Return Res
                                    End If

                                    SWStart.Stop()

                                    TrackMetric("ExportLogDuration", SWStart.ElapsedMilliseconds)

                                Case ActionModeEnum.RemoveLog

                                    Dim Res As Integer = LogActions.RemoveLogAsync(SelectedStartDate, SelectedEndDate).GetAwaiter().GetResult()

                                    If Res <> 0 Then
                                        Return Res
                                    End If

                                    SWStart.Stop()

                                    TrackMetric("RemoveLogDuration", SWStart.ElapsedMilliseconds)

                                Case ActionModeEnum.ScheduleAdverts

                                    Dim Res As Integer = LogActions.ScheduleAdvertsAsync(SelectedStartDate, SelectedEndDate).GetAwaiter().GetResult()

                                    If Res <> 0 Then
                                        Return Res
                                    End If

                                    SWStart.Stop()

                                    TrackMetric("ScheduleAdvertsDuration", SWStart.ElapsedMilliseconds)

                                Case ActionModeEnum.RemoveAdvertsFromLog

                                    Dim Res As Integer = LogActions.RemoveAdvertsFromLogAsync(SelectedStartDate, SelectedEndDate).GetAwaiter().GetResult()

                                    If Res <> 0 Then
                                        Return Res
                                    End If

                                    SWStart.Stop()

                                    TrackMetric("RemoveAdvertsFromLogDuration", SWStart.ElapsedMilliseconds)

                                Case ActionModeEnum.ExportAdvertRecAsXml

                                    Dim Res As Integer = LogActions.ExportAdvertRecAsXmlAsync(SelectedStartDate, SelectedEndDate).GetAwaiter().GetResult()

                                    If Res <> 0 Then
                                        Return Res
                                    End If

                                    SWStart.Stop()

                                    TrackMetric("ExportAdvertRecAsXmlDuration", SWStart.ElapsedMilliseconds)

                            End Select

                        Case ActionModeEnum.ExportMediaFiles,
                             ActionModeEnum.ExportTransportFiles

                            'e.g.   /action=ExportMediaFiles /exportPath="C:\Work\MediaFiles\" /startMediaId=1 /endMediaId=1000
                            'e.g.   /action=ExportTransportFiles /exportPath="C:\Work\MediaFiles\" /startMediaId=1 /endMediaId=1000
                            'This exports all wav media files from media id 1 to 1000 or transport files to C:\Work\MediaFiles\.

                            Dim ExportPath As String = GetArgStringSection(Args, "/exportPath")
                            ' Val turns missing bounds into 0. They may still be replaced below
                            ' when /ItemType is given.
                            Dim mediaIdStart As Double = Val(GetArgStringSection(Args, "/startMediaId"))
                            Dim mediaIdEnd As Double = Val(GetArgStringSection(Args, "/endMediaId"))
                            Dim ItemType As String = GetArgStringSection(Args, "/ItemType")

                            ' VB evaluates And before Or, so this means: no export path, or (no
                            ' item type and a missing or non-positive bound). For example, a path
                            ' with ItemType "Song" and no ids passes, while a path without a type
                            ' and with start 1 but no end fails.
                            If String.IsNullOrWhiteSpace(ExportPath) Or String.IsNullOrWhiteSpace(ItemType) And (mediaIdStart <= 0 Or mediaIdEnd <= 0) Then
                                Console.WriteLine()
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(DatabaseResources.ExitMustSpecifyPathAndEitherAMediaIdRangeOrAnItemTypeUsingColonText)
                                Console.WriteLine("  /exportPath='<exportPath>"" /startMediaId<=startMediaId> /endMediaId<=endMediaId>")
                                Console.WriteLine(" or ")
                                Console.WriteLine("  /exportPath=""<exportPath>"" /ItemType=Song|Link|Advert|BasicMediaItem|VoiceLink|NewsMedia")
                                Console.ResetColor()
                                Console.WriteLine()

                                TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "missingPathOrMediaIds"))

                                BRDebug.ExitMethod("No path/MediaIds")
                                WaitForAnyKey()
                                Return -1
                            End If

                            ' The second argument is True. Valid continues. ValidButMissing tries
                            ' to create the folder. Every other result stops the run and shows its
                            ' name.
                            Dim CheckResult As BRGeneral.CheckDirectoryResultsEnum = BRGeneral.CheckDirectoryIsValid(ExportPath, True)

                            Select Case CheckResult
                                Case BRGeneral.CheckDirectoryResultsEnum.Valid

                                Case BRGeneral.CheckDirectoryResultsEnum.ValidButMissing

                                    If Not SharedMethods.CreateDirectory(ExportPath, _CMDLineSilent) Then

                                        BRDebug.Append($"exportPath '{ExportPath}' does not exist and couldn't be created")

                                        Console.WriteLine()
                                        Console.ForegroundColor = ConsoleColor.Red
                                        Console.WriteLine(PlayoutStringResources.ExitExportPathDoesNotExistAndCouldntBeCreatedText, ExportPath)
                                        Console.ResetColor()
                                        Console.WriteLine()

                                        TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "exportPath cannot be created"))

                                        _MyriadDatabase.CloseDatabase()
                                        BRDebug.ExitMethod("exportPath cannot be created")
                                        WaitForAnyKey()
                                        Return -1
                                    End If

                                Case Else

                                    BRDebug.Append($"exportPath '{ExportPath}' is not valid ({CheckResult.ToString})")

                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(PlayoutStringResources.ExitExportPathValueIsNotValidText, ExportPath, CheckResult.ToString)
                                    Console.ResetColor()
                                    Console.WriteLine()

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidExportPath"))

                                    _MyriadDatabase.CloseDatabase()

                                    BRDebug.ExitMethod("invalid exportPath")

                                    WaitForAnyKey()

                                    Return -1
                            End Select

                            ' With an item type, an invalid start becomes 1 and an invalid end
                            ' becomes the database's MaxMediaId, so the range widens instead of
                            ' failing. Without one, an invalid bound stops the run.
                            If Not _MyriadDatabase.Media.IsMediaIdValid(mediaIdStart) Then
                                If ItemType > "" Then
                                    mediaIdStart = 1
                                Else
                                    BRDebug.Append($"startMediaId {mediaIdStart} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(PlayoutStringResources.ExitMustEnterAStartMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                    Console.ResetColor()
                                    Console.WriteLine()

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidStartMediaId"))

                                    _MyriadDatabase.CloseDatabase()
                                    BRDebug.ExitMethod("invalid startMediaId ")
                                    WaitForAnyKey()
                                    Return -1
                                End If
                            End If

                            If Not _MyriadDatabase.Media.IsMediaIdValid(mediaIdEnd) Then
                                If ItemType > "" Then
                                    mediaIdEnd = _MyriadDatabase.MaxMediaId
                                Else
                                    BRDebug.Append($"endMediaId {mediaIdEnd} is invalid, MaxMediaId is {_MyriadDatabase.DatabaseSettings.Media.MaxMediaId}")
                                    Console.WriteLine()
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(PlayoutStringResources.ExitMustEnterAnEndMediaIdFrom1ToValueText, _MyriadDatabase.DatabaseSettings.Media.MaxMediaId)
                                    Console.ResetColor()
                                    Console.WriteLine()

                                    TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "invalidEndMediaId"))

                                    _MyriadDatabase.CloseDatabase()
                                    BRDebug.ExitMethod("invalid endMediaId ")
                                    WaitForAnyKey()
                                    Return -1
                                End If
                            End If

                            ' The last argument is True only for ExportTransportFiles. Both
                            ' actions record the same metric name.
                            Dim Res As Integer = MediaActions.ExportMediaOrTransportFilesAsync(mediaIdStart, mediaIdEnd, ExportPath, ActionMode = ActionModeEnum.ExportTransportFiles).GetAwaiter().GetResult

                            SWStart.Stop()

                            TrackMetric("ExportTransportFilesDuration", SWStart.ElapsedMilliseconds)

                            If Res <> 0 Then
                                Return Res
                            End If


                    End Select

                End If

                ' Only Azure runs have a provider. The fixed 2 second wait gives queued messages
                ' time to go out before the disconnect, and the field is cleared after Dispose.
                If AzureMessagingProvider IsNot Nothing Then
                    Console.WriteLine(GeneralResources.FlushingAnyPendingMessagesToMessagingProviderText)
                    Task.Delay(2000).GetAwaiter.GetResult()
                    Console.WriteLine(GeneralResources.DisconnectingFromEventNotificationProviderText)
                    AzureMessagingProvider.DisconnectAsync.GetAwaiter.GetResult()
                    AzureMessagingProvider.Dispose()
                    AzureMessagingProvider = Nothing
                End If

                Console.WriteLine(DatabaseResources.ClosingDatabaseValueText, dbName)

                ' Closes the database at the end of the With block for every action that did not
                ' return early.
                .CloseDatabase()
            End With

            FileLocations = Nothing
        End If


        ' The module references are closed and cleared, so nothing keeps either database after
        ' Main.
        If _MyriadDatabase IsNot Nothing Then
            _MyriadDatabase.CloseDatabase()
            _MyriadDatabase = Nothing
        End If

        If _DirectoryDatabase IsNot Nothing Then
            _DirectoryDatabase.CloseDatabaseAsync(_CMDLineSilent).GetAwaiter.GetResult()

            _DirectoryDatabase = Nothing
        End If

        Try
            ' Writes LastProfile and LastDatabase. A failure to save is ignored, so it never
            ' changes the exit code.
            My.Settings.Save()
        Catch ex As Exception
            'probably running as a service so can't save Settings
        End Try

        Console.WriteLine()

        Progress = Nothing

        Console.ResetColor()

        ' Reached only on the normal completion path. The early exits call it themselves before
        ' returning.
        WaitForAnyKey()

        TrackEvent("Finished")

        ' Called after the final "Finished" event so the telemetry recorded during the run is
        ' flushed before Main returns.
        Flush(True)

        BRDebug.ExitMethod("Success")

        ' 0 is returned only here. Argument errors return -1 and failed actions return their
        ' helper's code.
        Return 0

    End Function

End Module
End Namespace
