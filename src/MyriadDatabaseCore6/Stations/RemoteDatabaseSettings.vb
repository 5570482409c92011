Namespace MyriadDatabaseCore6.Stations.Settings.Connections

    ''' <summary>
    ''' Stored as its integer in the Connections table's ConnectionType column, which the reads
    ''' below filter on.
    ''' </summary>
    Public Enum ConnectionTypeEnum
        Unknown = 0
        Playout = 1
    End Enum

    ''' <summary>
    ''' A stored connection to another playout system: by profile, or by address and login.
    ''' </summary>
    Public Class RemoteDatabaseSettings
        ''' <summary>
        ''' After the stored JSON is read, this is overwritten with the row's ConnectionNumber
        ''' column, so the column wins over any number held in the JSON.
        ''' </summary>
        Public Property ConnectionNumber As Integer
        ''' <summary>
        ''' JSON that lacks this setting keeps the default, so such a connection counts as enabled
        ''' and passes the enabledOnly filter.
        ''' </summary>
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
            ' A port of zero or less adds nothing: "studio" with port 0 gives "studio", with port
            ' 1433 gives "studio:1433".
            Return If(ComputerPort > 0, $"{ComputerAddress}:{ComputerPort}", ComputerAddress)
        End Function

        Public ReadOnly Property AddressSummary As String
            Get
                ' By profile it shows profile and database, e.g. "Main/Playout"; otherwise the
                ' address and port.
                Return If(ConnectByProfile, $"{ProfileName}/{DatabaseName}", GetComputerAddressAndPort())
            End Get
        End Property
    End Class

End Namespace

Namespace MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>
        ''' The stored connection of that type and number (a row of the Connections table, its JSON
        ''' read into a T); the result holds Nothing when there is none.
        ''' </summary>
        Public Async Function ReadDatabaseConnectionAsync(Of T As Stations.Settings.Connections.RemoteDatabaseSettings)(connectionType As Stations.Settings.Connections.ConnectionTypeEnum, connectionNumber As Integer) As Task(Of ObjectResult(Of T))
            ' Reads every connection of the type, enabled or not, and picks the first with that
            ' number in number order; on a failed read Result is passed over by ?. and the failure
            ' message and exception carry through.
            Dim all As ObjectResult(Of List(Of T)) = Await ReadDatabaseConnectionsAsync(Of T)(connectionType, False)
            Return New ObjectResult(Of T)(all.Result?.FirstOrDefault(Function(c) c.ConnectionNumber = connectionNumber)) With {.FailMessage = all.FailMessage, .Exception = all.Exception}
        End Function

        ''' <summary>
        ''' The stored connections of that type in number order; only the enabled ones when asked.
        ''' </summary>
        Public Async Function ReadDatabaseConnectionsAsync(Of T As Stations.Settings.Connections.RemoteDatabaseSettings)(connectionType As Stations.Settings.Connections.ConnectionTypeEnum, enabledOnly As Boolean) As Task(Of ObjectResult(Of List(Of T)))
            Try
                Using connection As SqlClient.SqlConnection = OpenConnection()
                    Dim connections As List(Of T) = Await ReadAsync(connection, "SELECT ConnectionNumber, Settings FROM Connections WHERE ConnectionType = @type ORDER BY ConnectionNumber",
                        Function(r)
                            ' Any exception while a row is read, the JSON's included, ends the
                            ' whole read in the Catch below rather than skipping that row.
                            Dim settings As T = Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(r.GetString(1))
                            settings.ConnectionNumber = r.GetInt32(0)
                            Return settings
                        End Function, "@type", CInt(connectionType))
                    Return New ObjectResult(Of List(Of T))(connections.Where(Function(c) c.IsEnabled OrElse Not enabledOnly).ToList)
                End Using
            Catch ex As Exception
                ' Reported in silent mode; the result carries ReportError's message and the
                ' exception.
                Return New ObjectResult(Of List(Of T)) With {.FailMessage = ReportError("reading the stored connections", ex, True), .Exception = ex}
            End Try
        End Function

    End Class

End Namespace
