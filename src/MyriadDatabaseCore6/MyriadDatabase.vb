Imports System.Data.SqlClient
Imports GaldeLio.Directory6

Namespace MyriadDatabaseCore6

    ''' <summary>Every caller has the settings read (readSettings).</summary>
    Public Class OpenDatabaseParams
        Public Property SilentMode As Boolean

        Public Sub New(readSettings As Boolean, silentMode As Boolean)
            Me.SilentMode = silentMode
        End Sub
    End Class

    Public Class LocationInfo
        Public Enum SoftwareTypeEnum
            Unknown = 0
            MyriadCommandLine = 2
        End Enum
    End Class

    Public Class RegisterLocationParams
        Public Property MachineName As String
        Public Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public Property SoftwareVersion As String
        Public Property Description As String
        Public Property ProfileName As String

        Public Sub New(machineName As String, softwareType As LocationInfo.SoftwareTypeEnum, softwareVersion As String, description As String, profileName As String)
            Me.MachineName = machineName
            Me.SoftwareType = softwareType
            Me.SoftwareVersion = softwareVersion
            Me.Description = description
            Me.ProfileName = profileName
        End Sub
    End Class

    ''' <summary>
    ''' What every kind of connection to a playout database offers, local or remote.
    ''' </summary>
    Public MustInherit Class MyriadDatabaseBase

        Public Class ReadStationsParams
            Public Property StationType As StationInfo.StationTypeEnum

            Public Sub New(stationType As StationInfo.StationTypeEnum)
                Me.StationType = stationType
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' A playout database: its stations, settings, media library and logs. Each operation opens its
    ''' own (pooled) connection.
    ''' </summary>
    Partial Public Class MyriadDatabase : Inherits MyriadDatabaseBase

        ''' <summary>
        ''' Raised for each action written to the history, so the host can pass it on (e.g. to the
        ''' security database's event log).
        ''' </summary>
        Public Event LogActionEvent(sender As MyriadDatabase, eventItem As EventItem)

        Public ReadOnly Property FileLocations As FileLocationsClass
        Public Property DatabaseName As String
        Public Property LocationId As Integer
        Public ReadOnly Property Stations As New Dictionary(Of Integer, StationInfo)
        Public Property DatabaseSettings As DatabaseSettings
        Public ReadOnly Property Media As MyriadMedia
        Private _ConnectionSettings As SqlConnectionSettings

        ''' <summary>The security database is the caller's to use; the playout database needs none of it.</summary>
        Public Sub New(owner As Object, fileLocations As FileLocationsClass, directoryDatabase As DirectoryDatabase)
            Me.FileLocations = fileLocations
            Media = New MyriadMedia(Me)
            DatabaseSettings = New DatabaseSettings(Me)
        End Sub

        Public ReadOnly Property MaxMediaId As Integer
            Get
                Return DatabaseSettings.Media.MaxMediaId
            End Get
        End Property

        Friend Function OpenConnection() As SqlConnection
            Return _ConnectionSettings.GetDatabaseConnection(DatabaseName, True)
        End Function

        ''' <summary>
        ''' Opens the named playout database: it must describe itself as one. Reads its settings
        ''' and its stations.
        ''' </summary>
        Public Async Function OpenDatabaseAsync(databaseName As String, connectionString As String, params As OpenDatabaseParams) As Task(Of Boolean)
            Me.DatabaseName = databaseName
            _ConnectionSettings = New SqlConnectionSettings(connectionString)
            Try
                Using connection As SqlConnection = OpenConnection()
                    Dim description As DatabaseDescription = Databases.ReadDatabaseDescriptions(connection, Nothing, params.SilentMode).FirstOrDefault
                    If description?.DatabaseType <> DatabaseDescription.DatabaseTypeEnum.Playout Then Return False
                End Using
                DatabaseSettings.ReadGroups()
                Stations.Clear()
                For Each station As StationInfo In Await ReadStationsAsync()
                    Stations(station.StationId) = station
                Next
                Return True
            Catch ex As SqlException
                ReportError($"opening the database '{databaseName}'", ex, params.SilentMode)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Records this computer and program as a location of the database (once: a later run of
        ''' the same program and profile on it updates the same row) and returns its id.
        ''' </summary>
        Public Async Function RegisterLocationAsync(params As RegisterLocationParams) As Task(Of IntegerResult)
            Using connection As SqlConnection = OpenConnection()
                Dim existing As Object = Await ScalarAsync(connection, "SELECT LocationId FROM Locations WHERE MachineName = @machine AND SoftwareType = @type AND ProfileName = @profile",
                                                          "@machine", params.MachineName, "@type", CInt(params.SoftwareType), "@profile", params.ProfileName)
                If existing IsNot Nothing Then
                    Await ExecuteAsync(connection, "UPDATE Locations SET SoftwareVersion = @version, LastSeenUtc = @now WHERE LocationId = @id",
                                       "@version", params.SoftwareVersion, "@now", Date.UtcNow, "@id", existing)
                    Return New IntegerResult(CInt(existing))
                End If
                Dim id As Object = Await ScalarAsync(connection, "INSERT INTO Locations (MachineName, SoftwareType, SoftwareVersion, ProfileName, Description, LastSeenUtc) VALUES (@machine, @type, @version, @profile, @description, @now); SELECT SCOPE_IDENTITY()",
                                                     "@machine", params.MachineName, "@type", CInt(params.SoftwareType), "@version", params.SoftwareVersion, "@profile", params.ProfileName, "@description", params.Description, "@now", Date.UtcNow)
                Return New IntegerResult(CInt(id))
            End Using
        End Function

        Public Sub CloseDatabase()
            Stations.Clear()
        End Sub

        Private Async Function ReadStationsAsync() As Task(Of List(Of StationInfo))
            Using connection As SqlConnection = OpenConnection()
                Return Await ReadAsync(connection, "SELECT StationId, StationName, StationReference, StationType, IsEnabled, ParentStationId, AttributesStationId FROM Stations ORDER BY StationId",
                                 Function(r) New StationInfo With {.StationId = r.GetInt32(0), .StationName = r.GetString(1), .StationReference = SafeItem(r, "StationReference", ""),
                                                                   .StationType = CType(r.GetInt32(3), StationInfo.StationTypeEnum), .IsEnabled = r.GetBoolean(4),
                                                                   .ParentStationId = r.GetInt32(5), .AttributesStationId = r.GetInt32(6)})
            End Using
        End Function

        Public Function GetStationInfo(stationId As Integer) As StationInfo
            Dim station As StationInfo = Nothing
            Stations.TryGetValue(stationId, station)
            Return station
        End Function

        ''' <summary>
        ''' The stations of a type (Station: every type), read afresh from the database.
        ''' </summary>
        Public Function ReadStationInfos(stationType As StationInfo.StationTypeEnum, enabledOnly As Boolean, silentMode As Boolean) As List(Of StationInfo)
            Return ReadStationsAsync().GetAwaiter.GetResult().
                Where(Function(s) (stationType = StationInfo.StationTypeEnum.Station OrElse s.StationType = stationType) AndAlso (s.IsEnabled OrElse Not enabledOnly)).ToList
        End Function

        Public Async Function ReadStationInfoAsync(stationId As Integer, silentMode As Boolean) As Task(Of StationInfo)
            Return (Await ReadStationsAsync()).FirstOrDefault(Function(s) s.StationId = stationId)
        End Function

        Public Function GetEnabledStationsByType(stationType As StationInfo.StationTypeEnum, silentMode As Boolean) As List(Of StationInfo)
            Return ReadStationInfos(stationType, True, silentMode)
        End Function

        ''' <summary>
        ''' The station's StationInfo.AttributesId; -1 for a station that isn't there.
        ''' </summary>
        Public Function GetStationAttributesId(stationId As Integer) As Integer
            Return If(GetStationInfo(stationId)?.AttributesId, -1)
        End Function

        ''' <summary>
        ''' Writes an action to the database's history (stationId -1: not a station's) and passes it
        ''' on through LogActionEvent.
        ''' </summary>
        Public Sub LogActionToHistory(eventItem As EventItem, stationId As Integer)
            Using connection As SqlConnection = OpenConnection()
                ExecuteAsync(connection, "INSERT INTO History (EventDateUtc, StationId, EventTypeId, EventGroupId, Description, Status, LocationId) VALUES (@date, @station, @type, @group, @description, @status, @location)",
                             "@date", eventItem.EventDateUtc, "@station", stationId, "@type", eventItem.EventTypeId, "@group", eventItem.EventGroupId,
                             "@description", eventItem.Description, "@status", CInt(eventItem.Status), "@location", LocationId).GetAwaiter.GetResult()
            End Using
            RaiseEvent LogActionEvent(Me, eventItem)
        End Sub

    End Class

    ''' <summary>
    ''' A station of a playout database.
    ''' </summary>
    Public Class StationInfo
        Public Enum StationTypeEnum
            Station = 0
            Playout = 1
        End Enum

        Public Property StationId As Integer
        Public Property StationName As String
        Public Property StationReference As String
        Public Property StationType As StationTypeEnum = StationTypeEnum.Playout
        Public Property IsEnabled As Boolean = True
        Public Property ParentStationId As Integer
        Public Property AttributesStationId As Integer

        Public ReadOnly Property HasParentStation As Boolean
            Get
                Return ParentStationId > 0
            End Get
        End Property

        ''' <summary>
        ''' The station whose attributes (categories and the like) this one uses: its own id unless
        ''' it shares another's.
        ''' </summary>
        Public ReadOnly Property AttributesId As Integer
            Get
                Return If(AttributesStationId > 0, AttributesStationId, StationId)
            End Get
        End Property
    End Class

End Namespace
