Namespace MyriadDatabaseCore6.Stations.Settings.Connections

    Public Enum ConnectionTypeEnum
        Unknown = 0
        Playout = 1
    End Enum

    ''' <summary>
    ''' A stored connection to another playout system: by profile, or by address and login.
    ''' </summary>
    Public Class RemoteDatabaseSettings
        Public Property ConnectionNumber As Integer
        Public Property ConnectionType As ConnectionTypeEnum = ConnectionTypeEnum.Playout
        Public Property IsEnabled As Boolean = True
        Public Property FullReplication As Boolean = True
        Public Property ConnectByProfile As Boolean
        Public Property ProfileName As String = ""
        Public Property DatabaseName As String = ""
        Public Property ComputerAddress As String = ""
        Public Property ComputerPort As Integer
        Public Property Username As String = ""
        Public Property Password As String = ""

        Public Function GetComputerAddressAndPort() As String
            Return If(ComputerPort > 0, $"{ComputerAddress}:{ComputerPort}", ComputerAddress)
        End Function

        Public ReadOnly Property AddressSummary As String
            Get
                Return If(ConnectByProfile, $"{ProfileName}/{DatabaseName}", GetComputerAddressAndPort())
            End Get
        End Property
    End Class

End Namespace

Namespace MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        Public Function ReadDatabaseConnectionAsync(Of T As Stations.Settings.Connections.RemoteDatabaseSettings)(connectionType As Stations.Settings.Connections.ConnectionTypeEnum, connectionNumber As Integer) As Task(Of ObjectResult(Of T))
            Throw New NotImplementedException()
        End Function

        Public Function ReadDatabaseConnectionsAsync(Of T As Stations.Settings.Connections.RemoteDatabaseSettings)(connectionType As Stations.Settings.Connections.ConnectionTypeEnum, enabledOnly As Boolean) As Task(Of ObjectResult(Of List(Of T)))
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
