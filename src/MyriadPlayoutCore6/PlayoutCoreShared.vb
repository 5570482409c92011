Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadPlayoutCore6.Replication

Namespace MyriadPlayoutCore6

    Public NotInheritable Class PlayoutCoreShared : Inherits LibraryShared

        ''' <summary>
        ''' Opens the remote system's databases through the profile that the connection names and
        ''' returns them as a replication partner.
        ''' The profile (on this computer) names the SQL server and the security database; the
        ''' connection names the playout database. With a Username in the connection, that user (whose
        ''' password must match) becomes the security database's current user.
        ''' </summary>
        Public Shared Async Function PrepareRemoteProfileMyriadDatabasePartnerAsync(settings As RemoteDatabaseSettings, productInfo As ProductInfo, progress As ProgressClass, watcher As ObjectWatcher, owner As Object, silentMode As Boolean) As Task(Of ObjectResult(Of MyriadDatabaseReplicationPartner))
            progress?.AddAction($"Opening {settings.AddressSummary}")
            watcher?.TrackEvent("PrepareRemoteProfile")
            Dim fail = Function(message As String) New ObjectResult(Of MyriadDatabaseReplicationPartner) With {.FailMessage = message}
            Try
                Dim sharedSettings As New SharedSettings
                Dim directory As New DirectoryDatabase(productInfo)
                If sharedSettings.LoadProfile(settings.ProfileName, True, SharedSettings.LoadProfileReportingLevelFlags.None) > SharedSettings.LoadSettingsResultEnum.LoadedUsingDefaults OrElse
                    directory.LoadProfile(settings.ProfileName, silentMode) <> DirectoryDatabase.LoadSettingsResultEnum.Loaded Then
                    Return fail($"the profile {settings.ProfileName} could not be loaded")
                End If
                If Not Await directory.OpenDefaultDatabaseAsync(True, silentMode) Then
                    Return fail($"the security database {directory.DatabaseName} could not be opened")
                End If
                If settings.Username > "" Then
                    directory.CurrentUser = Await directory.ReadUserAsync(settings.Username, settings.Password)
                    If directory.CurrentUser Is Nothing Then Return fail($"login failed for {settings.Username}")
                End If
                Dim database As New MyriadDatabase(owner, sharedSettings.FileLocations, directory)
                If Not Await database.OpenDatabaseAsync(settings.DatabaseName, sharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, silentMode)) Then
                    Return fail($"the playout database {settings.DatabaseName} could not be opened")
                End If
                Return New ObjectResult(Of MyriadDatabaseReplicationPartner)(New MyriadDatabaseReplicationPartner(database, directory))
            Catch ex As Exception
                Return fail(ReportError($"opening {settings.AddressSummary}", ex, silentMode))
            End Try
        End Function
    End Class

End Namespace
