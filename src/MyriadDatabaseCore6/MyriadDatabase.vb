Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

Namespace MyriadDatabaseCore6

    Public Class OpenDatabaseParams
        Public Property ReadSettings As Boolean
        Public Property SilentMode As Boolean

        Public Sub New(readSettings As Boolean, silentMode As Boolean)
            Me.ReadSettings = readSettings
            Me.SilentMode = silentMode
        End Sub
    End Class

    Public Class LocationInfo
        Public Enum SoftwareTypeEnum
            Unknown = 0
            MyriadPlayout = 1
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
    ''' A playout database: its stations, settings, media library and logs.
    ''' </summary>
    Partial Public Class MyriadDatabase : Inherits MyriadDatabaseBase

        Public Event LogActionEvent(sender As MyriadDatabase, eventItem As EventItem)

        Public ReadOnly Property FileLocations As FileLocationsClass
        Public ReadOnly Property DirectoryDatabase As DirectoryDatabase
        Public Property DatabaseName As String
        Public Property LocationId As Integer
        Public ReadOnly Property Stations As New Dictionary(Of Integer, StationInfo)
        Public Property DatabaseSettings As DatabaseSettings
        Public ReadOnly Property Media As MyriadMedia

        Public Sub New(owner As Object, fileLocations As FileLocationsClass, directoryDatabase As DirectoryDatabase)
            Me.FileLocations = fileLocations
            Me.DirectoryDatabase = directoryDatabase
            Media = New MyriadMedia(Me)
        End Sub

        Public ReadOnly Property MaxMediaId As Integer
            Get
                Return DatabaseSettings.Media.MaxMediaId
            End Get
        End Property

        Public Function OpenDatabaseAsync(databaseName As String, connectionString As String, params As OpenDatabaseParams) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

        Public Function RegisterLocationAsync(params As RegisterLocationParams) As Task(Of IntegerResult)
            Throw New NotImplementedException()
        End Function

        Public Sub CloseDatabase()
            Throw New NotImplementedException()
        End Sub

        Public Function GetStationInfo(stationId As Integer) As StationInfo
            Throw New NotImplementedException()
        End Function

        Public Function ReadStationInfos(stationType As StationInfo.StationTypeEnum, enabledOnly As Boolean, silentMode As Boolean) As List(Of StationInfo)
            Throw New NotImplementedException()
        End Function

        Public Function ReadStationInfoAsync(stationId As Integer, silentMode As Boolean) As Task(Of StationInfo)
            Throw New NotImplementedException()
        End Function

        Public Function GetEnabledStationsByType(stationType As StationInfo.StationTypeEnum, silentMode As Boolean) As List(Of StationInfo)
            Throw New NotImplementedException()
        End Function

        Public Function GetStationAttributesId(stationId As Integer) As Integer
            Throw New NotImplementedException()
        End Function

        Public Sub LogActionToHistory(eventItem As EventItem, stationId As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Function GetSharedPlayoutLog(stationId As Integer, silentMode As Boolean) As MyriadLog
            Throw New NotImplementedException()
        End Function

        Public Function CheckAndRunHousekeepingAsync(force As Boolean, stations As List(Of StationInfo)) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

        Public Function RunDatabaseMaintenanceAsync(minimumPages As Integer?, rebuildPercentage As Integer?, reorganisePercentage As Integer?) As Task(Of StringResult)
            Throw New NotImplementedException()
        End Function

        Public Function CheckAndSetMasterKeyAsync() As Task(Of BooleanResult)
            Throw New NotImplementedException()
        End Function

        Public Function ReadDatabaseConnectionAsync(Of T As RemoteDatabaseSettings)(connectionType As ConnectionTypeEnum, connectionNumber As Integer) As Task(Of ObjectResult(Of T))
            Throw New NotImplementedException()
        End Function

        Public Function ReadDatabaseConnectionsAsync(Of T As RemoteDatabaseSettings)(connectionType As ConnectionTypeEnum, enabledOnly As Boolean) As Task(Of ObjectResult(Of List(Of T)))
            Throw New NotImplementedException()
        End Function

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
    End Class

    ''' <summary>
    ''' The playout database's settings: named values with defaults in code, and the groups of
    ''' them that the program reads as properties.
    ''' </summary>
    Public Class DatabaseSettings
        Public ReadOnly Property Media As New MediaSettings
        Public ReadOnly Property Remote As New RemoteSettings

        Default Public Property Item(name As String, defaultValue As String) As String
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Class MediaSettings
            Public Property MaxMediaId As Integer = 99999
            Public Property DefaultImageFileExtension As String = "jpg"
            Public Property PrimaryAudioFormat As New Multimedia6.AudioFormat With {.FormatType = Multimedia6.AudioFormat.FormatTypeEnum.Wav}

            Public Function GetExportFiletitle(item As MediaItem, filenameFormat As String) As String
                Throw New NotImplementedException()
            End Function
        End Class

        Public Class RemoteSettings
            Public Property ConnectToRemotePlayout As Boolean
            Public Property StoreReplicationInformation As Boolean
        End Class
    End Class

End Namespace
