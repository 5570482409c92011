Imports System.Threading
Imports GaldeLio.Directory6

Namespace MyriadCore6.Connections

    ''' <summary>
    ''' What a replication run exchanges, and in which direction when one is forced.
    ''' </summary>
    <Flags>
    Public Enum ReplicationActionsFlags
        None = 0
        AllMedia = 1
        ChangedMedia = 2
        Libraries = 4
        Adverts = 8
        Scheduling = 16
        DownloadStations = 32
        ForceUpload = 64
        ForceDownload = 128
        ReplicateUsersOnHostname = 256
    End Enum

    Public Enum ConnectResultEnum
        <ComponentModel.Description("Not connected")> NotConnected = 0
        <ComponentModel.Description("Connected")> Connected = 1
        <ComponentModel.Description("Login failed")> LoginFailed = 2
        <ComponentModel.Description("Could not reach the remote system")> Unreachable = 3
        <ComponentModel.Description("Cancelled")> Cancelled = 4
    End Enum

    ''' <summary>
    ''' A client of a remote playout system's REST service.
    ''' </summary>
    Public Class ResClient

        Public ReadOnly Property ApplicationType As ClientApplicationTypeEnum
        Public Property AutoLogin As Boolean
        Public Property AuthenticationUsername As String
        Public Property AuthenticationPassword As String

        Public Sub New(applicationType As ClientApplicationTypeEnum)
            Me.ApplicationType = applicationType
        End Sub

        Public Function ConnectAsync(address As String, timeout As TimeSpan, ct As CancellationToken, silentMode As Boolean) As Task(Of EnumResult(Of ConnectResultEnum))
            Throw New NotImplementedException()
        End Function

        Public Function GetCurrentMyriadUserAsync() As Task(Of ObjectResult(Of MyriadUser))
            Throw New NotImplementedException()
        End Function

        Public Function ReadStationEnablerCodeInfoAsync(stationId As Integer) As Task(Of ObjectResult(Of Responses.StationEnablerCodeInfo))
            Throw New NotImplementedException()
        End Function

        Public Function DisconnectAsync() As Task
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

Namespace MyriadCore6.Connections.Responses

    ''' <summary>
    ''' What a hosted station's enabler code allows it to synchronise.
    ''' </summary>
    Public Class StationEnablerCodeInfo
        Public Property CanAnywhereSyncAnything As Boolean
        Public Property CanAnywhereSyncDownload As Boolean
        Public Property CanAnywhereSyncUpload As Boolean
    End Class

End Namespace
