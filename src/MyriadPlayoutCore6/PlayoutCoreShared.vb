Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadPlayoutCore6.Replication

Namespace MyriadPlayoutCore6

    Public NotInheritable Class PlayoutCoreShared
        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub

        ''' <summary>
        ''' Opens the remote system's databases through the profile that the connection names and
        ''' returns them as a replication partner.
        ''' </summary>
        Public Shared Function PrepareRemoteProfileMyriadDatabasePartnerAsync(settings As RemoteDatabaseSettings, productInfo As ProductInfo, progress As ProgressClass, watcher As ObjectWatcher, owner As Object, silentMode As Boolean) As Task(Of ObjectResult(Of MyriadDatabaseReplicationPartner))
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
