Namespace MyriadPlayoutCore6.My.Resources

    ''' <summary>
    ''' Console texts of replication, each written from its name.
    ''' </summary>
    Public NotInheritable Class ReplicationResources
        ''' <summary>
        ''' Constant message texts that the command-line replication action writes to the console.
        ''' Several are composite format strings, and callers fill the {n} slots through
        ''' String.Format or Console.WriteLine, so any change to the number or order of placeholders
        ''' must match every call. Each Prompt text comes before a Y keypress that turns the setting
        ''' on, and its Exit counterpart is printed instead on silent runs.
        ''' </summary>
        Public Const ClUtilityReplicationAddressErrorText As String = "No remote system to replicate with: specify /RemoteAddress=<address> or /ConnectionNumber=<number>, or set up a replication connection in the database settings"
        ''' <summary>
        ''' Filled with the address:port that was tried, then the description of the connect result,
        ''' then the failure message.
        ''' </summary>
        Public Const CouldNotConnectToRemoteAddressValueFailedWithResponseText As String = "Could not connect to remote address {0}, failed with response: {1} {2}"
        Public Const CouldNotConnectToRemoteSystemViaProfile0FailedWithResponse1Text As String = "Could not connect to the remote system via profile {0}, failed with response: {1}"
        Public Const CouldNotOpenDatabaseAtRemoteLocationFailedWithResponseText As String = "Could not open the database at the remote location, failed with response: {0}"
        Public Const CouldNotReadUsersSecurityPermissionsFailedWithResponseErrorText As String = "Could not read the user's security permissions, failed with response: {0}"
        ''' <summary>
        ''' The caller passes vbLf as {0}, which splits the message over two lines.
        ''' </summary>
        Public Const ExitLocalDatabaseNotConfiguredToSupportSynchronisationToEnableTickStoreAdditionalInfoText As String = "Exit: the local database is not configured to support synchronisation.{0}To enable it, tick Store additional info in the database settings."
        ''' <summary>
        ''' Also formatted with vbLf as {0}, and used when user replication is requested.
        ''' </summary>
        Public Const ExitLocalSecurityDatabaseNotConfiguredToSupportSynchronisationTickStoreAdditionalInfoToAllowReplicationText As String = "Exit: the local security database is not configured to support synchronisation.{0}Tick Store additional info in the security settings to allow replication."
        ''' <summary>
        ''' {0} receives the /ConnectionNumber text exactly as typed.
        ''' </summary>
        Public Const ExitSpecifiedConnection0NotEnabledForFullReplicationText As String = "Exit: the specified connection {0} is not enabled for full replication"
        Public Const LocalDatabaseNotConfiguredToSupportSynchronisationDoYouWantStoreAdditionalInfoSettingEnabledForYouPromptText As String = "The local database is not configured to support synchronisation. Do you want the Store additional info setting enabled for you?"
        Public Const LocalSecurityDatabaseNotConfiguredToSupportSynchronisationDoYouWantStoreAdditionalInfoSettingEnabledForYouPromptText As String = "The local security database is not configured to support synchronisation. Do you want the Store additional info setting enabled for you?"
        ''' <summary>
        ''' Printed before any remote station lookup when the local station for /StationId, or
        ''' station 0 when none is given, has a blank StationReference.
        ''' </summary>
        Public Const MissingLocalStationReferenceErrorText As String = "The local station has no station reference, so no station on the remote system can be matched to it"
    End Class

End Namespace
