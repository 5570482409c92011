Imports System.Threading
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadPlayoutCore6.Replication

    ''' <summary>
    ''' One side of a replication: a playout database reached directly or through a REST service.
    ''' </summary>
    Public Interface IReplicationPartner
        Property MyriadUser As MyriadUser
        Property CanUploadContent As Boolean
        Property CanDownloadContent As Boolean
        Function OpenDatabaseAsync() As Task(Of BooleanResult)
        Function ReadStationsAsync(params As MyriadDatabaseBase.ReadStationsParams) As Task(Of ObjectResult(Of List(Of StationInfo)))
        Function OpenStationAsync(stationId As Integer) As Task(Of BooleanResult)
    End Interface

    Public Class MyriadDatabaseReplicationPartner : Implements IReplicationPartner

        Public ReadOnly Property Database As MyriadDatabase
        Public ReadOnly Property DirectoryDatabase As DirectoryDatabase
        Public Property MyriadUser As MyriadUser Implements IReplicationPartner.MyriadUser
        Public Property CanUploadContent As Boolean Implements IReplicationPartner.CanUploadContent
        Public Property CanDownloadContent As Boolean Implements IReplicationPartner.CanDownloadContent

        Public Sub New(database As MyriadDatabase, directoryDatabase As DirectoryDatabase)
            Me.Database = database
            Me.DirectoryDatabase = directoryDatabase
        End Sub

        Public Function OpenDatabaseAsync() As Task(Of BooleanResult) Implements IReplicationPartner.OpenDatabaseAsync
            Throw New NotImplementedException()
        End Function

        Public Function ReadStationsAsync(params As MyriadDatabaseBase.ReadStationsParams) As Task(Of ObjectResult(Of List(Of StationInfo))) Implements IReplicationPartner.ReadStationsAsync
            Throw New NotImplementedException()
        End Function

        Public Function OpenStationAsync(stationId As Integer) As Task(Of BooleanResult) Implements IReplicationPartner.OpenStationAsync
            Throw New NotImplementedException()
        End Function

    End Class

    Public Class ResReplicationPartner : Implements IReplicationPartner

        Public ReadOnly Property Client As ResClient
        Public Property MyriadUser As MyriadUser Implements IReplicationPartner.MyriadUser
        Public Property CanUploadContent As Boolean Implements IReplicationPartner.CanUploadContent
        Public Property CanDownloadContent As Boolean Implements IReplicationPartner.CanDownloadContent

        Public Sub New(client As ResClient)
            Me.Client = client
        End Sub

        Public Function OpenDatabaseAsync() As Task(Of BooleanResult) Implements IReplicationPartner.OpenDatabaseAsync
            Throw New NotImplementedException()
        End Function

        Public Function ReadStationsAsync(params As MyriadDatabaseBase.ReadStationsParams) As Task(Of ObjectResult(Of List(Of StationInfo))) Implements IReplicationPartner.ReadStationsAsync
            Throw New NotImplementedException()
        End Function

        Public Function OpenStationAsync(stationId As Integer) As Task(Of BooleanResult) Implements IReplicationPartner.OpenStationAsync
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Runs a replication between a local and a remote partner.
    ''' </summary>
    Public Class ReplicationClient

        Public Enum LogEventLevelEnum
            Information = 0
            Warning = 1
            [Error] = 2
        End Enum

        Public Event LogEvent(eventText As String, level As LogEventLevelEnum)

        Public Property ReplicationActions As ReplicationActionsFlags
        Public Property ReplicationGroupName As String
        Public Property AttrStationId As Integer
        Public Property LocalReplication As IReplicationPartner
        Public Property RemoteReplication As IReplicationPartner
        Public Property Progress As ProgressClass
        Public Property MediaRangeStartId As Integer
        Public Property MediaRangeEndId As Integer
        Public Property LogStartDateUtc As Date
        Public Property LogEndDateUtc As Date
        Public Property LocalStationId As Integer?
        Public Property SpecificLocalStationIds As New List(Of Integer)
        Public Property KeepTransportFiles As Boolean
        Public Property LocalTransportFilesFolder As String = ""

        Public Function ReplicateWithRemoteAsync(ct As CancellationToken) As Task(Of Integer)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
